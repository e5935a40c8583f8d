''' <summary>
''' Event Arguments to give control back to the operating view 
''' </summary>
Public Class DragCompletedEventArgs

    ''' <summary>
    ''' Handler whose element started the drag; it raises the event.
    ''' </summary>
    Private m_DragSource As DragDropHandler
    ''' <summary>
    ''' The DataObject built for the drag, which holds the values of all handlers on the
    ''' element, not a single item.
    ''' </summary>
    Private m_DragElement As Object

    ''' <summary>
    ''' Ctor to make the connection from the drop operator back to the viewmodel
    ''' </summary>
    ''' <param name="DragSource">Handler which started the drag</param>
    ''' <param name="DragElement">Dragged data</param>
    Public Sub New(DragSource As DragDropHandler, DragElement As Object)
        m_DragSource = DragSource
        m_DragElement = DragElement
    End Sub

    ''' <summary>
    ''' Source handle
    ''' </summary>
    Public ReadOnly Property DragSource As DragDropHandler
        Get
            Return m_DragSource
        End Get
    End Property

    ''' <summary>
    ''' Handle to the event data
    ''' </summary>
    Public ReadOnly Property DragElement As Object
        Get
            Return m_DragElement
        End Get
    End Property
End Class
