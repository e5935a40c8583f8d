' Edits the yearly counts of deaths held in a table loaded from the database. The constructor
' builds a list of 300 years, each as a 1 January date from 1900 on. It removes every year that
' already has a row and binds the rest to the year combo box, preselecting the current year or
' else the next one. Adding a count appends a row to the shared table and drops that year from the
' list, so a year cannot be picked twice. Saving writes the grid's table back, reloads it and
' disables Save until the next edit.
Imports ISH.XMLStructure
Imports ISH.BLL
Imports System.Text.RegularExpressions

Public Class EditTodesfaelle
    Public Property m_ds As ISHDataSource
    Private m_dt As DataTable
    Public Property Jahre As List(Of Date)
    Public Sub New(ds As ISHDataSource)

        ' Years 1900 through 2199, so the combo offers one entry per year.
        Jahre = Enumerable.Range(1900, 300).ToList().ConvertAll(Function(y As Integer) New Date(y, 1, 1))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_ds = ds
        m_dt = DBLayer.GetTodesfaelle(m_ds)

        For Each row As DataRow In m_dt.Rows
            ' The lambda compares each listed date with this row's "Jahr" value, so stored years
            ' are not offered again.
            Jahre.RemoveAll(Function(d) d = row("Jahr"))
        Next

        cmbJahr.DataSource = Jahre

        ' If the current year already has a row, it is no longer in the list, and the next year is
        ' preselected instead.
        If cmbJahr.Items.Contains(New Date(Date.Now.Year, 1, 1)) Then
            cmbJahr.SelectedItem = New Date(Date.Now.Year, 1, 1)
        Else
            cmbJahr.SelectedItem = New Date(Date.Now.Year + 1, 1, 1)
        End If

        ' Only the year part of each date is shown.
        cmbJahr.FormatString = "yyyy"

        LoadStruktur()
        dgTodesfaelleListe.DataSource = m_dt
        cmdSave.Enabled = False
    End Sub

    Private Sub LoadStruktur()
        FMCommon.AddTextboxColumnToDG(dgTodesfaelleListe, "ID", "ID", "ID", 10, 30, DataGridViewAutoSizeColumnsMode.None, True, False, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
        ' CellValidating checks only the column named "Anzahl", so renaming it here would turn
        ' that check off.
        FMCommon.AddTextboxColumnToDG(dgTodesfaelleListe, "Anzahl", "Anzahl", "Anzahl", 10, 60, DataGridViewAutoSizeColumnsMode.None, False, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
        FMCommon.AddTextboxColumnToDG(dgTodesfaelleListe, "Jahr", "Jahr", "Jahr", 10, 120, DataGridViewAutoSizeColumnsMode.None, True, True, "yyyy", DataGridViewContentAlignment.MiddleLeft, Nothing)
    End Sub

    Private Sub btSaveTodesJahr_Click(sender As Object, e As EventArgs) Handles cmdSave.Click

        Try
            ' The grid is bound to m_dt, so this saves both added rows and edited counts;
            ' reloading then replaces the table with the stored state.
            DBLayer.SaveTodesfaelle(m_ds, CType(dgTodesfaelleListe.DataSource, DataTable))
            m_dt = DBLayer.GetTodesfaelle(m_ds)
            dgTodesfaelleListe.DataSource = m_dt
            MsgBox("Die Änderungen wurden gespeichert.", MsgBoxStyle.Information)
            cmdSave.Enabled = False
        Catch ex As Exception
            ' Errors are logged and shown; Save stays enabled so the user can try again.
            ISH.LogHandler.LogError(GetType(EditTodesfaelle), $"Fehler beim Speichern: {ex}", ex)
            MsgBox("Die Änderungen konnten nicht gespeichert werden.", MsgBoxStyle.Critical, "Todesfälle bearbeiten")
        End Try

    End Sub

    Private Sub btAddTodesfaelle_Click(sender As Object, e As EventArgs) Handles btAddTodesfaelle.Click

        If tbAnzahl.TextLength > 0 AndAlso cmbJahr.SelectedIndex >= 0 Then
            If Regex.IsMatch(tbAnzahl.Text, "^[0-9 ]+$") Then
                ' Values follow the column order ID, count, year; a new row has no ID yet. The
                ' count stays text, and the pattern allows digits and spaces, so "1 2" passes.
                m_dt.Rows.Add(DBNull.Value, tbAnzahl.Text, cmbJahr.SelectedItem)
                Dim idx As Integer = cmbJahr.SelectedIndex
                Jahre.RemoveAll(Function(d As Date) d = cmbJahr.SelectedItem)
                ' Setting DataSource to Nothing first makes the combo pick up the shortened list.
                ' The old index is then reused and clamped to the last item, so the year after the
                ' removed one becomes selected.
                cmbJahr.DataSource = Nothing
                cmbJahr.DataSource = Jahre
                cmbJahr.SelectedIndex = Math.Min(idx, cmbJahr.Items.Count - 1)
                cmbJahr.Refresh()
                cmdSave.Enabled = True
            Else
                MsgBox("Bei der Anzahl sind nur Zahlen erlaubt.", MsgBoxStyle.Exclamation, "Todesfälle bearbeiten")
            End If
        Else
            MsgBox("Die Eingabe war nicht korrekt.", MsgBoxStyle.Exclamation, "Todesfälle bearbeiten")
        End If

    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub dgTodesfaelleListe_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles dgTodesfaelleListe.CellValidating

        Try
            Dim dgCell As DataGridViewCell = dgTodesfaelleListe.Rows(e.RowIndex).Cells(e.ColumnIndex)
            If dgCell.OwningColumn.Name <> "Anzahl" Then Return

            If Regex.IsMatch(CStr(e.FormattedValue), "^[0-9 ]+$") Then
                cmdSave.Enabled = True
            Else
                MsgBox("Die Eingabe war nicht korrekt.", MsgBoxStyle.Exclamation, "Todesfälle bearbeiten")
                ' Cancelling keeps the user in the cell until the value passes the pattern.
                e.Cancel = True
            End If

        Catch ex As Exception
            ' Errors here are only logged; the edit is neither cancelled nor marked for saving.
            ISH.LogHandler.LogError(GetType(EditTodesfaelle), $"Fehler beim Ändern der Spalte Anzahl: {ex}", ex)
        End Try

    End Sub
End Class
