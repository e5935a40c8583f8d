' Stand-in for the host's filter and button controls of ISH.Wpf.Controls: DataViewFilter (a text
' box that filters a DataView over all its columns), DataBoundRadioButton and DropDownButton.
Namespace ISH.Wpf.Controls

    ''' <summary>
    ''' The typed text filters the rows of DataSource: a row stays when any column holds the text.
    ''' ManualFilter, a RowFilter expression of the caller, is joined to it with AND.
    ''' </summary>
    Public Class DataViewFilter
        Inherits TextBox

        Public Shared ReadOnly DataSourceProperty As DependencyProperty =
            DependencyProperty.Register("DataSource", GetType(DataView), GetType(DataViewFilter),
                                        New PropertyMetadata(Nothing, Sub(d, e) CType(d, DataViewFilter).ApplyFilter()))

        Private m_ManualFilter As String = String.Empty

        Public Property DataSource As DataView
            Get
                Return CType(GetValue(DataSourceProperty), DataView)
            End Get
            Set(value As DataView)
                SetValue(DataSourceProperty, value)
            End Set
        End Property

        Public Property ManualFilter As String
            Get
                Return m_ManualFilter
            End Get
            Set(value As String)
                m_ManualFilter = If(value, String.Empty)
                ApplyFilter()
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
            MyBase.OnTextChanged(e)
            ApplyFilter()
        End Sub

        Private Sub ApplyFilter()
            Dim view = DataSource
            If view Is Nothing OrElse view.Table Is Nothing Then Return
            Dim parts As New List(Of String)
            If m_ManualFilter <> String.Empty Then parts.Add("(" & m_ManualFilter & ")")
            If Not String.IsNullOrEmpty(Text) Then
                Dim pattern = Text.Replace("'", "''").Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]")
                Dim columns = From col As DataColumn In view.Table.Columns
                              Select "CONVERT([" & col.ColumnName.Replace("]", "\]") & "], 'System.String') LIKE '%" & pattern & "%'"
                parts.Add("(" & String.Join(" OR ", columns) & ")")
            End If
            view.RowFilter = String.Join(" AND ", parts)
        End Sub
    End Class

    Public Class DataBoundRadioButton
        Inherits RadioButton
    End Class

    Public Class DropDownButton
        Inherits System.Windows.Controls.Primitives.ToggleButton
    End Class

End Namespace
