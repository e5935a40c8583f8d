' Stand-in for the host's plug-in contract (ISH.PlugInLib): what a plug-in implements and how it is described.
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument

Namespace ISH.PlugInLib

    Public Delegate Sub PlugInClosedHandler(sender As Object)
    Public Delegate Sub PlugInErrorHandler(sender As Object, ex As Exception)

    ''' <summary>What the host calls on a loaded plug-in.</summary>
    Public Interface IPlugIn
        Event PlugInClosed As PlugInClosedHandler
        Event PlugInError As PlugInErrorHandler
        Property PlugInManager As PlugInManager
        Property ContainerForm As System.Windows.Forms.Form
        Property ContainerFormMenu As System.Windows.Forms.MenuStrip
        Property DockingForm As WeifenLuo.WinFormsUI.Docking.IDockContent
        Function InitializePlugIn(graphDoc As ISHGDocument, currXMLDoc As XMLDoc) As Boolean
        Sub InitializeContainerForm()
        Function ShutDownPlugIn() As Boolean
        Sub SelectedGraphElementsChanged(elements As ISHCollections.ISHHashArrayList)
        Sub IfcModelLoaded()
        Sub XMLDocChanged(currXMLDoc As XMLDoc)
        Sub GraphDocChanged(graphDoc As ISHGDocument)
        Function QueryInformation(key As String, queried As String, sender As String) As Object
        Sub PublishInformation(receiver As String, sender As String, key As String, data As Object)
        Sub CollectedDataChanged(sender As Object)
        Sub UpgradeElementProperties(baseElement As ISHGBase, values As ISHTypeDescriptor)
        Sub UpgradeTypeDescriptorBeforSelect(selectedObject As ISHTypeDescriptor)
    End Interface

    ''' <summary>Describes a plug-in class to the host.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class PlugInInfoAttribute
        Inherits Attribute

        Public Sub New(name As String, Optional dockable As Boolean = False)
            Me.Name = name
            Me.Dockable = dockable
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Dockable As Boolean
        Public Property StartThread As Boolean
        Public Property Version As String
        Public Property OnlyForAdministrators As Boolean
    End Class

    ''' <summary>A plug-in's user interface: a WinForms control that the host docks.</summary>
    Public Class AbstractPlugInUC
        Inherits System.Windows.Forms.UserControl
    End Class

    Public Class ExtensionPointChangedEventArgs
        Inherits EventArgs

        Public Sub New(key As String)
            Me.Key = key
        End Sub

        Public ReadOnly Property Key As String
    End Class

End Namespace
