Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure
Imports System.Data

''' <summary>
''' Adapter for the matrix: rows are maintenance definitions (LeftData), columns are qualifications
''' (RightData), and cells are Boolean links stored under AssignTypeUid.
''' </summary>
Public Class WIQualificationsMatrixAssignAdapter
    Implements IMatrixAssignAdapter

    ''' <summary>
    ''' FilterChanged wird ausgelöst wenn sich der Filterwert oder der FilterCombobox Inhalt ändert.
    ''' </summary>
    Public Event FilterChanged As IMatrixAssignAdapter.FilterChangedEventHandler Implements IMatrixAssignAdapter.FilterChanged

    ''' <summary>
    ''' Direkt ISHDataSource
    ''' </summary>
    Dim m_ds As ISHDataSource

    ''' <summary>
    ''' Direkt Zugriff auf decendants
    ''' </summary>
    Dim m_AppSpace As ApplicationSpace

    ''' <summary>
    ''' Der Name des Adapters wird der Selektion angezeigt.
    ''' </summary>

    Public ReadOnly Property Name As String Implements IMatrixAssignAdapter.Name
        Get
            Return "Qualifikationen"
        End Get
    End Property


    Public ReadOnly Property Description As String Implements IMatrixAssignAdapter.Description
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Die typeuid bestimmt die engine welche die relation speichert und lädt.
    ''' Bleibt bei nicht benötigten Relationen einfach Nothing.
    ''' Siehe ItemAssignWorker für Mehr Infos.
    ''' </summary>
    Public ReadOnly Property AssignTypeUid As Guid Implements IMatrixAssignAdapter.AssignTypeUid
        Get
            ' Fixed key of this relation in MATRIX_DATA. Loading and saving both use it, so
            ' changing it hides every link saved before.
            Return New Guid("1125E78E-051D-4884-879D-1EF3D05E470B")
        End Get
    End Property

    ''' <summary>
    ''' Typ der Daten die gespeichert werden sollen (bool, string, int...) Es kann auch ein kimpliziertes Objekt sein,
    ''' welches dann aber durch die Engine zuerst in Json umgewandelt wird bevor es gespeichert wird.
    ''' Bleibt bei nicht benötigten Relationen einfach Nothing.
    ''' Siehe ItemAssignWorker für Mehr Infos.
    ''' </summary>
    Public ReadOnly Property AssignValueType As Type Implements IMatrixAssignAdapter.AssignValueType
        Get
            Return GetType(Boolean)
        End Get
    End Property

    ''' <summary>
    ''' Es kann auch eine Wpf Control mit Binding auf .Value zurückgegeben werde was dann als Zelle angezeigt wird.
    ''' Es MUSS dann aber auch ein AssignValueType Type definiert sein.
    ''' So kann ein frei definiertes Userdefined Objekt als Json in eine PropMatrix gespeichert werden
    ''' und unterdessen komplett Customized angezeigt werden.
    ''' </summary>
    Public ReadOnly Property AssignEditType As Type Implements IMatrixAssignAdapter.AssignEditType
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Die Anzahl fixierter Spalten (links)
    ''' </summary>
    Public ReadOnly Property FixedColumnCount As Integer Implements IMatrixAssignAdapter.FixedColumnCount
        Get
            Return 3
        End Get
    End Property

    ''' <summary>
    ''' Datatabelle für die LeftValue Spalten.
    ''' Muss zwingend eine Spalte "ASSIGN_UID" enthalten welche dazu dient
    ''' die zu speichernde Relations entsprechend zu zuordnen.
    ''' </summary>
    Public Property LeftData As DataTable Implements IMatrixAssignAdapter.LeftData

    ''' <summary>
    ''' Datatabelle für die TopData
    ''' Verhält sich wie LeftData wird aber als Spaltentitel
    ''' Column.Caption
    ''' </summary>
    Public Property RightData As DataTable Implements IMatrixAssignAdapter.RightData

    ''' <summary>
    ''' Hier müssen die gefiltereten Werte sein.
    ''' Bei CheckBox bitte als Boolean
    ''' </summary>
    Public Property MatrixData As DataTable Implements IMatrixAssignAdapter.MatrixData


    Public Sub New(ds As ISHDataSource, appSpace As ApplicationSpace)

        Me.m_ds = ds
        Me.m_AppSpace = appSpace

        Dim sql As String = "select " & vbCrLf
        sql &= "t.NAME as TYPE_NAME," _
            & "def.MTTYPE_TYPENAME, def.MTGRUNDLAGE_NAME," _
            & " def.NAME, def.DESCRIPTION, def.COMMENT, def.ITYPE_INTERVALLNAME, def.ASSIGN_UID" & vbCrLf
        sql &= "from ish_torranor.MT_DEF_ASSIGN_LIST as def" & vbCrLf
        sql &= "inner join ish_torranor.TYPES as t on def.TYPE_UID = t.TYPE_UID" & vbCrLf
        ' Inner joins drop definitions whose type or type group row is missing.
        sql &= "inner join ish_torranor.TYPE_GROUPS as g on t.GROUP_UID = g.GROUP_UID" & vbCrLf
        sql &= "where def.TYPE_UID is not null" & vbCrLf
        sql &= "order by t.NAME, def.MTTYPE_TYPENAME, def.ITYPE_INTERVALLNAME, def.MTGRUNDLAGE_NAME, def.NAME" & vbCrLf

        Dim dt As DataTable = ds.RunQuery(sql)
        dt.Columns("TYPE_NAME").Caption = "Elementvorlage"
        dt.Columns("MTTYPE_TYPENAME").Caption = "Wartungsart"
        dt.Columns("MTGRUNDLAGE_NAME").Caption = "Grundlage"
        dt.Columns("NAME").Caption = "Name"
        dt.Columns("DESCRIPTION").Caption = "Beschreibung"
        dt.Columns("COMMENT").Caption = "Kommentar"
        dt.Columns("ITYPE_INTERVALLNAME").Caption = "Intervall"
        ' ASSIGN_UID must stay in the table as the row key for loading and saving; the empty
        ' caption only blanks its header.
        dt.Columns("ASSIGN_UID").Caption = ""

        Me.LeftData = dt

        '----------

        sql = "SELECT Number_eb0 + '.' + number_eb1 + ' ' + name as ColumnCaption, + 'ASG_VALUE_' + upper(replace(convert(nvarchar(100),ID),'-','_'))  as ColumnName," & vbCrLf
        sql &= "* FROM ISH_TORRANOR.OT_WI_QUALIFICATION" & vbCrLf
        ' Pads the numbers to six characters so they sort numerically: '2' becomes '000002' and
        ' sorts before '000010'. Nulls sort as '000000'; longer values keep only their last six
        ' characters.
        sql &= "ORDER BY right('000000' + isnull(NUMBER_EB0,''),6), right('000000' + isnull(NUMBER_EB1,''),6)" & vbCrLf
        Me.RightData = ds.RunQuery(sql)

        ' ============================== [ Start Matrix ] ===========================

        '----------
        ' Matrixdaten kopieren
        '----------
        Dim dtMatrix As DataTable = dt.Copy()

        '----------
        ' Spalten aus RightData ergänzen
        '----------
        For Each dr As DataRow In RightData.Rows
            Dim column As DataColumn = dtMatrix.Columns.Add("ASG_VALUE_" & dr("ID").ToString.Replace("-", "_").ToUpper(), GetType(Boolean))
            ' Save takes the qualification ID from this property, not from the column name.
            column.ExtendedProperties.Add("TOP_VALUE_ID", dr("ID").ToString())
            column.Caption = dr("ColumnCaption").ToString()
        Next

        '----------
        ' Relationsdaten aus der DB selektieren und in die Matrix kopieren
        '----------
        Dim dtRelation = SelectMatrixData(ds, AssignTypeUid)

        For Each dr In dtRelation.Rows
            ' Quotes are doubled for the Select filter syntax. If several rows share this
            ' ASSIGN_UID, only the first one receives the value.
            Dim row As DataRow() = dtMatrix.Select("ASSIGN_UID='" & dr("LEFT_VALUE").ToString().Replace("'", "''") & "'")
            If Not row Is Nothing AndAlso row.Length > 0 Then
                Dim columnName As String = "ASG_VALUE_" & dr("TOP_VALUE").ToString().ToUpper().Replace("-", "_")
                ' Links to qualifications that are no longer in RightData are skipped.
                If dtMatrix.Columns.Contains(columnName) Then
                    Dim value As String = dr("VALUE").ToString()
                    ' An empty stored value counts as unlinked; any other text that is not a
                    ' Boolean makes CBool throw.
                    If value = String.Empty Then value = "False"
                    row(0)(columnName) = CBool(value)
                End If
            End If
        Next

        '----------
        ' MATRIX Bugfix
        ' --------
        ' Nicht gesetzte Boolean Spalten in False umwandeln um
        ' 3 Stati (True, False, DBNULL) auf 2 (True, False) zu reduzieren
        '----------
        For Each dr As DataRow In dtMatrix.Rows
            For Each col As DataColumn In dtMatrix.Columns
                If col.ColumnName.StartsWith("ASG_VALUE_") Then
                    If IsDBNull(dr(col.ColumnName)) Then
                        dr(col.ColumnName) = False
                    End If
                End If
            Next
        Next

        ' ============================== [ End Matrix ] ===========================
        dtMatrix.AcceptChanges()
        Me.MatrixData = dtMatrix

    End Sub


    Private Function SelectMatrixData(ds As ISH.XMLStructure.ISHDataSource, assignTypeUid As Guid) As DataTable
        Dim sql As String = "SELECT * FROM ISH_TORRANOR.MATRIX_DATA WHERE ASSIGN_TYPE_UID=@assignType"
        Return ds.RunQuery(sql, ds.GetNewParameter("@assignType", assignTypeUid))
    End Function


    ''' <summary>
    ''' Writes every qualification cell of each edited row, not only the changed cell; values are
    ''' sent as "True" or "False".
    ''' </summary>
    Public Function Save() As Boolean Implements IMatrixAssignAdapter.Save

        ' Returns Nothing when no row was edited, hence the check below.
        Dim changeTable As DataTable = Me.MatrixData.GetChanges(DataRowState.Modified)

        If Not changeTable Is Nothing Then
            For Each dr In changeTable.Rows
                Dim leftKey As String = dr("ASSIGN_UID").ToString()
                For Each col As DataColumn In changeTable.Columns
                    If col.ExtendedProperties.ContainsKey("TOP_VALUE_ID") Then
                        Dim topKey As String = col.ExtendedProperties("TOP_VALUE_ID").ToString()
                        Dim value As String = dr(col.ColumnName).ToString()
                        Dim assignUid As String = String.Empty
                        InsertUpdateMatrixData(leftKey, topKey, value)
                    End If
                Next
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Calls the stored procedure once per cell and returns the assign UID it hands back, or
    ''' Guid.Empty when it returns none.
    ''' </summary>
    Private Function InsertUpdateMatrixData(ByVal leftKey As String, ByVal topKey As String, ByVal value As String) As Guid

        Dim params As New List(Of System.Data.Common.DbParameter)
        params.Add(m_ds.GetNewParameter("@assignuid", DBNull.Value))
        params.Add(m_ds.GetNewParameter("@assigntypeuid", Me.AssignTypeUid))
        params.Add(m_ds.GetNewParameter("@leftvalue", leftKey))
        params.Add(m_ds.GetNewParameter("@topvalue", topKey))
        params.Add(m_ds.GetNewParameter("@value", value))
        params.Add(m_ds.GetNewParameter("@userid", m_AppSpace.SecurityProvider.UID))

        ' Index 0 is @assignuid because of the add order above; it is sent as null and read back
        ' after the call.
        params(0).Direction = System.Data.ParameterDirection.InputOutput
        params(0).DbType = DbType.Guid

        m_ds.ExcecuteProcedure("ish_torranor.spInsertUpdateMatrixData", params.ToArray)

        If Not IsDBNull(params(0).Value) Then
            Return params(0).Value
        End If

        ' Nothing for a Guid is Guid.Empty.
        Return Nothing
    End Function

#Region "Filter"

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


#End Region

    ''' <summary>
    ''' ItemComboBoxData bestimmt ob eine Spalte in einem ComboBox control angezeit wird.
    ''' </summary>
    Public Property ItemComboBoxData As ObjectModel.ObservableCollection(Of Object) Implements IMatrixAssignAdapter.ItemComboBoxData
        Get
            Return Nothing
        End Get
        Set(value As ObjectModel.ObservableCollection(Of Object))
        End Set
    End Property

End Class
