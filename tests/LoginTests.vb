Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>Login, logout, token checks, the Login, Welcome, Timeout and mobile prompt pages.</summary>
<Collection("Site")>
Public Class LoginTests
    ''' <summary>
    ''' The one site of the "Site" collection: xUnit hands every class in that collection the same
    ''' fixture instance. Data a test adds, such as the plain-user login, therefore stays for the
    ''' tests that run after it.
    ''' </summary>
    Private ReadOnly oSite As SiteFixture

    Public Sub New(ByVal oSite As SiteFixture)
        Me.oSite = oSite
    End Sub

    <Fact>
    Public Sub LoginPagePostsItsFieldsAndLeadsToWelcome()
        Dim oClient As SiteClient = oSite.NewClient()
        Dim sPage As String = oClient.Get("Login.aspx")
        ' Every form field and both endpoints must appear in the markup: the one the form posts to
        ' and the page opened with the token afterwards. Substring checks keep the test
        ' independent of layout.
        For Each sPart As String In New String() {"txtUsername", "txtPassword", "txtKey", "ddlLanguages", "ddlSkins", "chkRemember", "Mondo/Request.aspx?Cmd=LOGIN", "Mondo/Welcome.aspx?ME_VALIDATIONTOKEN="}
            Assert.Contains(sPart, sPage)
        Next
        ' Post takes alternating name/value arguments, so this sends the login form with its
        ' language, skin and remember fields. AuthenticationResult 1 is success; the failure cases
        ' below answer 3.
        Dim sAnswer As String = oClient.Post("Mondo/Request.aspx?Cmd=LOGIN", "txtUsername", "SYSADMIN@CylaTia", "txtPassword", "admin", "ddlLanguages", "en", "ddlSkins", "Default", "chkRemember", "on")
        Assert.Contains("""AuthenticationResult"":1", sAnswer)
        ' The Welcome page opens only when the token the client took from the login answer is in
        ' the query. PagesCheckTheSessionToken shows that a missing or wrong token is refused.
        Dim sWelcome As String = oClient.Get("Mondo/Welcome.aspx?ME_VALIDATIONTOKEN=" & oClient.Token)
        ' The session's language (token map) and skin (stylesheet) reach the page.
        Assert.Contains("Welcome to WebAdmin", sWelcome)
        ' The skin posted at login ("Default") becomes this stylesheet path. The link text comes
        ' from the session's language map.
        Assert.Contains("href=""/Skins/Default/me.css""", sWelcome)
        Assert.Contains("<a id=""hypMailboxes"" href=""UserList.aspx"">Mailboxes</a>", sWelcome)
    End Sub

    ''' <summary>
    ''' The rows fail in four different ways: wrong password, unknown mailbox, empty password and
    ''' empty name. Each must give result 3 and the same failure text, so the answer is the same
    ''' whichever part was wrong.
    ''' </summary>
    <Theory>
    <InlineData("SYSADMIN@CylaTia", "wrong")>
    <InlineData("nobody@CylaTia", "admin")>
    <InlineData("SYSADMIN@CylaTia", "")>
    <InlineData("", "admin")>
    Public Sub LoginFailsWithTheTranslatedReason(ByVal sUserName As String, ByVal sPassword As String)
        Dim oClient As SiteClient = oSite.NewClient()
        Dim sAnswer As String = oClient.Login(sUserName, sPassword)
        Assert.Contains("""bReportLoginFailure"":true", sAnswer)
        Assert.Contains("""AuthenticationResult"":3", sAnswer)
        Assert.Contains("""sFailureDescription"":""The mailbox or password is not correct.""", sAnswer)
        ' A refused login leaves the client without a token.
        Assert.Equal("", oClient.Token)
    End Sub

    <Fact>
    Public Sub LogoutEndsTheSession()
        Dim oClient As SiteClient = oSite.NewClient()
        oClient.Login()
        ' The first LOGOUT answers 1. The second, sent by the same client, gets the TIMEOUT
        ' element instead, which shows the first one really ended the session.
        Assert.Contains("<RETURNVALUE>1</RETURNVALUE>", oClient.Command("LOGOUT"))
        Assert.Contains("<BASEELEMENT SCHEMA=""TIMEOUT"">", oClient.Command("LOGOUT"))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("wrong")>
    Public Sub CommandWithoutTheSessionTokenIsRefused(ByVal sToken As String)
        Dim oClient As SiteClient = oSite.NewClient()
        oClient.Login()
        ' The session cookie is valid here, yet an empty or wrong token parameter is refused with
        ' this text. The proper LOGOUT that follows still succeeds, so the refused call did not
        ' end the session.
        Assert.Contains("Requested method is invalid without token.", oClient.Get("Mondo/Request.aspx?Cmd=LOGOUT&ME_VALIDATIONTOKEN=" & sToken))
        Assert.Contains("<RETURNVALUE>1</RETURNVALUE>", oClient.Command("LOGOUT"))
    End Sub

    <Fact>
    Public Sub LoginCookiesDoNotStandInForTheTokenParameter()
        Dim oClient As SiteClient = oSite.NewClient()
        oClient.Login()
        ' With no token parameter at all, the login cookies alone do not authorise the command.
        ' The same command sent through Command lists the SYSADMIN mailbox.
        Assert.Contains("Requested method is invalid without token.", oClient.Get("Mondo/Request.aspx?Cmd=LIST-MAILBOXES"))
        Assert.Contains("<ELEMENT ID=""SYSADMIN""", oClient.Command("LIST-MAILBOXES"))
    End Sub

    <Fact>
    Public Sub RememberMeKeepsTheMailboxNameUntilALoginWithoutIt()
        Dim oClient As SiteClient = oSite.NewClient()
        ' The remember flag is posted without language or skin fields. Login.aspx then fills the
        ' username field from the RememberedUser cookie.
        oClient.Post("Mondo/Request.aspx?Cmd=LOGIN", "txtUsername", "SYSADMIN@CylaTia", "txtPassword", "admin", "chkRemember", "on")
        Assert.Contains("value=""SYSADMIN@CylaTia""", oClient.Get("Login.aspx"))
        ' Per the test name, this login is one without the remember flag. It must delete the
        ' cookie and leave the username field empty again.
        oClient.Login()
        Assert.Null(oClient.Cookies.GetCookies(New Uri(oSite.BaseUrl))("RememberedUser"))
        Assert.Contains("name=""txtUsername"" value=""""", oClient.Get("Login.aspx"))
    End Sub

    <Fact>
    Public Sub UserMailboxIsRefusedAdministratorCommands()
        ' Adds a login with USER rights to the shared site's data.
        oSite.AddLogin("CylaTia", "plain-user", "userpw", "USER")
        Dim oClient As SiteClient = oSite.NewClient()
        Assert.Contains("""AuthenticationResult"":1", oClient.Login("plain-user@CylaTia", "userpw"))
        Dim sAnswer As String = oClient.Command("LOGOUT")
        ' A USER mailbox's LOGOUT answers with the RETURN_VALUE element, not the RETURNVALUE 1
        ' that the sysadmin's LOGOUT gives. The element name is what tells the refused path apart.
        Assert.Contains("<RETURN_VALUE>1</RETURN_VALUE>", sAnswer)
        Assert.DoesNotContain("<RETURNVALUE>1</RETURNVALUE>", sAnswer)
    End Sub

    <Fact>
    Public Sub PagesCheckTheSessionToken()
        Dim oClient As SiteClient = oSite.NewClient()
        ' Without a login, Welcome shows the timeout page. After login, a wrong token gives
        ' exactly the refusal text as the whole body (Equal, not Contains), and the right token
        ' gives the real page.
        Assert.Contains("Your session has timed out.", oClient.Get("Mondo/Welcome.aspx"))
        oClient.Login()
        Assert.Equal("Requested method is invalid without token.", oClient.Get("Mondo/Welcome.aspx?ME_VALIDATIONTOKEN=wrong"))
        Assert.Contains("hypMailboxes", oClient.Get("Mondo/Welcome.aspx?ME_VALIDATIONTOKEN=" & oClient.Token))
    End Sub

    <Theory>
    <InlineData("Timeout.aspx")>
    <InlineData("Mondo/Timeout.aspx")>
    Public Sub TimeoutPagesLeadToLogin(ByVal sPage As String)
        ' Both the root copy and the Mondo copy of the timeout page must link to the login page by
        ' its absolute path.
        Dim sAnswer As String = oSite.NewClient().Get(sPage)
        Assert.Contains("Your session has timed out.", sAnswer)
        Assert.Contains("href=""/Login.aspx""", sAnswer)
    End Sub

    <Theory>
    <InlineData("Mobile", "/Mobile")>
    <InlineData("Desktop", "/Login.aspx")>
    Public Sub MobilePromptStoresTheChoiceAndRedirects(ByVal sDevice As String, ByVal sTarget As String)
        Dim oClient As SiteClient = oSite.NewClient()
        ' The assertion on Found needs the raw 302 answer, so this call must not follow the
        ' redirect.
        Dim oResponse As HttpResponseMessage = oClient.GetResponse("UseMobilePrompt.aspx?DeviceType=" & sDevice)
        Assert.Equal(HttpStatusCode.Found, oResponse.StatusCode)
        ' EndsWith accepts both an absolute and a relative Location.
        Assert.EndsWith(sTarget, oResponse.Headers.Location.OriginalString)
        ' The cookie holds the whole pair, for example "DeviceType=Mobile", not just the device
        ' name.
        Assert.Equal("DeviceType=" & sDevice, oClient.Cookies.GetCookies(New Uri(oSite.BaseUrl))("MEWebAdmin-DeviceType").Value)
    End Sub

    <Fact>
    Public Sub MobilePromptWithoutChoiceOffersBoth()
        Dim oClient As SiteClient = oSite.NewClient()
        Dim sPage As String = oClient.Get("UseMobilePrompt.aspx")
        Assert.Contains("UseMobilePrompt.aspx?DeviceType=Mobile", sPage)
        Assert.Contains("UseMobilePrompt.aspx?DeviceType=Desktop", sPage)
        ' With no DeviceType in the query, the page only offers both links and sets no cookie.
        Assert.Null(oClient.Cookies.GetCookies(New Uri(oSite.BaseUrl))("MEWebAdmin-DeviceType"))
    End Sub
End Class

''' <summary>A site whose registry has two-factor keys on before its first request (Request caches the setting then).</summary>
Public Class TwoFactorSiteFixture
    Inherits SiteFixture

    ''' <summary>
    ''' Writes only the registry row that turns two-factor status on, before the site serves any
    ''' request. Setting it after the first request would come too late for the cached value.
    ''' </summary>
    Protected Overrides Sub PrepareDataFolder()
        System.IO.Directory.CreateDirectory(DataFolder)
        AddRows("Registry", {"Key", "Name", "Value"}, {"SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "Two Factor Status", "1"})
    End Sub
End Class

''' <summary>Two-factor keys at login, on a site of their own.</summary>
Public Class LoginTwoFactorTests
    Implements IClassFixture(Of TwoFactorSiteFixture)
    ''' <summary>
    ''' IClassFixture gives this class its own site, apart from the "Site" collection, so the
    ''' two-factor setting never reaches the other login tests.
    ''' </summary>
    Private ReadOnly oSite As SiteFixture

    Public Sub New(ByVal oSite As TwoFactorSiteFixture)
        Me.oSite = oSite
    End Sub

    ''' <summary>RFC 6238: HMAC-SHA1 of the big-endian 30-second step under the base32 secret, 6 digits.</summary>
    Private Shared Function TimeCode(ByVal sSecret As String, ByVal dtUtc As Date) As String
        ' Each base32 character becomes its index in the alphabet as 5 bits, for example 'C' → 2 →
        ' "00010". A 32-character secret gives 160 bits.
        Dim sBits As String = String.Concat(sSecret.Select(Function(c) Convert.ToString("ABCDEFGHIJKLMNOPQRSTUVWXYZ234567".IndexOf(c), 2).PadLeft(5, "0"c)))
        ' The bits are cut into whole bytes, so 160 bits give a 20-byte key. Integer division
        ' drops any tail shorter than 8 bits.
        Dim abKey() As Byte = Enumerable.Range(0, sBits.Length \ 8).Select(Function(i) Convert.ToByte(sBits.Substring(i * 8, 8), 2)).ToArray()
        ' The step is floor(seconds since the Unix epoch / 30); 95 seconds gives step 3. GetBytes
        ' writes the Long in machine order, and the reversal makes it big-endian on a
        ' little-endian machine. Date subtraction ignores Kind, so dtUtc must already be UTC.
        Dim abStep() As Byte = BitConverter.GetBytes(CLng(Math.Floor((dtUtc - New Date(1970, 1, 1)).TotalSeconds / 30))).Reverse().ToArray()
        Dim abHash() As Byte = New System.Security.Cryptography.HMACSHA1(abKey).ComputeHash(abStep)
        ' The low 4 bits of the last of the 20 hash bytes give an offset from 0 to 15. Bytes
        ' offset to offset+3 therefore always lie inside the hash.
        Dim iOffset As Integer = abHash(19) And 15
        ' Those four bytes are reversed so BitConverter reads them big-endian on a little-endian
        ' machine. The top bit is masked off to keep the value non-negative, and the last six
        ' decimal digits are zero-padded: 1234567 → "234567", 42 → "000042".
        Return ((BitConverter.ToInt32(abHash.Skip(iOffset).Take(4).Reverse().ToArray(), 0) And &H7FFFFFFF) Mod 1000000).ToString("000000")
    End Function

    <Fact>
    Public Sub KeyIsOfferedStoredCheckedAndCleared()
        Dim oFirst As SiteClient = oSite.NewClient()
        Dim sOffer As String = oFirst.Login()
        Assert.Contains("""bPromptForKey"":true", sOffer)
        Assert.Contains("""bReportLoginFailure"":true", sOffer)
        Assert.Contains("""KeyProvider"":""TOTP""", sOffer)
        ' The offered secret is taken from the answer: 32 base32 characters. The QR link must
        ' carry the same secret, and no token is issued while a key is still missing.
        Dim sSecret As String = Regex.Match(sOffer, """TOTPCode"":""([A-Z2-7]{32})""").Groups(1).Value
        Assert.Contains("""QRCodeURL"":""QRCode.aspx?Key=" & sSecret, sOffer)
        Assert.Equal("", oFirst.Token)

        ' These are the codes for the current step and the steps on either side. The wrong code is
        ' the first fixed candidate that is none of them, so it cannot match even if the check
        ' tolerates one step of clock drift.
        Dim asValid() As String = {TimeCode(sSecret, Date.UtcNow), TimeCode(sSecret, Date.UtcNow.AddSeconds(-30)), TimeCode(sSecret, Date.UtcNow.AddSeconds(30))}
        Dim sWrong As String = New String() {"000000", "111111", "222222", "333333"}.First(Function(s) Not asValid.Contains(s))
        Assert.Contains("""bReportLoginFailure"":true", oFirst.Login("SYSADMIN@CylaTia", "admin", sWrong))
        Assert.Equal("", oFirst.Token)
        ' Credentials plus a correct code store the key and complete the login.
        Assert.Contains("""AuthenticationResult"":1", oFirst.Login("SYSADMIN@CylaTia", "admin", TimeCode(sSecret, Date.UtcNow)))

        ' The stored key is asked for, not offered again, in a new session.
        Dim oSecond As SiteClient = oSite.NewClient()
        ' A new client, and so a new session, is asked for the key, but TOTPCode is empty: the
        ' stored secret is not shown again.
        Dim sAsk As String = oSecond.Login()
        Assert.Contains("""bPromptForKey"":true", sAsk)
        Assert.Contains("""TOTPCode"":""""", sAsk)
        Assert.Equal("", oSecond.Token)
        Assert.Contains("""AuthenticationResult"":1", oSecond.Login("SYSADMIN@CylaTia", "admin", TimeCode(sSecret, Date.UtcNow)))

        ' Clearing the key answers 0. After that a new login is offered a fresh 32-character
        ' secret that differs from the old one.
        Assert.Contains("<RETURN_VALUE>0</RETURN_VALUE>", oSecond.Command("ClearTwoFactor", "Mailbox", "SYSADMIN", "Postoffice", "CylaTia"))
        Dim sNewOffer As String = oSite.NewClient().Login()
        Assert.Matches("""TOTPCode"":""[A-Z2-7]{32}""", sNewOffer)
        Assert.DoesNotContain(sSecret, sNewOffer)
    End Sub
End Class
