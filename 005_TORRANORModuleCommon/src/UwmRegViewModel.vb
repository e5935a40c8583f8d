' Backs a view of legal register (Rechtsregister) entries for the element chosen by an object view
' or edit command. The register list and the editor are cleared first. Registers are queried by
' the first HID part, and if none are found they are queried again by the first two parts joined
' by "-". The last row found becomes the selected definition. CommandShowReg builds a catalog
' rights editor for that definition and exposes it through UwmReg. Jahr starts as the current
' year.
Imports System.ComponentModel
Imports System.Windows
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure
Imports GarlaRen
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Commands
Imports System.Runtime.InteropServices
Imports System.Windows.Interop

Public Class UwmRegViewModel
    Inherits ViewModelBase


    Sub New(eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        '----------------------------------------
        Jahr = Now.Year
        ' The command can execute only outside a template region.
        Me.CommandShowReg = New DelegateCommand(Of Object)(AddressOf OnShowReg, AddressOf OnCanShowReg)
    End Sub
    Protected Overrides Sub OnCommandExecuted(e As Events.CommandExecutedEventArgs)
        ' The base handling runs first; template region instances then stop before any register
        ' lookup.
        MyBase.OnCommandExecuted(e)
        If IsTemplateRegion Then Exit Sub
        '----------------------------------------
        Try
            Dim cmd As String = e.Command.Name
            Select Case cmd
                Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                    ' The parameter is converted implicitly, so a different type throws and is
                    ' logged by the Catch.
                    Dim entry As SingleEntryCommandParameter = e.Param
                    Dim hid As String = Framework.Core.HID.GetHIDPart(entry.HID, 1)
                    ' Both are cleared before the lookup so a failed or empty lookup leaves
                    ' nothing from the previous element.
                    Me.RegDefinitionen = Nothing
                    Me.UwmReg = Nothing
                    ' The lengths gate both queries. For example, first part "ABC123" (6
                    ' characters) is queried; if that finds nothing and the HID has a second level
                    ' "0001", "ABC123-0001" (10 characters) is queried. Any other length skips the
                    ' query.
                    If hid.Length = 6 Then
                        Dim tab As DataTable = ISH.BLL.FMUmweltRechtsregisterLayer.SelectRechtsregisterIns(m_ds, hid)
                        If tab IsNot Nothing AndAlso tab.Rows.Count > 0 Then
                            Me.RegDefinitionen = tab.DefaultView
                            ' The last row of the default view is selected, whatever order the
                            ' query returned.
                            Me.SelectedRegDefinition = Me.RegDefinitionen.Item(Me.RegDefinitionen.Count - 1)
                        Else
                            If entry.HID.Level > 1 Then
                                hid = hid & "-" & Framework.Core.HID.GetHIDPart(entry.HID, 2)
                                If hid.Length = 10 Then
                                    tab = ISH.BLL.FMUmweltRechtsregisterLayer.SelectRechtsregisterIns(m_ds, hid)
                                    If tab IsNot Nothing AndAlso tab.Rows.Count > 0 Then
                                        Me.RegDefinitionen = tab.DefaultView
                                        Me.SelectedRegDefinition = Me.RegDefinitionen.Item(Me.RegDefinitionen.Count - 1)
                                    End If
                                End If
                            End If
                        End If
                    End If

            End Select
        Catch ex As Exception
            ' Any failure is shown through the log handler instead of propagating to the command
            ' source.
            LogHandler.ShowError(GetType(UwmRegViewModel), "Fehler beim Laden der Rechtsregister.", ex)
        End Try
    End Sub


    Private m_Jahr As Integer
    Public Property Jahr As Integer
        Get
            Return m_Jahr
        End Get
        Set(ByVal value As Integer)
            m_Jahr = value
            OnPropertyChanged("Jahr")
        End Set
    End Property


    Private m_UwmReg As FrameworkElement

    Public Property UwmReg() As FrameworkElement
        Get
            Return m_UwmReg
        End Get
        Set(value As FrameworkElement)
            m_UwmReg = value
            OnPropertyChanged("UwmReg")
        End Set
    End Property

    Private m_RegDefinitionen As DataView
    Public Property RegDefinitionen As DataView
        Set(ByVal value As DataView)
            m_RegDefinitionen = value
            OnPropertyChanged("RegDefinitionen")
        End Set
        Get
            Return m_RegDefinitionen
        End Get
    End Property
    ''' <summary>
    ''' Untyped, so it holds the DataRowView taken from RegDefinitionen, and OnLoadReg indexes it by
    ''' column name late-bound.
    ''' </summary>
    Private m_SelectedRegDefinition
    Public Property SelectedRegDefinition
        Get
            Return m_SelectedRegDefinition
        End Get
        Set(ByVal Value)
            m_SelectedRegDefinition = Value
            OnPropertyChanged("SelectedRegDefinition")
        End Set
    End Property

    Private _CommandShowReg As DelegateCommand(Of Object)
    Public Property CommandShowReg() As DelegateCommand(Of Object)
        Get
            Return _CommandShowReg
        End Get
        Set(ByVal value As DelegateCommand(Of Object))
            _CommandShowReg = value
        End Set
    End Property


    ''' <summary>
    ''' No selected definition clears the editor. Otherwise CatalogIdRef and AutoId become the
    ''' catalog and item IDs, and the gueltigbis text is passed on. The ItemIds assigned for the
    ''' selected element's type are passed as well; this list is empty when no element is selected.
    ''' </summary>
    Private Sub OnLoadReg()
        If Me.SelectedRegDefinition Is Nothing Then
            Me.UwmReg = Nothing
            Exit Sub
        End If
        '--------------------------------------------
        Dim lst As New List(Of Integer)
        Dim catalogid As Integer = m_SelectedRegDefinition("CatalogIdRef")
        Dim itemid As Integer = m_SelectedRegDefinition("AutoId")
        Dim dt As DataTable
        If m_SelectedElement IsNot Nothing Then
            ' Assigned items are filtered by catalog and by the element's TypeId, not by the
            ' element itself.
            dt = DBLayerUwm.SelectedAssignedItems(m_ds, catalogid, m_SelectedElement.TypeId)
            For Each r In dt.Rows
                lst.Add(r("ItemId"))
            Next
        End If
        ' A new editor control is created on each call and replaces the previous one through the
        ' UwmReg property.
        Me.UwmReg = New ucCatalogRightsEditWPF(m_ds, catalogid, itemid, True, m_SelectedRegDefinition("gueltigbis").ToString(), lst)
    End Sub

    Private Function OnCanShowReg(ByVal param As Object) As Boolean
        Return Not Me.IsTemplateRegion
    End Function

    ''' <summary>
    ''' The command parameter is ignored; the editor is always built from the current
    ''' SelectedRegDefinition.
    ''' </summary>
    Private Sub OnShowReg(ByVal param As Object)
        OnLoadReg()
    End Sub

End Class
