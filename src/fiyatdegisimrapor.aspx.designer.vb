Partial Public Class Fiyatdegisimrapor
End Class
