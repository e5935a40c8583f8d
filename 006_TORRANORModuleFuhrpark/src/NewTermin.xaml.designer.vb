Option Strict On
Option Explicit On
Option Infer Off


Partial Public Class NewTermin
    
    '''<summary>
    '''cmdOK-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldlevel von "private WithEvents" in "friend" in der Designerdatei verschieben.
    '''</remarks>
    Friend WithEvents cmdOK As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''cmdCancel-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern Feldlevel von "private WithEvents" in "friend" in der Designerdatei verschieben.
    '''</remarks>
    Friend WithEvents cmdCancel As Global.System.Windows.Controls.Button
End Class
