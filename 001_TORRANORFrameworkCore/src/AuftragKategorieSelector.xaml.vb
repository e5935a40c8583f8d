' A WPF user control that shows and edits the Bereich, Oberkategorie and Unterkategorie IDs of an
' order as one readable text line. At load it finds a data source, either from the region
' manager's Unity container or from the active project's default data source. It then attaches
' OnBereichIDChanged to all three ID properties, so any change rebuilds the text through name
' lookups on that data source. The select button passes the current IDs to a dialog and writes the
' dialog's result back into the properties. The clear button writes Nothing into all three
' properties.
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Windows.Markup
Imports ISH
Imports ISH.BLL
Imports ISH.BLL.BaseFilteredComboBox
Imports Microsoft.Practices.Unity

Public Class AuftragKategorieSelector

    ''' <summary>
    ''' All three IDs are registered as Object with DBNull.Value as default, so a bound database
    ''' column can be passed through unchanged and an unset ID reads as DBNull rather than Nothing.
    ''' </summary>
    Shared Sub New()
        BereichIDProperty = DependencyProperty.Register("BereichID", GetType(Object), GetType(AuftragKategorieSelector), New PropertyMetadata(DBNull.Value))
        OberKategorieIDProperty = DependencyProperty.Register("OberKategorieID", GetType(Object), GetType(AuftragKategorieSelector), New PropertyMetadata(DBNull.Value))
        UnterKategorieIDProperty = DependencyProperty.Register("UnterKategorieID", GetType(Object), GetType(AuftragKategorieSelector), New PropertyMetadata(DBNull.Value))
    End Sub

#Region "Members"
    ''' <summary>
    ''' m_ds is the data source for every name lookup in OnBereichIDChanged; it stays Nothing until
    ''' Loaded finds one.
    ''' </summary>
    Private m_ds As ISH.XMLStructure.ISHDataSource
    ''' <summary>
    ''' m_Container holds either the region manager's container or, in the fallback case, a new
    ''' container holding only m_ds.
    ''' </summary>
    Private m_Container As Unity.IUnityContainer
#End Region

#Region "Constructor"
    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub

#End Region

#Region "Properties"

    Public Shared Property BereichIDProperty As System.Windows.DependencyProperty

    ''' <summary>
    ''' Bindings set the dependency property directly and skip this wrapper, so reactions to a new
    ''' value belong in OnBereichIDChanged and not in the setter.
    ''' </summary>
    Public Property BereichID As Object
        Get
            Return GetValue(BereichIDProperty)
        End Get
        Set(value As Object)
            SetValue(BereichIDProperty, value)
        End Set
    End Property

    Public Shared Property OberKategorieIDProperty As System.Windows.DependencyProperty

    Public Property OberKategorieID As Object
        Get
            Return GetValue(OberKategorieIDProperty)
        End Get
        Set(value As Object)
            SetValue(OberKategorieIDProperty, value)

        End Set
    End Property

    Public Shared Property UnterKategorieIDProperty As System.Windows.DependencyProperty

    Public Property UnterKategorieID As Object
        Get
            Return GetValue(UnterKategorieIDProperty)
        End Get
        Set(value As Object)
            SetValue(UnterKategorieIDProperty, value)
        End Set
    End Property

#End Region

#Region "Private Methods"
    Private Sub AuftragKategorieSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' The region manager's container is tried first; the active project's default data
            ' source is used only when no region manager is found above this control.
            Dim reg As TORRANORRegionManager = TORRANORRegionManager.FindRegionManager(Me)
            If reg IsNot Nothing Then
                m_Container = reg.AppSpace.UnityContainer
                m_ds = reg.AppSpace.UnityContainer.Resolve(Of ISH.XMLStructure.ISHDataSource)()
            Else
                ' The null-conditional access leaves m_ds Nothing when there is no active project,
                ' and then no fallback container is built.
                m_ds = ISH.XMLStructure.XMLProject.ActiveProject?.DefaultDataSource
                If m_ds IsNot Nothing Then
                    m_Container = New Unity.UnityContainer
                    m_Container.RegisterInstance(Of ISH.XMLStructure.ISHDataSource)(m_ds)
                End If
            End If

            ' Without a data source no handler is attached and the text is never filled.
            If m_ds IsNot Nothing Then
                Dim depProp As System.ComponentModel.DependencyPropertyDescriptor = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(Me.BereichIDProperty, GetType(AuftragKategorieSelector))
                If depProp IsNot Nothing Then
                    ' Removing before adding keeps a repeated Loaded from stacking subscriptions;
                    ' a freshly created delegate removes the old one because delegates compare
                    ' equal by target and method.
                    depProp.RemoveValueChanged(Me, New EventHandler(AddressOf OnBereichIDChanged))
                    depProp.AddValueChanged(Me, New EventHandler(AddressOf OnBereichIDChanged))
                End If

                ' The same refresh handler is attached to all three properties, because the text
                ' combines all three names.
                depProp = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(Me.OberKategorieIDProperty, GetType(AuftragKategorieSelector))
                If depProp IsNot Nothing Then
                    depProp.RemoveValueChanged(Me, New EventHandler(AddressOf OnBereichIDChanged))
                    depProp.AddValueChanged(Me, New EventHandler(AddressOf OnBereichIDChanged))
                End If

                depProp = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(Me.UnterKategorieIDProperty, GetType(AuftragKategorieSelector))
                If depProp IsNot Nothing Then
                    depProp.RemoveValueChanged(Me, New EventHandler(AddressOf OnBereichIDChanged))
                    depProp.AddValueChanged(Me, New EventHandler(AddressOf OnBereichIDChanged))
                End If

                ' This call fills the text from values that were already set before the control
                ' loaded.
                OnBereichIDChanged(Me, EventArgs.Empty)
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(AuftragKategorieSelector), "AuftragKategorieSelector_Loaded", ex)
        End Try
    End Sub

    Private Sub AuftragKategorieSelector_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        Try
            ' Loaded attaches the handlers again when the control returns.
            For Each prop As System.Windows.DependencyProperty In {BereichIDProperty, OberKategorieIDProperty, UnterKategorieIDProperty}
                ' Releasing these subscriptions matters because the descriptor keeps a reference
                ' to the control while a value-changed handler is attached.
                Dim depProp As System.ComponentModel.DependencyPropertyDescriptor = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(prop, GetType(AuftragKategorieSelector))
                If depProp IsNot Nothing Then
                    depProp.RemoveValueChanged(Me, New EventHandler(AddressOf OnBereichIDChanged))
                End If
            Next
        Catch ex As Exception
            LogHandler.LogError(GetType(AuftragKategorieSelector), "AuftragKategorieSelector_Unloaded", ex)
        End Try
    End Sub
#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' Each ID is looked up only when it parses as an integer, and the names found are joined in
    ''' the fixed order Bereich, Oberkategorie, Unterkategorie.
    ''' </summary>
    Public Sub OnBereichIDChanged(sender As Object, e As EventArgs)
        Try
            Dim oberKategorieName As String = Nothing
            Dim unterKategorieName As String = Nothing
            Dim bereichName As String = Nothing

            ' DBNull is tested first because converting it to String throws. Nothing, as written
            ' by the clear button, converts to Nothing and fails TryParse, so its name stays
            ' Nothing; "7" would be looked up, and "abc" would not.
            If Not IsDBNull(OberKategorieID) Then
                Dim id As String = OberKategorieID
                Dim checkid As Integer = 0
                If Integer.TryParse(id, checkid) Then
                    oberKategorieName = FMAuftragsverwaltung.GetKategorieName(m_ds, OberKategorieID)
                End If
            End If


            If Not IsDBNull(UnterKategorieID) Then
                Dim id As String = UnterKategorieID
                Dim checkid As Integer = 0
                If Integer.TryParse(id, checkid) Then
                    unterKategorieName = FMAuftragsverwaltung.GetKategorieName(m_ds, UnterKategorieID)
                End If
            End If

            If Not IsDBNull(BereichID) Then
                Dim id As String = BereichID
                Dim checkid As Integer = 0
                If Integer.TryParse(id, checkid) Then
                    ' Only the "name" column of the first row returned for the Bereich is used.
                    bereichName = FMAuftragsverwaltung.GetBereich(m_ds, BereichID).Rows(0)("name")
                End If
            End If

            Dim parts() As String = {bereichName, oberKategorieName, unterKategorieName}
            ' Only the parts that FMCommon.IsSomething accepts are joined, so " - " appears only
            ' between kept names. For example, a Bereich "X" and an Unterkategorie "Z" with no
            ' Oberkategorie give "X - Z".
            Dim filteredParts As IEnumerable(Of String) = parts.Where(Function(part) FMCommon.IsSomething(part))
            Dim fullText As String = String.Join(" - ", filteredParts)

            Me.txtKategorie.Text = fullText

        Catch ex As Exception
            ' A failed lookup is shown to the user inside the text field itself instead of being
            ' logged.
            Me.txtKategorie.Text = $"Fehler beim auswerten des Bereichs. ({ex.Message})"
        End Try
    End Sub


    Private Sub cmdSelectKategorie_Click(sender As Object, e As RoutedEventArgs) Handles cmdSelectKategorie.Click
        Try
            ' Each ID becomes an Integer? for the dialog. DBNull.ToString is an empty string and
            ' fails the parse, so DBNull becomes Nothing, while a stored "12" becomes 12.
            Dim bereichIdValue As Integer?
            bereichIdValue = Nothing
            Dim intValue As Integer
            If BereichID IsNot Nothing AndAlso Integer.TryParse(BereichID.ToString, intValue) Then
                bereichIdValue = intValue
            End If

            Dim oberkategorieIdValue As Integer?
            oberkategorieIdValue = Nothing
            If OberKategorieID IsNot Nothing AndAlso Integer.TryParse(OberKategorieID.ToString, intValue) Then
                oberkategorieIdValue = intValue
            End If

            Dim unterkategorieIdValue As Integer?
            unterkategorieIdValue = Nothing
            If UnterKategorieID IsNot Nothing AndAlso Integer.TryParse(UnterKategorieID.ToString, intValue) Then
                unterkategorieIdValue = intValue
            End If

            ' The dialog of the same name in ISH.BLL receives the current IDs as its starting
            ' selection.
            Dim dlg As New ISH.BLL.AuftragKategorieSelector(bereichIdValue, oberkategorieIdValue, unterkategorieIdValue)

            ' ShowDialog returns a Boolean?, so only an explicit True copies the three IDs back; a
            ' cancelled or closed dialog leaves them unchanged.
            If dlg.ShowDialog = True Then
                WPFBindingExtensions.SetPropertyValue(BereichIDProperty, Me, dlg.BereichID)
                WPFBindingExtensions.SetPropertyValue(OberKategorieIDProperty, Me, dlg.OberkategorieID)
                WPFBindingExtensions.SetPropertyValue(UnterKategorieIDProperty, Me, dlg.UnterkategorieID)
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(AuftragKategorieSelector), "Fehler beim auswählen der Kategorie.", ex)
        End Try
    End Sub

    Private Sub cmdClearKategorie_Click(sender As Object, e As RoutedEventArgs) Handles cmdClearKategorie.Click
        Try
            If MsgBox("Wollen Sie die Kategoriezuweisung wirklich löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Kategoriezuweisung löschen...") = MsgBoxResult.Yes Then
                ' Nothing is written rather than DBNull.Value. Both OnBereichIDChanged and
                ' cmdSelectKategorie_Click treat Nothing as no ID, because it fails their integer
                ' parse.
                WPFBindingExtensions.SetPropertyValue(BereichIDProperty, Me, Nothing)
                WPFBindingExtensions.SetPropertyValue(OberKategorieIDProperty, Me, Nothing)
                WPFBindingExtensions.SetPropertyValue(UnterKategorieIDProperty, Me, Nothing)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(AuftragKategorieSelector), "Fehler beim löschen der Kategoriezuweisung.", ex)
        End Try
    End Sub

#End Region

End Class
