' Builds an editable grid that assigns a Guid value to each pair of a left row and a category/word
' column, scoped by a selected filter value, and writes edited cells back through a stored
' procedure. The constructor loads the left rows visible to the application space into LeftData
' and the category/word pairs into RightData. LoadMatrixData then copies LeftData, adds one Guid
' column per RightData row and fills the cells from MATRIX_DATA for the current filter. Setting
' FilterSelectedValue to a different value rebuilds MatrixData and refills ItemComboBoxData. Save
' walks only the modified rows and sends every value column of each row through
' InsertUpdateMatrixData.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure

Public Class WIMilestoneMatrixAssignAdapter
    Implements IMatrixAssignAdapter
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Identifies this assignment type: it is returned as AssignTypeUid and used as ASSIGN_TYPE_UID
    ''' both when reading MATRIX_DATA and when calling the stored procedure.
    ''' </summary>
    Public Const RangeMatrixUid As String = "F608D8E2-2CB9-4603-98BB-03B23814D702"


    Private m_ds As ISHDataSource
    Private m_AppSpace As ApplicationSpace
    Private m_FilterComboBoxData As DataView
    Private m_FilterSelectedValue As Object
    Private m_FilterLable As String
    Private m_FilterShow As Boolean = True
    ''' <summary>
    ''' The instance is cleared and refilled in place when the filter changes, so anything bound to
    ''' this same collection sees the new items.
    ''' </summary>
    Private m_ItemComboBoxData As New ObservableCollection(Of Object)
    Private m_MatrixData As DataTable

    Public Event FilterChanged As IMatrixAssignAdapter.FilterChangedEventHandler Implements IMatrixAssignAdapter.FilterChanged

    Public ReadOnly Property Name As String Implements IMatrixAssignAdapter.Name
        Get
            Return "Anlage zu Meilenstein"
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMatrixAssignAdapter.Description
        Get
            Return ""
        End Get
    End Property


    Public ReadOnly Property AssignTypeUid As Guid Implements IMatrixAssignAdapter.AssignTypeUid
        Get
            Return New Guid(RangeMatrixUid)
        End Get
    End Property

    Public ReadOnly Property AssignValueType As Type Implements IMatrixAssignAdapter.AssignValueType
        Get
            Return GetType(Guid)
        End Get
    End Property

    Public ReadOnly Property AssignEditType As Type Implements IMatrixAssignAdapter.AssignEditType
        Get
            Return GetType(System.Windows.Controls.ComboBox)
        End Get
    End Property

    Public ReadOnly Property FixedColumnCount As Integer Implements IMatrixAssignAdapter.FixedColumnCount
        Get
            Return 1
        End Get
    End Property

    Public Property LeftData As DataTable Implements IMatrixAssignAdapter.LeftData

    Public Property MatrixData As DataTable Implements IMatrixAssignAdapter.MatrixData
        Get
            Return m_MatrixData
        End Get
        Set
            m_MatrixData = value
            OnPropertyChanged("MatrixData")
        End Set

    End Property

    Public Property RightData As DataTable Implements IMatrixAssignAdapter.RightData

    Public Property FilterShow As Boolean Implements IMatrixAssignAdapter.FilterShow
        Get
            Return m_FilterShow
        End Get
        Set(value As Boolean)
            m_FilterShow = value
        End Set
    End Property
    Public Property FilterLable As String Implements IMatrixAssignAdapter.FilterLable
        Get
            Return m_FilterLable
        End Get
        Set(value As String)
            m_FilterLable = value
        End Set
    End Property

    Public Property FilterComboBoxData As Object Implements IMatrixAssignAdapter.FilterComboBoxData
        Get
            ' Loaded lazily on first read and kept afterwards, so the filter list is queried at
            ' most once unless the setter replaces it.
            If m_FilterComboBoxData Is Nothing Then
                m_FilterComboBoxData = GetFilterComboBoxData()
            End If
            Return m_FilterComboBoxData
        End Get
        Set(value As Object)
            m_FilterComboBoxData = value
        End Set
    End Property

    Public Property FilterSelectedValue As Object Implements IMatrixAssignAdapter.FilterSelectedValue
        Get
            Return m_FilterSelectedValue
        End Get
        Set(value As Object)
            ' The matrix and item list are rebuilt only when the value differs, but FilterChanged
            ' below is raised on every assignment.
            Dim changed As Boolean = value <> m_FilterSelectedValue
            m_FilterSelectedValue = value

            If changed Then

                ' A fresh copy of LeftData is passed because LoadMatrixData adds value columns to
                ' the table it gets. Reusing one table would add the same column names again, and
                ' DataColumnCollection.Add throws on a duplicate name.
                LoadMatrixData(LeftData.Copy)
                ItemComboBoxData.Clear()
                Dim data As DataView = GetItemComboBoxData()
                For Each row As Object In data
                    ItemComboBoxData.Add(row)
                Next

            End If
            RaiseEvent FilterChanged(Me, m_FilterSelectedValue)
        End Set
    End Property

    Public Property ItemComboBoxData As ObservableCollection(Of Object) Implements IMatrixAssignAdapter.ItemComboBoxData
        Get
            Return m_ItemComboBoxData
        End Get
        Set
            m_ItemComboBoxData = value
            OnPropertyChanged("ItemComboBoxData")
        End Set

    End Property
    Public Function GetFilterComboBoxData() As DataView
        Return ISH.BLL.FMProjektLayer.GetProjektMatrixFilter(m_ds, False).DefaultView
    End Function

    Public Function GetItemComboBoxData() As DataView
        ' The filter value is read as an integer; while nothing is selected, CInt(Nothing) yields
        ' 0.
        Return ISH.BLL.FMProjektLayer.GetMileStonesForMatrix(m_ds, CInt(FilterSelectedValue), False).DefaultView
    End Function

    Public Sub New(ds As ISHDataSource, appSpace As ApplicationSpace)
        m_ds = ds
        m_AppSpace = appSpace

        Dim strSQL As String
        ' A pidx row is kept when its HID begins with the HID of any element assigned to this
        ' application space (XID=7), and only when STATE=10. For example, an assigned HID "0102"
        ' matches both "0102" and "010203". Rows with INTEND above 2 get a composed name joined by
        ' " | ".
        strSQL = "select (case when INTEND > 2 then ish_torranor.GetFullElementName(p.hid,' | ',INTEND-3) else name end) NAME, p.UID,p.HID" & vbCrLf
        strSQL &= "from ISH_torranor.pidx p " & vbCrLf
        strSQL &= "inner join" & vbCrLf
        strSQL &= "(" & vbCrLf
        strSQL &= vbTab & "select  HID " & vbCrLf
        strSQL &= vbTab & "from ish_torranor.SEC_ASSIGN sec" & vbCrLf
        strSQL &= vbTab & "left join ish_torranor.pidx ptempl on sec.Id1 = lower(ptempl.UID)" & vbCrLf
        strSQL &= vbTab & "left join ISH_torranor.APPSPACES app on sec.Id2 = lower(app.APPSPACE_UID)" & vbCrLf
        strSQL &= vbTab & "where sec.XID=7 and Id2 = @appspace" & vbCrLf
        strSQL &= ") ptempl on left(p.hid,len(ptempl.hid))=ptempl.HID" & vbCrLf
        strSQL &= "where p.STATE=10" & vbCrLf
        strSQL &= "order by p.hid" & vbCrLf

        Dim dtLeft As DataTable = ds.RunQuery(strSQL,
                            ds.GetNewParameter("@appspace", appSpace.Id))

        dtLeft.Columns("NAME").Caption = "Name"
        dtLeft.Columns("UID").Caption = ""
        dtLeft.Columns("HID").Caption = ""
        LeftData = dtLeft

        ' Each result row is one category/word pair. ID is the lower-cased category id and word id
        ' joined by "_", and LoadMatrixData builds its column names from ID.
        strSQL = "select cat.Category, word.Word, lower(cat.categoryid) + '_' + lower(word.wid) ID,  cat.Category + ' ' + word.Word ColumnCaption, ('ASG_VALUE_' + lower(cat.categoryid) + '_' + lower(word.wid)) ColumnName from T_DOC_CAT cat" & vbCrLf
        strSQL &= "left join T_DOC_WORDTOCAT word on cat.CategoryID=word.CategoryID" & vbCrLf
        strSQL &= "order by Category, Word" & vbCrLf
        RightData = ds.RunQuery(strSQL)

        ' The first load runs before any filter is chosen, so it reads MATRIX_DATA rows whose
        ' filter value is 0.
        LoadMatrixData(LeftData.Copy)

    End Sub

    Private Sub LoadMatrixData(dtMatrixDef As DataTable)
        For Each row As DataRow In RightData.Rows
            Dim colTopValue As DataColumn
            ' The column name is the ID with "-" replaced by "_", prefixed and upper-cased. For
            ' example, ID "a1-b_c2" gives "ASG_VALUE_A1_B_C2". The raw ID is kept in TOP_VALUE_ID
            ' for Save, which writes it as TOP_VALUE.
            colTopValue = dtMatrixDef.Columns.Add(("ASG_VALUE_" & row("ID").ToString.Replace("-", "_")).ToUpper, GetType(Guid))
            colTopValue.ExtendedProperties.Add("TOP_VALUE_ID", row("ID").ToString)
            colTopValue.Caption = row("ColumnCaption").ToString
        Next
        Dim dtMatrixData As DataTable = SelectMatrixData(m_ds, AssignTypeUid, CInt(FilterSelectedValue))
        For Each row As Object In dtMatrixData.Rows
            Dim rowArray As DataRow()
            Dim columnName As String
            ' Rows are matched to grid rows by UID. Stored rows whose left value or top value no
            ' longer has a grid row or column are skipped.
            rowArray = dtMatrixDef.Select("UID='" & row("LEFT_VALUE").ToString & "'")
            If Not rowArray Is Nothing AndAlso rowArray.Length > 0 Then
                ' Applies the same normalisation as the column creation above, so a TOP_VALUE
                ' saved from TOP_VALUE_ID maps back onto its column.
                columnName = ("ASG_VALUE_" & row("TOP_VALUE").ToString).ToUpper.Replace("-", "_")
                If dtMatrixDef.Columns.Contains(columnName) Then
                    Dim strMatrixValue As String = row("VALUE").ToString
                    ' Empty stored values are skipped, so those cells stay DBNull.
                    If strMatrixValue <> String.Empty Then
                        rowArray(0).Item(columnName) = strMatrixValue
                    End If
                End If
            End If
        Next
        ' Marks the loaded values as unchanged, so GetChanges in Save returns only cells the user
        ' edited afterwards.
        dtMatrixDef.AcceptChanges()
        MatrixData = dtMatrixDef
    End Sub

    Private Function SelectMatrixData(ds As ISHDataSource, typeUid As Guid, projectID As Integer) As DataTable
        Dim strSQL As String = "SELECT * FROM ISH_TORRANOR.MATRIX_DATA WHERE ASSIGN_TYPE_UID=@typeuid and FILTER_VALUE=@fvalue"
        Return ds.RunQuery(strSQL,
                ds.GetNewParameter("@typeuid", AssignTypeUid),
                ds.GetNewParameter("@fvalue", projectID))
    End Function

    Public Function Save() As Boolean Implements IMatrixAssignAdapter.Save
        ' Only rows in the Modified state are taken, so added or deleted rows are not written.
        ' Within a modified row, every value column is sent, including unedited and empty ones
        ' (DBNull becomes "").
        Dim dtChanges As DataTable = MatrixData.GetChanges(DataRowState.Modified)
        If Not dtChanges Is Nothing Then
            For Each row As Object In dtChanges.Rows
                Dim uid As String = row.Item("UID").ToString

                For Each col As DataColumn In dtChanges.Columns
                    If col.ExtendedProperties.ContainsKey("TOP_VALUE_ID") Then
                        Dim topValue As String = col.ExtendedProperties("TOP_VALUE_ID").ToString
                        Dim value As String = row.Item(col.ColumnName).ToString
                        Dim strID As String = String.Empty
                        InsertUpdateMatrixData(uid, topValue, value, m_AppSpace.SecurityProvider.UID, CStr(FilterSelectedValue))
                    End If
                Next

            Next
        End If

        Return True
    End Function

    Private Function InsertUpdateMatrixData(leftKey As String, topKey As String, value As String, userId As Integer, filterValue As String) As Guid
        Dim params As New List(Of System.Data.Common.DbParameter)
        ' The assignment key is passed as DBNull and declared InputOutput with a Guid type, so the
        ' procedure can write the key back into the same parameter.
        params.Add(m_ds.GetNewParameter("@assignuid", DBNull.Value))
        params.Add(m_ds.GetNewParameter("@assigntypeuid", AssignTypeUid))
        params.Add(m_ds.GetNewParameter("@leftvalue", leftKey))
        params.Add(m_ds.GetNewParameter("@topvalue", topKey))
        params.Add(m_ds.GetNewParameter("@value", value))
        params.Add(m_ds.GetNewParameter("@userid", userId))
        params.Add(m_ds.GetNewParameter("@filtervalue", filterValue))
        params(0).Direction = ParameterDirection.InputOutput
        params(0).DbType = DbType.Guid

        m_ds.ExcecuteProcedure("ish_torranor.spInsertUpdateMatrixData", params.ToArray)
        ' Returns the key the procedure wrote back, or the default Guid when it left DBNull.
        If Not IsDBNull(params(0).Value) Then
            Return CType(params(0).Value, Guid)
        Else
            Return Nothing
        End If
    End Function
#Region "INotifyPropertyChanged"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Only the MatrixData and ItemComboBoxData setters call this; changes to the filter properties
    ''' raise no PropertyChanged.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub
#End Region
End Class
