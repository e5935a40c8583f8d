' Builds a Boolean assignment matrix with template elements as rows and two fixed element options
' as columns, then writes edited cells back to the database. The constructor does all the loading:
' it finds the template root elements, queries every element whose HID is a root or lies under
' one, copies that table, adds one Boolean column per option, fills the cells from MATRIX_DATA
' rows for this assign type, defaults the rest to False and accepts the changes. Save then only
' sees cells edited after construction and sends each modified row through a stored procedure. The
' filter and item-combo members return fixed empty values and discard anything assigned.
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure

Public Class TemplateElementOptionsMatrixAssignAdapter
    Implements IMatrixAssignAdapter

    Public Event FilterChanged As IMatrixAssignAdapter.FilterChangedEventHandler Implements IMatrixAssignAdapter.FilterChanged

    Private m_ds As ISHDataSource
    Private m_AppSpace As ApplicationSpace

    Public ReadOnly Property Name As String Implements IMatrixAssignAdapter.Name
        Get
            Return "Optionen zu Vorlageelementen"
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMatrixAssignAdapter.Description
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property AssignTypeUid As Guid Implements IMatrixAssignAdapter.AssignTypeUid
        Get
            ' The same GUID is built on every call. It keys both the read in SelectMatrixData and
            ' every write in InsertUpdateMatrixData, so changing it leaves existing MATRIX_DATA
            ' rows unread.
            Return New Guid("05584EB4-5CAD-48B1-B357-C6109DAE8355")
        End Get
    End Property
    Public ReadOnly Property AssignEditType As Type Implements IMatrixAssignAdapter.AssignEditType
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property AssignValueType As Type Implements IMatrixAssignAdapter.AssignValueType
        Get
            Return GetType(Boolean)

        End Get
    End Property
    Public ReadOnly Property FixedColumnCount As Integer Implements IMatrixAssignAdapter.FixedColumnCount
        Get
            Return 2
        End Get
    End Property

    Public Property LeftData As DataTable Implements IMatrixAssignAdapter.LeftData

    Public Property MatrixData As DataTable Implements IMatrixAssignAdapter.MatrixData

    Public Property RightData As System.Data.DataTable Implements IMatrixAssignAdapter.RightData

    ''' <summary>
    ''' Always False, and the setter ignores its value, so no filter is offered; the other filter
    ''' and item-combo properties below behave the same way.
    ''' </summary>
    Public Property FilterShow As Boolean Implements IMatrixAssignAdapter.FilterShow
        Get
            Return False
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public Property FilterLable As String Implements IMatrixAssignAdapter.FilterLable
        Get
            Return ""
        End Get
        Set(value As String)

        End Set
    End Property

    Public Property FilterComboBoxData As Object Implements IMatrixAssignAdapter.FilterComboBoxData
        Get
            Return Nothing
        End Get
        Set(value As Object)

        End Set
    End Property

    Public Property FilterSelectedValue As Object Implements IMatrixAssignAdapter.FilterSelectedValue
        Get
            Return Nothing
        End Get
        Set(value As Object)

        End Set
    End Property
    Public Property ItemComboBoxData As Collections.ObjectModel.ObservableCollection(Of Object) Implements IMatrixAssignAdapter.ItemComboBoxData
        Get
            Return Nothing
        End Get
        Set(value As Collections.ObjectModel.ObservableCollection(Of Object))

        End Set
    End Property


    ''' <summary>
    ''' Loads everything up front and throws if the application space has no template root elements.
    ''' </summary>
    Public Sub New(ds As ISHDataSource, appSpace As ApplicationSpace)

        m_ds = ds
        m_AppSpace = appSpace

        Dim pidxRows = DataTemplates.SelectTemplateRootElements(m_ds, m_AppSpace.Id)
        If pidxRows.Count = 0 Then
            Throw New Exception("Keine Vorlageelemente gefunden.")
        End If

        'Linke Matrixklasse
        Dim whereCondition As String = String.Empty
        Dim listParams As New List(Of System.Data.Common.DbParameter)
        For i As Integer = 0 To pidxRows.Count - 1
            ' Each root adds a clause that matches the root's own HID or any HID that starts with
            ' it plus a dash. Both placeholders are the same parameter. For example, two roots
            ' give " OR (HID = @hid0 OR HID Like @hid0 + '-%') OR (HID = @hid1 ...)".
            whereCondition &= (String.Format(" OR (HID = @hid{0} OR HID Like @hid{1} + '-%')", i, i))
            listParams.Add(m_ds.GetNewParameter("@hid" & i, pidxRows(i).HID.ToString))
        Next
        ' Substring(4) removes the leading " OR " of the first clause. The loop above runs at
        ' least once because of the earlier count check, so the string is never too short.
        Dim sql As String =
            String.Format("select UID,HID,NAME,INTEND from ish_torranor.pidx
where {0}
order by HID", whereCondition.Substring(4))
        'Auslesen von PIDX
        Dim leftdat = ds.RunQuery(sql, listParams.ToArray)
        ' UID and INTEND get blank captions, while HID and NAME get visible headings.
        leftdat.Columns("UID").Caption = ""
        leftdat.Columns("HID").Caption = "Elementschlüssel"
        leftdat.Columns("NAME").Caption = "Name"
        leftdat.Columns("INTEND").Caption = ""
        LeftData = leftdat

        'Rechte Matrixklasse
        Dim rightdat As New System.Data.DataTable
        rightdat.Columns.Add("ColumnCaption", GetType(String))
        rightdat.Columns.Add("ColumnName", GetType(String))
        rightdat.Columns.Add("ID", GetType(Guid))

        ' Returns the spec row as caption, column name and id. The column name is "ASG_VALUE_"
        ' plus the GUID in upper case with dashes replaced by underscores.
        Dim fSpec = Function(name As String, id As Guid) As Object()
                        Return {name, "ASG_VALUE_" & id.ToString.Replace("-", "_").ToUpper, id}
                    End Function

        rightdat.Rows.Add(fSpec("Verortung notwendig", FixedGUIDs.MatrixTemplateElementOptions.ElementPosMandatory))
        rightdat.Rows.Add(fSpec("Med. Gerät", FixedGUIDs.MatrixTemplateElementOptions.ReferenceAsMGDElement))
        RightData = rightdat

        ' Überträgt die Daten ins Datagrid
        Dim mdat As System.Data.DataTable = leftdat.Copy

        For Each drv As System.Data.DataRow In RightData.Rows
            ' Rebuilds the same column name as fSpec. The TOP_VALUE_ID extended property is what
            ' Save uses to tell option columns apart from the UID, HID, NAME and INTEND columns.
            Dim col As System.Data.DataColumn = mdat.Columns.Add(("ASG_VALUE_" & drv("ID").ToString.Replace("-", "_")).ToUpper, GetType(Boolean))
            col.ExtendedProperties.Add("TOP_VALUE_ID", drv("ID").ToString)
            col.Caption = drv("ColumnCaption").ToString
        Next

        'get Values from SQL DB
        Dim existing As System.Data.DataTable = SelectMatrixData(ds, AssignTypeUid)
        For Each dr In existing.Rows
            ' Matches stored rows to elements by UID text, and only the first match is filled.
            ' Stored rows whose element is not in the query result are skipped.
            Dim aRows = mdat.Select("UID='" & dr("LEFT_VALUE").ToString & "'")

            ' Wenn Datensatz gefunden wurde
            If Not aRows Is Nothing AndAlso aRows.Length > 0 Then
                ' The column name is derived from TOP_VALUE in the same way as above. Options that
                ' are not listed in RightData fail the Contains check and are ignored.
                Dim colName = ("ASG_VALUE_" & dr("TOP_VALUE").ToString).ToUpper.Replace("-", "_")
                Dim value As String
                If mdat.Columns.Contains(colName) Then
                    value = dr("VALUE").ToString
                    ' An empty VALUE counts as False. CType converts "True" or "False" text, and
                    ' any other text throws an InvalidCastException.
                    If value = String.Empty Then
                        value = "False"
                    End If
                    aRows(0)(colName) = CType(value, Boolean)
                End If
            End If
        Next

        ' Cells with no stored row are still DBNull here and are set to False, so the grid shows
        ' only real Booleans.
        For Each dr As System.Data.DataRow In mdat.Rows
            For Each col As System.Data.DataColumn In mdat.Columns
                If col.ColumnName.StartsWith("ASG_VALUE_") Then
                    If IsDBNull(dr(col.ColumnName)) Then
                        dr(col.ColumnName) = False
                    End If
                End If
            Next
        Next

        ' Marks every row Unchanged. Without this step, the filling and defaulting above would
        ' make rows count as Modified, and Save would write them all.
        mdat.AcceptChanges()

        MatrixData = mdat


    End Sub
    Private Function SelectMatrixData(ds As ISHDataSource, assignTypeUid As Guid) As System.Data.DataTable

        'Get MatrixData from SQL
        Dim sql As String = "SELECT * FROM ISH_TORRANOR.MATRIX_DATA WHERE ASSIGN_TYPE_UID=@assignType"

        Return ds.RunQuery(sql, New System.Data.Common.DbParameter() {ds.GetNewParameter("@assignType", assignTypeUid)})

    End Function


    Public Function Save() As Boolean Implements IMatrixAssignAdapter.Save

        ' Returns Nothing when no row was edited. Rows added or deleted in the grid are not in
        ' this set.
        Dim dtm As System.Data.DataTable = MatrixData.GetChanges(DataRowState.Modified)

        'Insert/Update Values in SQL DB
        If Not dtm Is Nothing Then
            For Each dr In dtm.Rows
                Dim uid As String = dr("UID").ToString
                ' Every option column of a modified row is written, not only the cell that
                ' changed. Each value is sent as "True" or "False" text.
                For Each col As System.Data.DataColumn In dtm.Columns
                    If col.ExtendedProperties.ContainsKey("TOP_VALUE_ID") Then

                        Dim topValue As String = col.ExtendedProperties.Item("TOP_VALUE_ID").ToString
                        Dim value As String = dr(col.ColumnName).ToString
                        Dim action As String = String.Empty

                        Me.InsertUpdateMatrixData(uid, topValue, value, m_AppSpace.SecurityProvider.UID)
                    End If
                Next

            Next

        End If

        ' Always returns True. A failing procedure call surfaces as an exception instead.
        Return True
    End Function
    Private Function InsertUpdateMatrixData(leftKey As String, topKey As String, value As String, userId As Integer) As Guid
        Dim params As New List(Of System.Data.Common.DbParameter)
        ' The assign uid is sent as DBNull and declared InputOutput with Guid type, so the
        ' procedure can hand back an id in it.
        params.Add(m_ds.GetNewParameter("@assignuid", DBNull.Value))
        params.Add(m_ds.GetNewParameter("@assigntypeuid", AssignTypeUid))
        params.Add(m_ds.GetNewParameter("@leftvalue", leftKey))
        params.Add(m_ds.GetNewParameter("@topvalue", topKey))
        params.Add(m_ds.GetNewParameter("@value", value))
        params.Add(m_ds.GetNewParameter("@userid", userId))

        params(0).Direction = System.Data.ParameterDirection.InputOutput
        params(0).DbType = System.Data.DbType.Guid

        m_ds.ExcecuteProcedure("ish_torranor.spInsertUpdateMatrixData", params.ToArray)

        If Not IsDBNull(params(0).Value) Then
            Return params(0).Value
        Else
            ' In Visual Basic, Nothing returned as a Guid becomes Guid.Empty, and Save ignores
            ' this result.
            Return Nothing
        End If
    End Function

End Class
