' Minimal IViewsCollection backed by an ObservableCollection, with InnerList exposed so owners can
' add, remove or reorder views directly. Each change to the inner list is forwarded through this
' object's CollectionChanged event, with the inner list as sender, so bound controls see reorders.
' Contains and both enumerators read straight from the inner list.
Imports Microsoft.Practices.Prism.Regions
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

Public Class SortableViewsCollection
    Implements IViewsCollection

    Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged

    Private m_List As ObservableCollection(Of Object)


    Public Sub New()
        m_List = New ObservableCollection(Of Object)

        AddHandler m_List.CollectionChanged,
            AddressOf OnCollectionChanged
    End Sub


    Private Sub OnCollectionChanged(ByVal sender As Object, _
                                    ByVal e As NotifyCollectionChangedEventArgs)
        RaiseEvent CollectionChanged(sender, e)
    End Sub


    Public ReadOnly Property InnerList As ObservableCollection(Of Object)
        Get
            Return m_List
        End Get
    End Property

    Public Function Contains(ByVal value As Object) As Boolean Implements IViewsCollection.Contains
        Return (m_List.Contains(value))
    End Function

    ''' <summary>
    ''' The generic and non-generic GetEnumerator implementations have the same parameters, so VB
    ''' needs distinct names; both return the inner list's enumerator.
    ''' </summary>
    Public Function GetEnumerator1() As IEnumerator(Of Object) Implements IEnumerable(Of Object).GetEnumerator
        Return m_List.GetEnumerator()
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_List.GetEnumerator()
    End Function

End Class
