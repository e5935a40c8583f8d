' Lists the available norms and copies the selected version. OnCopyVersion prepares a new-element
' dialog. After confirmation it copies the element, copies the version data and writes the
' description and comment, all inside one database transaction. Any failure rolls that transaction
' back.
Imports System.Windows
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.RKVI
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports Microsoft.Practices.Unity
Public Class RKVIVersionViewModel
    Inherits ViewModelBase


    Private m_Norm As DataView
    Public Property Norm As DataView
        Get
            Return m_Norm
        End Get
        Set(Value As DataView)
            m_Norm = Value
            OnPropertyChanged("Norm")
        End Set
    End Property

    Public Sub New(eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator,
                   appSpace As ApplicationSpace,
                   container As Unity.IUnityContainer,
                   ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        RegisterCommand(Of String)("CommandCopyVersion", AddressOf OnCopyVersion, AddressOf OnCanCopyVersion)

        LoadNorm()
    End Sub
    Private Sub LoadNorm()
        Try
            ' Norms are loaded once in the constructor, ordered by their display text.
            Dim dt = m_ds.RunQuery("SELECT FLNORM_ID,FLNORM_TEXT,defaultNorm FROM T_FLNORM order by FLNORM_TEXT")
            Norm = dt.DefaultView
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(RKVIMerkmalViewModel), "Fehler beim Laden der Norm!", ex)
        End Try
    End Sub
    Private Sub OnCopyVersion(param As String)
        Try
            Dim tFDialog = FDialog.CreateDialog(Of NewElement)("Version kopieren...", m_AppSpace.UnityContainer)
            Dim tVM = m_AppSpace.UnityContainer.Resolve(Of NewElementViewModel)()
            tFDialog.Topmost = True
            tFDialog.UIPart.ViewModel = tVM
            Dim tNewHID As String = DBLayerRKVI.GetNewVersionHID(m_ds)
            tVM.TypeUid = FixedGUIDs.RKVI_TypeID_Version
            ' The copy's HID is the parent of the selected element's HID with the GetNewVersionHID
            ' suffix appended, so it sits beside the original.
            tVM.RootHID = m_SelectedElement.HID.Parent.ToString()
            tVM.MultiCreate = False
            tVM.NewHID = tVM.RootHID + tNewHID

            ' The description is prefilled with "Kopie von" followed by the source name and HID in
            ' parentheses, and the user can still edit it in the dialog.
            tVM.Description = tVM.Description + "Kopie von " + m_SelectedElement.Name + "(" + m_SelectedElement.HID.ToString() + ")"
            ' Cancelling returns before the transaction starts, so nothing needs rolling back.
            If Not tFDialog.ShowDialog Then
                Return
            End If
            m_ds.BeginTransaction()

            'get items with relation
            Dim noUpdate As New List(Of String)
            noUpdate.Add(m_AppSpace.ObjectTypes(FixedGUIDs.RKVI_TypeID_Item).TableName.ToLower + "$rkv_id")

            DataElements.CopyElement(m_ds, m_AppSpace, m_SelectedElement.HID, tVM.NewHID, tVM.Name, True, False, m_AppSpace.SecurityProvider.UID, False, True)
            ' The version data is copied from the HID of the base class's ElementSelection to the
            ' new HID.
            DBLayerRKVI.CopyVersion(m_ds, MyBase.ElementSelection.HID, tVM.NewHID)
            ' The description and comment from the dialog are written onto the copied element
            ' after the copy.
            DataElements.UpdateElement(m_ds, tVM.NewHID, Nothing, tVM.Description, tVM.Comment, Nothing, Nothing, Nothing)

            m_ds.CommitTransaction()
            MsgBox("Version kopiert!")
        Catch ex As Exception
            ' Rolls back only while a transaction is still open, since the failure may happen
            ' before BeginTransaction or after the commit.
            If m_ds.HasTransaction Then
                m_ds.RollbackTransaction()
            End If
            ISH.LogHandler.ShowError(GetType(RKVIMainViewModel), "Fehler beim Kopieren der neuen Version!", ex)
        End Try
    End Sub
    Private Function OnCanCopyVersion(param As String) As Boolean
        Return True
    End Function

End Class
