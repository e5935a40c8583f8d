''' <summary>
''' Gewerke, for which SelectNextPrevGraphicElementEventArgs knows the matching fields.
''' </summary>
Public Enum TORRANORGewerk
    TGA = 1
End Enum
