Option Strict On
Option Explicit On
Option Infer Off


Partial Public Class Terminkalender
    
    '''<summary>
    '''wfhGantt-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldlevel von "private WithEvents" in "friend" in der Designerdatei verschieben.
    '''</remarks>
    Friend WithEvents wfhGantt As Global.System.Windows.Forms.Integration.WindowsFormsHost
End Class
