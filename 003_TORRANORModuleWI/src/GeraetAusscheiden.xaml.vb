' User control that, once loaded, takes the data source from the Unity container of its attached
' TORRANOR region manager and records the current user's ID. If no region manager is attached,
' both stay at their defaults, Nothing and 0.
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure
Imports ISH.PlugInLib
Imports System.Windows
Imports Microsoft.Practices.Unity

Public Class GeraetAusscheiden
    Inherits UserControl

#Region "Member"
    Private m_ds As ISHDataSource
    Private m_UserId As Integer
#End Region

    Public Sub New()

        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Casts DataContext directly: this gives Nothing when it is unset and throws when it holds
    ''' another type.
    ''' </summary>
    Private ReadOnly Property VM As GeraetAusscheidenViewModel
        Get
            Return CType(me.DataContext, GeraetAusscheidenViewModel)
        End Get
    End Property

    Private Sub GeraetAusscheiden_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim regionManager As TORRANORRegionManager = CType(Microsoft.Practices.Prism.Regions.RegionManager.GetRegionManager(Me), TORRANORRegionManager)
        If regionManager IsNot Nothing Then
            ' Load the ISHDataSource instance.
            m_ds = regionManager.AppSpace.UnityContainer.Resolve(Of ISHDataSource)()

            m_UserId = PlugInManager.Instance.SecurityProvider.CurrentUser.ID
        End If
    End Sub

End Class
