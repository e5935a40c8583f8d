' Backs a WPF dialog for editing Bestatter records and their prices per grave type. The
' code-behind forwards button clicks and new grid rows to EditBestatterViewModel. Init reads
' Bestatter rows, price rows and grave types through DBLayer, then gives each Bestatter one
' GrabPreis per grave type. AddPreise builds the same price list for a row the grid creates, and
' Save passes the whole list back to DBLayer. The grave-type table is Shared, so Init must run
' before AddPreise can produce any entries.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core
Imports ISH

Public Class EditBestatter
    Inherits DialogUIPart

    Private Sub Save_Click(sender As Object, e As RoutedEventArgs)
        Dim model As EditBestatterViewModel = ViewModel
        model.Save()
    End Sub

    Private Sub Abbrechen_Click(sender As Object, e As RoutedEventArgs)
        OnCancel(sender, e)
    End Sub

    Private Sub DataGrid_AddingNewItem(sender As Object, e As AddingNewItemEventArgs)
        DirectCast(ViewModel, EditBestatterViewModel).AddPreise(e.NewItem)
    End Sub

    ''' <summary>
    ''' InitializingNewItem supplies the freshly created row, which AddPreise then fills with one
    ''' empty price per grave type.
    ''' </summary>
    Private Sub DataGrid_InitNewItem(sender As Object, e As InitializingNewItemEventArgs)
        DirectCast(ViewModel, EditBestatterViewModel).AddPreise(e.NewItem)
    End Sub
End Class

Public Class EditBestatterViewModel

    Implements INotifyPropertyChanged

    Public ds As ISH.XMLStructure.ISHDataSource
    Public Property Bestatters As New List(Of Bestatter)
    ''' <summary>
    ''' Shared, so every view model instance reads the table from the last Init. Before that it is
    ''' an empty table, and AddPreise adds nothing.
    ''' </summary>
    Private Shared m_GrabArten As New DataTable

    ''' <summary>
    ''' If a failure happens before Bestatters is reassigned, the old list stays. A later failure
    ''' leaves a partly filled list. Either way PropertyChanged still fires so bindings refresh.
    ''' </summary>
    Public Sub Init()
        Try
            Dim bestatterTabelle = DBLayer.GetBestatter(ds)

            Dim BestatterPreise = DBLayer.GetBestatterPreise(ds)
            m_GrabArten = DBLayer.GetGrabArten(ds)

            Bestatters = New List(Of Bestatter)

            For Each item In bestatterTabelle.Rows
                Dim aktuellerBestatter As New Bestatter

                aktuellerBestatter.ID = CInt(item("ID").ToString)
                aktuellerBestatter.Name = item("Ansprechpartner").ToString
                aktuellerBestatter.Firmenname = item("Firmenname").ToString
                aktuellerBestatter.PLZ = item("PLZ").ToString
                aktuellerBestatter.Strasse = item("Strasse").ToString
                aktuellerBestatter.Ort = item("Ort").ToString
                aktuellerBestatter.MWSTNr = item("MWSTNr").ToString
                aktuellerBestatter.IsNew = False

                ' For each grave type, this looks for the price row that matches both that grave
                ' type and this Bestatter. If none matches, FirstOrDefault gives Nothing, ?. stops
                ' there, and Preis stays empty. Example: Bestatter 3 has prices for grave types 1
                ' and 2, and the types are 1, 2 and 5; Preise then holds three entries, and type 5
                ' has no price.
                aktuellerBestatter.Preise = m_GrabArten.AsEnumerable.ToList.ConvertAll(Of GrabPreis)(Function(grabart As DataRow)
                                                                                                         Return New GrabPreis With {
                                                                                                             .GrabArtID = grabart("lookupid"),
                                                                                                             .Name = grabart("value"),
                                                                                                             .Preis = (From preis As DataRow In BestatterPreise.AsEnumerable
                                                                                                                       Where preis("grabart") = grabart("lookupid") AndAlso preis("bestatter") = aktuellerBestatter.ID).FirstOrDefault?("Preis")
                                                                                                         }
                                                                                                     End Function)

                Bestatters.Add(aktuellerBestatter)
            Next
        Catch ex As Exception
            LogHandler.ShowError(GetType(EditBestatterViewModel), $"Fehler beim Laden der Bestatter: {ex}", ex)
        End Try
        OnPropertyChanged("Bestatters")
    End Sub

    Public Class Bestatter
        Public Property ID As Integer
        Public Property Name As String
        Public Property Firmenname As String
        Public Property PLZ As String
        Public Property Strasse As String
        Public Property Ort As String
        Public Property MWSTNr As String

        ''' <summary>
        ''' Init sets this to False for rows read from the database; rows created any other way keep
        ''' True.
        ''' </summary>
        Public Property IsNew As Boolean = True
        Public Property Preise As New List(Of GrabPreis)
    End Class

    Public Class GrabPreis
        ''' <summary>
        ''' Nullable, so a grave type without a stored price stays blank rather than 0.
        ''' </summary>
        Public Property Preis As Double?
        Public Property GrabArtID As Integer
        Public Property Name As String
    End Class

    Public Sub AddPreise(bestatter As Bestatter)
        Try
            ' Replaces any existing prices. Errors here are only logged, not shown to the user.
            bestatter.Preise = New List(Of GrabPreis)

            For Each GrabArt In m_GrabArten.Rows
                bestatter.Preise.Add(New GrabPreis With {.GrabArtID = CInt(GrabArt("lookupid")), .Name = CStr(GrabArt("value"))})
            Next
        Catch ex As Exception
            LogHandler.LogError(GetType(EditBestatterViewModel), $"Fehler beim Anlegen eines Bestatters: {ex}", ex)
        End Try
    End Sub

    Public Sub Save()
        Try
            ' Passes the complete list; the confirmation appears only if saving throws no
            ' exception.
            DBLayer.SaveBestatter(ds, Bestatters)
            MessageBox.Show("Die Änderungen wurden gespeichert.", "Speichern erfolgreich", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            LogHandler.ShowError(GetType(EditBestatterViewModel), $"Fehler beim Speichern: {ex}", ex)
        End Try
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Name must match the bound property name exactly, for example "Bestatters", or the view won't
    ''' refresh.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

End Class
