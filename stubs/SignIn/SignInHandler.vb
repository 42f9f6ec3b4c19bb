' Stand-in for the sign-in of the larger program, which is not rebuilt here: it asks for a user ID, with no password,
' and two choices in place of what the program puts in the session at sign-in, then returns to ReturnUrl.
Public Class SignInHandler
    Implements IHttpHandler, SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        If context.Request.Form("UserID") <> "" Then
            context.Session("UserID") = context.Request.Form("UserID")
            context.Session("HostFolderPermissions") = CStr(context.Request.Form("HostFolderPermissions") = "on")
            context.Session("PassiveNode") = context.Request.Form("PassiveNode") = "on"
            context.Response.Redirect(If(context.Request.QueryString("ReturnUrl"), "~/folder.aspx"))
        End If
        context.Response.ContentType = "text/html"
        context.Response.Write("<!DOCTYPE html><html><head><title>Sign In</title></head><body><form method=""post"">" &
            "<p>User ID: <input name=""UserID"" /></p>" &
            "<p><label><input type=""checkbox"" name=""HostFolderPermissions"" checked /> May manage permissions on folders</label></p>" &
            "<p><label><input type=""checkbox"" name=""PassiveNode"" /> This server is a passive node</label></p>" &
            "<p><input type=""submit"" value=""Sign In"" /></p></form></body></html>")
    End Sub
End Class
