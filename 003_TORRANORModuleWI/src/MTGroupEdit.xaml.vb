Imports System.Windows.Controls
Imports TORRANOR.Framework.Core

Partial Public Class MTGroupEdit
    Inherits DialogUIPart

End Class
