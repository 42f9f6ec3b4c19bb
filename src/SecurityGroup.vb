Namespace Passwordstate
    Public Class SecurityGroup
        ' The groups whose name holds strName, or is it when bolExactMatch; "" gives every group.
        Public Shared Function SearchForSecurityGroups(ByVal strName As String, ByVal bolExactMatch As Boolean) As DataTable
            Return Common.RunQuery("SELECT SecurityGroupID, SecurityGroupName, ADSecurityGroup, SiteID FROM SecurityGroups WHERE SecurityGroupName LIKE @p0 ORDER BY SecurityGroupName",
                                   If(bolExactMatch, strName, "%" & strName & "%"))
        End Function
    End Class
End Namespace
