Namespace Passwordstate

    Public Class PrivilegedAccount

        ''' <summary>
        ''' One row per permission on the credential. User rows carry their UserID, SecurityGroupID 0
        ''' and "FirstName Surname"; group rows an empty UserID and the group's ID and name.
        ''' </summary>
        Public Shared Function QueryPrivilegedAccountPermissions(privilegedAccountID As String) As DataTable
            ' The left joins keep every ACL row even when its user or group has no match, leaving
            ' those columns DBNull. UserSecurityGroup starts out as the group's name.
            Dim permissions = Database.Query("SELECT PrivilegedAccountACL.PrivilegedAccountACLID, PrivilegedAccountACL.PrivilegedAccountID, PrivilegedAccountACL.SecurityGroupID, PrivilegedAccountACL.UserID, SecurityGroups.SecurityGroupName AS UserSecurityGroup, SecurityGroups.ADSecurityGroup, PrivilegedAccountACL.AccessExpiresAt, UserAccounts.FirstName, UserAccounts.Surname FROM PrivilegedAccountACL LEFT JOIN UserAccounts ON UserAccounts.UserID = PrivilegedAccountACL.UserID LEFT JOIN SecurityGroups ON SecurityGroups.SecurityGroupID = PrivilegedAccountACL.SecurityGroupID WHERE PrivilegedAccountACL.PrivilegedAccountID = @PrivilegedAccountID", "@PrivilegedAccountID", privilegedAccountID)
            For Each permission As DataRow In permissions.Rows
                If permission("UserID") <> "" Then
                    ' User rows put the person's name into the group-name column, so one column
                    ' labels both kinds of row: FirstName "A" and Surname "B" give "A B". Setting
                    ' ADSecurityGroup to False keeps a user row from being marked as an AD group.
                    permission("UserSecurityGroup") = permission("FirstName") & " " & permission("Surname")
                    permission("ADSecurityGroup") = False
                End If
            Next
            ' Only the DefaultView is sorted. Binding through IListSource, as the grid does, lists
            ' the rows by this name, while Rows keeps the query's order.
            permissions.DefaultView.Sort = "UserSecurityGroup"
            Return permissions
        End Function

        Public Shared Sub RemovePrivilegedAccountsPermissions(privilegedAccountACLID As String, userID As String, securityGroupID As String, userSecurityGroup As String)
            ' Only the ACL ID picks the row to delete, and an ID that matches no row deletes
            ' nothing.
            Database.Execute("DELETE FROM PrivilegedAccountACL WHERE PrivilegedAccountACLID = @PrivilegedAccountACLID", "@PrivilegedAccountACLID", privilegedAccountACLID)
        End Sub

    End Class

End Namespace
