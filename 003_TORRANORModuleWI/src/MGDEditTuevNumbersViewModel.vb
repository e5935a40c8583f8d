' View model for a grid of reserved TuevNumbers that can be added in bulk and deactivated or
' reactivated per row. The constructor registers three commands and loads the view from
' DBLayerMGD; the view pushes its selection into SelectedRows, whose setter re-evaluates the two
' guarded commands. Deactivate and reactivate write each selected row to the database and then set
' its DEACTIVATED column in place, while adding reloads the whole view. Every handler reports
' errors through ISH.LogHandler instead of throwing.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports ISH.XMLStructure
Imports System.Data

Public Class MGDEditTuevNumbersViewModel
    Inherits TORRANOR.Framework.Core.ViewModelBase


    Public Sub New(ByVal eventaggregator As IEventAggregator, ByVal appSpace As ApplicationSpace, ByVal container As IUnityContainer, ByVal ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        RegisterCommand("CommandAddTuevNumbers", AddressOf OnAddNumbers)
        RegisterCommand("CommandDeactivateNumbers", AddressOf OnDeactivateTuvNumbers, AddressOf OnCanDeactivateTuvNumbers)
        RegisterCommand("CommandReactivateNumbers", AddressOf OnReactivateTuvNumbers, AddressOf OnCanReactivateTuvNumbers)
        LoadTuevNumbers()
    End Sub

    Dim m_TuevNumbers As DataView
    Public ReadOnly Property TuevNumbers As DataView
        Get
            Return m_TuevNumbers

        End Get
    End Property

    Dim m_SelectedRows As System.Collections.IList
    Public Property SelectedRows As System.Collections.IList
        Get
            Return m_SelectedRows
        End Get
        Set(value As System.Collections.IList)
            m_SelectedRows = value
            OnPropertyChanged("SelectedRows")
            ' Re-evaluates the deactivate and reactivate guards, which depend only on these rows.
            RaiseCanExecuteChanged()
        End Set
    End Property


    Private Sub LoadTuevNumbers()
        Try
            ' A failed load keeps the previous view and raises no change notification.
            m_TuevNumbers = DBLayerMGD.SelectReservedTuevNumbers(m_ds, True, "").DefaultView
            OnPropertyChanged("TuevNumbers")
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MGDEditTuevNumbersViewModel), "Fehler beim laden der TÜV-Nummern.", ex)
        End Try
    End Sub

    Private Sub OnAddNumbers(param As Object)
        Try
            Dim dlg As New FTUEVInput
            If dlg.ShowDialog = True Then
                ' Line breaks, commas and semicolons all separate entries and empty pieces are
                ' dropped, e.g. "A1" CRLF "A2,,A3;" gives A1, A2, A3; spaces are kept, so "A1, A2"
                ' gives "A1" and " A2".
                Dim savedTuvNumbers As String() = dlg.TuevNumbers.Replace(vbCrLf, ";").Replace(",", ";").Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                If savedTuvNumbers.Length = 0 Then
                    MsgBox("Es wurden keine Daten bereitgestellt.", MsgBoxStyle.Exclamation)
                    Return
                End If

                ' An exception here keeps the numbers already inserted but skips the reload, so
                ' the grid does not show them.
                For Each number As String In savedTuvNumbers
                    DBLayerMGD.InsertReservedTuevNumber(m_ds, number, m_SelectedElement.HID.ToString)
                Next
                LoadTuevNumbers()
            End If

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MGDEditTuevNumbersViewModel), "Fehler beim anlegen der neuen Nummern.", ex)
        End Try
    End Sub

    Private Function OnCanDeactivateTuvNumbers(param As Object) As Boolean
        ' Enabled only when at least one row is selected and every selected row passes the check;
        ' any exception yields False.
        Try
            If Not m_SelectedRows Is Nothing AndAlso m_SelectedRows.Count > 0 Then
                For Each row As DataRowView In m_SelectedRows
                    ' AndAlso binds tighter than OrElse, so a row blocks deactivation when
                    ' USED_FROM is non-empty, or when DEACTIVATED is non-null and True.
                    If row("USED_FROM").ToString() <> String.Empty OrElse Not IsDBNull(row("DEACTIVATED")) AndAlso row("DEACTIVATED") = True Then
                        Return False
                    End If
                Next
            Else
                Return False
            End If

            Return True
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MGDEditTuevNumbersViewModel), "Fehler beim prüfen der Zeilen, ob diese deaktiviert werden können.", ex)
        End Try

        Return False
    End Function

    Private Sub OnDeactivateTuvNumbers(param As Object)
        Try
            For Each row As DataRowView In m_SelectedRows
                ' The database is written before the column is set, so an exception mid-loop
                ' leaves earlier rows changed in both places and later rows untouched.
                DBLayerMGD.ReDeactivateTuevNumber(m_ds, row("TUV_ID"), True)
                row("DEACTIVATED") = True
            Next
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MGDEditTuevNumbersViewModel), "Fehler beim deaktiviert der ausgewählten TÜV Nummern.", ex)
        End Try
    End Sub

    Private Function OnCanReactivateTuvNumbers(param As Object) As Boolean
        Try
            If Not m_SelectedRows Is Nothing AndAlso m_SelectedRows.Count > 0 Then
                For Each row As DataRowView In m_SelectedRows
                    ' Only rows whose DEACTIVATED is non-null and True allow reactivation; one
                    ' other row disables the command.
                    If IsDBNull(row("DEACTIVATED")) OrElse row("DEACTIVATED") = False Then
                        Return False
                    End If
                Next
            Else
                Return False
            End If

            Return True
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MGDEditTuevNumbersViewModel), "Fehler beim prüfen der Zeilen, ob diese reaktiviert werden können.", ex)
        End Try

        Return False
    End Function

    Private Sub OnReactivateTuvNumbers(param As Object)
        Try
            For Each row As DataRowView In m_SelectedRows
                ' Same order as deactivation: database first, then the column set to False.
                DBLayerMGD.ReDeactivateTuevNumber(m_ds, row("TUV_ID"), False)
                row("DEACTIVATED") = False
            Next
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MGDEditTuevNumbersViewModel), "Fehler beim reaktiviert der ausgewählten TÜV Nummern.", ex)
        End Try
    End Sub

End Class
