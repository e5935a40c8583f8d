' Stand-in for the host's utilities (ISH.Utilites): facts about the session and the clipboard.
Namespace ISH.Utilites

    Public Class Info

        ''' <summary>The signed-in user's login name.</summary>
        Public Shared ReadOnly Property UserName As String
            Get
                Return Environment.UserName
            End Get
        End Property

        Public Shared ReadOnly Property TempFolder As String
            Get
                Return IO.Path.GetTempPath
            End Get
        End Property

        Public Shared ReadOnly Property MyDocuments As String
            Get
                Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            End Get
        End Property

    End Class

    Public Class Clipboard

        Public Shared Sub SetText(text As String)
            System.Windows.Forms.Clipboard.SetText(text)
        End Sub

    End Class

End Namespace

Namespace ISH

    ''' <summary>Evaluates a formula over named variables (the host's formula evaluator), through DataTable.Compute.</summary>
    Public Class Evaluator

        Private ReadOnly m_Variables As New Dictionary(Of String, Object)

        Public Sub AddVariable(name As String, value As Object)
            m_Variables(name) = value
        End Sub

        Public Function Eval(formula As String) As Object
            Dim expression = Text.RegularExpressions.Regex.Replace(formula, "\b[A-Za-z_]\w*\b", Function(m) If(m_Variables.ContainsKey(m.Value), Literal(m_Variables(m.Value)), m.Value))
            Using table As New DataTable
                Return table.Compute(expression, "")
            End Using
        End Function

        Private Shared Function Literal(value As Object) As String
            If TypeOf value Is String Then Return "'" & value.ToString.Replace("'", "''") & "'"
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
