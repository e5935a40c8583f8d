' Dialog view model that collects the key, name, amount and related data for creating new
' elements, and offers a save command that is enabled only while validation passes. Setters that
' affect validity raise change notifications and make the save command re-query OnCanSave.
' OnCanSave runs ValidateHID, which checks the amount, the key characters, whether the element
' already exists in the data source, and the user's permissions. Each check records its outcome
' through SetError for the IDataErrorInfo Error property, and the same check answers the
' NewHIDPart column for bound error display.
Imports System.ComponentModel
Imports System.Windows
Imports Microsoft.Practices.Prism.Commands
Public Class MultiNewElementViewModel :
  Inherits DialogViewModel :
  Implements IDataErrorInfo
#Region "Members"
  Private m_SaveCommand As DelegateCommand(Of Object)
  Private m_Error As String
  Private m_RootHID As String
  Private m_NewHIDPart As String
  Private m_IsNewHIDPartReadOnly As Boolean
  Private m_TypeUid As Guid
  Private m_Name As String
  Private m_Description As String
  Private m_Comment As String
  Private m_SerialNr As String
  Private m_Amount As String
  Private m_MultiCreate As Boolean
  Private m_MultiCreateDelimiter As String
  Private m_IsNewTemplateElement As Boolean

#End Region
#Region "Construction"
  ''' <summary>
  ''' The amount starts as the string "1" through implicit conversion. The delimiter is assigned
  ''' through its property only after the save command exists, because that setter calls
  ''' RaiseCanExecuteChanged on it. Clearing m_CloseOnOK keeps the dialog open until OnSave sets it.
  ''' </summary>
  Public Sub New(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal appSpace As ApplicationSpace)
    m_ds = ds
    m_AppSpace = appSpace
    m_Amount = 1
    m_SaveCommand = New DelegateCommand(Of Object)(AddressOf OnSave, AddressOf OnCanSave)
    MultiCreateDelimiter = "_"
    m_CloseOnOK = False
    m_DialogResult = False
  End Sub
#End Region
#Region "Public Properties"
  ''' <summary>
  ''' The getter appends the separator, so a root of "A" reads as "A-". In VB an empty string and
  ''' Nothing compare equal with the = and &lt;&gt; operators, so a Nothing root also reads as "".
  ''' The setter notifies NewHID because NewHID is derived from the root.
  ''' </summary>
  Public Property RootHID() As String
    Get
      If m_RootHID <> String.Empty Then
        Return m_RootHID & "-"
      Else
        Return ""
      End If
    End Get
    Set(ByVal value As String)
      m_RootHID = value
      OnPropertyChanged("NewHID")
      OnPropertyChanged("RootHID")
    End Set
  End Property
  Public Property NewHIDPart() As String
    Get
      Return m_NewHIDPart
    End Get
    Set(ByVal value As String)
      m_NewHIDPart = value
      OnPropertyChanged("NewHIDPart")
      OnPropertyChanged("NewHID")
      m_SaveCommand.RaiseCanExecuteChanged()
    End Set
  End Property
  ''' <summary>
  ''' Without a root, the key is just the typed part.
  ''' </summary>
  Public ReadOnly Property NewHID() As String
    Get
      Dim result As String = ""
      If RootHID = String.Empty Then
        result = NewHIDPart
      Else
        ' The getter's trailing dash is trimmed before combining. For example, root "A" and part
        ' "B" give HID.Combine("A", "B").
        result = HID.Combine(RootHID.TrimEnd(New Char() {"-"}), NewHIDPart)
      End If
      ' Template keys get an "@" prefix unless they already have one. A Nothing result becomes
      ' "@".
      If IsNewTemplateElement Then
        If result Is Nothing OrElse Not result.StartsWith("@") Then result = "@" & result
      End If
      Return result
    End Get
  End Property
  Public Property IsNewHIDPartReadOnly() As Boolean
    Get
      Return m_IsNewHIDPartReadOnly
    End Get
    Set(ByVal value As Boolean)
      m_IsNewHIDPartReadOnly = value
      OnPropertyChanged("IsNewHIDPartReadOnly")
    End Set
  End Property
  ''' <summary>
  ''' Collapsed when the root is empty or Nothing, matching the condition in the RootHID getter.
  ''' </summary>
  Public ReadOnly Property IsRootHIDVisible() As Visibility
    Get
      If m_RootHID <> String.Empty Then
        Return Visibility.Visible
      Else
        Return Visibility.Collapsed
      End If
    End Get
  End Property
  ''' <summary>
  ''' When the type is known, its name becomes the default Name. That assignment raises Name's
  ''' notification and re-queries the save command.
  ''' </summary>
  Public Property TypeUid() As Guid
    Get
      Return m_TypeUid
    End Get
    Set(ByVal value As Guid)
      m_TypeUid = value
      If m_AppSpace.ObjectTypes.ContainsKey(m_TypeUid) Then
        Name = m_AppSpace.ObjectTypes(m_TypeUid).Name
      End If
    End Set
  End Property
  Public Property Name() As String
    Get
      Return m_Name
    End Get
    Set(ByVal value As String)
      m_Name = value
      OnPropertyChanged("Name")
      m_SaveCommand.RaiseCanExecuteChanged()
    End Set
  End Property
  Public Property Comment() As String
    Get
      Return m_Comment
    End Get
    Set(ByVal value As String)
      m_Comment = value
      OnPropertyChanged("Comment")
    End Set
  End Property
  Public Property Description() As String
    Get
      Return m_Description
    End Get
    Set(ByVal value As String)
      m_Description = value
      OnPropertyChanged("Description")
    End Set
  End Property
  Public Property SerialNr() As String
    Get
      Return m_SerialNr
    End Get
    Set(ByVal value As String)
      m_SerialNr = value
      OnPropertyChanged("SerialNr")
    End Set
  End Property
  Public Property Amount() As String
    Get
      Return m_Amount
    End Get
    Set(ByVal value As String)
      m_Amount = value
      OnPropertyChanged("Amount")
      m_SaveCommand.RaiseCanExecuteChanged()
    End Set
  End Property
  ''' <summary>
  ''' A new dictionary is built on each read, and the first definition wins for a duplicate field
  ''' name. Unlike the TypeUid setter, this does not check that the type is known.
  ''' </summary>
  Public ReadOnly Property ObjectTypeFields() As Dictionary(Of String, ObjectTypeFieldDefinition)
    Get
      Dim FieldDefinitions As New Dictionary(Of String, ObjectTypeFieldDefinition)
      For Each def As ObjectTypeFieldDefinition In m_AppSpace.ObjectTypes(m_TypeUid).Fields.Values
        If Not FieldDefinitions.ContainsKey(def.Name) Then
          FieldDefinitions.Add(def.Name, def)
        End If
      Next
      Return FieldDefinitions
    End Get
  End Property
  Public Property MultiCreate() As Boolean
    Get
      Return m_MultiCreate
    End Get
    Set(ByVal value As Boolean)
      m_MultiCreate = value
      OnPropertyChanged("MultiCreate")
      m_SaveCommand.RaiseCanExecuteChanged()

    End Set
  End Property
  Public Property MultiCreateDelimiter() As String
    Get
      Return m_MultiCreateDelimiter
    End Get
    Set(ByVal value As String)
      m_MultiCreateDelimiter = value
      OnPropertyChanged("MultiCreateDelimiter")
      m_SaveCommand.RaiseCanExecuteChanged()
    End Set
  End Property
  Public Property IsNewTemplateElement() As Boolean
    Get
      Return m_IsNewTemplateElement
    End Get
    Set(ByVal value As Boolean)
      m_IsNewTemplateElement = value
      OnPropertyChanged("IsNewTemplateElement")
      m_SaveCommand.RaiseCanExecuteChanged()
    End Set
  End Property

  Public ReadOnly Property SaveCommand As System.Windows.Input.ICommand
    Get
      Return m_SaveCommand
    End Get
  End Property

#End Region
  ''' <summary>
  ''' Validation here also updates m_Error as a side effect.
  ''' </summary>
  Private Function OnCanSave(ByVal param As Object) As Boolean
    Return ValidateHID() = String.Empty
  End Function
  ''' <summary>
  ''' The close and result flags are set before the OK event is raised. An exception from a handler
  ''' is shown in a message box instead of being propagated.
  ''' </summary>
  Private Sub OnSave(ByVal param As Object)
    Try
      m_CloseOnOK = True
      m_DialogResult = True
      RaiseOKEvent(Me, EventArgs.Empty)
    Catch ex As Exception
      MsgBox("Fehler beim speichern der Daten!" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Speichern...")
    End Try
  End Sub
#Region "IDataErrorInfo"
  Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.[Error]
    Get
      Return m_Error
    End Get
  End Property
  ''' <summary>
  ''' Name and Amount are checked here only. Any key or amount failure reported by ValidateHID
  ''' appears on the NewHIDPart column.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
    Get
      Select Case columnName
        Case "NewHIDPart"
          Return ValidateHID()
        Case "Name"
          If m_Name = String.Empty Then
            Return "Bitte geben Sie einen Namen ein."
          End If
        Case "Amount"
          ' This check only tests that the amount parses, so "0" passes here. ValidateHID rejects
          ' it.
          Dim Value As Integer = 1
          If Not Int32.TryParse(m_Amount, Value) Then
            Return "Anzahl muß eine ganze Zahl sein."
          End If
      End Select
      Return String.Empty
    End Get
  End Property
  Private Function ValidateHID() As String
    Dim amountValue As Integer
    ' "abc", "0" and "-2" fail here, and "3" passes.
    If Not Int32.TryParse(m_Amount, amountValue) OrElse amountValue <= 0 Then
      Return SetError("Anzahl muß grösser 0 sein.")
    End If
    ' A read-only key part was not typed by the user, so the emptiness and character checks are
    ' skipped. An existing element blocks creation only when MultiCreate is off.
    If Me.IsNewHIDPartReadOnly Then
      Dim dataElement = TORRANOR.Framework.Core.DataElements.SelectElement(m_ds, New HID(NewHID), "")
      If dataElement IsNot Nothing AndAlso Not MultiCreate Then
        Return SetError("Element kann nicht angelegt werden, Schlüssel existiert bereits.")
      End If
    Else

      If NewHIDPart = String.Empty Then
        Return SetError("Bitte geben Sie einen Schlüssel ein.")
      End If
      ' "-" is the root separator that NewHID relies on, and "@" is the template prefix, so
      ' neither may appear in the typed part.
      If NewHIDPart.Contains("-") Or NewHIDPart.Contains("@") Then
        Return SetError("Schlüssel enthält ein ungültiges Zeichen.")
      End If
      Dim dataElement = TORRANOR.Framework.Core.DataElements.SelectElement(m_ds, New HID(NewHID), "")
      If dataElement IsNot Nothing AndAlso Not MultiCreate Then
        Return SetError("Bitte geben Sie einen anderen Schlüssel ein, dieser existiert bereits.")
      End If
    End If
    ' Template elements skip both permission checks.
    If Not m_AppSpace.SecurityProvider.IsHidAssigned(NewHID) AndAlso Not Me.IsNewTemplateElement Then
      Return SetError("Sie haben leider nicht das Rechte ein Element mit diesem Schlüssel anzulegen.")
    End If

    If Not Me.IsNewTemplateElement Then
      ' Non-template elements also need the new-object command to be available for this key.
      Dim cmdNewObject = m_AppSpace.GetCommand("TORRANOR_Object_New")
      If Not m_AppSpace.SecurityProvider.IsCommandAviable(cmdNewObject.Id, NewHID.ToString) Then
        Return SetError("Sie haben leider nicht das Rechte ein Element mit diesem Schlüssel anzulegen.")
      End If
    End If
    ' A pass clears the stored error, so Error becomes empty again.
    Return SetError(String.Empty)
  End Function
  ''' <summary>
  ''' Stores the message for the Error property and returns it, so each check can report and exit in
  ''' one statement.
  ''' </summary>
  Private Function SetError(ByVal errText As String) As String
    m_Error = errText
    Return errText
  End Function
#End Region
End Class
