Option Explicit On
Option Infer On

Imports System.Windows.Controls

''' <summary>
''' Interaction logic for GePruefElDataView.xaml
''' </summary>
Partial Public Class GePruefElDataView
    Inherits UserControl

    ''' <summary>
    ''' InitializeComponent creates the named controls; none exist before it returns.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
