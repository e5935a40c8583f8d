''' <summary>
''' Declares WIQualification with no members, so it adds no behaviour of its own.
''' </summary>
Public Class WIQualification

End Class
