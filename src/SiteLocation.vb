Namespace Passwordstate
    Public Class SiteLocation
        ' The sites named in strSiteLocations; an empty name asks for every site.
        Public Shared Function QuerySiteLocations(ByVal strSiteLocations() As String) As DataTable
            Dim strWhere As String = ""
            For i As Integer = 0 To strSiteLocations.Length - 1
                strWhere = strWhere & " OR @p" & i & " = '' OR SiteLocation = @p" & i
            Next
            Return Common.RunQuery("SELECT SiteID, SiteLocation FROM SiteLocations WHERE FALSE" & strWhere & " ORDER BY SiteLocation", strSiteLocations)
        End Function
    End Class
End Namespace
