' Hosts a view whose bindings all go through a FahrtenbuchViewModel: the constructor resolves that
' view model from the passed Unity container, keeps it in m_ViewModel and sets it as DataContext.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports ISH.DataGrid
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Unity
Imports GanttPlanner

Public Class Fahrtenbuch
	Inherits UserControl
	Private WithEvents m_ViewModel As ViewModelBase
	Private m_Container As IUnityContainer
	Public ReadOnly Property ViewModel As ViewModelBase
		Get
			Return m_ViewModel
		End Get
	End Property
	Public Sub New(container As IUnityContainer)
		' Dieser Aufruf ist für den Designer erforderlich.
		InitializeComponent()
		m_Container = container
		m_ViewModel = container.Resolve(Of FahrtenbuchViewModel)()
		Me.DataContext = m_ViewModel
	End Sub
End Class
