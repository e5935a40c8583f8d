Imports ISH.Wpf.Controls
Imports TORRANOR.Framework.Core
''' <summary>
''' Dialog view whose grid lists the Qualifications of its data context.
''' </summary>
Public Class WIQualInfo

  Public Sub New()

    ' This call is required by the designer.
    InitializeComponent()

  End Sub
End Class
