Option Strict On
Option Explicit On


Partial Public Class GePruefListView
    Inherits Global.System.Windows.Controls.UserControl

End Class
