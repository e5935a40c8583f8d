' The view resolves MTDefinitionsViewModel from the Unity container and makes it the DataContext,
' so the bindings and the grid handler both read from that one instance. When the grid
' auto-generates its columns, the view model's DefView flag picks one of two column sets. Group
' and element template columns are kept when DefView is true, and definition columns such as name,
' interval and validity are kept otherwise. Each kept column gets a German header, and every other
' property's column is cancelled. The Close handler closes the hosting FDialog only when the
' parent is one.
Imports TORRANOR.Framework.Core
Imports ISH.Wpf.Controls
Imports System.Windows
Imports TORRANOR.[Module].WI.MTDefinitionsViewModel
Imports ISH.XMLStructure
Imports Microsoft.Practices.Unity

''' <summary>
''' MT-Definitionen, Anzeige der unterschiedlichen
''' Gültigkeiten auf Basis der BK-Elemente
''' </summary>
Public Class MTDefinitions

#Region "Fields"

	''' <summary>
	''' The field is declared WithEvents so the Handles clause on m_ViewModel_PropertyChanged
	''' attaches to whichever instance is assigned here.
	''' </summary>
	Private WithEvents m_ViewModel As MTDefinitionsViewModel

#End Region

#Region "Constructor"

	Public Sub New(container As IUnityContainer)

		' Initialisierung
		InitializeComponent()

		' Localization
		Framework.Core.FrameworkElementLanguageProperty.SetToCurrentLanguage()

		' Abhängigkeiten auflösen
		Dim m_ISHDataSource As ISHDataSource = container.Resolve(Of ISHDataSource)()

		m_ViewModel = container.Resolve(Of MTDefinitionsViewModel)()

		' The DataContext is the same instance held in m_ViewModel, so the casts in the grid
		' handlers find it.
		Me.DataContext = m_ViewModel

	End Sub

#End Region

#Region "Control - Event Handler"

	Private Sub dgDefs_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles dgDefs.SelectionChanged
		Dim vm As MTDefinitionsViewModel = TryCast(DataContext, MTDefinitionsViewModel)
		If Not IsNothing(vm) Then

		End If
	End Sub

	''' <summary>
	''' Dialog Schließen
	''' </summary>
	''' <param name="sender">Sender</param>
	''' <param name="e">Argumente</param>
	Private Sub Close(sender As Object, e As RoutedEventArgs)

		' Vorhandensein des Dialogs überprüfen
		If Parent IsNot Nothing AndAlso TypeOf Parent Is FDialog Then

			' Schließen des Dialogs
			CType(Parent, FDialog).Close()

		Else
			' Kein Dialogzugriff, Ende der Aktion
			Exit Sub

		End If

	End Sub

#End Region

#Region "Methods"

#Region "(Private)"

#Region "Property-Changes"

	Private Sub m_ViewModel_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles m_ViewModel.PropertyChanged

	End Sub

#End Region

#End Region

#End Region

	Private Sub MTDefinitions_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

	End Sub

	Private Sub dgAssign_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs)
		' Without an MTDefinitionsViewModel as DataContext, no column is renamed or cancelled, so
		' each generated column keeps its property name as its header.
		If Me.DataContext Is Nothing OrElse TypeOf Me.DataContext IsNot MTDefinitionsViewModel Then
			Exit Sub
		End If
		Dim vm As MTDefinitionsViewModel = CType(Me.DataContext, MTDefinitionsViewModel)
		' DefView chooses the kept set, so a TYPE_NAME property becomes "Elementvorlage" when
		' DefView is true but is cancelled otherwise.
		If vm.DefView Then
			' Upper-casing makes the match case-insensitive, so a property named Group_Name still
			' matches GROUP_NAME.
			Select Case e.PropertyName.ToUpper
				Case "GROUP_NAME"
					e.Column.Header = "Gruppe"
				Case "TYPE_NAME"
					e.Column.Header = "Elementvorlage"
				Case "TYPE_DESC"
					e.Column.Header = "Beschreibung"
				Case Else
					' Cancelling drops the column for any property not listed, so only the three
					' named columns appear in this mode.
					e.Cancel = True
			End Select
		Else
			Select Case e.PropertyName.ToUpper
				Case "NAME"
					e.Column.Header = "Name"
				Case "MTTYPE_NAME"
					e.Column.Header = "Wartungart"
				Case "MTGRUNDLAGE_NAME"
					e.Column.Header = "Grundlage"
				Case "DESCRIPTION"
					e.Column.Header = "Beschreibung"
				Case "COMMENT"
					e.Column.Header = "Kommentar"
				Case "ITYPE_INTERVALLNAME"
					e.Column.Header = "Intervall"
				Case "NUMBER"
					e.Column.Header = "Nummer"
				Case "GUELT_VON"
					e.Column.Header = "Gültig Von"
				Case "GUELT_BIS"
					e.Column.Header = "Gültig Bis"
				Case "GUELT_BEM"
					e.Column.Header = "Gültigkeitsbemerkung"
				' Cancelling drops unlisted properties here too, so at most ten columns remain in
				' this mode.
				Case Else
					e.Cancel = True
			End Select
		End If
	End Sub
End Class
