' Dialog part that meets IDialogUIPart without behaviour of its own. Closing is never cancelled,
' CloseDialog is not raised here, and the view model is simply the control's DataContext.
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports ISH.XMLStructure
Imports ISH.PlugInLib
Imports System.ComponentModel

Public Class AssignHistory
    Implements IDialogUIPart

#Region "IDialogUIPart"
    Public Event CloseDialog As EventHandler Implements IDialogUIPart.CloseDialog
    Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK
    Public Sub DialogClosing(sender As Object, e As CancelEventArgs) Implements IDialogUIPart.DialogClosing
    End Sub
    Public Property DialogResult As Boolean? Implements IDialogUIPart.DialogResult
    Public Property ViewModel As Object Implements IDialogUIPart.ViewModel
        Get
            Return Me.DataContext
        End Get
        Set(value As Object)
            Me.DataContext = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' The injected services are accepted but not stored; only the designer components are
    ''' initialized.
    ''' </summary>
    Public Sub New(Container As IUnityContainer, eventaggregator As IEventAggregator, ds As ISHDataSource, pm As PlugInLib.PlugInManager)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

End Class
