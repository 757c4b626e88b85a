Public Class classconfig
    Public Class classrecord
    End Class
    Public Class classserial
    End Class
    Public Class classglp
    End Class
    Public Class classdatetime
    End Class
End Class
