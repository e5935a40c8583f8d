' Defines a base class for scripts that hook into node creation and child updates, plus a shared
' dispatcher. The dispatcher passes both hooks on to the scripts that ScriptStore holds under that
' base type. Callers go through ScriptExecutor.Instance, and scripts override OnNodeCreate or
' OnNodeUpdateChildren, whose base versions do nothing.
Imports ISH.Scripting.Irony

Public Class TORRANORScriptAPIBase
    Inherits ScriptAPIBase

    Protected m_Id As Integer
    Protected m_Name As String
    Protected m_Description As String

    Public ReadOnly Property Id As Integer
        Get
            Return m_Id
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return m_Description
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(Id As Integer, Name As String, Desc As String)
        MyBase.New()
        m_Id = Id
        m_Name = Name
        m_Description = Desc
    End Sub

    ''' <summary>
    ''' Node is passed ByRef, so an override may replace it. The dispatcher hands the same reference
    ''' to each script that follows, which then sees the replacement.
    ''' </summary>
    Public Overridable Sub OnNodeCreate(ByRef Node As PIDXNode)

    End Sub

    Public Overridable Sub OnNodeUpdateChildren(ByRef Node As PIDXNode)

    End Sub

End Class

''' <summary>
''' Forwards each hook to every script stored under TORRANORScriptAPIBase, in list order. With
''' no scripts stored, the calls do nothing. Every entry must be a TORRANORScriptAPIBase, or the
''' loop cast throws.
''' </summary>
Public Class ScriptExecutor
    Inherits TORRANORScriptAPIBase

    ''' <summary>
    ''' Created once, when the class is first used; all callers share this dispatcher.
    ''' </summary>
    Private Shared m_Instance As New ScriptExecutor
    ''' <summary>
    ''' The key under which ScriptStore keeps the node scripts; it is the same type that both hooks
    ''' look up.
    ''' </summary>
    Private m_Type As Type = GetType(TORRANORScriptAPIBase)

    Public Shared ReadOnly Property Instance As ScriptExecutor
        Get
            Return m_Instance
        End Get
    End Property


    Public Overrides Sub OnNodeCreate(ByRef Node As PIDXNode)
        If ScriptStore.AllScripts.ContainsKey(m_Type) Then
            Dim list As List(Of ScriptAPIBase) = ScriptStore.AllScripts(GetType(TORRANORScriptAPIBase))
            For Each apiObject As TORRANORScriptAPIBase In list
                apiObject.OnNodeCreate(Node)
            Next
        End If
    End Sub

    Public Overrides Sub OnNodeUpdateChildren(ByRef Node As PIDXNode)
        If ScriptStore.AllScripts.ContainsKey(m_Type) Then
            Dim list As List(Of ScriptAPIBase) = ScriptStore.AllScripts(GetType(TORRANORScriptAPIBase))
            For Each apiObject As TORRANORScriptAPIBase In list
                apiObject.OnNodeUpdateChildren(Node)
            Next
        End If
    End Sub
End Class
