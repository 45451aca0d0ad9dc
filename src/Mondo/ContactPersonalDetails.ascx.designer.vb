Option Strict On
Option Explicit On

Namespace Mondo
Partial Public Class ContactPersonalDetails

    '''<summary>
    '''txtPhoneH control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Public WithEvents txtPhoneH As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtPhoneM control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Public WithEvents txtPhoneM As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtPhoneW control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Public WithEvents txtPhoneW As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtPhoneP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Public WithEvents txtPhoneP As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtHomeStreetAddress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Public WithEvents txtHomeStreetAddress As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtHomeLocality control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Public WithEvents txtHomeLocality As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtHomeState control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Public WithEvents txtHomeState As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtHomePostalCode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Public WithEvents txtHomePostalCode As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtHomeCountry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Public WithEvents txtHomeCountry As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtTempBirthday control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Public WithEvents txtTempBirthday As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tblPersonal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Public WithEvents tblPersonal As Global.System.Web.UI.WebControls.Table

    '''<summary>
    '''birthdayPickerLocation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Public WithEvents birthdayPickerLocation As Global.System.Web.UI.WebControls.TableCell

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
