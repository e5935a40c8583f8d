' Builds readable grave-location text from semicolon-separated keys made of dash-separated parts.
' The first part is looked up with FMLiegenschaftsLayer.GetLiegDaten against
' BestattungModule.m_ds, and the third part picks the layout: 2 for tree and place, 1 for area,
' column and row, 3 for area and grave. Flags kept across the loop make sure the list names a
' single place; conflicting entries return "Mehrere zugewiesene Plätze". Each valid entry
' overwrites ReturnString, so the last one wins.
Imports System.Windows.Data
Imports System.Globalization
Imports ISH.BLL
Imports TORRANOR.Framework.Core.ModuleLayers.Best


Public Class GrabConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim ReturnString As String = ""
        If Not IsDBNull(value) AndAlso value <> String.Empty Then
            ' These flags record which kind of place earlier entries named; BaumNr keeps the tree
            ' number so that several places under the same tree are accepted.
            Dim BaumGrabPlatzID As Boolean = False
            Dim BereichReiheSpalteID As Boolean = False
            Dim GrabID As Boolean = False
            Dim BaumNr As Integer = 0
            Dim WertListe() As String = value.ToString.Split(";")
            For Each Wert As String In WertListe
                ' An entry shorter than 18 characters is returned as it stands, unless a later
                ' entry replaces it.
                If Wert.Length >= 18 Then
                    Dim TeilString() As String = Wert.Split("-")
                    Dim GrabtextBew As String = ""
                    Dim GrabDaten As String
                    ' The lookup runs before the area is checked, so entries with an unknown area
                    ' still make the call.
                    GrabDaten = FMLiegenschaftsLayer.GetLiegDaten(BestattungModule.m_ds, TeilString(0), False, False)
                    Dim AreaID As Integer
                    ' A non-numeric third part skips the entry and leaves ReturnString unchanged.
                    If Integer.TryParse(TeilString(2), AreaID) Then
                        If AreaID = 2 Then
                            ' AndAlso binds tighter than OrElse, so a tree entry conflicts with
                            ' any area or grave entry, or with an earlier tree of a different
                            ' number; the string part is compared with BaumNr as a number.
                            If BereichReiheSpalteID OrElse GrabID OrElse BaumGrabPlatzID AndAlso BaumNr <> TeilString(3) Then
                                Return "Mehrere zugewiesene Plätze"
                            Else
                                ' A further place under the same tree yields only "Baum n", with
                                ' no place number.
                                If BaumGrabPlatzID AndAlso BaumNr = TeilString(3) Then
                                    GrabtextBew = "Baum " & CInt(TeilString(3))
                                Else
                                    BaumGrabPlatzID = True
                                    BaumNr = TeilString(3)
                                    GrabtextBew &= "Baum " & CInt(TeilString(3)) & " - "
                                    GrabtextBew &= "Platz " & CInt(TeilString(4))
                                End If
                            End If
                        ElseIf AreaID = 1 Then
                            ' Area-kind and grave-kind entries reject any earlier entry, including
                            ' one of the same kind.
                            If BaumGrabPlatzID OrElse BereichReiheSpalteID OrElse GrabID Then
                                Return "Mehrere zugewiesene Plätze"
                            End If
                            BereichReiheSpalteID = True
                            GrabtextBew &= "Bereich " & CInt(TeilString(1)) & " - "
                            GrabtextBew &= "Spalte " & CInt(TeilString(3)) & " - "

                            ' A non-numeric row part such as "012AB" gives "Reihe 12 - " plus
                            ' DBlayerBest.GetPlatzText("AB").
                            If Not IsNumeric(TeilString(4)) Then
                                GrabtextBew &= "Reihe " & CInt(Left(TeilString(4), 3)) & " - "
                                GrabtextBew &= DBlayerBest.GetPlatzText(Right(TeilString(4), 2))
                            Else
                                GrabtextBew &= "Reihe " & CInt(TeilString(4))
                            End If
                        ElseIf AreaID = 3 Then
                            If BaumGrabPlatzID OrElse BereichReiheSpalteID OrElse GrabID Then
                                Return "Mehrere zugewiesene Plätze"
                            End If
                            GrabID = True
                            GrabtextBew &= "Bereich " & CInt(TeilString(1)) & " - "
                            GrabtextBew &= "Grab " & CInt(TeilString(3))
                        End If
                        ' An unrecognised area number leaves GrabtextBew empty, so the text ends
                        ' in " - ".
                        ReturnString = GrabDaten & " - " & GrabtextBew
                    End If
                Else
                    ReturnString = Wert
                End If
            Next
            Return ReturnString
        End If
        ' DBNull, Nothing or empty input gives an empty string.
        Return String.Empty
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
