' A WPF user control that keeps a combo box of cost centres (Kostenstellen) in step with the
' bindable KstId property, in both directions. On its first Loaded it chooses a data source in
' this order: the region manager's container, then the ds property, then the active project's
' default data source. It then fills the combo from that data source, limited to the current
' user's organisation, and wires both directions of synchronisation. OnKstIdChanged pushes KstId
' into the combo while m_RejectEvents is set, so the combo's resulting SelectionChanged is not
' written back. Unloaded releases only the value-changed subscription, and a later Loaded restores
' it without rebuilding anything.
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Windows.Markup
Imports ISH
Imports ISH.BLL
Imports ISH.BLL.BaseFilteredComboBox
Imports Microsoft.Practices.Unity

Public Class KostenstellenSelector

#Region "Members"
    ''' <summary>
    ''' m_RejectEvents is True only while OnKstIdChanged is setting the combo, which stops that
    ''' programmatic selection from being copied back into KstId.
    ''' </summary>
    Private m_RejectEvents As Boolean
    ''' <summary>
    ''' m_IsLoaded splits the first Loaded, which does the full setup, from later Loaded events,
    ''' which only re-subscribe and resynchronise.
    ''' </summary>
    Private m_IsLoaded As Boolean
    Private m_ds As ISH.XMLStructure.ISHDataSource
#End Region

#Region "Constructor"
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie alle Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub


#End Region

#Region "Dependency Properties"
    ''' <summary>
    ''' The default of DBNull.Value means an unset cost centre reads as DBNull; the sync code treats
    ''' it the same as Nothing.
    ''' </summary>
    Public Shared KstIdProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("KstId",
                                                                                                                  GetType(Object),
                                                                                                                  GetType(KostenstellenSelector),
                                                                                                                  New PropertyMetadata(DBNull.Value))

    Public Property KstId() As Object
        Get
            Return Me.GetValue(KostenstellenSelector.KstIdProperty)
        End Get
        Set(ByVal value As Object)
            Me.SetValue(KostenstellenSelector.KstIdProperty, value)
        End Set
    End Property

#End Region


#Region "Public Dependency Properties"


    ''' <summary>
    ''' ds is an optional, externally supplied data source. It is read only on the first Loaded, and
    ''' only when no region manager is found.
    ''' </summary>
    Public Shared dsProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("ds",
                                                                                                               GetType(ISH.XMLStructure.ISHDataSource),
                                                                                                               GetType(KostenstellenSelector))
    Public Property ds() As ISH.XMLStructure.ISHDataSource
        Get
            Return DirectCast(Me.GetValue(KostenstellenSelector.dsProperty),
                              ISH.XMLStructure.ISHDataSource)
        End Get
        Set(ByVal value As ISH.XMLStructure.ISHDataSource)
            Me.SetValue(KostenstellenSelector.dsProperty, value)
        End Set
    End Property
#End Region

#Region "Private Methods"
    Private Sub KostenstellenSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            If m_IsLoaded Then
                ' Re-entering the visual tree: the value-changed handler released at Unloaded is
                ' attached again and the combo is brought up to date.
                Dim reProp As System.ComponentModel.DependencyPropertyDescriptor = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(KstIdProperty, GetType(KostenstellenSelector))
                If reProp IsNot Nothing Then
                    reProp.RemoveValueChanged(Me, New EventHandler(AddressOf OnKstIdChanged))
                    reProp.AddValueChanged(Me, New EventHandler(AddressOf OnKstIdChanged))
                End If
                Me.OnKstIdChanged(Me, EventArgs.Empty)
                ' The data source, the item list and the combo's SelectionChanged handler from the
                ' first load stay in place, so nothing else is redone.
                Exit Sub
            End If
            m_IsLoaded = True

            ' The region manager takes precedence over the ds property, which in turn takes
            ' precedence over the active project's default data source.
            Dim reg As TORRANORRegionManager = TORRANORRegionManager.FindRegionManager(Me)
            If reg IsNot Nothing Then
                m_ds = reg.AppSpace.UnityContainer.Resolve(Of ISH.XMLStructure.ISHDataSource)()
            Else
                If ds IsNot Nothing Then
                    m_ds = ds
                Else
                    m_ds = ISH.XMLStructure.XMLProject.ActiveProject.DefaultDataSource
                End If
            End If

            Dim depProp As System.ComponentModel.DependencyPropertyDescriptor = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(Me.KstIdProperty, GetType(KostenstellenSelector))
            If depProp IsNot Nothing Then
                depProp.AddValueChanged(Me, New EventHandler(AddressOf OnKstIdChanged))
            End If

            ' The first sync runs before the combo's SelectionChanged handler is attached, so this
            ' initial selection cannot write back into KstId.
            Me.OnKstIdChanged(Me, EventArgs.Empty)


            ' This handler is added only once, because this code runs only on the first Loaded.
            AddHandler cmbKostenstellen.SelectionChanged, AddressOf OnKostenstellenComboSelectionChanged

            ' The list is built only when a plug-in manager instance exists; otherwise the combo
            ' has no items.
            If ISH.PlugInLib.PlugInManager.Instance IsNot Nothing Then
                Dim sec As Secure.Interface.ISecurityProvider = ISH.PlugInLib.PlugInManager.Instance.SecurityProvider
                ' The list is limited to the current user's organisation, taken from the security
                ' provider.
                Dim dt As DataTable = FMKostenLayer.SelectKostenstellenList(m_ds, sec, sec.CurrentUser.Organisation, False, String.Empty)

                ' The display text comes from a configurable DataColumn expression. The default
                ' joins NAME and ID as "NAME (ID)", so NAME "Werk" with ID "10" shows as "Werk
                ' (10)".
                Dim expr As String = PropertyService.Get(Of String)("RKVView.Kostmanagement.NameExpression", "NAME + ' (' + ID + ')'")
                dt.Columns.Add("KOSTNAME", GetType(String), expr)

                Me.cmbKostenstellen.ItemsSource = dt.DefaultView
            End If

        Catch ex As Exception
            LogHandler.LogError(GetType(KostenstellenSelector),
                                "KostenstellenSelector_Loaded",
                                ex)
        End Try
    End Sub

    Private Sub KostenstellenSelector_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        Try
            ' Only the value-changed subscription is released here, because the descriptor holds a
            ' reference to the control while it is attached; m_IsLoaded stays True, so the next
            ' Loaded takes the short path.
            Dim depProp As System.ComponentModel.DependencyPropertyDescriptor = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(KstIdProperty, GetType(KostenstellenSelector))
            If depProp IsNot Nothing Then
                depProp.RemoveValueChanged(Me, New EventHandler(AddressOf OnKstIdChanged))
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(KostenstellenSelector),
                                "KostenstellenSelector_Unloaded",
                                ex)
        End Try
    End Sub
#End Region

#Region "Private Event Handlers"
    Public Sub OnKstIdChanged(sender As Object, e As EventArgs)
        Try
            ' The flag covers the SelectionChanged that the combo raises synchronously while its
            ' SelectedValue is being set.
            m_RejectEvents = True

            ' Both Nothing and DBNull clear the selection.
            If (KstId IsNot Nothing AndAlso Not IsDBNull(KstId)) Then
                Me.cmbKostenstellen.SelectedValue = KstId
            Else
                Me.cmbKostenstellen.SelectedValue = Nothing
            End If

            m_RejectEvents = False

        Catch ex As Exception
            LogHandler.ShowError(GetType(KostenstellenSelector),
                                 $"Fehler beim auswerten der Kostenstelle. ({ex.Message})",
                                 ex)
        End Try
    End Sub

    Private Sub OnKostenstellenComboSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' A selection set by OnKstIdChanged is ignored here, which prevents a
        ' KstId-to-combo-to-KstId loop.
        If m_RejectEvents Then Exit Sub

        ' The values are compared as strings, and Nothing and DBNull both become empty. An Integer
        ' 5 and a selected "5" therefore count as equal and cause no write, and clearing an
        ' already empty KstId writes nothing.
        Dim currentValue As String = If(KstId IsNot Nothing AndAlso Not IsDBNull(KstId), KstId.ToString, String.Empty)
        Dim newValue As String = If(Me.cmbKostenstellen.SelectedValue IsNot Nothing AndAlso Not IsDBNull(Me.cmbKostenstellen.SelectedValue), Me.cmbKostenstellen.SelectedValue.ToString, String.Empty)

        If currentValue <> newValue Then
            WPFBindingExtensions.SetPropertyValue(KstIdProperty,
                                                  Me,
                                                  Me.cmbKostenstellen.SelectedValue)
        End If
    End Sub

#End Region

    Private Sub cmdClearKostenstelle_Click(sender As Object, e As RoutedEventArgs) Handles cmdClearKostenstelle.Click
        Try
            If MsgBox("Wollen Sie die Kostenstellenzuweisung wirklich löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Kostenstellenzuweisung löschen...") = MsgBoxResult.Yes Then
                ' Clearing goes through the combo: the resulting SelectionChanged, raised while
                ' m_RejectEvents is False, writes the empty selection into KstId.
                Me.cmbKostenstellen.SelectedValue = Nothing
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(KostenstellenSelector), "Fehler beim löschen der Kostenstellenzuweisung.", ex)
        End Try
    End Sub


End Class
