''' <summary>
''' Holds the dates of a check-date dialog. Setting DateNextLast to a value also sets DateRemind: 14
''' days earlier when RemindToMT is unset, otherwise DateNextLast plus RemindToMT, so a span of
''' minus seven days gives one week before. Setting Nothing leaves DateRemind unchanged, and
''' changing RemindToMT later does not recompute it.
''' </summary>
Public Class PruefungsdatumViewModel
	Inherits TORRANOR.Framework.Core.DialogViewModel

	Private m_DateNextLast As Nullable(Of Date)
	Private m_DateRemind As Nullable(Of Date)
	Private m_RemindToMT As Nullable(Of TimeSpan) = Nothing

	Public Property RemindToMT() As Nullable(Of TimeSpan)
		Get
			Return m_RemindToMT
		End Get
		Set(ByVal value As Nullable(Of TimeSpan))
			m_RemindToMT = value
			OnPropertyChanged("RemindToMT")
		End Set
	End Property

	Public Property DateNextLast() As Nullable(Of Date)
		Get
			Return m_DateNextLast
		End Get
		Set(ByVal value As Nullable(Of Date))
			m_DateNextLast = value
			If value.HasValue = True Then
				If m_RemindToMT.HasValue = False Then
					DateRemind = value.Value.AddDays(-14)
				Else
					DateRemind = value.Value + m_RemindToMT.Value
				End If
			End If
			OnPropertyChanged("DateNextLast")
		End Set
	End Property

	Public Property DateRemind() As Nullable(Of Date)
		Get
			Return m_DateRemind
		End Get
		Set(ByVal value As Nullable(Of Date))
			m_DateRemind = value
			OnPropertyChanged("DateRemind")
		End Set
	End Property

End Class
