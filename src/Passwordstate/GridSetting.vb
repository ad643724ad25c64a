Namespace Passwordstate

    ''' <summary>The signed-in user's page size for each grid and screen resolution; 0 means all records.</summary>
    Public Class GridSetting

        ''' <summary>
        ''' Load and save share this filter, so both address the same row: one per user, grid and
        ''' screen resolution.
        ''' </summary>
        Private Const Filter As String = " WHERE UserID = @UserID AND GridName = @GridName AND ScreenResolution = @ScreenResolution"

        Public Shared Sub LoadGridSettings(gridName As String, screenResolution As String, grid As Telerik.Web.UI.RadGrid)
            Dim saved = Database.Query("SELECT PageSize FROM GridSettings" & Filter, "@UserID", HttpContext.Current.Session("UserID"), "@GridName", gridName, "@ScreenResolution", screenResolution)
            ' With no saved row, the grid keeps whatever paging the page gave it.
            If saved.Rows.Count = 0 Then Return
            Dim pageSize As Integer = saved.Rows(0)("PageSize")
            ' A saved 0 turns paging off and leaves PageSize as it was. A saved 25 turns paging on
            ' with 25 rows a page.
            grid.AllowPaging = pageSize <> 0
            If pageSize <> 0 Then grid.PageSize = pageSize
        End Sub

        Public Shared Sub SaveGridSettings(gridName As String, screenResolution As String, grid As Telerik.Web.UI.RadGrid, pageSize As String)
            Dim parameters = {"@PageSize", pageSize, "@UserID", HttpContext.Current.Session("UserID"), "@GridName", gridName, "@ScreenResolution", screenResolution}
            ' The update runs first. If it affects 0 rows, no row exists yet, so the same
            ' parameter array inserts one.
            If Database.Execute("UPDATE GridSettings SET PageSize = @PageSize" & Filter, parameters) = 0 Then
                Database.Execute("INSERT INTO GridSettings (UserID, GridName, ScreenResolution, PageSize) VALUES (@UserID, @GridName, @ScreenResolution, @PageSize)", parameters)
            End If
        End Sub

    End Class

End Namespace
