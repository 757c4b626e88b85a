Public Class classscales
    Public Class classscale
    End Class
End Class
