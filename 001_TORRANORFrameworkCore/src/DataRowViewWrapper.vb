' Presents one DataRowView to data binding as an object whose bindable properties are the row's
' columns plus a few computed flags about template regions and special editing. GetProperties
' builds one PropertyDescriptor per column, and each descriptor reads and writes through the
' default Item indexer. That indexer either forwards to the row or answers the computed keys.
' TemplateItem reads values from a referenced template row, which it loads lazily from the data
' source passed to the constructor. Assigning Row clears the cached descriptors and template row
' and raises a change notification so bindings pick up the new row.
Imports ISH.XMLStructure
Imports System.ComponentModel
Imports System.Windows

Public Structure OEPDataContextExtensions

	''' <summary>
	''' Visual Basic requires a structure to declare at least one instance field, and this one
	''' exists only for that; the shared strings are the key names the wrapper's indexer recognises
	''' besides column names.
	''' </summary>
	Private m_Placeholder As Integer
	Public Shared IsTemplateRegion As String = "IsTemplateRegion"
	Public Shared IsReadOnlyInTemplateRegion As String = "IsReadOnlyInTemplateRegion"
	Public Shared IsReadOnlyInNonTemplateRegion As String = "IsReadOnlyInNonTemplateRegion"
	Public Shared IsEnabledInTemplateRegion As String = "IsEnabledInTemplateRegion"
	Public Shared IsEnabledInNonTemplateRegion As String = "IsEnabledInNonTemplateRegion"
	Public Shared SpezEditPanelVisibility As String = "SpezEditPanelVisibility"
	Public Shared HasSpezEdit As String = "HasSpezEdit"
	Public Shared SpezEditName As String = "SpezEditName"

End Structure

''' <summary>
''' Kiddy class for passing data between a dataview and UI elements in an editing panel
''' e.g.: Prevents DataView data from being changed unintended via binding.
''' </summary>
Public Class DataRowViewWrapper
	Implements ICustomTypeDescriptor, INotifyPropertyChanged

	''' <summary>
	''' Data source used only by TemplateItem to look up and load the referenced template row.
	''' </summary>
	Private m_ds As ISHDataSource

	Private m_Row As DataRowView
	Public Property Row() As DataRowView
		Get
			Return m_Row
		End Get
		Set(ByVal value As DataRowView)
			m_Row = value
			' Both caches belong to the previous row: the descriptors were built from its columns
			' and the template row was resolved from its REF_TEMPLATE_UID, so both are rebuilt on
			' next use.
			m_PropertyCollection = Nothing
			m_TemplateRow = Nothing
			' The serial-number flag is derived from the row rather than stored, so it is the
			' computed key announced here when the row changes.
			OnPropertyChanged(IsReadOnlyWhenFilledSERIALNR2)
		End Set
	End Property

	Private m_TemplateRow As DataRowView
	Public Property TemplateRow() As DataRowView
		Get
			Return m_TemplateRow
		End Get
		Set(ByVal value As DataRowView)
			m_TemplateRow = value
		End Set
	End Property

	Private _IsTemplateRegion As Boolean
	Public Property IsTemplateRegion As Boolean
		Get
			Return _IsTemplateRegion
		End Get
		Set(value As Boolean)
			_IsTemplateRegion = value
		End Set
	End Property

	Private _HasSpezEdit As Boolean
	Public Property HasSpezEdit As Boolean
		Get
			Return _HasSpezEdit
		End Get
		Set(value As Boolean)
			_HasSpezEdit = value
		End Set
	End Property

	Private _SpezEditName As String
	Public Property SpezEditName As String
		Get
			Return _SpezEditName
		End Get
		Set(value As String)
			_SpezEditName = value
		End Set
	End Property

	Private _IsMgdElementMatrixOption As Boolean
	Public Property IsMgdElementMatrixOption As Boolean
		Get
			Return _IsMgdElementMatrixOption
		End Get
		Set(value As Boolean)
			_IsMgdElementMatrixOption = value
		End Set
	End Property

	''' <summary>
	''' Converts the flag to a WPF Visibility so it can be bound directly; false collapses the
	''' element, so it takes no layout space.
	''' </summary>
	Public ReadOnly Property IsVisibleMgdElementMatrixOption As Visibility
		Get
			If IsMgdElementMatrixOption = False Then
				Return Visibility.Collapsed
			Else
				Return Visibility.Visible
			End If
		End Get
	End Property


	Default Public Property Item(ByVal key As String) As Object
		Get

			' Real columns win over the computed keys. DataColumnCollection.Contains ignores case
			' and the Select below lowers both sides, so "istemplateregion" returns the same value
			' as "IsTemplateRegion" when no such column exists.
			If Row IsNot Nothing AndAlso Row.Row.Table.Columns.Contains(key) Then
				Return Row(key)
			Else
				'Wenn nicht in DataRowView gefunden hier nicht vorhandene keys auswerten

				Select Case key.ToLower
					Case OEPDataContextExtensions.IsTemplateRegion.ToLower
						Return Me.IsTemplateRegion
					' The template-region read-only and enabled keys both report IsTemplateRegion,
					' and their non-template counterparts report its negation; e.g. with
					' IsTemplateRegion = False, IsReadOnlyInNonTemplateRegion and
					' IsEnabledInNonTemplateRegion both return True.
					Case OEPDataContextExtensions.IsReadOnlyInTemplateRegion.ToLower
						Return Me.IsTemplateRegion
					Case OEPDataContextExtensions.IsReadOnlyInNonTemplateRegion.ToLower
						Return Not Me.IsTemplateRegion
					Case OEPDataContextExtensions.IsEnabledInTemplateRegion.ToLower
						Return Me.IsTemplateRegion
					Case OEPDataContextExtensions.IsEnabledInNonTemplateRegion.ToLower
						Return Not Me.IsTemplateRegion
					Case IsReadOnlyWhenFilledSERIALNR2.ToLower
						' True once SERIALNR2 holds any text; DBNull becomes an empty string
						' through ToString and so counts as unfilled.
						If m_Row IsNot Nothing AndAlso m_Row.Row.Table.Columns.Contains("SERIALNR2") Then
							Return m_Row("SERIALNR2").ToString <> String.Empty
						Else
							Return False
						End If
					Case OEPDataContextExtensions.SpezEditPanelVisibility.ToLower
						If Me.HasSpezEdit Then
							Return Visibility.Visible
						Else
							Return Visibility.Collapsed
						End If
					Case OEPDataContextExtensions.HasSpezEdit.ToLower
						Return Me.HasSpezEdit
					Case OEPDataContextExtensions.SpezEditName.ToLower
						Return Me.SpezEditName
					Case Else
						' Unknown keys yield Nothing instead of throwing, so a binding to a
						' missing name shows no value.
						Return Nothing
				End Select
			End If
		End Get
		Set(ByVal value As Object)

			' Only real columns can be written; computed keys are ignored without error, and
			' PropertyChanged is raised only when the stored value changes.
			If Row IsNot Nothing AndAlso Row.Row.Table.Columns.Contains(key) Then
				Dim changed As Boolean = False
				' When both sides are DBNull, nothing happens. When exactly one side is DBNull,
				' the value is marked changed, and OrElse then skips the <> comparison, so that
				' comparison only ever sees two non-DBNull values.
				If Not IsDBNull(Row(key)) OrElse Not IsDBNull(value) Then
					If IsDBNull(Row(key)) AndAlso Not IsDBNull(value) OrElse Not IsDBNull(Row(key)) AndAlso IsDBNull(value) Then
						changed = True
					End If
					If changed OrElse Row(key) <> value Then
						' Nothing on a Date or Date? column is stored as DBNull.Value; Nothing on
						' any other column type is handed to the row unchanged.
						If (Row.Row.Table.Columns(key).DataType Is GetType(Date?) OrElse Row.Row.Table.Columns(key).DataType Is GetType(Date)) And value Is Nothing Then
							Row(key) = DBNull.Value
						Else
							Row(key) = value
						End If
						OnPropertyChanged(key)
					End If
				End If
			End If

		End Set
	End Property

	''' <summary>
	''' Reads a value as the template defines it. In a template region, or when the row references
	''' no template, that is the row itself; otherwise the referenced template row is loaded once
	''' and cached in TemplateRow until Row is replaced. Writes go through only in a template
	''' region.
	''' </summary>
	Public Property TemplateItem(ByVal key As String) As Object
		Get
			If Me.IsTemplateRegion OrElse (Row IsNot Nothing AndAlso Row("REF_TEMPLATE_UID").ToString = String.Empty) Then
				Return Me.Item(key)
			Else
				If TemplateRow Is Nothing AndAlso Row IsNot Nothing AndAlso Row("REF_TEMPLATE_UID").ToString <> String.Empty Then
					'template row has to be filled with data if referenced in code
					Dim templateRef As PIDXEntry = DataElements.SelectElement(m_ds, Row("REF_TEMPLATE_UID").ToString, "")
					' The first row of the loaded element table's default view is taken as the
					' template's data.
					TemplateRow = DataElements.SelectFullElement(m_ds, templateRef).Table.DefaultView(0)
				End If
				If TemplateRow IsNot Nothing AndAlso TemplateRow.Row.Table.Columns.Contains(key) Then
					Return TemplateRow(key)
				Else
					Return Nothing
				End If
			End If
		End Get
		Set(ByVal Value As Object)
			If Me.IsTemplateRegion Then
				Me.Item(key) = Value
			End If
		End Set
	End Property

	Public Sub New(ByVal ds As ISHDataSource)
		m_ds = ds
	End Sub

#Region "ICustomTypeDescriptor"
	''' <summary>
	''' Cached descriptor set, cleared by the Row setter; with no row it is an empty collection,
	''' kept until a row is assigned.
	''' </summary>
	Private m_PropertyCollection As PropertyDescriptorCollection
	Public Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
		If m_PropertyCollection Is Nothing Then
			Dim prlist As New List(Of DataRowViewWrapperPropertyDescriptor)
			If Me.Row IsNot Nothing Then
				For Each col As DataColumn In Me.Row.Row.Table.Columns
					Dim type As Object = Nothing
					' Nullable date columns are advertised as Date? so bindings can pass Nothing
					' back, which the indexer setter turns into DBNull.
					If col.DataType Is GetType(Date) AndAlso col.AllowDBNull Then
						type = GetType(Date?)
					Else
						type = col.DataType
					End If
					Dim pd As New DataRowViewWrapperPropertyDescriptor(col.ColumnName, Nothing, GetType(DataRowViewWrapper), type)
					prlist.Add(pd)
				Next
				' Computed keys are appended after the columns so bindings can resolve them as
				' properties too; the SpezEdit keys are not added and are reached only through the
				' indexer.
				prlist.Add(New DataRowViewWrapperPropertyDescriptor(OEPDataContextExtensions.IsTemplateRegion, Nothing, GetType(DataRowViewWrapper), GetType(Boolean)))
				prlist.Add(New DataRowViewWrapperPropertyDescriptor(OEPDataContextExtensions.IsReadOnlyInTemplateRegion, Nothing, GetType(DataRowViewWrapper), GetType(Boolean)))
				prlist.Add(New DataRowViewWrapperPropertyDescriptor(OEPDataContextExtensions.IsReadOnlyInNonTemplateRegion, Nothing, GetType(DataRowViewWrapper), GetType(Boolean)))
				prlist.Add(New DataRowViewWrapperPropertyDescriptor(OEPDataContextExtensions.IsEnabledInTemplateRegion, Nothing, GetType(DataRowViewWrapper), GetType(Boolean)))
				prlist.Add(New DataRowViewWrapperPropertyDescriptor(OEPDataContextExtensions.IsEnabledInNonTemplateRegion, Nothing, GetType(DataRowViewWrapper), GetType(Boolean)))
				prlist.Add(New DataRowViewWrapperPropertyDescriptor(IsReadOnlyWhenFilledSERIALNR2, Nothing, GetType(DataRowViewWrapper), GetType(Boolean)))
			End If
			m_PropertyCollection = New PropertyDescriptorCollection(prlist.ToArray)
		End If
		GetProperties = m_PropertyCollection
	End Function

	''' <summary>
	''' This and the remaining ICustomTypeDescriptor members return Nothing; only the parameterless
	''' GetProperties supplies descriptors.
	''' </summary>
	Public Function GetAttributes() As System.ComponentModel.AttributeCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetAttributes
		Return Nothing
	End Function

	Public Function GetClassName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetClassName
		Return Nothing
	End Function

	Public Function GetComponentName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetComponentName
		Return Nothing
	End Function

	Public Function GetConverter() As System.ComponentModel.TypeConverter Implements System.ComponentModel.ICustomTypeDescriptor.GetConverter
		Return Nothing
	End Function

	Public Function GetDefaultEvent() As System.ComponentModel.EventDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultEvent
		Return Nothing
	End Function

	Public Function GetDefaultProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultProperty
		Return Nothing
	End Function

	Public Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetEditor
		Return Nothing
	End Function

	Public Function GetEvents() As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
		Return Nothing
	End Function

	Public Function GetEvents(ByVal attributes() As System.Attribute) As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
		Return Nothing
	End Function

	Public Function GetProperties(ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
		Return Nothing
	End Function

	Public Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetPropertyOwner
		Return Nothing
	End Function

#Region "INotifyPropertyChanged"

	Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
	Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))

	End Sub
#End Region

#End Region

#Region "PropertyDescriptor"
	Private Const IsReadOnlyWhenFilledSERIALNR2 As String = "IsReadOnlyWhenFilledSERIALNR2"

	''' <summary>
	''' Routes every get, set and reset through the wrapper's indexer under its own name, so the
	''' indexer's rules apply. IsReadOnly is false even for computed keys, whose writes the indexer
	''' ignores.
	''' </summary>
	Public Class DataRowViewWrapperPropertyDescriptor
		Inherits PropertyDescriptor
		Private m_ComponentType As Type
		Private m_PropertyType As Type

		Public Sub New(ByVal name As String, ByVal attr As Attribute(), ByVal componentType As Type, ByVal propertyType As Type)
			MyBase.New(name, attr)
			m_ComponentType = componentType
			m_PropertyType = propertyType
		End Sub

		Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
			Return True
		End Function

		Public Overrides ReadOnly Property ComponentType() As System.Type
			Get
				Return m_ComponentType
			End Get
		End Property

		Public Overrides Function GetValue(ByVal component As Object) As Object
			Return CType(component, DataRowViewWrapper).Item(MyBase.Name)
		End Function

		Public Overrides ReadOnly Property IsReadOnly() As Boolean
			Get
				Return False
			End Get
		End Property

		Public Overrides ReadOnly Property PropertyType() As System.Type
			Get
				Return m_PropertyType
			End Get
		End Property

		Public Overrides Sub ResetValue(ByVal component As Object)
			' Resetting writes Nothing, which becomes DBNull on a date column and is passed to the
			' row unchanged on other columns.
			CType(component, DataRowViewWrapper).Item(MyBase.Name) = Nothing
		End Sub

		Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
			CType(component, DataRowViewWrapper).Item(MyBase.Name) = value
		End Sub

		Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
			Return False
		End Function
	End Class

#End Region

End Class
