Namespace Mondo
    ''' <summary>
    ''' Translates [ME_TXT-...] tokens through the token map of the session's language (English
    ''' when the session has none), found in the Application Directory.
    ''' </summary>
    Public Class uscLanguageToken
        Inherits System.Web.UI.UserControl

        Private oLanguageTokens As CylaTia.Localization.LanguageTokens

        Public Function GetText(ByVal sToken As String) As String
            If oLanguageTokens Is Nothing Then
                Dim sLang As String = Session("lang")
                If String.IsNullOrEmpty(sLang) Then sLang = "en"
                Dim oRegistryAccess As New CylaTia.RegistryAccess
                oLanguageTokens = New CylaTia.Localization.LanguageTokens(oRegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\WebAdmin-Mondo.net-tokens-" & sLang & ".map", True)
            End If
            Return oLanguageTokens.GetTokenValue(sToken)
        End Function
    End Class
End Namespace
