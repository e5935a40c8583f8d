' Builds an editable Boolean matrix that links maintenance definitions and element types (rows) to
' the contract-type lookup values of area PMDOC, subarea Vertragsart (columns), and saves edited
' cells. The constructor loads LeftData and RightData, copies LeftData into MatrixData, adds one
' Boolean column per lookup value, fills those columns from the MATRIX_DATA rows stored under
' AssignTypeUid, and accepts changes as the baseline. Save sends only rows edited after that
' baseline to InsertUpdateMatrixData, which calls a stored procedure with the current user's UID.
Option Explicit On

Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure

Public Class WIPMDocRequiredAssignAdapter
    Implements IMatrixAssignAdapter


    ''' <summary>
    ''' Key returned by AssignTypeUid, used both to read this matrix's cells from MATRIX_DATA and to
    ''' write them back.
    ''' </summary>
    Public Const PMDocMatrixUid As String = "3D7F2569-E15B-4E51-AB1A-115653884FFB"

    ''' <summary>
    ''' Kept from the constructor for the stored-procedure calls that InsertUpdateMatrixData makes
    ''' later.
    ''' </summary>
    Private m_ds As ISHDataSource
    Private m_AppSpace As ApplicationSpace


    Public ReadOnly Property Name As String Implements IMatrixAssignAdapter.Name
        Get
            Return "Vertragsarten benötigt für Verpflichtung"
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMatrixAssignAdapter.Description
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property AssignTypeUid As Guid Implements IMatrixAssignAdapter.AssignTypeUid
        Get
            ' Wartungen benötigt für Vertragsart
            Return New Guid(PMDocMatrixUid)
        End Get
    End Property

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

    Public Event FilterChanged As IMatrixAssignAdapter.FilterChangedEventHandler Implements IMatrixAssignAdapter.FilterChanged

    Public ReadOnly Property AssignValueType As Type Implements IMatrixAssignAdapter.AssignValueType
        Get
            Return GetType(Boolean)
        End Get
    End Property

    Public ReadOnly Property AssignEditType As Type Implements IMatrixAssignAdapter.AssignEditType
        Get
            Return Nothing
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


    ''' <summary>
    ''' Creates new PMDOc types required Matrix Adapter
    ''' </summary>
    Sub New(ds As ISHDataSource, appSpace As ApplicationSpace)
        ' All loading happens here, so later database changes are not seen by this instance.
        m_ds = ds
        m_AppSpace = appSpace

        'Linke Seite für Matrix
        Dim sql As String = ""
        sql &= "select" & vbNewLine
        ' The type name is prefixed with its group name and " / " only when the type has a group;
        ' definitions without a TYPE_UID are excluded.
        sql &= "ISNULL(g.[NAME] + ' / ','') + t.[NAME] as [TYPE_NAME],def.MTTYPE_TYPENAME, def.MTGRUNDLAGE_NAME, def.[NAME], def.[DESCRIPTION], def.COMMENT, def.ITYPE_INTERVALLNAME, def.ASSIGN_UID" & vbNewLine
        sql &= "from ish_torranor.MT_DEF_ASSIGN_LIST as def" & vbNewLine
        sql &= "inner join ish_torranor.TYPES as t on def.TYPE_UID = t.TYPE_UID" & vbNewLine
        sql &= "left join ish_torranor.TYPE_GROUPS as g on t.GROUP_UID = g.GROUP_UID" & vbNewLine
        sql &= "where def.TYPE_UID is not null" & vbNewLine

        sql &= vbNewLine & "union all" & vbNewLine & vbNewLine

        sql &= "select" & vbNewLine
        ' The second half adds one row per type with no definition fields and the TYPE_UID as
        ' ASSIGN_UID, so a type itself can be assigned as well as each of its definitions.
        sql &= "ISNULL(g.[NAME] + ' / ','') + t.[NAME] as [TYPE_NAME],NULL MTTYPE_TYPENAME, NULL MTGRUNDLAGE_NAME, NULL [NAME], NULL [DESCRIPTION], NULL COMMENT, NULL ITYPE_INTERVALLNAME, t.TYPE_UID ASSIGN_UID" & vbNewLine
        sql &= "from  ish_torranor.TYPES as t" & vbNewLine
        sql &= "left join ish_torranor.TYPE_GROUPS as g on t.GROUP_UID = g.GROUP_UID" & vbNewLine

        sql &= vbNewLine & "order by [TYPE_NAME], def.MTTYPE_TYPENAME, def.ITYPE_INTERVALLNAME, def.MTGRUNDLAGE_NAME, def.[NAME]" & vbNewLine

        ' If the union returns no rows, the matrix has range columns but no rows to edit.
        Dim myDt As DataTable = ds.RunQuery(sql)
        myDt.Columns("TYPE_NAME").Caption = "Elementvorlage"
        myDt.Columns("MTTYPE_TYPENAME").Caption = "Wartungsart"
        myDt.Columns("MTGRUNDLAGE_NAME").Caption = "Grundlage"
        myDt.Columns("NAME").Caption = "Name"
        myDt.Columns("DESCRIPTION").Caption = "Beschreibung"
        myDt.Columns("COMMENT").Caption = "Kommentar"
        myDt.Columns("ITYPE_INTERVALLNAME").Caption = "Intervall"

        myDt.Columns("ASSIGN_UID").Caption = ""

        Me.LeftData = myDt

        'rechte Seite vom Matrix
        sql = "select VALUE_STR as ColumnCaption, 'ASG_VALUE_' + upper(replace(convert(nvarchar(100),LOOKUP_UID),'-','_'))  as ColumnName,LOOKUP_UID" & vbNewLine
        ' Lookup values sorted by their text become the matrix columns, in that order.
        sql &= "from T_FM_LOOKUP WHERE BEREICH='PMDOC' AND SUBBEREICH='Vertragsart' ORDER BY VALUE_STR "
        Me.RightData = ds.RunQuery(sql)

        'Rechte Columns generieren
        Dim matrix As DataTable = myDt.Copy

        For Each row As DataRow In Me.RightData.Rows
            ' The column name is ASG_VALUE_ plus the LOOKUP_UID with dashes turned into
            ' underscores, uppercased; for example, 1a2b-3c4d gives ASG_VALUE_1A2B_3C4D.
            ' TOP_VALUE_ID keeps the raw UID for Save.
            Dim column As DataColumn = matrix.Columns.Add(("ASG_VALUE_" & row("LOOKUP_UID").ToString.Replace("-", "_")).ToUpper, GetType(Boolean))
            column.ExtendedProperties.Add("TOP_VALUE_ID", row("LOOKUP_UID").ToString)
            column.Caption = row("ColumnCaption").ToString
        Next

        'Daten aufbereiten
        Dim dt As DataTable = SelectMatrixData(ds, Me.AssignTypeUid)

        For Each t In dt.Rows
            ' The match is on ASSIGN_UID, which holds a definition UID or a type UID, and only the
            ' first matching row is filled; unmatched stored rows are skipped.
            Dim rowChange As DataRow() = matrix.Select("ASSIGN_UID='" & t("LEFT_VALUE").ToString & "'")

            If rowChange IsNot Nothing AndAlso rowChange.Length > 0 Then

                ' Formed the same way as the column names, so a TOP_VALUE for a lookup value that
                ' is no longer listed finds no column and is dropped.
                Dim columnName As String = ("ASG_VALUE_" & t("TOP_VALUE").ToString).ToUpper.Replace("-", "_")

                If matrix.Columns.Contains(columnName) Then
                    Dim value As String = t("VALUE").ToString
                    If value = String.Empty Then
                        value = "False"
                    End If
                    ' An empty VALUE is read as False; any other text that CType cannot convert to
                    ' Boolean throws and aborts construction.
                    rowChange(0)(columnName) = CType(value, Boolean)
                End If
            End If
        Next

        'alles was null ist auf false setzen
        For Each t As DataRow In matrix.Rows
            For Each c As DataColumn In matrix.Columns
                If c.ColumnName.StartsWith("ASG_VALUE_") Then
                    ' Cells with no stored row become False, so every lookup cell holds a Boolean.
                    If IsDBNull(t(c.ColumnName)) Then t(c.ColumnName) = False
                End If
            Next
        Next

        ' Sets the baseline after loading and defaulting, so that Save only sees rows the user
        ' edits later.
        matrix.AcceptChanges()

        Me.MatrixData = matrix
    End Sub

    ''' <summary>
    ''' Selects the stored Matrix Data of this assign type
    ''' </summary>
    Private Function SelectMatrixData(ds As ISHDataSource, assignTypeUid As Guid) As DataTable
        Dim sql As String = "SELECT * FROM ISH_TORRANOR.MATRIX_DATA WHERE ASSIGN_TYPE_UID=@typeuid"
        ' Filters on this adapter's AssignTypeUid, which is also the value the constructor passes
        ' in.
        Return ds.RunQuery(sql, New System.Data.Common.DbParameter() {ds.GetNewParameter("@typeuid", Me.AssignTypeUid)})
    End Function

    Public Function Save() As Boolean Implements IMatrixAssignAdapter.Save

        ' Only Modified rows are returned, and the result is Nothing when no row was edited, so
        ' then nothing is written.
        Dim changedData As DataTable = Me.MatrixData.GetChanges(DataRowState.Modified)

        If changedData IsNot Nothing Then
            For Each r In changedData.Rows
                Dim leftKey As String = r("ASSIGN_UID").ToString
                For Each c As DataColumn In changedData.Columns
                    ' TOP_VALUE_ID exists only on the lookup columns; every such cell of an edited
                    ' row is written, whether or not that cell changed.
                    If c.ExtendedProperties.ContainsKey("TOP_VALUE_ID") Then
                        Dim topKey As String = c.ExtendedProperties("TOP_VALUE_ID").ToString
                        Dim val As String = r(c.ColumnName).ToString
                        Dim uid As String = String.Empty

                        ' The value is passed as the text True or False, and the Guid returned by
                        ' the procedure call is not used.
                        InsertUpdateMatrixData(leftKey, topKey, val)
                    End If
                Next
            Next
        End If

        ' True is returned on every path that reaches the end.
        Return True
    End Function

    ''' <summary>
    ''' Update/Insert from MatrixData
    ''' </summary>
    Private Function InsertUpdateMatrixData(leftKey As String, topKey As String, value As String) As Guid

        Dim pc As New List(Of System.Data.Common.DbParameter)

        pc.Add(m_ds.GetNewParameter("@assignuid", DBNull.Value))
        pc.Add(m_ds.GetNewParameter("@assigntypeuid", Me.AssignTypeUid))
        pc.Add(m_ds.GetNewParameter("@leftvalue", leftKey))
        pc.Add(m_ds.GetNewParameter("@topvalue", topKey))
        pc.Add(m_ds.GetNewParameter("@value", value))
        pc.Add(m_ds.GetNewParameter("@userid", m_AppSpace.SecurityProvider.UID))

        ' @assignuid starts as DBNull and is an InputOutput Guid so the procedure can return a
        ' UID; when it comes back DBNull, the function falls through and yields Guid.Empty.
        pc(0).Direction = ParameterDirection.InputOutput
        pc(0).DbType = DbType.Guid

        m_ds.ExcecuteProcedure("ish_torranor.spInsertUpdateMatrixData", pc.ToArray)
        If Not IsDBNull(pc(0).Value) Then
            Return CType(pc(0).Value, System.Guid)
        End If

    End Function
End Class
