Public Class BSProgressBar
    Inherits Control
End Class
Public Class BSVertProgressBar
    Inherits Control
End Class
