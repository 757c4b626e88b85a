' Stands in for O2S.Components.PDF4NET, the PDF library of the device build, which cannot be had here:
' only the types and members the program uses, drawn and saved with PDFsharp 6.
' Coordinates are points from the top left of the page, y growing down.
' Fonts come from the Debian packages fonts-dejavu-core and fonts-wqy-microhei.
Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Namespace Global.O2S.Components.PDF4NET
    Public Enum PDFPageSize
        A4
    End Enum

    Public Class PDFDocument
        Friend document As New PdfSharp.Pdf.PdfDocument
        Public Pages As New List(Of PDFPage)
        Public SecurityManager As Security.PDFSecurityManager

        Public Function AddPage() As PDFPage
            Dim page As New PDFPage(document.AddPage())
            Pages.Add(page)
            Return page
        End Function

        Public Sub Save(ByVal path As String)
            For Each page As PDFPage In Pages
                page.closecanvas()
            Next
            If SecurityManager IsNot Nothing Then SecurityManager.applyto(document)
            Using stream As New FileStream(path, FileMode.Create)
                document.Save(stream)
            End Using
        End Sub

        Public Sub Dispose()
            document.Dispose()
        End Sub
    End Class

    Public Class PDFPage
        Friend page As PdfSharp.Pdf.PdfPage
        Private graphics As Graphics.PDFGraphics

        Friend Sub New(ByVal _page As PdfSharp.Pdf.PdfPage)
            page = _page
        End Sub

        ' A4 is the only size
        Public Property Size As PDFPageSize
            Get
                Return PDFPageSize.A4
            End Get
            Set(ByVal value As PDFPageSize)
                page.Size = PdfSharp.PageSize.A4
            End Set
        End Property

        Public ReadOnly Property Canvas As Graphics.PDFGraphics
            Get
                If graphics Is Nothing Then graphics = New Graphics.PDFGraphics(XGraphics.FromPdfPage(page))
                Return graphics
            End Get
        End Property

        Friend Sub closecanvas()
            If graphics IsNot Nothing Then
                graphics.gfx.Dispose()
                graphics = Nothing
            End If
        End Sub
    End Class
End Namespace

Namespace Global.O2S.Components.PDF4NET.Graphics
    Public Class PDFRgbColor
        Friend color As XColor

        Public Sub New(ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer)
            color = XColor.FromArgb(red, green, blue)
        End Sub
    End Class

    Public Class PDFBrush
        Friend brush As XSolidBrush

        Public Sub New(ByVal color As PDFRgbColor)
            brush = New XSolidBrush(color.color)
        End Sub
    End Class

    Public Class PDFPen
        Friend pen As XPen

        Public Sub New(ByVal color As PDFRgbColor, ByVal width As Double)
            pen = New XPen(color.color, width)
        End Sub
    End Class

    Public Class PDFImage
        Friend image As XImage

        Public Sub New(ByVal bitmap As System.Drawing.Bitmap)
            Dim stream As New MemoryStream
            bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
            stream.Position = 0
            image = XImage.FromStream(stream)
        End Sub
    End Class

    ' Omitted (0): x,y is the left end of the text's baseline
    Public Enum PDFTextAlign
        VerticalCenter = 1  ' left end, text centred vertically on y
        BottomRight = 2     ' bottom right corner of the text
    End Enum

    Public Class PDFGraphics
        Friend gfx As XGraphics

        Friend Sub New(ByVal _gfx As XGraphics)
            gfx = _gfx
        End Sub

        ' Callers pass no pen (no outline) and an angle of 0 or none
        Public Sub DrawText(ByVal text As String, ByVal font As Fonts.PDFFontBase, ByVal pen As PDFPen, ByVal brush As PDFBrush, _
                            ByVal x As Double, ByVal y As Double, Optional ByVal angle As Double = 0, Optional ByVal align As PDFTextAlign = 0)
            Dim format As XStringFormat = XStringFormats.BaseLineLeft
            If align = PDFTextAlign.VerticalCenter Then format = XStringFormats.CenterLeft
            If align = PDFTextAlign.BottomRight Then format = XStringFormats.BottomRight
            gfx.DrawString(text, font.xfont(), brush.brush, x, y, format)
        End Sub

        Public Sub DrawLine(ByVal pen As PDFPen, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
            gfx.DrawLine(pen.pen, x1, y1, x2, y2)
        End Sub

        ' The height follows from the width and the image's aspect ratio
        Public Sub DrawImage(ByVal image As PDFImage, ByVal x As Double, ByVal y As Double, ByVal width As Double)
            gfx.DrawImage(image.image, x, y, width, width * image.image.PixelHeight / image.image.PixelWidth)
        End Sub
    End Class
End Namespace

Namespace Global.O2S.Components.PDF4NET.Graphics.Fonts
    ' Callers pass 3 (the standard font); every face is drawn in DejaVu Sans
    Public Enum PDFFontFace
        Standard = 3
    End Enum

    ' Callers pass 2, 4 or 6; every face is drawn in WenQuanYi Micro Hei (Latin, Cyrillic, Chinese, Japanese, Korean)
    Public Enum CJKFontFace
        Standard = 6
    End Enum

    Public Class PDFFontBase
        Public Size As Double
        Public Bold As Boolean
        Private Shared measurecontext As XGraphics

        Shared Sub New()
            GlobalFontSettings.FontResolver = New fontresolver
        End Sub

        Friend Overridable Function family() As String
            Return "DejaVu Sans"
        End Function

        Friend Function xfont() As XFont
            Return New XFont(family(), Size, If(Bold, XFontStyleEx.Bold, XFontStyleEx.Regular), New XPdfFontOptions(PdfFontEncoding.Unicode))
        End Function

        ' Width in points
        Public Function MeasureString(ByVal text As String) As Double
            If measurecontext Is Nothing Then measurecontext = XGraphics.CreateMeasureContext(New XSize(595, 842), XGraphicsUnit.Point, XPageDirection.Downwards)
            Return measurecontext.MeasureString(text, xfont()).Width
        End Function
    End Class

    Public Class PDFFont
        Inherits PDFFontBase

        Public Sub New(ByVal face As PDFFontFace, ByVal _size As Double)
            Size = _size
        End Sub
    End Class

    ' A PDFFont too, so that it can be handed to PDFFont parameters
    Public Class CJKFont
        Inherits PDFFont

        Public Sub New(ByVal face As CJKFontFace, ByVal _size As Double)
            MyBase.New(PDFFontFace.Standard, _size)
        End Sub

        Friend Overrides Function family() As String
            Return "WenQuanYi Micro Hei"
        End Function
    End Class

    ' Face names are the font file paths
    Friend Class fontresolver
        Implements IFontResolver

        Public Function ResolveTypeface(ByVal familyName As String, ByVal isBold As Boolean, ByVal isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            If familyName = "WenQuanYi Micro Hei" Then Return New FontResolverInfo("/usr/share/fonts/truetype/wqy/wqy-microhei.ttc", isBold, False)
            Return New FontResolverInfo("/usr/share/fonts/truetype/dejavu/DejaVuSans" & If(isBold, "-Bold", "") & ".ttf")
        End Function

        Public Function GetFont(ByVal faceName As String) As Byte() Implements IFontResolver.GetFont
            Dim bytes As Byte() = File.ReadAllBytes(faceName)
            If faceName.EndsWith(".ttc") Then
                ' Font collection: move the first font's table directory to the front; table offsets are from the file start
                Dim offset As Integer = CInt(bytes(12)) << 24 Or CInt(bytes(13)) << 16 Or CInt(bytes(14)) << 8 Or bytes(15)
                Array.Copy(bytes, offset, bytes, 0, 12 + 16 * (CInt(bytes(offset + 4)) << 8 Or bytes(offset + 5)))
            End If
            Return bytes
        End Function
    End Class
End Namespace

Namespace Global.O2S.Components.PDF4NET.Graphics.Shapes
End Namespace

Namespace Global.O2S.Components.PDF4NET.PDFFile
End Namespace

Namespace Global.O2S.Components.PDF4NET.Security
    Public Enum EncryptionAlgorithm
        RC4
    End Enum

    Public Enum EncryptionKeySize
        Key128Bit
    End Enum

    ' PDFsharp has no separate switch for AllowAccessibilityExtractContent; its bit stays granted
    Public Class PDFSecurityManager
        Public EncryptionAlgorithm As EncryptionAlgorithm
        Public KeySize As EncryptionKeySize
        Public UserPassword As Byte()
        Public OwnerPassword As Byte()
        Public AllowPrint As Boolean
        Public FullQualityPrint As Boolean
        Public AllowModifyDocument As Boolean
        Public AllowExtractContent As Boolean
        Public AllowInteractiveEdit As Boolean
        Public AllowFormsFill As Boolean
        Public AllowAccessibilityExtractContent As Boolean
        Public AllowAssembleDocument As Boolean

        Friend Sub applyto(ByVal document As PdfSharp.Pdf.PdfDocument)
            Dim settings As PdfSharp.Pdf.Security.PdfSecuritySettings = document.SecuritySettings
            settings.UserPassword = System.Text.Encoding.ASCII.GetString(UserPassword)
            settings.OwnerPassword = System.Text.Encoding.ASCII.GetString(OwnerPassword)
            settings.PermitPrint = AllowPrint
            settings.PermitFullQualityPrint = FullQualityPrint
            settings.PermitModifyDocument = AllowModifyDocument
            settings.PermitExtractContent = AllowExtractContent
            settings.PermitAnnotations = AllowInteractiveEdit
            settings.PermitFormsFill = AllowFormsFill
            settings.PermitAssembleDocument = AllowAssembleDocument
            ' RC4 with a 128 bit key, the only algorithm and key size there are
            document.SecurityHandler.SetEncryptionToV2With128Bits()
        End Sub
    End Class
End Namespace
