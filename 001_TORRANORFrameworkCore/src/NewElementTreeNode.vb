' Builds and drives a tree of copy candidates for selected PIDXEntry elements, working out a new
' HID and name for each copy and checking them before the copy is made. A root node, whose Node is
' Nothing, is built from the selection and owns the suspend flags; every other node keeps a
' reference to that root. Editing NewHIDPart makes the root recalculate the whole tree, and
' setting NewHID makes the root revalidate it. CalculateHIDs walks the tree top-down inside a
' transaction that is always rolled back. Each marked node is copied so that its children can
' resolve their parent, and ValidateHID then sets ErrorText per node and reports duplicates across
' the tree.
Imports ISH
Imports ISH.XMLStructure
Imports ISH.Wpf.Controls
Imports ISH.Wpf.Controls.TreeGrid
Imports System.Windows

Public Class NewElementTreeNode
  Inherits TreeNode

  Private m_ds As XMLStructure.ISHDataSource
  ''' <summary>
  ''' Used only by the root constructor to look up built nodes by entry GUID, or by "GUID_k" for
  ''' entries with Amount greater than 1.
  ''' </summary>
  Private m_NewElementNodes As Dictionary(Of String, NewElementTreeNode)
  'root element node, where all children are.
  Private m_RootNode As NewElementTreeNode

  Private m_Node As PIDXEntry 'enthält eine Referenz auf den Original PIDXEntry
  Private m_Ancestor As PIDXEntry 'hier wird das zu verkopierende Element abgelegt
  ''' <summary>
  ''' Entry under which the copies are created; CalculateHIDs passes it as the parent entry for the
  ''' top-level children.
  ''' </summary>
  Private m_Target As PIDXEntry 'hier wird das zu verkopierende Element abgelegt
  Private m_AppSpace As ApplicationSpace
  Private m_NewHIDPart As String
  Private m_NewHID As String
  Private m_ErrorText As String
  ''' <summary>
  ''' Nodes start marked, so a freshly built tree copies everything until the user unmarks nodes.
  ''' </summary>
  Private m_IsMarked As Boolean = True
  Private m_CalcNewHIDsNeeded As Boolean
  ''' <summary>
  ''' Only the root's suspend flags matter: the setters always call into m_RootNode, so these stop
  ''' recursive recalculation and validation while a calculation is running.
  ''' </summary>
  Private m_SuspendValidation As Boolean = False
  Private m_SuspendHIDCalculation As Boolean = False
  Private m_NewName As String

  Public ReadOnly Property Ancestor() As PIDXEntry
    Get
      Return m_Ancestor
    End Get
  End Property

  Public ReadOnly Property Node() As PIDXEntry
    Get
      Return m_Node
    End Get
  End Property

  Public ReadOnly Property Target() As PIDXEntry
    Get
      Return m_Target
    End Get
  End Property

  Public ReadOnly Property RootNode() As NewElementTreeNode
    Get
      Return m_RootNode
    End Get
  End Property

  Public Property NewName As String
    Get
      Return m_NewName
    End Get
    Set(value As String)
      m_NewName = value
      RaisePropertyChanged("NewName")
    End Set
  End Property

  ''' <summary>
  ''' Setting the part triggers a full recalculation from the root. While the root is already
  ''' calculating, that call returns at once because m_SuspendHIDCalculation is set.
  ''' </summary>
  Public Property NewHIDPart As String
    Get
      Return m_NewHIDPart
    End Get
    Set(ByVal value As String)
      m_NewHIDPart = value
      'newHIDs der komplette Branch neu berechnen.
      m_RootNode.CalculateHIDs(m_ds)
      RaisePropertyChanged("NewHIDPart")
    End Set
  End Property

  ''' <summary>
  ''' True when the object type has a NewHid expression, meaning the part is computed and the user
  ''' does not type it.
  ''' </summary>
  Public ReadOnly Property IsNewHIDPartReadonly() As Boolean
    Get
      If m_AppSpace IsNot Nothing AndAlso m_Node IsNot Nothing Then
        Return m_AppSpace.ObjectTypes(m_Node.TypeId).NewHid <> String.Empty
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' The root's ValidateHID does nothing while m_SuspendValidation is set, so assignments made
  ''' during CalculateHID do not validate half-built trees.
  ''' </summary>
  Public Property NewHID As String
    Get
      Return m_NewHID
    End Get
    Set(ByVal value As String)
      m_newHID = value
      'Der Node wurde von Neu berechnet. Das muss auch der Preview angezeigt werden.
      RaisePropertyChanged("NewHID")
      'Nach der Änderung des NewHID sollen alle NewHIDs am Parent geprüft werden.
      m_RootNode.ValidateHID(m_ds, Nothing)
    End Set
  End Property

  Public Property ErrorText As String
    Get
      Return m_ErrorText
    End Get
    Set(ByVal value As String)
      m_ErrorText = value
      RaisePropertyChanged("ErrorText")
    End Set
  End Property

  ''' <summary>
  ''' Marks this node and its unmarked ancestors upward only, without the downward cascade that
  ''' IsMarked does, so marking a child never marks its siblings.
  ''' </summary>
  Public WriteOnly Property IsMarkedParent As Boolean
    Set(ByVal value As Boolean)
      m_IsMarked = value
      m_RootNode.CalcNewHIDsNeeded = True
      If value AndAlso Parent IsNot Nothing AndAlso DirectCast(Parent, NewElementTreeNode).IsMarked = False Then
        DirectCast(Parent, NewElementTreeNode).IsMarkedParent = True
      End If
      RaisePropertyChanged("IsMarked")
    End Set
  End Property

  ''' <summary>
  ''' Marking cascades both ways: marked ancestors are needed for the child to have a parent HID,
  ''' and all descendants follow the new value. The inequality check stops children that already
  ''' match from re-raising events.
  ''' </summary>
  Public Property IsMarked() As Boolean
    Get
      Return m_IsMarked
    End Get
    Set(value As Boolean)
      m_IsMarked = value
      m_RootNode.CalcNewHIDsNeeded = True
      If value AndAlso Parent IsNot Nothing AndAlso DirectCast(Parent, NewElementTreeNode).IsMarked = False Then
        DirectCast(Parent, NewElementTreeNode).IsMarkedParent = True
      End If

      If Children IsNot Nothing AndAlso Children.Count > 0 Then
        For Each TreeNode As NewElementTreeNode In Children
          If TreeNode.IsMarked <> value Then
            TreeNode.IsMarked = value
          End If
        Next
      End If

      RaisePropertyChanged("IsMarked")
    End Set
  End Property

  Public Property CalcNewHIDsNeeded() As Boolean
    Get
      Return m_CalcNewHIDsNeeded
    End Get
    Set(value As Boolean)
      m_CalcNewHIDsNeeded = value
      RaisePropertyChanged("CalcNewHIDsNeeded")
    End Set
  End Property

  ''' <summary>
  ''' The root has no entry, so it shows a fixed label.
  ''' </summary>
  Public Overrides ReadOnly Property Text() As Object
    Get
      If m_Node IsNot Nothing Then
        Return m_Node.Name
      Else
        Return "Ancestor"
      End If
    End Get
  End Property

  Public Overrides ReadOnly Property ShowIcon() As Boolean
    Get
      Return m_AppSpace IsNot Nothing AndAlso m_Node IsNot Nothing AndAlso m_AppSpace.ObjectTypes(m_Node.TypeId).Image IsNot Nothing
    End Get
  End Property

  Public Overrides ReadOnly Property Icon() As Object
    Get
      If m_AppSpace IsNot Nothing AndAlso m_Node IsNot Nothing Then
        Dim objType As ObjectType = m_AppSpace.ObjectTypes(m_Node.TypeId)
        If objType.Image IsNot Nothing Then
          Return objType.Image.Image.Image
        End If
      End If
      Return Nothing
    End Get
  End Property


  ''' <summary>
  ''' Constructor for non-root nodes. The new name defaults to the source entry's name, and node
  ''' must not be Nothing.
  ''' </summary>
  Public Sub New(ByVal ds As XMLStructure.ISHDataSource, _
                 ByVal rootNode As NewElementTreeNode, _
                 ByVal ancestor As PIDXEntry, _
                 ByVal target As PIDXEntry, ByVal node As PIDXEntry, ByVal appSpace As ApplicationSpace)
    m_ds = ds
    m_RootNode = rootNode
    m_Node = node
    m_Ancestor = ancestor
    m_Target = target
    m_AppSpace = appSpace
    m_NewName = node.Name
    IsExpanded = True
  End Sub

  ''' <summary>
  ''' Root constructor. First it picks the top-level children: entries without a parent, or the
  ''' ancestor itself if it is selected, or the selected children of the ancestor. Then it links
  ''' every selected entry under its parent's node.
  ''' </summary>
  Public Sub New(ByVal ds As XMLStructure.ISHDataSource, _
                 ByVal ancestor As PIDXEntry, _
                 ByVal target As PIDXEntry, _
                 ByVal selectedNodes As Dictionary(Of Guid, PIDXEntry), _
                 ByVal appSpace As ApplicationSpace)
    m_ds = ds
    m_AppSpace = appSpace
    m_NewElementNodes = New Dictionary(Of String, NewElementTreeNode) 'als Workarround
    m_Target = target

    If ancestor Is Nothing Then
      For Each entry As PIDXEntry In selectedNodes.Values
        If entry.Parent Is Nothing Then
          Dim node As NewElementTreeNode = New NewElementTreeNode(ds, Me, ancestor, target, entry, m_AppSpace)
          Me.Children.Add(node)
          m_NewElementNodes.Add(entry.GUID, node)
        End If
      Next
    Else
      ' The selection dictionary is keyed by Guid, while PIDXEntry.GUID is a string, hence the
      ' conversion here.
      If selectedNodes.ContainsKey(New Guid(ancestor.GUID)) Then
        'Der selektierte Node ist er auf dem kopiert werden soll gehört zu den zu Kopierenden Elementen. 
        Dim node As NewElementTreeNode = New NewElementTreeNode(ds, Me, ancestor, target, ancestor, m_AppSpace)
        Me.Children.Add(node)
        m_NewElementNodes.Add(ancestor.GUID, node)
      Else
        For Each entry As PIDXEntry In selectedNodes.Values
          If ancestor.GUID = entry.Parent.GUID Then
            Dim node As NewElementTreeNode = New NewElementTreeNode(ds, Me, ancestor, target, entry, m_AppSpace)
            Me.Children.Add(node)
            m_NewElementNodes.Add(entry.GUID, node)
          End If
        Next
      End If
    End If

    ' Building the tree sets no HIDs, but validation stays suspended while nodes are wired up.
    m_SuspendValidation = True

    For Each entry As PIDXEntry In selectedNodes.Values
      If Not m_NewElementNodes.ContainsKey(entry.GUID) Then

        ' An entry with Amount 3 and GUID G gets three separate nodes keyed "G_1", "G_2" and
        ' "G_3", so three copies are made under the same parent.
        If entry.Amount > 1 Then
          For k = 1 To entry.Amount
            Dim node As NewElementTreeNode = New NewElementTreeNode(ds, Me, ancestor, target, entry, m_AppSpace)
            m_NewElementNodes.Add(entry.GUID & "_" & CStr(k), node)
          Next
        Else
          Dim node As NewElementTreeNode = New NewElementTreeNode(ds, Me, ancestor, target, entry, m_AppSpace)
          m_NewElementNodes.Add(entry.GUID, node)
        End If
      End If

      'Wenn der Parent Node nicht zu Verkopierenden Nodes gehört:
      If Not (entry.Parent Is Nothing) AndAlso Not m_NewElementNodes.ContainsKey(entry.Parent.GUID) Then
        Dim node As NewElementTreeNode = New NewElementTreeNode(ds, Me, ancestor, target, entry.Parent, m_AppSpace)
        m_NewElementNodes.Add(entry.Parent.GUID, node)
      End If

      If entry.Amount > 1 Then
        For k = 1 To entry.Amount
          ' A node that already has a parent, such as a top-level child added above, is not
          ' attached a second time.
          If m_NewElementNodes(entry.GUID & "_" & CStr(k)).Parent Is Nothing Then
            m_NewElementNodes(entry.Parent.GUID).Children.Add(m_NewElementNodes(entry.GUID & "_" & CStr(k)))
          End If
        Next
      Else
        If m_NewElementNodes(entry.GUID).Parent Is Nothing Then
          m_NewElementNodes(entry.Parent.GUID).Children.Add(m_NewElementNodes(entry.GUID))
        End If
      End If
    Next

    m_SuspendValidation = False
  End Sub

  ''' <summary>
  ''' Deep-copies the subtree with the same root, entries and name. Marks, HID parts and errors are
  ''' not carried over, so the copy starts marked and uncalculated.
  ''' </summary>
  Public Function Copy() As NewElementTreeNode
    Dim copyNode As NewElementTreeNode = New NewElementTreeNode(m_ds, m_RootNode, m_Ancestor, m_Target, m_Node, m_AppSpace)
    copyNode.NewName = m_NewName
    For Each childNode As NewElementTreeNode In Children
      copyNode.Children.Add(childNode.Copy)
    Next
    Return copyNode
  End Function
  ''' <summary>
  ''' Diese Version von die Nodes, die keine Views sind, also keine PIDXViewEntry haben.
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub CalculateNewHIDPart2()
    Dim objType As ObjectType = m_AppSpace.ObjectTypes(m_Node.TypeId)
    If objType.NewHid <> String.Empty Then
      If TypeOf (Parent) Is NewElementTreeNode Then
        Dim parentNode As NewElementTreeNode = CType(Parent, NewElementTreeNode)
        Dim newHIDPartValue As String = objType.GetNewHid(m_ds, parentNode.NewHID)
        If newHIDPartValue <> String.Empty Then
          ' GetNewHid yields a full HID; only its last level is kept as the part.
          newHIDPartValue = HID.GetHIDPart(newHIDPartValue, New HID(newHIDPartValue).Level)
        End If
        NewHIDPart = newHIDPartValue
      End If
    End If
  End Sub

  ''' <summary>
  ''' Only the root does the work, and only once at a time. The transaction lets each CopyElement
  ''' create real rows that children can select as their parent. Rolling it back afterwards discards
  ''' those trial copies, even when a child throws, because the exception is only logged.
  ''' </summary>
  Public Sub CalculateHIDs(ByVal ds As ISHDataSource)
    If m_Node Is Nothing AndAlso Not m_SuspendHIDCalculation Then
      'Root von der aktuellen Node

      m_SuspendHIDCalculation = True
      m_SuspendValidation = True
      ds.OpenConnection()
      ds.BeginTransaction()
      Try
        For Each child As NewElementTreeNode In Children
          child.CalculateHID(m_ds, m_Target)
        Next
      Catch ex As Exception
        LogHandler.LogError(GetType(NewElementTreeNode), "Error in calculation newHID expressions.", ex)
      End Try

      ds.RollbackTransaction()
      ds.CloseConnection()
      m_SuspendHIDCalculation = False
      m_SuspendValidation = False
      ' Validation runs once at the end, after both flags are cleared, instead of once per NewHID
      ' assignment.
      ValidateHID(m_ds, Nothing)
    End If
  End Sub

  ''' <summary>
  ''' Versuch zu sehen, ob die einzige verantwortung der CalculateHID die Berechnung des NewHIDs ist.
  ''' Cash wird ausser acht gelassen.
  ''' </summary>
  ''' <param name="ds"></param>
  ''' <remarks></remarks>
  Friend Sub CalculateHID(ByVal ds As ISHDataSource)
    RootNode.m_SuspendHIDCalculation = True
    RootNode.m_SuspendValidation = True

    ds.OpenConnection()
    ds.BeginTransaction()
    'Wenn parentPidxEntry nicht vorhanden, dann muss versucht werden von ds laden?
    CalculateHID(ds, Nothing)
    ds.RollbackTransaction()
    ds.CloseConnection()

    RootNode.m_SuspendHIDCalculation = False
    RootNode.m_SuspendValidation = False
  End Sub

  ''' <summary>
  ''' Recursive worker. An unmarked node clears its HIDs and passes Nothing down, so its children
  ''' fall back to this node's now-empty NewHID. A marked node derives its NewHID, creates a trial
  ''' copy and hands that copy to its children as their parent entry.
  ''' </summary>
  Protected Sub CalculateHID(ByVal ds As XMLStructure.ISHDataSource, ByVal parentPIDXEntry As PIDXEntry)
    If IsMarked = False Then
      NewHIDPart = String.Empty
      NewHID = String.Empty
      For Each child As NewElementTreeNode In Children
        child.CalculateHID(ds, Nothing)
      Next
    Else
      Dim newHIDParent As String = ""
      Dim elementHIDParent As String = ""
      If parentPIDXEntry Is Nothing Then
        If Parent IsNot Nothing AndAlso TypeOf (Parent) Is NewElementTreeNode Then
          Dim parentNode As NewElementTreeNode = CType(Parent, NewElementTreeNode)
          newHIDParent = parentNode.NewHID
        End If
      Else
        ' A view entry with CreateParent_HID puts the new element under that HID, and its own HID
        ' is passed on as the view parent for the NewHid expression.
        If TypeOf (parentPIDXEntry) Is PIDXViewEntry Then
          If (CType(parentPIDXEntry, PIDXViewEntry).CreateParent_HID <> String.Empty) Then
            Dim pidxVE As PIDXViewEntry = CType(parentPIDXEntry, PIDXViewEntry)
            newHIDParent = pidxVE.CreateParent_HID
            elementHIDParent = parentPIDXEntry.HID
          Else
            newHIDParent = parentPIDXEntry.HID
          End If
        Else
          newHIDParent = parentPIDXEntry.HID
        End If
      End If

      Dim objType As ObjectType = m_AppSpace.ObjectTypes(m_Node.TypeId)
      ' A computed part is cleared so it is always re-evaluated. A user-typed part is kept when
      ' the type has no expression.
      If objType.NewHid <> String.Empty Then
        NewHIDPart = String.Empty
      End If

      If NewHIDPart = String.Empty AndAlso objType.NewHid <> String.Empty Then
        NewHIDPart = CType(CalculateNewHIDPart(newHIDParent, elementHIDParent), String)
      End If

      ' With an empty part, nothing is copied and the children are not recalculated, so they keep
      ' their previous values.
      If NewHIDPart <> String.Empty Then
        If newHIDParent <> String.Empty Then
          ' A node with parent HID P and part X gets HID.Combine(P, X); a node without a parent
          ' HID uses the part alone.
          NewHID = CType(HID.Combine(newHIDParent, NewHIDPart), String)
        Else
          NewHID = NewHIDPart
        End If
        DataElements.CopyElement(ds, m_AppSpace, m_Node.HID, NewHID, NewName, False, False, m_AppSpace.SecurityProvider.UID, False)

        Dim nodeForHID As PIDXEntry
        ' Reads back the copy just made, so children compute against the real new element within
        ' the open transaction.
        nodeForHID = DataElements.SelectElement(ds, New HID(NewHID), "")

        For Each child As NewElementTreeNode In Children
          child.CalculateHID(ds, nodeForHID)
        Next
      End If
    End If
  End Sub

  Private Function CalculateNewHIDPart(ByVal parentHID As String) As Object
    Return CalculateNewHIDPart(parentHID, "")
  End Function

  ''' <summary>
  ''' Evaluates the type's NewHid expression for the given parent and view parent, then reduces the
  ''' result to its last-level part. An empty result stays empty.
  ''' </summary>
  Private Function CalculateNewHIDPart(ByVal parentHID As String, ByVal parentViewHid As String) As Object
    Dim newHIDValue As String = m_AppSpace.ObjectTypes(m_Node.TypeId).GetNewHid(m_ds, parentHID, parentViewHid)
    If newHIDValue <> String.Empty Then
      newHIDValue = HID.GetHIDPart(newHIDValue, New HID(newHIDValue).Level)
    End If
    Return newHIDValue
  End Function

  ''' <summary>
  ''' Non-root nodes collect themselves and their descendants into nodes and set their own
  ''' ErrorText. The root builds the list, then flags duplicate NewHIDs. When validation is
  ''' suspended, nothing is checked and the function returns the default False.
  ''' </summary>
  Public Function ValidateHID(ByVal ds As XMLStructure.ISHDataSource, ByVal nodes As List(Of NewElementTreeNode)) As Boolean
    If Not m_SuspendValidation Then
      Dim valid As Boolean = True

      If m_Node IsNot Nothing Then
        nodes.Add(Me)
        ' Unmarked nodes are always valid and keep an empty NewHID, so they never count as
        ' duplicates.
        If IsMarked = False Then
          ErrorText = ""
          valid = True
        ElseIf NewHIDPart = String.Empty AndAlso Not IsNewHIDPartReadonly Then
          ErrorText = "Eingabe erforderlich."
          valid = False
        Else
          If NewHIDPart <> String.Empty AndAlso Not IsNewHIDPartReadonly Then
            Dim objType As ObjectType = m_AppSpace.ObjectTypes.Item(Node.TypeId)
            ' Uses the VB Like operator, so the pattern follows Like wildcard syntax.
            If objType.NewHidPattern <> String.Empty AndAlso Not (NewHIDPart Like objType.NewHidPattern) Then
              ErrorText = "Eingabe üngültig. Bitte geben Sie den Schlüssel in folgendem Format ein: " & objType.NewHidPattern
              valid = False
            End If
          End If

          If valid Then
            If Me.NewHID = String.Empty Then
              ErrorText = "Es wurde noch kein neuer Elementschlüssel bereitgestellt."
              valid = False
            Else
              'prüfen, ob es irgendein anderes Element mit demselben newHID gibt.'
              If DataElements.SelectElement(ds, New HID(Me.NewHID), "") IsNot Nothing Then
                ErrorText = "Dieser Schlüssel existiert bereits."
                valid = False
              Else
                Dim newHID1 As HID = New HID(NewHID)
                ' A level-0 HID needs no assigned HID if the user has the add-root command. Any
                ' other HID has to be assigned to the user.
                If (newHID1.Level <> 0 OrElse Not m_AppSpace.SecurityProvider.IsCommandAviable("TORRANOR_Object_AddRoot")) _
                AndAlso Not m_AppSpace.SecurityProvider.IsHidAssigned(New HID(NewHID)) Then ' Sicherheitslücke geschlossen.
                  ErrorText = "Sie haben leider keine Rechte um ein Element mit diesem Schlüssel zu erstellen."
                  valid = False
                Else
                  ErrorText = ""
                End If
              End If
            End If
          End If
        End If

        For Each child As TreeNode In Children
          ' And, not AndAlso, so every child is validated and gets its ErrorText even after one
          ' child has already failed.
          valid = valid And DirectCast(child, NewElementTreeNode).ValidateHID(ds, nodes)
        Next
      Else
        Dim childrenNodes As List(Of NewElementTreeNode) = New List(Of NewElementTreeNode)
        For Each child As TreeNode In Children
          valid = valid And DirectCast(child, NewElementTreeNode).ValidateHID(ds, childrenNodes)
        Next

        ' Groups all collected nodes by NewHID. Any non-empty HID shared by two or more nodes
        ' marks each of them, overwriting any earlier error text.
        Dim doublets = From node In childrenNodes
                       Group By NewHID = node.NewHID
                       Into dbl = Group
                       Select dbl, NewHID

        Dim errornousNodes = From dubl In doublets Where dubl.NewHID <> String.Empty AndAlso dubl.dbl.Count > 1

        If errornousNodes.Count > 0 Then

          For Each dbl In errornousNodes
            For Each doubletNode In dbl.dbl
              doubletNode.ErrorText = "Schlüssel ist nicht eindeutig."
            Next
          Next

          valid = False
        End If
      End If
      Return valid
    End If
  End Function

End Class
