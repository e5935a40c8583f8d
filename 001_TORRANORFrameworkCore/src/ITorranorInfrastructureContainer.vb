''' <summary>
''' What InfrastructureContainer holds for all application spaces: commands, edits, images, the
''' spaces and their controls.
''' </summary>
Public Interface ITorranorInfrastructureContainer
    Property IsInitialized As Boolean
    ReadOnly Property AppSpaces As Dictionary(Of Guid, ApplicationSpace)
    ReadOnly Property AppSpaceControls As Dictionary(Of Guid, System.Windows.Controls.UserControl)
    ReadOnly Property Commands As Dictionary(Of String, DataRow)
    ReadOnly Property Edits As Dictionary(Of Guid, TypeEdit)
    ReadOnly Property Images As Dictionary(Of Guid, TORRANORImage)
    ReadOnly Property ImageAssigns As Dictionary(Of String, Dictionary(Of String, List(Of TORRANORImageAssign)))
End Interface
