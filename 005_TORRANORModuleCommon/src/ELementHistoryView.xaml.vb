Imports System.Windows.Controls

''' <summary>
''' Interaction logic for ElementHistory.xaml
''' </summary>
Partial Public Class ElementHistory
    Inherits UserControl

    ''' <summary>
    ''' Only loads the XAML markup; this view has no code-behind logic.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
