Partial Public Class Kampanya
End Class
