' A modal WPF dialog collects one inspection record: who performed it, when, a comment, the
' inspection kind and reason, a set of yes/no checks and several free-text values. The constructor
' fills the two combo boxes and defaults the date, and the Loaded handler makes the window its own
' binding source. The OK button checks the person and the date, then asks for confirmation before
' the dialog returns True. Afterwards InsertUpdateEPruef reads the properties and passes them all
' to DBlayerGEPruef.InsertUpdateEPruef, returning its Guid.
Imports System.Windows
Imports TORRANOR.Framework.Core
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Public Class FEPruef
    Inherits Window
    Private _PrueferText As String
#Region "Properties"
    ''' <summary>
    ''' The person selector stores PNRs as a semicolon-terminated string, and this property hides
    ''' that terminator from callers.
    ''' </summary>
    Public Property PNR As String
        Get

            ' TrimEnd drops every trailing semicolon, so "4711;" and "4711;;" both read back as
            ' "4711", and ";" alone reads back as an empty string.
            Return pselDurchgefuehrt.PersonsPNR.TrimEnd(";".ToCharArray)
        End Get
        Set(value As String)
            ' A semicolon is appended unless the value already ends with one, so "4711" is stored
            ' as "4711;" and "4711;" is stored unchanged. An empty value fails the first test and
            ' is stored as ";", which the getter turns back into "".
            pselDurchgefuehrt.PersonsPNR = value & If(value <> String.Empty AndAlso value.EndsWith(";"), "", ";")
        End Set
    End Property
    Public Property PrueferText As String
        Get
            Return _PrueferText
        End Get
        Set(value As String)
            _PrueferText = value
        End Set
    End Property
    Public Property DurchgefuehrtAm As Date
        Get
            ' Reading the inner Value of the nullable date throws InvalidOperationException when
            ' no date is picked. cmdOK_Click returns True only when HasValue is set.
            Return datDurchgefuehrtAm.Value.Value
        End Get
        Set(value As Date)
            datDurchgefuehrtAm.Value = CType((value), System.Nullable(Of Date))
        End Set
    End Property
    Public Property Comment As String
        Get
            Return txtKommentar.Text
        End Get
        Set(value As String)
            txtKommentar.Text = value
        End Set
    End Property
    ''' <summary>
    ''' The field initializer bypasses the setter, so this default does not switch the grid
    ''' visibility.
    ''' </summary>
    Private m_PruefArt As GePruefArt = GePruefArt.Elektrisch
    Public Property PruefArt As GePruefArt
        Get
            Return m_PruefArt
        End Get
        Set(value As GePruefArt)
            m_PruefArt = value
            ' Elektrisch shows only the electrical grid, and any other kind shows only the
            ' mechanical one. After every assignment exactly one of the two grids is visible.
            If PruefArt = GePruefArt.Elektrisch Then
                grdPruefEl.Visibility = Visibility.Visible
                grdPruefMech.Visibility = Visibility.Collapsed
            Else
                grdPruefEl.Visibility = Visibility.Collapsed
                grdPruefMech.Visibility = Visibility.Visible
            End If
        End Set
    End Property
    Private m_PruefGrund As GePruefGrund = GePruefGrund.Eingangspruefung
    Public Property PruefGrund As GePruefGrund
        Get
            Return m_PruefGrund
        End Get
        Set(value As GePruefGrund)
            m_PruefGrund = value
        End Set
    End Property
    ''' <summary>
    ''' None of these properties raises a change notification, so a value set in code after loading
    ''' is not pushed to the window by itself.
    ''' </summary>
    Private _Gehaeuse As Boolean
    Public Property Gehaeuse As Boolean
        Get
            Return _Gehaeuse
        End Get
        Set(value As Boolean)
            _Gehaeuse = value
        End Set
    End Property
    Private _Kabel As Boolean
    Public Property Kabel As Boolean
        Get
            Return _Kabel
        End Get
        Set(value As Boolean)
            _Kabel = value
        End Set
    End Property
    Private _Stecker As Boolean
    Public Property Stecker As Boolean
        Get
            Return _Stecker
        End Get
        Set(value As Boolean)
            _Stecker = value
        End Set
    End Property
    Private _Drahknoepfe As Boolean
    Public Property Drahknoepfe As Boolean
        Get
            Return _Drahknoepfe
        End Get
        Set(value As Boolean)
            _Drahknoepfe = value
        End Set
    End Property
    Private _Schalter As Boolean
    Public Property Schalter As Boolean
        Get
            Return _Schalter
        End Get
        Set(value As Boolean)
            _Schalter = value
        End Set
    End Property
    Private _Sicherung As Boolean
    Public Property Sicherung As Boolean
        Get
            Return _Sicherung
        End Get
        Set(value As Boolean)
            _Sicherung = value
        End Set
    End Property
    Private _Zubehoer As Boolean
    Public Property Zubehoer As Boolean
        Get
            Return _Zubehoer
        End Get
        Set(value As Boolean)
            _Zubehoer = value
        End Set
    End Property
    Private _Anleitung As Boolean
    Public Property Anleitung As Boolean
        Get
            Return _Anleitung
        End Get
        Set(value As Boolean)
            _Anleitung = value
        End Set
    End Property
    Private _Unterlagen As Boolean
    Public Property Unterlagen As Boolean
        Get
            Return _Unterlagen
        End Get
        Set(value As Boolean)
            _Unterlagen = value
        End Set
    End Property
    Private _KontrollLeuchten As Boolean
    Public Property KontrollLeuchten As Boolean
        Get
            Return _KontrollLeuchten
        End Get
        Set(value As Boolean)
            _KontrollLeuchten = value
        End Set
    End Property
    Private _CheckRpe As Boolean
    Public Property CheckRpe As Boolean
        Get
            Return _CheckRpe
        End Get
        Set(value As Boolean)
            _CheckRpe = value
        End Set
    End Property
    Private _CheckRiso As Boolean
    Public Property CheckRiso As Boolean
        Get
            Return _CheckRiso
        End Get
        Set(value As Boolean)
            _CheckRiso = value
        End Set
    End Property
    Private _CheckIge As Boolean
    Public Property CheckIge As Boolean
        Get
            Return _CheckIge
        End Get
        Set(value As Boolean)
            _CheckIge = value
        End Set
    End Property
    Private _CheckIae As Boolean
    Public Property CheckIae As Boolean
        Get
            Return _CheckIae
        End Get
        Set(value As Boolean)
            _CheckIae = value
        End Set
    End Property
    ''' <summary>
    ''' Measured values are kept as free text and are neither parsed nor range-checked here.
    ''' </summary>
    Private _Rpe As String
    Public Property Rpe As String
        Get
            Return _Rpe
        End Get
        Set(value As String)
            _Rpe = value
        End Set
    End Property
    Private _Riso As String
    Public Property Riso As String
        Get
            Return _Riso
        End Get
        Set(value As String)
            _Riso = value
        End Set
    End Property
    Private _Ige As String
    Public Property Ige As String
        Get
            Return _Ige
        End Get
        Set(value As String)
            _Ige = value
        End Set
    End Property
    Private _Iae As String
    Public Property Iae As String
        Get
            Return _Iae
        End Get
        Set(value As String)
            _Iae = value
        End Set
    End Property
    Private _Taetigkeit As String
    Public Property Taetigkeit As String
        Get
            Return _Taetigkeit
        End Get
        Set(value As String)
            _Taetigkeit = value
        End Set
    End Property
    Private _Maengel As String
    Public Property Maengel As String
        Get
            Return _Maengel
        End Get
        Set(value As String)
            _Maengel = value
        End Set
    End Property
    Private _CheckFunktionspruefung As Boolean
    Public Property CheckFunktionspruefung As Boolean
        Get
            Return _CheckFunktionspruefung
        End Get
        Set(value As Boolean)
            _CheckFunktionspruefung = value
        End Set
    End Property
    Private _CheckPruefungAufschrift As Boolean
    Public Property CheckPruefungAufschrift As Boolean
        Get
            Return _CheckPruefungAufschrift
        End Get
        Set(value As Boolean)
            _CheckPruefungAufschrift = value
        End Set
    End Property
    Private _CheckZustandIO As Boolean
    Public Property CheckZustandIO As Boolean
        Get
            Return _CheckZustandIO
        End Get
        Set(value As Boolean)
            _CheckZustandIO = value
        End Set
    End Property
#End Region
    Public Sub New()
        InitializeComponent()

        ' Each entry pairs the German display text with the enum value it stands for.
        Dim aPruefArt = {New With {.Name = "Elektrisch", .Value = GePruefArt.Elektrisch},
                 New With {.Name = "Mechanisch", .Value = GePruefArt.Mechanisch}}
        Dim aPruefGrund = {New With {.Name = "Eingangsprüfung", .Value = GePruefGrund.Eingangspruefung},
                 New With {.Name = "Instandsetzung", .Value = GePruefGrund.Instandsetzung},
                 New With {.Name = "Wiederkehrend", .Value = GePruefGrund.Wiederkehrend}}
        ' The kind combo starts on the current PruefArt, which is Elektrisch unless it was set
        ' earlier, so the combo and m_PruefArt agree from the start.
        Dim iPruefArt = PruefArt
        cmbPruefGrund.ItemsSource = aPruefGrund
        cmbPruefArt.ItemsSource = aPruefArt
        cmbPruefArt.SelectedValue = iPruefArt
        ' The picker starts at the current date and time, so DurchgefuehrtAm can be read even if
        ' the user never touches it.
        datDurchgefuehrtAm.Value = Now
    End Sub
    Private Sub FEPruef_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Setting DataContext to the object it already holds raises no change. Clearing it first
        ' forces every binding to re-read the properties after the constructor's defaults are in
        ' place.
        DataContext = Nothing
        DataContext = Me
    End Sub
    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        Try
            Dim bOK As Boolean = True
            ' An empty Tag on the person field means no person was chosen. Both checks run before
            ' anything is decided, so a user who misses both sees two messages.
            If txtDurchgefuehrtVon.Tag = String.Empty Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Bitte wählen Sie zuerst eine Person aus.", "Mangel beheben...", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                bOK = False
            End If
            If Not datDurchgefuehrtAm.Value.HasValue OrElse Not datDurchgefuehrtAm.Value.HasValue Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Bitte wählen Sie zuerst ein Datum aus.", "Mangel beheben...", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                bOK = False
            End If
            ' The user is asked to confirm only after both checks pass. Answering No leaves the
            ' dialog open with every entered value kept, and Yes makes ShowDialog return True.
            If bOK AndAlso MsgBox("Sind Sie sicher das alle Werte korrekt Eingegeben wurden?", MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Eingangsprüfung...") = vbYes Then
                DialogResult = True
                Close()
            End If
        Catch ex As Exception
            ' An exception is reported through the shared log handler, and DialogResult is not
            ' set, so the window stays open.
            ISH.LogHandler.ShowError(GetType(FEPruef), "Fehler beim Speichern der Eingangsprüfung." & vbCrLf & ex.Message, ex)

        End Try
    End Sub
    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        ' False makes ShowDialog return False, and nothing from the form is passed on here.
        DialogResult = False
        Close()
    End Sub
    ''' <summary>
    ''' All properties go into one data-layer call, and the Guid it yields is returned. The call
    ''' reads DurchgefuehrtAm, so the picker must hold a date, which the OK path ensures. HID is
    ''' passed through unchanged.
    ''' </summary>
    Public Function InsertUpdateEPruef(ds As ISH.XMLStructure.ISHDataSource, HID As String) As Guid
        ' The argument order must match the data layer's parameter list exactly. The second
        ' argument is always Nothing, a fixed False and an empty string sit between
        ' KontrollLeuchten and Maengel, and the four check flags come before their four value
        ' strings.
        Return DBlayerGEPruef.InsertUpdateEPruef(ds, Nothing, HID, PNR, PrueferText, DurchgefuehrtAm, Comment, PruefArt, PruefGrund, Gehaeuse, Kabel, Stecker, Drahknoepfe, Schalter, Sicherung, Zubehoer, Anleitung, Unterlagen, CheckFunktionspruefung, CheckPruefungAufschrift, CheckZustandIO, KontrollLeuchten, False, String.Empty, Maengel, Taetigkeit, CheckRpe, CheckRiso, CheckIge, CheckIae, Rpe, Riso, Ige, Iae)
    End Function

End Class
