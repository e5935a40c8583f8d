' A WPF user control that serves as a dialog part. Its view model is simply its DataContext, and
' when the grid generates columns it drops the update-date column. The constructor only loads the
' XAML. The remaining dialog members exist to satisfy the interface, and closing does nothing
' here.
Imports TORRANOR.Framework.Core
Imports System.ComponentModel ' CancelEventArgs
Imports Microsoft.Practices.Prism.Events
Imports ISH.PlugInLib
Imports ISH.Wpf.Common
Imports ISH.XMLStructure
Imports Microsoft.Practices.Unity
Imports System.Windows
Imports System.Windows.Controls

'/ <summary>
'/ Interaction logic for DataHistory.xaml
'/ </summary>
Partial Public Class DataHistory
    Inherits UserControl
    Implements IDialogUIPart

    Public Sub New(Container As IUnityContainer, eventaggregator As IEventAggregator, ds As ISHDataSource, pm As PlugInManager)
        InitializeComponent()
    End Sub

    Public Event CloseDialog As EventHandler Implements IDialogUIPart.CloseDialog
    Public Property CloseOnOK() As Boolean Implements IDialogUIPart.CloseOnOK
    Public Sub DialogClosing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Implements IDialogUIPart.DialogClosing
    End Sub
    Public Property DialogResult() As System.Nullable(Of Boolean) Implements IDialogUIPart.DialogResult

    ''' <summary>
    ''' The view model is read from and written to DataContext directly, so XAML bindings see
    ''' whatever object is assigned here.
    ''' </summary>
    Public Property ViewModel() As Object Implements IDialogUIPart.ViewModel
        Get
            Return DataContext
        End Get
        Set(ByVal value As Object)
            DataContext = value
        End Set
    End Property

    Private Sub DataGrid_AutoGeneratingColumn(ByVal sender As Object, ByVal e As ISH.Wpf.Controls.DataGridAutoGeneratingColumnEventArgs)
        ' The header is lowered before comparing, so "UpdateDate" or "UPDATEDATE" are hidden as
        ' well. Setting Cancel keeps the column from being added to the grid.
        If e.Column.Header.ToString.ToLower = "updatedate" Then  'Verstecken der Datebase spalte
            e.Cancel = True
        End If
    End Sub
End Class
