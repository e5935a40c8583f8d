' Drives a panel for choosing an object type by first choosing a group. ObjectTypeGroups offers
' the root groups plus a leading "(Allgemein)" entry. Setting SelectedGroup rebuilds ObjectTypes
' as freshly created, name-sorted view models, and setting SelectedType exposes that type's field
' definitions.
Imports System.Collections.ObjectModel
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Events

Public Class TypeSelectorPanelViewModel
    Inherits TORRANOR.Framework.Core.ViewModelBase

    Private m_SelectedType As Common.ObjectTypeViewModel
    Private m_SelectedGroup As TORRANOR.Framework.Core.ObjectTypeGroup
    Private m_Types As New ObservableCollection(Of ObjectTypeViewModel)
    Private m_Edits As New List(Of KeyValuePair(Of String, String))

    Public Sub New(ds As ISH.XMLStructure.ISHDataSource, container As Unity.IUnityContainer, appSpace As TORRANOR.Framework.Core.ApplicationSpace, eventaggregator As IEventAggregator)
        MyBase.New(eventaggregator, appSpace, container, ds)
    End Sub

    Public ReadOnly Property ObjectTypes As System.Collections.ObjectModel.ObservableCollection(Of TORRANOR.Module.Common.ObjectTypeViewModel)
        Get
            Return m_Types
        End Get
    End Property

    Public Property SelectedType As Common.ObjectTypeViewModel
        Get
            Return m_SelectedType
        End Get
        Set(ByVal value As Common.ObjectTypeViewModel)
            m_SelectedType = value
            OnPropertyChanged("SelectedType")
            ' IsTypeSelected and ObjectTypeFields are both derived from m_SelectedType, so
            ' bindings to them are notified along with it.
            OnPropertyChanged("IsTypeSelected")
            OnPropertyChanged("ObjectTypeFields")
        End Set
    End Property

    Public ReadOnly Property IsTypeSelected As Boolean
        Get
            Return m_SelectedType IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property ObjectTypeFields As IEnumerable(Of ObjectTypeFieldDefinition)
        Get
            If m_SelectedType IsNot Nothing Then
                ' Returns a copy of the field definitions, or Nothing when no type is selected.
                Return m_SelectedType.ObjectType.Fields.Values.ToList
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property ObjectTypeGroups() As IEnumerable(Of TORRANOR.Framework.Core.ObjectTypeGroup)
        Get
            ' Only root groups are listed, sorted by name. Each read builds a new list and a new
            ' placeholder object.
            Dim groups As IEnumerable(Of TORRANOR.Framework.Core.ObjectTypeGroup) = From rgroup In m_AppSpace.RootGroups.Values Select rgroup Order By rgroup.Name
            ' The placeholder's Guid.Empty Id is what SelectedGroup treats as "types without a
            ' group".
            Dim ngroup As New TORRANOR.Framework.Core.ObjectTypeGroup(Guid.Empty, "(Allgemein)", "", "", Nothing)
            Dim result As List(Of TORRANOR.Framework.Core.ObjectTypeGroup) = groups.ToList
            result.Insert(0, ngroup)
            Return result
        End Get
    End Property


    Public Property SelectedGroup() As TORRANOR.Framework.Core.ObjectTypeGroup
        Get
            Return m_SelectedGroup
        End Get
        Set(ByVal value As TORRANOR.Framework.Core.ObjectTypeGroup)
            m_SelectedGroup = value
            If SelectedGroup IsNot Nothing Then
                ' Clearing and then adding one item at a time keeps the same ObservableCollection
                ' instance bound to the view. The view models are new on each selection, so the
                ' previous SelectedType is no longer among them, and SelectedType itself is not
                ' reset.
                m_Types.Clear()
                If Me.SelectedGroup.Id = Guid.Empty Then
                    ' Only types whose GroupId has no value are listed under "(Allgemein)". A type
                    ' whose GroupId holds a value that matches no group does not appear here.
                    Dim list = From type In m_AppSpace.ObjectTypes.Values Select typevm = New ObjectTypeViewModel(type, m_ds, m_AppSpace) Where Not typevm.ObjectType.GroupId.HasValue Order By typevm.Name
                    For Each t As ObjectTypeViewModel In list.ToList
                        m_Types.Add(t)
                    Next
                Else
                    ' Any other group lists the entries of its own Types dictionary.
                    Dim list = From type In Me.SelectedGroup.Types.Values Select typevm = New ObjectTypeViewModel(type, m_ds, m_AppSpace) Order By typevm.Name
                    For Each t As ObjectTypeViewModel In list.ToList
                        m_Types.Add(t)
                    Next
                End If
            Else
                m_Types.Clear()
            End If

            ' These notifications are raised after the list has been refilled, and also when the
            ' group is cleared to Nothing.
            OnPropertyChanged("ObjectTypes")
            OnPropertyChanged("SelectedGroup")
        End Set
    End Property
    
End Class
