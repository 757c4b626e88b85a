Public Class classsoftware
End Class
