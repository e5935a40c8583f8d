' Wraps a framework object type so a bound view can edit it. The constructor copies the type's
' values into private fields. The property setters change only those copies and raise
' PropertyChanged through OnChanged, which also marks the model as changed. WriteChanges copies
' the fields back onto the wrapped type and clears that mark. The table name, image assignment and
' image id setters instead act on the wrapped type or the data source at once. Whether the type is
' used is looked up in the data source once and then cached.
Imports TORRANOR.Framework

Public Class ObjectTypeViewModel
	Implements System.ComponentModel.INotifyPropertyChanged
	Private m_ObjectType As TORRANOR.Framework.Core.ObjectType

	Private m_Name As String
	Private m_Description As String
	Private m_TableName As String
	Private m_NewHIDExpr As String
	Private m_NewHidDefaultExpr As String
	Private m_IsNewHidDefaultExpr As Boolean = False
	Private m_NameExpr As String
	Private m_MaxAssign As String
	Private m_EditId As Guid
	Private m_AllowSubElements As Boolean
	Private m_SpezEditId As Guid
	Private m_ImageId As Guid
	Private m_IsUsed As Boolean?
	Private m_HasChanged As Boolean
	Private m_ds As ISH.XMLStructure.ISHDataSource
	Private m_AppSpace As TORRANOR.Framework.Core.ApplicationSpace


	Private _ParentGroupInfoText As String

	Public Sub New(Type As TORRANOR.Framework.Core.ObjectType, ds As ISH.XMLStructure.ISHDataSource, appSpace As TORRANOR.Framework.Core.ApplicationSpace)
		InternalNew(Type, ds, appSpace)
	End Sub

	''' <summary>
	''' Null edit and SpezEditId values become Guid.Empty, so the Guid properties never hold
	''' Nothing; WriteChanges maps Guid.Empty back to Nothing.
	''' </summary>
	Private Sub InternalNew(Type As TORRANOR.Framework.Core.ObjectType, ds As ISH.XMLStructure.ISHDataSource, appSpace As TORRANOR.Framework.Core.ApplicationSpace)
		Me.m_ObjectType = Type
		Me.m_ds = ds
		Me.m_AppSpace = appSpace

		m_Name = m_ObjectType.Name
		m_Description = m_ObjectType.Description
		m_TableName = m_ObjectType.TableName
		m_NewHIDExpr = m_ObjectType.NewHid
		m_NameExpr = m_ObjectType.NameExpression
		m_EditId = If(Type.EditId Is Nothing, Guid.Empty, Type.EditId)
		m_SpezEditId = If(Type.SpezEditId Is Nothing, Guid.Empty, Type.SpezEditId)
		m_AllowSubElements = m_ObjectType.AllowSubElements

		If m_ObjectType.EditId IsNot Nothing Then
			m_EditId = m_ObjectType.EditId.Value
		Else
			m_EditId = Guid.Empty
		End If

		' A type without an image assignment gets Guid.Empty as its image id.
		m_ImageId = If(m_ObjectType.Image Is Nothing, Guid.Empty, m_ObjectType.Image.ImageId)
		' The fields are filled directly, bypassing OnChanged, so a newly built model starts
		' unchanged.
		m_HasChanged = False
	End Sub

	Public ReadOnly Property Id As Guid
		Get
			Return m_ObjectType.TypeId
		End Get
	End Property

	Public Property Name As String
		Get
			Return m_Name
		End Get
		Set(ByVal value As String)
			' In VB, comparing with String.Empty is also true for Nothing, so both are rejected
			' before any notification.
			If value = String.Empty Then
				Throw New Exception("Der Name darf nicht leer sein!")
			End If

			m_Name = value
			OnChanged("Name")
		End Set
	End Property

	Public Property Description As String
		Get
			Return m_Description
		End Get
		Set(ByVal value As String)
			m_Description = value
			OnChanged("Description")
		End Set
	End Property

	Public Property TableName As String
		Get
			' The setter stores the name with an OT_ prefix, and here the first three characters
			' are stripped, so OT_Pump is shown as Pump. A Nothing table name compares equal to
			' String.Empty and gives an empty result.
			If m_ObjectType.TableName <> String.Empty Then
				Return m_ObjectType.TableName.Substring(3)
			Else
				Return String.Empty
			End If
		End Get
		Set(ByVal value As String)
			' Written straight to the wrapped type, not held for WriteChanges; an empty value
			' clears the name without adding the prefix.
			If value = String.Empty Then
				m_ObjectType.TableName = value
			Else
				m_ObjectType.TableName = "OT_" & value
			End If
			OnChanged("TableName")
		End Set
	End Property


	Public Property NewHIDExpr As String
		Get
			Return m_NewHIDExpr
		End Get
		Set(ByVal value As String)
			m_NewHIDExpr = value
			OnChanged("NewHIDExpr")
		End Set
	End Property

	Public Property NameExpr As String
		Get
			Return m_NameExpr
		End Get
		Set(ByVal value As String)
			m_NameExpr = value
			OnChanged("NameExpr")
		End Set
	End Property

	Public Property EditId As Guid
		Get
			Return m_EditId
		End Get
		Set(ByVal value As Guid)
			m_EditId = value
			OnChanged("EditId")
		End Set
	End Property

	Public Property AllowSubElements As Boolean
		Get
			Return m_AllowSubElements
		End Get
		Set(ByVal value As Boolean)
			m_AllowSubElements = value
			OnChanged("AllowSubElements")
		End Set
	End Property

	Public Property SpezEditId As Guid
		Get
			Return m_SpezEditId
		End Get
		Set(ByVal value As Guid)
			m_SpezEditId = value
			OnChanged("SpezEditId")
		End Set
	End Property

	Public ReadOnly Property IsUsed As Boolean
		Get
			' Nothing means not yet queried; the data source is asked once and the answer is
			' reused for the life of this model.
			If m_IsUsed Is Nothing Then
				m_IsUsed = New Boolean?(TORRANOR.Framework.Core.DataTypes.IsTypeUsed(Me.m_ds, Me.m_ObjectType.TypeId))
			End If
			Return m_IsUsed.Value
		End Get
	End Property

	Public ReadOnly Property HasNewHID As Boolean
		Get
			' Reads the wrapped type, so it reflects the last written state rather than the
			' pending NewHIDExpr.
			Return m_ObjectType.NewHid <> String.Empty
		End Get
	End Property

	Public ReadOnly Property HasNameExpr As Boolean
		Get
			' Like HasNewHID, this reads the stored expression, not the pending NameExpr.
			Return m_ObjectType.NameExpression <> String.Empty
		End Get
	End Property

	Public Property NewHidDefaultExpr() As String
		Get
			Return m_NewHidDefaultExpr
		End Get
		Set(ByVal value As String)
			m_NewHidDefaultExpr = value
			OnChanged("NewHidDefaultExpr")

		End Set
	End Property

	Public Property IsNewHidDefault() As Boolean
		Get
			Return m_IsNewHidDefaultExpr
		End Get
		Set(ByVal value As Boolean)
			m_IsNewHidDefaultExpr = value
			OnChanged("IsNewHidDefault")
		End Set
	End Property

	Public Property IsNewHidUserdefined() As Boolean
		Get
			' This and IsNewHidDefault share one flag and are always opposite; each setter raises
			' only its own property name.
			Return Not m_IsNewHidDefaultExpr
		End Get
		Set(ByVal value As Boolean)
			m_IsNewHidDefaultExpr = Not value
			OnChanged("IsNewHidUserdefined")
		End Set
	End Property


	Public Property UseDefaultNameExpr As Boolean
		Get
			' An empty name expression counts as using the default. Setting False leaves the
			' expression as it is and only raises the notification and sets the changed flag.
			Return m_NameExpr = String.Empty
		End Get
		Set(ByVal value As Boolean)
			If value Then
				m_NameExpr = String.Empty
			End If
			OnChanged("UseDefaultNameExpr")
		End Set
	End Property

	Public Property HasChanged As Boolean
		Get
			Return m_HasChanged
		End Get
		Set(ByVal value As Boolean)
			' Setting this raises no PropertyChanged event.
			m_HasChanged = value
		End Set
	End Property

	Public ReadOnly Property ObjectType As TORRANOR.Framework.Core.ObjectType
		Get
			Return m_ObjectType
		End Get
	End Property

	''' <summary>
	''' Das Bild zum Type
	''' </summary>
	Public ReadOnly Property Image As System.Windows.Media.ImageSource
		Get
			If m_ObjectType.Image IsNot Nothing Then
				Return m_ObjectType.Image.Image.Image
			Else
				Return Nothing
			End If
		End Get
	End Property

	Public Property ImageAssign As TORRANOR.Framework.Core.TORRANORImageAssign
		Get
			Return m_ObjectType.Image
		End Get
		Set(value As TORRANOR.Framework.Core.TORRANORImageAssign)
			m_ObjectType.Image = value
			OnChanged("Image")
			OnChanged("ImageAssign")
		End Set
	End Property

	Public Property ImageId As Guid
		Get
			Return m_ImageId
		End Get
		Set(ByVal value As Guid)
			' Acts on the data source at once. Any existing OTYP_TREE assignment for this type id
			' is removed, the new image is assigned, and the assignment is read back into
			' ImageAssign, which raises the Image and ImageAssign notifications.
			Dim id As String = m_ObjectType.TypeId.ToString()
			If m_ObjectType.Image IsNot Nothing Then  'Falls schon ein Bild definiert ist: Verknüpfung ausbuchen
				TORRANOR.Framework.Core.DataImages.DeleteImageAssign(m_ds, m_AppSpace.InfrastructureContainer, "OTYP_TREE", m_ObjectType.Image.ImageId, id)
			End If
			TORRANOR.Framework.Core.DataImages.AssignImage(m_ds, Me.m_AppSpace.InfrastructureContainer, "OTYP_TREE", value, id)
			m_ImageId = value
			Me.ImageAssign = TORRANOR.Framework.Core.DataImages.SelectImageAssign(m_ds, m_AppSpace, "OTYP_TREE", id)
			OnChanged("ImageId")
		End Set
	End Property

	Public Property ParentGroupInfoText As String
		Get
			Return Me._ParentGroupInfoText
		End Get
		Set
			Me._ParentGroupInfoText = Value
		End Set
	End Property


	Public Sub WriteChanges()
		m_ObjectType.Name = m_Name
		m_ObjectType.Description = m_Description
		m_ObjectType.AllowSubElements = m_AllowSubElements

		' Cleared first, so default mode with an empty default expression stores an empty NewHid.
		Me.m_ObjectType.NewHid = String.Empty
		If m_IsNewHidDefaultExpr Then
			If m_NewHidDefaultExpr <> String.Empty Then
				' The default value becomes a SQL literal with its quotes doubled, so O'Neil is
				' stored as SQL: SELECT 'O''Neil'.
				Me.m_ObjectType.NewHid = "SQL: SELECT '" & m_NewHidDefaultExpr.Replace("'", "''") & "'"
			End If
		Else
			Me.m_ObjectType.NewHid = m_NewHIDExpr
		End If
		' Keeps the pending field in step with what was stored, so NewHIDExpr shows the generated
		' SQL afterwards.
		Me.m_NewHIDExpr = Me.m_ObjectType.NewHid

		m_ObjectType.NameExpression = m_NameExpr
		Me.m_ObjectType.EditId = If(m_EditId <> Guid.Empty, New Guid?(m_EditId), Nothing)
		Me.m_ObjectType.SpezEditId = If(m_SpezEditId <> Guid.Empty, New Guid?(m_SpezEditId), Nothing)

		' Cleared without an event; the table name and image were already written by their own
		' setters.
		m_HasChanged = False

	End Sub

	Friend Sub OnChanged(Name As String)
		' Every notifying setter passes through here, which is what marks the model as changed
		' until WriteChanges runs.
		m_HasChanged = True
		RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Name))
	End Sub

	Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

End Class
