Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports MySqlConnector

' Drives the served pages as a browser does, over the sample data freshly loaded, signed in through the sign-in stand-in.
Public Class Browser
    Private Shared ReadOnly Root As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../")
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}
    Public Html As String
    Public Url As Uri

    Public Sub New(Optional signIn As String = "UserID=jsmith&HostFolderPermissions=on")
        Query(IO.File.ReadAllText(Root & "src/App_Data/schema.sql") & IO.File.ReadAllText(Root & "stubs/sampledata.sql"))
        If signIn <> "" Then Send(HttpMethod.Post, "SignIn.axd?ReturnUrl=/folder.aspx", New StringContent(signIn, Text.Encoding.UTF8, "application/x-www-form-urlencoded"))
    End Sub

    Public Sub Open(path As String)
        Send(HttpMethod.Get, path, Nothing)
    End Sub

    ' Posts the form back with its hidden fields, text boxes and checked radio buttons; each "name=value" given
    ' replaces the fields of that name, and selects the item of that text where the name is a list box's.
    Public Sub PostBack(ParamArray changes() As String)
        Dim fields = Regex.Matches(Html, "<input [^>]*type=""(hidden|text|radio)""[^>]*>").Cast(Of Match)().
            Where(Function(m) m.Groups(1).Value <> "radio" OrElse m.Value.Contains("checked")).
            Select(Function(m) New KeyValuePair(Of String, String)(Attribute(m.Value, "name"), Attribute(m.Value, "value"))).ToList()
        fields.RemoveAll(Function(f) changes.Any(Function(c) c.StartsWith(f.Key & "=")))
        For Each change In changes.Select(Function(c) c.Split("="c))
            Dim item = Regex.Match(ListBox(change(0)), "<option value=""(\d+)""[^>]*>\s*" & Regex.Escape(WebUtility.HtmlEncode(change(1))) & "\s*<")
            fields.Add(New KeyValuePair(Of String, String)(change(0), If(item.Success, item.Groups(1).Value, change(1))))
        Next
        Send(HttpMethod.Post, Url.PathAndQuery, New FormUrlEncodedContent(fields))
    End Sub

    ' The texts of a list's items, as shown.
    Public Function Items(name As String) As String()
        Return Regex.Matches(ListBox(name), "<option[^>]*>\s*(.*?)\s*</option>").Cast(Of Match)().Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToArray()
    End Function

    Public Function Tag(id As String) As String
        Return Regex.Match(Html, "<[^>]* id=""" & id & """[^>]*>(.*?<)?").Value
    End Function

    ' Runs SQL against the application's database; each row comes back as its values joined by "|".
    Public Shared Function Query(sql As String) As String()
        Using connection As New MySqlConnection(XDocument.Load(Root & "src/Web.config").<configuration>.<connectionStrings>.<add>.@connectionString)
            connection.Open()
            Dim rows As New List(Of String)
            Using reader = New MySqlCommand(sql, connection).ExecuteReader()
                While reader.Read()
                    rows.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader(i))))
                End While
            End Using
            Return rows.ToArray()
        End Using
    End Function

    Private Function ListBox(name As String) As String
        Return Regex.Match(Html, "<select name=""" & name & """.*?</select>", RegexOptions.Singleline).Value
    End Function

    Private Shared Function Attribute(tag As String, name As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(tag, " " & name & "=""([^""]*)""").Groups(1).Value)
    End Function

    Private Sub Send(method As HttpMethod, path As String, content As HttpContent)
        Dim response = Client.SendAsync(New HttpRequestMessage(method, path) With {.Content = content}).Result
        Html = response.Content.ReadAsStringAsync().Result
        Url = response.RequestMessage.RequestUri
        Assert.True(response.IsSuccessStatusCode, Html)
    End Sub
End Class
