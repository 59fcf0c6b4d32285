' Stand-in for the portal's sign-in page, which lies outside this code: it puts the UserCode it is
' given into the session and returns to ReturnUrl. It checks no password.
Imports System.Web.SessionState

Public Class SignInStub
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim userCode As String = context.Request("UserCode")
        Dim returnUrl As String = context.Request("ReturnUrl")
        If String.IsNullOrEmpty(userCode) Then
            context.Response.ContentType = "text/html"
            context.Response.Write("<html><body><form method='get'>User code <input name='UserCode' />" &
                "<input type='hidden' name='ReturnUrl' value='" & HttpUtility.HtmlAttributeEncode(returnUrl) & "' />" &
                "<input type='submit' value='Sign in' /></form></body></html>")
            Return
        End If
        context.Session("UserCode") = userCode
        context.Response.Redirect(If(String.IsNullOrEmpty(returnUrl), "/", returnUrl), False)
    End Sub
End Class
