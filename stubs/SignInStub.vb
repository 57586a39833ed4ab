' STAND-IN for the larger application's sign-in, which this page does not hold. It is not a real
' sign-in: a request to ~/SignIn.axd?HoCode=..&UserName=..&UserCode=..&PHCode=.. puts each value
' that the query gives into the session, as the real sign-in would, and answers "OK".
Public Class SignInStub
    Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        For Each key As String In context.Request.QueryString.AllKeys
            context.Session(key) = context.Request.QueryString(key)
        Next
        context.Response.ContentType = "text/plain"
        context.Response.Write("OK")
    End Sub
End Class
