Imports System.Windows.Controls
Imports TORRANOR.Framework.Core

Partial Public Class MTInstanceEdit
    Inherits DialogUIPart
End Class
