' Stand-in for the hospital system's sign-in page (~/Login.aspx): takes a user id,
' puts it into the session as GenFunction.CheckSession expects, and goes back to ReturnUrl.
Imports System.Web
Imports System.Web.SessionState

Public Class SignInStandIn
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim userId As String = context.Request("UserId") & ""
        If userId <> "" Then
            context.Session("UserID") = userId
            context.Response.Redirect(If(context.Request.QueryString("ReturnUrl"), "~/"), False)
            Return
        End If
        context.Response.Write("<!DOCTYPE html><html><head><title>Sign in</title></head><body><form method=""post"">" &
            "<label>User id <input name=""UserId"" /></label> <input type=""submit"" value=""Sign in"" /></form></body></html>")
    End Sub
End Class
