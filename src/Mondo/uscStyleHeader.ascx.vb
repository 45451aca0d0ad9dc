Namespace Mondo
    ''' <summary>
    ''' Links the stylesheet (me.css) of the session's skin.
    ''' </summary>
    Public Class uscStyleHeader
        Inherits System.Web.UI.UserControl

        ''' <summary>
        ''' Writes one link element. Its href comes from the session's skin path, which the login
        ''' sets to an absolute path under ~/Skins/, and ResolveUrl turns the result into a client
        ''' URL.
        ''' </summary>
        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
            writer.AddAttribute("rel", "stylesheet")
            writer.AddAttribute("type", "text/css")
            writer.AddAttribute("href", ResolveUrl(CylaTia.WebPath.GetSkinFile(Session("skin"), "me.css", Server)))
            writer.RenderBeginTag("link")
            writer.RenderEndTag()
        End Sub
    End Class
End Namespace
