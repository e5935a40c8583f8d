' Dialog part for configuring one data highlight: it offers assign types from the data source, a
' highlight kind, a text depth from 1 to 10 and a text filter. Loaded fills the three combo boxes
' and selects their first entries. The Info property turns the current selections into a
' DataHighlightInfo. Save sets the dialog result to True before raising CloseDialog, and Cancel
' raises CloseDialog without changing the result. Callers should read Info after Loaded has run,
' because the getters depend on combo boxes that are filled only then.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core
Imports System.Data
Imports ISH.PlugInLib

Public Class DataHighlightOptions
    Implements IDialogUIPart
    Private m_ds As ISHDataSource
    Private m_AppSpace As ApplicationSpace

    Public ReadOnly Property AssignType As Guid
        Get
            ' SelectedValue is the ID column of the chosen DataView row because SelectedValuePath
            ' is set to ID on Loaded.
            Dim obj As Object = cmdAssignType.SelectedValue
            If obj Is Nothing Then
                Return Nothing
            End If

            ' Returns the default Guid when nothing is selected, so the cast on this line never
            ' sees Nothing.
            Return DirectCast(obj, Guid)
        End Get
    End Property

    Public ReadOnly Property AssignName As String
        Get
            ' Returns the displayed DISPLAY_NAME of the selection, not its ID.
            Return cmdAssignType.Text

        End Get
    End Property

    Public ReadOnly Property HighlightType As String
        Get
            ' Yields the key of the chosen pair, ELEMENT or TYPE, not the German label.
            Return CStr(cmdHighlightType.SelectedValue)
        End Get
    End Property

    Public ReadOnly Property TextDepth As Integer
        Get
            ' Items are the strings "1" to "10", so CInt converts the text; with the default first
            ' entry, "1" gives 1.
            Return CInt(cmdTextDepth.SelectedValue)
        End Get
    End Property

    Public ReadOnly Property TextFilter As String
        Get
            Return txtFilter.Text
        End Get
    End Property

    Private m_Info As DataHighlightInfo.DataHighlightInfo

    Public Property Info() As DataHighlightInfo.DataHighlightInfo
        Get
            ' The first read creates the info and names it with the current timestamp; an info
            ' assigned through the setter keeps its own name.
            If m_Info Is Nothing Then
                m_Info = New DataHighlightInfo.DataHighlightInfo
                m_Info.Name = "Hervorhebung " & Now.ToString("yyyy.MM.dd HH:mm:ss")
            End If


            ' Every read overwrites these four fields from the current control state, even on an
            ' info supplied through the setter.
            m_Info.AssignType = AssignType
            m_Info.HighlightType = HighlightType
            m_Info.TextDepth = TextDepth
            m_Info.TextFilter = TextFilter
            Return m_Info
        End Get
        Set(ByVal value As DataHighlightInfo.DataHighlightInfo)
            m_Info = value
        End Set
    End Property


    Public Sub New(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        m_ds = ds
        m_AppSpace = appSpace
    End Sub

    Private Sub DataHighlightOptions_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim AssignTypes As DataTable = DataElements.SelectAssignTypes(m_ds, m_AppSpace.Id)

        ' Only assign types whose IS_PLAN_REFERENCE column is 'True' are offered, in the table's
        ' own order.
        cmdAssignType.ItemsSource = New DataView(AssignTypes, "IS_PLAN_REFERENCE='True'", "", DataViewRowState.CurrentRows)
        cmdAssignType.DisplayMemberPath = "DISPLAY_NAME"
        cmdAssignType.SelectedValuePath = "ID"


        cmdHighlightType.Items.Add(New KeyValuePair(Of String, String)("ELEMENT", "Element(e) hervorheben"))
        cmdHighlightType.Items.Add(New KeyValuePair(Of String, String)("TYPE", "Elementvorlage(n) hervorheben"))
        cmdHighlightType.DisplayMemberPath = "Value"
        cmdHighlightType.SelectedValuePath = "Key"


        ' Depth choices are 1 to 10; index 0 selects 1.
        For i As Integer = 1 To 10
            cmdTextDepth.Items.Add(i.ToString())
        Next

        cmdAssignType.SelectedIndex = 0
        cmdHighlightType.SelectedIndex = 0
        cmdTextDepth.SelectedIndex = 0
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As RoutedEventArgs) Handles cmdSave.Click
        Try
            ' The result is set before CloseDialog is raised so that listeners reading
            ' DialogResult during the event see True.
            DialogResult = New Boolean?(True)
            RaiseEvent CloseDialog(Me, e)
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(SetMaxAssign), "Fehler beim Speichern der Zuweisungslimits.", ex)
        End Try
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click

        ' DialogResult is left untouched, so it keeps False unless Save ran earlier.
        RaiseEvent CloseDialog(sender, e)

    End Sub


#Region "Interface"
    Public Event CloseDialog(sender As Object, e As System.EventArgs) Implements IDialogUIPart.CloseDialog

    Public Sub DialogClosing(sender As Object, e As System.ComponentModel.CancelEventArgs) Implements IDialogUIPart.DialogClosing
    End Sub

    Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK
        Get
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Private m_Result As Boolean

    ''' <summary>
    ''' Backed by a plain Boolean, so the getter never returns Nothing and starts as False.
    ''' </summary>
    Public Property DialogResult As Boolean? Implements IDialogUIPart.DialogResult
        Get
            Return New Boolean?(Me.m_Result)
        End Get
        Set(value As Boolean?)
            Me.m_Result = value.Value
        End Set
    End Property

    Public Property ViewModel As Object Implements IDialogUIPart.ViewModel
        Get
        End Get
        Set(value As Object)
        End Set
    End Property
#End Region
End Class
