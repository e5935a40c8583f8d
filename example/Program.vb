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
        If isNew Then DeleteSchemaFiles(file)

        ' The project's data sources: TORRANOR's, and the host's own on the same database.
        Dim ds As New ISHDataSource(dataSourceName, file)
        If isNew Then RunScripts(ds, "Schema.")
        If isNew Then RunScripts(ds, "Data.")
        XMLProject.Open(ds, New ISHDataSource("DRARALIO_SQLServer", file))
        Console.WriteLine("Data source '{0}' opened: {1}{2}", dataSourceName, file, If(isNew, " (new: schemas and start data created)", ""))

        Dim user As New Secure.Interface.SecureUser With {.ID = CInt(settings("UserId")), .PNR = settings("UserPNR"), .Name = settings("UserName")}
        GrantStartGroup(ds, user.ID)
        Dim policies = settings.AllKeys.Where(Function(k) k.StartsWith("HostPolicy.")).ToDictionary(Function(k) k.Substring("HostPolicy.".Length), Function(k) settings(k))
        Dim manager As New PlugInManager(New HostSecurityProvider(user, policies))

        ' The host's window with its main menu and the drawing viewer's context menu, which it hands to the plug-ins.
        Dim window As New Form With {.Text = "TORRANOR", .Width = 1024, .Height = 768}
        Dim mainMenu As New MenuStrip
        Dim viewerMenu As New ContextMenuStrip
        Try
            manager.LoadPlugIn(New GarlaRen.TORRANORLoader())
        Catch ex As Exception
            ' As the host does with a plug-in that fails to load: it says so, and TORRANOR's panel stays away.
            Console.WriteLine("TORRANOR can't be loaded: {0}", ex.Message)
            Return
        End Try
        manager.SetExtensionPoint("RKVView.MainMenu", mainMenu)
        manager.SetExtensionPoint("RKVView.ViewerContextMenu", viewerMenu)
        Try
            Console.WriteLine("TORRANOR loaded: {0} application space(s) for user {1}", AppSpaceCount(), user.Name)
        Catch ex As Exception
            Console.WriteLine("TORRANOR's application spaces can't be read here: {0}", ex.Message)
        End Try
        ' The host has its window now: errors and notices are shown in message boxes.
        ISH.LogHandler.ShowMessages = True
        ShowPanel(window, mainMenu, viewerMenu)
    End Sub

    ''' <summary>In a method of its own: reading the spaces loads the core's WPF-holding infrastructure, which Mono can't.</summary>
    Private Function AppSpaceCount() As Integer
        Return TORRANOR.Framework.Core.Infrastructure.AppSpaces.Count
    End Function

    ''' <summary>TORRANOR's panel in a dock window of the host.</summary>
    Private Sub ShowPanel(window As Form, mainMenu As MenuStrip, viewerMenu As ContextMenuStrip)
        Dim dockPanel As New DockPanel With {.Dock = DockStyle.Fill, .DocumentStyle = DocumentStyle.DockingWindow}
        dockPanel.Theme = CType(Activator.CreateInstance(GetType(DockPanel).Assembly.GetType("WeifenLuo.WinFormsUI.Docking.DefaultTheme"), True), ThemeBase)
        dockPanel.ContextMenuStrip = viewerMenu
        window.Controls.Add(dockPanel)
        window.Controls.Add(mainMenu)
        window.MainMenuStrip = mainMenu
        Dim panel As New DockContent With {.Text = "TORRANOR"}
        panel.Controls.Add(New GarlaRen.RBMain With {.Dock = DockStyle.Fill})
        panel.Show(dockPanel, DockState.DockLeft)
        Application.Run(window)
    End Sub

    ''' <summary>A new database file comes with new schema files: those left from an earlier one go.</summary>
    Private Sub DeleteSchemaFiles(file As String)
        For Each schema In ISHDataSource.Schemas
            Dim schemaFile = Path.Combine(Path.GetDirectoryName(file), Path.GetFileNameWithoutExtension(file) & "." & schema & Path.GetExtension(file))
            If IO.File.Exists(schemaFile) Then IO.File.Delete(schemaFile)
        Next
    End Sub

    ''' <summary>Runs every shipped script whose resource name starts with the prefix (the schemas, then the start data) on a new database.</summary>
    Private Sub RunScripts(ds As ISHDataSource, prefix As String)
        Dim baseDir = AppDomain.CurrentDomain.BaseDirectory
        Dim files = SchemaAssemblies.Select(Function(name) Path.Combine(baseDir, name)).Concat(Directory.GetFiles(Path.Combine(baseDir, "TORRANORModules"), "*.dll"))
        For Each asm In files.Select(Function(f) Assembly.LoadFrom(f))
            For Each resource In asm.GetManifestResourceNames.Where(Function(n) n.StartsWith(prefix) AndAlso n.EndsWith(".sql")).OrderBy(Function(n) n)
                Using reader As New StreamReader(asm.GetManifestResourceStream(resource))
                    ds.ExcecuteNonQuery(reader.ReadToEnd)
                End Using
            Next
        Next
    End Sub

    ''' <summary>
    ''' The host's administration of the start user: a group holding him with every application space, every command
    ''' and every root element's subtree of the database. Run at each start, so that the commands that the modules
    ''' registered and the root elements made at the last start are his too.
    ''' </summary>
    Private Sub GrantStartGroup(ds As ISHDataSource, userId As Integer)
        Using reader As New StreamReader(GetType(Program).Assembly.GetManifestResourceStream("StartGroup.sql"))
            ds.ExcecuteNonQuery(reader.ReadToEnd, ds.GetNewParameter("@userId", userId), ds.GetNewParameter("@groupId", 1))
        End Using
    End Sub

End Module
