' Stand-in for the host's keyed list (ISH.ISHCollections.ISHHashArrayList): items in order, found by index or by key
' (a key's text, case-insensitive, so a Guid finds the item added under its string).
Namespace ISH.ISHCollections

    Public Class ISHHashArrayList
        Implements IEnumerable

        Private ReadOnly m_Keys As New List(Of String)
        Private ReadOnly m_Items As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub Add(value As Object, key As Object)
            m_Items.Add(key.ToString, value)
            m_Keys.Add(key.ToString)
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Object
            Get
                Return m_Items(m_Keys(index))
            End Get
        End Property

        Default Public ReadOnly Property Item(key As Object) As Object
            Get
                Dim value As Object = Nothing
                m_Items.TryGetValue(key.ToString, value)
                Return value
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return m_Keys.Count
            End Get
        End Property

        Public ReadOnly Property Keys As IList(Of String)
            Get
                Return m_Keys.AsReadOnly
            End Get
        End Property

        Public Function ContainsKey(key As Object) As Boolean
            Return m_Items.ContainsKey(key.ToString)
        End Function

        Public Sub Remove(key As Object)
            If m_Items.Remove(key.ToString) Then m_Keys.RemoveAll(Function(k) String.Equals(k, key.ToString, StringComparison.OrdinalIgnoreCase))
        End Sub

        Public Sub Clear()
            m_Items.Clear()
            m_Keys.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Keys.Select(Function(k) m_Items(k)).ToList.GetEnumerator
        End Function

    End Class

End Namespace
