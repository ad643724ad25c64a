' Stand-in for the larger program's sign-in and privileged accounts list, which are not part of this
' code: puts into the session what they would, from the query string, then opens the page.
Public Class SignIn
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean = True Implements IHttpHandler.IsReusable

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim query = context.Request.Unvalidated.QueryString
        If query("UserID") = "" Then
            context.Response.Write("<form>User ID <input name=""UserID""> Privileged Account ID <input name=""PrivilegedAccountID""> <button>Sign in</button></form>")
            Return
        End If
        For Each key In {"UserID", "PrivilegedAccountID", "CredentialDescription", "UserCultureInfo", "ScreenResolution"}
            context.Session(key) = If(query(key), "")
        Next
        context.Session("CultureInfo") = If(query("CultureInfo"), CultureInfo.CurrentCulture.Name)
        context.Session("PassiveNode") = CBool(If(query("PassiveNode"), "False"))
        context.Response.Redirect("/admin/privilegedaccounts/permissions.aspx")
    End Sub

End Class
