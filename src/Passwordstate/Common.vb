Namespace Passwordstate

    Public Class Common

        ''' <summary>
        ''' Sends a session with no signed-in user to the sign-in page of the SignInUrl setting, with the
        ''' path to come back to, and ends the request.
        ''' </summary>
        Public Shared Sub QuerySessionStatus(path As String)
            Dim context = HttpContext.Current
            If "" & context.Session("UserID") = "" Then
                context.Response.Redirect(ConfigurationManager.AppSettings("SignInUrl") & "?ReturnUrl=" & HttpUtility.UrlEncode(path), True)
            End If
        End Sub

        ''' <summary>The page head's CSS, from the stored styling setting.</summary>
        Public Shared Function ReturnCSSStyling() As String
            Dim baseColor = Database.Query("SELECT BaseColor FROM SystemSettings").Rows(0)("BaseColor")
            Return "<style type=""text/css"">.BaseColor { background-color: " & baseColor & "; color: #FFFFFF; }</style>"
        End Function

    End Class

End Namespace
