' Holds the application-wide caches of commands, edit types, images, image assignments and
' application spaces, along with each space's WPF control and bootstrapper. Initialize fills them
' for the desktop client in a fixed order: localization, IoC, commands, edits, images, then app
' spaces. Images must be loaded before app spaces are built, because each space takes its icon
' from the assignment table under the key APPSPACE_ICO. InitializeWeb runs a reduced sequence that
' creates no bootstrappers or controls. When one app space fails to build, its entries are removed
' and the loop goes on with the next row.
Imports ISH.BLL.Localization
Imports ISH.LogHandler
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports Secure.Interface
Imports ISH.BLL.Interfaces
Imports Microsoft.Practices.Prism.Logging
Imports Microsoft.Practices.Unity


Public Class InfrastructureContainer
    Implements ITorranorInfrastructureContainer

    ''' <summary>
    ''' Set to True only at the end of Initialize or InitializeWeb, but the public setter lets
    ''' callers change it at any time.
    ''' </summary>
    Public Property IsInitialized As Boolean Implements ITorranorInfrastructureContainer.IsInitialized
        Get
            Return m_IsInitialized
        End Get
        Set(value As Boolean)
            m_IsInitialized = value
        End Set
    End Property
    Private m_IsInitialized As Boolean = False


    ''' <summary>
    ''' Liste aller AppSpaces
    ''' </summary>
    Public ReadOnly Property AppSpaces As Dictionary(Of Guid, ApplicationSpace) Implements ITorranorInfrastructureContainer.AppSpaces

        Get
            Return m_AppSpaces
        End Get

    End Property
    Private m_AppSpaces As New Dictionary(Of Guid, ApplicationSpace)

    ''' <summary>
    ''' Bootstrappers keyed by app space UID, kept in step with m_AppSpaceControls; only the desktop
    ''' path fills it, and it has no public accessor.
    ''' </summary>
    Private m_AppSpaceBootStrappes As New Dictionary(Of Guid, AppSpaceBootStrapper)


    ''' <summary>
    ''' Liste der UserControls für die AppSpaces
    ''' </summary>
    Public ReadOnly Property AppSpaceControls As Dictionary(Of Guid, System.Windows.Controls.UserControl) Implements ITorranorInfrastructureContainer.AppSpaceControls

        Get
            Return m_AppSpaceControls
        End Get

    End Property
    Private m_AppSpaceControls As New Dictionary(Of Guid, System.Windows.Controls.UserControl)


    ''' <summary>
    ''' Liste der Kommandos der Applikation
    ''' </summary>
    Public ReadOnly Property Commands As Dictionary(Of String, DataRow) Implements ITorranorInfrastructureContainer.Commands

        Get
            Return m_Commands
        End Get

    End Property
    Private m_Commands As New Dictionary(Of String, DataRow)


    ''' <summary>
    ''' Die Liste aller Datenerfassungstypen des Systems.
    ''' </summary>
    ''' <remarks>Recherchetypen werden in den ApplicationSpaces abgelegt.</remarks>
    Public ReadOnly Property Edits As Dictionary(Of Guid, TypeEdit) Implements ITorranorInfrastructureContainer.Edits
        Get
            Return m_Edits
        End Get
    End Property
    Private m_Edits As New Dictionary(Of Guid, TypeEdit)


    Public ReadOnly Property Images As Dictionary(Of Guid, TORRANORImage) Implements ITorranorInfrastructureContainer.Images
        Get
            Return m_Images
        End Get
    End Property
    Private m_Images As New Dictionary(Of Guid, TORRANORImage)

    ''' <summary>
    ''' Liste der Bildzuweisungen zu einem XKey und einer Xid. 
    ''' Die erste Hashtable ist nach XKey einsortiert und enthält eine Liste mit den Zuweiungen für eine XId. 
    ''' </summary>
    Public ReadOnly Property ImageAssigns As Dictionary(Of String, Dictionary(Of String, List(Of TORRANORImageAssign))) Implements ITorranorInfrastructureContainer.ImageAssigns
        Get
            Return m_ImageAssigns
        End Get
    End Property
    ''' <summary>
    ''' Outer key is XKey, inner key is XId, and each list holds every assignment for that pair.
    ''' AddAssign is the only shown code that adds to it, creating missing levels as it goes.
    ''' </summary>
    Private m_ImageAssigns As New Dictionary(Of String, Dictionary(Of String, List(Of TORRANORImageAssign)))

    ''' <summary>
    ''' Initialisiert alle Elemente im Infrastructure-Bereich.
    ''' </summary>
    Public Sub Initialize(ds As ISH.XMLStructure.ISHDataSource, PM As PlugInManager)
        ' Order matters: BuildAppSpaces reads ImageAssigns, which LoadImages fills, and the
        ' commands and IoC container exist before any app space initializes.
        LogPerfInfo(GetType(InfrastructureContainer), "InfrastructureContainer", "Begin init.")

        WPFBindingExtensions.Init()

        Dim language As String
        ' Falls back to "de-AT" when the property service has no value for this key.
        language = ISH.PropertyService.[Get](Of String)("RKVView.Core.Language", "de-AT")
        ISHResourceManager.Initialize(ds, language, Nothing)
        LogPerfInfo(GetType(InfrastructureContainer), "InfrastructureContainer", "Resourcemanager initialized.")

        ' Each call builds a fresh container, so calling Initialize again discards earlier
        ' registrations.
        InitializeIoC(ds)
        LogPerfInfo(GetType(InfrastructureContainer), "InfrastructureContainer", "IoC initialized.")

        BuildCommands(ds)
        LogPerfInfo(GetType(InfrastructureContainer), "InfrastructureContainer", "Commands initialized.")

        LoadEdits(ds)
        LogPerfInfo(GetType(InfrastructureContainer), "InfrastructureContainer", "Edits loaded.")

        LoadImages(ds)
        LogPerfInfo(GetType(InfrastructureContainer), "InfrastructureContainer", "Images loaded.")

        BuildAppSpaces(ds, PM)
        LogPerfInfo(GetType(InfrastructureContainer), "InfrastructureContainer", "AppSpaces built.")

        ' Reached only if no step throws. Errors for individual app spaces are caught inside
        ' BuildAppSpaces and do not keep the flag False, but a failure in any earlier step does.
        m_IsInitialized = True
    End Sub


    ''' <summary>
    ''' Web variant: it skips localization, edits, images and bootstrappers, and takes the user id
    ''' and security provider directly instead of from a PlugInManager.
    ''' </summary>
    Public Sub InitializeWeb(ds As ISHDataSource, userId As Integer, secProvider As ISecurityProvider)
        InitializeIoC(ds)
        BuildCommands(ds)
        BuildAppSpacesWeb(ds, userId, secProvider)
        m_IsInitialized = True
    End Sub


    ''' <summary>
    ''' Initialisiert den IoC Bereich (UnityContainer). 
    ''' </summary>
    Private Sub InitializeIoC(ds As ISHDataSource)
        ' Replaces any earlier container; the only registration is the data source, under an empty
        ' name.
        m_UnityContainer = New UnityContainer()

        m_UnityContainer.RegisterInstance(GetType(ISHDataSource), String.Empty, ds)
    End Sub

    Private m_UnityContainer As UnityContainer


    ''' <summary>
    ''' Lädt alle Systemkommandos.
    ''' </summary>
    Private Sub BuildCommands(ds As ISHDataSource)

        Dim _DT As DataTable = DataCommands.GetCommands(ds)

        ' Cleared before refilling so that a repeated call reloads instead of accumulating. A
        ' duplicate NAME value makes Add throw and leaves the dictionary partly filled.
        m_Commands.Clear()

        For Each _Row In _DT.Rows
            ' The value of the NAME column is the key, and the whole row is stored as the value.
            m_Commands.Add(_Row("NAME"), _Row)
        Next

    End Sub


    ''' <summary>
    ''' Lädt alle Bytetypen (technisch).
    ''' </summary>
    Public Sub LoadEdits(ds As ISHDataSource)

        Dim _List As List(Of TypeEdit) = DataTypes.SelectEdits(ds, Nothing, Nothing, Nothing)

        m_Edits.Clear()

        ' When the selection returns Nothing, Edits simply stays empty.
        If _List IsNot Nothing Then

            For Each _TE As TypeEdit In _List

                ' Two edits with the same Id make Add throw, stopping the load partway.
                m_Edits.Add(_TE.Id, _TE)

            Next

        End If

    End Sub


    ''' <summary>
    ''' Lädt alle Bilder und Bildzuweisungen aus der Resource-Datei (XKEY=RES). 
    ''' </summary>
    Public Sub LoadImages(ds As ISHDataSource)
        ' Assigns a new dictionary instead of clearing the old one, so a caller still holding the
        ' earlier Images reference keeps the old contents.
        m_Images = DataImages.SelectImages(ds)

        m_ImageAssigns.Clear()

        ' Passes this container in, and each returned assignment is then filed through AddAssign
        ' into the two-level table.
        Dim _IAs = DataImages.SelectImageAssignes(ds, Me)

        For Each _IA In _IAs.Values

            AddAssign(_IA)

        Next

    End Sub


    ''' <summary>
    ''' Ein Bild einer XId (Dokumenttyp) zuweisen.
    ''' </summary>
    Public Sub AddAssign(assign As TORRANORImageAssign)

        ' Creates the missing XKey and XId levels on demand, so callers need no prior setup.
        If Not m_ImageAssigns.ContainsKey(assign.XKey) Then
            m_ImageAssigns.Add(assign.XKey, New Dictionary(Of String, List(Of TORRANORImageAssign)))
        End If

        If Not m_ImageAssigns(assign.XKey).ContainsKey(assign.XId) Then
            m_ImageAssigns(assign.XKey).Add(assign.XId, New List(Of TORRANORImageAssign))
        End If

        ' Duplicates are not checked: adding the same assignment twice stores it twice.
        m_ImageAssigns(assign.XKey)(assign.XId).Add(assign)

    End Sub


    ''' <summary>
    ''' Eine Bildzuweisung entfernen
    ''' </summary>
    Public Sub RemoveImageAssign(assign As TORRANORImageAssign)
        ' Does nothing when either key is missing. Emptied lists and inner dictionaries are left
        ' in place.
        If m_ImageAssigns.ContainsKey(assign.XKey) AndAlso
            m_ImageAssigns(assign.XKey).ContainsKey(assign.XId) Then

            ' Walking backwards lets removals shift only entries that have already been checked,
            ' so every assignment with a matching Id is removed.
            For i = m_ImageAssigns(assign.XKey)(assign.XId).Count - 1 To 0 Step -1
                Dim check = m_ImageAssigns(assign.XKey)(assign.XId)(i)
                If check.Id = assign.Id Then
                    m_ImageAssigns(assign.XKey)(assign.XId).Remove(check)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Lädt alle AppSpaces aus der XKEY auf von der Resource.
    ''' Das Icon wird als Bildzuweisung vom Typ XKEY APPSPACE_ICO geführt.
    ''' </summary>
    ''' <param name="ds">Datasource</param>
    Private Sub BuildAppSpaces(ds As ISHDataSource, PM As PlugInManager)
        ' Rows are selected for the ID of the plug-in manager's current user.
        Dim appspaces As DataTable = DataAppSpaces.SelectAppSpaces(ds, PM.SecurityProvider.CurrentUser.ID)

        ' All three tables are cleared together because they are keyed by the same UIDs and must
        ' stay in step.
        m_AppSpaceControls.Clear()
        m_AppSpaceBootStrappes.Clear()
        m_AppSpaces.Clear()
        For Each appspace In appspaces.Rows
            Dim name As String
            Try
                name = appspace("NAME").ToString()

                LogPerfInfo(GetType(InfrastructureContainer), name, "Begin init Appspace.")

                ' Da die Images im Resource verwaltet werden, kann es sein dass das aktuell
                ' geladene Image nicht mehr exisitert.
                Dim image As TORRANORImageAssign = Nothing
                ' When several icon assignments exist for the UID, the first one in the list is
                ' used. Without one, the space is built with Nothing as its image.
                If ImageAssigns.ContainsKey("APPSPACE_ICO") AndAlso
                    ImageAssigns("APPSPACE_ICO").ContainsKey(appspace("APPSPACE_UID").ToString()) AndAlso
                    ImageAssigns("APPSPACE_ICO")(appspace("APPSPACE_UID").ToString()).Count > 0 Then
                    image = ImageAssigns("APPSPACE_ICO")(appspace("APPSPACE_UID").ToString())(0)
                End If

                Dim appspaceobj As ApplicationSpace = New ApplicationSpace(appspace("APPSPACE_UID"), name, appspace("TABNAME").ToString(), appspace("COMMENT").ToString(), CType(appspace("CONTENT"), String), appspace("DOCUMENTROOTFOLDER").ToString(), image, appspace("HELPLINK").ToString(), CType(appspace("IsGlobal"), Boolean), appspace("TemplateType").ToString())
                ' The space is added before security and initialization run, which is why the
                ' Catch block must remove it again on failure.
                m_AppSpaces.Add(appspace("APPSPACE_UID"), appspaceobj)

                appspaceobj.SecurityProvider = New SecurityProvider(ds, appspaceobj, PM.SecurityProvider)

                LogPerfInfo(GetType(InfrastructureContainer), name, "SecProvider initialized.")

                Dim sortType As Short = 0
                ' TryParse leaves sortType at 0 when it fails. A setting of "3" applies only if 3
                ' is a defined PIDXEntrySortTypeEnum value, while "abc" or "0" keeps the space's
                ' default.
                Short.TryParse(DataSettings.SelectSetting(ds, "APPSPACE_" & appspaceobj.Id.ToString(), "APPSPACE_DEFAULTSORTTYPE", appspaceobj.Id), sortType)
                If sortType > 0 AndAlso [Enum].IsDefined(GetType(PIDXEntrySortTypeEnum), sortType) Then
                    appspaceobj.DefaultSortType = CType(sortType, PIDXEntrySortTypeEnum)
                End If

                ' Receives this container, so it can read the commands, edits and images loaded
                ' above.
                appspaceobj.Initialize(ds, Me)

                LogPerfInfo(GetType(InfrastructureContainer), name, "Appspace initialized.")

                Dim bootstrapper As New AppSpaceBootStrapper(ds, PM, appspaceobj, CType(appspace("CONTENT"), String))
                bootstrapper.Run()

                LogPerfInfo(GetType(InfrastructureContainer), name, "Appspacebootstrapper loaded und running.")

                ' Called after the last performance log for this space, which was keyed by its
                ' name.
                DestroyPerfCounter(name)

                m_AppSpaceBootStrappes.Add(appspace("APPSPACE_UID"), bootstrapper)
                ' If ShellView is not a UserControl, the cast throws. The Catch then removes the
                ' space and the bootstrapper already stored on the line before.
                m_AppSpaceControls.Add(appspace("APPSPACE_UID"), CType(bootstrapper.ShellView, System.Windows.Controls.UserControl))

            Catch ex As Exception
                ' The error is shown to the user, then every entry stored for this UID is removed
                ' so that no half-built space remains, and the loop continues.
                ShowError(GetType(Infrastructure), "Fehler beim Laden von " & appspace("NAME").ToString() & "." & vbNewLine & ex.Message, ex)
                If m_AppSpaces.ContainsKey(appspace("APPSPACE_UID")) Then
                    m_AppSpaces.Remove(appspace("APPSPACE_UID"))
                End If
                If m_AppSpaceBootStrappes.ContainsKey(appspace("APPSPACE_UID")) Then
                    m_AppSpaceBootStrappes.Remove(appspace("APPSPACE_UID"))
                End If
                If m_AppSpaceControls.ContainsKey(appspace("APPSPACE_UID")) Then
                    m_AppSpaceControls.Remove(appspace("APPSPACE_UID"))
                End If
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Same row handling as BuildAppSpaces, but without perf logging, bootstrappers or controls,
    ''' and errors are logged instead of shown.
    ''' </summary>
    Private Sub BuildAppSpacesWeb(ds As ISHDataSource, userId As Integer, secProvider As ISecurityProvider)
        Dim appspaces As DataTable = DataAppSpaces.SelectAppSpaces(ds, userId)

        ' Only the app space table is cleared, since this path never fills the control or
        ' bootstrapper tables.
        m_AppSpaces.Clear()

        For Each appspace In appspaces.Rows
            Try
                Dim image As TORRANORImageAssign = Nothing
                If ImageAssigns.ContainsKey("APPSPACE_ICO") AndAlso
                    ImageAssigns("APPSPACE_ICO").ContainsKey(appspace("APPSPACE_UID").ToString()) AndAlso
                    ImageAssigns("APPSPACE_ICO")(appspace("APPSPACE_UID").ToString()).Count > 0 Then
                    image = ImageAssigns("APPSPACE_ICO")(appspace("APPSPACE_UID").ToString())(0)
                End If

                Dim appspaceobj As New ApplicationSpace(appspace("APPSPACE_UID"), appspace("NAME").ToString(), appspace("TABNAME").ToString(), appspace("COMMENT").ToString(), CType(appspace("CONTENT"), String), appspace("DOCUMENTROOTFOLDER").ToString(), image,
                                                        appspace("HELPLINK").ToString(), CType(appspace("IsGlobal"), Boolean), appspace("TemplateType").ToString())
                m_AppSpaces.Add(appspace("APPSPACE_UID"), appspaceobj)

                ' Each space's provider wraps the security provider passed in by the web caller.
                appspaceobj.SecurityProvider = New SecurityProvider(ds, appspaceobj, secProvider)

                Dim sortType As Short = 0
                Short.TryParse(DataSettings.SelectSetting(ds, "APPSPACE_" & appspaceobj.Id.ToString(), "APPSPACE_DEFAULTSORTTYPE", appspaceobj.Id), sortType)

                If sortType > 0 AndAlso [Enum].IsDefined(GetType(PIDXEntrySortTypeEnum), sortType) Then
                    appspaceobj.DefaultSortType = CType(sortType, PIDXEntrySortTypeEnum)
                End If


                appspaceobj.Initialize(ds, Me)

            Catch ex As Exception
                ' A failed space is logged and removed, and the remaining rows still load.
                LogError(GetType(InfrastructureContainer), "Fehler beim Laden von " & appspace("NAME").ToString() & "." & vbNewLine & ex.Message, ex)

                If m_AppSpaces.ContainsKey(appspace("APPSPACE_UID")) Then
                    m_AppSpaces.Remove(appspace("APPSPACE_UID"))
                End If
            End Try
        Next
    End Sub


    ''' <summary>
    ''' Convenience overload: it wraps the string in an HID and delegates.
    ''' </summary>
    Public Function IsHidAssigned(hid As String) As Boolean

        Return IsHidAssigned(New HID(hid))

    End Function


    ''' <summary>
    ''' Returns True at the first app space whose security provider reports the HID as assigned.
    ''' With no app spaces loaded, the result is False.
    ''' </summary>
    Public Function IsHidAssigned(hid As HID) As Boolean

        For Each ascp In m_AppSpaces.Values

            If ascp.SecurityProvider.IsHidAssigned(hid) Then

                Return True

            End If

        Next

        Return False

    End Function


End Class
