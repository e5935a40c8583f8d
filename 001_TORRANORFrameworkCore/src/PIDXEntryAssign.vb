''' <summary>
''' Pairs an assignment type Guid with two string ids, all set once in the constructor and exposed
''' read-only; PIDXEntry collects these objects in its Assigns list.
''' </summary>
Public Class PIDXEntryAssign
	Private m_AssignType As Guid
	Private m_Id1 As String
	Private m_Id2 As String


	Public Sub New(Type As Guid, Id1 As String, Id2 As String)
		Me.m_AssignType = Type
		Me.m_Id1 = Id1
		Me.m_Id2 = Id2
	End Sub

	Public ReadOnly Property Type As Guid
		Get
			Return Me.m_AssignType
		End Get
	End Property

	Public ReadOnly Property Id1 As String
		Get
			Return Me.m_Id1
		End Get
	End Property

	Public ReadOnly Property Id2 As String
		Get
			Return Me.m_Id2
		End Get
	End Property
End Class
