' Stand-in for signing in and for the Password List page that opens the popup.
' signin.aspx?UserID=...&FirstName=...&RA_PasswordListID=... copies each query-string value into the
' session under its own name, then goes to ReturnUrl, else to requestaccesspopup.aspx.
Public Class SignInHandler
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim query = context.Request.Unvalidated.QueryString
        If String.IsNullOrEmpty(query("UserID")) Then
            context.Response.StatusCode = 401
            context.Response.Write("Not signed in: open signin.aspx?UserID=...")
            Return
        End If
        For Each name As String In query
            context.Session(name) = query(name)
        Next
        context.Response.Redirect(If(query("ReturnUrl"), "requestaccesspopup.aspx"))
    End Sub
End Class
