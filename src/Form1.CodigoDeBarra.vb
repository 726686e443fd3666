' Draws the value in mCodBar as a Code 128 barcode with iTextSharp, copies it onto a white bitmap
' and saves it as CodBar.jpg under SybeDex\Pdv on the current directory's drive, replacing any
' earlier file.
Imports System.Data.SqlClient
Imports iTextSharp.text.pdf
Imports System.Drawing.Printing

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "CODIGO DE BARRAS"
    Private Sub Crear_CodigoDeBarra()
        Dim codigoBarra As New Barcode128()
        codigoBarra.BarHeight = 40
        codigoBarra.Code = mCodBar
        codigoBarra.GenerateChecksum = True
        codigoBarra.CodeType = iTextSharp.text.pdf.Barcode.CODE128

        ' Any failure, including a missing SybeDex\Pdv folder, is logged, and no image is
        ' saved.
        Try
            Dim CodeBar As New Bitmap(codigoBarra.CreateDrawingImage(Color.Black, Color.WhiteSmoke))
            Dim Gra As Graphics
            Dim imgCodBarra As System.Drawing.Image
            imgCodBarra = New Bitmap(CodeBar.Width, CodeBar.Height)
            Gra = Graphics.FromImage(imgCodBarra)
            Gra.FillRectangle(New SolidBrush(Color.White), 0, 0, CodeBar.Width, CodeBar.Height)
            Gra.DrawImage(CodeBar, 0, 0)

            Try
                ' Mid(CurDir(), 1, 2) keeps only the drive, so "C:\Work" gives
                ' "C:\SybeDex\Pdv\CodBar.jpg"; a failed delete, such as on the first run, is
                ' ignored.
                Kill(Mid(CurDir(), 1, 2) & "\SybeDex\Pdv\CodBar.jpg")
            Catch ex As Exception

            End Try
            imgCodBarra.Save(Mid(CurDir(), 1, 2) & "\SybeDex\Pdv\CodBar.jpg", System.Drawing.Imaging.ImageFormat.Jpeg)
            Gra.Dispose() : imgCodBarra.Dispose() : CodeBar.Dispose()
        Catch ex As Exception
            ' strMsgLog is set before Grabar_ErrLog is called.
            strMsgLog = "ERROR Crear_CodigoDeBarra - " & ex.Message.ToString
            Grabar_ErrLog()
        End Try

    End Sub
#End Region


End Class
