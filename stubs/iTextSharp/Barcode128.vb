' Stand-in for iTextSharp 5's Barcode128, which isn't served here: only the members that ImpPdv
' calls. The bars are drawn by ZXing.Net's Code 128 writer.
Imports System.Drawing

Namespace iTextSharp.text.pdf

    Public MustInherit Class Barcode
        Public Const CODE128 As Integer = 9
        Public Property BarHeight As Single
        Public Property Code As String = ""
        Public Property GenerateChecksum As Boolean
        Public Property CodeType As Integer
    End Class

    Public Class Barcode128
        Inherits Barcode

        Public Function CreateDrawingImage(ByVal foreground As Color, ByVal background As Color) As Image
            Dim escritor As New ZXing.BarcodeWriter
            escritor.Format = ZXing.BarcodeFormat.CODE_128
            escritor.Options.Height = CInt(BarHeight)
            escritor.Options.Margin = 0
            escritor.Options.PureBarcode = True
            escritor.Renderer = New ZXing.Rendering.BitmapRenderer With {.Foreground = foreground, .Background = background}
            Return escritor.Write(Code)
        End Function
    End Class

End Namespace
