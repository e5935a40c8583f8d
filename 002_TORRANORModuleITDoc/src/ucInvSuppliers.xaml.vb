' Keeps the warranty fields of an inventory entry consistent. Changing the purchase date, the
' warranty length or its unit recomputes the warranty end date, and that change then shows a label
' when the end date is already past. Separately, the cost box marks a column error on the bound
' row while its text is not numeric.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core


Public Class ucInvSuppliers
    ' Hier werden die Informationen zur einem Inventar-Lieferanten Eingetragen.

    Private Sub dpGarantieEnde_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs) Handles dpGarantieEnde.SelectedDateChanged

        If Me.dpGarantieEnde.SelectedDate.HasValue Then
            ' The comparison uses the current time, so an end date of today at 00:00 already
            ' counts as passed.
            If dpGarantieEnde.SelectedDate.Value < Now Then
                Me.lblGarantie.Visibility = Windows.Visibility.Visible
            Else
                Me.lblGarantie.Visibility = Windows.Visibility.Hidden
            End If
        Else
            Me.lblGarantie.Visibility = Windows.Visibility.Hidden
        End If

    End Sub


    Private Sub dpAnschaffung_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs) Handles dpAnschaffung.SelectedDateChanged
        ' All three input handlers share SetEndDate, so the end date follows whichever input
        ' changed last.
        SetEndDate()
    End Sub

    Private Sub txtGarantieZeit_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtGarantieZeit.TextChanged
        SetEndDate()
    End Sub

    Private Sub cbGarantiefrist_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbGarantiefrist.SelectionChanged
        SetEndDate()
    End Sub

    Private Sub SetEndDate()
        Try
            If dpAnschaffung.SelectedDate.HasValue AndAlso IsNumeric(txtGarantieZeit.Text) Then
                ' Only "J" adds years and "M" adds months, so a purchase date plus text "2" with
                ' "J" gives two years later. Any other unit leaves the end date untouched, and a
                ' failed conversion is swallowed by the Catch.
                If cbGarantiefrist.SelectedValue = "J" Then
                    ' Setting SelectedDate raises dpGarantieEnde_SelectedDateChanged, which
                    ' refreshes the label.
                    dpGarantieEnde.SelectedDate = dpAnschaffung.SelectedDate.Value.AddYears(txtGarantieZeit.Text)
                ElseIf cbGarantiefrist.SelectedValue = "M" Then
                    dpGarantieEnde.SelectedDate = dpAnschaffung.SelectedDate.Value.AddMonths(txtGarantieZeit.Text)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtKosten_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtKosten.TextChanged
        If DataContext IsNot Nothing Then
            Dim row As DataRowView = Nothing
            ' The DataContext may be a DataRowView or a wrapper exposing one; anything else skips
            ' validation.
            If TypeOf DataContext Is DataRowView Then
                row = TryCast(DataContext, DataRowView)
            ElseIf TypeOf DataContext Is DataRowViewWrapper Then
                row = DirectCast(DataContext, DataRowViewWrapper).Row
            End If
            If row IsNot Nothing Then
                Dim tb As TextBox = DirectCast(sender, TextBox)
                If Not IsNumeric(tb.Text) Then
                    row.Row.SetColumnError("AnschaffKosten", "Geben Sie bitte eine Zahl ein.")
                Else
                    ' An empty message clears the error that was set earlier.
                    row.Row.SetColumnError("AnschaffKosten", "")
                End If
            End If
        End If
    End Sub
End Class
