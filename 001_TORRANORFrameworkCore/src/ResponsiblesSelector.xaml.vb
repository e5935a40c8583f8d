' Shows the responsible persons of the element identified by HID as names in txtResponsibles, and
' lets the user pick new ones in a person dialog. On Loaded the control resolves its ISHDataSource
' from the region manager's Unity container and subscribes OnHIDChanged to changes of HID;
' Unloaded removes that subscription. OnHIDChanged reloads m_SelectedResponsibles for HID and
' ResponsibleTypeID. The button handler uses that table to choose between insert and update, then
' calls OnHIDChanged again to refresh.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Practices.Unity
Imports ISH
Imports ISH.XMLStructure
Imports ISH.Wpf.Controls

Partial Public Class ResponsiblesSelector
    Inherits UserControl

    ''' <summary>
    ''' HID is registered without metadata, so its change notification comes from the
    ''' DependencyPropertyDescriptor subscription made in the Loaded handler.
    ''' </summary>
    Public Shared HIDProperty As DependencyProperty = DependencyProperty.Register("HID", GetType(String), GetType(ResponsiblesSelector))
    Public Shared ResponsibleTypeIDProperty As DependencyProperty = DependencyProperty.Register("ResponsibleTypeID", GetType(Integer), GetType(ResponsiblesSelector))
    Public Shared ResponsibleSurrogateTypeIDProperty As DependencyProperty = DependencyProperty.Register("ResponsibleSurrogateTypeID", GetType(Integer), GetType(ResponsiblesSelector))


    Dim m_RegionManager As TORRANORRegionManager
    Dim m_ds As ISHDataSource
    ''' <summary>
    ''' Responsibles loaded for the current HID. It is reset to Nothing at the start of every reload
    ''' and stays Nothing when the lookup fails.
    ''' </summary>
    Dim m_SelectedResponsibles As DataTable

    Public Property HID As String
        Get
            Return GetValue(HIDProperty)
        End Get
        Set(value As String)
            SetValue(HIDProperty, value)
        End Set
    End Property

    Public Property ResponsibleTypeID As Integer
        Get
            Return GetValue(ResponsibleTypeIDProperty)
        End Get
        Set(value As Integer)
            SetValue(ResponsibleTypeIDProperty, value)
        End Set
    End Property

    Public Property ResponsibleSurrogateTypeID As Integer
        Get
            Return GetValue(ResponsibleSurrogateTypeIDProperty)
        End Get
        Set(value As Integer)
            SetValue(ResponsibleSurrogateTypeIDProperty, value)
        End Set
    End Property

    Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub ResponsiblesSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' Skipped in the designer, where no data is loaded.
            If Not DesignerProperties.GetIsInDesignMode(Me) Then
                Dim myregionmngr As TORRANORRegionManager
                myregionmngr = TORRANORRegionManager.FindRegionManager(Me)
                If myregionmngr IsNot Nothing Then
                    m_ds = myregionmngr.AppSpace.UnityContainer.Resolve(Of ISHDataSource)()
                    Dim dpd As DependencyPropertyDescriptor = DependencyPropertyDescriptor.FromProperty(HIDProperty,
                                                                                                        GetType(ResponsiblesSelector))
                    ' AddValueChanged keeps a strong reference to this control, so the matching
                    ' RemoveValueChanged in Unloaded is needed to let the control be released.
                    If dpd IsNot Nothing Then
                        dpd.AddValueChanged(Me, AddressOf OnHIDChanged)
                    End If
                    m_RegionManager = TORRANORRegionManager.FindRegionManager(Me)
                    If m_RegionManager IsNot Nothing Then
                        m_ds = m_RegionManager.AppSpace.UnityContainer.Resolve(Of ISHDataSource)()
                    End If
                    ' Called once directly so that an HID bound before Loaded is displayed,
                    ' because the subscription only reports later changes.
                    OnHIDChanged(Me, EventArgs.Empty)
                Else
                    ' Thrown inside the Try, so it only reaches the error log and the control is
                    ' left without a data source.
                    Throw New InvalidOperationException("Der Bereichsmanager konnte nicht gefunden werden.")
                End If
            End If

        Catch ex As Exception
            LogHandler.LogError(GetType(ResponsiblesSelector), "Error on load.", ex)
        End Try
    End Sub

    Private Sub ResponsiblesSelector_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        Dim dpd As DependencyPropertyDescriptor = DependencyPropertyDescriptor.FromProperty(HIDProperty,
                                                                                            GetType(ResponsiblesSelector))
        If dpd IsNot Nothing Then
            dpd.RemoveValueChanged(Me, AddressOf OnHIDChanged)
        End If
    End Sub

    Sub OnHIDChanged(sender As Object, e As EventArgs)
        Try
            ' Cleared first so that an empty HID or a failing lookup never leaves the previous
            ' element's responsibles in the text box or in the table the button relies on.
            m_SelectedResponsibles = Nothing
            txtResponsibles.Text = ""

            If HID IsNot Nothing AndAlso Not IsDBNull(HID) Then
                m_SelectedResponsibles = DataResponsibles.SelectElementResponsiblesTable(m_ds, HID, ResponsibleTypeID, True)
                ' Single quotes are doubled because the HID is embedded in a DataTable filter
                ' expression; an HID of A'1 becomes HID='A''1'.
                Dim rows As DataRow() = m_SelectedResponsibles.Select("HID='" & HID.Replace("'", "''") & "'")
                If rows IsNot Nothing AndAlso rows.Length > 0 Then
                    ' Only the first matching row is shown; its PNR field is turned into names,
                    ' with ";" passed as the separator.
                    txtResponsibles.Text = ISH.BLL.FMPerson.PNRs2Names(m_ds, rows(0)("PNR").ToString(), ";")
                End If
            End If

        Catch ex As Exception
            ' Errors are shown to the user in the text box instead of being logged.
            txtResponsibles.Text = "Fehler beim auswerten der Personen. (" & ex.Message & ")"
        End Try
    End Sub

    Private Sub cmdSelectResponsible_Click(sender As Object, e As RoutedEventArgs) Handles cmdSelectResponsible.Click
        Try
            Dim pnr As String = ""

            ' The PNR of the first loaded row is handed to the dialog; an empty string is passed
            ' when nothing is loaded.
            If m_SelectedResponsibles IsNot Nothing AndAlso m_SelectedResponsibles.Rows.Count > 0 Then
                pnr = m_SelectedResponsibles.Rows(0)("PNR").ToString()
            End If

            Dim selector As New ISH.BLL.Persons.PersonSelector(pnr, 4, m_ds, ISH.BLL.Persons.PersonSelector.FormContent.Autors, ISH.BLL.Persons.PersonSelector.FormInitialState.Autors, ISH.BLL.Persons.PersonSelector.ExternalActions.None, Nothing)
            selector.ShowVirtuellePersonen = True
            If selector.ShowSelector(Nothing) = System.Windows.Forms.DialogResult.OK Then
                ' With no loaded row, a new responsible entry is inserted for HID. Otherwise the
                ' first row's ID identifies the entry that is updated with the chosen PNRs.
                If m_SelectedResponsibles Is Nothing OrElse m_SelectedResponsibles.Rows.Count = 0 Then
                    DataResponsibles.InsertResponsibleElement(m_ds, HID, selector.PNRs, ResponsibleTypeID)
                Else
                    Dim ID As Integer = CInt(m_SelectedResponsibles.Rows(0)("ID"))
                    DataResponsibles.UpdateResponsibles(m_ds, ID, selector.PNRs, ResponsibleTypeID, 0)
                End If

                ' Reloads so that the text box and m_SelectedResponsibles reflect the saved
                ' choice; a dialog closed without OK changes nothing.
                OnHIDChanged(Me, EventArgs.Empty)
            End If

        Catch ex As Exception
            LogHandler.LogError(GetType(ResponsiblesSelector), "Fehler beim auswählen der Verantwortlichen.", ex)
        End Try
    End Sub

End Class
