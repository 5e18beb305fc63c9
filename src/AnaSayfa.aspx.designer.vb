Option Strict On
Option Explicit On


Partial Public Class AnaSayfa
End Class
