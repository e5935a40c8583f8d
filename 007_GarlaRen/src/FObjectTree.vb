Imports TORRANOR.Framework.Core.UI

''' <summary>
''' Form with an object tree field; the constructor only runs the designer setup and does not keep
''' the data source.
''' </summary>
Public Class FObjectTree

    Private m_Tree As ObjectTree

    Public Sub New(ByVal ds As ISH.XMLStructure.ISHDataSource)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub
End Class
