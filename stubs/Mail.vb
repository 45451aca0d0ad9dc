' Replacement of the maker's error texts, MIME header decoding, DKIM keys, directory store and SMS address maps.
Namespace CylaTia
    Public Class Errors
        Public Sub New(ByVal sLanguage As String, ByVal sClient As String)
        End Sub

        Public Function GetError(ByVal lCode As Long) As String
            Throw New NotImplementedException("C: error texts")
        End Function
    End Class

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

    Public Class DKIMSelectorKey
        Public Sub New(ByVal sKeyFile As String)
        End Sub

        Public Function GenerateNewPrivateKey(ByVal sKeySize As String) As Integer
            Throw New NotImplementedException("D: DKIM keys")
        End Function
    End Class

    Public Class Directory
        Public Function GetFilteredListDataView(ByVal sPostoffice As String, ByVal sFilter As String) As DataView
            Throw New NotImplementedException("D: directory")
        End Function
    End Class

    Public Class StoreLibrary
        Public Shared Function DirectoryEntry_Clear() As Long
            Throw New NotImplementedException("D: directory")
        End Function
        Public Shared Function Directory_ClearFilter() As Long
            Throw New NotImplementedException("D: directory")
        End Function
        Public Shared Function Directory_SetFilterProperty(ByVal sName As String, ByVal sValue As String) As Long
            Throw New NotImplementedException("D: directory")
        End Function
        Public Shared Function Directory_GetEntry() As Long
            Throw New NotImplementedException("D: directory")
        End Function
        Public Shared Function DirectoryEntry_Commit() As Long
            Throw New NotImplementedException("D: directory")
        End Function
        Public Shared Function Directory_FindClose() As Long
            Throw New NotImplementedException("D: directory")
        End Function
    End Class

    Public Module modDirectory
        Public Function VB_Directory_OpenEntry(ByVal sDli As String, ByVal sMachine As String) As Long
            Throw New NotImplementedException("D: directory")
        End Function
        Public Function VB_DirectoryEntry_GetProperty(ByVal sMachine As String, ByVal sName As String) As String
            Throw New NotImplementedException("D: directory")
        End Function
        Public Function VB_DirectoryEntry_SetProperty(ByVal sMachine As String, ByVal sName As String, ByVal sValue As String) As Long
            Throw New NotImplementedException("D: directory")
        End Function
    End Module

    Public Class SMSAddress
        Public Address As String = ""
        Public Number As String = ""
        Public Source As String = ""
        Public Destination As String = ""

        Public Function GetFilteredListDataView(ByVal sPostoffice As String, ByVal sScope As String, ByVal sFilter As String) As DataView
            Throw New NotImplementedException("E: SMS")
        End Function
        Public Function GetSMSAddressDetails(ByVal sPostoffice As String, ByVal sMachine As String, ByVal sNumber As String) As Integer
            Throw New NotImplementedException("E: SMS")
        End Function
        Public Function SMSAddressExists(ByVal sPostoffice As String, ByVal sMachine As String, ByVal sAddress As String) As Boolean
            Throw New NotImplementedException("E: SMS")
        End Function
        Public Function CreateSMSAddress(ByVal sPostoffice As String, ByVal sMachine As String, ByVal sNumber As String) As Long
            Throw New NotImplementedException("E: SMS")
        End Function
        Public Function EditSMSAddressDetails(ByVal sPostoffice As String, ByVal sOldAddress As String, ByVal sOldNumber As String, ByVal sMachine As String, ByVal sNewNumber As String) As Long
            Throw New NotImplementedException("E: SMS")
        End Function
        Public Function RemoveSMSAddress(ByVal sPostoffice As String, ByVal sMachine As String) As Long
            Throw New NotImplementedException("E: SMS")
        End Function
    End Class
End Namespace
