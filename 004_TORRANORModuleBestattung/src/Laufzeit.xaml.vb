' Window that records an assignment of a given type between two IDs, valid over a chosen date
' range. The caller passes the IDs, assignment type and data source, and can preset the dates or
' Years before showing the window. Saving marks any existing assignment as deleted, inserts a new
' one with the two dates, and then closes the window.
Imports TORRANOR.Framework.Core
Imports System.Windows
Imports System.Windows.Controls
Imports ISH.XMLStructure

Public Class Laufzeit
    Dim m_Id1 As String
    Dim m_Id2 As String
    Dim m_AssignType As Guid
    Dim m_ds As ISHDataSource

    ''' <summary>
    ''' When greater than 0, each change of the start date sets the end date to start plus this many
    ''' years.
    ''' </summary>
    Public Property Years As Integer
    Public Property DateFrom As Date?
        Get
            Return dtFrom.SelectedDate
        End Get
        Set(value As Date?)
            dtFrom.SelectedDate = value
        End Set
    End Property
    Public Property DateTo As Date?
        Get
            Return dtTo.SelectedDate
        End Get
        Set(value As Date?)
            dtTo.SelectedDate = value
        End Set
    End Property

    Public Sub New(Id1 As String, Id2 As String, AssignType As Guid, ds As ISHDataSource)

        MyBase.New()
        InitializeComponent()

        m_Id1 = Id1
        m_Id2 = Id2
        m_AssignType = AssignType
        m_ds = ds
    End Sub

    Private Sub Laufzeit_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The defaults apply only when the caller preset neither date. Setting dtFrom first fires
        ' dtFrom_SelectedDateChanged, but the next line then overwrites dtTo with today plus 20
        ' years.
        If Not dtFrom.SelectedDate.HasValue Then
            If Not dtTo.SelectedDate.HasValue Then
                Me.dtFrom.SelectedDate = Now.Date
                Me.dtTo.SelectedDate = Now.Date.AddYears(20)
            End If
        End If
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnSave_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSave.Click
        ' The existing assignment is marked deleted rather than updated, and a fresh row carrying
        ' the new dates is then inserted.
        If DBLayer.ExistsZuweisung(m_ds, m_Id1, m_Id2, m_AssignType) Then
            DataElements.SetAssignStateDeleted(m_ds, m_AssignType, m_Id1, m_Id2)
        End If
        DBLayer.InsertZuweisung(m_ds, m_AssignType, m_Id1, m_Id2, dtFrom.SelectedDate, dtTo.SelectedDate)

        Me.Close()
    End Sub

    Private Sub dtFrom_SelectedDateChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles dtFrom.SelectedDateChanged
        If dtFrom.SelectedDate.HasValue Then
            If Years > 0 Then
                ' For example, with Years set to 5, a start of 1 March gives an end of 1 March
                ' five years later.
                dtTo.SelectedDate = dtFrom.SelectedDate.Value.AddYears(Years)
            End If
        End If
    End Sub
End Class
