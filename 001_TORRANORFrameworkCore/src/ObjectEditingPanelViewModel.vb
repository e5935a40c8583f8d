' Holds the state of an editing panel for a single object: the row being edited, a
' DataRowViewWrapper built from it for binding, the dirty flag, and the application's save and
' cancel commands. Dirty state arrives as an aggregated event, after which both commands
' re-evaluate whether they can execute. Assigning Data derives the wrapper's template,
' special-edit and matrix-option flags from the row's columns and the data source before
' publishing the new wrapper.
Imports System.ComponentModel
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports TORRANOR.Framework.Core.Events

Partial Public Class ObjectEditingPanelViewModel
	Inherits ViewModelBase

	Public Sub New(ByVal ds As ISH.XMLStructure.ISHDataSource,
                    ByVal AppSpace As ApplicationSpace,
                    ByVal eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator)
		MyBase.New()
		m_AppSpace = AppSpace
		m_ds = ds
		m_SaveCommand = AppSpace.GetCommand("TORRANOR_Save")
		m_CancelCommand = AppSpace.GetCommand("TORRANOR_Cancel")

		m_EventEditingDirtyStateChanged = eventaggregator.GetEvent(Of EditingDirtyStateChanged)()
		' Passing True makes the aggregator hold a strong reference to this handler, so the view
		' model stays subscribed until the stored token is used to unsubscribe.
		m_EventTokenEditingDirtyStateChanged = m_EventEditingDirtyStateChanged.Subscribe(AddressOf OnEventEditingDirtyStateChanged, True)
	End Sub

	Protected Overridable Sub OnEventEditingDirtyStateChanged(ByVal param As EditingDirtyStateChangedEventArgs)
		' A null payload is ignored and leaves the dirty flag unchanged; otherwise both commands
		' are told to re-query CanExecute, since bound buttons only refresh when notified.
		If param Is Nothing Then Exit Sub
		IsDirty = param.State
		SaveCommand.RaiseCanExecuteChanged()
		CancelCommand.RaiseCanExecuteChanged()
	End Sub

#Region " Fields "

	Dim m_Data As DataRowView
	Dim m_DataWrapper As DataRowViewWrapper
	Dim m_Dirty As Boolean = False
	Dim m_CurrentParam As SingleEntryCommandParameter


#Region "Commands"
	Private m_SaveCommand As CompositeCommand
	Private m_CancelCommand As CompositeCommand

	Private m_EventEditingDirtyStateChanged As EditingDirtyStateChanged
	Private m_EventTokenEditingDirtyStateChanged As SubscriptionToken
#End Region

#End Region

	Public Property EntryParam As SingleEntryCommandParameter
		Get
			Return m_CurrentParam
		End Get
		Set(value As SingleEntryCommandParameter)
			m_CurrentParam = value
			OnPropertyChanged("EntryParam")
		End Set
	End Property

	Public ReadOnly Property SaveCommand As UICommand
		Get
			Return m_SaveCommand
		End Get
	End Property

	Public ReadOnly Property CancelCommand As UICommand
		Get
			Return m_CancelCommand
		End Get
	End Property

	''' <summary>
	''' Should be a dataview of the new object
	''' </summary>
	Public Property Data As DataRowView
		Get
			Return m_Data
		End Get
		Set(ByVal value As DataRowView)
			m_Data = value
			OnPropertyChanged("Data")
			If m_Data Is Nothing Then
				m_DataWrapper = Nothing
			Else

				' Defaults to the panel's own region flag; a HID column, when present, overrides
				' it with the template flag parsed from its value.
				Dim templateRegion As Boolean = Me.IsTemplateRegion
				If m_Data.Row.Table.Columns.Contains("HID") Then
					Dim hidEntry As New HID(m_Data("HID").ToString)
					templateRegion = hidEntry.IsTemplate
				End If
				Dim hasSpezEdit As Boolean = False
				Dim spezEditName As String = ""
				' A non-empty special-edit name for the row's type both names the editor and turns
				' HasSpezEdit on; a missing or DBNull TYPE_UID leaves both empty and off.
				If m_Data.Row.Table.Columns.Contains("TYPE_UID") AndAlso Not IsDBNull(m_Data("TYPE_UID")) Then
					' Abfragen nach MetainfStructure SpezEdit attribute
					spezEditName = DataTypes.GetSpezEditNameForType(m_ds, CType(m_Data("TYPE_UID"), Guid))
					If spezEditName <> String.Empty Then
						hasSpezEdit = True
					End If
				End If
				Dim showMgdElementMatrixOption As Boolean = False
				' The matrix option is shown only when the row's template UID is among the
				' templates referenced as managed elements; a null list from the data source
				' leaves it hidden.
				If m_Data.Row.Table.Columns.Contains("REF_TEMPLATE_UID") AndAlso Not IsDBNull(m_Data("REF_TEMPLATE_UID")) Then
					Dim refTemplateUids = DataTemplates.SelectRefTemplateUidsWithReferenceAsMgdElement(m_ds)
					Dim templateRowUid = m_Data("REF_TEMPLATE_UID")
					If refTemplateUids IsNot Nothing Then
						showMgdElementMatrixOption = refTemplateUids.Contains(CType(templateRowUid, Guid))
					End If
				End If
				' Each assignment creates a new wrapper, so no template row or descriptor cache
				' carries over from the previous object.
				m_DataWrapper = New DataRowViewWrapper(m_ds) With {.Row = m_Data, .IsTemplateRegion = templateRegion,
																													 .HasSpezEdit = hasSpezEdit,
																													 .SpezEditName = spezEditName,
																													 .IsMgdElementMatrixOption = showMgdElementMatrixOption}
			End If
			' Raised after the wrapper is rebuilt or cleared, so bindings on DataWrapper see the
			' object matching the new Data.
			OnPropertyChanged("DataWrapper")
		End Set
	End Property

	Public ReadOnly Property DataWrapper As DataRowViewWrapper
		Get
			Return m_DataWrapper
		End Get
	End Property

	Public Property IsDirty As Object
		Get
			Return m_Dirty
		End Get
		Set(ByVal state As Object)
			' The comparison is late-bound on Object, and the notification fires only when the
			' value differs.
			If state <> m_Dirty Then
				m_Dirty = state
				OnPropertyChanged("IsDirty")

			End If
		End Set
	End Property

	Public ReadOnly Property HasValidationErrors As Boolean
		Get
			Return False

		End Get
	End Property

	Public Overrides Property IsTemplateRegion As Boolean
		Get
			Return MyBase.IsTemplateRegion
		End Get
		Set(value As Boolean)
			MyBase.IsTemplateRegion = value
		End Set
	End Property
End Class
