' Stand-in for the host's filtered combo boxes (ISH.BLL.BaseFilteredComboBox, FilteredComboBox)
' and its RKV view control (RKVView.BLL.RkvBLL): an editable combo box whose typed text filters
' the items by their display text.
Imports System.ComponentModel

Namespace ISH.BLL

    Public Class BaseFilteredComboBox
        Inherits ComboBox

        Public Sub New()
            IsEditable = True
            IsTextSearchEnabled = False
        End Sub

        Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
            MyBase.OnKeyUp(e)
            Dim view = CollectionViewSource.GetDefaultView(ItemsSource)
            If view Is Nothing Then Return
            Dim filterText = If(SelectedItem Is Nothing, Text, String.Empty)
            view.Filter = If(String.IsNullOrEmpty(filterText), Nothing,
                             New Predicate(Of Object)(Function(item) DisplayText(item).IndexOf(filterText, StringComparison.OrdinalIgnoreCase) >= 0))
            IsDropDownOpen = True
        End Sub

        Private Function DisplayText(item As Object) As String
            If String.IsNullOrEmpty(DisplayMemberPath) Then Return Convert.ToString(item)
            Dim rowView = TryCast(item, DataRowView)
            If rowView IsNot Nothing Then Return Convert.ToString(rowView(DisplayMemberPath))
            Dim prop = TypeDescriptor.GetProperties(item).Find(DisplayMemberPath, True)
            Return If(prop Is Nothing, String.Empty, Convert.ToString(prop.GetValue(item)))
        End Function
    End Class

    Public Class FilteredComboBox
        Inherits BaseFilteredComboBox
    End Class

End Namespace

Namespace RKVView.BLL

    ''' <summary>The host's RKV view: ShowOnlyStandort limits it to locations.</summary>
    Public Class RkvBLL
        Inherits UserControl

        Public Shared ReadOnly ShowOnlyStandortProperty As DependencyProperty =
            DependencyProperty.Register("ShowOnlyStandort", GetType(Boolean), GetType(RkvBLL), New PropertyMetadata(False))

        Public Property ShowOnlyStandort As Boolean
            Get
                Return CBool(GetValue(ShowOnlyStandortProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowOnlyStandortProperty, value)
            End Set
        End Property
    End Class

End Namespace
