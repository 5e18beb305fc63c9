Partial Public Class bankatoplamrapor
End Class
