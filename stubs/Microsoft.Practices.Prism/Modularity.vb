' Stand-in for Prism 4 (Microsoft.Practices.Prism.Modularity): not the real library, only what TORRANOR's files call.
Imports System.Collections.ObjectModel
Imports System.Reflection

Namespace Global.Microsoft.Practices.Prism.Modularity

    ''' <summary>
    ''' A module: resolved from the bootstrapper's container, then initialized.
    ''' </summary>
    Public Interface IModule
        Sub Initialize()
    End Interface

    ''' <summary>
    ''' Names a module class; OnDemand leaves it out of the initialization at start.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False)>
    Public NotInheritable Class ModuleAttribute
        Inherits Attribute

        Public Property ModuleName As String
        Public Property OnDemand As Boolean
    End Class

    Public Enum InitializationMode
        WhenAvailable
        OnDemand
    End Enum

    Public Class ModuleInfo
        Public Sub New(name As String, type As String, ParamArray dependsOn() As String)
            ModuleName = name
            ModuleType = type
            Me.DependsOn = New Collection(Of String)(dependsOn.ToList())
        End Sub

        Public Property ModuleName As String
        ''' <summary>
        ''' The assembly-qualified name of the module class.
        ''' </summary>
        Public Property ModuleType As String
        Public Property DependsOn As Collection(Of String)
        Public Property InitializationMode As InitializationMode
        ''' <summary>
        ''' Where the module's assembly was found.
        ''' </summary>
        Public Property Ref As String
    End Class

    Public Interface IModuleCatalog
        ReadOnly Property Modules As IEnumerable(Of ModuleInfo)
        Sub Initialize()
    End Interface

    ''' <summary>
    ''' A list of modules; Initialize loads it once, through InnerLoad.
    ''' </summary>
    Public Class ModuleCatalog
        Implements IModuleCatalog

        Private ReadOnly m_Items As New List(Of ModuleInfo)
        Private m_IsLoaded As Boolean

        Public Overridable ReadOnly Property Modules As IEnumerable(Of ModuleInfo) Implements IModuleCatalog.Modules
            Get
                Return m_Items
            End Get
        End Property

        Public Overridable Sub Initialize() Implements IModuleCatalog.Initialize
            If Not m_IsLoaded Then Load()
        End Sub

        Public Sub Load()
            m_IsLoaded = True
            InnerLoad()
        End Sub

        Protected Overridable Sub InnerLoad()
        End Sub

        Public Function AddModule(moduleInfo As ModuleInfo) As ModuleCatalog
            m_Items.Add(moduleInfo)
            Return Me
        End Function

        ''' <summary>
        ''' Adds the modules with the given initialization mode and reference.
        ''' </summary>
        Public Overridable Function AddGroup(initializationMode As InitializationMode, refValue As String, ParamArray moduleInfos() As ModuleInfo) As ModuleCatalog
            For Each moduleInfo As ModuleInfo In moduleInfos
                moduleInfo.InitializationMode = initializationMode
                moduleInfo.Ref = refValue
                AddModule(moduleInfo)
            Next
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' Finds the modules in the assemblies of ModulePath (in the order of their file names): each
    ''' public class that implements IModule, named by its ModuleAttribute or else by its type name.
    ''' </summary>
    Public Class DirectoryModuleCatalog
        Inherits ModuleCatalog

        Public Property ModulePath As String

        Protected Overrides Sub InnerLoad()
            If String.IsNullOrEmpty(ModulePath) Then Throw New InvalidOperationException("ModulePath is not set.")
            For Each file As String In IO.Directory.GetFiles(ModulePath, "*.dll").OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase)
                Dim asm As Assembly
                Try
                    asm = Assembly.LoadFrom(file)
                Catch ex As BadImageFormatException
                    Continue For
                End Try
                RegisterLoadedAssembly(asm)
                For Each moduleType As Type In LoadableTypes(asm).Where(AddressOf IsModuleType)
                    Dim attribute As ModuleAttribute = moduleType.GetCustomAttributes(GetType(ModuleAttribute), False).OfType(Of ModuleAttribute)().FirstOrDefault()
                    Dim info As New ModuleInfo(If(attribute?.ModuleName, moduleType.Name), moduleType.AssemblyQualifiedName)
                    info.InitializationMode = If(attribute IsNot Nothing AndAlso attribute.OnDemand, InitializationMode.OnDemand, InitializationMode.WhenAvailable)
                    info.Ref = New Uri(file).AbsoluteUri
                    AddModule(info)
                Next
            Next
        End Sub

        Private Shared ReadOnly LoadedAssemblies As New Dictionary(Of String, Assembly)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Assemblies loaded from the module directory are found again by name (Type.GetType, Assembly.Load), as Prism's catalog lets them.
        ''' </summary>
        Private Shared Sub RegisterLoadedAssembly(asm As Assembly)
            SyncLock LoadedAssemblies
                If LoadedAssemblies.Count = 0 Then AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveLoadedAssembly
                LoadedAssemblies(asm.GetName().Name) = asm
            End SyncLock
        End Sub

        Private Shared Function ResolveLoadedAssembly(sender As Object, args As ResolveEventArgs) As Assembly
            Dim found As Assembly = Nothing
            SyncLock LoadedAssemblies
                LoadedAssemblies.TryGetValue(New AssemblyName(args.Name).Name, found)
            End SyncLock
            Return found
        End Function

        ''' <summary>
        ''' The interface is compared by name, so a module built against another copy of this
        ''' assembly is found too.
        ''' </summary>
        Private Shared Function IsModuleType(t As Type) As Boolean
            Return t.IsClass AndAlso t.IsPublic AndAlso Not t.IsAbstract AndAlso t.GetInterfaces().Any(Function(i) i.FullName = GetType(IModule).FullName)
        End Function

        Private Shared Function LoadableTypes(asm As Assembly) As IEnumerable(Of Type)
            Try
                Return asm.GetTypes()
            Catch ex As ReflectionTypeLoadException
                Return ex.Types.Where(Function(t) t IsNot Nothing)
            End Try
        End Function
    End Class

End Namespace
