' Builds a user control whose content is an MTTree resolved from the Unity container and bound to
' a resolved MTTreeViewModel that is configured for daily-interval, responsible-filtered display.
Imports System.ComponentModel.Composition
Imports Microsoft.Practices.Unity
Imports System.Windows.Controls

Partial Public Class MTListListViewContainer
    Inherits UserControl
    Sub New(ByVal container As IUnityContainer)
        InitializeComponent()

        Dim tree As MTTree = container.Resolve(Of MTTree)()
        Dim treeViewModel As MTTreeViewModel = container.Resolve(Of MTTreeViewModel)()
        tree.Name = "Daily"
        ' The four settings are made between suspending and resuming data updates on the view
        ' model.
        treeViewModel.SuspendDataUpdates = True
        treeViewModel.ShowIntervallOnlyDaily = True
        treeViewModel.FilterResponsible = True
        treeViewModel.InstancesElementNameAnchestorDepth = 2
        treeViewModel.SuspendDataUpdates = False
        tree.DataContext = treeViewModel
        ' The node query runs only after the DataContext is assigned.
        treeViewModel.QueryMaintainNodes()
        Content = tree
    End Sub
End Class
