' Loads the alarm text for the element that a view or edit command targets, and exposes it for
' binding. When such a command runs outside a template region, the element's full row is read. Its
' ALARM_FILENAME value is passed as a parameter to look up TEXT in T_ALARMAN_TEXT. The result goes
' into AlarmText. Change notification is raised explicitly each time, because the property setter
' raises none.
Imports TORRANOR.Framework.Core.ApplicationSpace
Imports TORRANOR.Framework.Core.Events
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Unity

Public Class AlarmierungTextViewViewModel
    Inherits ViewModelBase
    Private _AlarmText As String
    Public Property AlarmText As String
        Get
            Return _AlarmText
        End Get
        Set(value As String)
            _AlarmText = value
        End Set
    End Property
    Public Sub New(eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

    End Sub


    Protected Overrides Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)
        ' Template regions ignore commands, so their text stays as it was.
        If Not IsTemplateRegion Then
            Try
                Select Case e.Command.Name
                    Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                        If TypeOf e.Param Is SingleEntryCommandParameter Then
                            Dim p As SingleEntryCommandParameter = CType(e.Param, SingleEntryCommandParameter)
                            Dim ElementRow As DataRow = DataElements.SelectFullElement(m_ds, p.PIDXEntry)
                            ' A row without this column leaves AlarmText unchanged; the text from
                            ' an earlier element stays visible.
                            If ElementRow.Table.Columns.Contains("ALARM_FILENAME") Then
                                Dim prm(0) As System.Data.Common.DbParameter
                                prm(0) = m_ds.GetNewParameter("@filename", ElementRow("ALARM_FILENAME").ToString)
                                Dim str As String = m_ds.GetValue("SELECT TEXT FROM T_ALARMAN_TEXT WHERE FILENAME=@filename", prm)
                                AlarmText = str
                                OnPropertyChanged("AlarmText")
                            End If
                        End If
                End Select
            Catch ex As Exception
                ' On any failure the text is cleared and the change is announced before the error
                ' is shown, so no stale text from an earlier element stays on screen.
                AlarmText = String.Empty
                OnPropertyChanged("AlarmText")
                ISH.LogHandler.ShowError(GetType(AlarmierungTextViewViewModel), ex.Message, ex)
            End Try
        End If
    End Sub
End Class
