' Loads the change history of the selected element and prepares it for display. QueryDataHistory
' reads history rows for the element's type table and for PIDX through DBLayer, turns PIDX state
' codes into text and merges both tables. It then swaps field names for display names and appends
' resolved names to person-number values. The rows are published newest first as DataHistory, and
' OnCommandExecuted decides when this reload happens.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.DocumentObjects
Imports TORRANOR.Framework.Core.Events
Imports ISH
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity

Public Class DataHistoryViewModel
    Inherits ViewModelBase

#Region "Member"
    ''' <summary>
    ''' Nothing when no element is selected, its type is not registered, or no history rows exist.
    ''' </summary>
    Private m_DataHistory As DataView
#End Region

#Region "Properties"
    Public ReadOnly Property DataHistory As DataView
        Get
            Return m_DataHistory
        End Get
    End Property
#End Region

    Public Sub New(container As IUnityContainer, appSpace As ApplicationSpace, eventaggregator As IEventAggregator, ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
    End Sub

    Protected Overrides Sub OnCommandExecuted(e As TORRANOR.Framework.Core.Events.CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)

        ' Besides View and Edit, any executed command reloads the history as long as an element is
        ' selected.
        If e.Command.Name = "TORRANOR_Object_Edit" OrElse e.Command.Name = "TORRANOR_Object_View" OrElse m_SelectedElement IsNot Nothing Then
            QueryDataHistory()
        End If
    End Sub

    Private Sub QueryDataHistory()
        Try
            If m_SelectedElement IsNot Nothing Then
                Dim histdata As DataTable = Nothing

                If m_AppSpace.ObjectTypes.ContainsKey(m_SelectedElement.TypeId) Then
                    Dim ot As ObjectType = m_AppSpace.ObjectTypes(m_SelectedElement.TypeId)
                    histdata = DBLayer.QueryDataHistory(m_ds, m_SelectedElement.GUID, m_AppSpace.ObjectTypes(m_SelectedElement.TypeId).TableName)

                    'PIDX
                    Dim histdataPIDX As DataTable = DBLayer.QueryDataHistory(m_ds, m_SelectedElement.GUID, "PIDX")
                    If Not histdataPIDX Is Nothing AndAlso histdataPIDX.Rows.Count > 0 Then
                        For Each item In histdataPIDX.Rows
                            ' Only [state] rows, in any letter case, are translated: 10, 20 and 30
                            ' become Aktiv, Inaktiv and Gelöscht, while other codes and DBNull
                            ' stay unchanged. For example, old 10 and new 30 read Aktiv and
                            ' Gelöscht.
                            If item("Feldname").ToString.ToLower = "[state]" Then
                                If Not IsDBNull(item("Alter Wert")) Then
                                    If item("Alter Wert") = 10 Then
                                        item("Alter Wert") = "Aktiv"
                                    ElseIf item("Alter Wert") = 20 Then
                                        item("Alter Wert") = "Inaktiv"
                                    ElseIf item("Alter Wert") = 30 Then
                                        item("Alter Wert") = "Gelöscht"
                                    End If
                                End If
                                If Not IsDBNull(item("Neuer Wert")) Then
                                    If item("Neuer Wert") = 10 Then
                                        item("Neuer Wert") = "Aktiv"
                                    ElseIf item("Neuer Wert") = 20 Then
                                        item("Neuer Wert") = "Inaktiv"
                                    ElseIf item("Neuer Wert") = 30 Then
                                        item("Neuer Wert") = "Gelöscht"
                                    End If
                                End If
                            End If
                        Next

                        ' Commits the text replacements before the merge. The merge needs histdata
                        ' from the type table; if that is Nothing, the exception ends in the catch
                        ' below.
                        histdataPIDX.AcceptChanges()
                        histdata.Merge(histdataPIDX)
                    End If

                    Dim toPersNumConverter As New PNRNameConverter
                    If Not histdata Is Nothing Then
                        For Each row In histdata.Rows
                            ' Brackets are stripped so the bare name can be looked up, for example
                            ' [Anwender] becomes Anwender.
                            Dim fieldname As String = row.Item("Feldname").ToString.TrimStart("[").TrimEnd("]")
                            ' Names the type does not define, including PIDX-only fields, keep
                            ' their bracketed form.
                            If Not ot.Field(fieldname) Is Nothing Then
                                row("Feldname") = ot.Field(fieldname).DisplayName
                            End If
                            ' Matching uses the stripped name, so it still works after Feldname
                            ' was replaced by a display name.
                            Select Case fieldname.ToLower
                                Case "anwender", "anwender_pnr"
                                    Dim oldVal As String = CStr(toPersNumConverter.Convert(row.Item("Alter Wert").ToString, GetType(String), ", ", System.Globalization.CultureInfo.CurrentCulture))
                                    Dim newVal As String = CStr(toPersNumConverter.Convert(row.Item("Neuer Wert").ToString, GetType(String), ", ", System.Globalization.CultureInfo.CurrentCulture))

                                    ' Shows the converted text followed by the original stored
                                    ' value in parentheses.
                                    row.Item("Alter Wert") = oldVal & " (" & row.Item("Alter Wert").ToString & ")"
                                    row.Item("Neuer Wert") = newVal & " (" & row.Item("Neuer Wert").ToString & ")"
                            End Select
                        Next
                    End If
                End If

                ' Non-empty history is shown sorted by UpdateDate descending, newest first,
                ' limited to current rows.
                If Not histdata Is Nothing AndAlso histdata.Rows.Count > 0 Then
                    'Reihenfolge umkehren
                    m_DataHistory = New DataView(histdata, String.Empty, "UpdateDate desc", DataViewRowState.CurrentRows)
                Else
                    m_DataHistory = Nothing
                End If
            Else
                m_DataHistory = Nothing
            End If
            OnPropertyChanged("DataHistory")
        Catch ex As Exception
            ' On error the user sees a message, and DataHistory is not re-announced.
            LogHandler.ShowError(GetType(DataHistoryViewModel), "Fehler beim Laden der Historie!", ex)
        End Try

    End Sub
End Class
