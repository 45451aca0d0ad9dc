Option Strict On
Option Explicit On

Namespace Mondo
Partial Public Class ContactOtherDetails

    '''<summary>
    '''uscToken control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents uscToken As Global.CylaTia.Clients.WebAdmin.Mondo.uscLanguageToken

    '''<summary>
    '''txtOtherStreetAddress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Public WithEvents txtOtherStreetAddress As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtOtherLocality control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Public WithEvents txtOtherLocality As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtOtherState control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Public WithEvents txtOtherState As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtOtherPostalCode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Public WithEvents txtOtherPostalCode As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtOtherCountry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Public WithEvents txtOtherCountry As Global.System.Web.UI.WebControls.TextBox
End Class
End Namespace
