Partial Public Class veresiyelimit
End Class
