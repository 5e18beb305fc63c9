Option Strict On
Option Explicit On


Partial Public Class Cariacikhesaplimit

End Class
