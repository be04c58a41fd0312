' Stand-in for the sign-in of the larger program, which this repository does not hold.
' /SignIn.axd?UserCode=U&HoCode=H&ReturnUrl=/page puts the user code and the hospital code into the
' session, as that sign-in does, and returns to the page; without them it shows a form that asks
' for them. It checks no password.
Public Class SignInStub
    Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim returnUrl As String = If(context.Request("ReturnUrl"), "~/")
        If String.IsNullOrEmpty(context.Request("UserCode")) OrElse String.IsNullOrEmpty(context.Request("HoCode")) Then
            context.Response.Write("<html><body><form method='get'>User code <input name='UserCode'/> Hospital code <input name='HoCode'/>" &
                                   "<input type='hidden' name='ReturnUrl' value='" & HttpUtility.HtmlAttributeEncode(returnUrl) & "'/>" &
                                   "<input type='submit' value='Sign in'/></form></body></html>")
            Return
        End If
        context.Session("UserCode") = context.Request("UserCode")
        context.Session("HoCode") = context.Request("HoCode")
        context.Response.Redirect(returnUrl, False)
    End Sub
End Class
