Imports System.Data
Imports System.Windows

Public Class wImportReport


    Public Sub New(ByVal Errors As Dictionary(Of Integer, DataRow))

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Each grid row is one KeyValuePair, shown as Key and Value columns.
        dgErrors.ItemsSource = Errors
    End Sub

End Class
