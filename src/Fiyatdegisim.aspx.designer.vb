Option Strict On
Option Explicit On


Partial Public Class Fiyatdegisim
End Class
