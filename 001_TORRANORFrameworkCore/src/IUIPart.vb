''' <summary>
''' Alle UI-Module-Steuerelemente müssen dieses Interface implementieren. Es wird vor allem dazu verwendet um sie in irgendwelchen Containern anzuzeigen.
''' </summary>
Public Interface IUIPart
       Inherits IViewController
End Interface

''' <summary>
''' A view that holds a view model.
''' </summary>
Public Interface IViewController
       ''' <summary>
       ''' Typed as Object, so callers must cast it to the concrete view model.
       ''' </summary>
       Property ViewModel() As Object
End Interface

''' <summary>
''' A UI part whose view model has a known type.
''' </summary>
Public Interface IUIPart(Of T)
       Property ViewModel() As T
End Interface
