Namespace Mondo
    ''' <summary>
    ''' Placed by the list views; its markup is in uscMessageList.ascx.
    ''' </summary>
    Public Class uscMessageList
        Inherits System.Web.UI.UserControl
    End Class
End Namespace
