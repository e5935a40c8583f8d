' Stand-in for the host's sign-in and security service: not rebuilt. It knows the user that the
' host signed in and hands no host rights or policies of its own; TORRANOR's rights come from its own tables.
Imports Secure.Interface

Namespace ISH.PlugInLib

    Public Class HostSecurityProvider
        Implements ISecurityProvider

        Public Sub New(user As SecureUser)
            CurrentUser = user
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

        Public Function GetInheritedSecPolicy(name As String) As ISecurityPolicy Implements ISecurityProvider.GetInheritedSecPolicy
            Return New NoRightsPolicy
        End Function

        ''' <summary>A policy that grants nothing.</summary>
        Private Class NoRightsPolicy
            Implements ISecurityPolicy

            Public ReadOnly Property AllowRead As Boolean Implements ISecurityPolicy.AllowRead
            Public ReadOnly Property AllowWrite As Boolean Implements ISecurityPolicy.AllowWrite
            Public ReadOnly Property GroupLevel As Integer Implements ISecurityPolicy.GroupLevel
        End Class

    End Class

End Namespace
