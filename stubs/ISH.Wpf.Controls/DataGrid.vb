' Stand-in for the host's DataGrid of ISH.Wpf.Controls: the WPF DataGrid with the host's extra
' properties, its own row and cell types and the host's event argument types.
Namespace ISH.Wpf.Controls

    Public Enum DataGridColumnSortMode
        None
        User
    End Enum

    Public Class DataGrid
        Inherits System.Windows.Controls.DataGrid

        Public Shared ReadOnly CanContextMenuProperty As DependencyProperty =
            DependencyProperty.Register("CanContextMenu", GetType(Boolean), GetType(DataGrid), New PropertyMetadata(False))
        Public Shared ReadOnly ColumnSortModeProperty As DependencyProperty =
            DependencyProperty.Register("ColumnSortMode", GetType(DataGridColumnSortMode), GetType(DataGrid),
                                        New PropertyMetadata(DataGridColumnSortMode.User, AddressOf OnColumnSortModeChanged))
        Public Shared ReadOnly FirstDataRowTopIndentProperty As DependencyProperty =
            DependencyProperty.Register("FirstDataRowTopIndent", GetType(Double), GetType(DataGrid), New PropertyMetadata(0.0))

        ''' <summary>Raised with the host's argument type; Cancel is handed back to the grid.</summary>
        Public Shadows Event CellEditEnding As EventHandler(Of DataGridCellEditEndingEventArgs)
        ''' <summary>Raised with the host's argument type; Column and Cancel are handed back.</summary>
        Public Shadows Event AutoGeneratingColumn As EventHandler(Of DataGridAutoGeneratingColumnEventArgs)

        Public Property CanContextMenu As Boolean
            Get
                Return CBool(GetValue(CanContextMenuProperty))
            End Get
            Set(value As Boolean)
                SetValue(CanContextMenuProperty, value)
            End Set
        End Property

        Public Property ColumnSortMode As DataGridColumnSortMode
            Get
                Return CType(GetValue(ColumnSortModeProperty), DataGridColumnSortMode)
            End Get
            Set(value As DataGridColumnSortMode)
                SetValue(ColumnSortModeProperty, value)
            End Set
        End Property

        Public Property FirstDataRowTopIndent As Double
            Get
                Return CDbl(GetValue(FirstDataRowTopIndentProperty))
            End Get
            Set(value As Double)
                SetValue(FirstDataRowTopIndentProperty, value)
            End Set
        End Property

        Private Shared Sub OnColumnSortModeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, DataGrid).CanUserSortColumns = (CType(e.NewValue, DataGridColumnSortMode) = DataGridColumnSortMode.User)
        End Sub

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New DataGridRow()
        End Function

        Protected Overrides Sub OnCellEditEnding(e As System.Windows.Controls.DataGridCellEditEndingEventArgs)
            Dim args As New DataGridCellEditEndingEventArgs(e.Column, e.Row, e.EditingElement, e.EditAction)
            RaiseEvent CellEditEnding(Me, args)
            e.Cancel = args.Cancel
            MyBase.OnCellEditEnding(e)
        End Sub

        Protected Overrides Sub OnAutoGeneratingColumn(e As System.Windows.Controls.DataGridAutoGeneratingColumnEventArgs)
            Dim args As New DataGridAutoGeneratingColumnEventArgs(e.PropertyName, e.PropertyType, e.Column)
            RaiseEvent AutoGeneratingColumn(Me, args)
            e.Column = args.Column
            e.Cancel = args.Cancel
            MyBase.OnAutoGeneratingColumn(e)
        End Sub
    End Class

    Public Class DataGridRow
        Inherits System.Windows.Controls.DataGridRow
    End Class

    Public Class DataGridCell
        Inherits System.Windows.Controls.DataGridCell

        ''' <summary>The row that holds the cell.</summary>
        Public ReadOnly Property Row As System.Windows.Controls.DataGridRow
            Get
                Return System.Windows.Controls.DataGridRow.GetRowContainingElement(Me)
            End Get
        End Property
    End Class

    Public Class DataGridCellEditEndingEventArgs
        Inherits System.Windows.Controls.DataGridCellEditEndingEventArgs

        Public Sub New(column As System.Windows.Controls.DataGridColumn, row As System.Windows.Controls.DataGridRow, editingElement As FrameworkElement, editAction As DataGridEditAction)
            MyBase.New(column, row, editingElement, editAction)
        End Sub
    End Class

    Public Class DataGridAutoGeneratingColumnEventArgs
        Inherits System.Windows.Controls.DataGridAutoGeneratingColumnEventArgs

        Public Sub New(propertyName As String, propertyType As Type, column As System.Windows.Controls.DataGridColumn)
            MyBase.New(propertyName, propertyType, column)
        End Sub
    End Class

End Namespace

Namespace ISH.Wpf.Controls.Primitives

    Public Class DataGridColumnHeader
        Inherits System.Windows.Controls.Primitives.DataGridColumnHeader
    End Class

    Public Class DataGridDetailsPresenter
        Inherits System.Windows.Controls.Primitives.DataGridDetailsPresenter
    End Class

End Namespace
