''' <summary>
''' Inaktive Einträge sind für den Benutzer nicht sichtbar und für ihn gelöscht. In Wirklichkeit werden sie nur nach ganz hinten in der Sortierung versetzt
''' und Sysinfo-Content wird ihnen entzogen. Gelöschte Einträge sieht er in der Bin, sie sind markiert.
''' </summary>
''' <remarks></remarks>
Public Enum PIDXEntryState As Short
    ''' <summary>
    ''' nicht definierter Objektzustand
    ''' </summary>
    ''' <remarks></remarks>
    None = 10
    ''' <summary>
    ''' inactives Objekt
    ''' </summary>
    ''' <remarks></remarks>
    Inactive = 20
    ''' <summary>
    ''' Intuitiv gelöstes Objekt
    ''' </summary>
    ''' <remarks></remarks>
    Deleted = 30

    '- Erweiterungen von Kunden -
    ConnectionPoint = 99
    ''' <summary>
    ''' Custom states use values between Deleted and DefinitelyDeleted; a new value must not
    ''' collide with them.
    ''' </summary>
    GeraetePruefung = 120
    Closed = 130
    Rejected = 140
    BGH = 200

    ''' <summary>
    ''' Objekt wurde tatsächlich dauerhaft gelöscht (in Datenbank nicht vorhanden ist)
    ''' </summary>
    ''' <remarks></remarks>
    DefinitelyDeleted = 700
End Enum
