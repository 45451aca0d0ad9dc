' Replacement of the maker's web utilities: token checks, dialog closing, path checks and zip downloads.
Imports System.IO.Compression

Namespace CylaTia
    Public Module Utilities
        ''' <summary>Ends the request unless it carries the session's validation token; with no session token the page shows Timeout.aspx.</summary>
        Public Sub SessionTokenCheck(ByVal oResponse As HttpResponse, ByVal oRequest As HttpRequest, ByVal sToken As String)
            If String.IsNullOrEmpty(sToken) Then
                HttpContext.Current.Server.Transfer("Timeout.aspx")
            ElseIf oRequest("ME_VALIDATIONTOKEN") <> sToken Then
                oResponse.Clear()
                oResponse.Write("Requested method is invalid without token.")
                oResponse.End()
            End If
        End Sub

        ''' <summary>True when a posted form does not carry the session's validation token in its ME_VALIDATIONTOKEN field.</summary>
        Public Function FormValidationFailed(ByVal oRequest As HttpRequest, ByVal sSessionId As String, ByVal sToken As String) As Boolean
            Return String.IsNullOrEmpty(sToken) OrElse oRequest.Form("ME_VALIDATIONTOKEN") <> sToken
        End Function

        Public Sub RefreshAndClose(ByVal oResponse As HttpResponse, ByVal oRequest As HttpRequest)
            oResponse.Write("<script type=""text/javascript"">if (window.opener) { window.opener.location.reload(); } self.close();</script>")
            oResponse.End()
        End Sub

        Public Function IllegalParentPath(ByVal sPath As String, ByVal oReserved As Object) As Boolean
            If sPath Is Nothing Then Return False
            Return sPath.Replace("/", "\").Split("\"c).Contains("..")
        End Function

        Public Sub WriteBufferAsZip(ByVal oResponse As HttpResponse, ByVal sEntryName As String, ByVal abContents() As Byte)
            Using oMemory As New MemoryStream
                Using oZip As New ZipArchive(oMemory, ZipArchiveMode.Create, True)
                    Using oEntry As Stream = oZip.CreateEntry(sEntryName).Open()
                        oEntry.Write(abContents, 0, abContents.Length)
                    End Using
                End Using
                oResponse.ContentType = "application/zip"
                oResponse.BinaryWrite(oMemory.ToArray())
            End Using
        End Sub

        Public Sub WriteFileAsZip(ByVal oResponse As HttpResponse, ByVal sPath As String)
            WriteBufferAsZip(oResponse, Path.GetFileName(sPath.Replace("\", "/")), File.ReadAllBytes(sPath))
        End Sub
    End Module
End Namespace
