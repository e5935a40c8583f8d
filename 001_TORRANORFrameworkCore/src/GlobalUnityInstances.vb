''' <summary>
''' Globale Instanzen innerhalb Unity
''' </summary>
''' <remarks></remarks>
Public Class GlobalUnityInstances

    ''' <summary>
    ''' Instance Code für das ObjectTreeData Verzeichnis
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ObjectTreeData As String = "ObjectTreeData"
    ''' <summary>
    ''' The constant value is the instance name. Registration and resolution must use the same
    ''' string, so changing a value breaks lookups that use it.
    ''' </summary>
    Public Const CallingModule As String = "CallingModule"

End Class
