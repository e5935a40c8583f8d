' Stand-in for the host's WPF control library (ISH.Wpf.Controls): AutoCommitCheckBoxColumn, as the
' grids of WI (RKVIGruppeViewModel) and Common (MatrixAssignViewModel) use it.
Imports System.Windows
Imports System.Windows.Controls

Namespace ISH.Wpf.Controls

    ''' <summary>
    ''' A check box column whose click commits the cell at once, so the bound row changes without
    ''' leaving the cell. Vertical and horizontal alignment place the check box in the cell.
    ''' </summary>
    Public Class AutoCommitCheckBoxColumn
        Inherits DataGridCheckBoxColumn

        Public Property VerticalAlignment As VerticalAlignment = VerticalAlignment.Center
        Public Property HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Center

        Protected Overrides Function GenerateElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As FrameworkElement
            Return Align(MyBase.GenerateElement(cell, dataItem))
        End Function

        Protected Overrides Function GenerateEditingElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As FrameworkElement
            Dim box = Align(MyBase.GenerateEditingElement(cell, dataItem))
            AddHandler CType(box, CheckBox).Click, Sub(s, e) CommitCellEdit(box)
            Return box
        End Function

        Private Function Align(element As FrameworkElement) As FrameworkElement
            element.VerticalAlignment = VerticalAlignment
            element.HorizontalAlignment = HorizontalAlignment
            Return element
        End Function
    End Class

End Namespace
