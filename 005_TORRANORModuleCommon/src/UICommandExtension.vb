''' <summary>
''' Holds one function that returns a fixed string whatever command it receives.
''' </summary>
Public Module UICommandExtension

#Region "Common Menu"
    Public Function blblb(ByVal aCommand As TORRANOR.Framework.Core.UICommand.Commands) As String
        Return "blblbl"
    End Function
#End Region
End Module
