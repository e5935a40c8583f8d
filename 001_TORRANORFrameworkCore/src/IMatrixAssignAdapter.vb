Imports System.Collections.ObjectModel

''' <summary>
''' Supplies the row, column and matrix data for a matrix assignment, plus an optional filter.
''' </summary>
Public Interface IMatrixAssignAdapter

#Region "Events"
    ''' <summary>
    ''' Wird ausgelöst, wenn der Filter geändert wird
    ''' </summary>
    ''' <param name="adapter">Adapter, bei dem der Filter geändert wurde</param>
    ''' <param name="filterValue">Neuer Filterwert</param>
    Event FilterChanged(adapter As IMatrixAssignAdapter, filterValue As Object)
#End Region

#Region "Properties"

    ''' <summary>
    ''' Name der Assignement-Art (wird als Menue-Text verwendet)
    ''' </summary>
    ReadOnly Property Name As String

    ''' <summary>
    ''' Beschreibung der Assignement-Art (wird als ToolTip verwendet)
    ''' </summary>
    ReadOnly Property Description As String

    ''' <summary>
    ''' Assign-Type-UID
    ''' </summary>
    ReadOnly Property AssignTypeUid() As Guid

    ''' <summary>
    ''' Art des Werts, der assigned werden soll
    ''' </summary>
    ReadOnly Property AssignValueType As Type

    ''' <summary>
    ''' Art des Edit-Controls, das den Assigned-Value editiert
    ''' </summary>
    ReadOnly Property AssignEditType As Type

    ''' <summary>
    ''' Anzahl der Fixen Spalten in der Matrix Anzeige
    ''' </summary>
    ReadOnly Property FixedColumnCount As Integer

    ''' <summary>
    ''' Daten, die auf der Left-Seite angezeigt werden sollen
    ''' </summary>
    Property LeftData As DataTable

    ''' <summary>
    ''' Daten, die auf der Right-Seite angezeigt werden sollen
    ''' </summary>
    Property RightData As DataTable

    ''' <summary>
    ''' The cell values linking LeftData rows to RightData entries.
    ''' </summary>
    Property MatrixData As DataTable

    ''' <summary>
    ''' Falls das Assign einen Filter verwendt, wird es hier angezeigt
    ''' </summary>
    Property FilterShow As Boolean

    ''' <summary>
    ''' Bezeichnung des Filters
    ''' </summary>
    Property FilterLable As String

    ''' <summary>
    ''' Daten, die in der Filter-ComboBox angezeigt werden
    ''' </summary>
    Property FilterComboBoxData As Object

    ''' <summary>
    ''' The selected value is reported through FilterChanged.
    ''' </summary>
    Property FilterSelectedValue As Object

    ''' <summary>
    ''' Items offered when a matrix cell is edited.
    ''' </summary>
    Property ItemComboBoxData As ObservableCollection(Of Object)

#End Region


#Region "Methods"

    ''' <summary>
    ''' Speichert die Assignements
    ''' </summary>
    ''' <returns></returns>
    Function Save() As Boolean

#End Region

End Interface
