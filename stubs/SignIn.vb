' Stand-in for the sign-in of the larger program, which this project does not hold and does not
' rebuild. GET /SignIn?HoCode=H1&ReturnUrl=/CSSD/CSSDHome.aspx puts the hospital code H1 into
' Session("HoCode") and sends the browser back to ReturnUrl; without HoCode it asks for one.
Public Class SignInHandler
    Implements IHttpHandler, SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim sHospital As String = context.Request.QueryString("HoCode")
        Dim sReturnUrl As String = If(context.Request.QueryString("ReturnUrl"), "~/CSSD/CSSDHome.aspx")
        If String.IsNullOrEmpty(sHospital) Then
            context.Response.Write("<form method='get'><input type='hidden' name='ReturnUrl' value='" &
                HttpUtility.HtmlAttributeEncode(sReturnUrl) & "'/>Hospital code: <input name='HoCode'/> <input type='submit' value='Sign in'/></form>")
        Else
            context.Session("HoCode") = sHospital
            context.Response.Redirect(sReturnUrl, False)
        End If
    End Sub
End Class
