' A WPF control that lets the user pick an Abteilung from a combo box whose items depend on the
' HID property. On Loaded it finds the TORRANORRegionManager for this control, resolves an
' ISHDataSource from its Unity container and subscribes to value changes of HID and AbteilungId;
' Unloaded removes those subscriptions. A change of HID looks up an RKVID and reloads the items, a
' change of AbteilungId moves the selection, and a user selection writes back to AbteilungId.
' m_SuppressChangedEvent keeps a programmatic selection from being written back as if the user had
' made it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel
Imports ISH
Imports ISH.BLL
Imports Microsoft.Practices.Unity


''' <summary>
''' Benutzt man als Input Control innerhalb von Faltblaettern
''' </summary>
Public Class AbteilungSelector

#Region "Member"

    ''' <summary>
    ''' RKVID the current items were loaded for, cut to at most 10 characters; QueryAbteilungen
    ''' skips the reload when HID resolves to the same value again.
    ''' </summary>
    Private m_RKVID As String = String.Empty
    Private m_ds As XMLStructure.ISHDataSource
    Private m_AppSpace As ApplicationSpace
    ''' <summary>
    ''' True only while OnAbteilungIdChanged sets the selection, so cmbAbteilung_SelectionChanged
    ''' ignores that change.
    ''' </summary>
    Private m_SuppressChangedEvent As Boolean = False
#End Region

#Region "Dependency properties"

    ''' <summary>
    ''' Defaults to DBNull.Value, which OnAbteilungIdChanged maps to the selection value -1, the ID
    ''' of the placeholder row.
    ''' </summary>
    Public Shared AbteilungIdProperty As DependencyProperty =
                                   DependencyProperty.Register("AbteilungId",
                                                               GetType(Object),
                                                               GetType(AbteilungSelector),
                                                               New PropertyMetadata(DBNull.Value))
    Public Property AbteilungId As Object
        Get
            Return (GetValue(AbteilungIdProperty))
        End Get
        Set(ByVal value As Object)
            SetValue(AbteilungIdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to an empty string, and QueryAbteilungen loads nothing until HID is set.
    ''' </summary>
    Public Shared HIDProperty As DependencyProperty =
                                   DependencyProperty.Register("HID",
                                                               GetType(String),
                                                               GetType(AbteilungSelector),
                                                               New PropertyMetadata(String.Empty))
    Public Property HID As String
        Get
            Return (GetValue(HIDProperty))
        End Get
        Set(ByVal value As String)
            SetValue(HIDProperty, value)
        End Set
    End Property

#End Region

#Region "Events"

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub AbteilungSelector_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Try
            Dim regionmanageer As TORRANORRegionManager = TORRANORRegionManager.FindRegionManager(Me)
            If regionmanageer IsNot Nothing Then
                m_AppSpace = regionmanageer.AppSpace
                m_ds = regionmanageer.AppSpace.UnityContainer.Resolve(Of XMLStructure.ISHDataSource)()

                Dim propertyDescriptor As System.ComponentModel.DependencyPropertyDescriptor

                propertyDescriptor = DependencyPropertyDescriptor.FromProperty(AbteilungSelector.AbteilungIdProperty, GetType(AbteilungSelector))
                If (propertyDescriptor IsNot Nothing) Then
                    ' Removing before adding keeps a second Loaded event, for example after the
                    ' control re-enters the tree, from registering the handler twice.
                    propertyDescriptor.RemoveValueChanged(Me, AddressOf OnAbteilungIdChanged)
                    propertyDescriptor.AddValueChanged(Me, AddressOf OnAbteilungIdChanged)
                End If
                propertyDescriptor = DependencyPropertyDescriptor.FromProperty(AbteilungSelector.HIDProperty, GetType(AbteilungSelector))
                If (propertyDescriptor IsNot Nothing) Then
                    propertyDescriptor.RemoveValueChanged(Me, AddressOf OnHIDChanged)
                    propertyDescriptor.AddValueChanged(Me, AddressOf OnHIDChanged)
                End If

                ' HID is handled first so the items exist before the current AbteilungId is
                ' selected among them.
                Me.OnHIDChanged(Me, System.EventArgs.Empty)
                Me.OnAbteilungIdChanged(Me, System.EventArgs.Empty)
            Else
                ' Thrown only to reach the catch below, which logs it; the control then stays
                ' without a data source or items.
                Throw New InvalidOperationException("Der Bereichsmanager konnte nicht gefunden werden.")
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(AbteilungSelector), "AbteilungSelector_Loaded", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Releases the subscriptions made in Loaded; Loaded adds them again if the control is loaded
    ''' once more.
    ''' </summary>
    Private Sub AbteilungSelector_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        Dim propertyDescriptor As System.ComponentModel.DependencyPropertyDescriptor
        propertyDescriptor = DependencyPropertyDescriptor.FromProperty(AbteilungSelector.AbteilungIdProperty, GetType(AbteilungSelector))
        If (propertyDescriptor IsNot Nothing) Then propertyDescriptor.RemoveValueChanged(Me, AddressOf OnAbteilungIdChanged)
        propertyDescriptor = DependencyPropertyDescriptor.FromProperty(AbteilungSelector.HIDProperty, GetType(AbteilungSelector))
        If (propertyDescriptor IsNot Nothing) Then propertyDescriptor.RemoveValueChanged(Me, AddressOf OnHIDChanged)
    End Sub

    ''' <summary>
    ''' A value that is not Nothing, not DBNull and passes IsNumeric (such as 5 or "5") becomes the
    ''' selection; any other value selects -1. The flag is reset after the catch, so an error still
    ''' clears it.
    ''' </summary>
    Public Sub OnAbteilungIdChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        m_SuppressChangedEvent = True
        Try
            If AbteilungId IsNot Nothing AndAlso
               Not IsDBNull(AbteilungId) AndAlso
               IsNumeric(AbteilungId) Then
                cmbAbteilung.SelectedValue = AbteilungId
            Else
                cmbAbteilung.SelectedValue = -1
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(AbteilungSelector), "Fehler beim Auswerten der Abteilung.", ex)
        End Try
        m_SuppressChangedEvent = False
    End Sub

    Public Sub OnHIDChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.QueryAbteilungen()
    End Sub

    ''' <summary>
    ''' Reloads the items only for a non-empty HID whose RKVID is non-empty and differs from the
    ''' last one; on any error the old items remain and the error is logged.
    ''' </summary>
    Private Sub QueryAbteilungen()
        Try
            If HID = String.Empty Then
                Return
            End If

            Dim rkvid As String = DataElements.SelectRKVIDByHID(m_ds, New HID(Me.HID), True, "")
            If rkvid = String.Empty OrElse m_RKVID = rkvid Then
                Return
            End If

            If rkvid.Length > 10 Then
                rkvid = rkvid.Substring(0, 10)
            End If
            m_RKVID = rkvid

            Dim tbl As DataTable = FMBelegungLayer.GetAbteilungenByRKVId(m_ds, rkvid)
            ' DISPLAY joins NAME_LANG, with "<BR>" replaced by a space, and NAME_KURZ in
            ' parentheses: "Innere<BR>Medizin" and "INN" give "Innere Medizin (INN)".
            tbl.Columns.Add("DISPLAY")
            tbl.Columns.Add("SORT")
            For Each r As DataRow In tbl.Rows
                r("DISPLAY") = r("NAME_LANG").ToString.Replace("<BR>", " ") & " (" & r("NAME_KURZ") & ")"
                ' Real rows get "zz" and the placeholder "aa", so the view sorted by SORT then
                ' DISPLAY lists the placeholder first and the rest alphabetically.
                r("SORT") = "zz"
            Next

            Dim row As DataRow = tbl.NewRow
            ' ID -1 matches the value OnAbteilungIdChanged selects for an empty AbteilungId.
            row("ID") = -1
            row("DISPLAY") = "Bitte wählen..."
            row("SORT") = "aa"
            tbl.Rows.Add(row)

            tbl.AcceptChanges()
            ' Empty row filter; the SORT key places the placeholder first.
            cmbAbteilung.ItemsSource = New DataView(tbl, "", "SORT, DISPLAY", DataViewRowState.CurrentRows)
        Catch ex As Exception
            LogHandler.LogError(GetType(AbteilungSelector), "Fehler beim Abfragen der Abteilungen.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only user-driven changes reach the write-back; choosing the placeholder writes its value,
    ''' not DBNull.
    ''' </summary>
    Private Sub cmbAbteilung_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not m_SuppressChangedEvent Then
            Try
                AbteilungIdProperty.SetPropertyValue(Me, cmbAbteilung.SelectedValue)
            Catch ex As Exception
                LogHandler.LogError(GetType(AbteilungSelector), "Fehler beim Auswählen der Abteilung.", ex)
            End Try
        End If
    End Sub

#End Region

End Class
