Public Class classtcs
End Class
