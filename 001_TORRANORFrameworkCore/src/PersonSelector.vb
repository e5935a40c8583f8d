Imports System.Windows
Imports System.Windows.Controls
Imports ISH

''' <summary>
''' Eingabefeld für Personen: zeigt die Namen der gewählten Personalnummern und öffnet die
''' Personenauswahl des Hosts.
''' </summary>
Public Class PersonSelector
    Inherits UserControl

    Private m_PNR As String = String.Empty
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
    ''' The chosen personnel numbers, separated by semicolons.
    ''' </summary>
    Public Property PersonsPNR As String
        Get
            Return m_PNR
        End Get
        Set(value As String)
            m_PNR = If(value, String.Empty)
            m_NameBox.Text = PersonsName
        End Set
    End Property

    ''' <summary>
    ''' The names of the chosen persons, separated by semicolons; an unknown number stands as it is.
    ''' </summary>
    Public ReadOnly Property PersonsName As String
        Get
            Dim names As New List(Of String)
            For Each pnr In m_PNR.Split(";"c)
                If pnr <> String.Empty Then
                    Dim name = BLL.FMCommon.GetIdentFromPNR(XMLStructure.XMLProject.ActiveProject.GetDataSource("DRARALIO_SQLServer"), pnr)
                    names.Add(If(name <> String.Empty, name, pnr))
                End If
            Next
            Return String.Join("; ", names)
        End Get
    End Property

    Private Sub OnSelect(sender As Object, e As RoutedEventArgs)
        Dim selector As New ISH.BLL.Persons.PersonSelector(m_PNR, PersonsCount, XMLStructure.XMLProject.ActiveProject.GetDataSource("DRARALIO_SQLServer"),
                                                           ISH.BLL.Persons.PersonSelector.FormContent.Ressource, ISH.BLL.Persons.PersonSelector.FormInitialState.Search,
                                                           ISH.BLL.Persons.PersonSelector.ExternalActions.None, Nothing)
        If selector.ShowSelector(Nothing) = System.Windows.Forms.DialogResult.OK Then
            PersonsPNR = If(PersonsRemoveSemiOnSingle AndAlso PersonsCount = 1, selector.PNRs.TrimEnd(";"c), selector.PNRs)
        End If
    End Sub

End Class
