Namespace Passwordstate

    Public Class SecurityAdmin

        ''' <summary>True only when the signed-in user holds the security administrator role.</summary>
        Public Shared Function QueryIfSecurityAdminRole(role As String) As Boolean
            Return Database.Query("SELECT COUNT(*) FROM SecurityAdminRoles WHERE UserID = @UserID AND Role = @Role", "@UserID", HttpContext.Current.Session("UserID"), "@Role", role).Rows(0)(0) > 0
        End Function

    End Class

End Namespace
