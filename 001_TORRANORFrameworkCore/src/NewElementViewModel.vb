' Backs a dialog for creating a new element below a root node. The view binds HID, name, amount
' and other inputs. Setters that can change validity call RaiseCanExecuteChanged, so the save
' command re-queries OnCanSave. OnCanSave and the HID column of IDataErrorInfo both run
' ValidateHID. It checks the amount, whether a key is present and free of bad characters, whether
' the key already exists in the data source, and the user's rights, and records the outcome in
' m_Error through SetError. A preset NewHID replaces the typed key and makes the HID field
' read-only. Saving itself only sets the close and result flags and raises the base OK event.
Imports ISH.BLL
Imports ISH.Datalayer
Imports PMRuntime.ClientInterface
Imports System.ComponentModel
Imports Microsoft.Practices.Prism.Commands
Imports System.Resources
Imports System.Windows

Public Class NewElementViewModel
    Inherits DialogViewModel
    Implements IDataErrorInfo

#Region "Commands"

    ''' <summary>
    ''' Save command whose CanExecute is OnCanSave, so it is enabled only while ValidateHID returns
    ''' an empty string.
    ''' </summary>
    Private m_SaveCommand As DelegateCommand(Of Object)

#End Region

#Region "Errors"
    ''' <summary>
    ''' Error-Property in Kombination mit dem IDataErrorInfo-Interface ermöglicht ein fehler handling.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Error As String

#End Region

#Region "Backing-Fields for Properties"
    ''' <summary>
    ''' Root HID, HID des Knotens, unterhalb von welchen das neue Element zugeordnet werden soll.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_RootHID As String
    ''' <summary>
    ''' Type GUID des neuen Elements
    ''' </summary>
    ''' <remarks></remarks>
    Private m_TypeUid As Guid
    ''' <summary>
    ''' HID des neuen Elements
    ''' </summary>
    ''' <remarks></remarks>
    Private m_HID As String
    ''' <summary>
    ''' Name des neuen Elements
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Name As String
    ''' <summary>
    ''' Beschreibung des neuen Elements
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Description As String
    ''' <summary>
    ''' Kommentar zum neuen Element
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Comment As String
    ''' <summary>
    ''' Seriennummer zum neuen Element
    ''' </summary>
    ''' <remarks></remarks>
    Private m_SerialNr As String
    ''' <summary>
    ''' Anzahl der Elements
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Amount As String
    ''' <summary>
    ''' Flag, ob das neue Element mehrfach angelegt werden soll.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_MultiCreate As Boolean
    ''' <summary>
    ''' Begrenzungszeichen zwischen dem Prefix (HID des neuen Elements) und dem Suffix (fortlaufende Nummer)
    ''' </summary>
    ''' <remarks>Wird für das Mehrfachanlegen von Elementen verwendet.</remarks>
    Private m_MultiCreateDelimiter As String
    ''' <summary>
    ''' Flag definiert, ob beim anlegen eine Vorlage "UseTemplate" verwendet werden soll.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_UseTemplate As Boolean

#End Region

    Public Sub New(ds As ISH.XMLStructure.ISHDataSource, appSpace As ApplicationSpace)
        m_ds = ds
        m_AppSpace = appSpace
        ' m_Amount is a String, so the integer 1 is stored as "1", which passes both amount checks
        ' by default.
        m_Amount = 1
        m_SaveCommand = New DelegateCommand(Of Object)(AddressOf OnSave, AddressOf OnCanSave)
        MultiCreateDelimiter = "_"
        ' Both flags stay False until OnSave sets them just before raising OK.
        Me.m_CloseOnOK = False
        Me.m_DialogResult = False
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Prefix für die HID Eingabe
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property RootHID As String
        Get
            ' In VB, comparing Nothing with String.Empty counts as equal, so an unset root yields
            ' "". A root of "A1" yields "A1-", the prefix shown before the typed key.
            If m_RootHID <> String.Empty Then
                Return m_RootHID & "-"
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            m_RootHID = value
        End Set
    End Property

    Public Property NewHID As String

    Public Property TypeUid As Guid
        Get
            Return m_TypeUid
        End Get
        Set(value As Guid)
            m_TypeUid = value
            ' Picking a known type prefills Name with the type's name, and the Name setter then
            ' raises its change and re-queries the save command. An unknown GUID keeps the current
            ' name.
            If m_AppSpace.ObjectTypes.ContainsKey(m_TypeUid) = True Then
                With m_AppSpace.ObjectTypes(m_TypeUid)
                    Me.Name = .Name
                End With
            End If
        End Set
    End Property

    Public ReadOnly Property IsHIDReadOnly As Boolean
        Get
            ' A preset key (non-empty NewHID) locks the HID input.
            Return Me.NewHID <> String.Empty
        End Get
    End Property

    Public ReadOnly Property IsRootHIDVisible As Windows.Visibility
        Get
            If m_RootHID <> String.Empty Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public Property HID As String
        Get
            If NewHID <> String.Empty Then
                ' With a preset key, the typed value in m_HID is not shown; the Part of a HID
                ' built from NewHID is shown instead.
                Return New HID(NewHID).Part
            Else
                Return m_HID
            End If
        End Get
        Set(value As String)
            m_HID = value
            OnPropertyChanged("HID")
            ' Changing the key can change ValidateHID's result, so the save command's enabled
            ' state is re-queried. Comment, Description and SerialNr skip this step.
            m_SaveCommand.RaiseCanExecuteChanged()
        End Set
    End Property

    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
            OnPropertyChanged("Name")
            m_SaveCommand.RaiseCanExecuteChanged()
        End Set
    End Property

    Public Property Comment As String
        Get
            Return m_Comment
        End Get
        Set(value As String)
            m_Comment = value
            OnPropertyChanged("Comment")
        End Set
    End Property

    Public Property Description As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            m_Description = value
            OnPropertyChanged("Description")
        End Set
    End Property

    Public Property SerialNr As String
        Get
            Return m_SerialNr
        End Get
        Set(value As String)
            m_SerialNr = value
            OnPropertyChanged("SerialNr")
        End Set
    End Property

    Public Property Amount As String
        Get
            Return m_Amount
        End Get
        Set(value As String)
            m_Amount = value
            OnPropertyChanged("Amount")
            m_SaveCommand.RaiseCanExecuteChanged()
        End Set
    End Property

    Public ReadOnly Property ObjectTypeFields As Dictionary(Of String, ObjectTypeFieldDefinition)
        Get
            Dim lst As New Dictionary(Of String, ObjectTypeFieldDefinition)
            ' Builds a new dictionary keyed by field name on every read. Two fields with the same
            ' Name would make Add throw.
            For Each field In m_AppSpace.ObjectTypes(m_TypeUid).Fields.Values
                lst.Add(field.Name, field)
            Next
            Return lst
        End Get
    End Property

    Public Property MultiCreate As Boolean
        Get
            Return m_MultiCreate
        End Get
        Set(value As Boolean)
            m_MultiCreate = value
            OnPropertyChanged("MultiCreate")
            m_SaveCommand.RaiseCanExecuteChanged()
        End Set
    End Property

    Public Property MultiCreateDelimiter As String
        Get
            Return m_MultiCreateDelimiter
        End Get
        Set(value As String)
            m_MultiCreateDelimiter = value
            OnPropertyChanged("MultiCreateDelimiter")
            m_SaveCommand.RaiseCanExecuteChanged()
        End Set
    End Property

    Public Property UseTemplate As Boolean
        Get
            Return m_UseTemplate
        End Get
        Set(value As Boolean)
            m_UseTemplate = value
            OnPropertyChanged("UseTemplate")
            m_SaveCommand.RaiseCanExecuteChanged()
        End Set
    End Property

    Public ReadOnly Property SaveCommand As System.Windows.Input.ICommand
        Get
            Return m_SaveCommand
        End Get
    End Property

#End Region

#Region "Commands"

    Private Function OnCanSave(param As Object) As Boolean
        Return ValidateHID() = String.Empty
    End Function

    Private Sub OnSave(param As Object)
        Try
            ' The close and result flags are set before raising OK, so handlers of the event
            ' already see a successful result. An exception thrown by a handler is caught and
            ' shown in a message box.
            Me.m_CloseOnOK = True
            Me.m_DialogResult = True
            MyBase.RaiseOKEvent(Me, EventArgs.Empty)
        Catch ex As Exception
            MsgBox("Fehler beim speichern der Daten!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Speichern...")
        End Try

    End Sub

#End Region

#Region "IDataErrorInfo Members"

    Public ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return m_Error
        End Get
    End Property

    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Dim Result As String
            Select Case columnName
                Case "HID"
                    Result = ValidateHID()
                Case "Name"
                    ' Nothing also compares equal to String.Empty here, so an unset name is
                    ' flagged too.
                    If m_Name = String.Empty Then
                        Result = "Bitte geben Sie einen Namen ein."
                    Else
                        Result = String.Empty
                    End If
                ' Amount has two rules: this one requires an integer, and ValidateHID requires
                ' a value above 0. "0" or "-3" pass here but block saving. A fractional value
                ' is flagged here and also blocks saving.
                Case "Amount"
                    'Check ob Anzahl eine Interger ist
                    Dim amount As Integer = 1
                    If Integer.TryParse(m_Amount, amount) = False Then
                        Result = "Anzahl muß eine ganze Zahl sein."
                    Else
                        Result = String.Empty
                    End If
                Case Else
                    Result = String.Empty
            End Select

            Return Result
        End Get
    End Property

    Private Function ValidateHID() As String
        Dim HID As String = String.Empty

        ' Builds the full key from the root, a hyphen and the upper-cased input: root "A1" and
        ' input "pump" give "A1-PUMP", and with no root it is just "PUMP". A Nothing input counts
        ' as empty.
        HID = (If(m_RootHID = String.Empty, String.Empty, m_RootHID & "-") + If(m_HID, "").ToUpper())

        Dim amountValue As Integer
        ' The amount is checked first, so an amount of "0" or "abc" blocks saving even while the
        ' key is still empty.
        If Integer.TryParse(m_Amount, amountValue) = False OrElse amountValue <= 0 Then
            Return SetError("Anzahl muß grösser 0 sein.")
        End If

        If NewHID = String.Empty Then
            ' Checked before Contains, so an unset key returns this message instead of reaching a
            ' call on Nothing.
            If m_HID = String.Empty Then
                Return SetError("Bitte geben Sie einen Schlüssel ein.")
            End If
            ' The hyphen is rejected because it is the separator placed between root and key.
            If m_HID.Contains("-") = True Then
                Return SetError("Schlüssel enthält ein ungültiges Zeichen.")
            End If
            If DataElements.SelectElement(m_ds, New HID(HID), "") IsNot Nothing Then
                ' With MultiCreate set, an existing key is not an error and validation goes on to
                ' the rights checks.
                If Me.MultiCreate = False Then
                    Return SetError("Bitte geben Sie einen anderen Schlüssel ein, dieser existiert bereits.")
                End If
            End If
        Else
            'es wurde bereits einer per Default vorgegeben
            HID = NewHID

            ' The preset key is used as is, without root prefix or upper-casing, for this
            ' existence check and for the rights checks below.
            If DataElements.SelectElement(m_ds, New HID(NewHID), "") IsNot Nothing Then
                If Me.MultiCreate = False Then
                    Return SetError("Element kann nicht angelegt werden, Schlüssel existiert bereits.")
                End If
            End If
        End If


        ' Both rights checks use the full key. The first goes through IsHidAssigned, and the
        ' second asks whether command TORRANOR_Object_New is available for this key. Either
        ' failure gives the same message.
        If m_AppSpace.SecurityProvider.IsHidAssigned(HID) = False Then
            Return SetError("Sie haben leider nicht das Rechte ein Element mit diesem Schlüssel anzulegen.")
        End If

        Dim elementNewCmd = m_AppSpace.GetCommand("TORRANOR_Object_New")
        If m_AppSpace.SecurityProvider.IsCommandAviable(elementNewCmd.Id, HID.ToString()) = False Then
            Return SetError("Sie haben leider nicht das Rechte ein Element mit diesem Schlüssel anzulegen.")
        End If

        ' Clearing m_Error on success keeps the Error property in line with the latest validation.
        Return SetError(String.Empty)

    End Function

    ''' <summary>
    ''' Records the message as the object-level Error and returns it, so each exit of ValidateHID
    ''' updates both in one step.
    ''' </summary>
    Private Function SetError(errText As String) As String
        m_Error = errText

        Return errText
    End Function

#End Region

End Class
