Partial Public Class Fisdokumu
End Class
