' Dialog content that asks for a test date. OK with the caption "Starten" requires a picked date
' and then closes with a positive result, while Cancel closes without one. The host hears about
' closing through CloseDialog and then reads DialogResult. When the control loads, it fills a
' missing reminder interval in the view model from two dates.
Imports System.Windows.Controls
Imports System.ComponentModel
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure
Imports System.Windows

Public Class Pruefungsdatum
    Inherits UserControl
    Implements IDialogUIPart

#Region "Member"
    Private m_ds As ISHDataSource
#End Region

    Public Sub New(ds As ISHDataSource)

        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_ds = ds
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Only the caption "Starten" triggers the date check and a positive result. Any other
        ' caption just closes the dialog.
        If cmdOK.Content = "Starten" Then
            If datLastNext.SelectedDate Is Nothing Then
                MsgBox("Bitte geben Sie ein gültiges Prüfungsdatum ein.", MsgBoxStyle.Exclamation, "Gerät prüfen...")
                ' Returning here keeps the dialog open until a date is picked.
                Exit Sub
            Else
                DialogResult = True
            End If

        End If
        RaiseEvent CloseDialog(Me, EventArgs.Empty)
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        RaiseEvent CloseDialog(Me, EventArgs.Empty)
    End Sub

#Region "Implemented Interface IDialogUIPart"
    Public Event CloseDialog(ByVal sender As Object, ByVal e As System.EventArgs) Implements IDialogUIPart.CloseDialog

    ''' <summary>
    ''' Both accessors are empty, so reading always gives False and assignments are discarded.
    ''' </summary>
    Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK
        Get
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Sub DialogClosing(ByVal sender As Object, ByVal e As CancelEventArgs) Implements IDialogUIPart.DialogClosing
        ' Nothing to do in this class.
    End Sub

    ''' <summary>
    ''' A plain Boolean backing field means DialogResult never reads as Nothing. Assigning Nothing
    ''' stores False.
    ''' </summary>
    Private m_DlgResult As Boolean
    Public Property DialogResult() As System.Nullable(Of Boolean) Implements IDialogUIPart.DialogResult
        Get
            Return m_DlgResult
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            m_DlgResult = value
        End Set
    End Property

    Public Property ViewModel() As Object Implements IDialogUIPart.ViewModel
        Get
            Return MyBase.DataContext
        End Get
        Set(ByVal value As Object)
            MyBase.DataContext = value
        End Set
    End Property
#End Region

    Private Sub MTStartOptions_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' Without a view model there is nothing to derive.
        If ViewModel IsNot Nothing Then
            ' This cast throws if the DataContext is not a PruefungsdatumViewModel.
            Dim myView As PruefungsdatumViewModel = CType(ViewModel, PruefungsdatumViewModel)
            If myView.DateRemind.HasValue Then
                If myView.DateNextLast.HasValue Then
                    ' An interval that is already set is kept. A missing one is derived only when
                    ' both dates are present.
                    If myView.RemindToMT Is Nothing Then
                        ' Date subtraction yields a TimeSpan. For example, a reminder date nine
                        ' days after DateNextLast gives nine days, and a reminder date earlier
                        ' than DateNextLast gives a negative span.
                        myView.RemindToMT = myView.DateRemind.Value - myView.DateNextLast.Value
                    End If
                End If
            End If
        End If
    End Sub
End Class
