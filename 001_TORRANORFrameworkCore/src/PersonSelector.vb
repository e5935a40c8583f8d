Imports System.Windows
Imports System.Windows.Controls
Imports ISH

''' <summary>
''' Eingabefeld für Personen: zeigt die Namen der gewählten Personalnummern und öffnet die
''' Personenauswahl des Hosts.
''' </summary>
Public Class PersonSelector
    Inherits UserControl

    Private m_NameBox As New TextBox With {.IsReadOnly = True}

    Public Sub New()
        Dim panel As New DockPanel()
        Dim selectButton As New Button With {.Content = "...", .Width = 24}
        AddHandler selectButton.Click, AddressOf OnSelect
        DockPanel.SetDock(selectButton, Dock.Right)
        panel.Children.Add(selectButton)
        panel.Children.Add(m_NameBox)
        Content = panel
    End Sub

    ''' <summary>
    ''' How many persons may be chosen.
    ''' </summary>
    Public Property PersonsCount As Integer = 1

    ''' <summary>
    ''' Drops the trailing semicolon when a single person is chosen.
    ''' </summary>
    Public Property PersonsRemoveSemiOnSingle As Boolean

    ''' <summary>
    ''' The chosen personnel numbers, separated by semicolons; binds two-way by default.
    ''' </summary>
    Public Shared ReadOnly PersonsPNRProperty As DependencyProperty = DependencyProperty.Register("PersonsPNR", GetType(String), GetType(PersonSelector),
        New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnPersonsPNRChanged))

    Public Property PersonsPNR As String
        Get
            Return If(CStr(GetValue(PersonsPNRProperty)), String.Empty)
        End Get
        Set(value As String)
            SetValue(PersonsPNRProperty, value)
        End Set
    End Property

    Private Shared Sub OnPersonsPNRChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, PersonSelector).m_NameBox.Text = CType(d, PersonSelector).PersonsName
    End Sub

    ''' <summary>
    ''' The names of the chosen persons, separated by semicolons; an unknown number stands as it is.
    ''' </summary>
    Public ReadOnly Property PersonsName As String
        Get
            Dim names As New List(Of String)
            For Each pnr In PersonsPNR.Split(";"c)
                If pnr <> String.Empty Then
                    Dim name = BLL.FMCommon.GetIdentFromPNR(XMLStructure.XMLProject.ActiveProject.GetDataSource("DRARALIO_SQLServer"), pnr)
                    names.Add(If(name <> String.Empty, name, pnr))
                End If
            Next
            Return String.Join("; ", names)
        End Get
    End Property

    Private Sub OnSelect(sender As Object, e As RoutedEventArgs)
        Dim selector As New ISH.BLL.Persons.PersonSelector(PersonsPNR, PersonsCount, XMLStructure.XMLProject.ActiveProject.GetDataSource("DRARALIO_SQLServer"),
                                                           ISH.BLL.Persons.PersonSelector.FormContent.Ressource, ISH.BLL.Persons.PersonSelector.FormInitialState.Search,
                                                           ISH.BLL.Persons.PersonSelector.ExternalActions.None, Nothing)
        If selector.ShowSelector(Nothing) = System.Windows.Forms.DialogResult.OK Then
            PersonsPNR = If(PersonsRemoveSemiOnSingle AndAlso PersonsCount = 1, selector.PNRs.TrimEnd(";"c), selector.PNRs)
        End If
    End Sub

End Class
