Namespace Mondo
    ''' <summary>
    ''' A button that runs the client script in Action when clicked. Its values are kept in view
    ''' state, so pages may set them on the first load only.
    ''' </summary>
    Public Class uscButton
        Inherits System.Web.UI.UserControl

        Public Property Text As String
            Get
                Return CStr(ViewState("Text"))
            End Get
            Set(ByVal value As String)
                ViewState("Text") = value
            End Set
        End Property

        Public Property Title As String
            Get
                Return CStr(ViewState("Title"))
            End Get
            Set(ByVal value As String)
                ViewState("Title") = value
            End Set
        End Property

        Public Property Action As String
            Get
                Return CStr(ViewState("Action"))
            End Get
            Set(ByVal value As String)
                ViewState("Action") = value
            End Set
        End Property

        ''' <summary>
        ''' A missing view-state entry reads as True, so a button stays enabled until a page sets
        ''' Enabled to False.
        ''' </summary>
        Public Property Enabled As Boolean
            Get
                Return ViewState("Enabled") Is Nothing OrElse CBool(ViewState("Enabled"))
            End Get
            Set(ByVal value As Boolean)
                ViewState("Enabled") = value
            End Set
        End Property

        ''' <summary>
        ''' Writes one input element of type button in place of any markup of the control; its id is
        ''' ClientID, so client script can find the button by that id.
        ''' </summary>
        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
            writer.AddAttribute("type", "button")
            writer.AddAttribute("id", ClientID)
            writer.AddAttribute("value", Text)
            writer.AddAttribute("title", Title)
            ' An empty Action leaves out the onclick attribute altogether, so a click runs no
            ' script.
            If Not String.IsNullOrEmpty(Action) Then writer.AddAttribute("onclick", Action)
            If Not Enabled Then writer.AddAttribute("disabled", "disabled")
            ' Attributes added with AddAttribute attach to the next tag begun, so every
            ' AddAttribute call has to come before RenderBeginTag.
            writer.RenderBeginTag("input")
            writer.RenderEndTag()
        End Sub
    End Class
End Namespace
