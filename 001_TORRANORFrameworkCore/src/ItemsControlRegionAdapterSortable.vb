' Prism region adapter for ItemsControl hosts that builds a SortableRegion instead of the default
' region and attaches default behaviors itself. Prism's base adapter creates the region through
' CreateRegion and then attaches behaviors. AttachDefaultBehaviors walks every key registered in
' the behavior factory, leaves out ActiveAware and keys the region already holds, and gives
' host-aware behaviors the target control before adding them.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Practices.Prism.Regions

''' <summary>
''' Region
''' </summary>
''' <remarks></remarks>
Public Class ItemsControlRegionAdapterSortable
    Inherits ItemsControlRegionAdapter


    ''' <summary>
    ''' The main constructor
    ''' </summary>
    ''' <param name="regionBehaviorFactory"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal regionBehaviorFactory As IRegionBehaviorFactory)
        MyBase.New(regionBehaviorFactory)
    End Sub

    ''' <summary>
    ''' Diese Methode erzeugt die Region
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function CreateRegion() As IRegion
        ' With SortableRegion, added views land in its SortableViewsCollection, whose inner list
        ' owners can reorder.
        Return New SortableRegion()
    End Function

    Protected Overrides Sub AttachDefaultBehaviors(ByVal region As IRegion, ByVal regionTarget As ItemsControl)

        Dim factory As IRegionBehaviorFactory = Me.RegionBehaviorFactory
        If (Not (factory) Is Nothing) Then
            ' An ItemsControl is always a DependencyObject, so this is Nothing only when
            ' regionTarget is Nothing, and then no behavior gets a host control.
            Dim dependencyObject As DependencyObject = TryCast(regionTarget, DependencyObject)
            For Each behaviorKey As String In factory
                ' Bei einer ItemsControlRegion ist 'ActiveAware' unnötig und verlangsamt die Oberfläche
                If behaviorKey = "ActiveAware" Then
                    Continue For
                End If

                ' Keys already present on the region are skipped, so a behavior added before this
                ' call keeps its instance.
                If (Not (region.Behaviors.ContainsKey(behaviorKey))) Then
                    Dim behavior As IRegionBehavior = factory.CreateFromKey(behaviorKey)
                    If (Not (dependencyObject) Is Nothing) Then
                        ' Only behaviors implementing IHostAwareRegionBehavior receive the host
                        ' control; the rest are added without one.
                        Dim hostAware As Microsoft.Practices.Prism.Regions.Behaviors.IHostAwareRegionBehavior = TryCast(behavior, Microsoft.Practices.Prism.Regions.Behaviors.IHostAwareRegionBehavior)
                        If (Not (hostAware) Is Nothing) Then
                            hostAware.HostControl = dependencyObject
                        End If

                    End If

                    region.Behaviors.Add(behaviorKey, behavior)
                End If

            Next

        End If

    End Sub

End Class
