Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the site (start.sh: Mono's FastCGI server behind nginx) on a free loopback port with a
''' fresh data folder, waits until it answers, and stops it at the end. It builds nothing itself.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    Public ReadOnly BaseUrl As String
    Public ReadOnly DataFolder As String
    Private ReadOnly oProcess As Process

    Public Sub New()
        Dim sRoot As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(sRoot, "start.sh"))
            sRoot = Path.GetDirectoryName(sRoot.TrimEnd("/"c))
        End While
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Dim iPort As Integer = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
        BaseUrl = "http://127.0.0.1:" & iPort & "/"
        DataFolder = Path.Combine(Path.GetTempPath(), "cylatia-test-" & Guid.NewGuid().ToString("N"))
        PrepareDataFolder()
        Dim oStart As New ProcessStartInfo("bash", "-c ""exec ./start.sh > '" & DataFolder & ".log' 2>&1""")
        oStart.WorkingDirectory = sRoot
        oStart.UseShellExecute = False
        oStart.EnvironmentVariables("PORT") = CStr(iPort)
        oStart.EnvironmentVariables("DATA") = DataFolder
        oProcess = Process.Start(oStart)
        Dim dtGiveUp As Date = Now.AddSeconds(180)
        Using oClient As New HttpClient()
            Do
                Threading.Thread.Sleep(500)
                Try
                    If oClient.GetAsync(BaseUrl & "Mondo/Request.aspx?Cmd=PING").Result.StatusCode = HttpStatusCode.OK Then Exit Do
                Catch ex As Exception
                End Try
                If Now > dtGiveUp Or oProcess.HasExited Then Throw New Exception("The site did not start: " & File.ReadAllText(DataFolder & ".log"))
            Loop
        End Using
    End Sub

    ''' <summary>Runs before the site starts; a fixture of its own may write into DataFolder here (the site seeds the rest on first use).</summary>
    Protected Overridable Sub PrepareDataFolder()
    End Sub

    ''' <summary>A new browser-like client with its own cookie session.</summary>
    Public Function NewClient() As SiteClient
        Return New SiteClient(BaseUrl)
    End Function

    ''' <summary>Writes rows into one of the replacement's tables (a DataTable's XML in the data folder).</summary>
    Public Sub AddRows(ByVal sTable As String, ByVal asColumns() As String, ByVal ParamArray aoRows()() As String)
        Dim sPath As String = Path.Combine(DataFolder, sTable & ".xml")
        Dim oTable As New DataTable(sTable)
        For Each sColumn As String In asColumns
            oTable.Columns.Add(sColumn, GetType(String))
        Next
        If File.Exists(sPath) Then oTable.ReadXml(sPath)
        For Each asRow As String() In aoRows
            oTable.Rows.Add(asRow)
        Next
        oTable.WriteXml(sPath, XmlWriteMode.WriteSchema)
    End Sub

    ''' <summary>Adds an enabled login (a row of the Logins table) without a two-factor key.</summary>
    Public Sub AddLogin(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sPassword As String, ByVal sRights As String)
        AddRows("Logins", {"Postoffice", "Username", "Password", "Rights", "Status", "Description", "TwoFactorKey"}, {sPostoffice, sMailbox, sPassword, sRights, "1", "", ""})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", "-TERM " & oProcess.Id).WaitForExit()
        oProcess.WaitForExit(20000)
        Try
            System.IO.Directory.Delete(DataFolder, True)
        Catch ex As Exception
        End Try
    End Sub
End Class

<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

''' <summary>
''' Speaks to the site as the pages' script does: one cookie session, and the validation token
''' that the login hands to the browser (its WebAdminToken cookie).
''' </summary>
Public Class SiteClient
    Public ReadOnly Http As HttpClient
    Public ReadOnly Cookies As New CookieContainer
    Private ReadOnly sBaseUrl As String

    Public Sub New(ByVal sBaseUrl As String)
        Me.sBaseUrl = sBaseUrl
        Http = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies, .AllowAutoRedirect = False})
        Http.BaseAddress = New Uri(sBaseUrl)
    End Sub

    Public ReadOnly Property Token As String
        Get
            Dim oCookie As Cookie = Cookies.GetCookies(New Uri(sBaseUrl))("WebAdminToken")
            If oCookie Is Nothing Then Return ""
            Return oCookie.Value
        End Get
    End Property

    ''' <summary>Request LOGIN; answers its JSON.</summary>
    Public Function Login(ByVal sUserName As String, ByVal sPassword As String, Optional ByVal sKey As String = "") As String
        Return Post("Mondo/Request.aspx?Cmd=LOGIN", "UserName", sUserName, "Password", sPassword, "Key", sKey)
    End Function

    Public Function Login() As String
        Return Login("SYSADMIN@CylaTia", "admin")
    End Function

    Public Function GetResponse(ByVal sPath As String) As HttpResponseMessage
        Return Http.GetAsync(sPath).Result
    End Function

    Public Function [Get](ByVal sPath As String) As String
        Return GetResponse(sPath).Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Posts the name/value pairs as a form.</summary>
    Public Function Post(ByVal sPath As String, ByVal ParamArray asPairs() As String) As String
        Dim oFields As New List(Of KeyValuePair(Of String, String))
        For i As Integer = 0 To asPairs.Length - 2 Step 2
            oFields.Add(New KeyValuePair(Of String, String)(asPairs(i), asPairs(i + 1)))
        Next
        Return Http.PostAsync(sPath, New FormUrlEncodedContent(oFields)).Result.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>The URL of Request.aspx for sCommand with the session's token and the name/value pairs.</summary>
    Public Function CommandUrl(ByVal sCommand As String, ByVal ParamArray asPairs() As String) As String
        Dim sUrl As String = "Mondo/Request.aspx?Cmd=" & Uri.EscapeDataString(sCommand) & "&ME_VALIDATIONTOKEN=" & Uri.EscapeDataString(Token)
        For i As Integer = 0 To asPairs.Length - 2 Step 2
            sUrl &= "&" & Uri.EscapeDataString(asPairs(i)) & "=" & Uri.EscapeDataString(asPairs(i + 1))
        Next
        Return sUrl
    End Function

    ''' <summary>The IDs of the ELEMENTs of a list command's answer, joined with commas.</summary>
    Public Shared Function Ids(ByVal sList As String) As String
        Return String.Join(",", Text.RegularExpressions.Regex.Matches(sList, "<ELEMENT ID=""([^""]*)""").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value))
    End Function

    ''' <summary>The RETURN_VALUE of a command's RESULT answer.</summary>
    Public Shared Function ReturnValue(ByVal sAnswer As String) As String
        Return XElement.Parse(sAnswer).Element("RETURN_VALUE").Value
    End Function

    ''' <summary>Runs a Request.aspx command as a GET; answers its text.</summary>
    Public Function Command(ByVal sCommand As String, ByVal ParamArray asPairs() As String) As String
        Return [Get](CommandUrl(sCommand, asPairs))
    End Function
End Class
