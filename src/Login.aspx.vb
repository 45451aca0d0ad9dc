''' <summary>
''' The login page, and the login itself that Request LOGIN runs.
''' </summary>
Public Class Login
    Inherits System.Web.UI.Page

    ''' <summary>The mailbox name (mailbox@postoffice) that a login with Remember me left on this browser.</summary>
    Public ReadOnly Property RememberedUser As String
        Get
            If Request.Cookies("RememberedUser") Is Nothing Then Return ""
            Return Request.Cookies("RememberedUser").Value
        End Get
    End Property

    ''' <summary>
    ''' Checks sUserName (mailbox@postoffice) and sPassword against the server's logins. On
    ''' success it fills the session, hands the session's validation token to the login page in
    ''' the WebAdminToken cookie (a name that the token check does not read), and remembers or
    ''' forgets sUserName in the lasting RememberedUser cookie as bRememberUser says; on failure
    ''' oResult carries the translated reason.
    ''' </summary>
    Public Shared Sub ProcessLogin(ByVal oContext As HttpContext, ByVal oResult As Mondo.WebAdminLoginResult, ByVal sUserName As String, ByVal sPassword As String, ByVal sKey As String, ByVal sLanguage As String, ByVal sSkin As String, ByVal bRememberUser As Boolean, ByVal bMobile As Boolean)
        If String.IsNullOrEmpty(sLanguage) Then sLanguage = "en"
        If String.IsNullOrEmpty(sSkin) Then sSkin = "Default"
        oResult.sLangId = sLanguage

        Dim sMailbox As String = ""
        Dim sPostoffice As String = ""
        If Not String.IsNullOrEmpty(sUserName) AndAlso sUserName.Contains("@") Then
            sMailbox = sUserName.Substring(0, sUserName.LastIndexOf("@"))
            sPostoffice = sUserName.Substring(sUserName.LastIndexOf("@") + 1)
        End If

        Dim sRights As String = ""
        If String.IsNullOrEmpty(sPassword) OrElse Not CylaTia.Administration.Login.Authenticate(sMailbox, sPostoffice, sPassword, sRights) Then
            oResult.SetFailureCode("BadPassword", 3)
            Return
        End If

        If Mondo.Request.AllowTwoFactorAuthentication() AndAlso Not CheckTwoFactorKey(oContext, oResult, sMailbox, sPostoffice, sKey) Then Return

        Dim oSession As SessionState.HttpSessionState = oContext.Session
        oSession("AUTH_USERNAME") = sMailbox
        oSession("AUTH_PASSWORD") = sPassword
        oSession("AUTH_ACCOUNT") = sPostoffice
        oSession("AUTH_RIGHTS") = UCase(sRights)
        oSession("LoginID") = sMailbox & "@" & sPostoffice
        oSession("lang") = sLanguage
        oSession("skin") = VirtualPathUtility.ToAbsolute("~/Skins/" & sSkin & "/")
        oSession("ME_VALIDATIONTOKEN") = Guid.NewGuid().ToString("N")
        oContext.Response.Cookies.Add(New HttpCookie("WebAdminToken", oSession("ME_VALIDATIONTOKEN")))
        oContext.Response.Cookies.Add(New HttpCookie("RememberedUser", oSession("LoginID")) With {.Expires = If(bRememberUser, Now.AddYears(1), Now.AddYears(-1))})

        oResult.SetSuccess()
    End Sub

    ''' <summary>
    ''' The two-factor step of a login whose password is right: True when sKey is the current code
    ''' of the mailbox's key. A mailbox with no key yet is offered a new secret, kept in the session
    ''' until a right code for it comes and then stored; otherwise oResult asks for the key.
    ''' </summary>
    Private Shared Function CheckTwoFactorKey(ByVal oContext As HttpContext, ByVal oResult As Mondo.WebAdminLoginResult, ByVal sMailbox As String, ByVal sPostoffice As String, ByVal sKey As String) As Boolean
        Dim sPending As String = "TOTPCode-" & LCase(sMailbox & "@" & sPostoffice)
        Dim sSecret As String = CylaTia.Administration.Login.GetTwoFactorKey(sMailbox, sPostoffice)
        Dim bNewKey As Boolean = String.IsNullOrEmpty(sSecret)
        If bNewKey Then
            sSecret = oContext.Session(sPending)
            If String.IsNullOrEmpty(sSecret) Then
                sSecret = NewTOTPSecret()
                oContext.Session(sPending) = sSecret
            End If
        End If

        If Not String.IsNullOrEmpty(sKey) Then
            ' The code of the step before counts too, for a code typed as its step ends (RFC 6238, 5.2).
            If sKey.Trim() = GetTOTPCode(sSecret, Date.UtcNow) OrElse sKey.Trim() = GetTOTPCode(sSecret, Date.UtcNow.AddSeconds(-30)) Then
                If bNewKey Then
                    CylaTia.Administration.Login.SetTwoFactorKey(sMailbox, sPostoffice, sSecret)
                    oContext.Session.Remove(sPending)
                End If
                Return True
            End If
        End If

        oResult.bPromptForKey = True
        oResult.KeyProvider = "TOTP"
        If bNewKey Then
            oResult.TOTPCode = sSecret
            oResult.QRCodeURL = "QRCode.aspx?Key=" & sSecret & "&Description=" & HttpUtility.UrlEncode("WebAdmin:" & sMailbox & "@" & sPostoffice)
        End If
        If String.IsNullOrEmpty(sKey) Then
            oResult.SetFailureCode("TwoFactorKeyRequired")
        Else
            oResult.SetFailureCode("BadTwoFactorKey", 3)
        End If
        Return False
    End Function

    Private Const BASE32_ALPHABET As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"

    ''' <summary>
    ''' The RFC 6238 code of a base32 secret at dtUtc: HMAC-SHA1 of the 30-second step count,
    ''' truncated to 6 digits.
    ''' </summary>
    Public Shared Function GetTOTPCode(ByVal sSecret As String, ByVal dtUtc As Date) As String
        Dim lStep As Long = CLng(Math.Floor((dtUtc - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds / 30))
        Dim abCounter(7) As Byte
        For i As Integer = 7 To 0 Step -1
            abCounter(i) = CByte(lStep And &HFF)
            lStep >>= 8
        Next

        ' The secret's base32 text (RFC 4648) gives the HMAC key, 5 bits a letter.
        Dim oKey As New List(Of Byte)
        Dim iBuffer As Integer = 0
        Dim iBits As Integer = 0
        For Each cLetter As Char In sSecret.ToUpper().TrimEnd("="c)
            iBuffer = ((iBuffer << 5) Or BASE32_ALPHABET.IndexOf(cLetter)) And &HFFF
            iBits += 5
            If iBits >= 8 Then
                iBits -= 8
                oKey.Add(CByte((iBuffer >> iBits) And &HFF))
            End If
        Next

        Dim abHash() As Byte
        Using oHmac As New System.Security.Cryptography.HMACSHA1(oKey.ToArray())
            abHash = oHmac.ComputeHash(abCounter)
        End Using
        Dim iOffset As Integer = abHash(19) And &HF
        Dim iCode As Integer = ((CInt(abHash(iOffset)) And &H7F) << 24) Or (CInt(abHash(iOffset + 1)) << 16) Or (CInt(abHash(iOffset + 2)) << 8) Or CInt(abHash(iOffset + 3))
        Return (iCode Mod 1000000).ToString("000000")
    End Function

    ''' <summary>A new random 160-bit secret in base32 (32 letters).</summary>
    Private Shared Function NewTOTPSecret() As String
        Dim abSecret(19) As Byte
        Using oRandom As New System.Security.Cryptography.RNGCryptoServiceProvider
            oRandom.GetBytes(abSecret)
        End Using
        Dim sSecret As String = ""
        Dim iBuffer As Integer = 0
        Dim iBits As Integer = 0
        For Each bValue As Byte In abSecret
            iBuffer = ((iBuffer << 8) Or bValue) And &HFFF
            iBits += 8
            While iBits >= 5
                iBits -= 5
                sSecret &= BASE32_ALPHABET((iBuffer >> iBits) And 31)
            End While
        Next
        Return sSecret
    End Function
End Class
