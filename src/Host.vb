Namespace Passwordstate
    Public Class Host
        Public Shared Function QueryHostFolder(ByVal strHostID As String) As DataTable
            ' An unknown ID gives an empty table, not an error.
            Return Common.RunQuery("SELECT HostID, FolderName, PropagatePermissions FROM HostFolders WHERE HostID = @p0", strHostID)
        End Function

        ' A row for each permission: UserID is "" for a security group and "0" for all users and security groups.
        Public Shared Function QueryHostFolderPermissions(ByVal strHostID As String) As DataTable
            ' The group join needs UserID "", so a user row never gets a group name, and a row
            ' matching neither a user nor a group, such as the all-users row, gets "".
            ' ADSecurityGroup comes back as a signed integer, or NULL where no group joined.
            Return Common.RunQuery("SELECT p.UserID, COALESCE(CONCAT(u.FirstName, ' ', u.Surname), g.SecurityGroupName, '') AS UserSecurityGroup, p.SecurityGroupID, CAST(g.ADSecurityGroup AS SIGNED) AS ADSecurityGroup " &
                                   "FROM HostFolderPermissions p LEFT JOIN Users u ON u.UserID = p.UserID LEFT JOIN SecurityGroups g ON p.UserID = '' AND g.SecurityGroupID = p.SecurityGroupID WHERE p.HostID = @p0", strHostID)
        End Function

        ' The parent folder's PropagatePermissions, or with bolAllParentFolders every folder's above it, the nearest last.
        Public Shared Function QueryParentFolderPropagatingPermissions(ByVal intHostID As Integer, ByVal bolAllParentFolders As Boolean) As DataTable
            ' The anchor gives the parent at depth 1, and the recursive step runs only while @p1
            ' is true. For example, C under B under A gives B alone, or with True gives A then B.
            ' The last join drops a parent ID that has no HostFolders row.
            Return Common.RunQuery("WITH RECURSIVE Parents AS (SELECT ParentHostID AS HostID, 1 AS Depth FROM HostFolders WHERE HostID = @p0 " &
                                   "UNION ALL SELECT f.ParentHostID, p.Depth + 1 FROM HostFolders f JOIN Parents p ON f.HostID = p.HostID WHERE @p1) " &
                                   "SELECT f.HostID, f.PropagatePermissions FROM Parents p JOIN HostFolders f ON f.HostID = p.HostID ORDER BY p.Depth DESC", intHostID, bolAllParentFolders)
        End Function

        ' Every folder below, at every depth.
        Public Shared Function QueryNestedHostFolders(ByVal strHostID As String) As DataTable
            ' The folder itself is not included, and a folder with no children gives an empty
            ' table.
            Return Common.RunQuery("WITH RECURSIVE Nested AS (SELECT HostID FROM HostFolders WHERE ParentHostID = @p0 " &
                                   "UNION ALL SELECT f.HostID FROM HostFolders f JOIN Nested n ON f.ParentHostID = n.HostID) SELECT HostID FROM Nested", strHostID)
        End Function

        Public Shared Sub AddHostFolderPermissions(ByVal strHostID As String, ByVal strSecurityGroupID As String, ByVal strUserID As String)
            ' IGNORE turns errors such as a duplicate key into warnings, so adding a row that a
            ' unique key already holds changes nothing.
            Common.RunQuery("INSERT IGNORE INTO HostFolderPermissions (HostID, SecurityGroupID, UserID) VALUES (@p0, @p1, @p2)", strHostID, strSecurityGroupID, strUserID)
        End Sub

        Public Shared Sub RemoveHostFolderPermissions(ByVal strHostID As String, ByVal strSecurityGroupID As String, ByVal strUserID As String)
            Common.RunQuery("DELETE FROM HostFolderPermissions WHERE HostID = @p0 AND SecurityGroupID = @p1 AND UserID = @p2", strHostID, strSecurityGroupID, strUserID)
        End Sub
    End Class
End Namespace
