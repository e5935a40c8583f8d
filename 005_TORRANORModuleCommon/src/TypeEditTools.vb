' Prepares type-editing tools for the main toolbar. The constructor resolves the region manager
' and keeps the first region whose name equals the framework's MainToolBar constant. It then
' fetches the TORRANOR_ShowTypeEdit command and asks the security provider whether that command is
' available.
Imports System.Diagnostics.Eventing
Imports TORRANOR.Framework.Core.ApplicationSpace
Imports TORRANOR.Framework.Core.Events
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Unity

Public Class TypeEditTools
    Private m_AppSpace As ApplicationSpace
    Private m_MainToolBar As IRegion

    ''' <summary>
    ''' Any exception during setup is logged and then swallowed, so a failed setup leaves the
    ''' object partly initialized.
    ''' </summary>
    Public Sub New(container As IUnityContainer, appSpace As ApplicationSpace)
        Try
            m_AppSpace = appSpace
            Dim regionmanager As IRegionManager = container.Resolve(Of IRegionManager)()
            ' If no region has that name, m_MainToolBar stays Nothing.
            For Each Region As IRegion In regionmanager.Regions
                If Region.Name = Framework.Core.Regions.MainToolBar Then
                    m_MainToolBar = Region
                    Exit For
                End If
            Next
            AddControls()
        Catch ex As Exception
            LogHandler.LogError(GetType(TypeEditTools), "Fehler beim Einrichten der Typbearbeitung.", ex)
        End Try

    End Sub

	Private Sub AddControls()
        Dim cmd As Framework.Core.UICommand = m_AppSpace.GetCommand("TORRANOR_ShowTypeEdit")
        m_AppSpace.SecurityProvider.IsCommandAviable(cmd.Id)
    End Sub
End Class
