' Stand-in for the program's sign-in screen: a plain form that takes a user name (no password is
' checked), puts it in the session and returns to the page it was sent from (ReturnUrl).
Public Class SignIn
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        If context.Request.HttpMethod = "POST" Then
            context.Session("UserID") = context.Request.Form("UserName")
            context.Response.Redirect(context.Request.QueryString("ReturnUrl"))
        Else
            context.Response.Write("<form method=""post"">User name <input name=""UserName""> <input type=""submit"" value=""Sign in""></form>")
        End If
    End Sub
End Class
