Partial Public Class ObjectList
End Class
