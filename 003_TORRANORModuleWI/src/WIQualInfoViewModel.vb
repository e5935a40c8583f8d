' Backs a dialog listing the qualifications assigned to the Guid in MTAssignUid. The constructor
' loads once before any Guid is set, and each set of MTAssignUid loads again; every load replaces
' Qualifications and raises PropertyChanged so bound views refresh. The close command marks the
' dialog as confirmed and raises the OK event.
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Prism.Commands
Imports System.Data.SqlClient
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Public Class WIQualInfoViewModel
  Inherits DialogViewModel
  Private m_Qualifications As DataView
  Public Property Qualifications As DataView
    Get
      Return m_Qualifications
    End Get
    Set(ByVal value As DataView)
      m_Qualifications = value
      Me.OnPropertyChanged("Qualifications")
    End Set
  End Property
  Private m_MTAssignUid As Guid
  Public Property MTAssignUid() As Guid
    Get
      Return m_MTAssignUid
    End Get
    Set(ByVal value As Guid)
      m_MTAssignUid = value
      ' Reloads on every set, even when the value is unchanged.
      LoadQualifications()
    End Set
  End Property


#Region "Commands"
  Private m_CommandClose As DelegateCommand(Of String)
  Public ReadOnly Property CommandClose() As Object
    Get
      Return m_CommandClose
    End Get
  End Property
#End Region


  Public Sub New(eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As ISHDataSource)
    MyBase.New(eventaggregator, appSpace, container, ds)
    Me.m_CommandClose = New DelegateCommand(Of String)(AddressOf OnClose)

    LoadQualifications()

  End Sub

  Private Sub LoadQualifications()
    ' Goes through the property setter so the change notification fires.
    Qualifications = DBLayerWI.SelectAssignedQualifications(m_ds, m_MTAssignUid).DefaultView
  End Sub

  Private Sub OnClose(ByVal param As String)
    ' The flags are set before the event is raised so that its handlers see them; param is not
    ' used.
    Me.m_CloseOnOK = True
    Me.m_DialogResult = True
    MyBase.RaiseOKEvent(Me, EventArgs.Empty)
  End Sub

End Class
