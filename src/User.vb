Namespace Passwordstate
    Public Class User
        ' The accounts whose first name or surname holds strName, or is it when bolExactMatch; "" gives every account.
        Public Shared Function SearchForUsers(ByVal strName As String, ByVal bolExactMatch As Boolean, ByVal bolEnabledAccountsOnly As Boolean) As DataTable
            Return Common.RunQuery("SELECT UserID, FirstName, Surname, SiteID FROM Users WHERE (FirstName LIKE @p0 OR Surname LIKE @p0) AND (AccountEnabled OR NOT @p1) ORDER BY FirstName, Surname",
                                   If(bolExactMatch, strName, "%" & strName & "%"), bolEnabledAccountsOnly)
        End Function
    End Class
End Namespace
