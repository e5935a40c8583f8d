Imports TORRANOR.Framework.Core
Imports System.Windows.Forms

''' <summary>
''' Its XAML holds an empty grid, and it has no logic beyond InitializeComponent.
''' </summary>
Public Class ManageTorranorImages

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

End Class
