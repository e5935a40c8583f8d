' Dialog part whose OK and Cancel handlers both raise the dialog close event, and only OK sets the
' dialog result to True beforehand.
Imports TORRANOR.Framework.Core
Imports TORRANOR.[Module].WI.MTDefinitionsViewModel
Imports ISH.XMLStructure
Imports Microsoft.Practices.Unity
Imports TORRANOR.Framework.Core.Controls
Imports System.Windows
Imports ISH.Wpf.Controls

Public Class MTAssignDefinitionToType
	Inherits DialogUIPart

#Region "Constructor"

    Public Sub New(container As IUnityContainer)
		' Initialisierung

		InitializeComponent()

		' Localization
		FrameworkElementLanguageProperty.SetToCurrentLanguage()

	End Sub

#End Region

#Region "Command - Event Handler"

	Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs)

		' The result is set before the close event is raised so that listeners reading it see
		' True, whereas Cancel leaves it unchanged.
		m_DialogResult = True
		RaiseDialogCloseEvent(Me, EventArgs.Empty)

	End Sub

	Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs)
		RaiseDialogCloseEvent(Me, EventArgs.Empty)
	End Sub

#End Region
End Class
