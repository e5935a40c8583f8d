Imports System.Windows.Controls

''' <summary>
''' Interaction logic for ATPosSummary.xaml
''' </summary>
Partial Public Class ATPosSummary
    Inherits UserControl

    ''' <summary>
    ''' Only loads the XAML markup; this view has no code-behind logic.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
