' Stand-in for the host's sign-in and security service: not rebuilt. It knows the user that the
' host signed in and the host policies that the host's settings give him (read / write per policy name);
' it grants no host commands. TORRANOR's own rights come from its own tables.
Imports Secure.Interface

Namespace ISH.PlugInLib

    Public Class HostSecurityProvider
        Implements ISecurityProvider

        Private ReadOnly m_Policies As IDictionary(Of String, String)

        ''' <param name="policies">The user's host policies: policy name -> its rights, "R" to read, "W" to write (e.g. "RW").</param>
        Public Sub New(user As SecureUser, Optional policies As IDictionary(Of String, String) = Nothing)
            CurrentUser = user
            m_Policies = If(policies, New Dictionary(Of String, String))
        End Sub

        Public ReadOnly Property CurrentUser As SecureUser Implements ISecurityProvider.CurrentUser

        Public Function IsCommandAviable(cmdId As Integer) As Boolean Implements ISecurityProvider.IsCommandAviable
            Return False
        End Function

        Public Function IsCommandAviable(commandName As String) As Boolean Implements ISecurityProvider.IsCommandAviable
            Return False
        End Function

        Public Function IsCommandAviable(cmdId As Integer, hid As String) As Boolean Implements ISecurityProvider.IsCommandAviable
            Return False
        End Function

        Public Function IsCommandAviable(commandName As String, hid As String) As Boolean Implements ISecurityProvider.IsCommandAviable
            Return False
        End Function

        ''' <summary>The rights of the named policy that the settings give the user; none for a policy they don't name.</summary>
        Public Function GetInheritedSecPolicy(name As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicy
            Dim rights = If(m_Policies.FirstOrDefault(Function(p) String.Equals(p.Key, name, StringComparison.OrdinalIgnoreCase)).Value, "").ToUpperInvariant
            Return New HostPolicy With {.AllowRead = rights.Contains("R"), .AllowWrite = rights.Contains("W")}
        End Function

        Private Class HostPolicy
            Implements ISecurityPolicy

            Public Property AllowRead As Boolean Implements ISecurityPolicy.AllowRead
            Public Property AllowWrite As Boolean Implements ISecurityPolicy.AllowWrite
            Public ReadOnly Property GroupLevel As Integer Implements ISecurityPolicy.GroupLevel
        End Class

    End Class

End Namespace
