Partial Public Class MalzemeRapor
End Class
