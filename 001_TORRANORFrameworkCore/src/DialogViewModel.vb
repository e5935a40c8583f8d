Imports Microsoft.Practices.Prism.Events

''' <summary>
''' Basis der ViewModels von Dialogen: Ok and Cancel tell the dialog part to close.
''' </summary>
Public MustInherit Class DialogViewModel
    Inherits ViewModelBase
    Implements IDialogViewModel

    ''' <summary>
    ''' Set before RaiseOKEvent: False keeps the dialog open.
    ''' </summary>
    Protected m_CloseOnOK As Boolean = True
    ''' <summary>
    ''' A plain Boolean that starts as False. DialogUIPart copies it into its own nullable result
    ''' when Ok or Cancel is raised, so it must be set before either event is raised.
    ''' </summary>
    Protected m_DialogResult As Boolean

    ''' <summary>
    ''' DialogUIPart attaches handlers to both events when this view model becomes its DataContext,
    ''' and detaches them when it is replaced.
    ''' </summary>
    Public Event Ok As EventHandler(Of EventArgs) Implements IDialogViewModel.Ok
    Public Event Cancel As EventHandler(Of EventArgs) Implements IDialogViewModel.Cancel

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
    End Sub

    Public ReadOnly Property CloseOnOK As Boolean Implements IDialogViewModel.CloseOnOK
        Get
            Return m_CloseOnOK
        End Get
    End Property

    Public ReadOnly Property DialogResult As Boolean Implements IDialogViewModel.DialogResult
        Get
            Return m_DialogResult
        End Get
    End Property

    Protected Sub RaiseOKEvent(sender As Object, e As EventArgs)
        RaiseEvent Ok(sender, e)
    End Sub

    ''' <summary>
    ''' Cancel always closes the dialog part, whatever m_CloseOnOK holds; only Ok looks at
    ''' CloseOnOK.
    ''' </summary>
    Protected Sub RaiseCancelEvent(sender As Object, e As EventArgs)
        RaiseEvent Cancel(sender, e)
    End Sub

End Class
