' Replacement of the maker's MIME header decoding.
Namespace CylaTia
    Public Module modEncoding
        ''' <summary>Decodes the RFC 2047 encoded words (=?charset?B|Q?text?=) of a header value; the blanks between two encoded words go.</summary>
        Public Function DecodeMIMEHeader(ByVal sValue As String, ByVal sCharset As String) As String
            If String.IsNullOrEmpty(sValue) Then Return ""
            Return System.Text.RegularExpressions.Regex.Replace(sValue, "=\?([^?]+)\?([BbQq])\?([^?]*)\?=(\s+(?==\?))?", AddressOf DecodeWord)
        End Function

        Private Function DecodeWord(ByVal oMatch As System.Text.RegularExpressions.Match) As String
            Try
                Dim oEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(oMatch.Groups(1).Value)
                Dim sText As String = oMatch.Groups(3).Value
                If oMatch.Groups(2).Value.ToUpper = "B" Then Return oEncoding.GetString(Convert.FromBase64String(sText))
                Dim oBytes As New List(Of Byte)
                Dim i As Integer = 0
                While i < sText.Length
                    If sText(i) = "="c AndAlso i + 2 < sText.Length Then
                        oBytes.Add(Convert.ToByte(sText.Substring(i + 1, 2), 16))
                        i += 3
                    Else
                        oBytes.Add(CByte(AscW(If(sText(i) = "_"c, " "c, sText(i)))))
                        i += 1
                    End If
                End While
                Return oEncoding.GetString(oBytes.ToArray())
            Catch ex As Exception
                Return oMatch.Value
            End Try
        End Function
    End Module
End Namespace
