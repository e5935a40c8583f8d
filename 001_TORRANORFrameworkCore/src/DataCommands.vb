' Reads and writes rows of the COMMAND table through an ISHDataSource, with each statement passed
' through the inherited PrepareSql before it runs. InsertCommand ties the pieces together. It
' checks the container's cached Commands first. For names missing from the cache, it uses
' GetCommandId and GetNextCommandId to reuse or assign an ID before inserting. For cached names,
' it updates the stored text and tooltip.
Imports ISH.XMLStructure

Public Class DataCommands
  Inherits Data

  Public Shared Function GetCommands(ByVal ds As ISHDataSource) As DataTable
    Return ds.RunQuery(PrepareSql("SELECT * FROM @schema.COMMAND"))
  End Function

  ''' <summary>
  ''' Finds commands linked to the application space: app rows match the space in id1, their Id2
  ''' joins sec rows with XID 2, and sec.Id1 gives the command ID; distinct drops repeats when
  ''' several links reach one command.
  ''' </summary>
  Public Shared Function GetCommands(ByVal ds As ISHDataSource, ByVal appSpaceId As System.Guid) As DataTable
    Dim sql As String = "select distinct cmd.* from @schema.SEC_ASSIGN as app" & vbCrLf
    sql &= "inner join @schema.SEC_ASSIGN as sec on app.id2=sec.Id2 and 2=sec.XID" & vbCrLf
    sql &= "inner join @schema.COMMAND as cmd on sec.Id1 = cmd.ID" & vbCrLf
    sql &= "where app.id1='" & appSpaceId.ToString & "'"
    Return ds.RunQuery(PrepareSql(sql))
  End Function

  Public Shared Function GetCommandId(ByVal ds As ISHDataSource, ByVal Name As String) As System.Nullable(Of Integer)
    Dim dtTemp As DataTable
    ' Quotes are doubled so a name such as it's becomes it''s inside the literal; only the first
    ' matching row's ID is returned.
    dtTemp = ds.RunQuery(PrepareSql("SELECT ID FROM @schema.COMMAND WHERE NAME='" & Replace(Name, "'", "''") & "'"))
    If dtTemp IsNot Nothing AndAlso dtTemp.Rows.Count > 0 Then
      Return dtTemp.Rows(0)("ID")
    Else
      Return Nothing
    End If
  End Function

  Public Shared Function GetNextCommandId(ByVal ds As ISHDataSource) As Integer
    ' isnull makes an empty table start at 1; with existing IDs up to 7 this returns 8.
    Return ds.GetValue(PrepareSql("SELECT isnull(MAX(ID),0) + 1  FROM @schema.COMMAND"))
  End Function

  Public Shared Function InsertCommand(ByVal ds As ISHDataSource, ByVal infrastructureContainer As InfrastructureContainer, ByVal Name As String, ByVal Text As String, ByVal ToolTip As String) As Integer
    If infrastructureContainer.Commands.ContainsKey(Name) = False Then
      Dim ID As System.Nullable(Of Integer) = GetCommandId(ds, Name)
      ' The name may be in the table yet not in the cache, so an existing ID is reused rather than
      ' inserting a duplicate.
      If ID.HasValue = False Then
        ID = GetNextCommandId(ds)

        Dim pars As New List(Of System.Data.Common.DbParameter)
        pars.Add(ds.GetNewParameter("@id", ID))
        pars.Add(ds.GetNewParameter("@name", Name))
        pars.Add(ds.GetNewParameter("@text", Text))
        pars.Add(ds.GetNewParameter("@tip", ToolTip))
        ds.ExcecuteNonQuery(PrepareSql("INSERT INTO @schema.COMMAND (ID,NAME,TEXT,TOOLTIP) VALUES (@id,@name,@text,@tip)"), pars.ToArray)
      End If
      Return ID.Value
    Else
      ' Cache and row are written only when text or tooltip differ, keeping the cached row in step
      ' with the table.
      If infrastructureContainer.Commands(Name)("TEXT").ToString <> Text OrElse infrastructureContainer.Commands(Name)("TOOLTIP").ToString <> ToolTip Then
        infrastructureContainer.Commands(Name)("TEXT") = Text
        infrastructureContainer.Commands(Name)("TOOLTIP") = ToolTip
        Dim pars As New List(Of System.Data.Common.DbParameter)
        pars.Add(ds.GetNewParameter("@id", infrastructureContainer.Commands(Name)("ID")))
        pars.Add(ds.GetNewParameter("@text", Text))
        pars.Add(ds.GetNewParameter("@tip", ToolTip))
        ds.ExcecuteNonQuery(PrepareSql("UPDATE @schema.COMMAND SET TEXT=@text, TOOLTIP=@tip WHERE ID=@id"), pars.ToArray)
      End If
      Return infrastructureContainer.Commands(Name)("ID")
    End If
  End Function
End Class
