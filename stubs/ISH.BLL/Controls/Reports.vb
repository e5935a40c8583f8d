' Stand-in for the host's reports windows: ISH.BLL.Reporting.ucReports (the reports control) and
' ISH.BLL.DRARALIO.FReports (the reports window around it). They list the report templates of the
' reports folder, hold the caller's SQL and report parameters and data sources, and on RunReport
' hand each data set of the chosen template to UpdateReportDataSetEvent and take back what the
' handler puts into UpdatedData. The report renderer itself is not rebuilt.
Imports System.Collections.Specialized
Imports System.Data.Common
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Reporting.WinForms

Namespace ISH.BLL.Reporting

    Public Enum ReportWindowStyle
        NormalSize
        Popup
        PossibleWorksheets
        ShowNewWindows
    End Enum

    Public Enum EnumReportAusgabe
        ReportAusgabeUndefiniert
        VORName
        rptAusgabe_Preview
    End Enum

    Public Class UpdateReportDataSetEventArgs
        Inherits EventArgs

        ''' <summary>The kind of template: a report definition, a Word or an Excel template.</summary>
        Public Enum ReportTypes
            Report
            Word
            Excel
        End Enum

        Public Sub New(reportPath As String, reportType As ReportTypes, data As DataTable)
            Me.ReportPath = reportPath
            Me.ReportType = reportType
            Me.Data = data
        End Sub

        Public ReadOnly Property ReportPath As String
        Public ReadOnly Property ReportType As ReportTypes
        Public ReadOnly Property Data As DataTable

        ''' <summary>The template's name without folder and extension.</summary>
        Public ReadOnly Property ReportName As String
            Get
                Return Path.GetFileNameWithoutExtension(ReportPath)
            End Get
        End Property

        ''' <summary>Set by a handler: the data the report uses instead of Data.</summary>
        Public Property UpdatedData As DataTable

        ''' <summary>The data source that the report reads.</summary>
        Public Property Ds As ISH.XMLStructure.ISHDataSource

        ''' <summary>The caller's parameter object of the report, if any.</summary>
        Public Property Param As Object
    End Class

    Public Delegate Sub UpdateReportDataSetEventHandler(sender As Object, e As UpdateReportDataSetEventArgs)

    Public Class ucReports
        Inherits UserControl

        Private Shared ReadOnly TemplateExtensions As String() = {".rdlc", ".rdl", ".docx", ".dotx", ".xlsx", ".xltx"}

        Private ReadOnly m_ReportsRoot As String
        Private ReadOnly m_ReportKey As String
        Private ReadOnly m_Connection As DbConnection
        Private ReadOnly cmbReports As New ComboBox() With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
        Private ReadOnly dtpFrom As New DateTimePicker() With {.Dock = DockStyle.Top, .Visible = False}
        Private ReadOnly dtpTo As New DateTimePicker() With {.Dock = DockStyle.Top, .Visible = False}
        Private ReadOnly cmdShowReport As New Button() With {.Dock = DockStyle.Bottom, .Text = "Bericht anzeigen"}

        Public Event UpdateReportDataSetEvent As UpdateReportDataSetEventHandler

        ''' <summary>
        ''' reportsRoot is the folder of the templates; a template belongs to the list when its file
        ''' name starts with reportKey, or lies in a sub folder named reportKey.
        ''' </summary>
        Public Sub New(reportsRoot As String, reportKey As String, roomKeys As String(), connection As DbConnection,
                       rkvKeys As String, userName As String, windowStyle As ReportWindowStyle, ausgabe As EnumReportAusgabe)
            m_ReportsRoot = reportsRoot
            m_ReportKey = reportKey
            m_Connection = connection
            Dim project = ISH.XMLStructure.XMLProject.ActiveProject
            If project IsNot Nothing Then
                DataSource = If(project.DataSources.FirstOrDefault(Function(d) d.Connection Is connection), project.DefaultDataSource)
            End If
            Controls.Add(ReportViewer)
            ReportViewer.Dock = DockStyle.Fill
            Controls.Add(cmdShowReport)
            Controls.Add(dtpTo)
            Controls.Add(dtpFrom)
            Controls.Add(cmbReports)
            AddHandler cmdShowReport.Click, Sub() RunReport()
            FilterReports(String.Empty)
        End Sub

        ''' <summary>The project's data source whose connection the control was given.</summary>
        Public ReadOnly Property DataSource As ISH.XMLStructure.ISHDataSource
        Public ReadOnly Property SQLParameters As New NameValueCollection
        Public ReadOnly Property ReportParameters As New List(Of ReportParameter)
        Public ReadOnly Property DataSources As New Dictionary(Of String, DataTable)
        Public ReadOnly Property ReportViewer As New ReportViewer

        Public Property SelGesEnabled As Boolean = True
        Public Property SelObjEnabled As Boolean = True
        Public Property SelLiegEnabled As Boolean = True
        Public Property SelectionLigObjSelVisible As Boolean = True
        Public Property SelectionObjectComboVisible As Boolean = True

        Public Property ShowReportsEnabledState As Boolean
            Get
                Return cmbReports.Enabled
            End Get
            Set(value As Boolean)
                cmbReports.Enabled = value
            End Set
        End Property

        Public Property CmdShowReportEnabled As Boolean
            Get
                Return cmdShowReport.Enabled
            End Get
            Set(value As Boolean)
                cmdShowReport.Enabled = value
            End Set
        End Property

        ''' <summary>The chosen template by name (without extension).</summary>
        Public Property SelectedReport As String
            Get
                Return If(cmbReports.SelectedItem, String.Empty).ToString()
            End Get
            Set(value As String)
                cmbReports.SelectedItem = cmbReports.Items.Cast(Of String)().FirstOrDefault(Function(n) String.Equals(n, value, StringComparison.OrdinalIgnoreCase))
            End Set
        End Property

        Public Sub SetEnabledStatusAll(enabled As Boolean)
            For Each ctl As Control In Controls
                ctl.Enabled = enabled
            Next
        End Sub

        ''' <summary>The control has no window arrangement buttons.</summary>
        Public Sub HideArrangeButtons()
        End Sub

        ''' <summary>Lists only the templates whose name contains the text and selects the first.</summary>
        Public Sub FilterReports(nameFilter As String)
            cmbReports.Items.Clear()
            For Each reportName In TemplateFiles().Select(Function(f) Path.GetFileNameWithoutExtension(f)).Distinct()
                If reportName.IndexOf(nameFilter, StringComparison.OrdinalIgnoreCase) >= 0 Then cmbReports.Items.Add(reportName)
            Next
            If cmbReports.Items.Count > 0 Then cmbReports.SelectedIndex = 0
        End Sub

        Public Sub ShowDateControls()
            ShowDateControls(Date.Today, Date.Today)
        End Sub

        Public Sub ShowDateControls(dateFrom As Date, dateTo As Date)
            dtpFrom.Value = dateFrom
            dtpTo.Value = dateTo
            dtpFrom.Visible = True
            dtpTo.Visible = True
        End Sub

        ''' <summary>
        ''' Hands each data source of the chosen template to the handlers (a Word or Excel template
        ''' once, without data) and keeps the data that they put into UpdatedData.
        ''' </summary>
        Public Sub RunReport()
            Dim templatePath = TemplateFiles().FirstOrDefault(Function(f) String.Equals(Path.GetFileNameWithoutExtension(f), SelectedReport, StringComparison.OrdinalIgnoreCase))
            If templatePath Is Nothing Then
                Throw New FileNotFoundException("No report template """ & SelectedReport & """ in " & m_ReportsRoot)
            End If
            Dim type = TemplateType(templatePath)
            If type <> UpdateReportDataSetEventArgs.ReportTypes.Report Then
                OnUpdateReportDataSet(New ISH.BLL.DRARALIO.UpdateReportDataSetEventArgs(templatePath, type, Nothing))
                Return
            End If
            For Each sourceName In DataSources.Keys.ToList()
                Dim e As New ISH.BLL.DRARALIO.UpdateReportDataSetEventArgs(templatePath, type, DataSources(sourceName))
                OnUpdateReportDataSet(e)
                If e.UpdatedData IsNot Nothing Then DataSources(sourceName) = e.UpdatedData
            Next
        End Sub

        Protected Overridable Sub OnUpdateReportDataSet(e As ISH.BLL.DRARALIO.UpdateReportDataSetEventArgs)
            e.Ds = DataSource
            RaiseEvent UpdateReportDataSetEvent(Me, e)
        End Sub

        Private Function TemplateFiles() As IEnumerable(Of String)
            If String.IsNullOrEmpty(m_ReportsRoot) OrElse Not Directory.Exists(m_ReportsRoot) Then Return New String() {}
            Return Directory.EnumerateFiles(m_ReportsRoot, "*", SearchOption.AllDirectories) _
                .Where(Function(f) TemplateExtensions.Contains(Path.GetExtension(f).ToLowerInvariant())) _
                .Where(Function(f) Path.GetFileName(f).StartsWith(m_ReportKey, StringComparison.OrdinalIgnoreCase) OrElse
                                   Path.GetDirectoryName(f).Split(Path.DirectorySeparatorChar).Contains(m_ReportKey, StringComparer.OrdinalIgnoreCase)) _
                .OrderBy(Function(f) f)
        End Function

        Private Shared Function TemplateType(file As String) As UpdateReportDataSetEventArgs.ReportTypes
            Select Case Path.GetExtension(file).ToLowerInvariant()
                Case ".docx", ".dotx"
                    Return UpdateReportDataSetEventArgs.ReportTypes.Word
                Case ".xlsx", ".xltx"
                    Return UpdateReportDataSetEventArgs.ReportTypes.Excel
                Case Else
                    Return UpdateReportDataSetEventArgs.ReportTypes.Report
            End Select
        End Function
    End Class

End Namespace

Namespace ISH.BLL.DRARALIO

    Public Enum ReportWindowStyle
        NormalSize
        Popup
        PossibleWorksheets
        ShowNewWindows
    End Enum

    Public Enum EnumReportAusgabe
        ReportAusgabeUndefiniert
        VORName
        rptAusgabe_Preview
    End Enum

    Public Class UpdateReportDataSetEventArgs
        Inherits ISH.BLL.Reporting.UpdateReportDataSetEventArgs

        Public Sub New(reportPath As String, reportType As ReportTypes, data As DataTable)
            MyBase.New(reportPath, reportType, data)
        End Sub
    End Class

    Public Delegate Sub UpdateReportDataSetEventHandler(sender As Object, e As UpdateReportDataSetEventArgs)

    ''' <summary>The reports window: a form around one reports control.</summary>
    Public Class FReports
        Inherits Form

        Public Enum FilterScope
            All
            Selection
        End Enum

        Public Event UpdateReportDataSetEvent As UpdateReportDataSetEventHandler
        Public Event ArrangeReportWindows As EventHandler
        Public Event MinimizeReportWindows As EventHandler
        Public Event RestoreReportWindows As EventHandler
        Public Event ProcessSubReport As EventHandler(Of SubreportProcessingEventArgs)

        Public Sub New(reportsRoot As String, reportKey As String, keys As String(), connection As DbConnection,
                       rkvKeys As String, userName As String, windowStyle As ReportWindowStyle, ausgabe As EnumReportAusgabe)
            ReportControl = New ISH.BLL.Reporting.ucReports(reportsRoot, reportKey, keys, connection, rkvKeys, userName,
                                                           CType(windowStyle, ISH.BLL.Reporting.ReportWindowStyle),
                                                           CType(ausgabe, ISH.BLL.Reporting.EnumReportAusgabe)) With {.Dock = DockStyle.Fill}
            Controls.Add(ReportControl)
            AddHandler ReportControl.UpdateReportDataSetEvent,
                Sub(sender, e) RaiseEvent UpdateReportDataSetEvent(Me, CType(e, UpdateReportDataSetEventArgs))
            If windowStyle = ReportWindowStyle.Popup Then FormBorderStyle = FormBorderStyle.SizableToolWindow
        End Sub

        Public ReadOnly Property ReportControl As ISH.BLL.Reporting.ucReports

        Public Property Filter As FilterScope

        Public ReadOnly Property ReportParameters As List(Of ReportParameter)
            Get
                Return ReportControl.ReportParameters
            End Get
        End Property

        Public Property SelectedReport As String
            Get
                Return ReportControl.SelectedReport
            End Get
            Set(value As String)
                ReportControl.SelectedReport = value
            End Set
        End Property

        Public Property SelectReportEnabled As Boolean
            Get
                Return ReportControl.ShowReportsEnabledState
            End Get
            Set(value As Boolean)
                ReportControl.ShowReportsEnabledState = value
            End Set
        End Property

        Public Sub RunReport()
            ReportControl.RunReport()
        End Sub
    End Class

End Namespace
