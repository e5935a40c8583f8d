' Holds values by string key and raises PropertyChanged, with the key as the property name, every
' time a non-empty key is set, even to the value it already has.
Imports System.ComponentModel

Public Class TORRANORRegionContext
    Implements INotifyPropertyChanged
    Private m_Properties As New Generic.Dictionary(Of String, Object)

    Default Public Property Item(key As String) As Object
        Get
            ' VB's <> treats a Nothing key like an empty one, so both read as Nothing and are
            ' ignored on set without an event. A missing key also reads as Nothing.
            If key <> String.Empty AndAlso m_Properties.ContainsKey(key) Then
                Return m_Properties(key)
            Else
                Return Nothing
            End If
        End Get
        Set(value As Object)
            If key <> String.Empty Then

                If m_Properties.ContainsKey(key) = False Then
                    m_Properties.Add(key, value)
                Else
                    m_Properties(key) = value
                End If
                OnPropertyChanged(key)
            End If
        End Set
    End Property
    Private Sub OnPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class
