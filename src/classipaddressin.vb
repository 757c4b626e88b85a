Public Class classipaddressin
End Class
