' Stand-in for the host's localisation library ISH_Localization: the button captions of its
' resources (Language.Properties.Resources) that the project's dialogs show.
Namespace ISH_Localization.Language.Properties

    Public Class Resources

        Public Shared ReadOnly Property Button_OK As String
            Get
                Return "OK"
            End Get
        End Property

        Public Shared ReadOnly Property Button_Cancel As String
            Get
                Return "Abbrechen"
            End Get
        End Property
    End Class

End Namespace
