''' <summary>
''' Alle UI-Module-Steuerelemente müssen dieses Interface implementieren. Es wird vor allem dazu verwendet um sie in irgendwelchen Containern anzuzeigen.
''' </summary>
Public Interface IUIPart
       ''' <summary>
       ''' Typed as Object, so callers must cast it to the concrete view model.
       ''' </summary>
       Property ViewModel() As Object
End Interface
