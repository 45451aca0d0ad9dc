' Serves a QR code image for an otpauth TOTP URI built from the Key, Description and Size request
' values. Page_Load builds the URI, GenerateQRCode encodes it at error correction level M into a
' bitmap with one pixel per module, and ResizeGraphic scales that bitmap to a square before it is
' written to the response as JPEG.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports Gma.QrCodeNet.Encoding

Public Class QRCode
    Inherits System.Web.UI.Page

    Public Function GenerateQRCode(sValue As String, DarkColor As Color, LightColor As Color) As Bitmap

        Dim qr As Gma.QrCodeNet.Encoding.QrCode
        Dim qrEncoder As QrEncoder = New QrEncoder(ErrorCorrectionLevel.M)
        qr = qrEncoder.Encode(sValue)

        ' The bitmap has one pixel per matrix module, so it stays tiny until ResizeGraphic scales
        ' it up.
        Dim b As New Bitmap(qr.Matrix.Width, qr.Matrix.Height)

        For x As Integer = 0 To qr.Matrix.Width - 1
            For y As Integer = 0 To qr.Matrix.Height - 1
                If qr.Matrix.InternalArray(x, y) = True Then
                    b.SetPixel(x, y, DarkColor)
                Else
                    b.SetPixel(x, y, LightColor)
                End If
            Next
        Next

        Return b

    End Function

    Public Shared Function ResizeGraphic(image As Image, height As Integer, width As Integer) As Bitmap
        Dim destRect = New Rectangle(0, 0, width, height)
        Dim destImage = New Bitmap(width, height)

        ' Resolution is copied only when the source reports a positive horizontal resolution.
        If image.HorizontalResolution > 0 Then destImage.SetResolution(image.HorizontalResolution, image.VerticalResolution)

        Using gfx As Graphics = Graphics.FromImage(destImage)
            gfx.CompositingMode = CompositingMode.SourceCopy
            gfx.CompositingQuality = CompositingQuality.AssumeLinear
            gfx.InterpolationMode = InterpolationMode.Default
            gfx.SmoothingMode = SmoothingMode.None
            gfx.PixelOffsetMode = PixelOffsetMode.None

            Using imageAttrs As ImageAttributes = New ImageAttributes()
                ' Mirroring pixels past the edges keeps the border modules from being blended with
                ' transparent black while scaling.
                imageAttrs.SetWrapMode(WrapMode.TileFlipXY)
                gfx.DrawImage(image, destRect, 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, imageAttrs)
            End Using
        End Using

        Return destImage
    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim sKey As String = Request("Key")
        Dim sDescription As String = Request("Description")

        Dim iSize As Integer = 0

        ' A missing, non-numeric or out-of-range Size, such as "0" or "2000", falls back to 115
        ' pixels.
        If Not Integer.TryParse(Request("Size"), iSize) OrElse iSize < 1 OrElse iSize > 1000 Then
            iSize = 115
        End If

        ' Appending "" turns a missing Description into an empty string, since EscapeDataString
        ' throws on Nothing.
        Dim sValue As String = "otpauth://totp/" & Uri.EscapeDataString(sDescription & "") & "?secret=" & sKey

        Dim bmp As Bitmap

        bmp = GenerateQRCode(sValue, Color.Black, Color.White)

        Dim img As System.Drawing.Image = ResizeGraphic(bmp, iSize, iSize)

        img.Save(Context.Response.OutputStream, System.Drawing.Imaging.ImageFormat.Jpeg)
        ' Both bitmaps are disposed only after Save has finished writing to the output stream.
        img.Dispose()
        bmp.Dispose()

    End Sub

End Class
