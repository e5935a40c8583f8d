''' <summary>
''' Links a group (SrcGroupId) to an HID node with a scope, and tests whether other HIDs fall under
''' it. Descent is judged on text: one HID lies below another when its string starts with the
''' other's string plus a hyphen.
''' </summary>
Public Class SecTreeAssignment
    Public Enum TreeScope
        Element = 100               'Genau dieses Objekt, unabhängig von seinen Kindern
        Parent = 110                'Genau ein Parent
        Children = 120              'Alle Kinder (alle Ebenen) dieses Objekt
        Subtree = 130               'Das Objekt und alle seine Kinder
        Exclude = 140               'Direktes Ausschliessen
    End Enum

    Private m_Id As Integer
    Private m_Scope As TreeScope
    Private m_Hid As HID
    Private m_SrcGroupId As Integer

    Public Sub New(id As Integer, Scope As TreeScope, Hid As HID, SrcGroupId As Integer)
        m_Id = id
        m_Scope = Scope
        m_Hid = Hid
        m_SrcGroupId = SrcGroupId
    End Sub

    ''' <summary>
    ''' Paths that do not return yield False, so Exclude and any failed level test answer False. For
    ''' Subtree at 1-2, both 1-2 and 1-2-7 match. 1-20 fails because it does not start with "1-2-".
    ''' </summary>
    Public Function IsHidInScope(Hid As HID) As Boolean
        Select Case m_Scope
            Case TreeScope.Subtree
                If (m_Hid.Level <= Hid.Level) Then
                    If (m_Hid = Hid) Then
                        Return True
                    Else
                        Return Left(Hid.ToString, Len(m_Hid.ToString) + 1) = m_Hid.ToString + "-"
                    End If
                End If
            Case TreeScope.Element
                Return (m_Hid = Hid)
            ' Matches only HIDs exactly one level deeper that start with this HID's text plus a
            ' hyphen; deeper descendants do not match.
            Case TreeScope.Children
                If (m_Hid.Level + 1 = Hid.Level) Then
                    Return Left(Hid.ToString, Len(m_Hid.ToString) + 1) = m_Hid.ToString + "-"
                End If
            ' Matches the single HID one level up that has this HID as a direct child, e.g. 1-2
            ' for an assignment at 1-2-7.
            Case TreeScope.Parent
                If (m_Hid.Level - 1 = Hid.Level) Then
                    Return Left(m_Hid.ToString, Len(Hid.ToString) + 1) = Hid.ToString + "-"
                End If
        End Select
    End Function

    ''' <summary>
    ''' Applies only to Exclude assignments and uses the Subtree rule, covering the HID and
    ''' everything below it. Other scopes return False.
    ''' </summary>
    Public Function IsHidExcluded(hid As HID) As Boolean
        If (m_Scope = TreeScope.Exclude) Then
            If (m_Hid.Level <= hid.Level) Then
                If (m_Hid = hid) Then
                    Return True
                Else
                    Return Left(hid.ToString, Len(m_Hid.ToString) + 1) = m_Hid.ToString + "-"
                End If
            End If
        End If
    End Function

    Public ReadOnly Property SrcGroupId As Integer
        Get
            Return m_SrcGroupId
        End Get
    End Property

    Public ReadOnly Property Scope As TreeScope
        Get
            Return m_Scope
        End Get
    End Property

    Public ReadOnly Property HID As HID
        Get
            Return m_Hid
        End Get
    End Property

    Public ReadOnly Property Id As Integer
        Get
            Return m_Id
        End Get
    End Property

End Class
