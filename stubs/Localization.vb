' Replacement of the maker's token maps: a .map file holds one "[TOKEN]=text" line per token.
Namespace CylaTia.Localization
    Public Class LanguageTokens
        Private ReadOnly oTokens As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal sFile As String, ByVal bCache As Boolean)
            Dim sPath As String = sFile.Replace("\", "/")
            If Not File.Exists(sPath) Then Return
            For Each sLine As String In File.ReadAllLines(sPath)
                Dim iSplit As Integer = sLine.IndexOf("]=")
                If sLine.StartsWith("[") AndAlso iSplit > 0 Then oTokens(sLine.Substring(0, iSplit + 1)) = sLine.Substring(iSplit + 2)
            Next
        End Sub

        ''' <summary>The token's text, or an empty string when the map has no such token.</summary>
        Public Function GetTokenValue(ByVal sToken As String) As String
            Dim sValue As String = ""
            If sToken IsNot Nothing AndAlso oTokens.TryGetValue(sToken, sValue) Then Return sValue
            Return ""
        End Function
    End Class
End Namespace
