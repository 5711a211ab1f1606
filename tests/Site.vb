''' <summary>
''' Starts the site as the README says (start.sh, with the stand-in loaded from tests/data.sql) on
''' ports of its own, and stops it after the tests.
''' </summary>
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' SITE_PORT below must match the port in this address.
    ''' </summary>
    Public Const Address As String = "http://127.0.0.1:18080/"
    ''' <summary>
    ''' The same path reaches start.sh as DB_FILE and is opened directly by SetFileStream, so both
    ''' processes use one file.
    ''' </summary>
    Public Shared ReadOnly DatabaseFile As String = Path.Combine(Path.GetTempPath(), "register-tests.db")
    Private ReadOnly server As Process
    ''' <summary>
    ''' Collects both redirected streams for the startup failure message. It is written from the
    ''' process's event threads, hence the lock in Append.
    ''' </summary>
    Private ReadOnly output As New System.Text.StringBuilder

    Public Sub New()
        ' Climbs one folder at a time until start.sh appears. TrimEnd matters because "/a/bin/"
        ' would only lose its slash, while "/a/bin" moves up to "/a".
        Dim root = AppContext.BaseDirectory
        While Not File.Exists(Path.Combine(root, "start.sh"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        End While
        ' bash runs start.sh with the data script as its argument. Both streams are redirected so
        ' they can be read asynchronously.
        Dim info As New ProcessStartInfo("bash") With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        info.ArgumentList.Add(Path.Combine(root, "start.sh"))
        info.ArgumentList.Add(Path.Combine(root, "tests", "data.sql"))
        info.Environment("SITE_PORT") = "18080"
        info.Environment("FASTCGI_PORT") = "19000"
        info.Environment("DB_FILE") = DatabaseFile
        server = Process.Start(info)
        ' Handlers are attached before BeginOutputReadLine and BeginErrorReadLine start the reads.
        ' At end of stream e.Data is Nothing, which appends an empty line.
        AddHandler server.OutputDataReceived, Sub(s, e) Append(e.Data)
        AddHandler server.ErrorDataReceived, Sub(s, e) Append(e.Data)
        server.BeginOutputReadLine()
        server.BeginErrorReadLine()
        Using client As New HttpClient()
            ' Polls the contact page every 500 ms for up to five minutes, and stops early if the
            ' process dies. The first 200 returns from the constructor and leaves the server
            ' running. Connection failures surface from .Result as AggregateException and are
            ' ignored.
            Dim deadline = Date.Now.AddMinutes(5)
            While Date.Now < deadline AndAlso Not server.HasExited
                Try
                    If client.GetAsync(Address & "Contact.aspx").Result.StatusCode = HttpStatusCode.OK Then Return
                Catch ex As AggregateException
                End Try
                Threading.Thread.Sleep(500)
            End While
        End Using
        ' On timeout or early exit the process tree is killed and the output goes into the
        ' exception, which fails every test in the collection.
        Dispose()
        Throw New InvalidOperationException("The site did not start:" & vbLf & output.ToString())
    End Sub

    Private Sub Append(line As String)
        SyncLock output
            output.AppendLine(line)
        End SyncLock
    End Sub

    ''' <summary>Sets nast.fstream: files come from the FileTables by name, or from the rows' columns.</summary>
    Public Sub SetFileStream(value As Boolean)
        ' Opens a new connection each call and updates every nast row, so the site's next request
        ' sees the mode.
        Using connection As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & DatabaseFile)
            connection.Open()
            Using command = connection.CreateCommand()
                command.CommandText = "UPDATE nast SET fstream = $value"
                command.Parameters.AddWithValue("$value", If(value, 1, 0))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill(True) also ends processes the script started. WaitForExit blocks until the process
        ' is gone.
        If Not server.HasExited Then server.Kill(True)
        server.WaitForExit()
    End Sub
End Class

''' <summary>
''' Binds the "site" name on JobTests to one Site, created before the collection's first test and
''' disposed after its last.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class

''' <summary>Acts as a browser: keeps the session cookie, follows redirects and posts forms back.</summary>
Public Class Browser
    Private ReadOnly client As HttpClient
    ''' <summary>
    ''' Page holds the last HTML response only, while Body holds the bytes of every response.
    ''' </summary>
    Public Page As String = ""
    Public Url As Uri
    Public Last As HttpResponseMessage
    Public Body As Byte()

    Public Sub New()
        ' The cookie container keeps the session cookie. The handler follows redirects, so Url and
        ' Page reflect the final page.
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri(Site.Address)}
    End Sub

    Public Function [Get](path As String) As String
        Return Send(New HttpRequestMessage(HttpMethod.Get, path))
    End Function

    ''' <summary>Posts the current form back with its fields, changed by the given name=value pairs.</summary>
    Public Function Post(ParamArray changes As String()) As String
        Dim fields As New Dictionary(Of String, String)
        ' Only hidden, text and password inputs are kept, including the page's state fields.
        ' Submit buttons are left out so only the button named in the changes is posted.
        For Each input As Match In Regex.Matches(Page, "<input\b[^>]*>")
            Dim type = Attribute(input.Value, "type")
            If type = "hidden" OrElse type = "text" OrElse type = "password" Then fields(Attribute(input.Value, "name")) = Attribute(input.Value, "value")
        Next
        ' Sends the option marked selected, or else the first, as a browser would. The pattern
        ' expects name first in the select tag and selected before value in each option.
        For Each list As Match In Regex.Matches(Page, "<select name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim options = Regex.Matches(list.Groups(2).Value, "<option (selected=""selected"" )?value=""([^""]*)""")
            Dim chosen = options.FirstOrDefault(Function(o) o.Groups(1).Success)
            If chosen Is Nothing Then chosen = options.FirstOrDefault()
            If chosen IsNot Nothing Then fields(list.Groups(1).Value) = WebUtility.HtmlDecode(chosen.Groups(2).Value)
        Next
        ' Changes go in last and override page values. Split with a count of 2 keeps later "="
        ' signs inside the value.
        For Each change In changes
            Dim parts = change.Split("="c, 2)
            fields(parts(0)) = parts(1)
        Next
        ' The action is resolved against the current Url, so a relative action posts to the right
        ' path. With no form, the empty action posts back to Url itself.
        Dim action = WebUtility.HtmlDecode(Regex.Match(Page, "<form[^>]*action=""([^""]*)""").Groups(1).Value)
        Return Send(New HttpRequestMessage(HttpMethod.Post, New Uri(Url, action)) With {.Content = New FormUrlEncodedContent(fields)})
    End Function

    ''' <summary>Changes a drop-down list, which posts the page back at once.</summary>
    Public Function Choose(list As String, value As String) As String
        ' Setting __EVENTTARGET to the list's name is what raises its change event on the server.
        Return Post(list & "=" & value, "__EVENTTARGET=" & list)
    End Function

    Public Function SignIn(name As String, password As String) As String
        ' The GET fetches the login form so its hidden state fields are posted back.
        [Get]("Account/Login.aspx")
        Return Post("TextBox1=" & name, "TextBox2=" & password, "Button1=Войти")
    End Function

    ''' <summary>The keys of the rows that the page's visible register grid links to.</summary>
    Public Function RecordIds() As List(Of Integer)
        ' Every id link on the page is returned in page order, including repeats.
        Return Regex.Matches(Page, "Default\.aspx\?id=(\d+)").Select(Function(m) CInt(m.Groups(1).Value)).ToList()
    End Function

    Public Function Title() As String
        Return Regex.Match(Page, "<title>\s*(.*?)\s*</title>", RegexOptions.Singleline).Groups(1).Value
    End Function

    ''' <summary>The text of the label with this id, or Nothing when the page does not show it.</summary>
    Public Function Text(id As String) As String
        ' Only a span whose text holds no nested tag matches.
        Dim m = Regex.Match(Page, "<span id=""" & id & """[^>]*>([^<]*)</span>")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <summary>The caption of the button with this name, or Nothing when the page does not show it.</summary>
    Public Function Button(name As String) As String
        Dim m = Regex.Match(Page, "<input type=""submit"" name=""" & name & """ value=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    Private Function Send(request As HttpRequestMessage) As String
        ' Each call blocks on .Result until the response and body arrive.
        Last = client.SendAsync(request).Result
        Url = Last.RequestMessage.RequestUri
        Body = Last.Content.ReadAsByteArrayAsync().Result
        ' Page changes only for HTML. A download leaves the previous page in place for further
        ' posts, with the file in Body. The text is decoded as UTF-8.
        If Last.Content.Headers.ContentType?.MediaType = "text/html" Then Page = System.Text.Encoding.UTF8.GetString(Body)
        Return Page
    End Function

    Private Shared Function Attribute(tag As String, name As String) As String
        Dim m = Regex.Match(tag, "\b" & name & "=""([^""]*)""")
        ' A missing attribute gives "", so an input without a name is stored under the empty key.
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), "")
    End Function
End Class
