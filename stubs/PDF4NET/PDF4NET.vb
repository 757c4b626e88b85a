Namespace Global.O2S.Components.PDF4NET
    Public Class PDFDocument
    End Class
    Public Class PDFPage
    End Class
End Namespace
Namespace Global.O2S.Components.PDF4NET.Graphics
    Public Class PDFBrush
    End Class
    Public Class PDFPen
    End Class
End Namespace
Namespace Global.O2S.Components.PDF4NET.Graphics.Fonts
    Public Class PDFFont
    End Class
End Namespace
Namespace Global.O2S.Components.PDF4NET.Graphics.Shapes
End Namespace
Namespace Global.O2S.Components.PDF4NET.PDFFile
End Namespace
