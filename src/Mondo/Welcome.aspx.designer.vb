Option Strict On
Option Explicit On

Namespace Mondo
  Partial Public Class Welcome
    
    '''<summary>
    '''hypMailboxes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hypMailboxes As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''uscToken control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents uscToken As Global.CylaTia.Clients.WebAdmin.Mondo.uscLanguageToken
  End Class
End Namespace
