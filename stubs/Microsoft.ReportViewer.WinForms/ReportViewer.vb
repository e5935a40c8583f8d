' Stand-in for ReportViewer (Microsoft.Reporting.WinForms): the report viewer control, its local
' report and the report parameters. Rendering reports is the real viewer's engine and is not
' rebuilt: a local report renders an empty document.
Imports System.Collections.Specialized

Namespace Microsoft.Reporting.WinForms

    ''' <summary>
    ''' A named report parameter with its values.
    ''' </summary>
    Public Class ReportParameter

        Public Sub New(ByVal name As String, ByVal value As String)
            Me.Name = name
            Me.Values.Add(value)
        End Sub

        Public Property Name As String

        Public ReadOnly Property Values As New StringCollection

    End Class

    ''' <summary>
    ''' Handed to whoever supplies the data of a subreport.
    ''' </summary>
    Public Class SubreportProcessingEventArgs
        Inherits EventArgs

        Public Sub New(ByVal reportPath As String)
            Me.ReportPath = reportPath
        End Sub

        Public ReadOnly Property ReportPath As String

    End Class

    ''' <summary>
    ''' A report definition processed on this machine.
    ''' </summary>
    Public Class LocalReport

        ''' <summary>
        ''' The report engine is not part of the stand-in: the rendered document is empty.
        ''' </summary>
        Public Function Render(ByVal format As String) As Byte()
            Return New Byte() {}
        End Function

    End Class

    Public Class ReportViewer
        Inherits System.Windows.Forms.UserControl

        Public ReadOnly Property LocalReport As New LocalReport

    End Class

End Namespace
