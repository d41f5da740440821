Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

' A fresh site started with stubs/run-site on a free loopback port, stopped and removed on Dispose.
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' The folder is unique to each site; run-site is given it, and the site's log is written
    ''' there. Dispose deletes it.
    ''' </summary>
    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "stockticker-site-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly BaseUrl As String
    Private ReadOnly server As Diagnostics.Process

    Public Sub New()
        ' Port 0 lets the system choose a free loopback port. The listener is stopped right away
        ' so the server can bind that port.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        BaseUrl = "http://127.0.0.1:" & port
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        ' This walks up from the test binaries' folder, one parent at a time, until it finds the
        ' folder that holds stubs/run-site.
        While Not IO.File.Exists(IO.Path.Combine(root, "stubs", "run-site"))
            root = IO.Path.GetDirectoryName(root.TrimEnd("/"c))
        End While
        IO.Directory.CreateDirectory(Folder)
        ' exec replaces bash with run-site, so server.Id is run-site's own process, and the TERM
        ' in Dispose reaches it. The log inside the folder collects both output streams.
        server = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("bash", String.Format("-c 'exec ""{0}/stubs/run-site"" {1} ""{2}"" > ""{2}/run-site.log"" 2>&1'", root, port, Folder)) With {.UseShellExecute = False})
        Dim started As DateTime = DateTime.Now
        ' Any HTTP error response, such as a 404 for the missing file, proves the server answers,
        ' so the loop ends. A WebException with no response is retried every 300 ms. After 120 s
        ' neither filter matches, and that exception leaves the constructor.
        Do
            Try
                Using client As New WebClient
                    client.DownloadString(BaseUrl & "/web.config.missing")
                End Using
            Catch ex As WebException When ex.Response IsNot Nothing
                Exit Do
            Catch ex As WebException When DateTime.Now - started < TimeSpan.FromSeconds(120)
                Threading.Thread.Sleep(300)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' kill sends TERM. The server then gets up to 20 s to exit before its folder is deleted.
        Diagnostics.Process.Start("kill", "-TERM " & server.Id).WaitForExit()
        server.WaitForExit(20000)
        IO.Directory.Delete(Folder, True)
    End Sub

End Class

' A browser of one user: follows redirects, keeps cookies and posts the page's form back.
Public Class Browser

    Private ReadOnly site As Site
    Private ReadOnly client As HttpClient
    Public Property Url As String
    Public Property Html As String

    Public Sub New(ByVal site As Site)
        Me.site = site
        ' The cookie container keeps the forms sign-in cookie across requests. HttpClientHandler
        ' follows redirects by default, which the sign-in and sign-out redirects rely on.
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
    End Sub

    Private Function Take(ByVal response As HttpResponseMessage) As String
        ' The Url is taken from the last request after redirects, so PostBack posts to the page
        ' whose form Html holds.
        Url = response.RequestMessage.RequestUri.PathAndQuery
        Html = response.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    Public Function Open(ByVal path As String) As String
        Return Take(client.GetAsync(site.BaseUrl & path).Result)
    End Function

    ' The form's fields as the browser would send them, with the given ones set (Nothing leaves one out).
    Public Function PostBack(ByVal target As String, ByVal ParamArray nameValues() As String) As String
        Dim fields As New Dictionary(Of String, String)
        ' Submit inputs are skipped, because the target is named through __EVENTTARGET. Unchecked
        ' checkboxes are skipped too, and checked ones send "on", as a browser does for a checkbox
        ' with no value.
        For Each input As Match In Regex.Matches(Html, "<input [^>]*>")
            Dim type As String = Attribute(input.Value, "type")
            If type = "submit" OrElse (type = "checkbox" AndAlso Not input.Value.Contains("checked")) Then Continue For
            fields(Attribute(input.Value, "name")) = If(type = "checkbox", "on", Attribute(input.Value, "value"))
        Next
        ' A newline right after <textarea> is dropped, as HTML parsing does, so the posted text
        ' equals what the page showed.
        For Each area As Match In Regex.Matches(Html, "<textarea [^>]*name=""([^""]*)""[^>]*>\r?\n?(.*?)</textarea>", RegexOptions.Singleline)
            fields(area.Groups(1).Value) = WebUtility.HtmlDecode(area.Groups(2).Value)
        Next
        ' The arguments come in name/value pairs, and a Nothing value removes the field. For
        ' example, ("txtUserName", "ann") replaces that box's value with ann.
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            fields.Remove(nameValues(i))
            If nameValues(i + 1) IsNot Nothing Then fields(nameValues(i)) = nameValues(i + 1)
        Next
        ' WebForms raises the click of the control named here, as a LinkButton's postback script
        ' would.
        fields("__EVENTTARGET") = target
        Return Take(client.PostAsync(site.BaseUrl & Url, New FormUrlEncodedContent(fields)).Result)
    End Function

    Private Shared Function Attribute(ByVal tag As String, ByVal name As String) As String
        ' The leading space keeps a name from matching the end of a longer attribute name. An
        ' attribute that is absent gives an empty string.
        Return WebUtility.HtmlDecode(Regex.Match(tag, " " & name & "=""([^""]*)""").Groups(1).Value)
    End Function

    Public Sub SignIn(ByVal userName As String)
        ' The page is opened first, so PostBack has the form's hidden fields to send back.
        Open("/Default.aspx")
        PostBack("cmdSignIn", "txtUserName", userName)
    End Sub

    ' Signs the editor in and saves the settings as they load, which points the module at this
    ' site's quote-service stand-in.
    Public Sub SignInAsEditor()
        SignIn("admin")
        Open("/Default.aspx?ctl=Module")
        PostBack("cmdUpdate")
    End Sub

    Public Sub AddSymbol(ByVal symbol As String, ByVal sortOrder As String)
        Open("/Default.aspx?ctl=Edit")
        ' The ctr1$ prefix comes from the ID "ctr1" that the host page gives the module control.
        PostBack("ctr1$cmdUpdate", "ctr1$txtSymbol", symbol, "ctr1$txtSortOrder", sortOrder)
    End Sub

    ' The Manage list as "symbol:order" rows, with each row's edit link.
    Public Function ManageRows() As List(Of String())
        Open("/Default.aspx?ctl=Manage")
        ' For example, a row "<td>IBM</td><td>1</td><td><a href=...>" gives {"IBM:1", the decoded
        ' href}.
        Return Regex.Matches(Html, "<td>([^<]*)</td><td>(\d+)</td><td><a [^>]*href=""([^""]*)""").Cast(Of Match).Select(Function(m) New String() {m.Groups(1).Value & ":" & m.Groups(2).Value, WebUtility.HtmlDecode(m.Groups(3).Value)}).ToList()
    End Function

End Class
