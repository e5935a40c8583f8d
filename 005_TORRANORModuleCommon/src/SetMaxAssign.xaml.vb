' Edits the assignment limits of one object type inside a dialog. Setting TypeID loads the limits
' for that type and the application space into dgAssigns. Save writes back only modified rows, one
' call per row, and then raises CloseDialog; Cancel raises it without saving. Both constructor
' arguments are needed before TypeID is set, because loading uses them.
Imports System.ComponentModel
Imports TORRANOR.Framework.Core
Imports ISH

Public Class SetMaxAssign
    Inherits System.Windows.Controls.UserControl
    Implements IDialogUIPart

    Private m_TypeUid As Guid
    Private m_AssignTable As DataTable
    Private m_ds As ISH.XMLStructure.ISHDataSource
    Private m_AppSpace As ApplicationSpace
    Public Event CloseDialog As EventHandler Implements IDialogUIPart.CloseDialog

    Public Property TypeID As Guid
        Get
            Return m_TypeUid
        End Get
        Set(value As Guid)
            m_TypeUid = value
            ' Each assignment reloads the grid from the data source, so edits that are not saved
            ' are lost.
            LoadAssigns()
        End Set
    End Property


    Public Sub New(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal appSpace As ApplicationSpace)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        m_ds = ds
        m_AppSpace = appSpace

    End Sub

    ''' <summary>
    ''' If TypeID was never set, m_AssignTable is Nothing, and the handler below shows the error
    ''' while the dialog stays open.
    ''' </summary>
    Private Sub cmdSave_Click(sender As Object, e As Windows.RoutedEventArgs)


        Try

            ' GetChanges returns Nothing when no row is in the Modified state, so the check
            ' prevents a null access before the loop.
            If m_AssignTable.GetChanges(DataRowState.Modified) IsNot Nothing Then
                For Each dr As DataRow In m_AssignTable.GetChanges(DataRowState.Modified).Rows
                    DataTypes.SaveObjectTypeMaxAssigns(m_ds, dr, m_TypeUid)
                Next
            End If

            ' Not reached when a save fails, so a failed save keeps the dialog open.
            RaiseEvent CloseDialog(sender, e)
        Catch ex As Exception
            LogHandler.ShowError(GetType(SetMaxAssign), "Fehler beim Speichern der Zuweisungslimits.", ex)
        End Try

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As Windows.RoutedEventArgs)
        RaiseEvent CloseDialog(sender, e)
    End Sub

    Private Sub LoadAssigns()
        m_AssignTable = DataTypes.SelectMaxAssigns(m_ds, m_TypeUid, m_AppSpace.Id)
        Me.dgAssigns.ItemsSource = m_AssignTable.DefaultView
    End Sub

    ''' <summary>
    ''' Always returns False and ignores assignments, so closing depends on the CloseDialog event.
    ''' </summary>
    Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Property DialogResult As System.Nullable(Of Boolean) Implements IDialogUIPart.DialogResult
        Get
            Return Nothing
        End Get
        Set(value As System.Nullable(Of Boolean))
        End Set
    End Property

    Public Property ViewModel As Object Implements IDialogUIPart.ViewModel
        Get
            Return Nothing
        End Get
        Set(value As Object)
        End Set
    End Property

    Public Sub DialogClosing(sender As Object, e As CancelEventArgs) Implements IDialogUIPart.DialogClosing
    End Sub
End Class
