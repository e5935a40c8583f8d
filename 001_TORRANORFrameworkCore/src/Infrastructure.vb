' Keeps one InfrastructureContainer for the whole process in a shared field and exposes its
' application spaces and their controls through shared properties. Initialize must have set that
' field before AppSpaces, AppSpaceControls or IsHidAssigned are used, or they fail on a null
' reference. ReplacePlaceholdersByUIParts walks a WPF logical tree and swaps each tagged
' ContentPresenter for a control resolved from a Unity container. It uses CopyAttachedValues to
' carry the presenter's attached layout settings over to the new control.
Imports System.Data.Common
Imports System.Windows
Imports System.Windows.Controls
Imports ISH
Imports Microsoft.Practices.Unity
Imports TORRANOR.Framework.Core.ISHHelper

''' <summary>
''' Infrastructure to make Data handling easier
''' </summary>
Public Class Infrastructure
    Inherits Data

    Private Shared m_InfrastructureContainer As InfrastructureContainer

    Public Shared ReadOnly Property InfrastructureContainer As InfrastructureContainer
        Get
            Return m_InfrastructureContainer
        End Get
    End Property

    Public Shared Sub Initialize(ByVal ds As XMLStructure.ISHDataSource, ByVal PM As PlugInLib.PlugInManager)
        Try
            ' A second call after a successful setup does nothing; a container that reports itself
            ' not initialized is discarded and a new one is built.
            If m_InfrastructureContainer Is Nothing OrElse Not m_InfrastructureContainer.IsInitialized Then
                m_InfrastructureContainer = New InfrastructureContainer
                ' The field is assigned before Initialize runs, so if Initialize throws, the new
                ' unfinished container stays in place; the exception is only logged and the caller
                ' gets no signal.
                m_InfrastructureContainer.Initialize(ds, PM)
            End If
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(Infrastructure), "Fehler beim Initialisieren von TORRANOR.", ex)
        End Try
    End Sub

#Region "Add new ApplicationSpace"

    Private Shared _TORRANORGlobalDataProvider As TORRANORGlobalDataProvider
    ''' <summary>
    ''' Holt sich bei korrekt initialisiertem System einen TORRANORApplicationSpaceDataProvider
    ''' </summary>
    Public Shared Property TORRANORGlobalDataProvider As TORRANORGlobalDataProvider
        Get
            Return _TORRANORGlobalDataProvider
        End Get
        Set(value As TORRANORGlobalDataProvider)
            _TORRANORGlobalDataProvider = value
        End Set
    End Property


    ''' <summary>
    ''' Gets the AppSpaceControls from the InfrastructureContainer
    ''' </summary>
    Public Shared ReadOnly Property AppSpaceControls As Dictionary(Of Guid, UserControl)
        Get
            Return m_InfrastructureContainer.AppSpaceControls
        End Get
    End Property

    ''' <summary>
    ''' Gets the AppSpaces from the InfrastructureContainer
    ''' </summary>
    Public Shared ReadOnly Property AppSpaces As Dictionary(Of Guid, ApplicationSpace)
        Get
            Return m_InfrastructureContainer.AppSpaces
        End Get
    End Property

#End Region

#Region "Methods and Properties"

    ''' <summary>
    ''' Recurses through every logical child, depth first, and appends each control it creates to
    ''' UIParts in the order the tree is walked.
    ''' </summary>
    Friend Shared Sub ReplacePlaceholdersByUIParts(ByVal ds As XMLStructure.ISHDataSource, ByRef Control As Object, ByRef UIParts As List(Of UserControl), ByVal Container As Unity.UnityContainer)
        Dim enumerableChildren As IEnumerable = System.Windows.LogicalTreeHelper.GetChildren(Control)

        ' Children are copied into a list first because a Panel's Children collection is changed
        ' below while the loop runs, which a live enumeration would not survive.
        Dim children As New List(Of DependencyObject)
        For Each child As Object In enumerableChildren
            If TypeOf child Is DependencyObject Then children.Add(CType(child, DependencyObject))
        Next

        For Each child As Object In children
            If TypeOf child Is ContentPresenter Then
                Dim objectViewPresenter As ContentPresenter = DirectCast(child, ContentPresenter)

                ' Tag is an Object compared as a string, and Nothing counts as equal to an empty
                ' string here, so presenters without a Tag are skipped.
                If objectViewPresenter.Tag <> String.Empty Then
                    Dim UIPart As UserControl = Nothing

                    ' Both sides are lower-cased, so the match ignores case, and the trailing *
                    ' also accepts an empty view name.
                    If objectViewPresenter.Tag.ToString.ToLower Like "TORRANOR.Framework.Core.ObjectViewTree__*".ToLower Then
                        Dim oType As Type = GetType(ObjectViewTree)
                        Dim oOVTree As ObjectViewTree = Container.Resolve(oType)
                        ' The view name follows the type's full name and two underscores:
                        ' "TORRANOR.Framework.Core.ObjectViewTree__Main" gives "Main". The cut length
                        ' comes from FullName, so FullName must equal the literal in the pattern
                        ' above.
                        oOVTree.ViewName = objectViewPresenter.Tag.ToString().Substring(oType.FullName.Length + 2)
                        If objectViewPresenter.GetValue(AttachedProperties.ObjectViewTreeFMSRightsProperty) Then
                            oOVTree.UseFMSRights = True
                        End If
                        UIPart = oOVTree
                    Else
                        ' Any other Tag is read as a type name, looked up without throwing and
                        ' ignoring case; a name that cannot be found leaves UIPart as Nothing and
                        ' the presenter untouched.
                        Dim tUserControlType As Type = Type.GetType(objectViewPresenter.Tag, False, True)
                        If tUserControlType IsNot Nothing Then
                            UIPart = Container.Resolve(tUserControlType)
                        End If
                    End If

                    If UIPart IsNot Nothing Then
                        UIParts.Add(UIPart)
                        ' NaN means Auto in WPF, so the control sizes to the slot it is placed in
                        ' rather than to any fixed size from its own definition.
                        UIPart.Width = Double.NaN
                        UIPart.Height = Double.NaN

                        ' In a Panel the presenter is replaced at its index in Children, and the
                        ' control takes over the presenter's attached layout settings.
                        If objectViewPresenter IsNot Nothing AndAlso (TypeOf objectViewPresenter.Parent Is Panel) Then
                            Dim parent As Panel = DirectCast(objectViewPresenter.Parent, Panel)
                            CopyAttachedValues(objectViewPresenter, UIPart)
                            Dim index As Integer = parent.Children.IndexOf(objectViewPresenter)
                            parent.Children.Remove(objectViewPresenter)
                            parent.Children.Insert(index, UIPart)
                        Else
                            objectViewPresenter.Content = UIPart
                        End If

                    End If
                End If

            End If

            If TypeOf child Is DependencyObject Then
                ReplacePlaceholdersByUIParts(ds, child, UIParts, Container)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies only writable attached properties that were set locally. For example, Grid.Row=2 and
    ''' Grid.Column=1 on the presenter land on the new control, so it takes the same grid cell. A
    ''' binding is reapplied to the target rather than its current value copied.
    ''' </summary>
    Private Shared Sub CopyAttachedValues(ByVal source As DependencyObject, ByVal target As DependencyObject)
        Dim entries As LocalValueEnumerator = source.GetLocalValueEnumerator()
        While entries.MoveNext()
            Dim entry As LocalValueEntry = entries.Current
            If entry.Property.ReadOnly Then Continue While
            Dim descriptor As System.ComponentModel.DependencyPropertyDescriptor = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(entry.Property, source.GetType())
            If descriptor Is Nothing OrElse Not descriptor.IsAttached Then Continue While
            Dim binding As BindingBase = BindingOperations.GetBindingBase(source, entry.Property)
            If binding IsNot Nothing Then
                BindingOperations.SetBinding(target, entry.Property, binding)
            Else
                target.SetValue(entry.Property, entry.Value)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Returns True at the first application space whose security provider reports the HID, and
    ''' False when none does or there are no application spaces.
    ''' </summary>
    Public Shared Function IsHidAssigned(ByVal hid As HID) As Boolean
        For Each appSpace As ApplicationSpace In AppSpaces.Values
            If appSpace.SecurityProvider.IsHidAssigned(hid) Then Return True
        Next
        Return False
    End Function
#End Region

End Class
