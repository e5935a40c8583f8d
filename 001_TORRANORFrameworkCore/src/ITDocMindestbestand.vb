''' <summary>
''' Inhalt des Ereignisses "Mindestbestand": eine Komponentenart ist in einem Lager auf ihren
''' Mindestbestand gesunken.
''' </summary>
<Serializable>
Public Class ITDocMindestbestand

    Public Sub New(LagerName As String, KomponentenName As String, Mindestbestand As Integer, AktuellerBestand As Integer)
        Me.LagerName = LagerName
        Me.KomponentenName = KomponentenName
        Me.Mindestbestand = Mindestbestand
        Me.AktuellerBestand = AktuellerBestand
    End Sub

    Public Property LagerName As String
    Public Property KomponentenName As String
    Public Property Mindestbestand As Integer
    Public Property AktuellerBestand As Integer

End Class
