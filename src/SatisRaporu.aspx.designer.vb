Partial Public Class SatisRaporu
End Class
