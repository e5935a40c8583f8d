' Stand-in for the host's security interfaces (Secure.Interface): the signed-in user, command rights and policies,
' as TORRANOR's files use them. Sign-in itself is the host's and is not rebuilt.
Namespace Secure.Interface

    ''' <summary>The host's security: who is signed in, which commands and policies the user has.</summary>
    Public Interface ISecurityProvider
        ReadOnly Property CurrentUser As SecureUser
        Function IsCommandAviable(cmdId As Integer) As Boolean
        Function IsCommandAviable(commandName As String) As Boolean
        Function IsCommandAviable(cmdId As Integer, hid As String) As Boolean
        Function IsCommandAviable(commandName As String, hid As String) As Boolean
        Function GetInheritedSecPolicy(name As String) As ISecurityPolicy
    End Interface

    ''' <summary>The command rights of one TORRANOR application space.</summary>
    Public Interface ITorranorSecurityProvider
        Inherits ISecurityProvider
        Shadows Function IsCommandAviable(cmdId As Integer) As Boolean
        Shadows Function IsCommandAviable(commandName As String) As Boolean
        Shadows Function IsCommandAviable(cmdId As Integer, hid As String) As Boolean
        Shadows Function IsCommandAviable(commandName As String, hid As String) As Boolean
    End Interface

    ''' <summary>The rights a named policy gives the current user.</summary>
    Public Interface ISecurityPolicy
        ReadOnly Property AllowRead As Boolean
        ReadOnly Property AllowWrite As Boolean
        ReadOnly Property GroupLevel As Integer
    End Interface

    ''' <summary>The signed-in user: number, personnel number, name, login and organisation.</summary>
    Public Class SecureUser
        Public Property ID As Integer
        Public Property PNR As String
        Public Property Name As String
        Public Property User As String
        Public Property Organisation As String
    End Class

End Namespace
