Imports System.Drawing

''' <summary>The site builds, starts and draws QR codes; Request.aspx refuses a session that is not logged in.</summary>
<Collection("Site")>
Public Class BuildAndStartTests
    ''' <summary>
    ''' The collection fixture that xUnit shares across the "Site" collection; each test makes its
    ''' own client from it.
    ''' </summary>
    Private ReadOnly oSite As SiteFixture

    Public Sub New(ByVal oSite As SiteFixture)
        Me.oSite = oSite
    End Sub

    ''' <summary>
    ''' Fails unless QRCode.aspx answers with a JPEG, then loads the body as a Bitmap, which the
    ''' caller must dispose.
    ''' </summary>
    Private Function GetQRCode(ByVal sQuery As String) As Bitmap
        Dim oResponse As HttpResponseMessage = oSite.NewClient().GetResponse("QRCode.aspx?" & sQuery)
        Assert.Equal("image/jpeg", oResponse.Content.Headers.ContentType.MediaType)
        Return New Bitmap(New MemoryStream(oResponse.Content.ReadAsByteArrayAsync().Result))
    End Function

    <Fact>
    Public Sub QRCodeDrawsTheKeyAtTheAskedSize()
        Using oImage As Bitmap = GetQRCode("Key=JBFHX9CSUMMI2IFV&Description=WebAdmin&Size=300")
            Assert.Equal(300, oImage.Width)
            Assert.Equal(300, oImage.Height)
            ' The code is drawn edge to edge; a white border gives the reader its quiet zone.
            Using oFramed As New Bitmap(400, 400)
                Using oGraphics As Graphics = Graphics.FromImage(oFramed)
                    oGraphics.Clear(Color.White)
                    oGraphics.DrawImage(oImage, 50, 50, 300, 300)
                End Using
                ' ZXing returns Nothing when it finds no code, so the NotNull check below
                ' separates "unreadable" from "wrong text".
                Dim oResult = New ZXing.BarcodeReader().Decode(oFramed)
                Assert.NotNull(oResult)
                ' The page is expected to build a TOTP otpauth URI, with Description as the label
                ' and Key as the secret.
                Assert.Equal("otpauth://totp/WebAdmin?secret=JBFHX9CSUMMI2IFV", oResult.Text)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Four cases fall back to 115 pixels: no Size, 0, 1001 and a non-number. 0 and 1001 sit just
    ''' outside any range the page accepts.
    ''' </summary>
    <Theory>
    <InlineData("")>
    <InlineData("&Size=0")>
    <InlineData("&Size=1001")>
    <InlineData("&Size=abc")>
    Public Sub QRCodeFallsBackTo115Pixels(ByVal sSize As String)
        Using oImage As Bitmap = GetQRCode("Key=K&Description=D" & sSize)
            Assert.Equal(115, oImage.Width)
            Assert.Equal(115, oImage.Height)
        End Using
    End Sub

    <Fact>
    Public Sub RequestWithoutLoginAnswersTimeout()
        ' This client never calls Login, so the command page answers with its TIMEOUT element
        ' instead of a mailbox list.
        Dim sAnswer As String = oSite.NewClient().Get("Mondo/Request.aspx?Cmd=LIST-MAILBOXES")
        Assert.Contains("<BASEELEMENT SCHEMA=""TIMEOUT"">", sAnswer)
    End Sub
End Class
