Namespace Mondo
    ''' <summary>
    ''' Placed by the list views; its markup is in uscPageBorder_End.ascx.
    ''' </summary>
    Public Class uscPageBorder_End
        Inherits System.Web.UI.UserControl
    End Class
End Namespace
