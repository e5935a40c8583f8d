' Backs a dialog that creates or edits a definition and its assignment, stored through DBLayerWI.
' The constructor fills the lookup views and suggestion lists and sets defaults. Setting
' MTAssignId switches to edit mode and loads the definition through FillValues, plus the per-HID
' extended assignment values for non-global entries. OnOK validates the input and then either
' updates the existing definition row or inserts a new definition with an assignment. That
' assignment is bound to the element found by HID, or, when IsGlobal, to TypeUid. HID and IsGlobal
' must be set before MTAssignId, because FillValues reads both.
Option Explicit On

Imports TORRANOR.Framework.Core
Imports System.Collections.Generic
Imports System.Windows
Imports Microsoft.Practices.Prism.Mvvm
Imports Microsoft.Practices.Prism.Commands
Imports ISH.LogHandler

Public Class MTEditViewModel
    Inherits DialogViewModel


    ''' <summary>
    ''' Definition key that FillValues reads from the assignment row and the update branch of OnOK
    ''' uses to reload that row; it stays Guid.Empty for a new entry, which takes the insert branch
    ''' instead.
    ''' </summary>
    Private m_DefUid As Guid = Guid.Empty

    ''' <summary>
    ''' Guid.Empty means create mode; any other value makes IsEditMode true and sends OnOK down the
    ''' update branch.
    ''' </summary>
    Private m_MTAssignId As Guid = Guid.Empty

    ''' <summary>
    ''' Read only when a global entry is created, where it becomes the target of the new assignment
    ''' in place of an element looked up by HID.
    ''' </summary>
    Private m_TypeUid As Guid = Guid.Empty

    ''' <summary>
    ''' These auto-properties raise no PropertyChanged of their own, so a view only sees changes
    ''' made to them in code through the blanket notification raised after FillValues.
    ''' </summary>
    Public Property Name As String
    Public Property Number As String
    Public Property Description As String
    Public Property Comment As String

    Public Property MTType As Integer

    Public Property Category As String

    ''' <summary>
    ''' Unsigned 16-bit, so loading an INTERVALL outside 0 to 65535 makes CUShort throw; on insert
    ''' it is widened back with CInt.
    ''' </summary>
    Public Property Intervall As UInt16

    Public Property IntervallType As Integer

    Public Property Gesetzlich As Boolean

    Public Property Gewaehrleistung As Boolean

    Public Property Grundlage As Integer

    Public Property GueltigBem As String

    Dim m_IsGlobal As Boolean

    ''' <summary>
    ''' Also notifies ShowChoiceTypes and ShowFirmaAndAuftraggeber, since both are computed from
    ''' this flag and a bound view would otherwise keep their old values.
    ''' </summary>
    Public Property IsGlobal As Boolean
        Set(value As Boolean)
            m_IsGlobal = value
            OnPropertyChanged("IsGlobal")
            OnPropertyChanged("ShowChoiceTypes")
            OnPropertyChanged("ShowFirmaAndAuftraggeber")
        End Set
        Get
            Return m_IsGlobal
        End Get
    End Property

    Dim m_ContinueOnExceeded As Boolean?

    ''' <summary>
    ''' Nullable so an unset value can be written as DBNull on update, although FillValues maps a
    ''' stored DBNull to False.
    ''' </summary>
    Public Property ContinueOnExceeded As Boolean?
        Set(value As Boolean?)
            m_ContinueOnExceeded = value
            OnPropertyChanged("ContinueOnExceeded")
        End Set
        Get
            Return m_ContinueOnExceeded
        End Get
    End Property
    Public Property ChoiceTypes As DataView

    ''' <summary>
    ''' Holds the Id of the chosen ChoiceTypes row as an Object; OnOK writes DBNull when it is
    ''' Nothing and casts it to Guid? for the insert.
    ''' </summary>
    Public Property ChoiceType As Object
    Public Property ChoiceTypeDesc As String

    Public Property UserDefinedActions As DataView

    ''' <summary>
    ''' Bound to ACTION_UID of UserDefinedActions; a missing value is saved as DBNull on update.
    ''' </summary>
    Public Property SelectedUserDefinedAction As Guid?

    ''' <summary>
    ''' ShowChoiceTypes and ShowFirmaAndAuftraggeber are always opposite: a global entry shows the
    ''' choice type fields, a non-global one the Firma and Auftraggeber fields, which are also the
    ''' only entries whose extended values are loaded and saved.
    ''' </summary>
    Public Readonly Property ShowChoiceTypes As Boolean
        Get
            Return IsGlobal
        End Get
    End Property

    Public Readonly Property ShowFirmaAndAuftraggeber As Boolean
        Get
            Return Not IsGlobal
        End Get
    End Property

    Dim m_Zeit As DateTime?

    ''' <summary>
    ''' Zeit and Endzeit are stored per assignment as converted strings; on load a DBNull becomes
    ''' DateTime.MinValue rather than Nothing.
    ''' </summary>
    Public Property Zeit As DateTime?
        Set(value As DateTime?)
            m_Zeit = value
            OnPropertyChanged("Zeit")
        End Set
        Get
            Return m_Zeit
        End Get
    End Property

    Dim m_Endzeit As DateTime?

    Public Property Endzeit As DateTime?
        Set(value As DateTime?)
            m_Endzeit = value
            OnPropertyChanged("Endzeit")
        End Set
        Get
            Return m_Endzeit
        End Get
    End Property

    ''' <summary>
    ''' The six Auftraggeber and Firma ids are extended assignment values keyed by a property name
    ''' and HID; OnOK saves an unset one as an empty string.
    ''' </summary>
    Dim m_Auftraggeber As Integer?

    Public Property Auftraggeber As Integer?
        Set(value As Integer?)
            m_Auftraggeber = value
            OnPropertyChanged("Auftraggeber")
        End Set
        Get
            Return m_Auftraggeber
        End Get
    End Property

    Dim m_AuftraggeberAnsprech As Integer?

    Public Property AuftraggeberAnsprech As Integer?
        Set(value As Integer?)
            m_AuftraggeberAnsprech = value
            OnPropertyChanged("AuftraggeberAnsprech")
        End Set
        Get
            Return m_AuftraggeberAnsprech
        End Get
    End Property

    Dim m_AuftraggeberPost As Integer?

    Public Property AuftraggeberPost As Integer?
        Set(value As Integer?)
            m_AuftraggeberPost = value
            OnPropertyChanged("AuftraggeberPost")
        End Set
        Get
            Return m_AuftraggeberPost
        End Get
    End Property

    Dim m_Firma As Integer?

    Public Property Firma As Integer?
        Set(value As Integer?)
            m_Firma = value
            OnPropertyChanged("Firma")
        End Set
        Get
            Return m_Firma
        End Get
    End Property

    Dim m_FirmaAnsprech As Integer?

    Public Property FirmaAnsprech As Integer?
        Set(value As Integer?)
            m_FirmaAnsprech = value
            OnPropertyChanged("FirmaAnsprech")
        End Set
        Get
            Return m_FirmaAnsprech
        End Get
    End Property

    Dim m_FirmaPost As Integer?

    Public Property FirmaPost As Integer?
        Set(value As Integer?)
            m_FirmaPost = value
            OnPropertyChanged("FirmaPost")
        End Set
        Get
            Return m_FirmaPost
        End Get
    End Property

    Public Property GueltigVon As DateTime?
    Public Property GueltigBis As DateTime?

    Public Property MTTypes As DataView

    Public Property IntervallTypes As DataView

    Public Property MTGrundlagen As DataView

    Public Property MTCategories As DataView

    Public Property Names As List(Of String)
    Public Property Descriptions As List(Of String)
    Public Property Comments As List(Of String)

    ''' <summary>
    ''' Lets callers set Firma or Auftraggeber by name from a string; CInt throws on text that is
    ''' not a number, and any other name is ignored.
    ''' </summary>
    Default Public WriteOnly Property Item(ByVal Name As String) As String
        Set(value As String)
            Select Case Name
                Case "Firma"
                    Firma = CInt(value)
                Case "Auftraggeber"
                    Auftraggeber = CInt(value)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Derived only from the assignment id, so setting MTAssignId to a non-empty Guid is what
    ''' switches the dialog from create to update.
    ''' </summary>
    Public ReadOnly Property IsEditMode() As Boolean
        Get
            Return m_MTAssignId <> Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Asks the application space whether the category edit command may run; the constructor uses
    ''' the answer to decide whether categories already in use are merged into MTCategories.
    ''' </summary>
    Public ReadOnly Property CategoryEditSupported() As Boolean
        Get
            Return m_AppSpace.CanCommandExecute(Commands.WI_Edit_Maintain_Category, Nothing)
        End Get
    End Property

    Public Property HID As String

    ''' <summary>
    ''' Setting this reloads the fields from the data source; HID and IsGlobal have to be set before
    ''' it, as FillValues reads them to decide whether and where to fetch the extended values.
    ''' </summary>
    Public Property MTAssignId() As Guid
        Get
            Return m_MTAssignId
        End Get
        Set(value As Guid)
            m_MTAssignId = value
            ' Werte einfüllen
            FillValues()
            ' FillValues sets plain properties, so every bound field reads them again.
            OnPropertyChanged(String.Empty)
            OnPropertyChanged("MTAssignId")
            OnPropertyChanged("IsEditMode")
        End Set
    End Property

    ''' <summary>
    ''' Read only by the global insert branch of OnOK; ignored in edit mode and for non-global
    ''' entries.
    ''' </summary>
    Public Property TypeUid As Guid
        Get
            Return m_TypeUid
        End Get
        Set
            m_TypeUid = Value
        End Set
    End Property

    Private m_Firmen As DataView
    Public Property Firmen() As DataView
        Get
            Return m_Firmen
        End Get
        Set(value As DataView)
            m_Firmen = value
            OnPropertyChanged("Firmen")
        End Set
    End Property

    ''' <summary>
    ''' Starts as True and, like EnableEditReferences, is never changed in this class; it only
    ''' notifies the view when set from outside.
    ''' </summary>
    Dim m_EnableIntervalChange As Boolean = True

    Public Property EnableIntervalChange As Boolean
        Set(value As Boolean)
            m_EnableIntervalChange = value
            OnPropertyChanged("EnableIntervalChange")
        End Set
        Get
            Return m_EnableIntervalChange
        End Get
    End Property

    Dim m_EnableEditReferences As Boolean = True

    Public Property EnableEditReferences As Boolean
        Set(value As Boolean)
            m_EnableEditReferences = value
            OnPropertyChanged("EnableEditReferences")
        End Set
        Get
            Return m_EnableEditReferences
        End Get
    End Property

    Public Property IsGueltigkeitEnabled As Boolean = True

    Public Property CommandOK As DelegateCommand(Of Object)
    Public Property CommandAbort As DelegateCommand(Of Object)

    Public Property CommandEditReferenceFilter As DelegateCommand(Of Object)

    ''' <summary>
    ''' Fills every lookup view and suggestion list once, so the combo sources are ready before
    ''' MTAssignId may be set and trigger FillValues.
    ''' </summary>
    Public Sub New(eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, appSpace As ApplicationSpace, container As Unity.IUnityContainer, ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        ' Firmen raises PropertyChanged, unlike the other lookup views, which are assigned only
        ' here.
        Firmen = ISH.BLL.FMFirmen.GetFirmenListSimple(m_ds).DefaultView

        ' Daten selektieren
        MTTypes = ModuleLayers.WI.DBLayerWI.SelectMaintainTypes(m_ds, m_AppSpace).DefaultView
        IntervallTypes = ModuleLayers.WI.DBLayerWI.SelectMTIntervallTypes(m_ds).DefaultView
        MTGrundlagen = ModuleLayers.WI.DBLayerWI.SelectMaintainGrundlagen(m_ds).DefaultView

        ' Distinct NAME, DESCRIPTION and COMMENT values from existing definitions, offered as
        ' suggestions for the text fields.
        Names = ModuleLayers.WI.DBLayerWI.SelectDistinctValuesFromDefinitions(m_ds, "NAME")
        Descriptions = ModuleLayers.WI.DBLayerWI.SelectDistinctValuesFromDefinitions(m_ds, "DESCRIPTION")
        Comments = ModuleLayers.WI.DBLayerWI.SelectDistinctValuesFromDefinitions(m_ds, "COMMENT")
        ' Defaultwert 1
        Intervall = 1
        ' Defaultwert monate
        IntervallType = 6

        ' Commands, die auf den Dialog zugreifen
        CommandOK = New DelegateCommand(Of Object)(AddressOf OnOK)
        CommandAbort = New DelegateCommand(Of Object)(AddressOf OnAbort)
        CommandEditReferenceFilter = New DelegateCommand(Of Object)(AddressOf OnEditReferenceFilter)

        ' Starts from the WI_QUAL_MAINTAIN lookup values of the current application space; the
        ' block below may append to this same table.
        MTCategories = DataLookup.SelectLookupValues(m_ds, "WI_QUAL_MAINTAIN", m_AppSpace.Id).DefaultView

        If CategoryEditSupported Then

            ' Vorhandene Werte übernehmen
            Dim MTCategoryTable As DataTable = ModuleLayers.WI.DBLayerWI.SelectedUsedMaintainCategories(m_ds)

            ' Each category already in use that has no matching lookup value is appended with
            ' lookupid 0, so existing definitions still find their category in the list; a value
            ' added once is matched by the next Select, so none is added twice.
            For Each MTCategoryRow In MTCategoryTable.Rows
                ' Werte in die Auswahlliste übernehmen
                If MTCategories.Table.Select("value='" & MTCategoryRow("category").ToString().Replace("'", "''") & "'").Length = 0 Then
                    Dim NewRow As DataRow = MTCategories.Table.NewRow()
                    NewRow.Item("lookupid") = 0
                    NewRow.Item("lookup_berid") = "WI_QUAL_MAINTAIN"
                    NewRow.Item("value") = MTCategoryRow("category").ToString

                    MTCategories.Table.Rows.Add(NewRow)
                End If
            Next

        End If


        ' Validity starts open at both ends; OnOK only compares the two when both have a value.
        GueltigVon = Nothing
        GueltigBis = Nothing


        ' Optionale Auswahlmöglichkeiten "Typ"
        Dim dt = New DataTable()

        dt.Columns.Add("Id", GetType(Guid))
        dt.Columns.Add("Name", GetType(String))

        dt.Rows.Add(Nothing, "(keiner)")
        dt.Rows.Add(ModuleLayers.WI.ChoiceTypes.Choice, "Auswahl")
        dt.Rows.Add(ModuleLayers.WI.ChoiceTypes.Charge, "Verpflichtend")

        Me.ChoiceTypes = dt.DefaultView

        ' User defined actions offered in the dialog: the "(keine)" row with DBNull, or the
        ' monthly generation action identified by a fixed Guid.
        Dim udas = New DataTable()

        udas.Columns.Add("NAME", GetType(String))
        udas.Columns.Add("ACTION_UID", GetType(Guid))

        udas.Rows.Add("(keine)", DBNull.Value)
        udas.Rows.Add("Wartungsdurchlauf / Auftragsgenerierung Monatlich",
                        FixedGUIDs.WI_UDA_MonthMTGeneration)

        Me.UserDefinedActions = udas.DefaultView
    End Sub

    ''' <summary>
    ''' Reads the assignment row for m_MTAssignId; when none is found every property keeps its
    ''' current value. Otherwise it follows DEF_UID to the definition row, copies its columns into
    ''' the properties and, for non-global entries only, reads the extended values for this
    ''' assignment and HID.
    ''' </summary>
    Private Sub FillValues()
        ' Werte aus dem Assign selektieren
        Dim dr As DataRow = ModuleLayers.WI.DBLayerWI.SelectMaintainAssign(m_ds, m_MTAssignId)

        If Not dr Is Nothing Then
            ' Daten von der ISHMTAssign am Knoten übernehmen

            Me.m_DefUid = CType(dr.Item("DEF_UID"), System.Guid)

            Dim definition As DataRow = ModuleLayers.WI.DBLayerWI.SelectMaintainDefinition(m_ds, Me.m_DefUid)

            Me.Name = definition.Item("NAME").ToString
            Me.Number = definition.Item("NUMBER").ToString
            Me.Description = definition.Item("DESCRIPTION").ToString
            Me.Comment = definition.Item("COMMENT").ToString
            Me.MTType = CInt(definition.Item("DEF_TYPE_ID"))
            ' GRUNDLAGE_ID may be DBNull and then becomes 0, while DEF_TYPE_ID, INTERVALL and
            ' INTERVALL_TYPE_ID are converted without such a check.
            Me.Grundlage = CInt(If(IsDBNull(definition.Item("GRUNDLAGE_ID")), 0, definition.Item("GRUNDLAGE_ID")))
            Me.Category = definition.Item("CATEGORY").ToString
            Me.Intervall = CUShort(definition.Item("INTERVALL"))
            Me.IntervallType = CInt(definition.Item("INTERVALL_TYPE_ID"))

            ' Each extended value is assigned only when its text parses as an Integer;
            ' Convert.ToString turns DBNull into an empty string, so a missing value leaves the
            ' property as it was. Example: "17" sets Auftraggeber to 17, while "" leaves it
            ' unchanged.
            If Not Me.IsGlobal Then
                Dim propValue = ModuleLayers.WI.DBLayerWI.SelectErweiterteZuweisung(Me.m_ds, Me.m_MTAssignId, Me.HID, "Auftraggeber")
                Dim propValueStr = Convert.ToString(propValue)
                Dim TestInt As Integer = 0
                If Integer.TryParse(propValueStr, TestInt) Then
                    Me.Auftraggeber = CInt(propValue)
                End If

                propValue = ModuleLayers.WI.DBLayerWI.SelectErweiterteZuweisung(Me.m_ds, Me.m_MTAssignId, Me.HID, "AuftrAnsprId")
                propValueStr = Convert.ToString(propValue)
                TestInt = 0
                If Integer.TryParse(propValueStr, TestInt) Then
                    Me.AuftraggeberAnsprech = CInt(propValue)
                End If

                propValue = ModuleLayers.WI.DBLayerWI.SelectErweiterteZuweisung(Me.m_ds, Me.m_MTAssignId, Me.HID, "AuftrPostId")
                propValueStr = Convert.ToString(propValue)
                TestInt = 0
                If Integer.TryParse(propValueStr, TestInt) Then
                    Me.AuftraggeberPost = CInt(propValue)
                End If

                propValue = ModuleLayers.WI.DBLayerWI.SelectErweiterteZuweisung(Me.m_ds, Me.m_MTAssignId, Me.HID, "Firma")
                propValueStr = Convert.ToString(propValue)
                TestInt = 0
                If Integer.TryParse(propValueStr, TestInt) Then
                    Me.Firma = CInt(propValue)
                End If

                propValue = ModuleLayers.WI.DBLayerWI.SelectErweiterteZuweisung(Me.m_ds, Me.m_MTAssignId, Me.HID, "FirmaAnsprId")
                propValueStr = Convert.ToString(propValue)
                TestInt = 0
                If Integer.TryParse(propValueStr, TestInt) Then
                    Me.FirmaAnsprech = CInt(propValue)
                End If

                propValue = ModuleLayers.WI.DBLayerWI.SelectErweiterteZuweisung(Me.m_ds, Me.m_MTAssignId, Me.HID, "FirmaPostId")
                propValueStr = Convert.ToString(propValue)
                TestInt = 0
                If Integer.TryParse(propValueStr, TestInt) Then
                    Me.FirmaPost = CInt(propValue)
                End If

                Dim timeFrom = ModuleLayers.WI.DBLayerWI.SelectErweiterteZuweisung(Me.m_ds, Me.m_MTAssignId, Me.HID, "Zeit")
                Dim timeTo = ModuleLayers.WI.DBLayerWI.SelectErweiterteZuweisung(Me.m_ds, Me.m_MTAssignId, Me.HID, "Endzeit")

                ' A missing time becomes DateTime.MinValue rather than Nothing, so after loading a
                ' non-global entry both times hold a value.
                Me.Zeit = If(IsDBNull(timeFrom), DateTime.MinValue, X6TimeToDateConverter.ConvertS(timeFrom))
                Me.Endzeit = If(IsDBNull(timeTo), DateTime.MinValue, X6TimeToDateConverter.ConvertS(timeTo))
            End If

            ' If with Nothing yields Nothing for the nullable properties, so a DBNull validity
            ' bound stays unset.
            Me.GueltigVon = If(IsDBNull(definition.Item("guelt_von")), Nothing, definition.Item("guelt_von"))
            Me.GueltigBis = If(IsDBNull(definition.Item("guelt_bis")), Nothing, definition.Item("guelt_bis"))
            Me.GueltigBem = definition.Item("guelt_bem").ToString
            Me.ChoiceType = definition.Item("choice_type")
            Me.ChoiceTypeDesc = definition.Item("choice_type_desc").ToString

            ' A DBNull flag is loaded as False; any stored value is taken as it is.
            Me.ContinueOnExceeded = If(IsDBNull(definition.Item("CONTINUE_ON_EXCEEDED")), False, definition.Item("CONTINUE_ON_EXCEEDED"))
            ' DBNull.ToString gives an empty string, so both DBNull and an empty value leave
            ' SelectedUserDefinedAction as Nothing.
            Me.SelectedUserDefinedAction = If(definition.Item("USERDEFINED_ACTION").ToString = String.Empty, Nothing, definition.Item("USERDEFINED_ACTION"))

        End If
    End Sub

    ''' <summary>
    ''' Collects every validation message before saving, so all problems are shown together; only an
    ''' empty message string leads to the database writes and the OK event.
    ''' </summary>
    Private Sub OnOK(param As Object)

        Dim ErrStr As String = ""

        ' VB string equality treats Nothing as equal to an empty string, so an unset Name is
        ' rejected too.
        If Me.Name = String.Empty Then
            ErrStr &= "Bitte füllen Sie den Namen der Wartung aus." & vbNewLine
        End If

        ' 0 is the Integer default, so a type that was never picked fails here.
        If Me.MTType = 0 Then
            ErrStr &= "Bitte füllen Sie Wartungsart aus." & vbNewLine
        End If

        ' Runs before the times are normalized below, so two values on the same day are compared
        ' with their times as picked, and equal values are rejected.
        If Me.GueltigVon.HasValue AndAlso Me.GueltigBis.HasValue AndAlso Me.GueltigVon >= Me.GueltigBis Then
            ErrStr &= "Bitte überprüfen Sie die Felder ""Gültig von"" und ""Gültig bis"". ""Gültig von"" muss vor ""Gültig bis"" sein." & vbNewLine
        End If

        If Me.GueltigBem Is Nothing Then
            Me.GueltigBem = ""
        End If

        ' Validity is widened to whole days: von moves to 00:00:00 and bis to 23:59:59 of its day,
        ' e.g. a bis at 14:30 is saved as 23:59:59. This runs even when validation failed, so the
        ' properties keep the adjusted values.
        If GueltigVon.HasValue Then
            GueltigVon = New Date(GueltigVon.Value.Year, GueltigVon.Value.Month, GueltigVon.Value.Day, 0, 0, 0)
        End If

        If GueltigBis.HasValue Then
            GueltigBis = New Date(GueltigBis.Value.Year, GueltigBis.Value.Month, GueltigBis.Value.Day, 23, 59, 59)
        End If

        If ErrStr = String.Empty Then

            ' Update branch: reload the definition row, overwrite its columns and write it back
            ' with the current user's UID; nullable properties without a value become DBNull.
            If IsEditMode Then
                Dim definition As DataRow = ModuleLayers.WI.DBLayerWI.SelectMaintainDefinition(m_ds, Me.m_DefUid)

                definition("NAME") = Me.Name
                definition("DESCRIPTION") = Me.Description
                definition("COMMENT") = Me.Comment
                definition("NUMBER") = Me.Number
                definition("DEF_TYPE_ID") = Me.MTType
                definition("CATEGORY") = Me.Category
                definition("GRUNDLAGE_ID") = Me.Grundlage
                definition("INTERVALL") = Me.Intervall
                definition("INTERVALL_TYPE_ID") = Me.IntervallType
                definition("GUELT_VON") = If(Not Me.GueltigVon.HasValue, DBNull.Value, Me.GueltigVon)
                definition("GUELT_BIS") = If(Not Me.GueltigBis.HasValue, DBNull.Value, Me.GueltigBis)
                definition("GUELT_BEM") = GueltigBem

                definition("CHOICE_TYPE") = If(Me.ChoiceType Is Nothing, DBNull.Value, Me.ChoiceType)
                definition("CHOICE_TYPE_DESC") = Me.ChoiceTypeDesc
                definition("USERDEFINED_ACTION") = If(Me.SelectedUserDefinedAction.HasValue,
                                                        Me.SelectedUserDefinedAction, DBNull.Value)
                definition("CONTINUE_ON_EXCEEDED") = If(Me.ContinueOnExceeded.HasValue,
                                                            Me.ContinueOnExceeded, DBNull.Value)

                ModuleLayers.WI.DBLayerWI.UpdateMaintainDefinition(m_ds, definition,
                                                                   m_AppSpace.SecurityProvider.UID)

                ' Written under the existing assignment id; an unset id is stored as an empty
                ' string, which FillValues later skips because TryParse fails on it.
                If Not Me.IsGlobal Then
                    ModuleLayers.WI.DBLayerWI.SetErweiterteZuweisung(Me.m_ds, Me.MTAssignId, Me.HID, "Auftraggeber",
                                                                     If(Me.Auftraggeber.HasValue, Me.Auftraggeber, String.Empty))
                    ModuleLayers.WI.DBLayerWI.SetErweiterteZuweisung(Me.m_ds, Me.MTAssignId, Me.HID, "AuftrAnsprId",
                                                                     If(Me.AuftraggeberAnsprech.HasValue, Me.AuftraggeberAnsprech, String.Empty))
                    ModuleLayers.WI.DBLayerWI.SetErweiterteZuweisung(Me.m_ds, Me.MTAssignId, Me.HID, "AuftrPostId",
                                                                     If(Me.AuftraggeberPost.HasValue, Me.AuftraggeberPost, String.Empty))

                    ModuleLayers.WI.DBLayerWI.SetErweiterteZuweisung(Me.m_ds, Me.MTAssignId, Me.HID, "Firma",
                                                                     If(Me.Firma.HasValue, Me.Firma, String.Empty))
                    ModuleLayers.WI.DBLayerWI.SetErweiterteZuweisung(Me.m_ds, Me.MTAssignId, Me.HID, "FirmaAnsprId",
                                                                     If(Me.FirmaAnsprech.HasValue, Me.FirmaAnsprech, String.Empty))
                    ModuleLayers.WI.DBLayerWI.SetErweiterteZuweisung(Me.m_ds, Me.MTAssignId, Me.HID, "FirmaPostId",
                                                                     If(Me.FirmaPost.HasValue, Me.FirmaPost, String.Empty))


                    ' Times are saved as the string that ConvertBack produces for the current
                    ' culture; FillValues reads them back through ConvertS.
                    ModuleLayers.WI.DBLayerWI.SetErweiterteZuweisung(Me.m_ds, Me.MTAssignId, Me.HID, "Zeit", CStr(Me.m_X6TimeConv.ConvertBack(Me.Zeit, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)))
                    ModuleLayers.WI.DBLayerWI.SetErweiterteZuweisung(Me.m_ds, Me.MTAssignId, Me.HID, "Endzeit", CStr(Me.m_X6TimeConv.ConvertBack(Me.Endzeit, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)))
                End If
            Else
                ' Insert branch: the Guid of the new definition links the assignment created next.
                Dim defGuid As Guid = ModuleLayers.WI.DBLayerWI.InsertMaintainDefinition(Me.m_ds, Nothing, False,
                                                                    Me.IsGlobal,
                                                                    Name, Description, Comment, Category, MTType, Number,
                                                                    Grundlage, CInt(Intervall), IntervallType, GueltigVon,
                                                                    GueltigBis, GueltigBem, CType(ChoiceType, Guid?),
                                                                    ChoiceTypeDesc, SelectedUserDefinedAction,
                                                                    ContinueOnExceeded,
                                                                    m_AppSpace.SecurityProvider.UID)

                If Not Me.IsGlobal Then
                    ' A non-global entry is attached to the element found for HID; its GUID
                    ' becomes the assignment target, and the returned assignId keys the extended
                    ' values.
                    Dim boHandle As TORRANOR.Framework.Core.PIDXEntry = DataElements.SelectElement(Me.m_ds, New HID(Me.HID), "")
                    Dim assignId As Guid = ModuleLayers.WI.DBLayerWI.InsertAssign(Me.m_ds, defGuid, Nothing, New Guid(boHandle.GUID),
                                                                                  Me.m_AppSpace.SecurityProvider.UID)

                    ' Erweiterte Eigenschaften
                    ModuleLayers.WI.DBLayerWI.SetErweiterteZuweisung(Me.m_ds, assignId, Me.HID, "Auftraggeber",
                                                                    If(Me.Auftraggeber.HasValue, Me.Auftraggeber, String.Empty))
                    ModuleLayers.WI.DBLayerWI.SetErweiterteZuweisung(Me.m_ds, assignId, Me.HID, "AuftrAnsprId",
                                                                     If(Me.AuftraggeberAnsprech.HasValue, Me.AuftraggeberAnsprech, String.Empty))
                    ModuleLayers.WI.DBLayerWI.SetErweiterteZuweisung(Me.m_ds, assignId, Me.HID, "AuftrPostId",
                                                                     If(Me.AuftraggeberPost.HasValue, Me.AuftraggeberPost, String.Empty))

                    ModuleLayers.WI.DBLayerWI.SetErweiterteZuweisung(Me.m_ds, assignId, Me.HID, "Firma",
                                                                    If(Me.Firma.HasValue, Me.Firma, String.Empty))
                    ModuleLayers.WI.DBLayerWI.SetErweiterteZuweisung(Me.m_ds, assignId, Me.HID, "FirmaAnsprId",
                                                                    If(Me.FirmaAnsprech.HasValue, Me.FirmaAnsprech, String.Empty))
                    ModuleLayers.WI.DBLayerWI.SetErweiterteZuweisung(Me.m_ds, assignId, Me.HID, "FirmaPostId",
                                                                    If(Me.FirmaPost.HasValue, Me.FirmaPost, String.Empty))


                    ModuleLayers.WI.DBLayerWI.SetErweiterteZuweisung(Me.m_ds, assignId, Me.HID, "Zeit", CStr(Me.m_X6TimeConv.ConvertBack(Me.Zeit, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)))
                    ModuleLayers.WI.DBLayerWI.SetErweiterteZuweisung(Me.m_ds, assignId, Me.HID, "Endzeit", CStr(Me.m_X6TimeConv.ConvertBack(Me.Endzeit, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)))
                Else
                    ' A global entry is attached to TypeUid with no element, and no extended
                    ' values are written for it.
                    ModuleLayers.WI.DBLayerWI.InsertAssign(Me.m_ds, defGuid, TypeUid, Nothing, Me.m_AppSpace.SecurityProvider.UID)
                End If

            End If

            ' Set only on success; on validation errors the message box lists them and neither the
            ' flags nor the event are set or raised.
            m_CloseOnOK = True
            m_DialogResult = True

            RaiseOKEvent(Me, EventArgs.Empty)
        Else
            MsgBox(ErrStr, MsgBoxStyle.Information, "Wartung erstellen...")
        End If
    End Sub

    ''' <summary>
    ''' Raises cancel without saving; values changed in the form stay in the properties.
    ''' </summary>
    Private Sub OnAbort(param As Object)
        RaiseCancelEvent(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Opens the reference filter dialog modally for the current assignment and HID; any exception
    ''' while creating or showing it goes to ShowError instead of propagating.
    ''' </summary>
    Private Sub OnEditReferenceFilter(param As Object)
        Try
            Dim dlg As FDialog = FDialog.CreateDialog(Of MTRefEdit, MTRefEditViewModel)("Referenzfilter bearbeiten...",
                                                                                        m_Container, False)
            ' Both values must be set on the child view model before ShowDialog blocks; in create
            ' mode MTAssignId is still Guid.Empty here.
            DirectCast(dlg.UIPart.ViewModel, MTRefEditViewModel).MTAssignId = Me.MTAssignId
            DirectCast(dlg.UIPart.ViewModel, MTRefEditViewModel).HID = Me.HID

            DirectCast(dlg, Window).ShowDialog()
        Catch exp As Exception
            ShowError(GetType(MTEditViewModel), "Fehler beim öffnen des Referenzbearbeitungsdialogs.", exp)
        End Try
    End Sub


    ''' <summary>
    ''' Instance converter used only by OnOK to turn Zeit and Endzeit into strings; loading calls
    ''' the shared ConvertS instead.
    ''' </summary>
    Private m_X6TimeConv As New X6TimeToDateConverter
End Class
