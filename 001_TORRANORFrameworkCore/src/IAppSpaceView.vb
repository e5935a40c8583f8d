''' <summary>
''' The shell view of an application space. The bootstrapper registers the space's template type
''' under this interface, and AppSpacePresenter receives the resolved view.
''' </summary>
Public Interface IAppSpaceView
End Interface
