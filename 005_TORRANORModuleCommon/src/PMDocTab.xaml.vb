' Places a view model's main form into the wfhPMDoc host and keeps the enclosing tab's header
' bound to that view model. On the first Loaded event it resolves PMDocTabViewModel from the
' application space container of the region manager attached to the control, and skips template
' regions. It subscribes to the header event before calling SetHeader, so the first header change
' already reaches SetTabItemHeaderBinding.
Imports System.Windows.Controls
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Regions
Imports TORRANOR.Framework.Core
Imports ISH

Partial Public Class PMDocTab
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Loaded can fire again when the control re-enters the visual tree, so this flag keeps the
    ''' setup to one run.
    ''' </summary>
    Private m_IsLoaded As Boolean

    Private m_ViewModel As PMDocTabViewModel
    Private m_TabItem As TabItem


    Public Sub New(ByVal container As Unity.UnityContainer)


        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()


    End Sub

    Private Sub PMDocTab_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not m_IsLoaded Then
            m_IsLoaded = True
            Try

                Dim parentRegionManager As IRegionManager
                parentRegionManager = RegionManager.GetRegionManager(Me)
                ' Template regions get no view model and the tab stays empty. The cast expects a
                ' TORRANORRegionManager.
                If Not parentRegionManager Is Nothing AndAlso Not CType(parentRegionManager, TORRANORRegionManager).IsTemplateRegion Then 'Wenn es eine ParentRegion gibt
                    m_ViewModel = CType(parentRegionManager, TORRANORRegionManager).AppSpace.UnityContainer.Resolve(Of PMDocTabViewModel)()

                    ' This must come before SetHeader below, otherwise the first header event
                    ' would reach no handler and the tab would show no header.
                    AddHandler Me.m_ViewModel.TabItemHeaderBindingValueChanged, AddressOf SetTabItemHeaderBinding

                    'Nun noch den DataContext setzen
                    Me.DataContext = m_ViewModel
                    'Set PMDoc Main Form
                    wfhPMDoc.Child = CType(Me.DataContext, PMDocTabViewModel).VertragMain
                    'einmal Changeevent auslösen
                    m_ViewModel.SetHeader()

                End If
            Catch ex As Exception
                ' m_IsLoaded is already True here, so a failed load is not retried on a later
                ' Loaded event.
                LogHandler.ShowError(GetType(PMDocTab), "Fehler beim Laden" & vbNewLine & ex.Message, ex)
            End Try
        End If
    End Sub

    Private Sub SetTabItemHeaderBinding(sender As Object, e As EventArgs)
        ' Does nothing unless the direct parent is a TabItem.
        If Not Me.Parent Is Nothing AndAlso TypeOf Me.Parent Is TabItem Then
            m_TabItem = CType(Me.Parent, TabItem)
            m_TabItem.DataContext = m_ViewModel
            ' The path "Header" resolves against the DataContext set on the line above, so the tab
            ' header follows the view model's Header property.
            m_TabItem.SetBinding(TabItem.HeaderProperty, "Header")
        End If


    End Sub
End Class
