' Sign-in stand-in: the hospital's sign-in service is not part of this project, and nothing in it
' sets Session("UserCode"). This handler, registered at /stubs/SignIn.ashx by stubs/web.config,
' stores the user code it is given in the session and says so. It checks nothing.
Public Class SignIn
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        context.Session("UserCode") = context.Request("UserCode")
        context.Response.Write("Signed in as " & System.Web.HttpUtility.HtmlEncode(context.Request("UserCode")))
    End Sub
End Class
