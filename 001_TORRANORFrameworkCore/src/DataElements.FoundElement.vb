' Carries the result of an element lookup. A FoundElement pairs identifying values (UID, HID,
' Field and an optional ViewHID) with a display Name, FullName and PIDXEntryState. It is built
' through the NewElement factories rather than by setting each property in turn. Two shared
' instances stand in for "nothing found" and "search in progress".
Imports ISH.XMLStructure
Imports System.Windows
Imports System.Data.OleDb
Imports System.Data.Common

Partial Public Class DataElements
    Inherits Data
    Partial Public Class FoundElement

        Private _Name As String
        Private _FullName As String
        Private _State As PIDXEntryState

        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property
        Public Property FullName() As String
            Get
                Return _FullName
            End Get
            Set(ByVal value As String)
                _FullName = value
            End Set
        End Property
        Public Property State() As PIDXEntryState
            Get
                Return _State
            End Get
            Set(ByVal State As PIDXEntryState)
                _State = State
            End Set
        End Property

        ''' <summary>
        ''' FullName, State and ViewHID keep their defaults here: Nothing for the strings and the
        ''' enum's zero value for State.
        ''' </summary>
        Public Shared Function NewElement(ByVal UID As String, ByVal Field As String, ByVal HID As String, ByVal Name As String) As DataElements.FoundElement
            Return New FoundElement With {.HID = HID, .UID = UID, .Field = Field, .Name = Name}
        End Function

        ''' <summary>
        ''' Builds through the four-argument overload first, so both factories share one initializer
        ''' and differ only in the three assignments below.
        ''' </summary>
        Public Shared Function NewElement(ByVal UID As String, ByVal Field As String, ByVal HID As String, ByVal Name As String, fullName As String, state As PIDXEntryState, viewHID As String) As DataElements.FoundElement
            Dim element As FoundElement = NewElement(UID, Field, HID, Name)
            element.FullName = fullName
            element.State = state
            element.ViewHID = viewHID
            Return element
        End Function

        ''' <summary>
        ''' These shared fields are not ReadOnly and each holds a single instance, so a property set
        ''' on Empty or Search is seen by every code path that uses it.
        ''' </summary>
        Public Shared Empty As FoundElement = DataElements.FoundElement.NewElement(Guid.Empty.ToString, "", String.Empty, "Kein Element gefunden")
        Public Shared Search As FoundElement = DataElements.FoundElement.NewElement(Guid.Empty.ToString, "", String.Empty, "Suche läuft...")
    End Class

    Public Structure ElementCreationActions
        Public Const CREATE As String = "CREATE"
        Private m_Unused As Integer
    End Structure

    ''' <summary>
    ''' Members start at 1, so a Side that is never assigned holds 0 and matches neither member.
    ''' </summary>
    Enum Side
        Left = 1
        Right = 2
    End Enum

End Class
