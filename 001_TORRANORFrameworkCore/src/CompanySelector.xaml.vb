' A WPF control that shows a company assignment as one line of text: the company, optionally
' followed by a contact and a mailbox entry. It also lets the user pick that assignment in a
' dialog or clear it. On load it gets a data source, either from the Unity container of the region
' manager found for the control or from the active project's default data source. It then
' subscribes OnCompanyIdChanged to value changes of all three id properties and runs it once.
' Values chosen in the dialog or cleared are written back to the id properties, and
' OnCompanyIdChanged then rebuilds the text.
Imports System.Data
Imports System.ComponentModel
Imports System.Windows
Imports Microsoft.Practices.Unity
Imports ISH
Imports ISH.BLL
Imports ISH.XMLStructure

''' <summary>
''' Interaction logic for CompanySelector.xaml
''' </summary>
Partial Public Class CompanySelector
    ''' <summary>
    ''' Data source for every lookup in OnCompanyIdChanged. If Loaded finds none, it stays Nothing,
    ''' no change handlers are attached and the text box is never filled.
    ''' </summary>
    Private m_ds As ISHDataSource
    ''' <summary>
    ''' Container the data source came from, or a new container holding only that data source when
    ''' it came from the project.
    ''' </summary>
    Private m_Container As IUnityContainer
#Region "Properties"
    ''' <summary>
    ''' Firmennummer
    ''' </summary>
    Public Property CompanyId() As Object
        Get
            Return GetValue(CompanyIdProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(CompanyIdProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Eigenschaft Dependency für <see cref="CompanyId"/>
    ''' </summary>
    Public Shared CompanyIdProperty As DependencyProperty = DependencyProperty.Register("CompanyId",
                                                                                GetType(Object),
                                                                                GetType(CompanySelector),
                                                                                New PropertyMetadata(DBNull.Value))
    ''' <summary>
    ''' Ansprechpartnernummer
    ''' </summary>
    Public Property ResposibleId() As Object
        Get
            Return GetValue(ResposibleIdProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(ResposibleIdProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Eigenschaft Dependency für <see cref="ResposibleId"/>
    ''' </summary>
    Public Shared ResposibleIdProperty As DependencyProperty = DependencyProperty.Register("ResposibleId",
                                                                                GetType(Object),
                                                                                GetType(CompanySelector),
                                                                                New PropertyMetadata(DBNull.Value))
    ''' <summary>
    ''' Postfachnummer
    ''' </summary>
    Public Property PostMailId() As Object
        Get
            Return GetValue(PostMailIdProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(PostMailIdProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Eigenschaft Dependency für <see cref="PostMailId"/>
    ''' </summary>
    Public Shared PostMailIdProperty As DependencyProperty = DependencyProperty.Register("PostMailId",
                                                                                GetType(Object),
                                                                                GetType(CompanySelector),
                                                                                New PropertyMetadata(DBNull.Value))
    ''' <summary>
    ''' Filter der verfügbaren Gewerke
    ''' </summary>
    Public Property GewerkFilter() As String
        Get
            Return CStr(GetValue(GewerkFilterProperty))
        End Get
        Set(ByVal value As String)
            SetValue(GewerkFilterProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Eigenschaft Dependency für <see cref="GewerkFilter"/>
    ''' </summary>
    Public Shared GewerkFilterProperty As DependencyProperty = DependencyProperty.Register("GewerkFilter",
                                                                                GetType(String),
                                                                                GetType(CompanySelector),
                                                                                New PropertyMetadata(String.Empty))
    ''' <summary>
    ''' Gibt an ob die "PNR" verwendert werden soll.
    ''' </summary>
    Public Property UsePNR() As Boolean
        Get
            Return CBool(GetValue(UsePNRProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(UsePNRProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Eigenschaft Dependency für <see cref="UsePNR"/>
    ''' </summary>
    Public Shared UsePNRProperty As DependencyProperty = DependencyProperty.Register("UsePNR",
                                                                                GetType(Boolean),
                                                                                GetType(CompanySelector),
                                                                                New PropertyMetadata(False))
#End Region

    ''' <summary>
    ''' Runs again each time the control is loaded into the tree, so the handler setup below must
    ''' tolerate repetition.
    ''' </summary>
    Private Sub CompanySelector_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            Dim RegionManager As TORRANORRegionManager = TORRANORRegionManager.FindRegionManager(Me)
            If RegionManager IsNot Nothing Then
                m_Container = RegionManager.AppSpace.UnityContainer
                m_ds = RegionManager.AppSpace.UnityContainer.Resolve(Of ISHDataSource)()
            Else
                ' The null-conditional yields Nothing when there is no active project, which
                ' leaves m_ds empty.
                m_ds = XMLProject.ActiveProject?.DefaultDataSource
                If m_ds IsNot Nothing Then
                    m_Container = New UnityContainer()
                    m_Container.RegisterInstance(Of ISHDataSource)(m_ds)
                End If
            End If
            ' Attaches handlers only when lookups are possible, then calls OnCompanyIdChanged once
            ' so values bound before load are shown immediately.
            If m_ds IsNot Nothing Then
                'Wenn ander Wert geändert werden soll den Handler setzen
                Dim PValue As DependencyPropertyDescriptor = DependencyPropertyDescriptor.FromProperty(CompanyIdProperty, GetType(CompanySelector))
                ' Removing before adding keeps a repeated Loaded from attaching the same handler
                ' twice; removing an absent handler does nothing.
                If PValue IsNot Nothing Then PValue.RemoveValueChanged(Me, AddressOf OnCompanyIdChanged)
                If PValue IsNot Nothing Then PValue.AddValueChanged(Me, AddressOf OnCompanyIdChanged)
                ' Contact and mailbox changes also rebuild the text, because it combines all three
                ' ids.
                PValue = DependencyPropertyDescriptor.FromProperty(ResposibleIdProperty, GetType(CompanySelector))
                If PValue IsNot Nothing Then PValue.RemoveValueChanged(Me, AddressOf OnCompanyIdChanged)
                If PValue IsNot Nothing Then PValue.AddValueChanged(Me, AddressOf OnCompanyIdChanged)
                PValue = DependencyPropertyDescriptor.FromProperty(PostMailIdProperty, GetType(CompanySelector))
                If PValue IsNot Nothing Then PValue.RemoveValueChanged(Me, AddressOf OnCompanyIdChanged)
                If PValue IsNot Nothing Then PValue.AddValueChanged(Me, AddressOf OnCompanyIdChanged)
                'Direkt auch eine ersten Wert setzen
                OnCompanyIdChanged(Me, EventArgs.Empty)
            End If
        Catch ex As Exception
            ' Failures are only logged, so the control simply stays without text.
            LogHandler.LogError(GetType(CompanySelector), "CompanySelector_Loaded", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the same handler from the same three properties that Loaded attached it to.
    ''' </summary>
    Private Sub CompanySelector_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
        Try
            For Each Prop As DependencyProperty In {CompanyIdProperty, ResposibleIdProperty, PostMailIdProperty}
                Dim PValue As DependencyPropertyDescriptor = DependencyPropertyDescriptor.FromProperty(Prop, GetType(CompanySelector))
                If PValue IsNot Nothing Then PValue.RemoveValueChanged(Me, AddressOf OnCompanyIdChanged)
            Next
        Catch ex As Exception
            LogHandler.LogError(GetType(CompanySelector), "CompanySelector_Unloaded", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the text as company, then " (contact)", then " (mailbox)". For example, company A,
    ''' contact B and mailbox C give "A (B) (C)". Any exception replaces the text with an error
    ''' message.
    ''' </summary>
    Public Sub OnCompanyIdChanged(sender As Object, e As EventArgs)
        Try
            If FMCommon.IsSomething(CompanyId) Then
                Dim FirmAdress As DataRow
                If UsePNR Then
                    ' CStr for a PNR, CInt otherwise. CInt throws on non-numeric text, which ends
                    ' in the error text below.
                    FirmAdress = FMFirmen.SelectFirmaByPNR(m_ds, CStr(CompanyId))
                Else
                    FirmAdress = FMFirmen.SelectFirma(m_ds, CInt(CompanyId))
                End If
                'Hole die Ansprechpartner aus der Datenbank 
                Dim AnsprechpartnerRow As DataRow = Nothing
                Dim PostfachRow As DataRow = Nothing
                ' Id only receives the TryParse result. The lookup converts the property again, so
                ' "12" looks up 12, while "abc" or empty text skips the lookup.
                Dim Id As Integer = 0
                If Not IsDBNull(ResposibleId) Then
                    Dim TestIdString As String = CStr(ResposibleId)
                    If Integer.TryParse(TestIdString, Id) Then
                        AnsprechpartnerRow = FMFirmen.GetAnsprechpartnerByAnsprechpartnerID(m_ds, CInt(ResposibleId))
                    End If
                End If
                If Not IsDBNull(PostMailId) Then
                    Dim TestIdString As String = CStr(PostMailId)
                    If Integer.TryParse(TestIdString, Id) Then
                        ' The mailbox id is resolved with the same contact lookup, so its row
                        ' supplies an "ansprechperson" column just like the contact's.
                        PostfachRow = FMFirmen.GetAnsprechpartnerByAnsprechpartnerID(m_ds, CInt(PostMailId))
                    End If
                End If
                If FirmAdress IsNot Nothing Then
                    Dim TextValue As String = FirmAdress.Item("Firma").ToString
                    If AnsprechpartnerRow IsNot Nothing Then
                        TextValue &= String.Format(" ({0})", AnsprechpartnerRow.Item("ansprechperson").ToString)
                    End If
                    If PostfachRow IsNot Nothing Then
                        TextValue &= String.Format(" ({0})", PostfachRow.Item("ansprechperson").ToString)
                    End If
                    txtCompany.Text = TextValue
                Else
                    ' Shows the unresolved id so a stale or wrong reference can be recognised.
                    txtCompany.Text = "Firma konnte nicht gefunden werden. (ID: " & CompanyId & ")"
                End If
            Else
                txtCompany.Text = ""
            End If
        Catch ex As Exception
            ' Errors are shown in the text box itself, not logged.
            txtCompany.Text = "Fehler beim auswerten der Firma. (" & ex.Message & ")"
        End Try
    End Sub

    ''' <summary>
    ''' Converts the current ids to nullable integers for the dialog. An id that is missing or not
    ''' numeric becomes an empty Nullable.
    ''' </summary>
    Private Sub cmdSelectCompany_Click(sender As Object, e As RoutedEventArgs) Handles cmdSelectCompany.Click
        Try
            'Lese die aktuelle FirmenId aus
            Dim CompanyIdForm As Integer = 0, ResposibleIdForm As Integer = 0, PostMailIdForm As Integer = 0
            ' CompanyId is handed to the dialog as its original object, so a PNR string also gets
            ' through.
            If CompanyId IsNot Nothing AndAlso Integer.TryParse(CompanyId.ToString, CompanyIdForm) Then
                Dim TmpCompanyId As New Nullable(Of Integer)(CompanyIdForm)
            End If
            ' DBNull.ToString is empty, so a default DBNull contact id fails TryParse and stays
            ' without a value.
            Dim TmpResposibleId As New Nullable(Of Integer)
            If ResposibleId IsNot Nothing AndAlso Integer.TryParse(ResposibleId.ToString, ResposibleIdForm) Then
                TmpResposibleId = New Nullable(Of Integer)(ResposibleIdForm)
            End If
            Dim TmpPostMailId As New Nullable(Of Integer)
            If PostMailId IsNot Nothing AndAlso Integer.TryParse(PostMailId.ToString, PostMailIdForm) Then
                TmpPostMailId = New Nullable(Of Integer)(PostMailIdForm)
            End If
            Dim CompanySel As New ISH.BLL.CompanySelector(CompanyId, TmpResposibleId, TmpPostMailId, GewerkFilter, UsePNR)
            ' Values are taken over only when the dialog is confirmed; on cancel all three ids
            ' stay as they were.
            If CompanySel.ShowDialog Then
                ' Written through WPFBindingExtensions.SetPropertyValue, not the CLR setters. The
                ' value change then reaches OnCompanyIdChanged through the attached handlers.
                WPFBindingExtensions.SetPropertyValue(CompanyIdProperty, Me, CompanySel.FirmaId)
                WPFBindingExtensions.SetPropertyValue(ResposibleIdProperty, Me, CompanySel.AnsprechpartnerId)
                WPFBindingExtensions.SetPropertyValue(PostMailIdProperty, Me, CompanySel.PostfachId)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(CompanySelector), "Fehler beim auswählen der Firma.", ex)
        End Try
    End Sub

    Private Sub cmdClearCompany_Click(sender As Object, e As RoutedEventArgs) Handles cmdClearCompany.Click
        Try
            ' The assignment is removed only after a Yes answer.
            If MsgBox("Wollen Sie die Firmenzuweisung wirklich löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Firmenzuweisung löschen...") = MsgBoxResult.Yes Then
                ' Cleared to Nothing, not to the DBNull.Value default.
                WPFBindingExtensions.SetPropertyValue(CompanyIdProperty, Me, Nothing)
                WPFBindingExtensions.SetPropertyValue(ResposibleIdProperty, Me, Nothing)
                WPFBindingExtensions.SetPropertyValue(PostMailIdProperty, Me, Nothing)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(CompanySelector), "Fehler beim löschen der Firmenzuweisung.", ex)
        End Try
    End Sub

End Class
