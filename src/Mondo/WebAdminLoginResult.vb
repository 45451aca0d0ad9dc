Imports CylaTia.Administration

Namespace Mondo
''' <summary>
''' Holds the outcome of an administrator login. The defaults describe no failure, with result 0 and
''' language "en".
''' </summary>
Public Class WebAdminLoginResult

  Public bReportLoginFailure As Boolean = False
  Public bPromptForKey As Boolean = False
  Public KeyProvider As String = ""
  Public bKeyRequiresReset As Boolean = False
  Public sFailureDescription As String = ""
  Public AuthenticationResult As Long = 0
  Public SystemDescription As String = ""
  Public TOTPCode As String = "" 'This is a secret value used in comms to the client
  Public QRCodeURL As String = "" 'This is a representation of the QR code graph - graphs are generated on the client-side
  Public sLangId As String = "en"

  Private oLanguageTokens As CylaTia.Localization.LanguageTokens = Nothing

  ''' <summary>
  ''' Translates a failure code into the sLangId language. The tokens load once and are reused, so
  ''' sLangId must be set before the first call. The failure is then recorded as SetFailureText
  ''' records it.
  ''' </summary>
  Public Sub SetFailureCode(FailureCode As String, Optional iAuthenticationResult As Int32 = 0, Optional sSystemDescription As String = "")

    Dim sUserMessage As String = ""

    'Use the current language settings to derive an appropriate token
        If oLanguageTokens Is Nothing Then
            Dim sTokenFile As String = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory", "", "") & "\WebAdmin-Mondo.net-tokens-" & sLangId & ".map"
            oLanguageTokens = New CylaTia.Localization.LanguageTokens(sTokenFile, True)
        End If

    ' The code is wrapped to match the token keys, so BadPassword is looked up as
    ' [ME_TXT-BadPassword].
    sUserMessage = oLanguageTokens.GetTokenValue("[ME_TXT-" & FailureCode & "]")

    ' With no translation, the raw code is shown instead.
    If String.IsNullOrEmpty(sUserMessage) Then sUserMessage = FailureCode

    SetFailureText(sUserMessage, iAuthenticationResult, sSystemDescription)

  End Sub

  ''' <summary>
  ''' When no system description is given, the user-facing text is recorded as the system
  ''' description too.
  ''' </summary>
  Public Sub SetFailureText(FailureText As String, Optional iAuthenticationResult As Int32 = 0, Optional sSystemDescription As String = "")

    sFailureDescription = FailureText

    If Not String.IsNullOrEmpty(sSystemDescription) Then
      SystemDescription = sSystemDescription
    Else
      SystemDescription = sFailureDescription
    End If

    bReportLoginFailure = True
    AuthenticationResult = iAuthenticationResult

  End Sub

  ''' <summary>
  ''' Clears all failure state. The result defaults to 1.
  ''' </summary>
  Public Sub SetSuccess(Optional iAuthenticationResult As Int32 = 1)

    bReportLoginFailure = False
    sFailureDescription = ""
    SystemDescription = ""

    AuthenticationResult = iAuthenticationResult

  End Sub

End Class
End Namespace
