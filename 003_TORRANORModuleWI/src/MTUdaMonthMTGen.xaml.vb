' Declares a dialog UI part that adds no members here beyond what it inherits from DialogUIPart.
Imports TORRANOR.Framework.Core
Imports RKVView.BLL

Public Class MTUdaMonthMTGen
    Inherits DialogUIPart

End Class
