' Backs a dialog that edits the extended assignment values of one or more selected assignments at
' once, with each assignment paired by index with an entry of HID. Assigning MTAssignId triggers
' FillValues, which loads each key through SelectErweiterteZuweisung into the bound properties and
' switches on a warning whenever the selected assignments disagree. SelectErweiterteZuweisung
' reads the key from every assignment, flags disagreement and picks the most frequent non-null
' value. CommandOK runs OnOK, which writes every key back to every assignment and raises the OK
' event; CommandAbort only raises the cancel event. HID must therefore be set before MTAssignId
' and hold at least as many entries.
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports System.Windows

Public Class MTExtendedAssignsViewModel
    Inherits TORRANOR.Framework.Core.DialogViewModel

#Region "Members"

    ''' <summary>
    ''' Ids of the selected assignments, Nothing until MTAssignId is set; position x here belongs to
    ''' position x of _HID in every read and write.
    ''' </summary>
    Private m_MTAssignId() As Guid = Nothing
    Private m_Endzeit As Nullable(Of DateTime)
    Private m_Zeit As Nullable(Of DateTime)
    Private m_Auftraggeber As Nullable(Of Integer)
    Private m_AuftraggeberAnsprech As Nullable(Of Integer)
    Private m_AuftraggeberPost As Nullable(Of Integer)
    Private m_Firma As Nullable(Of Integer)
    Private m_FirmaAnsprech As Nullable(Of Integer)
    Private m_FirmaPost As Nullable(Of Integer)
    Private m_ExtWartungsID As String
    Private m_ProzessVerantwortung As String
    Private m_OperativeDurchfuehrung As String
    Private m_Funktionstraeger As String
    ''' <summary>
    ''' Raw stored strings for the four role keys; PNRs2Names turns them into the display text kept
    ''' in the matching _Name fields below.
    ''' </summary>
    Private m_Durchfuehrender As String
    ' Name der Planer/Prüfer
    Private m_ProzessVerantwortung_Name As String
    Private m_OperativeDurchfuehrung_Name As String
    Private m_Funktionstraeger_Name As String
    Private m_Durchfuehrender_Name As String
    Private m_ATVBereichID As Nullable(Of Integer)
    Private m_ATVOKategorieID As Nullable(Of Integer)
    Private m_ATVUKategorieID As Nullable(Of Integer)
    Private m_ATVKategorieText As String
    ''' <summary>
    ''' Companion values handed to the data layer with each assignment id, indexed in parallel with
    ''' m_MTAssignId.
    ''' </summary>
    Private _HID() As String
#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Endzeit and Zeit are written on OK after conversion to a string by m_X6TimeConv.
    ''' </summary>
    Public Property Endzeit As Nullable(Of DateTime)
        Set(ByVal Value As Nullable(Of DateTime))
            m_Endzeit = Value
            OnPropertyChanged("Endzeit")
        End Set
        Get
            Return m_Endzeit
        End Get
    End Property

    Public Property Zeit As Nullable(Of DateTime)
        Set(ByVal Value As Nullable(Of DateTime))
            m_Zeit = Value
            OnPropertyChanged("Zeit")
        End Set
        Get
            Return m_Zeit
        End Get
    End Property

    Public Property Auftraggeber As Nullable(Of Integer)
        Set(ByVal Value As Nullable(Of Integer))
            m_Auftraggeber = Value
            OnPropertyChanged("Auftraggeber")
        End Set
        Get
            Return m_Auftraggeber
        End Get
    End Property

    Public Property AuftraggeberAnsprech As Nullable(Of Integer)
        Set(ByVal Value As Nullable(Of Integer))
            m_AuftraggeberAnsprech = Value
            OnPropertyChanged("AuftraggeberAnsprech")
        End Set
        Get
            Return m_AuftraggeberAnsprech
        End Get
    End Property

    Public Property AuftraggeberPost As Nullable(Of Integer)
        Set(ByVal Value As Nullable(Of Integer))
            m_AuftraggeberPost = Value
            OnPropertyChanged("AuftraggeberPost")
        End Set
        Get
            Return m_AuftraggeberPost
        End Get
    End Property

    Public Property Firma As Nullable(Of Integer)
        Set(ByVal Value As Nullable(Of Integer))
            m_Firma = Value
            OnPropertyChanged("Firma")
        End Set
        Get
            Return m_Firma
        End Get
    End Property

    Public Property FirmaAnsprech As Nullable(Of Integer)
        Set(ByVal Value As Nullable(Of Integer))
            m_FirmaAnsprech = Value
            OnPropertyChanged("FirmaAnsprech")
        End Set
        Get
            Return m_FirmaAnsprech
        End Get
    End Property

    Public Property FirmaPost As Nullable(Of Integer)
        Set(ByVal Value As Nullable(Of Integer))
            m_FirmaPost = Value
            OnPropertyChanged("FirmaPost")
        End Set
        Get
            Return m_FirmaPost
        End Get
    End Property

    ''' <summary>
    ''' Stored under the key "ExterneWartungsID"; FillValues only overwrites it when the loaded
    ''' value is neither Nothing nor an empty string.
    ''' </summary>
    Public Property ExterneWartungsID As String
        Set(ByVal Value As String)
            m_ExtWartungsID = Value
            OnPropertyChanged("ExterneWartungsID")
        End Set
        Get
            Return m_ExtWartungsID
        End Get
    End Property

    ''' <summary>
    ''' Backed by m_ProzessVerantwortung and persisted under the key "ProzessVerantwortung", so the
    ''' property name and the storage key differ.
    ''' </summary>
    Public Property Verantwortungstraeger As String
        Set(ByVal Value As String)
            m_ProzessVerantwortung = Value
            OnPropertyChanged("Verantwortungstraeger")
        End Set
        Get
            Return m_ProzessVerantwortung
        End Get
    End Property

    ''' <summary>
    ''' Backed by m_OperativeDurchfuehrung and persisted under the key "OperativeDurchfuehrung".
    ''' </summary>
    Public Property Aufgabentraeger As String
        Set(ByVal Value As String)
            m_OperativeDurchfuehrung = Value
            OnPropertyChanged("Aufgabentraeger")
        End Set
        Get
            Return m_OperativeDurchfuehrung
        End Get
    End Property

    Public Property Funktionstraeger As String
        Set(ByVal Value As String)
            m_Funktionstraeger = Value
            OnPropertyChanged("Funktionstraeger")
        End Set
        Get
            Return m_Funktionstraeger
        End Get
    End Property

    Public Property Durchfuehrender As String
        Set(ByVal Value As String)
            m_Durchfuehrender = Value
            OnPropertyChanged("Durchfuehrender")
        End Set
        Get
            Return m_Durchfuehrender
        End Get
    End Property

    ''' <summary>
    ''' Display-only text built by PNRs2Names from the raw value during FillValues; OnOK never
    ''' writes the _Name properties back.
    ''' </summary>
    Public Property Verantwortungstraeger_Name As String
        Set(ByVal Value As String)
            m_ProzessVerantwortung_Name = Value
            OnPropertyChanged("Verantwortungstraeger_Name")
        End Set
        Get
            Return m_ProzessVerantwortung_Name
        End Get
    End Property

    Public Property Aufgabentraeger_Name As String
        Set(ByVal Value As String)
            m_OperativeDurchfuehrung_Name = Value
            OnPropertyChanged("Aufgabentraeger_Name")
        End Set
        Get
            Return m_OperativeDurchfuehrung_Name
        End Get
    End Property

    Public Property Funktionstraeger_Name As String
        Set(ByVal Value As String)
            m_Funktionstraeger_Name = Value
            OnPropertyChanged("Funktionstraeger_Name")
        End Set
        Get
            Return m_Funktionstraeger_Name
        End Get
    End Property

    Public Property Durchfuehrender_Name As String
        Set(ByVal Value As String)
            m_Durchfuehrender_Name = Value
            OnPropertyChanged("Durchfuehrender_Name")
        End Set
        Get
            Return m_Durchfuehrender_Name
        End Get
    End Property

    Public Property ATVBereichID As Nullable(Of Integer)
        Set(ByVal Value As Nullable(Of Integer))
            m_ATVBereichID = Value
            OnPropertyChanged("ATVBereichID")
        End Set
        Get
            Return m_ATVBereichID
        End Get
    End Property

    ''' <summary>
    ''' Set in FillValues from the parent of the loaded ATV_Kategorie value; OnOK persists only
    ''' ATVUKategorieID, so this value is derived on each load.
    ''' </summary>
    Public Property ATVOKategorieID As Nullable(Of Integer)
        Set(ByVal Value As Nullable(Of Integer))
            m_ATVOKategorieID = Value
            OnPropertyChanged("ATVOKategorieID")
        End Set
        Get
            Return m_ATVOKategorieID
        End Get
    End Property

    ''' <summary>
    ''' Loaded from and saved to the key "ATV_Kategorie".
    ''' </summary>
    Public Property ATVUKategorieID As Nullable(Of Integer)
        Set(ByVal Value As Nullable(Of Integer))
            m_ATVUKategorieID = Value
            OnPropertyChanged("ATVUKategorieID")
        End Set
        Get
            Return m_ATVUKategorieID
        End Get
    End Property

    Public Property ATVKategorieText As String
        Set(ByVal Value As String)
            m_ATVKategorieText = Value
            OnPropertyChanged("ATVKategorieText")
        End Set
        Get
            Return m_ATVKategorieText
        End Get
    End Property

    ''' <summary>
    ''' String-keyed setter, e.g. vm("Firma") = "12", which converts the string to the Integer?
    ''' property by implicit conversion; only "Firma" and "Auftraggeber" are handled and every other
    ''' name is ignored.
    ''' </summary>
    Default Public WriteOnly Property Item(ByVal Name As String) As String
        Set(ByVal value As String)
            Select Case Name
                Case "Firma"
                    Me.Firma = value
                Case "Auftraggeber"
                    Me.Auftraggeber = value
                Case Else
                    ' nothing for now
            End Select
        End Set
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    ''' Setting HID raises no change notification and triggers no reload; it is only read when
    ''' MTAssignId is assigned and on OK.
    ''' </summary>
    Public Property HID() As String()
        Get
            Return _HID
        End Get
        Set
            _HID = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning the ids immediately reloads all fields through FillValues before the change
    ''' notification, so HID has to be in place first.
    ''' </summary>
    Public Property MTAssignId() As Guid()
        Set(ByVal Value As Guid())
            m_MTAssignId = Value
            FillValues()
            OnPropertyChanged("MTAssignId")
        End Set
        Get
            Return m_MTAssignId
        End Get
    End Property

    Private _CommandOK As DelegateCommand(Of Object)
    Public Property CommandOK() As DelegateCommand(Of Object)
        Get
            Return _CommandOK
        End Get
        Set(ByVal value As DelegateCommand(Of Object))
            _CommandOK = value
        End Set
    End Property

    Private _CommandAbort As DelegateCommand(Of Object)
    Public Property CommandAbort() As DelegateCommand(Of Object)
        Get
            Return _CommandAbort
        End Get
        Set(ByVal value As DelegateCommand(Of Object))
            _CommandAbort = value
        End Set
    End Property

#Region " Data Warnings "

    ''' <summary>
    ''' The warning setters raise no change notification; FillValues sets them and then raises all
    ''' notifications together at its end.
    ''' </summary>
    Private _WarnAuftraggeberVisible As Visibility = Visibility.Collapsed
    Public Property WarnAuftraggeberVisible() As Visibility
        Get
            Return _WarnAuftraggeberVisible
        End Get
        Set(ByVal value As Visibility)
            _WarnAuftraggeberVisible = value
        End Set
    End Property

    Private _WarnFirmaVisible As Visibility = Visibility.Collapsed
    Public Property WarnFirmaVisible() As Visibility
        Get
            Return _WarnFirmaVisible
        End Get
        Set(ByVal value As Visibility)
            _WarnFirmaVisible = value
        End Set
    End Property

    Private _WarnWartungVisible As Visibility = Visibility.Collapsed
    Public Property WarnWartungVisible() As Visibility
        Get
            Return _WarnWartungVisible
        End Get
        Set(ByVal value As Visibility)
            _WarnWartungVisible = value
        End Set
    End Property

    ''' <summary>
    ''' Collapsed by default and raised in FillValues, but FillValues never sets a value for it, so
    ''' it keeps whatever was assigned before.
    ''' </summary>
    Private _WarnExtIdVisible As Visibility = Visibility.Collapsed
    Public Property WarnExtIdVisible() As Visibility
        Get
            Return _WarnExtIdVisible
        End Get
        Set(ByVal value As Visibility)
            _WarnExtIdVisible = value
        End Set
    End Property

    Private _WarnVerantwortungstraegerVisible As Visibility = Visibility.Collapsed
    Public Property WarnVerantwortungstraegerVisible() As Visibility
        Get
            Return _WarnVerantwortungstraegerVisible
        End Get
        Set(ByVal value As Visibility)
            _WarnVerantwortungstraegerVisible = value
        End Set
    End Property

    Private _WarnAufgabentraegerVisible As Visibility = Visibility.Collapsed
    Public Property WarnAufgabentraegerVisible() As Visibility
        Get
            Return _WarnAufgabentraegerVisible
        End Get
        Set(ByVal value As Visibility)
            _WarnAufgabentraegerVisible = value
        End Set
    End Property

    Private _WarnFunktionstraegerVisible As Visibility = Visibility.Collapsed
    Public Property WarnFunktionstraegerVisible() As Visibility
        Get
            Return _WarnFunktionstraegerVisible
        End Get
        Set(ByVal value As Visibility)
            _WarnFunktionstraegerVisible = value
        End Set
    End Property

    Private _WarnDurchfuehrenderVisible As Visibility = Visibility.Collapsed
    Public Property WarnDurchfuehrenderVisible() As Visibility
        Get
            Return _WarnDurchfuehrenderVisible
        End Get
        Set(ByVal value As Visibility)
            _WarnDurchfuehrenderVisible = value
        End Set
    End Property

    Private _WarnAuftragskategorieVisible As Visibility = Visibility.Collapsed
    Public Property WarnAuftragskategorieVisible() As Visibility
        Get
            Return _WarnAuftragskategorieVisible
        End Get
        Set(ByVal value As Visibility)
            _WarnAuftragskategorieVisible = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Defaults to True; FillValues raises its notification without changing it.
    ''' </summary>
    Private _ExterneWartungsIdEnabled As Boolean = True
    Public Property ExterneWartungsIdEnabled As Boolean
        Get
            Return _ExterneWartungsIdEnabled
        End Get
        Set(ByVal value As Boolean)
            _ExterneWartungsIdEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Used only in OnOK to turn Zeit and Endzeit into the stored string form.
    ''' </summary>
    Private m_X6TimeConv As New TORRANOR.Framework.Core.X6TimeToDateConverter

#End Region

    ''' <summary>
    ''' Passes the services to the dialog base class and binds the two commands to OnOK and OnAbort.
    ''' </summary>
    Public Sub New(ByVal eventaggregator As IEventAggregator, ByVal appSpace As TORRANOR.Framework.Core.ApplicationSpace, ByVal container As IUnityContainer, ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        CommandOK = New DelegateCommand(Of Object)(AddressOf OnOK)
        CommandAbort = New DelegateCommand(Of Object)(AddressOf OnAbort)

    End Sub

    ''' <summary>
    ''' Loads every editable key in a fixed sequence; for each key the property is only overwritten
    ''' when a usable value comes back, so a missing value leaves the previous property value in
    ''' place.
    ''' </summary>
    Private Sub FillValues()

        Dim Value As Object = Nothing
        Dim valuesDifferent As Boolean = False
        Dim strErrmsg As String

        ' check the avaibility of a set of fields
        Value = SelectErweiterteZuweisung(Me.MTAssignId, HID, "Auftraggeber", valuesDifferent)
        ' CType of Nothing gives Nothing, and TryParse fails on Nothing and on non-numeric text,
        ' so only numeric values reach CInt; e.g. "42" sets Auftraggeber to 42 while Nothing
        ' leaves it untouched.
        strErrmsg = CType(Value, String)
        Dim intErrCode As Integer = 0
        If Integer.TryParse(strErrmsg, intErrCode) Then
            Auftraggeber = CInt(Value)
        End If
        ' valuesDifferent is ByRef and reset by each call, so the flag reflects only the key just
        ' read.
        WarnAuftraggeberVisible = If(valuesDifferent, Visibility.Visible, Visibility.Collapsed)

        ' The contact and post ids have no warning of their own; their valuesDifferent result is
        ' discarded when the next call resets it.
        Value = SelectErweiterteZuweisung(Me.MTAssignId, HID, "AuftrAnsprId", valuesDifferent)
        strErrmsg = CType(Value, String)
        intErrCode = 0
        If Integer.TryParse(strErrmsg, intErrCode) Then
            AuftraggeberAnsprech = CInt(Value)
        End If

        Value = SelectErweiterteZuweisung(Me.MTAssignId, HID, "AuftrPostId", valuesDifferent)
        strErrmsg = CType(Value, String)
        intErrCode = 0
        If Integer.TryParse(strErrmsg, intErrCode) Then
            AuftraggeberPost = CInt(Value)
        End If

        Value = SelectErweiterteZuweisung(Me.MTAssignId, HID, "Firma", valuesDifferent)
        strErrmsg = CType(Value, String)
        intErrCode = 0
        If Integer.TryParse(strErrmsg, intErrCode) Then
            Firma = CInt(Value)
        End If
        WarnFirmaVisible = If(valuesDifferent, Visibility.Visible, Visibility.Collapsed)

        Value = SelectErweiterteZuweisung(Me.MTAssignId, HID, "FirmaAnsprId", valuesDifferent)
        strErrmsg = CType(Value, String)
        intErrCode = 0
        If Integer.TryParse(strErrmsg, intErrCode) Then
            FirmaAnsprech = CInt(Value)
        End If

        Value = SelectErweiterteZuweisung(Me.MTAssignId, HID, "FirmaPostId", valuesDifferent)
        strErrmsg = CType(Value, String)
        intErrCode = 0
        If Integer.TryParse(strErrmsg, intErrCode) Then
            FirmaPost = CInt(Value)
        End If

        ' The loaded value is the lower category; its parent category is looked up in the data
        ' source so the upper selection is filled as well.
        Value = SelectErweiterteZuweisung(Me.MTAssignId, HID, "ATV_Kategorie", valuesDifferent)
        strErrmsg = CType(Value, String)
        intErrCode = 0
        If Integer.TryParse(strErrmsg, intErrCode) Then
            ATVUKategorieID = CInt(Value)
            ATVOKategorieID = ISH.BLL.FMAuftragsverwaltung.GetParentKategorie(m_ds, CInt(Value))
        End If
        WarnAuftragskategorieVisible = If(valuesDifferent, Visibility.Visible, Visibility.Collapsed)

        ' ATV_Bereich has no separate warning; disagreement on it is not shown.
        Value = SelectErweiterteZuweisung(Me.MTAssignId, HID, "ATV_Bereich", valuesDifferent)
        strErrmsg = CType(Value, String)
        intErrCode = 0
        If Integer.TryParse(strErrmsg, intErrCode) Then
            ATVBereichID = CInt(Value)
        End If

        Value = SelectErweiterteZuweisung(Me.MTAssignId, HID, "ExterneWartungsID", valuesDifferent)
        ' In VB a Nothing string compares equal to String.Empty, so the test skips both a missing
        ' value and an empty string.
        If Not (Value?.ToString = String.Empty) Then
            ExterneWartungsID = Value.ToString
        End If
        WarnWartungVisible = If(valuesDifferent, Visibility.Visible, Visibility.Collapsed)

        Value = SelectErweiterteZuweisung(Me.MTAssignId, HID, "ProzessVerantwortung", valuesDifferent)
        If Not (Value?.ToString = String.Empty) Then
            Verantwortungstraeger = Value.ToString
            ' The raw value is passed with ";" as separator to PNRs2Names, and the returned text
            ' is shown next to the stored value.
            Verantwortungstraeger_Name = ISH.BLL.FMPerson.PNRs2Names(m_ds, Value.ToString, ";")
        End If
        WarnVerantwortungstraegerVisible = If(valuesDifferent, Visibility.Visible, Visibility.Collapsed)

        Value = SelectErweiterteZuweisung(Me.MTAssignId, HID, "OperativeDurchfuehrung", valuesDifferent)
        If Not (Value?.ToString = String.Empty) Then
            Aufgabentraeger = Value.ToString
            Aufgabentraeger_Name = ISH.BLL.FMPerson.PNRs2Names(m_ds, Value.ToString, ";")
        End If
        WarnAufgabentraegerVisible = If(valuesDifferent, Visibility.Visible, Visibility.Collapsed)

        Value = SelectErweiterteZuweisung(Me.MTAssignId, HID, "Funktionstraeger", valuesDifferent)
        If Not (Value?.ToString = String.Empty) Then
            Funktionstraeger = Value.ToString
            Funktionstraeger_Name = ISH.BLL.FMPerson.PNRs2Names(m_ds, Value.ToString, ";")
        End If
        WarnFunktionstraegerVisible = If(valuesDifferent, Visibility.Visible, Visibility.Collapsed)

        Value = SelectErweiterteZuweisung(Me.MTAssignId, HID, "Durchfuehrender", valuesDifferent)
        If Not (Value?.ToString = String.Empty) Then
            Durchfuehrender = Value.ToString
            Durchfuehrender_Name = ISH.BLL.FMPerson.PNRs2Names(m_ds, Value.ToString, ";")
        End If
        WarnDurchfuehrenderVisible = If(valuesDifferent, Visibility.Visible, Visibility.Collapsed)

        ' All warning and enable notifications are raised in one batch here because their setters
        ' do not raise them; WarnExtIdVisible and ExterneWartungsIdEnabled are notified without
        ' being changed.
        OnPropertyChanged("WarnAuftraggeberVisible")
        OnPropertyChanged("WarnFirmaVisible")
        OnPropertyChanged("WarnExtIdVisible")
        OnPropertyChanged("WarnVerantwortungstraegerVisible")
        OnPropertyChanged("WarnAufgabentraegerVisible")
        OnPropertyChanged("ExterneWartungsIdEnabled")
        OnPropertyChanged("WarnWartungVisible")
        OnPropertyChanged("WarnFunktionstraegerVisible")
        OnPropertyChanged("WarnDurchfuehrenderVisible")
        OnPropertyChanged("WarnAuftragskategorieVisible")

    End Sub

    ''' <summary>
    ''' Returns the common value of one key across all selected assignments, or the most frequent
    ''' non-null value when they differ, and reports disagreement through valuesDifferent. At least
    ''' one id is needed, since values(0) is read at the end.
    ''' </summary>
    Private Function SelectErweiterteZuweisung(ByVal assignIds() As Guid, ByVal hid() As String, ByVal extendedAssignKey As String, ByRef valuesDifferent As Boolean) As Object

        ' One slot per assignment; every value is read even after a difference is found, because
        ' the majority vote below needs them all.
        Dim values(assignIds.Length - 1) As Object
        Dim result As Object = Nothing
        valuesDifferent = False

        'Iteration über alle selektierten Zuweisungen
        For x As Integer = 0 To assignIds.Length - 1
            'Wert lesen
            values(x) = DBLayerWI.SelectErweiterteZuweisung(m_ds, assignIds(x), hid(x), extendedAssignKey)

            ' The first assignment's value becomes the reference against which the later values
            ' are compared.
            If x = 0 Then
                'Es gibt zunächst nur der Wert der ersten Zuweisung, um mit den anderen verglichen zu werden
                result = values(x)
            Else
                ' Once a difference is found the comparison stops for good; e.g. "5", "7", "5"
                ' flags at the second value and skips the third comparison.
                If Not valuesDifferent Then
                    'Es wurde bis jetzt noch kein Unterschied festgestellt, man kann also noch vergleichen
                    If result IsNot Nothing AndAlso values(x) IsNot Nothing Then
                        'Es wurden zwei Werte gelesen
                        valuesDifferent = (result <> values(x))
                    Else
                        'Es wurden nicht zwei Werte gelesen
                        If result IsNot Nothing OrElse values(x) IsNot Nothing Then
                            'Es wurde genau einer der beiden Werte gelesen
                            valuesDifferent = True
                        End If
                    End If
                End If
            End If
        Next

        ' Only non-null values take part; e.g. "5", "7", "5" groups to 5:2 and 7:1 and returns
        ' "5", while Nothing, "3" returns "3". On a tie such as "5", "7" the group seen first
        ' wins, because Group By keeps first-occurrence order and OrderByDescending is stable.
        If valuesDifferent Then
            'falls sich herausstellt, dass die Werte nicht alle gleich sind führen wir ein Mehrheitsentscheid durch um das Ergebnis zu ermitteln
            Dim groupedCounts = (From value In values Where value IsNot Nothing Group By value Into valueCount = Count()).OrderByDescending(Function(d) d.valueCount)
            ' groupedCounts is a query and never Nothing; an empty result means no non-null value
            ' was read.
            If groupedCounts IsNot Nothing AndAlso groupedCounts.Count > 0 Then
                Return groupedCounts(0).value
            Else
                Return Nothing
            End If
        End If

        ' Reached when all values agree, including when all are Nothing, so the first value stands
        ' for every assignment.
        Return values(0)

    End Function

    ''' <summary>
    ''' Writes every key to every selected assignment, so keys that differed before are made uniform
    ''' with the values shown in the dialog, which for differing keys is the majority value unless
    ''' the user changed it.
    ''' </summary>
    Private Sub OnOK(ByVal param As Object)
        Dim errMsg As String = ""

        'Aufgabe (FTS), etc. in Erweiterung eintragen
        SetErweiterteZuweisung(Me.MTAssignId, HID, "Auftraggeber", If(Me.Auftraggeber.HasValue, Me.Auftraggeber, String.Empty))
        SetErweiterteZuweisung(Me.MTAssignId, HID, "AuftrAnsprId", If(Me.AuftraggeberAnsprech.HasValue, Me.AuftraggeberAnsprech, String.Empty))
        SetErweiterteZuweisung(Me.MTAssignId, HID, "AuftrPostId", If(Me.AuftraggeberPost.HasValue, Me.AuftraggeberPost, String.Empty))
        SetErweiterteZuweisung(Me.MTAssignId, HID, "Firma", If(Me.Firma.HasValue, Me.Firma, String.Empty))
        SetErweiterteZuweisung(Me.MTAssignId, HID, "FirmaAnsprId", If(Me.FirmaAnsprech.HasValue, Me.FirmaAnsprech, String.Empty))
        SetErweiterteZuweisung(Me.MTAssignId, HID, "FirmaPostId", If(Me.FirmaPost.HasValue, Me.FirmaPost, String.Empty))
        ' ConvertBack turns the Nullable DateTime into the string form with the current culture
        ' before it is stored.
        SetErweiterteZuweisung(Me.MTAssignId, HID, "Zeit", m_X6TimeConv.ConvertBack(Me.Zeit, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture))
        SetErweiterteZuweisung(Me.MTAssignId, HID, "Endzeit", m_X6TimeConv.ConvertBack(Me.Endzeit, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture))
        ' String fields are passed as they are, including Nothing.
        SetErweiterteZuweisung(Me.MTAssignId, HID, "ExterneWartungsID", Me.ExterneWartungsID)
        SetErweiterteZuweisung(Me.MTAssignId, HID, "ProzessVerantwortung", Me.Verantwortungstraeger)
        SetErweiterteZuweisung(Me.MTAssignId, HID, "OperativeDurchfuehrung", Me.Aufgabentraeger)
        SetErweiterteZuweisung(Me.MTAssignId, HID, "Funktionstraeger", Me.Funktionstraeger)
        SetErweiterteZuweisung(Me.MTAssignId, HID, "Durchfuehrender", Me.Durchfuehrender)
        ' Only the lower category is stored; the upper category is rebuilt from it by FillValues
        ' on the next load.
        SetErweiterteZuweisung(Me.MTAssignId, HID, "ATV_Kategorie", Me.ATVUKategorieID)
        SetErweiterteZuweisung(Me.MTAssignId, HID, "ATV_Bereich", Me.ATVBereichID)

        ' errMsg starts empty and no step in this method assigns to it, so the first branch is the
        ' one taken.
        If errMsg = String.Empty Then
            ' The close and result flags are set before the OK event is raised, so they are in
            ' place when the event is handled.
            m_CloseOnOK = True
            m_DialogResult = True
            RaiseOKEvent(Me, EventArgs.Empty)
        Else
            MsgBox(errMsg, MsgBoxStyle.Information, "Wartung erstellen...")
        End If
    End Sub

    ''' <summary>
    ''' Writes the same value under one key for each assignment id with the HID entry at the same
    ''' index; with an empty id array nothing is written.
    ''' </summary>
    Private Sub SetErweiterteZuweisung(ByVal assignIds() As Guid, hid() As String, ByVal extendedAssignKey As String, ByVal value As Object)
        For x As Integer = 0 To assignIds.Length - 1
            DBLayerWI.SetErweiterteZuweisung(m_ds, assignIds(x), hid(x), extendedAssignKey, value)
        Next
    End Sub

    ''' <summary>
    ''' Raises only the cancel event; nothing is written to the data source.
    ''' </summary>
    Private Sub OnAbort(ByVal param As Object)
        RaiseCancelEvent(Me, EventArgs.Empty)
    End Sub

End Class
