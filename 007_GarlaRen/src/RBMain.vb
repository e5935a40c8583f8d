' Plug-in control that lists the registered application spaces in a selector and opens each one as
' a docked window, hosting the space's WPF control through an ElementHost. Open windows are
' tracked in the shared AppSpaceDocks dictionary by space Id, and the space's IsLoaded flag is
' kept in step with it. Closing a window undoes both and detaches the WPF control so it can be
' hosted again. A "TORRANOR_SelectInTree" session value opens or activates the named space, looks
' the element up in the project's first data source and runs that space's select-in-object-tree
' command on it.
Imports TORRANOR.Framework.Core
Imports ISH.PlugInLib
Imports WeifenLuo.WinFormsUI.Docking
Imports ISH.SessionService
Imports ISH.XMLStructure
Imports System.Data

Public Class RBMain
    Inherits ISH.PlugInLib.AbstractPlugInUC

    Private m_ds As ISHDataSource
    Private m_TORRANORDataProvider As TORRANORDataProvider
    Private m_ElementsView As DataView = Nothing
    Private m_Log As log4net.ILog
    Private m_SelectInTreeCommand As UICommand

    ''' <summary>
    ''' Shared by every instance; OpenAppSpace adds an entry when a window opens and CloseAppSpace
    ''' removes it.
    ''' </summary>
    Friend Shared AppSpaceDocks As New System.Collections.Generic.Dictionary(Of Guid, DockContentTemplate)

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' The logger is taken from the TORRANORLoader type, so entries appear under that logger's
        ' name.
        m_Log = log4net.LogManager.GetLogger(GetType(TORRANORLoader))

        ' Runs before the Load handler and before the session handler is attached, since
        ' OnSessionValueChanged reads m_ds.
        OpenDataSource()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        AddHandler ISH.SessionService.SessionValueChanged, AddressOf OnSessionValueChanged
    End Sub


    Private Sub RBMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        OpenUserAppSpaces()
    End Sub


    Private Sub OpenDataSource()

        ' Only the first data source of the active project is used for element lookups.
        m_ds = CType(XMLProject.ActiveProject.DataSources(0), ISHDataSource)

    End Sub

    Private Sub OpenUserAppSpaces()
        Try

            ' The array's upper bound is Count - 1, so three spaces give indices 0 to 2 and no
            ' spaces give an empty array.
            Dim lst(Infrastructure.AppSpaces.Count - 1) As ApplicationSpace
            Infrastructure.AppSpaces.Values.CopyTo(lst, 0)
            AppSpaceSelector.lstAppSpaces.ItemsSource = lst

            AddHandler AppSpaceSelector.OpenAppSpace, AddressOf OpenAppSpace

        Catch ex As Exception

        End Try
    End Sub
    Private Sub OpenAppSpace(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)


        Try

            ' The sender must be a WPF Button whose Tag holds the space; OnSessionValueChanged
            ' builds such a button to reuse this path.
            Dim AppSpace As ApplicationSpace = DirectCast(DirectCast(sender, System.Windows.Controls.Button).Tag, ApplicationSpace)
            ' The control comes from Infrastructure and is reused on each opening; CloseAppSpace
            ' detaches it so it can be hosted again.
            Dim spaceControl As System.Windows.Controls.UserControl = Infrastructure.AppSpaceControls(AppSpace.Id)


            Dim NewForm As New DockContentTemplate(AppSpace)
            Dim eleHost As New System.Windows.Forms.Integration.ElementHost()

            eleHost.Child = spaceControl
            eleHost.Dock = System.Windows.Forms.DockStyle.Fill
            NewForm.Controls.Add(eleHost)
            NewForm.TabText = AppSpace.TabName
            ' Docks into the same panel as the window that holds this control, so ParentForm must
            ' be a DockContent.
            NewForm.DockPanel = DirectCast(ParentForm, DockContent).DockPanel

            NewForm.Tag = AppSpace
            If AppSpace.Image IsNot Nothing Then
                NewForm.Icon = TORRANOR.Framework.Core.DataImages.GetIcon(AppSpace.Image.Image.Image)
            End If
            NewForm.Show()
            NewForm.Activate()
            ' IsLoaded and the dictionary entry are set only after the window is shown;
            ' CloseAppSpace clears both when it closes.
            AppSpace.IsLoaded = True
            AppSpaceDocks.Add(AppSpace.Id, NewForm)
            AddHandler NewForm.FormClosed, AddressOf CloseAppSpace

        Catch ex As Exception

            m_Log.Error("Fehler beim starten eines Appspaces.", ex)

            MsgBox("Fehler beim starten einer Anwendung." & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Anwendung starten...")

        End Try
    End Sub

    Private Sub CloseAppSpace(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        Dim AppSpace As ApplicationSpace = DirectCast(DirectCast(sender, System.Windows.Forms.Form).Tag, ApplicationSpace)
        Dim spaceControl As System.Windows.Controls.UserControl = Infrastructure.AppSpaceControls(AppSpace.Id)
        ' Removes the control from its logical parent panel so a later OpenAppSpace can give it to
        ' a new ElementHost.
        CType(System.Windows.LogicalTreeHelper.GetParent(spaceControl), System.Windows.Controls.Panel).Children.Remove(spaceControl)

        AppSpace.IsLoaded = False
        AppSpaceDocks.Remove(AppSpace.Id)
    End Sub


    Private Sub OnSessionValueChanged(sender As Object, e As ISH.SessionValueChangedEventArgs)
        Select Case e.Key
            Case "TORRANOR_SelectInTree" ' This value should contain the GUID and the HID of the selected element

                ' Accepts a string array or a semicolon-separated string; "id;pubHid;elemHid"
                ' splits into space Id, publication HID and element HID, and any other count is
                ' ignored.
                Dim information() As String = Nothing
                If TypeOf e.NewValue Is System.String() Then
                    information = CType(e.NewValue, String())
                ElseIf TypeOf e.NewValue Is System.String Then
                    information = CType(e.NewValue, String).Split(";"c)
                End If

                If information IsNot Nothing AndAlso information.Length = 3 Then
                    Dim appSpaceGuid As Guid
                    appSpaceGuid = New Guid(information(0).ToString())
                    Dim PublicationHid As String = information(1)
                    Dim elementHid As String = information(2)

                    If Infrastructure.AppSpaces.ContainsKey(appSpaceGuid) Then
                        Dim AppSpace As ApplicationSpace = Infrastructure.AppSpaces(appSpaceGuid)
                        ' An unloaded space is opened through the selector's path with a Button
                        ' carrying it in Tag; a loaded one is only brought to front.
                        If AppSpace.IsLoaded = False Then
                            Dim btn As New System.Windows.Controls.Button()
                            btn.Tag = AppSpace
                            OpenAppSpace(btn, New System.Windows.RoutedEventArgs)
                        Else
                            If AppSpaceDocks.ContainsKey(appSpaceGuid) Then
                                AppSpaceDocks(appSpaceGuid).Activate()
                            End If
                        End If
                        System.Threading.Thread.Sleep(100)
                        Dim elm As PIDXEntry = DataElements.SelectElement(m_ds, New HID(PublicationHid), elementHid)
                        If elm IsNot Nothing Then
                            Dim param As New SingleEntryCommandParameter(elm.HID.ToString(), elm.GUID, elm)
                            ' The cached command is fetched again only when it belongs to a
                            ' different space than the target.
                            If m_SelectInTreeCommand Is Nothing OrElse m_SelectInTreeCommand.AppSpace IsNot AppSpace Then
                                m_SelectInTreeCommand = AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
                            End If
                            m_SelectInTreeCommand.Execute(param)
                        End If
                    End If
                End If
        End Select
    End Sub

End Class
