' Stand-in for the host's security provider as the host hands it to its plug-ins (GarlaRen.DRARALIOSecurityProvider):
' the policy look-ups that WI's contract and ADE assign views call. They answer from the plug-in manager's security provider.
Namespace GarlaRen

    Partial Public Class DRARALIOSecurityProvider

        ''' <summary>The rights of the named policy for the signed-in user.</summary>
        Public Shared Function GetInheritedSecPolicy(name As String) As Secure.Interface.ISecurityPolicy
            Return ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.GetInheritedSecPolicy(name)
        End Function

        ''' <summary>
        ''' The rights of the named policy for one site (RKV id); the host keeps no site-specific policies here, so the
        ''' user's inherited policy answers.
        ''' </summary>
        Public Shared Function GetInheritedSecPolicyProjectDependend(name As String, rkvId As String) As Secure.Interface.ISecurityPolicy
            Return GetInheritedSecPolicy(name)
        End Function

    End Class

End Namespace

' Stand-in for the host's progress window (ISH.WProgress): WI's maintenance list shows it while it
' exports to Excel and closes it when the export is done.
Namespace ISH

    Public Class WProgress
        Inherits System.Windows.Window

        Public Shared Function ShowProgress(title As String) As WProgress
            Dim progress As New WProgress With {.Title = title, .Width = 320, .Height = 80,
                .WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen}
            progress.Show()
            Return progress
        End Function
    End Class
End Namespace
