' Holds the inventory row being created and the PIDXEntry list that the dialog fills by drag and
' drop or empties with a command. SourceItemsView wraps SourceItems in a new CollectionView on
' every read, so a PropertyChanged for it makes bindings pick up a fresh view.
' OnSourceElementsChanged raises that notification except while IsDropping is True.
Imports System.Collections.ObjectModel
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Commands
Imports System.ComponentModel
Imports Microsoft.Practices.Unity
Imports ISH.XMLStructure
Imports ISH.PlugInLib
Imports ISH.Wpf.Controls.VTreeView
Imports System.Data
Imports TORRANOR.Framework.Core

Public Class CreateInventurViewModel
    Inherits TORRANOR.Framework.Core.ViewModelBase

    Dim m_Inventur As DataRowView
    Dim m_SourceElements As New ObservableCollection(Of PIDXEntry)
    ''' <summary>
    ''' Set by the dialog's Drop handler around a batch of additions; callers must reset it before
    ''' calling OnSourceElementsChanged, or the refresh is skipped.
    ''' </summary>
    Public Property IsDropping As Boolean = False

    Public Property Inventur As DataRowView
        Get
            Return m_Inventur
        End Get
        Set(value As DataRowView)
            m_Inventur = value
            OnPropertyChanged("Inventur")
        End Set
    End Property

    Public Property SourceItems As ObservableCollection(Of PIDXEntry)
        Get
            Return m_SourceElements
        End Get
        Set(value As ObservableCollection(Of PIDXEntry))
            ' Replacing the collection raises only SourceItems; SourceItemsView is rebuilt from
            ' the new collection on its next read.
            m_SourceElements = value
            OnPropertyChanged("SourceItems")
        End Set
    End Property
    Public ReadOnly Property SourceItemsView As System.Windows.Data.CollectionView
        Get
            Return New System.Windows.Data.CollectionView(SourceItems)
        End Get
    End Property
    Public Sub New(Container As IUnityContainer, appSpace As ApplicationSpace, eventaggregator As IEventAggregator, ds As ISHDataSource, pm As PlugInManager)
        MyBase.New(eventaggregator, appSpace, Container, ds)
    End Sub

#Region "Commands"

    ''' <summary>
    ''' Created with the instance, so the bound command always targets this view model's
    ''' OnClearSourceElements.
    ''' </summary>
    Dim m_CommandClearSourceElements As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnClearSourceElements)

    Public ReadOnly Property CommandClearSourceElements As DelegateCommand(Of Object)
        Get
            Return m_CommandClearSourceElements
        End Get
    End Property

    Private Sub OnClearSourceElements(param As Object)
        ' Clears the field directly, then refreshes the view through the same path a drop uses;
        ' IsDropping is normally False here.
        m_SourceElements.Clear()
        OnSourceElementsChanged()
    End Sub

#End Region

    Public Sub OnSourceElementsChanged()
        ' Nur Invalidate etc wenn wir nicht aus OnDrop aufgerufen werden (Drag&Drop in DocExplorer)
        If Not IsDropping Then
            OnPropertyChanged("SourceItemsView")
        End If

    End Sub


End Class
