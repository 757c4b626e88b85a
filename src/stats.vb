Module stats
    Public Class classStatsForm
    End Class
End Module
