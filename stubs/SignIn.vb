' Stand-in for the larger program's sign-in, which is not part of this page: it signs the browser
' in to the hospital that the HoCode setting names, by putting that code into Session("HoCode"),
' and sends it on to ReturnUrl. It checks no user.
Imports System.Configuration
Imports System.Web.SessionState

Public Class SignIn
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Session("HoCode") = ConfigurationManager.AppSettings("HoCode")
        context.Response.Redirect(context.Request("ReturnUrl"))
    End Sub

End Class
