' Shows the assignments (drawing references) of the element currently selected in ElementHandling
' and lets the user open or delete them. QueryDrawingRef loads the rows on a background TaskHelper
' task. Its continuation fills a DRAWINGNAME column, sorts the view and passes it to
' LoadQuickOpenItems, which keeps one row per REF_TYPE. The list is reloaded after the edit and
' view commands, through UpdateRefs, and after a delete. Opening a row either selects an IFC
' element or zooms the drawing, then reselects the multi-selected rows in the graphics document
' and can switch on property coloring through session values.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports ISH.BLL
Imports ISH.LogHandler
Imports System.IO
Imports ISH.PlugInLib
Imports System.Threading
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports System.ComponentModel
Imports Microsoft.Practices.Unity
Imports ISH.XMLStructure
Imports System.Linq


Public Class DrawingRefViewModel : Inherits ViewModelBase
    Implements IDataErrorInfo

#Region "Private members"
    Private m_PluginManager As PlugInManager
    Private m_DrawingRefs As DataView
    ''' <summary>
    ''' Stored as text; the default "10" matches the fallback distance used when a reference is
    ''' opened.
    ''' </summary>
    Private m_ViewDistance As String = "10"
    Private m_SelectedDrawingRef As DataRowView
    Private m_SelectedDrawingRefs As IList
    ''' <summary>
    ''' Non-Nothing only while a query is running. QueryDrawingRef uses it to choose between
    ''' cancelling and starting a task, and the task's continuation resets it.
    ''' </summary>
    Private m_TaskQueryDrawingRef As TaskHelper(Of DataTable)
    Dim m_ElementHandler As ElementHandling
#End Region

#Region "Properties"

    Public Property DrawingRefs As DataView
        Get
            Return m_DrawingRefs
        End Get
        Set(ByVal value As DataView)
            Me.m_DrawingRefs = value
            OnPropertyChanged("DrawingRefs")
        End Set
    End Property

    Public Property ViewDistance As String
        Get
            Return m_ViewDistance
        End Get
        Set(ByVal value As String)
            ' The raw text is always stored, but ElementHandling only receives values that parse
            ' as Double: "2.5" is passed on, while "abc" leaves the handler's distance unchanged.
            ' Item still reports an error for anything that is not a whole UInt32, such as "2.5"
            ' or "-1".
            Me.m_ViewDistance = value

            Dim newValue As String = value
            Dim i As Double = 0

            If Double.TryParse(newValue, i) Then
                Me.m_ElementHandler.ViewDistance = Double.Parse(value)
            End If
            OnPropertyChanged("ViewDistance")
        End Set
    End Property


    Public Property SelectedDrawingRef As DataRowView
        Get
            Return Me.m_SelectedDrawingRef
        End Get
        Set(ByVal value As DataRowView)
            Me.m_SelectedDrawingRef = value
            OnPropertyChanged("SelectedDrawingRef")

            ' Refreshing CanExecute here re-evaluates OnCanDeleteDrawingRef whenever the single
            ' selection changes.
            Me.DeleteDrawingRefCommand.RaiseCanExecuteChanged()
        End Set
    End Property
    Public Property SelectedDrawingRefs As IList
        Get
            Return Me.m_SelectedDrawingRefs
        End Get
        Set(ByVal value As IList)
            Me.m_SelectedDrawingRefs = value
            ' The multi-selection takes precedence over the single selection in both
            ' OnCanDeleteDrawingRef and OnDeleteDrawingRef, so the delete guard is refreshed here
            ' too.
            Me.DeleteDrawingRefCommand.RaiseCanExecuteChanged()
        End Set
    End Property


    ''' <summary>
    ''' Holds the first row of each REF_TYPE. LoadQuickOpenItems replaces the whole list and raises
    ''' PropertyChanged itself, because this setter does not.
    ''' </summary>
    Private _QuickOpenItems As List(Of DataRowView)
    Public Property QuickOpenItems As List(Of DataRowView)
        Get
            Return _QuickOpenItems
        End Get
        Set(ByVal value As List(Of DataRowView))
            _QuickOpenItems = value
        End Set
    End Property


    Private _OpenDrawingRefCommand As DelegateCommand(Of System.Object)
    Public Property OpenDrawingRefCommand As DelegateCommand(Of System.Object)
        Get
            Return _OpenDrawingRefCommand
        End Get
        Set(ByVal value As DelegateCommand(Of System.Object))
            _OpenDrawingRefCommand = value
        End Set
    End Property

    Private _DeleteDrawingRefCommand As DelegateCommand(Of Object)
    Public Property DeleteDrawingRefCommand As DelegateCommand(Of Object)
        Get
            Return _DeleteDrawingRefCommand
        End Get
        Set(ByVal value As DelegateCommand(Of Object))
            _DeleteDrawingRefCommand = value
        End Set
    End Property


#End Region

    Public Sub New(ByVal Container As IUnityContainer, ByVal appSpace As ApplicationSpace, ByVal eventaggregator As IEventAggregator, ByVal ds As ISHDataSource, ByVal pm As PlugInManager)
        MyBase.New(eventaggregator, appSpace, Container, ds)
        m_PluginManager = pm

        ' ElementHandling supplies the selected element that QueryDrawingRef reads, and it
        ' receives the parsed view distance.
        m_ElementHandler = m_Container.Resolve(Of ElementHandling)()


        Me.OpenDrawingRefCommand = New DelegateCommand(Of Object)(AddressOf Me.OnOpenDrawingReg)
        ' Delete is guarded by OnCanDeleteDrawingRef; the selection setters call
        ' RaiseCanExecuteChanged so this guard is re-evaluated.
        Me.DeleteDrawingRefCommand = New DelegateCommand(Of Object)(AddressOf Me.OnDeleteDrawingRef, AddressOf Me.OnCanDeleteDrawingRef)
        ' The event opens the first reference of the current list; see OnOpenDrawingRefEvent.
        eventaggregator.GetEvent(Of OpenDrawingRefEvent)().Subscribe(AddressOf OnOpenDrawingRefEvent)
    End Sub

#Region "Overrides"

    Protected Overrides Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)

        ' Editing or viewing an object can change the selected element, so the list is reloaded
        ' for both commands. Other command names are ignored here.
        Select Case e.Command.Name
            Case "TORRANOR_Object_Edit", "TORRANOR_Object_View"
                Me.QueryDrawingRef()
        End Select
    End Sub
#End Region

#Region "Internal methods"

    ''' <summary>
    ''' Entry point for other classes in the assembly to reload the list.
    ''' </summary>
    Friend Sub UpdateRefs()
        Me.QueryDrawingRef()
    End Sub

#End Region

    Private Sub QueryDrawingRef()
        Try
            ' With no selected element, the list is cleared immediately and no task is started.
            If Not Me.m_ElementHandler.SelectedElement Is Nothing Then

                ' Runs off the UI thread and only reads data. Every failure, including
                ' cancellation, is logged and yields Nothing, which the continuation treats like
                ' an empty table.
                Dim taskQueryDrawingRef = Function(token As CancellationToken) As DataTable

                                              Try
                                                  token.ThrowIfCancellationRequested()

                                                  Dim dt As DataTable = Nothing
                                                  Dim RKV_ID As String = String.Empty

                                                  ' A PIDXViewEntry may carry an OriginalHID. When it
                                                  ' is set, plans are looked up for it instead of the
                                                  ' entry's own HID, while the RKV_ID lookup still
                                                  ' uses the HID together with the entry's view name.
                                                  If TypeOf Me.m_ElementHandler.SelectedElement Is PIDXViewEntry Then
                                                      If DirectCast(Me.m_ElementHandler.SelectedElement, PIDXViewEntry).OriginalHID <> String.Empty Then
                                                          dt = DataElements.GetAssociatedPlans2HID(Me.m_ds, DirectCast(Me.m_ElementHandler.SelectedElement, PIDXViewEntry).OriginalHID)
                                                      Else
                                                          dt = DataElements.GetAssociatedPlans2HID(Me.m_ds, Me.m_ElementHandler.SelectedElement.HID)
                                                      End If
                                                      ' Checks for cancellation between the database calls
                                                      ' so a superseded query stops early.
                                                      token.ThrowIfCancellationRequested()

                                                      RKV_ID = DataElements.SelectRKVIDByHID(Me.m_ds, Me.m_ElementHandler.SelectedElement.HID, False, DirectCast(Me.m_ElementHandler.SelectedElement, PIDXViewEntry).View_Name)
                                                  Else
                                                      dt = DataElements.GetAssociatedPlans2HID(Me.m_ds, Me.m_ElementHandler.SelectedElement.HID)
                                                      RKV_ID = DataElements.SelectRKVIDByHID(Me.m_ds, Me.m_ElementHandler.SelectedElement.HID, False, "")
                                                  End If

                                                  token.ThrowIfCancellationRequested()
                                                  ' When the element has its own RKV_ID and no loaded
                                                  ' row carries it yet, the plans assigned to that
                                                  ' RKV_ID are merged in. Single quotes are doubled
                                                  ' for the DataTable.Select filter, so an ID O'B
                                                  ' becomes the literal 'O''B'.
                                                  If RKV_ID <> String.Empty Then
                                                      If dt.Select("RKV_ID = '" & RKV_ID.Replace("'", "''") & "'").Length = 0 Then
                                                          dt.Merge(DataElements.GetAssociatedPlans2HID(Me.m_ds, RKV_ID))

                                                      End If
                                                  End If

                                                  Return dt
                                              Catch ex As OperationCanceledException

                                                  LogError(GetType(DrawingRef), "Task has been canceled while loading QueryDrawingRef", ex)
                                              Catch ex As Exception

                                                  LogError(GetType(DrawingRef), "Error while loading QueryDrawingRef", ex)
                                              End Try

                                              Return Nothing
                                          End Function

                ' Continuation of the query task. It reads the cancel flag through
                ' m_TaskQueryDrawingRef before clearing it, so it relies on the field still
                ' pointing at this task. A cancelled run calls QueryDrawingRef again, which
                ' queries whatever element is selected by then.
                Dim taskOnSelectedDrawingRefChanged = Function(task As Task(Of DataTable)) As Object

                                                          Dim Canceled = Me.m_TaskQueryDrawingRef.TokenSource.IsCancellationRequested

                                                          Me.m_TaskQueryDrawingRef = Nothing
                                                          If Not Canceled Then

                                                              Dim dt As DataTable = task.Result

                                                              If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                                                                  ' The display column is added to each freshly loaded
                                                                  ' table and filled row by row below.
                                                                  dt.Columns.Add("DRAWINGNAME", GetType(System.String))

                                                                  For Each dr As DataRow In dt.Rows
                                                                      'Holen des Planverweises
                                                                      If dr("RKV_ID").ToString <> String.Empty Then
                                                                          ' If characters 8 to 10 of the ID are "000", the
                                                                          ' plugin is queried with the first 10 characters;
                                                                          ' other IDs with at least 14 characters use the
                                                                          ' first 14. A 14-character ID with "000" at that
                                                                          ' position is therefore queried with its first 10
                                                                          ' characters. IDs fitting neither case are skipped,
                                                                          ' and a non-empty string answer replaces DWF_NAME.
                                                                          Dim VID As String = CStr(dr("RKV_ID"))

                                                                          If VID.Length >= 10 AndAlso VID.Substring(7, 3) = "000" Then
                                                                              Dim QueryResult As Object = Me.m_PluginManager.QueryInformation("rkvid:" & VID.Substring(0, 10), "FMS Baum", "TORRANORModue_Common")
                                                                              If Not QueryResult Is Nothing AndAlso TypeOf QueryResult Is String AndAlso QueryResult <> String.Empty Then
                                                                                  dr("DWF_NAME") = QueryResult
                                                                              End If
                                                                          ElseIf VID.Length >= 14 Then
                                                                              Dim QueryResult As Object = Me.m_PluginManager.QueryInformation("rkvid:" & VID.Substring(0, 14), "FMS Baum", "TORRANORModue_Common")
                                                                              If Not QueryResult Is Nothing AndAlso TypeOf QueryResult Is String AndAlso QueryResult <> String.Empty Then
                                                                                  dr("DWF_NAME") = QueryResult
                                                                              End If
                                                                          End If

                                                                      End If

                                                                      'Erzeugen der zusätzlichen Spalte DRAWINGNAME


                                                                      If dr("DRAWINGNAME").ToString = String.Empty AndAlso dr("DWF_NAME").ToString <> String.Empty Then
                                                                          ' DRAWINGNAME is the DWF file name without folder
                                                                          ' and extension, so plans\A1.dwf becomes A1.
                                                                          dr("DRAWINGNAME") = Path.GetFileNameWithoutExtension(dr("DWF_NAME"))
                                                                      End If

                                                                      If dr("DRAWINGNAME").ToString = String.Empty Then
                                                                          ' Rows without a drawing file get a visible
                                                                          ' placeholder text instead of an empty name.
                                                                          dr("DRAWINGNAME") = "(kein Plan gefunden)"
                                                                      End If
                                                                  Next

                                                                  Me.DrawingRefs = dt.DefaultView


                                                              Else
                                                                  ' An empty or failed result also ends here, so
                                                                  ' bindings see no list rather than an empty one.
                                                                  Me.DrawingRefs = Nothing
                                                              End If

                                                              If Not Me.DrawingRefs Is Nothing Then
                                                                  ' Sorting by REF_TYPE and then ID2 also decides
                                                                  ' which row of each REF_TYPE LoadQuickOpenItems
                                                                  ' keeps, because it takes the first one it meets in
                                                                  ' view order.
                                                                  Me.DrawingRefs.Sort = "REF_TYPE, ID2"
                                                              End If
                                                              Me.LoadQuickOpenItems()
                                                          Else
                                                              ' Restarts after a cancellation; the field was
                                                              ' cleared above, so this call starts a new task
                                                              ' instead of cancelling again.
                                                              Me.QueryDrawingRef()
                                                          End If
                                                          Return Nothing
                                                      End Function

                ' Only one query runs at a time. A running one is cancelled and its continuation
                ' starts the new query; otherwise a task is created right away.
                If Not Me.m_TaskQueryDrawingRef Is Nothing Then

                    Me.m_TaskQueryDrawingRef.Cancel(True)

                Else

                    Me.m_TaskQueryDrawingRef = TaskHelper(Of DataTable).Create(taskQueryDrawingRef, taskOnSelectedDrawingRefChanged)
                End If
            Else
                Me.DrawingRefs = Nothing
                Me.LoadQuickOpenItems()
            End If
        Catch ex As Exception
            LogError(GetType(DrawingRef), "Error while loading QueryDrawingRef", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Builds the quick-open list from the sorted view, or sets it to Nothing when there is no
    ''' view, and raises PropertyChanged in both cases.
    ''' </summary>
    Private Sub LoadQuickOpenItems()
        If Not Me.DrawingRefs Is Nothing Then
            Dim RefList As New Dictionary(Of System.String, System.Data.DataRowView)

            ' The command is stored in each kept row, so anything bound to that row can reach
            ' OpenDrawingRefCommand.
            Me.DrawingRefs.Table.Columns.Add("OpenDrawingRefCommand")

            For Each drv As DataRowView In Me.DrawingRefs
                ' Later rows with the same REF_TYPE are skipped, so rows of types A, A and B give
                ' two quick-open items.
                If Not RefList.ContainsKey(drv.Item("REF_TYPE")) Then
                    RefList.Add(drv.Item("REF_TYPE"), drv)

                    drv("OpenDrawingRefCommand") = Me.OpenDrawingRefCommand

                End If
            Next

            Me.QuickOpenItems = RefList.Values.ToList
        Else
            Me.QuickOpenItems = Nothing
        End If
        Me.OnPropertyChanged("QuickOpenItems")
    End Sub

    Private Sub OnOpenDrawingRefEvent(ByVal e As OpenDrawingRefEventArgs)
        If Not Me.DrawingRefs Is Nothing AndAlso _
           Me.DrawingRefs.Count > 0 Then
            ' Selects and opens the first row of the sorted view; a missing or empty list leaves
            ' the event without effect.
            Me.SelectedDrawingRef = Me.DrawingRefs(0)
            Me.OnOpenDrawingReg(Nothing)

        End If
    End Sub


    ''' <summary>
    ''' Accepts an array from the view, whose first element is the row and whose optional second
    ''' element is a mode such as "COLOR"; an array of any length other than 2 clears the mode. For
    ''' any other parameter, the selected row is used and the parameter stays as the mode.
    ''' </summary>
    Private Sub OnOpenDrawingReg(ByVal param As Object)
        Dim drv As DataRowView

        Try

            If TypeOf param Is Array Then
                drv = param(0)
                If DirectCast(param, Array).Length = 2 Then
                    param = param(1)
                Else
                    param = String.Empty
                End If
            Else
                drv = Me.SelectedDrawingRef
            End If

            ' Falls back to the selected row when the array's first element is Nothing.
            If drv Is Nothing Then
                drv = Me.SelectedDrawingRef
            End If

            ' Sets a session value for the viewer, then calls DoEvents so pending UI messages are
            ' processed before the drawing is opened and again afterwards.
            ISH.SessionService.Set("TORRANOR.Module.Common", "RKVView_ViewerDoc_Foreground", 1)
            System.Windows.Forms.Application.DoEvents()
            ' Without a DWF_NAME no drawing is opened, and the following steps act on the current
            ' document.
            If drv("DWF_NAME").ToString <> String.Empty Then
                Me.m_PluginManager.OpenDrawingWaitForNew(drv("DWF_NAME"))
                System.Windows.Forms.Application.DoEvents()
            End If
            Dim REF_TYPEID As String = drv("REF_TYPEID").ToString

            Dim _assignMode As String = String.Empty

            ' The assignment type's left and right key kinds are joined as "LEFT-RIGHT". An empty
            ' REF_TYPEID or an unknown type leaves the mode empty, which leads to the zoom branch.
            If REF_TYPEID <> String.Empty Then

                Dim dt As DataTable = DataElements.SelectAssignType(Me.m_ds, Guid.Parse(REF_TYPEID))

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    _assignMode = dt.Rows(0).Item("LEFT_KEY") & "-" & dt.Rows(0).Item("RIGHT_KEY")
                End If
            End If
            ' HID-to-IFC assignments are shown by selecting the element in the IFC viewer, looked
            ' up by RKV_ID. Nothing happens when there is no viewer or the key is not found.
            If _assignMode = TORRANOR.Framework.Core.AssignType.AssignSideKeyTypes.HID & "-" & TORRANOR.Framework.Core.AssignType.AssignSideKeyTypes.IFC Then

                If XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc?.IfcViewer IsNot Nothing Then
                    Dim ifcViewer As ISH.ISH2DEngine.ISHIfc.IIfcViewer = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.IfcViewer

                    If ifcViewer.Elements.ContainsKey(drv("RKV_ID").ToString) Then
                        ifcViewer.SelectElement(ifcViewer.Elements(drv("RKV_ID").ToString), False)
                    End If
                End If

            Else
                Dim ViewDistance As Double

                ' An unparseable view distance falls back to 10, the same as the field's default.
                If Not Double.TryParse(Me.ViewDistance, ViewDistance) Then
                    ViewDistance = 10
                End If

                Dim _activeXMLDoc As String = XMLDocument.XMLDoc.CurrentXMLDoc?.XMLPath

                ' Zooms by the first non-empty key in the order RKV_ID, HID, HANDLE; a row with
                ' none of them is not zoomed.
                If drv("RKV_ID").ToString <> String.Empty Then
                    Me.m_PluginManager.ZoomOnElement("", drv("RKV_ID"), "", "", ViewDistance, False)
                ElseIf drv("HID").ToString <> String.Empty Then
                    Me.m_PluginManager.ZoomOnElement("", "", drv("HID"), "", ViewDistance, False)
                ElseIf drv("HANDLE").ToString <> String.Empty Then
                    Me.m_PluginManager.ZoomOnElement("", "", "", drv("HANDLE"), ViewDistance, False)
                End If

                Me.m_PluginManager.SelectElement("", "", "", "", True)

                ' The selection is rebuilt from the multi-selection only. All objects are
                ' deselected, then, within one select transaction, each graphics object is
                ' selected if any selected row matches it by RKV_ID, HANDLE or HID.
                If Not XMLDocument.XMLDoc.CurrentXMLDoc Is Nothing AndAlso
                   Not XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc Is Nothing Then
                    XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.DeselectObjects()

                    XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.BeginSelectTransaction()
                    For Each obj As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase In XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                        If Not Me.m_SelectedDrawingRefs Is Nothing AndAlso
                  Me.m_SelectedDrawingRefs.Count > 0 Then
                            For Each drRow As DataRowView In Me.m_SelectedDrawingRefs
                                'Version für die Grafikobjekteselektion für alle
                                If drRow("RKV_ID").ToString <> String.Empty AndAlso
                           obj.RKVId = drRow("RKV_ID") Then
                                    ' Exit For stops checking further rows once this object has
                                    ' been selected.
                                    obj.SelectMe(True)
                                    Exit For
                                End If
                                If drRow("HANDLE").ToString <> String.Empty AndAlso
                           obj.AcadHandle = drRow("HANDLE") Then
                                    obj.SelectMe(True)
                                    Exit For
                                End If
                                If drRow("HID").ToString <> String.Empty AndAlso
                           obj.HID = drRow("HID") Then
                                    obj.SelectMe(True)
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                    XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.EndSelectTransaction()

                End If

            End If
            'Einfärben 
            If param <> String.Empty AndAlso param = "COLOR" AndAlso Not Me.m_SelectedElement Is Nothing Then

                ' Coloring runs only when the mode is "COLOR" and the base class has a selected
                ' element; a Nothing mode compares like an empty string and skips it.
                Dim ot2 As ObjectType = Me.m_AppSpace.ObjectTypes(Me.m_SelectedElement.TypeId)
                Dim of2 As ObjectTypeFieldDefinition = ot2.Field("NAME")
                Dim Category2 As String = TORRANOR.Framework.Core.DataTypes.GetCategoryPerElement(Me.m_ds, Me.m_AppSpace, Me.m_SelectedElement.HID.ToString & "__" & ot2.TypeId.ToString.ToLower)
                ' The category comes from the element itself, or from the NAME field when that is
                ' empty. For example, category Rooms, REF_TYPE Plan, table T and field NAME give
                ' Rooms - Plan and Rooms - Plan_Plan__T_NAME.
                Dim FirstEntry As String = (If(Category2 <> String.Empty, Category2, of2.Category)) & " - " & drv("REF_TYPE").ToString
                Dim SecondEntry As String = FirstEntry & "_" & drv("REF_TYPE").ToString & "__" & ot2.TableName & "_" & of2.Name


                ' The property list is cleared first, then the new entry pair is set, and coloring
                ' is switched on last.
                ISH.SessionService.Set("PropertyColor_ClearPropertyList", Nothing)
                ISH.SessionService.Set("PropertyColor_SetColorProperty", FirstEntry & ";" & SecondEntry)
                ISH.SessionService.Set("PropertyColor_SetColoringOnOff", "True")

            End If
        Catch ex As Exception
            ' Any failure while opening is shown to the user, not only logged.
            ISH.LogHandler.ShowError(GetType(DrawingRef), "Fehler beim öffnen des Planverweises.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' After confirmation, deletes every multi-selected assignment, or the single selected one when
    ''' there is no multi-selection, passing REF_TYPEID, ID1, ID2 and the current user's UID. The
    ''' list is then reloaded so the deleted rows disappear.
    ''' </summary>
    Private Sub OnDeleteDrawingRef(ByVal param As Object)
        If MsgBox("Wollen Sie diese Zuweisung(en) wirklich löschen?", MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.Question, "") = MsgBoxResult.Yes Then
            If Not Me.m_SelectedDrawingRefs Is Nothing AndAlso
              Me.m_SelectedDrawingRefs.Count > 0 Then
                For Each drv As DataRowView In Me.m_SelectedDrawingRefs
                    DataElements.DeleteAssign(Me.m_ds, New Guid(drv.Item("REF_TYPEID").ToString), drv.Item("ID1"), drv.Item("ID2"), m_AppSpace.SecurityProvider.UID)
                Next
            Else
                DataElements.DeleteAssign(Me.m_ds, New Guid(m_SelectedDrawingRef("REF_TYPEID").ToString), m_SelectedDrawingRef("ID1"), m_SelectedDrawingRef("ID2"), m_AppSpace.SecurityProvider.UID)
            End If


            MsgBox("Zuweisung(en) wurde erfolgreich gelöscht.", MsgBoxStyle.Information, "")

            Me.QueryDrawingRef()
        End If
    End Sub

    ''' <summary>
    ''' Returns False without the TORRANOR_DeleteAssign permission. Without a multi-selection, a
    ''' single selection with a parseable REF_TYPEID is enough to return True. Otherwise every
    ''' multi-selected row must have a parseable REF_TYPEID. With no selection at all, or after an exception, the result
    ''' stays at the Boolean default of False.
    ''' </summary>
    Private Function OnCanDeleteDrawingRef(ByVal param As Object) As Boolean
        Dim CanDelete As Boolean

        Try

            Dim upCommandDeleteDrawingRef As UICommand = m_AppSpace.GetCommand("TORRANOR_DeleteAssign")

            If Not m_AppSpace.SecurityProvider.IsCommandAviable(upCommandDeleteDrawingRef.Id) Then
                Return False
            End If

            Dim REF_TYPEID As Guid = Guid.Empty


            'Version für die Grafikobjekteselektion für einen
            If (Me.m_SelectedDrawingRefs Is Nothing OrElse Me.m_SelectedDrawingRefs.Count = 0) AndAlso
               Not Me.m_SelectedDrawingRef Is Nothing AndAlso Not IsDBNull(Me.m_SelectedDrawingRef("REF_TYPEID")) AndAlso
               Guid.TryParse(Me.m_SelectedDrawingRef("REF_TYPEID"), REF_TYPEID) Then
                Return True
            End If
            'Version für die Grafikobjekteselektion für alle
            If Not Me.m_SelectedDrawingRefs Is Nothing AndAlso
              Me.m_SelectedDrawingRefs.Count > 0 Then
                Dim CanDeleteAll As Boolean = True
                For Each drv As DataRowView In Me.m_SelectedDrawingRefs
                    ' Once a row fails, AndAlso skips parsing the remaining rows; the parsed Guid
                    ' itself is not used.
                    CanDeleteAll = CanDeleteAll AndAlso (drv("REF_TYPEID").ToString <> String.Empty AndAlso
                               Guid.TryParse(drv("REF_TYPEID"), REF_TYPEID))
                Next

                Return CanDeleteAll
            End If


        Catch ex As Exception
            LogError(GetType(DrawingRefViewModel), "Fehler beim prüfen der Ausführungsberechtigungen für das Löschen eines Planverweises.", ex)
        End Try

        Return CanDelete
    End Function


#Region "IDataErrorInfo Members"

    ''' <summary>
    ''' No object-level error is ever reported; validation happens only in the indexer below.
    ''' </summary>
    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.[Error]
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Only the name "viewdistance" is checked, in any letter case, and it needs a non-negative
    ''' whole number such as "10". Text like "2.5", "-1" or an empty string gives the message, and
    ''' every other property name gives an empty string.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Dim ErrorMsg As String = String.Empty

            Select Case columnName.ToLower
                Case "viewdistance"
                    Dim i As UInt32
                    If Not UInt32.TryParse(Me.m_ViewDistance, i) Then
                        ErrorMsg = "Anzeigebereich muss eine ganze Zahl sein."
                    Else
                        ErrorMsg = String.Empty
                    End If
            End Select

            Return ErrorMsg
        End Get
    End Property

#End Region
End Class
