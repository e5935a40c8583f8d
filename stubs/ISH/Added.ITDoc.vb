' Stand-in for the host's security provider as the host hands it to its plug-ins (GarlaRen.DRARALIOSecurityProvider):
' only the member that TORRANOR's files call. It answers from the plug-in manager's security provider.
Namespace GarlaRen

    Public Class DRARALIOSecurityProvider

        ''' <summary>The signed-in user of the host.</summary>
        Public Shared ReadOnly Property CurrentUser As Secure.Interface.SecureUser
            Get
                Return ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser
            End Get
        End Property

    End Class

End Namespace
