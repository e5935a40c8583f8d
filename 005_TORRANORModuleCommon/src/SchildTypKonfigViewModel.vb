' Manages sign types and their per-year configuration rows, keeping both tables bound to the view
' and saving each row change to the data source as it happens. Loading the type table selects its
' first row, and through SelectedSchildType that loads the type's configuration rows, so the
' selection decides which configuration is shown. Before a configuration row is saved, the code
' checks whether costs for that type and year were already billed; if so, the user must confirm
' and the billed amounts are updated first. Commands open dialogs to add a new type or a new
' year's configuration.
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Commands

Public Class SchildTypKonfigViewModel
    Inherits ViewModelBase

    Private m_SchildTypen As DataTable
    Public Property SchildTypen() As DataTable
        Get
            Return m_SchildTypen
        End Get
        Set(ByVal value As DataTable)
            m_SchildTypen = value
            OnPropertyChanged("SchildTypen")

            ' Assigning a non-empty table selects the first row of its default view, which in turn
            ' loads that type's configuration; an empty or Nothing table leaves the previous
            ' selection untouched.
            If Not m_SchildTypen Is Nothing AndAlso m_SchildTypen.Rows.Count > 0 Then
                Me.SelectedSchildType = m_SchildTypen.DefaultView(0)
            End If
        End Set
    End Property

    Private m_SchildTypeConfig As DataTable
    Public Property SchildTypeConfig() As DataTable
        Get
            Return m_SchildTypeConfig
        End Get
        Set(ByVal value As DataTable)
            m_SchildTypeConfig = value
            OnPropertyChanged("SchildTypeConfig")

        End Set
    End Property

    Private m_SelectedSchildType As DataRowView
    Public Property SelectedSchildType() As DataRowView
        Get
            Return m_SelectedSchildType
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedSchildType = value
            OnPropertyChanged("SelectedSchildType")
            ' Every assignment, even of the same row, reloads the configuration for the selected
            ' type.
            SelectedSchildTypeChanged(m_SelectedSchildType)
        End Set
    End Property

    Public Sub New(ByVal ds As ISHDataSource)
        m_ds = ds

        LoadSchildTypen()
    End Sub

    Public Sub LoadSchildTypen()
        SchildTypen = DBLayerSchilder.SelectSchilderTypen(m_ds)

        AddHandler SchildTypen.RowChanged, AddressOf OnSchildTypRowChaned
    End Sub

    Public Sub NewSchildType()
        Dim dlg As dNewSchildType
        Dim row As DataRow

        Try
            dlg = New dNewSchildType()
            If (dlg.ShowDialog = DialogResult.OK) Then
                ' A type is only inserted when no type of that name exists yet; a duplicate name
                ' just leads to the existing one being selected below.
                If DBLayerSchilder.SelectSchilderTypen(m_ds, dlg.SchildType).Rows.Count = 0 Then
                    DBLayerSchilder.InsertSchildType(m_ds, dlg.SchildType, True)
                End If
            End If
            ' The list is reloaded even when the dialog is cancelled, and the loop below then
            ' looks for the dialog's name, selecting the matching row if one exists.
            Me.LoadSchildTypen()
            If (Not Me.SchildTypen Is Nothing) Then
                For Each row In Me.SchildTypen.Rows
                    If row("NAME") = dlg.SchildType Then
                        Me.SelectedSchildType = row.Table.DefaultView(SchildTypen.Rows.IndexOf(row))
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation)
        Finally
            If dlg IsNot Nothing Then dlg.Dispose()
        End Try
    End Sub

    Public Sub LoadSchildTypeConfig(ByVal schildTypeId As Integer)
        SchildTypeConfig = DBLayerSchilder.SelectSchildTypKonfig(m_ds, schildTypeId)
        AddHandler SchildTypeConfig.RowChanged, AddressOf OnSchildTypeConfigRowChaned
    End Sub

    Public Sub SelectedSchildTypeChanged(ByVal selectedSchildType As DataRowView)
        Try
            If Not selectedSchildType Is Nothing Then
                LoadSchildTypeConfig(selectedSchildType.Row("ID"))
            End If
        Catch ex As Exception
            ' If loading fails, the configuration is cleared so the view no longer shows rows of
            ' the previous type before the error is reported.
            SchildTypeConfig = Nothing
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation)

        End Try
    End Sub

    Private Sub OnSchildTypeConfigRowChaned(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        ' Runs for every row action of the configuration table, including the Add raised by
        ' OnNewSchildTypeConfig. The row is saved unless costs for its type and year are already
        ' billed and the user answers No; on Yes, billed amounts are first updated to the row's
        ' KOSTEN.
        Dim save As Boolean = False

        If IsKostenReadOnly(e.Row("SCHILDTYPID"), e.Row("JAHR")) Then
            If MsgBox("Es wurden bereits Schilder mit dieser Konfiguration verrechnet!" & vbNewLine & "Möchten Sie dennoch vortfahren und die bestehenden Verrechnungen updaten?", MsgBoxStyle.YesNo, "Kosten ändern ...") = MsgBoxResult.Yes Then
                DBLayerSchilder.UpdateVerrechnungKosten(m_ds, e.Row("KOSTEN"), e.Row("SCHILDTYPID"), e.Row("JAHR"))
                save = True
            End If
        Else
            save = True
        End If

        If save Then DBLayerSchilder.SaveSchildConfig(m_ds, e.Row)
    End Sub

    Private Sub OnSchildTypRowChaned(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        ' Saves on every row action of the type table, with no check on the action.
        DBLayerSchilder.SaveSchildTyp(Me.m_ds, e.Row)
    End Sub

    Private m_CommandNewSchildType As New DelegateCommand(Of Object)(AddressOf OnNewSchildType, AddressOf OnCanNewSchildType)
    Public ReadOnly Property CommandNewSchildType() As DelegateCommand(Of Object)
        Get
            Return m_CommandNewSchildType
        End Get
    End Property

    Private Sub OnNewSchildType(ByVal param As Object)
        Me.NewSchildType()
    End Sub

    Private Function OnCanNewSchildType(ByVal param As Object) As Boolean
        Return True
    End Function

    Private m_CommandNewSchildTypeConfig As New DelegateCommand(Of Object)(AddressOf OnNewSchildTypeConfig, AddressOf OnCanNewSchildTypeConfig)
    Public ReadOnly Property CommandNewSchildTypeConfig() As DelegateCommand(Of Object)
        Get
            Return m_CommandNewSchildTypeConfig
        End Get
    End Property

    Private Sub OnNewSchildTypeConfig(ByVal param As Object)
        Dim dlg As dNewSchildTypConfig
        Dim config As DataTable
        Dim row As DataRow

        ' Does nothing while no configuration is loaded, e.g. before any type is selected or after
        ' a load failed.
        If Not Me.SchildTypeConfig Is Nothing Then
            dlg = New dNewSchildTypConfig()
            ' Default year is the current one, or one past the highest JAHR already shown; e.g.
            ' rows for 2021 and 2022 propose 2023. If Compute throws, the current year is kept.
            dlg.Year = Now.Year
            If (Not Me.SchildTypeConfig Is Nothing AndAlso Me.SchildTypeConfig.Rows.Count > 0) Then
                Try
                    dlg.Year = Me.SchildTypeConfig.Compute("Max(jahr)", "") + 1
                Catch ex As Exception

                End Try
            End If
            If (dlg.ShowDialog = DialogResult.OK) Then
                ' Checks the data source for a configuration of the selected type in the chosen
                ' year; a Nothing result or any returned row counts as already existing.
                config = DBLayerSchilder.SelectSchildTypKonfig(m_ds, Me.SelectedSchildType.Row("ID"), dlg.Year)
                Dim b As Boolean = False

                If (Not config Is Nothing) Then
                    If config.Rows.Count = 0 Then
                        Dim all_null As Boolean = True
                        Dim last_row As DataRow

                        row = Me.SchildTypeConfig.NewRow()
                        row("SchildTypID") = Me.SelectedSchildType.Row("ID")
                        row("JAHR") = dlg.Year
                        ' Reloads all years of the type and copies KOSTEN and the invoice-number
                        ' formula from the last returned row; with no earlier rows, cost 0 and the
                        ' formula "{NR} / {JAHR}" are used.
                        config = DBLayerSchilder.SelectSchildTypKonfig(m_ds, Me.SelectedSchildType.Row("ID"))
                        If Not config Is Nothing Then
                            If config.Rows.Count > 0 Then
                                last_row = config.Rows(config.Rows.Count - 1)
                                row("KOSTEN") = last_row("KOSTEN")
                                row("RECHNUNGSNRFORMEL") = last_row("RECHNUNGSNRFORMEL")
                                all_null = False
                            End If
                        End If

                        If all_null Then
                            row("KOSTEN") = 0
                            row("RECHNUNGSNRFORMEL") = "{NR} / {JAHR}"
                        End If

                        ' Adding the row raises RowChanged, so OnSchildTypeConfigRowChaned saves
                        ' it to the data source.
                        Me.SchildTypeConfig.Rows.Add(row)
                        OnPropertyChanged("SchildTypeConfig")
                    Else
                        b = True
                    End If
                Else
                    b = True
                End If


                If b Then
                    MsgBox("Es existiert bereits eine Konfiguration mit diesen Angaben!", MsgBoxStyle.Information, "Schildtypkonfiguration")
                End If
            End If
            dlg.Dispose()
        End If
    End Sub

    Private Function OnCanNewSchildTypeConfig(ByVal param As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns True when the check throws, so an error asks before saving.
    ''' </summary>
    Public Function IsKostenReadOnly(ByVal schildTyp As Integer, ByVal year As Integer) As Boolean
        Dim bValue As Boolean

        Try
            bValue = DBLayerSchilder.IsSchildTypConfigUsed(m_ds, schildTyp, year)
        Catch ex As Exception
            bValue = True

        End Try

        Return bValue
    End Function

    Public Function CanDeleteSchildTyp(ByVal schildTyp As Integer) As Boolean
        Dim bValue As Boolean

        Try
            ' Returns False when the usage check throws, since bValue keeps its default, so
            ' deletion is then refused.
            bValue = Not DBLayerSchilder.IsSchildTypUsed(m_ds, schildTyp)
        Catch ex As Exception

        End Try

        Return bValue
    End Function

    Public Sub DeleteSchildTypConfig(ByVal typId As Integer, ByVal year As Integer)
        DBLayerSchilder.DeleteSchildTypConfig(m_ds, typId, year)
    End Sub

    Public Sub DeleteSchildTyp(ByVal Id As Integer)
        DBLayerSchilder.DeleteSchildTyp(m_ds, Id)
    End Sub

    Public Sub SelectSchildTyp(ByVal id As Integer)
        Dim row As DataRowView
        Try
            If Not Me.SchildTypen Is Nothing Then
                ' All rows are scanned and the last one with a matching ID wins; no match leaves
                ' the selection as it was, and any error is swallowed.
                For Each row In Me.SchildTypen.DefaultView
                    If (row("ID") = id) Then
                        Me.SelectedSchildType = row
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
