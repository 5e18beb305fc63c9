Option Strict On
Option Explicit On


Partial Public Class sys_tahsilat
End Class
