' Hosts a view backed by a TerminkalenderViewModel: the constructor keeps the injected services,
' resolves the view model from the container, sets it as DataContext and places its Gantt control
' inside wfhGantt.
Imports TORRANOR.Framework.Core
Imports TORRANOR.BaseModule.xaml
Imports System.Windows
Imports System.Windows.Controls
Imports ISH.XMLStructure
Imports ISH.DataGrid
Imports System.Windows.Controls.Primitives
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism
Imports ELDATIAView.Controls.WPF.Utils
Imports System.ComponentModel
Imports ELDATIAView.BLL
Imports Microsoft.Practices.Prism.Commands
Imports TORRANOR.Framework.Core.ExtensionMethods
Imports GanttPlanner

Public Class Terminkalender
	Inherits UserControl

	Private m_SelectedElement As TORRANOR.Framework.Core.PIDXEntry
	Private m_ds As ISHDataSource
	Private m_Container As IUnityContainer
	Private m_AppSpace As ApplicationSpace
	Private m_Eventaggregator As IEventAggregator
	Private m_ViewModel As TerminkalenderViewModel
	Public Sub New(ByVal eventaggregator As IEventAggregator, ByVal appSpace As ApplicationSpace, ByVal container As IUnityContainer, ByVal ds As ISHDataSource)
		' Dieser Aufruf ist für den Designer erforderlich.
		InitializeComponent()
		m_ds = ds
		m_Container = container
		m_AppSpace = appSpace
		m_Eventaggregator = eventaggregator
		m_ViewModel = container.Resolve(Of TerminkalenderViewModel)()
		Me.DataContext = m_ViewModel
		' The Gantt control comes from the view model rather than XAML, so wfhGantt shows whatever
		' instance the view model created, and that instance must exist by the time this
		' constructor runs.
		wfhGantt.Child = m_ViewModel.Gantt

	End Sub
End Class
