' Hosts one application space as a docking window whose persist string is built from that space's
' Id, letting saved dock layouts tell the windows apart.
Imports WeifenLuo.WinFormsUI.Docking

Public Class DockContentTemplate
    Inherits DockContent


    Private m_AppSpace As TORRANOR.Framework.Core.ApplicationSpace

    Public Sub New(ByVal AppSpace As TORRANOR.Framework.Core.ApplicationSpace)

        m_AppSpace = AppSpace

        Me.DockHandler.GetPersistStringCallback = AddressOf Me.OnGetPersistString
    End Sub

    Private Function OnGetPersistString() As String

        Return "GarlaRen.TORRANOR.Appspaces." & m_AppSpace.Id.ToString()

    End Function
End Class
