' Builds an editable Boolean matrix whose rows are maintenance definitions from MT_DEF_ASSIGN_LIST
' and whose columns are the ranges in OT_WI_RANGE, and writes edited cells back. The constructor
' does all the loading: it fills LeftData and RightData, copies LeftData into MatrixData, adds one
' Boolean column per range, fills those columns from the MATRIX_DATA rows stored under
' AssignTypeUid, and then accepts changes as the baseline. Save takes only the rows modified since
' that baseline and passes each of their range cells to InsertUpdateMatrixData, which calls a
' stored procedure with the current user's UID.
Option Explicit On

Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure

Public Class WIMTRangeMatrixAssignAdapter
    Implements IMatrixAssignAdapter


    ''' <summary>
    ''' Key returned by AssignTypeUid, under which this matrix's cells are both read from and
    ''' written to MATRIX_DATA.
    ''' </summary>
    Public Const RangeMatrixUid As String = "2819EFCA-B896-441E-BA87-E32489515327"

    ''' <summary>
    ''' Kept from the constructor because InsertUpdateMatrixData runs its procedure and reads the
    ''' user UID long after loading.
    ''' </summary>
    Private m_ds As ISHDataSource
    Private m_AppSpace As ApplicationSpace

    Public ReadOnly Property Name As String Implements IMatrixAssignAdapter.Name
        Get
            Return "Bereiche zu Wartungen"
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMatrixAssignAdapter.Description
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property AssignTypeUid As Guid Implements IMatrixAssignAdapter.AssignTypeUid
        Get
            ' Wartungen
            Return New Guid(RangeMatrixUid)
        End Get
    End Property

    Public Event FilterChanged As IMatrixAssignAdapter.FilterChangedEventHandler Implements IMatrixAssignAdapter.FilterChanged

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
            Return 3
        End Get
    End Property

    Public Property LeftData As DataTable Implements IMatrixAssignAdapter.LeftData

    Public Property MatrixData As DataTable Implements IMatrixAssignAdapter.MatrixData

    Public Property RightData As DataTable Implements IMatrixAssignAdapter.RightData


    Public Property FilterShow As Boolean Implements IMatrixAssignAdapter.FilterShow
        Get

        End Get
        Set

        End Set
    End Property

    Public Property FilterLable As String Implements IMatrixAssignAdapter.FilterLable
        Get
            Return ""
        End Get
        Set

        End Set
    End Property

    Public Property FilterComboBoxData As Object Implements IMatrixAssignAdapter.FilterComboBoxData
        Get

        End Get
        Set

        End Set
    End Property

    Public Property FilterSelectedValue As Object Implements IMatrixAssignAdapter.FilterSelectedValue
        Get

        End Get
        Set

        End Set
    End Property

    Public Property ItemComboBoxData As System.Collections.ObjectModel.ObservableCollection(Of Object) Implements IMatrixAssignAdapter.ItemComboBoxData
        Get

        End Get
        Set

        End Set
    End Property

    ''' <summary>
    ''' Loads everything at construction, so an instance reflects the database as it was then; ds
    ''' must already be able to run queries.
    ''' </summary>
    Sub New(ds As ISHDataSource, appSpace As ApplicationSpace)
        m_ds = ds
        m_AppSpace = appSpace

        'Element Vorlagen
        Dim sql As String = "select " & vbNewLine
        ' The element's name and hid are appended only when the definition points at a pidx
        ' element; the type comes from def.TYPE_UID, else from the element's type, and rows with
        ' neither are dropped by the inner join and the WHERE.
        sql &= "t.NAME + isnull(' (Element: ' + p.name + ', ' + p.hid + ')','') as TYPE_NAME,def.MTTYPE_TYPENAME, def.MTGRUNDLAGE_NAME, def.NAME, def.DESCRIPTION, def.COMMENT, def.ITYPE_INTERVALLNAME, def.ASSIGN_UID" & vbNewLine
        sql &= "from ish_torranor.MT_DEF_ASSIGN_LIST as def" & vbNewLine
        sql &= "left join ish_torranor.pidx p on def.pidx_uid = p.uid" & vbNewLine
        sql &= "inner join ish_torranor.TYPES as t on isnull(def.TYPE_UID,p.type_uid) = t.TYPE_UID" & vbNewLine
        sql &= "left join ish_torranor.TYPE_GROUPS as g on t.GROUP_UID = g.GROUP_UID" & vbNewLine
        sql &= "where isnull(def.TYPE_UID,p.type_uid) is not null" & vbNewLine
        sql &= "order by t.NAME, def.MTTYPE_TYPENAME, def.ITYPE_INTERVALLNAME, def.MTGRUNDLAGE_NAME, def.NAME" & vbNewLine

        Dim myDt As DataTable = ds.RunQuery(sql)
        myDt.Columns("TYPE_NAME").Caption = "Elementvorlage"
        myDt.Columns("MTTYPE_TYPENAME").Caption = "Wartungsart"
        myDt.Columns("MTGRUNDLAGE_NAME").Caption = "Grundlage"
        myDt.Columns("NAME").Caption = "Name"
        myDt.Columns("DESCRIPTION").Caption = "Beschreibung"
        myDt.Columns("COMMENT").Caption = "Kommentar"
        myDt.Columns("ITYPE_INTERVALLNAME").Caption = "Intervall"

        ' The key column gets an empty caption; its value matches stored cells on load and becomes
        ' the left key on save.
        myDt.Columns("ASSIGN_UID").Caption = ""

        Me.LeftData = myDt

        'rechte Seite vom Matrix
        sql = "SELECT name as ColumnCaption, 'ASG_VALUE_' + upper(replace(convert(nvarchar(100),ID),'-','_'))  as ColumnName," & vbNewLine
        sql &= "* FROM ISH_TORRANOR.OT_WI_RANGE" & vbNewLine
        sql &= "ORDER BY SORT" & vbNewLine
        Me.RightData = ds.RunQuery(sql)

        'Rechte Columns generieren
        Dim matrix As DataTable = myDt.Copy

        For Each row As DataRow In Me.RightData.Rows
            ' The column name is ASG_VALUE_ plus the range ID with dashes turned into underscores,
            ' uppercased; for example, ID 1a2b-3c4d gives ASG_VALUE_1A2B_3C4D. The raw ID goes
            ' into TOP_VALUE_ID so that Save can recover it without reversing the name.
            Dim column As DataColumn = matrix.Columns.Add(("ASG_VALUE_" & row("ID").ToString.Replace("-", "_")).ToUpper, GetType(Boolean))
            column.ExtendedProperties.Add("TOP_VALUE_ID", row("ID").ToString)
            column.Caption = row("ColumnCaption").ToString
        Next

        'Daten aufbereiten
        Dim dt As DataTable = SelectMatrixData(ds, Me.AssignTypeUid)

        For Each t In dt.Rows
            ' Only the first matching row is filled, and stored cells whose LEFT_VALUE matches no
            ' left row are skipped.
            Dim rowChange As DataRow() = matrix.Select("ASSIGN_UID='" & t("LEFT_VALUE").ToString & "'")

            If rowChange IsNot Nothing AndAlso rowChange.Length > 0 Then

                ' Built exactly like the column names, so a stored TOP_VALUE for a range that is
                ' no longer listed finds no column and is ignored.
                Dim columnName As String = ("ASG_VALUE_" & t("TOP_VALUE").ToString).ToUpper.Replace("-", "_")

                If matrix.Columns.Contains(columnName) Then
                    Dim value As String = t("VALUE").ToString
                    If value = String.Empty Then
                        value = "False"
                    End If
                    ' A stored empty VALUE counts as False; text that CType cannot turn into a
                    ' Boolean throws and stops construction.
                    rowChange(0)(columnName) = CType(value, Boolean)
                End If
            End If
        Next

        'alles was null ist auf false setzen
        For Each t As DataRow In matrix.Rows
            For Each c As DataColumn In matrix.Columns
                If c.ColumnName.StartsWith("ASG_VALUE_") Then
                    ' Cells with no stored row default to False, so every range cell holds a
                    ' Boolean rather than DBNull.
                    If IsDBNull(t(c.ColumnName)) Then t(c.ColumnName) = False
                End If
            Next
        Next

        ' Makes the loaded and defaulted values the baseline, so that GetChanges in Save returns
        ' only rows edited afterwards.
        matrix.AcceptChanges()

        Me.MatrixData = matrix

    End Sub


    Private Function SelectMatrixData(ds As ISHDataSource, assignTypeUid As Guid) As DataTable
        Dim sql As String = "SELECT * FROM ISH_TORRANOR.MATRIX_DATA WHERE ASSIGN_TYPE_UID=@assignType"
        Return ds.RunQuery(sql, New System.Data.Common.DbParameter() {ds.GetNewParameter("@assignType", assignTypeUid)})
    End Function



    Public Function Save() As Boolean Implements IMatrixAssignAdapter.Save

        ' Only Modified rows are returned, not added or deleted ones; the result is Nothing when
        ' nothing was edited.
        Dim changedData As DataTable = Me.MatrixData.GetChanges(DataRowState.Modified)

        If changedData IsNot Nothing Then
            For Each r In changedData.Rows
                Dim leftKey As String = r("ASSIGN_UID").ToString
                For Each c As DataColumn In changedData.Columns
                    ' Only range columns carry TOP_VALUE_ID, so the copied left columns are
                    ' skipped; every range cell of an edited row is written, not just the cells
                    ' that changed.
                    If c.ExtendedProperties.ContainsKey("TOP_VALUE_ID") Then
                        Dim topKey As String = c.ExtendedProperties("TOP_VALUE_ID").ToString
                        ' A Boolean cell becomes the text True or False.
                        Dim val As String = r(c.ColumnName).ToString
                        Dim uid As String = String.Empty

                        InsertUpdateMatrixData(leftKey, topKey, val, m_AppSpace.SecurityProvider.UID)
                    End If
                Next
            Next
        End If

        ' Returns True on every path that reaches the end; the Guid returned by each
        ' InsertUpdateMatrixData call is not used.
        Return True
    End Function

    ''' <summary>
    ''' Update/Insert from MatrixData
    ''' </summary>
    Private Function InsertUpdateMatrixData(leftKey As String, topKey As String, value As String, userId As Integer) As Guid

        Dim pc As New List(Of System.Data.Common.DbParameter)

        pc.Add(m_ds.GetNewParameter("@assignuid", DBNull.Value))
        pc.Add(m_ds.GetNewParameter("@assigntypeuid", Me.AssignTypeUid))
        pc.Add(m_ds.GetNewParameter("@leftvalue", leftKey))
        pc.Add(m_ds.GetNewParameter("@topvalue", topKey))
        pc.Add(m_ds.GetNewParameter("@value", value))
        pc.Add(m_ds.GetNewParameter("@userid", userId))

        ' @assignuid goes in as DBNull and is made an InputOutput Guid so the procedure can hand
        ' back a UID; if it is still DBNull afterwards, the function ends without Return and
        ' yields Guid.Empty.
        pc(0).Direction = ParameterDirection.InputOutput
        pc(0).DbType = DbType.Guid

        m_ds.ExcecuteProcedure("ish_torranor.spInsertUpdateMatrixData", pc.ToArray)
        If Not IsDBNull(pc(0).Value) Then
            Return CType(pc(0).Value, System.Guid)
        End If

    End Function

End Class
