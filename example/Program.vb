Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports WeifenLuo.WinFormsUI.Docking

''' <summary>
''' Does the host program's part: opens the project with the data source that the plug-in's setting names, signs the
''' configured user in, loads TORRANOR's loader into the plug-in manager and shows TORRANOR's panel in a dock window.
''' </summary>
Module Program

    Private ReadOnly SchemaAssemblies As String() = {"ISH.dll", "Markup.Core.dll", "TORRANOR.Framework.Core.dll", "GarlaRen.dll"}

    <STAThread>
    Sub Main()
        Dim settings = ConfigurationManager.AppSettings
        Dim garlaRenSettings = CType(ConfigurationManager.GetSection("applicationSettings/GarlaRen.My.MySettings"), ClientSettingsSection)
        Dim dataSourceName = garlaRenSettings.Settings.Get("DataSource").Value.ValueXml.InnerText
        Dim file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, settings("DatabaseFile"))
        Dim isNew = Not IO.File.Exists(file)

        Dim ds As New ISHDataSource(dataSourceName, file)
        If isNew Then CreateSchemas(ds)
        XMLProject.Open(ds)
        Console.WriteLine("Data source '{0}' opened: {1}", dataSourceName, file)

        Dim user As New Secure.Interface.SecureUser With {.ID = CInt(settings("UserId")), .PNR = settings("UserPNR"), .Name = settings("UserName")}
        Dim manager As New PlugInManager(New HostSecurityProvider(user))
        manager.LoadPlugIn(New GarlaRen.TORRANORLoader())
        Console.WriteLine("TORRANOR loaded: {0} application space(s) for user {1}", TORRANOR.Framework.Core.Infrastructure.AppSpaces.Count, user.Name)
        ShowPanel()
    End Sub

    ''' <summary>TORRANOR's panel in a dock window of the host.</summary>
    Private Sub ShowPanel()
        Dim window As New Form With {.Text = "TORRANOR", .Width = 1024, .Height = 768}
        Dim dockPanel As New DockPanel With {.Dock = DockStyle.Fill, .DocumentStyle = DocumentStyle.DockingWindow}
        dockPanel.Theme = CType(Activator.CreateInstance(GetType(DockPanel).Assembly.GetType("WeifenLuo.WinFormsUI.Docking.DefaultTheme"), True), ThemeBase)
        window.Controls.Add(dockPanel)
        Dim panel As New DockContent With {.Text = "TORRANOR"}
        panel.Controls.Add(New GarlaRen.RBMain With {.Dock = DockStyle.Fill})
        panel.Show(dockPanel, DockState.DockLeft)
        Application.Run(window)
    End Sub

    ''' <summary>Runs every shipped CREATE TABLE script on a new database.</summary>
    Private Sub CreateSchemas(ds As ISHDataSource)
        Dim baseDir = AppDomain.CurrentDomain.BaseDirectory
        Dim files = SchemaAssemblies.Select(Function(name) Path.Combine(baseDir, name)).Concat(Directory.GetFiles(Path.Combine(baseDir, "TORRANORModules"), "*.dll"))
        For Each asm In files.Select(Function(f) Assembly.LoadFrom(f))
            For Each resource In asm.GetManifestResourceNames.Where(Function(n) n.StartsWith("Schema.") AndAlso n.EndsWith(".sql")).OrderBy(Function(n) n)
                Using reader As New StreamReader(asm.GetManifestResourceStream(resource))
                    ds.ExcecuteNonQuery(reader.ReadToEnd)
                End Using
            Next
        Next
    End Sub

End Module
