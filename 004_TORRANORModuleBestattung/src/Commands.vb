' Holds the names of three commands and registers each with the application space for the given
' data source; the Reports command gets its own text and description, while the other two reuse
' their name for both.
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core

Public Structure Commands
  Public Shared Bestattung_Reports As String = "Bestattung_Reports"
  Public Shared Bestattung_ViewerContext As String = "Bestattung_ViewerContext"
  Public Shared Bestattung_ApplyRuntimes As String = "Bestattung_ApplyRuntimes"

  Shared Sub RegisterCommands(ds As ISHDataSource, appSpace As ApplicationSpace)

    appSpace.InsertAndRegisterCommand(ds, Bestattung_Reports, "Berichte", "Berichte Verkabelung")
    appSpace.InsertAndRegisterCommand(ds, Bestattung_ViewerContext, Bestattung_ViewerContext, Bestattung_ViewerContext)
    appSpace.InsertAndRegisterCommand(ds, Bestattung_ApplyRuntimes, Bestattung_ApplyRuntimes, Bestattung_ApplyRuntimes)

  End Sub

End Structure
