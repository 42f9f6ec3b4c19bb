Imports System.Configuration
Imports MySqlConnector

Namespace Passwordstate
    Public Class Common
        ' Sends a visitor who has not signed in to the sign-in, which brings them back to strReturnPath.
        Public Shared Sub QuerySessionStatus(ByVal strReturnPath As String)
            If CStr(HttpContext.Current.Session("UserID")) = "" Then
                HttpContext.Current.Response.Redirect("~/SignIn.axd?ReturnUrl=" & HttpUtility.UrlEncode(strReturnPath))
            End If
        End Sub

        Public Shared Function ReturnCSSStyling() As String
            Return "<link href=""styles.css"" rel=""stylesheet"" type=""text/css"" />"
        End Function

        ' Runs one SQL statement against the database of Web.config, its values bound in order as @p0, @p1 and so on.
        Friend Shared Function RunQuery(ByVal strSQL As String, ByVal ParamArray values() As Object) As DataTable
            Dim dtResults As New DataTable
            Using conn As New MySqlConnection(ConfigurationManager.ConnectionStrings("Security").ConnectionString)
                conn.Open()
                Using cmd As New MySqlCommand(strSQL, conn)
                    For i As Integer = 0 To values.Length - 1
                        cmd.Parameters.AddWithValue("@p" & i, values(i))
                    Next
                    dtResults.Load(cmd.ExecuteReader())
                End Using
            End Using
            Return dtResults
        End Function
    End Class
End Namespace
