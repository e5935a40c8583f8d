' Dialog that copies a previously opened element to a destination the user picks elsewhere in the
' application, giving the copy a new key and name. The constructor takes the source from the
' application's command history and subscribes to command-executed events. OnCommandExecuted then
' sets the destination whenever an element is edited, viewed or selected in the object tree. It
' checks that destination against the source type's templates and proposes a key. On OK the key
' and name are validated, one or several copies are made through DataElements.CopyElement, and
' TORRANOR_Object_Copy runs with the last copy's key. The subscription is released when the window
' closes.
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core
Imports System.Windows
Imports System.Windows.Media


Partial Public Class FCopyElement

#Region "Attribute"
    Dim m_ds As ISHDataSource
    Dim m_AppSpace As TORRANOR.Framework.Core.ApplicationSpace
    ''' <summary>
    ''' Key of the element being copied. It stays Nothing if no edited or viewed element was found
    ''' in the command history.
    ''' </summary>
    Dim m_CopySource As HID = Nothing
    ''' <summary>
    ''' Destination parent key. It stays Nothing until a destination passes the template check, and
    ''' it is reset to Nothing when a later selection fails that check.
    ''' </summary>
    Dim m_CopyDest As HID = Nothing
    ''' <summary>
    ''' Index entry of the source. Its TypeId selects the ObjectType used for key generation and for
    ''' the template lookup.
    ''' </summary>
    Dim m_SourceEntry As PIDXEntry
    Dim m_CommandEvent As Framework.Core.Events.CommandExecutedEvent
#End Region

#Region "Properties"
    Public ReadOnly Property SourceHID() As TORRANOR.Framework.Core.HID
        Get
            Return m_CopySource
        End Get
    End Property

    Public ReadOnly Property NewHID() As TORRANOR.Framework.Core.HID
        Get
            ' The dialog shows only the last key segment, so the destination is prefixed here:
            ' destination "A-B" with text "C" gives "A-B-C".
            Return New HID(m_CopyDest.ToString & "-" & txtNewHid.Text)
        End Get
    End Property
#End Region


    Public Sub New(ByVal container As Unity.IUnityContainer, _
                       ByVal appSpace As TORRANOR.Framework.Core.ApplicationSpace, _
                       ByVal ds As ISH.XMLStructure.ISHDataSource, _
                       ByVal eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, _
                       ByVal regionmanager As Microsoft.Practices.Prism.Regions.IRegionManager)

        InitializeComponent()
        m_ds = ds
        m_AppSpace = appSpace
        ' Passing True keeps a strong reference, so the handler stays registered until the dialog
        ' is closed.
        m_CommandEvent = eventaggregator.GetEvent(Of Framework.Core.Events.CommandExecutedEvent)
        m_CommandEvent.Subscribe(AddressOf OnCommandExecuted, True)

        ' Prüfen ob die Operation überhaupt möglich ist
        Dim Param As SingleEntryCommandParameter = Nothing
        ' The first matching entry in the history's enumeration order becomes the source; later
        ' matches are ignored.
        For Each Entry As KeyValuePair(Of String, Object) In appSpace.CommandHistory
            If Entry.Key = "TORRANOR_Object_Edit" _
                OrElse Entry.Key = "TORRANOR_Object_View" Then
                Param = Entry.Value
                Exit For
            End If
        Next

        If Param Is Nothing Then
            MsgBox("Bitte wählen Sie zuerst ein Element aus das Sie kopieren wollen.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Element kopieren...")
            ' Closing from the constructor leaves the source fields unset, and the Return skips
            ' the rest of the setup.
            Close()
            Return
        End If

        lblCopySource.Text = TORRANOR.Framework.Core.DataElements.SelectRecursiveNameFromElement(ds, Param.HID, " - ") & " (" & Param.HID.ToString & ")"

        ' Types that generate their own keys may only be re-keyed by users allowed to run
        ' TORRANOR_AlterNewHID.
        If appSpace.ObjectTypes(Param.PIDXEntry.TypeId).NewHid <> String.Empty AndAlso m_AppSpace.CanCommandExecute("TORRANOR_AlterNewHID", Nothing) = False Then
            txtNewHid.IsReadOnly = True
        End If

        txtNewName.Text = Param.PIDXEntry.NameWE

        m_SourceEntry = Param.PIDXEntry
        m_CopySource = Param.HID

        Dim objType As ObjectType = m_AppSpace.ObjectTypes(m_SourceEntry.TypeId)
        ' For types whose key rule contains "sql:", the user may choose whether multi-copies get
        ' numbered suffixes. For every other type, including types without a key rule, suffixes
        ' are forced on and the checkbox is locked.
        If objType.NewHid <> String.Empty AndAlso objType.NewHid.ToLower.Contains("sql:") Then
            chkMultiCopyUseDelimiter.IsChecked = False
            chkMultiCopyUseDelimiter.IsEnabled = True
            Return
        End If

        chkMultiCopyUseDelimiter.IsChecked = True
        chkMultiCopyUseDelimiter.IsEnabled = False

    End Sub


    ''' <summary>
    ''' Filled with the selected element's key only when a source under "Standardgeraete" is
    ''' redirected after selecting an element with HIDTypeId 2; empty otherwise. When non-empty,
    ''' cmdOK_Click updates the RKVID of each created copy with it.
    ''' </summary>
    Property RKVID_Dest As String

    Private Sub OnCommandExecuted(ByVal e As Framework.Core.Events.CommandExecutedEventArgs)
        Try
            If e.Command.Name = "TORRANOR_Object_Edit" _
                OrElse e.Command.Name = "TORRANOR_Object_View" _
                OrElse e.Command.Name = "TORRANOR_SelectInObjectTree" Then
                Dim ParamEntry As PIDXEntry = CType(e.Param, TORRANOR.Framework.Core.SingleEntryCommandParameter).PIDXEntry
                ' With HIDTypeId 2, the destination becomes the source's parent with
                ' "Standardgeraete" replaced by "Komponenten". If the source lacks that segment,
                ' the previous destination is kept unchanged.
                If ParamEntry.HIDTypeId = 2 Then
                    'Wenn ein Gerät als SRC oder DEST gewählt wird, dann wird von der Einstellung Standardgeräte immer auf Komponenten umgestellt
                    If m_CopySource.ToString.Contains("Standardgeraete") Then
                        m_CopyDest = New HID(m_CopySource.Parent.ToString.Replace("Standardgeraete", "Komponenten").Replace("@Komponenten", "Komponenten"))
                        RKVID_Dest = ParamEntry.HID
                    End If
                Else
                    m_CopyDest = CType(e.Param, TORRANOR.Framework.Core.SingleEntryCommandParameter).HID
                    RKVID_Dest = String.Empty
                End If
                ' No usable destination yet, so labels and proposed key are left as they are.
                If m_CopyDest Is Nothing Then Exit Sub
                Dim pidxDest As PIDXEntry = TORRANOR.Framework.Core.DataElements.SelectElement(m_ds, m_CopyDest, "")
                Dim DestTemplates As List(Of PIDXTemplateEntry) = TORRANOR.Framework.Core.DataTemplates.SelectTemplatesForType(m_ds, m_SourceEntry.TypeId, m_AppSpace.Id)

                Dim bDestOK As Boolean = True
                lblCopyDest.Foreground = Brushes.Black
                ' Without templates for the source type, any destination is accepted. With
                ' templates, the destination must have the same type as the parent of at least one
                ' template; templates without a parent never match.
                If Not DestTemplates Is Nothing Then
                    bDestOK = False
                    For Each template As PIDXTemplateEntry In DestTemplates
                        If HID.GetHIDParent(template.HID) <> String.Empty Then
                            Dim parentEntry As PIDXEntry = TORRANOR.Framework.Core.DataElements.SelectElement(m_ds, New HID(HID.GetHIDParent(template.HID)), "")
                            If pidxDest.TypeId = parentEntry.TypeId Then
                                'DIese Zielstruktur ist OK
                                bDestOK = True
                                Exit For
                            End If
                        End If
                    Next
                    If bDestOK = False Then
                        lblCopyDest.Text = "Das Ziel stimmt nicht mit der vorgegebenen Struktur überein!"
                        lblCopyDest.Foreground = Brushes.Red
                        ' Clearing the key and destination makes ValidateNewHid and the OK path
                        ' see the rejected selection as no destination.
                        txtNewHid.Text = ""
                        m_CopyDest = Nothing
                        RKVID_Dest = String.Empty
                    End If
                End If

                If bDestOK Then
                    lblCopyDest.Text = TORRANOR.Framework.Core.DataElements.SelectRecursiveNameFromElement(m_ds, m_CopyDest, " - ") & " (" & m_CopyDest.ToString & ")"
                    Dim type As ObjectType = m_AppSpace.ObjectTypes(m_SourceEntry.TypeId)
                    ' Only the last dash-separated part of the generated key is shown, because
                    ' NewHID and ValidateNewHid re-add the destination prefix. For example, a
                    ' generated "A-B-0007" shows as "0007".
                    If type.NewHid <> String.Empty Then txtNewHid.Text = type.GetNewHid(m_ds, m_CopyDest.ToString).Split("-").Last
                End If
            End If


        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(FCopyElement), ex.Message, ex)
        End Try
    End Sub

    Private Function ValidateNewHid() As Boolean
        ' The key part may not be empty and may not contain "-", which separates key levels. The
        ' full key (destination plus part) must not exist yet, and the user needs both the key
        ' assignment and the TORRANOR_Object_New permission for it.
        If txtNewHid.Text = String.Empty Then
            MsgBox("Neuer Elementschlüssel darf nicht leer sein.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Element kopieren...")
            Return False
        ElseIf txtNewHid.Text.Contains("-") Then
            MsgBox("Elementschlüssel darf nicht das Zeichen '-' enthalten.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Element kopieren...")
            Return False
        End If
        'Hier nun prüfen ob der Elementschlüssel bereits existiert
        Dim destHid As New HID(If(m_CopyDest Is Nothing, "", m_CopyDest.ToString & "-") & txtNewHid.Text)
        ' A non-Nothing result means an element with this key already exists.
        If TORRANOR.Framework.Core.DataElements.SelectElement(m_ds, destHid, "") Is Nothing = False Then
            MsgBox("Elementschlüssel ist bereits vorhanden.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Element kopieren...")
            Return False
        End If
        'Ist der Benutzer berechtig den Elementschlüssel zu erzeugen
        If Not m_AppSpace.SecurityProvider.IsHidAssigned(destHid) Then
            MsgBox("Sie haben leider nicht das Recht diesen Elementschlüssel zu erstellen.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Element kopieren...")
            Return False
        End If
        'Ist der Benutzer berechtig den Command auszuführen
        Dim command_New As UICommand = m_AppSpace.GetCommand("TORRANOR_Object_New")
        If Not m_AppSpace.SecurityProvider.IsCommandAviable(command_New.Id, destHid.ToString) Then
            MsgBox("Sie haben leider nicht das Recht diesen Elementschlüssel zu erstellen.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Element kopieren...")
            Return False
        End If
        Return True
    End Function

    Private Function ValidateNewName() As Boolean
        If txtNewName.Text.Trim = String.Empty Then
            MsgBox("Der Name darf nicht leer sein.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Neuer Name...")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' False after Cancel, True after a successful copy, and Nothing if the window is closed any
    ''' other way.
    ''' </summary>
    Public Property Result As Boolean?
    Private Sub FCopyElement_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Pairs with the strong subscription made in the constructor. Without it, the handler
        ' would keep the closed dialog alive and keep reacting to commands.
        m_CommandEvent.Unsubscribe(AddressOf OnCommandExecuted)
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Result = False
        Close()
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click

        Try

            If Not ValidateNewHid() Then Exit Sub
            If Not ValidateNewName() Then Exit Sub
            ' Validation has already run, so this only guards against a dialog opened without a
            ' source.
            If Not m_CopySource Is Nothing Then

                Dim pidxSource As PIDXEntry = TORRANOR.Framework.Core.DataElements.SelectElement(m_ds, m_CopySource, "")
                Dim objtype As ObjectType = m_AppSpace.ObjectTypes(pidxSource.TypeId)
                Dim copiedHidText As String = txtNewHid.Text

                If chkMultiCopy.IsChecked Then
                    'Mehrfachkopien erstellen und evtl. mit Nummernvergabe
                    If IsNumeric(txtAmount.Text) AndAlso CInt(txtAmount.Text) > 0 Then
                        ' Runs once per requested copy, using i + 1 as the copy number.
                        For i As Integer = 0 To CDbl(txtAmount.Text) - 1

                            'Neuen Hid erstellen
                            Dim newHidText As String = ""
                            If chkMultiCopyUseDelimiter.IsChecked Then
                                'Element_HID muss gleich bleiben und neue Nummer erzeugt werden
                                If objtype.NewHid <> String.Empty AndAlso objtype.NewHid.ToLower.StartsWith("sql:") AndAlso objtype.NewHid.ToLower.Contains("newid") Then
                                    ' Key rules based on SQL with newid produce a fresh key for
                                    ' each copy. Its dashes are swapped for the chosen delimiter
                                    ' so the result stays a single key level.
                                    newHidText = objtype.GetNewHid(m_ds, "").Replace("-", cmbMultiCopyDelimiter.Text)
                                Else
                                    ' Numbers are zero-padded to the digit count of the amount.
                                    ' For an amount of 12 with delimiter "_" and key "K", the
                                    ' first copy is "K_01" and the last is "K_12".
                                    newHidText = txtNewHid.Text & cmbMultiCopyDelimiter.Text & (i + 1).ToString("D" & CInt(txtAmount.Text).ToString.Length)
                                End If
                            Else
                                newHidText = txtNewHid.Text
                            End If

                            Framework.Core.DataElements.CopyElement(m_ds, m_AppSpace, m_CopySource, m_CopyDest, newHidText, txtNewName.Text, chkCopySubElements.IsChecked, False, chkCopyDocuments.IsChecked, m_AppSpace.SecurityProvider.UID, chkCopyElZuw.IsChecked)
                            copiedHidText = newHidText

                            ' Without suffixes, a new key is generated after each copy for the
                            ' next iteration. This happens only when the type defines a key rule.
                            If Not chkMultiCopyUseDelimiter.IsChecked = True Then
                                Dim type As ObjectType = m_AppSpace.ObjectTypes(m_SourceEntry.TypeId)
                                If type.NewHid <> String.Empty Then txtNewHid.Text = type.GetNewHid(m_ds, If(m_CopyDest Is Nothing, "", m_CopyDest.ToString)).Split("-").Last
                            End If

                            ' The RKVID update addresses the copy by its full key, built as
                            ' destination plus the suffixed key part.
                            If RKVID_Dest <> String.Empty Then DBLayer.QuadrigaElementUpdateRKVID(m_ds, m_CopyDest.ToString & "-" & newHidText, RKVID_Dest, m_AppSpace, m_SourceEntry.TypeId)
                        Next
                    End If
                Else

                    Framework.Core.DataElements.CopyElement(m_ds, m_AppSpace, m_CopySource, m_CopyDest, txtNewHid.Text, txtNewName.Text, chkCopySubElements.IsChecked, False, chkCopyDocuments.IsChecked, m_AppSpace.SecurityProvider.UID, chkCopyElZuw.IsChecked)
                    If RKVID_Dest <> String.Empty Then DBLayer.QuadrigaElementUpdateRKVID(m_ds, m_CopyDest.ToString & "-" & txtNewHid.Text, RKVID_Dest, m_AppSpace, m_SourceEntry.TypeId)

                End If

                ' The copy command receives the source and the key of the last copy created.
                ' Without a destination, the key stands alone.
                Dim Param As New CopyEntryCommandParameter(m_CopySource, New HID(If(m_CopyDest Is Nothing, copiedHidText, m_CopyDest.ToString & "-" & copiedHidText)))

                m_AppSpace.GetCommand("TORRANOR_Object_Copy").Execute(Param)
                Result = True
                Close()

            End If
        Catch ex As Exception
            ' On any failure the dialog stays open and Result is left unchanged. Copies made
            ' before the error are not undone here.
            MsgBox("Fehler beim versuch das Element zu kopieren." & vbNewLine & ex.ToString, MsgBoxStyle.Critical, "Kopieren...")
        End Try

    End Sub
End Class
