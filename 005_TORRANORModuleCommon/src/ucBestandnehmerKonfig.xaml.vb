''' <summary>
''' Dialog part of the holder settings; ViewModel is the DataContext.
''' </summary>
Public Class ucBestandnehmerKonfig
    Inherits DialogUIPart
End Class
