' Loads the assignment history of the selected element into a DataView for binding. After the base
' class handles a command, the history is requeried for the object edit or view commands, and for
' any command while an element is selected. A PIDXViewEntry is looked up by its OriginalHID, and
' other elements by their HID. An empty or missing result leaves AssignHistory as Nothing.
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity

Public Class AssignHistoryViewModel
    Inherits ViewModelBase

    Sub New(container As IUnityContainer, appSpace As ApplicationSpace, eventAggregator As IEventAggregator, ds As ISHDataSource)
        MyBase.New(eventAggregator, appSpace, container, ds)
    End Sub

    Private m_AssignHistory As DataView
    Public ReadOnly Property AssignHistory As DataView
        Get
            Return m_AssignHistory
        End Get
    End Property

    Protected Overrides Sub OnCommandExecuted(e As Events.CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)
        ' Because of the OrElse, the edit and view commands requery even with no selection, which
        ' clears the history.
        If e.Command.Name = "TORRANOR_Object_Edit" OrElse e.Command.Name = "TORRANOR_Object_View" OrElse m_SelectedElement IsNot Nothing Then
            QueryAssignHistory()
        End If
    End Sub

    Private Sub QueryAssignHistory()
        If m_SelectedElement IsNot Nothing Then
            ' Declared as Object, so Rows and DefaultView below are resolved late-bound at run
            ' time.
            Dim tab As Object
            If TypeOf Me.m_SelectedElement Is PIDXViewEntry Then
                tab = Framework.Core.DataElements.SelectAssignHistoryAsTable(Me.m_ds, "HID", DirectCast(Me.m_SelectedElement, PIDXViewEntry).OriginalHID.ToString())
            Else
                tab = Framework.Core.DataElements.SelectAssignHistoryAsTable(Me.m_ds, "HID", Me.m_SelectedElement.HID.ToString())
            End If
            If tab IsNot Nothing AndAlso tab.Rows.Count > 0 Then
                m_AssignHistory = tab.DefaultView
            Else
                m_AssignHistory = Nothing
            End If
        Else
            m_AssignHistory = Nothing
        End If
        ' Raised on every path, including the cleared ones, so bindings always refresh.
        OnPropertyChanged("AssignHistory")
    End Sub

End Class
