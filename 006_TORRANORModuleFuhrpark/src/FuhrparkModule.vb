' Places a Fahrtenbuch view, a Terminkalender view and a read-only kilometer box into three named
' Prism regions, and adds a data provider, a search provider, a command helper and static SQL
' helpers over the OT_FPM_Fahrtenbuch and OT_FPM_Termine tables. The module constructor stores the
' injected services in fields, including the data source and plug-in manager in shared fields, and
' subscribes to executed commands. Initialize then registers commands and fills regions, both
' those created later and those that already exist. When a View or Edit command runs, the selected
' entry is remembered and the kilometer region is refilled with the latest KILOMETER that DBLayer
' reads for that entry's HID. Each view is created once and reused, so every placement first
' detaches it from any earlier host.
Imports System
Imports System.Windows.Documents
Imports System.Windows
Imports System.Windows.Controls


Imports TORRANOR.Framework.Core

Imports ISH.Office
Imports ISH.Components
Imports ISH.XMLStructure
Imports ISH.PlugInLib
Imports ISH.ISH2DEngine
Imports ISH.PropertyService

Imports TORRANOR.Framework.Core.DataAccess

Imports TORRANOR.Framework.Core.Factory
Imports TORRANOR.Framework.Core.Services
Imports TORRANOR.Framework.Core.Properties
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports Microsoft.Practices.Prism.Regions
Imports RKVView.BLL
Imports System.Data.OleDb

Imports TORRANOR.Framework.Core.Events

Imports ISH.BLL
Imports TORRANOR.Framework.Core.Interfaces
Imports TORRANOR.Framework.Core.Properties.XmlPreferenceStore

Imports Microsoft.Practices.Prism.Modularity
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity


<Microsoft.Practices.Prism.Modularity.Module(ModuleName:="FuhrparkModule", OnDemand:=False)> _
Public Class FuhrparkModule
    Implements Microsoft.Practices.Prism.Modularity.IModule

    Private m_AppSpace As ApplicationSpace
    Private m_Container As IUnityContainer
    Private m_Regionmanager As IRegionManager
    Private m_Registry As IRegionViewRegistry
    Private m_EventAggregator As IEventAggregator

    ''' <summary>
    ''' Shared, so the most recently constructed module decides their values; the constructor
    ''' assigns all three before Initialize can run.
    ''' </summary>
    Public Shared m_DataProvider As BestDataProvider
    Public Shared m_ds As ISHDataSource
    Public Shared m_PManager As PlugInManager

    Private m_ShowReportsCommand As DelegateCommand(Of Object)

    ''' <summary>
    ''' Resolved lazily on first placement and kept for the module's lifetime, so the same view
    ''' instance moves between regions rather than being rebuilt.
    ''' </summary>
    Private m_Main As Fahrtenbuch
    Private m_Kalender As Terminkalender

    ''' <summary>
    ''' Entry chosen by the last View or Edit command; AddKMStand does nothing while this is
    ''' Nothing, so the kilometer region stays empty until such a command has run.
    ''' </summary>
    Private m_SelectedElement As PIDXEntry
    Private m_KMStand As TextBox

    Public Sub New(ByVal container As IUnityContainer, ByVal appSpace As ApplicationSpace, ByVal regionmanager As IRegionManager, ByVal registry As IRegionViewRegistry, ByVal eventaggregator As IEventAggregator, ByVal ds As ISHDataSource)
        m_Container = container
        m_AppSpace = appSpace
        m_Regionmanager = regionmanager
        m_Registry = registry
        m_EventAggregator = eventaggregator

        m_ds = ds

        ' The plug-in manager is resolved before BestDataProvider is built, because the provider
        ' publishes through it.
        m_PManager = m_Container.Resolve(Of PlugInManager)()

        m_DataProvider = New BestDataProvider(m_PManager, m_ds)

        ' The True argument keeps a strong reference to this handler, so the subscription lives as
        ' long as the event even if nothing else holds the module.
        m_EventAggregator.GetEvent(Of CommandExecutedEvent)().Subscribe(AddressOf OnCommandExecuted, True)
    End Sub

    Public Sub Initialize() Implements Microsoft.Practices.Prism.Modularity.IModule.Initialize
        Commands.RegisterCommands(m_ds, m_AppSpace)

        ' Covers regions that the bootstrapper adds after this point.
        AddHandler m_Container.Resolve(Of AppSpaceBootStrapper)().RegionAdded, AddressOf OnRegionAdded

        ' Regions created before the handler was attached would never raise RegionAdded for it, so
        ' they are replayed through the same path with a Nothing sender.
        For Each reg As Microsoft.Practices.Prism.Regions.IRegion In Me.m_Regionmanager.Regions
            OnRegionAdded(Nothing, New TORRANOR.Framework.Core.RegionAddedEventArgs(reg))
        Next
    End Sub

    Private Sub OnRegionAdded(sender As Object, e As RegionAddedEventArgs)
        Try
            ' Unrelated region names fall through; an exception from any Add method becomes a
            ' critical message box, so one failing region does not stop the replay loop in
            ' Initialize.
            Select Case e.RegionName
                Case TORRANOR.Module.Fuhrpark.Regions.FPM_Fahrtenbuch
                    AddFahrtenbuch(e)

                Case TORRANOR.Module.Fuhrpark.Regions.FPM_Kalender
                    AddKalender(e)

                Case TORRANOR.Module.Fuhrpark.Regions.FPM_KMStand
                    AddKMStand(e)

            End Select
        Catch ex As Exception
            MsgBox("Fehler beim Auflösen einer Region." & vbNewLine & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Fehler...")
        End Try
    End Sub

    Private Sub AddKMStand(e As RegionAddedEventArgs)
        If m_SelectedElement IsNot Nothing Then
            ' One TextBox is reused, but its text is re-read on every call, so switching the
            ' selected entry updates the shown reading.
            If m_KMStand Is Nothing Then
                m_KMStand = New TextBox()
            End If
            m_KMStand.Tag = "Kilometerstand"
            ' The Integer from SelectKMStand is converted to text; an entry without logbook rows
            ' shows 0.
            m_KMStand.Text = DBLayer.SelectKMStand(m_ds, m_SelectedElement.HID.ToString)
            m_KMStand.IsReadOnly = True
            m_KMStand.HorizontalAlignment = HorizontalAlignment.Left

            ' A WPF element can have only one logical parent, so the box is first removed from
            ' this region and, if a ContentControl still hosts it, released from that control
            ' before Add; any other parent type raises an exception.
            Dim oParent As DependencyObject = LogicalTreeHelper.GetParent(m_KMStand)
            If e.Region.Views.Contains(m_KMStand) Then
                e.Region.Remove(m_KMStand)
            End If
            If oParent Is Nothing Then
                e.Region.Add(m_KMStand)
            ElseIf TypeOf oParent Is ContentControl Then
                CType(oParent, ContentControl).Content = Nothing
                e.Region.Add(m_KMStand)
            Else
                Throw New System.Exception("Parent type unknown - " & oParent.GetType.FullName)
            End If
        End If
    End Sub

    Private Sub AddFahrtenbuch(e As RegionAddedEventArgs)
        If m_Main Is Nothing Then
            m_Main = m_Container.Resolve(Of Fahrtenbuch)()
        End If

        ' Same detach-then-add sequence as AddKMStand, applied to the single container-resolved
        ' Fahrtenbuch instance.
        Dim oParent As DependencyObject = LogicalTreeHelper.GetParent(m_Main)
        If e.Region.Views.Contains(m_Main) Then
            e.Region.Remove(m_Main)
        End If
        If oParent Is Nothing Then
            e.Region.Add(m_Main)
        ElseIf TypeOf oParent Is ContentControl Then
            CType(oParent, ContentControl).Content = Nothing
            e.Region.Add(m_Main)
        Else
            Throw New System.Exception("Parent type unknown - " & oParent.GetType.FullName)
        End If
    End Sub

    Private Sub AddKalender(e As RegionAddedEventArgs)

        If m_Kalender Is Nothing Then
            m_Kalender = m_Container.Resolve(Of Terminkalender)()
        End If

        ' Same detach-then-add sequence for the single Terminkalender instance.
        Dim oParent As DependencyObject = LogicalTreeHelper.GetParent(m_Kalender)
        If e.Region.Views.Contains(m_Kalender) Then
            e.Region.Remove(m_Kalender)
        End If
        If oParent Is Nothing Then
            e.Region.Add(m_Kalender)
        ElseIf TypeOf oParent Is ContentControl Then
            CType(oParent, ContentControl).Content = Nothing
            e.Region.Add(m_Kalender)
        Else
            Throw New System.Exception("Parent type unknown - " & oParent.GetType.FullName)
        End If
    End Sub

    ''' <summary>
    ''' Adds a button only when the command exists and the application space reports it executable
    ''' for a Nothing parameter; the delegate is registered just once, so repeated calls do not
    ''' stack duplicate handlers on the command.
    ''' </summary>
    Private Sub AddButtonToMainToolbar(region As IRegion, cmd As UICommand, command As DelegateCommand(Of Object))
        If cmd IsNot Nothing AndAlso m_AppSpace.CanCommandExecute(cmd.Id, Nothing) Then
            Dim b As New Button
            b.Command = cmd
            b.Content = cmd.Text
            If Not cmd.RegisteredCommands.Contains(command) Then
                cmd.RegisterCommand(command)
            End If
            region.Add(b)
        End If
    End Sub

    Private Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        Try
            ' The parameter must be a SingleEntryCommandParameter; any other type fails the cast,
            ' and Nothing fails the member access, and either error is logged rather than shown.
            Select Case e.Command.Name
                Case "TORRANOR_Object_View",
                    "TORRANOR_Object_Edit"
                    m_SelectedElement = CType(e.Param, SingleEntryCommandParameter).PIDXEntry

                    ' Only the kilometer region is refreshed here; the Fahrtenbuch and Kalender
                    ' views keep their current state.
                    For Each reg As Microsoft.Practices.Prism.Regions.IRegion In Me.m_Regionmanager.Regions
                        Dim rae As New RegionAddedEventArgs(reg)
                        If rae.RegionName = TORRANOR.Module.Fuhrpark.Regions.FPM_KMStand Then
                            AddKMStand(rae)
                        End If
                    Next
            End Select
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(FuhrparkModule), "OnCommandExecuted", ex)
        End Try
    End Sub
End Class

''' <summary>
''' Element data provider for the plug-in framework: fixed names identify it, PublishAll gathers ids
''' from a graph document, and PublishData(IList) pushes one property dictionary per row through the
''' plug-in manager.
''' </summary>
Public Class BestDataProvider
    Implements ISH.XMLStructure.IElementsDataProvider

    Dim m_PManager As ISH.PlugInLib.PlugInManager
    Dim m_ds As ISH.XMLStructure.ISHDataSource

    ''' <summary>
    ''' Leaves both fields Nothing; only the two-argument constructor supplies the plug-in manager
    ''' that PublishData(IList) calls.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal PManager As ISH.PlugInLib.PlugInManager, ByVal ds As ISH.XMLStructure.ISHDataSource)
        m_PManager = PManager
        m_ds = ds
    End Sub

    Public ReadOnly Property Name As String Implements ISH.XMLStructure.IElementsDataProvider.Name
        Get
            Return "BestattungData"
        End Get
    End Property

    Public ReadOnly Property ProvidedName As String Implements ISH.XMLStructure.IElementsDataProvider.ProvidedName
        Get
            Return "Bestattung"
        End Get
    End Property

    Public ReadOnly Property ProvidedName2 As String Implements ISH.XMLStructure.IElementsDataProvider.ProvidedName2
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property ProvidedName3 As String Implements ISH.XMLStructure.IElementsDataProvider.ProvidedName3
        Get
            Return String.Empty
        End Get
    End Property


    Friend Sub PublishAllInternal(ByVal GraveIds As List(Of String), Optional ByVal ClearPrevData As Boolean = True)

    End Sub

    ''' <summary>
    ''' Returns 0 on every path, including after a logged exception; a Nothing document or graph
    ''' document does nothing.
    ''' </summary>
    Public Function PublishAll(ByVal Doc As ISH.XMLStructure.XMLDocument.XMLDoc) As Integer Implements ISH.XMLStructure.IElementsDataProvider.PublishAll

        Try
            If Not Doc Is Nothing AndAlso Not Doc.GraphDoc Is Nothing Then
                Dim IDs As New List(Of String)
                ' Keeps graph objects whose GewerkID equals 500 and deduplicates their RKVId
                ' values in first-seen order; for example, ids X, Y, X yield the list X, Y.
                For Each go As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase In Doc.GraphDoc.GraphObjects

                    If go.GewerkID = 500 Then
                        If Not IDs.Contains(go.RKVId) Then
                            IDs.Add(go.RKVId)
                        End If
                    End If
                Next
                PublishAllInternal(IDs)

            End If
        Catch ex As Exception
            ' Unlike the call in OnCommandExecuted, the second argument here is the full exception
            ' text rather than a method name.
            ISH.LogHandler.LogError(GetType(BestDataProvider), ex.ToString, ex)
        End Try

        Return 0

    End Function


    Public Function PublishData(ByVal Doc As ISH.XMLStructure.XMLDocument.XMLDoc) As Integer Implements ISH.XMLStructure.IElementsDataProvider.PublishData

        Return 0

    End Function

    ''' <summary>
    ''' Each item must be a DataRow with RKV_ID, Kunde, Interessent and Bestatteter columns; a
    ''' non-DataRow item fails the loop cast, and no exception is caught in this method.
    ''' </summary>
    Public Function PublishData(ByVal data As System.Collections.IList) As Integer Implements ISH.XMLStructure.IElementsDataProvider.PublishData
        For Each row As DataRow In data
            Dim id As String = row("RKV_ID")

            ' RKV_ID is split on hyphens and its third part selects extra properties: for
            ' "A-B-002" Ids(2) is "002", so Qualität and Baumart are added (five entries), while
            ' "A-B-001" or "A-B-003" keep only the three base entries; fewer than three parts
            ' raises IndexOutOfRangeException.
            Dim Ids() As String = row("RKV_ID").ToString.Split("-"c)

            ' Keys come from PropertyValue.Name, so every name added below must be distinct or Add
            ' throws.
            Dim d As New Dictionary(Of String, ISH.PropertyValue)
            Dim pv As ISH.PropertyValue

            pv = New ISH.PropertyValue("Kunden", row("Kunde"), "Kunden", Me.ProvidedName, "zugewiesene Kunden", GetType(String).FullName)
            d.Add(pv.Name, pv)

            pv = New ISH.PropertyValue("Interessenten", row("Interessent"), "Interessenten", Me.ProvidedName, "zugewiesene Interessenten", GetType(String).FullName)
            d.Add(pv.Name, pv)

            pv = New ISH.PropertyValue("Bestatteter", row("Bestatteter"), "Bestatteter", Me.ProvidedName, "zugewiesener Bestatteter", GetType(String).FullName)
            d.Add(pv.Name, pv)

            If Not Ids(2) = "001" Then
                If Ids(2) = "002" Then
                    pv = New ISH.PropertyValue("Qualität", row("Qualitaet"), "Qualität", Me.ProvidedName, "Qualität", GetType(String).FullName)
                    d.Add(pv.Name, pv)

                    pv = New ISH.PropertyValue("Baumart", row("Baumart"), "Baumart", Me.ProvidedName, "Baumart", GetType(String).FullName)
                    d.Add(pv.Name, pv)
                End If

            End If

            ' One publish call per row, keyed by the unsplit RKV_ID.
            m_PManager.PublishInformation("GarlaRen.DRARALIODataCollector", "Best", id, d)
        Next
        Return 0
    End Function


    Public Function QueryData(ByVal Doc As ISH.XMLStructure.XMLDocument.XMLDoc) As Object Implements ISH.XMLStructure.IElementsDataProvider.QueryData

        Return 0

    End Function

    ''' <summary>
    ''' Constant capability flags that the host can read; they do not change what any method in this
    ''' class does.
    ''' </summary>
    Public ReadOnly Property SupportsPublishDataByData As Boolean Implements ISH.XMLStructure.IElementsDataProvider.SupportsPublishDataByData
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsPublishDataByDoc As Boolean Implements ISH.XMLStructure.IElementsDataProvider.SupportsPublishDataByDoc
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsPulishAll As Boolean Implements ISH.XMLStructure.IElementsDataProvider.SupportsPulishAll
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsQuery As Boolean Implements ISH.XMLStructure.IElementsDataProvider.SupportsQuery
        Get
            Return False
        End Get
    End Property


End Class


Public Class BestSearchProvider
    Inherits ISH.Search.SearchProviderBase

    Private Shared m_Instance As BestSearchProvider
    Private m_ds As ISHDataSource

    ''' <summary>
    ''' Shared slot that this class never fills; it is Nothing until some caller assigns a
    ''' constructed provider.
    ''' </summary>
    Public Shared Property Instance() As BestSearchProvider
        Get
            Return m_Instance
        End Get
        Set(ByVal value As BestSearchProvider)
            m_Instance = value
        End Set
    End Property


    Public Sub New(ByVal ds As ISHDataSource)

        ' Each construction gets a fresh Guid, so two providers over the same data source still
        ' have distinct ids.
        m_Id = Guid.NewGuid

        m_ds = ds

        m_Name = "BestDataProvider"
        m_DisplayName = "Suche nach Personen"
        m_Description = m_DisplayName

        AddParameters()
    End Sub

    Private Sub AddParameters()
        ' The list is replaced rather than appended to, so calling AddParameters again still
        ' leaves exactly six string parameters.
        m_Parameters = New List(Of ISH.Search.ISearchParameter)
        m_Parameters.Add(New ISH.Search.SearchParameter("NUMMER", "Nummer", GetType(String)))
        m_Parameters.Add(New ISH.Search.SearchParameter("KATEGORIE", "Kategorie", GetType(String)))
        m_Parameters.Add(New ISH.Search.SearchParameter("BEREICH", "Bereich", GetType(String)))
        m_Parameters.Add(New ISH.Search.SearchParameter("NAME", "Name", GetType(String)))
        m_Parameters.Add(New ISH.Search.SearchParameter("ADRESSE", "Adresse", GetType(String)))
        m_Parameters.Add(New ISH.Search.SearchParameter("KONTAKT", "Kontakt", GetType(String)))
    End Sub

    Public Overrides Function Search(ByVal Parameter As List(Of ISH.Search.ISearchParameter)) As ISH.Search.ISearchResultList
        Return Nothing
    End Function


End Class

''' <summary>
''' Holds the command key used for registration; RegisterCommands is called from
''' FuhrparkModule.Initialize.
''' </summary>
Public Structure Commands
    Public Shared Bestattung_Reports As String = "Bestattung_Reports"

    Public Shared Sub RegisterCommands(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace)
        appSpace.InsertAndRegisterCommand(ds, Bestattung_Reports, "Berichte", "Berichte Verkabelung")
    End Sub
End Structure

Public Class DBLayer

    Public Shared Function SelectFahrtenbuch(ByVal ds As ISHDataSource, ByVal HID As String) As DataTable
        Dim sSQL As String
        ' Rows come back ordered by DATUM_EINTRAG, the timestamp that InsertFahrtenbuchEintrag
        ' stamps on each new entry.
        sSQL = "SELECT * FROM @schema.OT_FPM_Fahrtenbuch WHERE HID=@hid ORDER BY DATUM_EINTRAG"
        Return ds.RunQuery(TORRANOR.Framework.Core.Data.PrepareSql(sSQL), ds.GetNewParameter("@hid", HID))
    End Function

    Public Shared Function SelectFahrtenbuchEintrag(ByVal ds As ISHDataSource, ByVal id As Integer) As DataTable
        Dim sSQL As String
        sSQL = "SELECT * FROM @schema.OT_FPM_Fahrtenbuch WHERE ID=@id"
        Return ds.RunQuery(TORRANOR.Framework.Core.Data.PrepareSql(sSQL), ds.GetNewParameter("@id", id))
    End Function

    Public Shared Function SelectKMStand(ByVal ds As ISHDataSource, ByVal HID As String) As Integer
        Dim sSQL As String
        ' TOP 1 with a descending DATUM_EINTRAG sort picks the most recently recorded entry, and
        ' ISNULL maps a null KILOMETER to 0; for example, entries of 1200 and then 1350 yield
        ' 1350.
        sSQL = "SELECT TOP 1 ISNULL(KILOMETER,0) FROM @schema.OT_FPM_Fahrtenbuch WHERE HID=@hid ORDER BY DATUM_EINTRAG DESC"
        Dim dt As DataTable = ds.RunQuery(TORRANOR.Framework.Core.Data.PrepareSql(sSQL), ds.GetNewParameter("@hid", HID))
        ' A missing table or an empty result also yields 0, so callers cannot tell an empty
        ' logbook from a stored reading of 0.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            Return 0
        End If
        Return CType(dt.Rows(0)(0), Integer)
    End Function

    Public Shared Sub InsertFahrtenbuchEintrag(ByVal ds As ISHDataSource, ByVal hid As String, ByVal anlass As String, ByVal datum_von As Date, ByVal datum_bis As Date, ByVal kilometer As Integer)
        Dim sSQL As String
        sSQL = "INSERT INTO @schema.OT_FPM_Fahrtenbuch (HID,DATUM_EINTRAG,ANLASS,DATUM_VON,DATUM_BIS,KILOMETER) VALUES (@hid,@dateentry,@anlass,@datefrom,@dateto,@km)"
        Dim para As New List(Of System.Data.Common.DbParameter)
        para.Add(ds.GetNewParameter("@hid", hid))
        ' DATUM_EINTRAG is stamped with the current time rather than taken from the caller, and
        ' SelectKMStand sorts by it; all dates go through the same ToX14Date conversion, so stored
        ' values use one format.
        para.Add(ds.GetNewParameter("@dateentry", ISH.BLL.FMCommon.ToX14Date(Now)))
        para.Add(ds.GetNewParameter("@anlass", anlass))
        para.Add(ds.GetNewParameter("@datefrom", ISH.BLL.FMCommon.ToX14Date(datum_von)))
        para.Add(ds.GetNewParameter("@dateto", ISH.BLL.FMCommon.ToX14Date(datum_bis)))
        para.Add(ds.GetNewParameter("@km", kilometer))
        ds.ExcecuteNonQuery(TORRANOR.Framework.Core.Data.PrepareSql(sSQL), para.ToArray)
    End Sub


    Public Shared Sub UpdateFahrtenbuchEintrag(ByVal ds As ISHDataSource, ByVal id As Integer, ByVal anlass As String, ByVal datum_von As Date, ByVal datum_bis As Date, ByVal kilometer As Integer)
        Dim sSQL As String
        ' HID and DATUM_EINTRAG are left untouched, so an edited entry keeps its owner and its
        ' place in the SelectKMStand ordering.
        sSQL = "UPDATE @schema.OT_FPM_Fahrtenbuch set ANLASS=@anlass,DATUM_VON=@datefrom,DATUM_BIS=@dateto,KILOMETER=@km WHERE ID=@id"
        Dim para As New List(Of System.Data.Common.DbParameter)
        para.Add(ds.GetNewParameter("@id", id))
        para.Add(ds.GetNewParameter("@anlass", anlass))
        para.Add(ds.GetNewParameter("@datefrom", ISH.BLL.FMCommon.ToX14Date(datum_von)))
        para.Add(ds.GetNewParameter("@dateto", ISH.BLL.FMCommon.ToX14Date(datum_bis)))
        para.Add(ds.GetNewParameter("@km", kilometer))
        ds.ExcecuteNonQuery(TORRANOR.Framework.Core.Data.PrepareSql(sSQL), para.ToArray)
    End Sub

    Public Shared Sub InsertTermin(ByVal ds As ISHDataSource, ByVal hid As String, ByVal pnr As String, ByVal datum_von As Date, ByVal datum_bis As Date)
        Dim sSQL As String
        sSQL = "INSERT INTO @schema.OT_FPM_Termine (HID,PNR,DATUM_VON,DATUM_BIS) VALUES (@hid,@pnr,@datefrom,@dateto)"
        Dim para As New List(Of System.Data.Common.DbParameter)
        para.Add(ds.GetNewParameter("@hid", hid))
        para.Add(ds.GetNewParameter("@pnr", pnr))
        para.Add(ds.GetNewParameter("@datefrom", ISH.BLL.FMCommon.ToX14Date(datum_von)))
        para.Add(ds.GetNewParameter("@dateto", ISH.BLL.FMCommon.ToX14Date(datum_bis)))
        ds.ExcecuteNonQuery(TORRANOR.Framework.Core.Data.PrepareSql(sSQL), para.ToArray)
    End Sub

    Public Shared Sub UpdateTermin(ByVal ds As ISHDataSource, ByVal id As Integer, ByVal hid As String, ByVal datum_von As Date, ByVal datum_bis As Date)
        Dim sSQL As String
        ' Unlike UpdateFahrtenbuchEintrag, this can move an appointment to another HID; PNR stays
        ' unchanged.
        sSQL = "UPDATE @schema.OT_FPM_Termine set HID=@hid,DATUM_VON=@datefrom,DATUM_BIS=@dateto WHERE ID=@id"
        Dim para As New List(Of System.Data.Common.DbParameter)

        para.Add(ds.GetNewParameter("@hid", hid))
        para.Add(ds.GetNewParameter("@id", id))
        para.Add(ds.GetNewParameter("@datefrom", ISH.BLL.FMCommon.ToX14Date(datum_von)))
        para.Add(ds.GetNewParameter("@dateto", ISH.BLL.FMCommon.ToX14Date(datum_bis)))
        ds.ExcecuteNonQuery(TORRANOR.Framework.Core.Data.PrepareSql(sSQL), para.ToArray)
    End Sub


    Public Shared Function SelectTermine(ByVal ds As ISHDataSource, ByVal hid As String, Optional ByVal start As Date? = Nothing) As DataTable
        Dim sSQL As String
        sSQL = "SELECT * FROM @schema.OT_FPM_Termine WHERE HID=@hid"
        Dim lst As New List(Of System.Data.Common.DbParameter)
        ' Without start, every appointment for the HID is returned; with start, the comparison is
        ' strict, so an appointment whose converted DATUM_VON equals the converted start is left
        ' out.
        If start.HasValue Then
            sSQL &= " and DATUM_VON>@start"
            lst.Add(ds.GetNewParameter("@start", ISH.BLL.FMCommon.ToX14Date(start.Value)))
        End If
        lst.Add(ds.GetNewParameter("@hid", hid))
        Return ds.RunQuery(TORRANOR.Framework.Core.Data.PrepareSql(sSQL), lst.ToArray)
    End Function

    Public Shared Sub DeleteTermin(ByVal ds As ISHDataSource, ByVal id As Integer)
        Dim sSQL As String
        ' Removes one appointment by its ID; an unknown ID affects no rows.
        sSQL = "DELETE FROM @schema.OT_FPM_Termine WHERE ID=@id"
        Dim para As New List(Of System.Data.Common.DbParameter)
        para.Add(ds.GetNewParameter("@id", id))
        ds.ExcecuteNonQuery(TORRANOR.Framework.Core.Data.PrepareSql(sSQL), para.ToArray)
    End Sub

End Class

<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.10.0.0"), _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' A single synchronized wrapper is created on first use of the class and handed out by Default
    ''' and by My.Settings.
    ''' </summary>
    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            Return defaultInstance
        End Get
    End Property
End Class

Namespace My
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.TORRANOR.Module.Fuhrpark.MySettings
            Get
                ' Returns the same shared instance as MySettings.Default.
                Return Global.TORRANOR.Module.Fuhrpark.MySettings.Default
            End Get
        End Property
    End Module
End Namespace

Namespace My.Resources
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' Created on first access and then cached; the base name must match the resource
                ' name embedded in this assembly.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("TORRANOR.Module.Fuhrpark.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
    End Module
End Namespace

''' <summary>
''' Region names compared in OnRegionAdded and OnCommandExecuted; a shell region must carry exactly
''' one of these strings to receive the matching view.
''' </summary>
Public Class Regions
    Public Const FPM_Fahrtenbuch As String = "FPM_Fahrtenbuch"
    Public Const FPM_Kalender As String = "FPM_Kalender"
    Public Const FPM_KMStand As String = "FPM_KMStand"
End Class
