' Synchronizes arrow markers between the open drawing and the database through one command. It
' first gives every unlabelled marker icon a new database record and identifier, then copies moved
' icon positions into the existing records. After that it removes icons whose records are inactive
' or deleted, and draws icons from a stored template for active records that have none. The
' remembered drawing path in the property service ties the command to one drawing. The drawing is
' saved at several points, so a failure part way through leaves the earlier steps already saved.
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports TORRANOR.Framework.Core
Imports ISH
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports System.Windows.Forms
Imports ISH.ISH2DEngine
Imports ISH.ISHGeometrics
Imports System.ComponentModel
Imports System.IO
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports TORRANOR.Framework.Infrastructure
Imports ISH.ISH2DEngine.ISHMainObjects
Imports TORRANOR.Framework.Core.Common
Imports ISH.ISH2DEngine.ISHLayers
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.PlugInLib
Imports System.Data.SqlClient
Imports ISH.ISH2DEngine.Markup
Imports ISH.Wpf.Common
Imports System.Data.OleDb
Public Class DatenuebernahmeViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Identifier of the root node that new records are created under; it also serves as the root's
    ''' name when that node is created, and an empty value stops the command.
    ''' </summary>
    Private m_RootHID As String = "HINWEIS"
    Private m_RootTypeID As Guid = Guid.Parse("6ecad8ab-4865-4958-9f39-7df8f8c0d619")
    Private m_HinweisTypeID As Guid = Guid.Parse("f3a37b3e-d055-41c5-83c9-0bc259b08f13")
    ''' <summary>
    ''' Group that receives the rights on the root node when they are not assigned yet.
    ''' </summary>
    Private m_GroupID As Object = 1
    ''' <summary>
    ''' Table name passed to InsertElement for every new marker record.
    ''' </summary>
    Private m_HinweisTable As Object = "OT_HW_HINWEISPFEILER"

    ''' <summary>
    ''' Wird einmal beim Erstellen der Applikation aufgerufen
    ''' </summary>
    ''' <param name="container"></param>
    ''' <param name="eventaggregator"></param>
    ''' <param name="ds"></param>
    ''' <remarks></remarks>
    Sub New(container As IUnityContainer, appSpace As ApplicationSpace, eventaggregator As IEventAggregator, ds As XMLStructure.ISHDataSource)
        ' Arguments are handed on in the order the base constructor expects, which differs from
        ' this constructor's parameter order.
        MyBase.New(eventaggregator, appSpace, container, ds)

    End Sub

    Protected Overrides Sub OnCommandExecuted(e As Framework.Core.Events.CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)

        ' Edit and View commands do nothing beyond the base handling.
        Select Case e.Command.Name
            Case "TORRANOR_Object_Edit", "TORRANOR_Object_View"
            Case Else
                'Aktuelles Element immer übernehmen
                Dim dataElement = Me.m_SelectedElement

        End Select
    End Sub

    Public Property RootHID As String
        Get
            Return Me.m_RootHID
        End Get
        Set(value As String)
            Me.m_RootHID = value
            ' Raising CanExecuteChanged makes bound controls query OnCanUebernehmen again after
            ' the root changes.
            OnPropertyChanged("RootHID")
            Me.CommandUebernehmen.RaiseCanExecuteChanged()
        End Set
    End Property


#Region "Commands"

    Private m_CommandUebernehmen As New DelegateCommand(Of Object)(AddressOf OnUebernehmen, AddressOf OnCanUebernehmen)

    Public ReadOnly Property CommandUebernehmen() As DelegateCommand(Of Object)
        Get
            Return m_CommandUebernehmen
        End Get
    End Property

    Private Sub OnUebernehmen(ByVal param As Object)
        Try
            Dim DBPath = ISH.PropertyService.Get("RKVView.Hinweispfeiler.XMLPath", "")
            If DBPath = String.Empty OrElse DBPath.ToLower = XMLDoc.CurrentXMLDoc.XMLPath.ToLower Then
                XMLDoc.CurrentXMLDoc.Save(False)
                PlugInManager.Instance.ReloadDrawing()

                If Me.m_RootHID <> String.Empty Then

                    'Hauptknoten suchen
                    Dim ste = DataElements.SelectElement(Me.m_ds, New HID(Me.m_RootHID), "")
                    ' If the root node is missing it is inserted and then selected again, because
                    ' InsertElement does not return the new entry.
                    If ste Is Nothing Then
                        'Hauptknoten anlegen
                        DataElements.InsertElement(Me.m_ds, Me.m_RootHID, Me.m_RootTypeID, Me.m_RootHID, String.Empty, Me.m_AppSpace.SecurityProvider.UID)

                        'Hauptknoten neu anlegen
                        ste = DataElements.SelectElement(Me.m_ds, New HID(Me.m_RootHID), "")
                    End If
                    If ste IsNot Nothing Then
                        'Rechte vergeben
                        If Not DataSec.IsHIDAssigned(m_ds, Me.m_RootHID, Me.m_GroupID, 130) Then
                            DataSec.AssignHID(Me.m_ds, Me.m_RootHID, Me.m_GroupID, 130)
                            Me.AppSpace.SecurityProvider.Initialize()
                        End If

                    End If
                    ' The marker object type is used below only to generate new identifiers under
                    ' the root node.
                    Dim oType As ObjectType = Me.AppSpace.ObjectTypes(Me.m_HinweisTypeID)

                    Dim graphDoc As ISHGDocument = XMLDoc.CurrentXMLDoc.GraphDoc
                    Dim lstGraphObject As IEnumerable(Of ISHGraphObjects.ISHGBase) _
                        = From Base In graphDoc.GraphObjects Select CType(Base, ISHGraphObjects.ISHGBase)

                    'Hinweispfeiler filtern die keine Hid haben
                    Dim lstHinweispfeil = From Base In lstGraphObject _
                            Where Base IsNot Nothing AndAlso TypeOf Base Is ISHGIcon _
                           AndAlso Base.AttachedObjects IsNot Nothing _
                           AndAlso TypeOf Base.AttachedObjects Is ISHGraphNode _
                           AndAlso CType(Base.AttachedObjects, ISHGraphNode).ThemeStr = "HINWEISPFEILER" _
                           Select Hinweispfeiler = CType(Base.AttachedObjects, ISHGraphNode) _
                           Where Hinweispfeiler.ThemeFieldValues("HID") = String.Empty And Hinweispfeiler.GElement IsNot Nothing

                    ' The count is taken before the loop assigns identifiers, so the message
                    ' reports how many unlabelled markers existed at the start.
                    Dim Anzahl = lstHinweispfeil.Count

                    'Neue Hinweispfeiler anlegen
                    For Each Hinweis In lstHinweispfeil
                        If Hinweis.GElement IsNot Nothing Then
                            'Erzeugen des neuen Hinweispfeilers
                            Dim newHID As String = oType.GetNewHid(Me.m_ds, Me.m_RootHID)
                            Dim strasse As String = CStr(Hinweis.ThemeFieldValues("STRASSE"))
                            Dim hausnr As String = CStr(Hinweis.ThemeFieldValues("HAUSNR"))
                            Dim standort As String = CStr(Hinweis.ThemeFieldValues("STANDORT"))
                            Dim art As String = CStr(Hinweis.ThemeFieldValues("ART"))
                            Dim fotoNr As String = CStr(Hinweis.ThemeFieldValues("FOTO_NUMMER"))
                            Dim posx As Double = CType(Hinweis.GElement, ISHPoint).X
                            Dim posy As Double = CType(Hinweis.GElement, ISHPoint).Y
                            Dim Anmerkung As String = CStr(Hinweis.ThemeFieldValues("ANMERKUNG"))

                            ' The record's display name is the new identifier with a suffix, and
                            ' the marker's ANMERKUNG value goes into the record's comment column.
                            DataElements.InsertElement(Me.m_ds, newHID, Me.m_HinweisTypeID, newHID & " (neu aus Grafik)", String.Empty, _
                                Anmerkung, String.Empty, 1, CStr(Me.m_HinweisTable), Me.m_AppSpace.SecurityProvider.UID)

                            ' The record is read back as a full element so the theme fields and
                            ' the position can be written to its columns in one UpdateDataElements
                            ' call.
                            Dim pidx = DataElements.SelectElement(Me.m_ds, New HID(newHID), "")
                            Dim fe = DataElements.SelectFullElement(Me.m_ds, Me.AppSpace, pidx)
                            fe("STRASSE") = strasse
                            fe("HAUSNR") = hausnr
                            fe("STANDORT") = standort
                            fe("ART") = art
                            fe("FOTO_NUMMER") = fotoNr
                            fe("X") = posx
                            fe("Y") = posy

                            DataElements.UpdateDataElements(m_ds, Me.m_AppSpace.InfrastructureContainer, fe.Table, False, Me.m_AppSpace.SecurityProvider.UID)

                            Hinweis.ThemeFieldValColl("HID") = newHID
                            Hinweis.GElement.HID = newHID
                        End If
                    Next

                    XMLDoc.CurrentXMLDoc.Save(False)

                    'Hinweispfeiler filtern die eine Hid haben
                    Dim lstHinweispfeilerInDB = From Base In lstGraphObject _
                            Where Base IsNot Nothing AndAlso TypeOf Base Is ISHGIcon _
                           AndAlso Base.AttachedObjects IsNot Nothing _
                           AndAlso TypeOf Base.AttachedObjects Is ISHGraphNode _
                           AndAlso CType(Base.AttachedObjects, ISHGraphNode).ThemeStr = "HINWEISPFEILER" _
                           AndAlso Base.HID IsNot Nothing AndAlso Base.HID <> String.Empty _
                           Select Base, Hinweispfeiler = CType(Base.AttachedObjects, ISHGraphNode), PIDXEntry = DataElements.SelectElement(Me.m_ds, New HID(Base.HID), "") _
                           Select Base, Hinweispfeiler, FullElement = DataElements.SelectFullElement(Me.m_ds, PIDXEntry) _
                           Where FullElement IsNot Nothing AndAlso (CType(Base, ISHPoint).X <> FullElement("X") OrElse CType(Base, ISHPoint).Y <> FullElement("Y"))

                    ' ToList evaluates the query once, so the count and the update loop see the
                    ' same set even though the updates would make the position comparison false on
                    ' a second pass. For example, an icon at (10, 20) whose record holds (10, 25)
                    ' is included, and afterwards the record holds (10, 20).
                    Dim liste2 = lstHinweispfeilerInDB.ToList

                    'Hinweispfeiler in der Datenbank werden gefiltern, die in der Grafik verändert wurden
                    Dim Anzahl1 = liste2.Count

                    For Each a In liste2
                        ' Positions flow from the drawing to the database here; the drawing is
                        ' treated as correct for markers that already have records.
                        a.FullElement("X") = CType(a.Base, ISHPoint).X
                        a.FullElement("Y") = CType(a.Base, ISHPoint).Y
                        DataElements.UpdateDataElements(Me.m_ds, Me.m_AppSpace.InfrastructureContainer, a.FullElement.Table, False, Me.m_AppSpace.SecurityProvider.UID)
                    Next

                    'Die Hinweispfeiler die in der Grafik vorhanden sind
                    Dim lstGraphObjectIn As IEnumerable(Of ISHGraphObjects.ISHGBase) _
                        = From Base In graphDoc.GraphObjects Select CType(Base, ISHGraphObjects.ISHGBase)

                    'Hinweispfeiler filtern die eine Hid haben
                    Dim lstHinweispfeilIn As IEnumerable(Of ISHGraphObjects.ISHGBase) = From Base In lstGraphObjectIn _
                             Where Base IsNot Nothing AndAlso TypeOf Base Is ISHGIcon _
                               AndAlso Base.AttachedObjects IsNot Nothing _
                               AndAlso TypeOf Base.AttachedObjects Is ISHGraphNode _
                               AndAlso CType(Base.AttachedObjects, ISHGraphNode).ThemeStr = "HINWEISPFEILER" _
                               AndAlso Base.HID IsNot Nothing AndAlso Base.HID <> String.Empty _
                               Select Base

                    ' Maps identifiers to icons; when several icons share an identifier, only the
                    ' first is kept and the rest are collected for the log.
                    Dim HidDicionaryInGraphicGBox As New Dictionary(Of String, ISHGBase)
                    Dim HidDoublette = ""

                    'Die Hinweispfeiler in einem Dictionary abfüllen
                    For Each Empfangsstation As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase In lstHinweispfeilIn
                        If Not HidDicionaryInGraphicGBox.ContainsKey(Empfangsstation.HID) Then
                            HidDicionaryInGraphicGBox.Add(Empfangsstation.HID, Empfangsstation)
                        Else
                            ' Duplicates are concatenated with separators, so two extra icons with
                            ' identifier A give "A ; A ; ".
                            HidDoublette = HidDoublette & Empfangsstation.HID & " ; "
                        End If
                    Next

                    If HidDoublette <> "" Then
                        LogHandler.LogInfo(GetType(DatenuebernahmeViewModel), HidDoublette)
                    End If

                    'Hinweispfeiler in der Datenbank
                    Dim EmpfangsStationen = DataElements.SelectAllFullElements(Me.m_ds, Me.m_AppSpace, Me.m_HinweisTypeID)

                    ' Counter of removed icons (enthalten) and of icons added without a stored
                    ' position (nichtEnthalten); both appear in the closing message.
                    Dim enthalten As Integer = 0
                    Dim nichtEnthalten As Integer = 0

                    'Vorlage für die Hinweispfeiler laden
                    Dim templates = Me.m_ds.RunQuery("SELECT * FROM T_GBOX_TEMPLATES WHERE THEME = 'HINWEISPFEILER'")
                    Dim template As DataRow = Nothing
                    ' Only the first template row is used. Without a template no icons are added,
                    ' but removals still happen.
                    If templates IsNot Nothing AndAlso templates.Rows.Count > 0 Then
                        template = templates.Rows(0)
                        Dim layer As ISHLayer
                        ' The template's layer is created if it does not exist and made current,
                        ' so icons added below are placed on it with a red colour and line width
                        ' 4.
                        If XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.GetLayer(CStr(template("Ebene"))) Is Nothing Then
                            layer = XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.AddLayer(CStr(template("Ebene")), "ISH")
                        Else
                            layer = XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.GetLayer(CStr(template("Ebene")))
                        End If
                        XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.SetCurrentLayer(layer.Name)
                        layer.InheritFromParent = False
                        layer.Color = System.Drawing.Color.Red
                        layer.LineWidth = 4
                    End If

                    'Hinweispfeiler löschen
                    For Each elements As DataRow In EmpfangsStationen.Rows
                        'Gelöschte Hinweispfeiler aus der Grafik entfernen
                        If elements("STATE") = PIDXEntryState.Inactive OrElse elements("STATE") = PIDXEntryState.Deleted Then
                            ' Only records whose identifier is present in the drawing are counted,
                            ' so records that are already deleted and have no icon do not change
                            ' the count.
                            If HidDicionaryInGraphicGBox.ContainsKey(CStr(elements("HID"))) Then
                                enthalten = enthalten + 1
                                'Graphobject löschen
                                XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Remove(CStr(HidDicionaryInGraphicGBox(CStr(elements("HID"))).GetKey))
                            End If
                        ElseIf elements("STATE") = PIDXEntryState.None Then
                            'Neue Hinweispfeiler
                            'Prüfen, ob hid nicht in dictionary enthraten ist
                            If Not HidDicionaryInGraphicGBox.ContainsKey(CStr(elements("HID"))) AndAlso template IsNot Nothing Then
                                'GBox hinzufügen
                                Dim CurrentIcon = XMLDoc.CurrentXMLDoc.GraphDoc.AddIcon("ICON_" & elements("HID").ToString, New ISHPoint(75492.2057043965, 328254.663788873), ImageFromBuffer(CType(template("Image"), Byte())))

                                ' The icon starts at fixed coordinates and is moved to the
                                ' record's position when both X and Y are present; otherwise it
                                ' stays there and is counted as added without a position.
                                If Not IsDBNull(elements("X")) AndAlso Not IsDBNull(elements("Y")) Then
                                    CType(CurrentIcon, ISHPoint).X = elements("X")
                                    CType(CurrentIcon, ISHPoint).Y = elements("Y")
                                Else
                                    nichtEnthalten = nichtEnthalten + 1
                                End If

                                ' The icon's position is always written back, so records that had
                                ' no position now store the fixed start coordinates.
                                elements("X") = CType(CurrentIcon, ISHPoint).X
                                elements("Y") = CType(CurrentIcon, ISHPoint).Y
                                DataElements.UpdateDataElements(Me.m_ds, Me.m_AppSpace.InfrastructureContainer, elements.Table, False, Me.m_AppSpace.SecurityProvider.UID)

                                ' Setting the identifier on the icon and attaching a node with the
                                ' template's theme makes the icon match the marker filters used
                                ' above on the next run.
                                CType(CurrentIcon, ISHGraphObjects.ISHGBase).HID = CStr(elements("HID"))

                                Dim gNode As New ISHGraphNode
                                gNode.ThemeStr = CStr(template("Theme"))
                                CType(CurrentIcon, ISHGraphObjects.ISHGBase).AttachedObjects = gNode

                                ' Size and scale settings are copied only when the template
                                ' enables scaling; rotation, alignment and trade id are copied in
                                ' every case.
                                If CBool(template("Scale")) Then
                                    CurrentIcon.Scaled = CBool(template("Scale"))
                                    CurrentIcon.Scale = CDbl(template("ScaleFactor"))
                                    CurrentIcon.Width = CDbl(template("Width"))
                                    CurrentIcon.Height = CDbl(template("Height"))
                                End If

                                CType(CurrentIcon, ISHPoint).Rotation = CType(template("Rotation"), Double)
                                CurrentIcon.BasePointAlign = CType(template("Alignment"), ContentAlignment)
                                CType(CurrentIcon, ISHGraphObjects.ISHGBase).GewerkID = CType(template("GewerkId"), Integer)

                                'Attribute hinzufügen()
                                gNode.ThemeFieldValColl("HID") = CStr(elements("HID"))
                                gNode.ThemeFieldValColl("STRASSE") = elements("STRASSE").ToString
                                gNode.ThemeFieldValColl("HAUSNR") = elements("HAUSNR").ToString
                                gNode.ThemeFieldValColl("STANDORT") = elements("STANDORT").ToString
                                gNode.ThemeFieldValColl("ART") = elements("ART").ToString
                                gNode.ThemeFieldValColl("FOTO_NUMMER") = elements("FOTO_NUMMER").ToString
                                ' The record's COMMENT column fills the ANMERKUNG field, the
                                ' reverse of the mapping used when records are created from the
                                ' drawing.
                                gNode.ThemeFieldValColl("ANMERKUNG") = elements("COMMENT").ToString


                            End If
                        End If
                    Next

                    ' Saving and reloading lets the drawing show the removed and added icons.
                    XMLDoc.CurrentXMLDoc.Save(False)
                    PlugInManager.Instance.ReloadDrawing()

                    'Den Ordner merken
                    PropertyService.Set("RKVView.Hinweispfeiler.XMLPath", XMLDoc.CurrentXMLDoc.XMLPath)
                    PropertyService.Save()

                    ' Reports four counts: new records, moved markers, removed icons, and icons
                    ' placed without a stored position.
                    MsgBox(String.Format("{0} neue Hinweispfeiler wurden übernommen." & vbCrLf & "{1} Hinweispfeiler wurden verschoben." & vbCrLf & "{2} Hinweispfeiler wurden gelöscht." & vbCrLf & "{3} Hinweispfeiler wurden im Plan ohne Position hinzugefügt", Anzahl, Anzahl1, enthalten, nichtEnthalten), MsgBoxStyle.Information, "Hinweispfeiler...")
                Else
                    MsgBox("Der Hauptknoten darf nicht leer sein.", MsgBoxStyle.Exclamation, "Hinweispfeiler...")
                End If
            Else
                MsgBox("Bitte öffnen Sie den Plan für die Hinweispfeiler.", MsgBoxStyle.Exclamation, "Hinweispfeiler...")
            End If
        Catch ex As Exception
            ' Any exception in the sequence ends here, after it is shown and logged; saves made
            ' before the failure stay in effect.
            LogHandler.ShowError(GetType(DatenuebernahmeViewModel), "Fehler bei der Datenübernahme." & vbCrLf & ex.ToString, ex)
        End Try
    End Sub


    ''' <summary>
    ''' The command is always enabled; the checks on the drawing path and the root node happen
    ''' inside OnUebernehmen.
    ''' </summary>
    Private Function OnCanUebernehmen(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Overloads Shared Function ImageFromBuffer(ByVal imageBuffer As Byte()) As System.Drawing.Image
        ' The image is created from this stream, which stays open because the image may keep
        ' reading from it.
        Dim mStream As New System.IO.MemoryStream()
        'pass a byte[] to a MemoryStream, then pass this into system.drawing.image and return the result
        mStream.Write(imageBuffer, 0, imageBuffer.Length)
        ' Without rewinding, FromStream would start reading at the end of the written data and
        ' find no image.
        mStream.Position = 0 'this is important
        Return System.Drawing.Image.FromStream(mStream)
    End Function

#End Region

#Region "Verzeichnis Auswahl"

    Private m_CommandSelectFolder As New DelegateCommand(Of Object)(AddressOf OnSelectFolder, AddressOf OnCanSelectFolder)

    Public ReadOnly Property CommandSelectFolder() As DelegateCommand(Of Object)
        Get
            Return m_CommandSelectFolder
        End Get
    End Property

    Private Sub OnSelectFolder(param As Object)
        ' Shows a modal folder browser dialog; its result is not evaluated here.
        Dim fdlg = New System.Windows.Forms.FolderBrowserDialog()

        fdlg.ShowDialog()
    End Sub


    Private Function OnCanSelectFolder(ByVal param As Object) As Boolean
        Return True
    End Function
#End Region


End Class
