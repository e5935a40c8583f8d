' Shows the usage category and the usage (Nutzung) of a Merkmal-type element, filtered by the norm
' found for its ancestor HID. A norm change re-filters the category view, and a category choice
' re-filters the usage view. FillView restores the stored usage by setting SelectedKatVal first,
' then searching the freshly filtered usage rows. Both lookup tables are fetched once and narrowed
' afterwards only through RowFilter.
Imports System.ComponentModel
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure

Public Class RKVIMerkmalViewModel
    Inherits ViewModelBase

    Private m_Kats As DataView
    Private m_Nutzung As DataView
    Private m_SelectedKatVal As String
    Private m_SelectedNutzung As DataRowView
    Private m_Norm As Integer
    Public Property Kats As DataView
        Get
            Return m_Kats
        End Get
        Set(Value As DataView)
            m_Kats = Value
            OnPropertyChanged("Kats")
        End Set
    End Property
    Public Property Nutzung As DataView
        Get
            Return m_Nutzung
        End Get
        Set(value As DataView)
            m_Nutzung = value
            OnPropertyChanged("Nutzung")
        End Set
    End Property
    Public Property SelectedKatVal As String
        Get
            Return m_SelectedKatVal
        End Get
        Set(value As String)
            m_SelectedKatVal = value
            ' Changing the category immediately re-filters Nutzung; FillView relies on this before
            ' it searches the rows.
            LoadNutzung()
            OnPropertyChanged("SelectedKatVal")
        End Set
    End Property
    Public Property SelectedNutzung As DataRowView
        Get
            Return m_SelectedNutzung
        End Get
        Set(value As DataRowView)
            m_SelectedNutzung = value
            OnPropertyChanged("SelectedNutzung")
        End Set
    End Property
    Public Property Norm As Integer
        Get
            Return m_Norm
        End Get
        Set(value As Integer)
            ' Categories are re-filtered only when the norm really changes.
            Dim hasChanged As Boolean = (Not m_Norm = value)
            m_Norm = value
            ' Since m_Norm starts at 0, a first norm of 0 does not trigger loading and leaves Kats
            ' unset.
            If hasChanged Then LoadNutzKat()
            OnPropertyChanged("Norm")
        End Set
    End Property

    Public Sub New(eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator,
                   appSpace As ApplicationSpace,
                   container As Unity.IUnityContainer,
                   ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        GetSetNorm()
    End Sub

    Protected Overrides Sub OnObjectTreeSelectionChanged(e As MultiEntryCommandParameter)
        MyBase.OnObjectTreeSelectionChanged(e)
        If (m_SelectedElement.TypeId = FixedGUIDs.RKVI_TypeID_Merkmal) Then
            FillView()
        End If
    End Sub
    Private Sub GetSetNorm()
        ' The norm is looked up for HID.Parent(1) of the selected element, not for the element
        ' itself.
        Norm = ModuleLayers.RKVI.DBLayerRKVI.Flaeche.GetNorm(m_ds, m_SelectedElement.HID.Parent(1).ToString)
    End Sub
    Private Sub LoadNutzKat()
        Try
            ' The full category table is fetched once with argument -1; later norm changes only
            ' replace the row filter.
            If m_Kats Is Nothing Then
                Kats = Framework.Core.ModuleLayers.RKVI.DBLayerRKVI.Flaeche.GetdNutzKats(m_ds, -1).DefaultView
            End If
            ' For norm 3 the filter is FLNUTZKAT_NORM = 3.
            Kats.RowFilter = String.Format("FLNUTZKAT_NORM = {0}", m_Norm)
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RKVIMerkmalViewModel), "Fehler beim Laden der Kategorien!", ex)
        End Try
    End Sub
    Private Sub LoadNutzung()
        Try
            If Nutzung Is Nothing Then
                Nutzung = Framework.Core.ModuleLayers.RKVI.DBLayerRKVI.Flaeche.GetNutzungen(m_ds, -1, CStr(-1)).DefaultView
            End If
            If Not SelectedKatVal = "" Then
                Dim katVal = SelectedKatVal
                ' For category B and norm 3 this gives FLNUTZ_KAT = 'B' and FLNORM_ID = 3.
                Nutzung.RowFilter = String.Format("FLNUTZ_KAT = '{0}' and FLNORM_ID = {1}", katVal, m_Norm)
            Else
                ' An empty or null category gets a filter that is never true, so the view shows no
                ' rows.
                Nutzung.RowFilter = "1=2"
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RKVIMerkmalViewModel), "Fehler beim Laden der Nutzung!", ex)
        End Try
    End Sub
    Public Sub FillView()
        Try
            GetSetNorm()
            ' A second GetNorm call, for the element's own HID, supplies the value passed to
            ' GetNutzung as a string.
            Dim tNorm As Integer = ModuleLayers.RKVI.DBLayerRKVI.Flaeche.GetNorm(m_ds, m_SelectedElement.HID.ToString)
            Dim tRow = Framework.Core.ModuleLayers.RKVI.DBLayerRKVI.Flaeche.GetNutzung(m_ds, Norm, CStr(tNorm))
            If Not tRow Is Nothing Then
                SelectedKatVal = tRow.Item("FLNUTZ_KAT").ToString
                ' The search runs over the rows the filtered view currently shows and matches both
                ' FLNUTZ_ID and FLNORM_ID. The first match becomes the selection; with no match
                ' the previous selection stays.
                Dim res = Nutzung.Cast(Of Object).Where(Function(tRow1) tRow1("FLNUTZ_ID").ToString = tRow.Item("FLNUTZ_ID").ToString And tRow1("FLNORM_ID").ToString = tRow.Item("FLNORM_ID").ToString).ToArray
                If Not res Is Nothing AndAlso res.Count > 0 Then
                    SelectedNutzung = res(0)
                End If
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RKVIMerkmalViewModel), "Fehler beim Laden der Nutzung!", ex)
        End Try
    End Sub

End Class
