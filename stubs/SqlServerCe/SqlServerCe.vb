Namespace Global.System.Data.SqlServerCe
    Public Class SqlCeConnection
    End Class
    Public Class SqlCeCommand
    End Class
End Namespace
