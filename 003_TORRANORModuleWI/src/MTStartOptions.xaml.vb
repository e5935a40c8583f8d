' Code-behind for a start-options dialog that holds a data source for picking persons and uses its
' DataContext as the view model. OK closes the dialog only after the view model's CheckDates
' passes. Cancel closes it without touching the result. On load, a missing reminder span is
' derived from two dates.
Imports System.Windows
Imports TORRANOR.Framework.Core

Public Class MTStartOptions
    Implements IDialogUIPart

    Private m_ds As ISH.XMLStructure.ISHDataSource

    Sub New(ds As ISH.XMLStructure.ISHDataSource)
        InitializeComponent()
        m_ds = ds
    End Sub

    Private Sub cmdAddPNR_Click(sender As Object, e As RoutedEventArgs)
        ' The current Tag is passed so the selector can start from the previous choice; on OK, Tag
        ' keeps the returned PNRs and Text shows the names.
        Dim ps As New ISH.BLL.Persons.PersonSelector(Me.txtPNRs.Tag, 20, m_ds, ISH.BLL.Persons.PersonSelector.FormContent.MT, ISH.BLL.Persons.PersonSelector.FormInitialState.Normal, ISH.BLL.Persons.PersonSelector.ExternalActions.None, Nothing)
        If ps.ShowSelector(Nothing) = Windows.Forms.DialogResult.OK Then
            Me.txtPNRs.Tag = ps.PNRs
            Me.txtPNRs.Text = ps.Names
        End If
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs)
        Dim vm As MTStartOptionsViewModel = DataContext
        ' When CheckDates returns False, the dialog stays open and DialogResult keeps its value.
        If vm.CheckDates Then
            DialogResult = True
            RaiseEvent CloseDialog(Me, EventArgs.Empty)
        End If
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent CloseDialog(Me, EventArgs.Empty)
    End Sub

    Public Event CloseDialog As EventHandler Implements IDialogUIPart.CloseDialog

    Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK
        Get
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Sub DialogClosing(sender As Object, e As System.ComponentModel.CancelEventArgs) Implements IDialogUIPart.DialogClosing
    End Sub

    Private m_DlgResult As Boolean
    Public Property DialogResult As Boolean? Implements IDialogUIPart.DialogResult
        Get
            Return m_DlgResult
        End Get
        Set(value As Boolean?)
            ' Only True or False can be stored, since reading Value on an empty Boolean? throws
            ' InvalidOperationException.
            m_DlgResult = value.Value
        End Set
    End Property

    Public Property ViewModel As Object Implements IDialogUIPart.ViewModel
        Get
            Return DataContext
        End Get
        Set(value As Object)
            DataContext = value
        End Set
    End Property

    Private Sub MTStartOptions_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If ViewModel IsNot Nothing Then
            Dim vm As MTStartOptionsViewModel = ViewModel
            ' Zunächst prüfen, ob beide Daten hier vorhanden sind und ob Zeitspanne vorhanden ist.
            If vm.DateRemind IsNot Nothing AndAlso vm.DateNextLast IsNot Nothing AndAlso vm.RemindToMT Is Nothing Then
                ' This runs only when RemindToMT is still Nothing, so an existing span is not
                ' overwritten. For example, a reminder ten days after DateNextLast gives a span of
                ' ten days.
                vm.RemindToMT = vm.DateRemind.Value - vm.DateNextLast.Value
            End If
        End If
    End Sub

End Class
