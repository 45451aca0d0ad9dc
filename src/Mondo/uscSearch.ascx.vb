Namespace Mondo
    ''' <summary>
    ''' Placed by the list views; its markup is in uscSearch.ascx.
    ''' </summary>
    Public Class uscSearch
        Inherits System.Web.UI.UserControl
    End Class
End Namespace
