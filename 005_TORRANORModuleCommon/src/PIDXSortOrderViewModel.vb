' Edits the sort setting of one PIDX entry. The constructor takes the entry from the last Edit or
' View command. OnSelectedElementChanged maps its SortType to one SortBy flag and loads the
' expression text. OnOK maps the flags back, stores them through DataElements.UpdateEntrySortOrder
' and then updates the entry object. Assigning SelectedElement reloads the flags.
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.ViewModel
Imports Microsoft.Practices.Unity
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Prism.Events
Public Class PIDXSortOrderViewModel
    Inherits ViewModelBase

#Region "Member"
    Private m_CommandOK As DelegateCommand(Of Object)
    ''' <summary>
    ''' Only SortByName raises PropertyChanged; the other flags and SQLSortExpression are
    ''' auto-properties that notify nothing when set.
    ''' </summary>
    Private m_SortByName As Boolean
#End Region

#Region "Properties"
    Public Property SortByNULL As Boolean

    Public Property SortByName As Boolean
        Get
            Return m_SortByName
        End Get
        Set(value As Boolean)
            m_SortByName = value
            OnPropertyChanged("SortByName")
        End Set
    End Property

    Public Property SortByHID As Boolean

    Public Property SortByExpr As Boolean

    Public Property SortBySortValue As Boolean

    Public Property SQLSortExpression As String

    Public Property SelectedElement As TORRANOR.Framework.Core.PIDXEntry
        Get
            Return m_SelectedElement
        End Get
        Set(value As TORRANOR.Framework.Core.PIDXEntry)
            m_SelectedElement = value
            OnSelectedElementChanged()
        End Set
    End Property

    Public ReadOnly Property CommandOK As DelegateCommand(Of Object)
        Get
            Return m_CommandOK
        End Get
    End Property
#End Region

    Public Sub New(container As IUnityContainer, appSpace As ApplicationSpace, ds As ISHDataSource, eventaggregator As IEventAggregator)
        m_ds = ds
        m_AppSpace = appSpace

        ' Uses the parameter of the most recent Edit or View command; any other parameter type
        ' leaves no element selected.
        Dim obj = m_AppSpace.GetLastCommandParameterFromHistory("TORRANOR_Object_Edit", "TORRANOR_Object_View")

        If TypeOf obj Is SingleEntryCommandParameter Then
            m_SelectedElement = CType(obj, SingleEntryCommandParameter).PIDXEntry
        End If

        m_CommandOK = New DelegateCommand(Of Object)(AddressOf OnOK)

        OnSelectedElementChanged()

    End Sub


    Private Sub OnSelectedElementChanged()
        If Not m_SelectedElement Is Nothing Then
            ' All flags are cleared first so at most one ends up set. A Nothing SortType sets
            ' SortByNULL, and a value outside the four cases leaves all of them false.
            SortByNULL = False
            SortByName = False
            SortByHID = False
            SortByExpr = False
            SortBySortValue = False
            If m_SelectedElement.SortType Is Nothing Then
                SortByNULL = True
            Else
                Select Case m_SelectedElement.SortType
                    Case PIDXEntrySortTypeEnum.NAME
                        SortByName = True
                    Case PIDXEntrySortTypeEnum.HID
                        SortByHID = True
                    Case PIDXEntrySortTypeEnum.SQLEXPRESSION
                        SortByExpr = True
                    Case PIDXEntrySortTypeEnum.SORTVALUE
                        SortBySortValue = True
                End Select
            End If
            ' The expression is loaded for every sort type, but OnOK keeps it only for
            ' SQLEXPRESSION.
            SQLSortExpression = m_SelectedElement.SortExpression
        End If
    End Sub

    Private Sub OnOK(param As Object)

        If Not m_SelectedElement Is Nothing Then
            ' Flags are checked in the order Name, HID, expression, sort value. If none is set,
            ' including when only SortByNULL is, SortType stays Nothing and an empty expression is
            ' stored.
            Dim SortType As PIDXEntrySortTypeEnum?
            Dim SortExpression As String = String.Empty

            If SortByName Then
                SortType = PIDXEntrySortTypeEnum.NAME
            ElseIf SortByHID Then
                SortType = PIDXEntrySortTypeEnum.HID
            ElseIf SortByExpr Then
                SortType = PIDXEntrySortTypeEnum.SQLEXPRESSION
                SortExpression = SQLSortExpression
            ElseIf SortBySortValue Then
                SortType = PIDXEntrySortTypeEnum.SORTVALUE
            End If

            ' The database is written first; if that call throws, nothing here catches it, and the
            ' entry object keeps its old values.
            Framework.Core.DataElements.UpdateEntrySortOrder(m_ds, SortType, SortExpression, m_SelectedElement.HID)

            m_SelectedElement.SortType = SortType
            m_SelectedElement.SortExpression = SortExpression

            MsgBox("Sortierung wurde erfolgreich angepasst.", MsgBoxStyle.Information, "Sortierung anpassen...")
        Else
            MsgBox("Bitte wählen Sie zuerst ein Element aus.", MsgBoxStyle.Exclamation, "Sortierung anpassen...")
        End If

    End Sub
End Class
