' Backs a WPF window where the user picks people, a department, a Personalbereich or a
' Personalteilbereich, then starts a GeraeteBestaetigung event. The constructor loads the three
' combo-box lists once from distinct database values and makes the window its own DataContext.
' Both send buttons refuse to start while an earlier GeraeteBestaetigung event is still at status
' 10 or 20. They then ask for confirmation and pack the choices into a
' JALVOTIASendITDeviceEmailParamter for PMClient.CreateEventAbortExsisting, together with the
' current user's ID. WINewEmailTo does the same from code, without the checks or dialogs.
Imports System.Net.Mail
Imports ISH.PM.Runtime.ClientInterface
Imports GarlaRen
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Forms
Imports ISH.LogHandler
Imports ISH.XMLStructure


Public Class SendITDeviceMail
    Inherits Window

    ''' <summary>
    ''' Option lists for the three combo boxes; the constructor replaces them with the query
    ''' results.
    ''' </summary>
    Public Abteilungen As New List(Of String)
    Public Personalbereich As New List(Of String)
    Public Personalteilbereich As New List(Of String)
    Public ds As ISHDataSource
    Private _Abteilungen As String = ""
    Private _Personen As String = ""
    Private _PNR As String = ""
    Private _Personalbereich As String = ""
    Private _Personalteilbereich As String = ""
    Private _Email As String = ""
    ''' <summary>
    ''' Forwarded through CStr as the NurEMail flag, so it arrives as "True" or "False".
    ''' </summary>
    Private _SendToMail As Boolean = False


    Public Property Abteilungen_String As String
        Get
            Return _Abteilungen
        End Get
        Set(value As String)
            _Abteilungen = value
        End Set
    End Property
    Public Property Personen As String
        Get
            Return _Personen
        End Get
        Set(value As String)
            _Personen = value
            ' Only a non-empty value reaches the text box, so setting an empty string clears the
            ' stored names but leaves the old text visible.
            If _Personen <> "" Then
                txtPersonen.Text = _Personen
            End If
        End Set
    End Property
    Public Property PNR As String
        Get
            Return _PNR
        End Get
        Set(value As String)
            _PNR = value
        End Set
    End Property
    Public Property Personalbereich_String As String
        Get
            Return _Personalbereich
        End Get
        Set(value As String)
            _Personalbereich = value
        End Set
    End Property
    Public Property Personalteilbereich_String As String
        Get
            Return _Personalteilbereich
        End Get
        Set(value As String)
            _Personalteilbereich = value
        End Set
    End Property
    Public Property Email As String
        Get
            Return _Email
        End Get
        Set(value As String)
            _Email = value
        End Set
    End Property
    Public Property SendToMail As Boolean
        Get
            Return _SendToMail
        End Get
        Set(value As Boolean)
            _SendToMail = value
        End Set
    End Property

    Sub New(ds As ISHDataSource)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.ds = ds
        ' These queries run before the window shows, and none of the loaders catches exceptions,
        ' so any exception from RunQuery leaves the constructor.
        Abteilungen = GetAbteilungen(ds)
        Personalbereich = GetPersonalbereich(ds)
        Personalteilbereich = GetPersonalteilbereich(ds)

        ' The window is its own binding source, so XAML bindings can reach its public properties
        ' and lists.
        DataContext = Me

        comboBox_Abteilung.ItemsSource = Abteilungen
        comboBox_Personalbereich.ItemsSource = Personalbereich
        comboBox_Personalteilbereich.ItemsSource = Personalteilbereich

    End Sub

    Private Sub OpenPersonSelectionDialog()
        ' Shows the Windows Forms person picker with virtual persons included. On OK, the picked
        ' names replace Personen. The explicit text-box write matters only for an empty result,
        ' which the setter would not copy.
        Dim selform = New ISH.BLL.FPersauswahl(ds, "", 100, ISH.BLL.FPersauswahl.ExternalActions.None)
        selform.ShowVirtuellePersonen = True
        selform.StartPosition = Forms.FormStartPosition.CenterParent
        If selform.ShowDialog() = Forms.DialogResult.OK Then
            Personen = selform.Names
            txtPersonen.Text = Personen
        End If
    End Sub
    Private Sub Abbrechen_Click(sender As Object, e As RoutedEventArgs)
        ' Only Yes closes the window; No keeps it open with its selections.
        If Forms.MessageBox.Show("Soll das Fenster geschlossen werden?", "Schließen?", MessageBoxButtons.YesNo) = Forms.DialogResult.Yes Then
            Close()
        End If
    End Sub
    Private Sub MailSenden_Click(sender As Object, e As RoutedEventArgs)

        ' Email does not count as a selection. With all five filters empty the click stops here,
        ' while choosing just a department is enough to pass.
        If Personen = String.Empty AndAlso PNR = String.Empty AndAlso Abteilungen_String = String.Empty AndAlso Personalbereich_String = String.Empty AndAlso Personalteilbereich_String = String.Empty Then
            Forms.MessageBox.Show("Es wurde keine Auswahl getätigt", "Keine Auswahl", MessageBoxButtons.OK)
            Exit Sub
        End If

        ' Blocks a second run while an earlier one is still open; a failed check counts as no open
        ' run.
        If HasCurrentBestaetigung() Then
            Forms.MessageBox.Show("Sie haben bereits eine Aussendung gestartet, bitte warten Sie bis die E-Mails versendet wurden", "Bereits gesendet", MessageBoxButtons.OK)
            Exit Sub
        End If

        If Forms.MessageBox.Show("Sind Sie sicher?", "Bestätigung", MessageBoxButtons.OKCancel) = Forms.DialogResult.OK Then
            ' Alle is fixed to "False" so the event is limited to the filters, and SendToMail True
            ' gives NurEMail "True".
            Dim Parameters = New JALVOTIASendITDeviceEmailParamter(Personen, PNR, Abteilungen_String, Personalbereich_String,
                                                               Personalteilbereich_String, Email, Alle:="False", NurEMail:=CStr(SendToMail))
            PMClient.CreateEventAbortExsisting(ds, "WI", "GeraeteBestaetigung", "WI",
                                               Parameters, DRARALIOSecurityProvider.CurrentUser.ID)

        End If

    End Sub
    Private Sub MailSendenAlle_Click(sender As Object, e As RoutedEventArgs)
        If HasCurrentBestaetigung() Then
            Forms.MessageBox.Show("Sie haben bereits eine Aussendung gestartet, bitte warten Sie bis die E-Mails versendet wurden", "Bereits gesendet", MessageBoxButtons.OK)
            Exit Sub
        End If
        ' No empty-selection check here, because the run targets every device owner; only the
        ' open-run check and this OK/Cancel prompt guard it.
        If Forms.MessageBox.Show("Sie senden hiermit Emails an alle Gerätebesitzer", "Bestätigung", MessageBoxButtons.OKCancel) = Forms.DialogResult.OK Then
            ' Filters go out empty with Alle "True", while Email and the NurEMail flag still come
            ' from the window.
            Dim Parameters = New JALVOTIASendITDeviceEmailParamter("", "", "", "", "",
                                                               Email, Alle:="True", NurEMail:=CStr(SendToMail))
            PMClient.CreateEventAbortExsisting(ds, "WI", "GeraeteBestaetigung", "WI",
                                               Parameters, DRARALIOSecurityProvider.CurrentUser.ID)
        End If

    End Sub

    ''' <summary>
    ''' Counts T_PM_EVROOT rows with SubBereich GeraeteBestaetigung and status 10 or 20. Errors are
    ''' logged and reported as False, so a database failure does not block sending.
    ''' </summary>
    Private Function HasCurrentBestaetigung() As Boolean

        Try
            Dim tbl = ds.RunQuery("select count(id) as cnt from T_PM_EVROOT where SubBereich = 'GeraeteBestaetigung' and StatusNum in (10,20)")
            If Not tbl Is Nothing AndAlso tbl.Rows.Count > 0 Then
                ' A cnt of 2 returns True; a cnt of 0, no rows or a Nothing table all fall through
                ' to False.
                If tbl.Rows(0)("cnt") > 0 Then
                    Return True
                End If
            End If
        Catch ex As Exception
            LogError(GetType(SendITDeviceMail), "Fehler beim Senden der Bestätigungen", ex)
        End Try

        Return False

    End Function
    ''' <summary>
    ''' Returns the distinct non-null Abteilung values of OT_IT_KOMPONENTE in whatever order the
    ''' database returns them, because this query, unlike the other two, has no order by.
    ''' </summary>
    Private Function GetAbteilungen(ds As ISHDataSource) As List(Of String)

        Dim elements As New List(Of String)
        Dim sql As String = ""

        sql &= "select distinct Abteilung from ish_torranor.OT_IT_KOMPONENTE" & vbNewLine
        sql &= "where not Abteilung is NULL" & vbNewLine

        For Each dr As DataRow In ds.RunQuery(sql).Rows
            elements.Add(CStr(dr("Abteilung")))
        Next

        Return elements

    End Function


    ''' <summary>
    ''' Distinct non-null DSTNRZK values from t_fms_person, sorted, for the Personalbereich combo
    ''' box; an empty table gives an empty list.
    ''' </summary>
    Private Function GetPersonalbereich(ds As ISHDataSource) As List(Of String)
        Dim elements As New List(Of String)
        Dim sql As String = ""

        sql &= "select distinct DSTNRZK from t_fms_person" & vbNewLine
        sql &= "where not DSTNRZK is NULL" & vbNewLine
        sql &= "order by DSTNRZK" & vbNewLine

        For Each dr As DataRow In ds.RunQuery(sql).Rows
            elements.Add(CStr(dr("DSTNRZK")))
        Next
        Return elements
    End Function
    ''' <summary>
    ''' Same pattern for orgbezz, feeding the Personalteilbereich combo box in sorted order.
    ''' </summary>
    Private Function GetPersonalteilbereich(ds As ISHDataSource) As List(Of String)
        Dim elements As New List(Of String)
        Dim sql As String = ""

        sql &= "select distinct orgbezz from t_fms_person" & vbNewLine
        sql &= "where not orgbezz is NULL" & vbNewLine
        sql &= "order by ORGBEZz" & vbNewLine

        For Each dr As DataRow In ds.RunQuery(sql).Rows
            elements.Add(CStr(dr("orgbezz")))
        Next
        Return elements
    End Function

    ''' <summary>
    ''' Starts the same event from code using PNRs instead of names, with no selection check, no
    ''' open-run check and no prompt. NurEMail still comes from this window's SendToMail, so a
    ''' caller must set that property first. Errors are shown through ShowError rather than passed
    ''' to the caller.
    ''' </summary>
    Public Sub WINewEmailTo(ds As ISHDataSource, PNRs As String, Abteilung As String, Personalbereich As String, Personalteilbereich As String, Email As String)
        Try
            Dim Parameters = New JALVOTIASendITDeviceEmailParamter("", PNRs, Abteilung, Personalbereich,
                                                               Personalteilbereich, Email, Alle:="False", NurEMail:=CStr(SendToMail))
            PMClient.CreateEventAbortExsisting(ds, "WI", "GeraeteBestaetigung", "WI",
                                   Parameters,
                                   DRARALIOSecurityProvider.CurrentUser.ID)

        Catch ex As Exception
            ShowError(GetType(SendITDeviceMail), "Fehler beim Speichern", ex)
        End Try
    End Sub

End Class
