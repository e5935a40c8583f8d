' Stand-in for the host's script engine (ISH.Scripting.Irony): the store of loaded user scripts by their API base type.
' The host compiles and loads the scripts; the stand-in holds what is put in.
Namespace ISH.Scripting.Irony

    ''' <summary>The base class of a user script.</summary>
    Public Class ScriptAPIBase
    End Class

    Public Class ScriptStore

        ''' <summary>The loaded scripts by the API type they derive from.</summary>
        Public Shared ReadOnly Property AllScripts As New Dictionary(Of Type, List(Of ScriptAPIBase))

    End Class

End Namespace
