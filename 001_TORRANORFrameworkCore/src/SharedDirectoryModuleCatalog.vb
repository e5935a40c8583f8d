' Prism directory module catalog that lets several catalog instances share modules through a
' Shared list. An instance whose base scan finds modules adds each not-yet-known module name to
' the shared list and exposes its own scanned modules. An instance whose scan finds none instead
' gets fresh copies of the shared ones. Modules returns the per-instance list filled in
' Initialize, so it stays empty until Initialize runs.
Imports System.Reflection
Imports Microsoft.Practices.Prism.Modularity

Public Class SharedDirectoryModuleCatalog

    Inherits DirectoryModuleCatalog


    Private Shared m_SharedModules As List(Of ModuleInfo)

    Private m_Modules As List(Of ModuleInfo) = New List(Of ModuleInfo)

    Public Overrides Sub Initialize()
        MyBase.Initialize()

        If (m_SharedModules Is Nothing) Then
            m_SharedModules = New List(Of ModuleInfo)
        End If

        ' ich lade alle Module in dieses Catalog. Aus Gründen der einfachheit muß 
        ' mehrfches Laden von Modulen untersagt werden

        Dim regionModule As ModuleInfo

        If (Not (MyBase.Modules) Is Nothing AndAlso MyBase.Modules.Count > 0) Then
            For Each regionModule In MyBase.Modules
                If Not m_SharedModules.Exists(Function(x) x.ModuleName = regionModule.ModuleName) Then
                    ' New ModuleInfo objects are built rather than reused, taking only name, type
                    ' and dependency list.
                    Dim m As ModuleInfo = New ModuleInfo(regionModule.ModuleName, regionModule.ModuleType, regionModule.DependsOn.ToArray)
                    m_SharedModules.Add(m)
                End If
            Next

            m_Modules.AddRange(MyBase.Modules)
        Else
            For Each mod1 As ModuleInfo In m_SharedModules
                Dim m As ModuleInfo = New ModuleInfo(mod1.ModuleName, mod1.ModuleType, mod1.DependsOn.ToArray)
                m_Modules.Add(m)
            Next

        End If
    End Sub

    Protected Overrides Sub InnerLoad()
        MyBase.InnerLoad()
    End Sub

    Public Overrides Function AddGroup(ByVal initializationMode As InitializationMode, ByVal refValue As String, ByVal ParamArray moduleInfos() As ModuleInfo) As ModuleCatalog
        Return MyBase.AddGroup(initializationMode, refValue, moduleInfos)
    End Function

    Public Overrides ReadOnly Property Modules As IEnumerable(Of ModuleInfo)
        Get
            Return m_Modules
        End Get
    End Property

End Class
