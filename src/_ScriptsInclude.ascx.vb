' User control that writes script tags into its literal for jQuery, jQuery UI and, when asked, a
' core library. It finds the scripts folder from the request path up to a lang segment. No tags
' are written when the path has no such segment or the folder is missing on disk.
Imports System.Text.RegularExpressions

Partial Public Class ScriptsInclude
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Checked without regard to case for "core", so a value such as "Core,Grid" adds LIBCore.js.
    ''' </summary>
    Public Libraries As String = ""

    Private Sub IncludeScript(ByVal sScriptPath As String)

        ' Appends to the existing text, so tags appear in the order of the calls.
        ltHeader.Text &= "<script type=""text/javascript"" src=""" & sScriptPath & """></script>"

    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim cMatch As Match
        ' The match is greedy, so it ends at the last lang segment. For /app/lang/en/page.aspx the
        ' match is /app/lang/, which gives /app/lang/sys/Scripts.
        Dim reBasePath As Regex = New Regex("^.*[/\\]lang[/\\]", RegexOptions.IgnoreCase)
        cMatch = reBasePath.Match(Request.Path)

        If cMatch.Success Then

            Dim sVirtualPath As String = cMatch.Value & "sys"


            Dim sScriptsPath As String = sVirtualPath & "/Scripts"


            If System.IO.Directory.Exists(Server.MapPath(sScriptsPath)) Then

                IncludeScript(sScriptsPath & "/jquery-min.js")

                ' Added after jquery-min.js because jQuery UI needs jQuery to load first.
                IncludeScript(sScriptsPath & "/jquery-ui-custom.min.js")


                If InStr(1, Libraries, "core", CompareMethod.Text) > 0 Then
                    IncludeScript(sScriptsPath & "/LIBCore.js")
                End If

            End If
        End If
    End Sub
End Class
