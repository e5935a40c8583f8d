Option Strict On
Option Explicit On

Partial Public Class GePruefElDataView
    Inherits Global.System.Windows.Controls.UserControl
    
End Class
