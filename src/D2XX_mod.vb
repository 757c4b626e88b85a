Module D2XX_mod
    Public Class classFTD2XX
    End Class
End Module
Module D2XX_imports
End Module
