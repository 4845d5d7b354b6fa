Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Xunit

''' <summary>
''' Starts the site as the README's start command does (start.sh), on ports and a database of
''' its own, with ShowVisitType set to 1, and stops it when the tests end.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' Found by walking up from the test binaries' folder until start.sh is there; every start.sh
    ''' run uses it as its working directory.
    ''' </summary>
    Public ReadOnly Root As String
    ''' <summary>
    ''' A fresh temp folder for each fixture instance, with the GUID in "N" format so it has no
    ''' dashes; start.sh gets it as TV_RUN, Web.config and the logs are read beneath it, and Dispose
    ''' deletes it.
    ''' </summary>
    Public ReadOnly RunFolder As String = Path.Combine(Path.GetTempPath(), "tvdisplay-tests-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The site listens here and FastCGI on Port + 1 (18081), so both ports must be free while the
    ''' tests run.
    ''' </summary>
    Public Const Port As Integer = 18080
    ''' <summary>
    ''' The same port goes to start.sh as TV_PGPORT and into Sql's connection string, so both reach
    ''' one database.
    ''' </summary>
    Private Const PgPort As Integer = 15433

    Public Sub New()
        Root = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(Root, "start.sh"))
            ' TrimEnd drops the trailing separator that BaseDirectory ends with, so
            ' GetDirectoryName returns the parent rather than the same folder.
            Root = Path.GetDirectoryName(Root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        ' The site folder under RunFolder exists only after start.sh runs, so this must come
        ' before the Web.config edit.
        RunScript("")
        Dim config As String = Path.Combine(RunFolder, "site", "Web.config")
        ' This is a plain text replace of that exact attribute pair; if the text is not found, the
        ' file is rewritten unchanged and no error is raised.
        File.WriteAllText(config, File.ReadAllText(config).Replace("""ShowVisitType"" value=""0""", """ShowVisitType"" value=""1"""))
        Using client As New HttpClient()
            ' Polls up to 120 times, one second apart; refused connections surface from .Result as
            ' AggregateException and are swallowed, and if OK never comes the loop just ends
            ' without an error.
            For attempt As Integer = 1 To 120
                Try
                    If client.GetAsync(Url("")).Result.StatusCode = HttpStatusCode.OK Then Exit For
                Catch ex As AggregateException
                End Try
                Threading.Thread.Sleep(1000)
            Next
        End Using
    End Sub

    Private Sub RunScript(ByVal arguments As String)
        ' An empty argument runs "start.sh " to start the site, and "stop" stops it.
        Dim info As New ProcessStartInfo("bash", "start.sh " & arguments) With {.WorkingDirectory = Root, .UseShellExecute = False}
        info.EnvironmentVariables("TV_RUN") = RunFolder
        info.EnvironmentVariables("TV_PORT") = Port.ToString()
        info.EnvironmentVariables("TV_PGPORT") = PgPort.ToString()
        info.EnvironmentVariables("TV_FCGIPORT") = (Port + 1).ToString()
        Using started As Process = Process.Start(info)
            started.WaitForExit()
            ' WaitForExit blocks until the script ends; a nonzero exit code fails the fixture,
            ' with the arguments in the message.
            If started.ExitCode <> 0 Then Throw New InvalidOperationException("start.sh " & arguments & " failed")
        End Using
    End Sub

    Public Function Url(ByVal query As String) As String
        Return "http://127.0.0.1:" & Port & "/TVFullScreen.aspx" & If(query = "", "", "?" & query)
    End Function

    ''' <summary>Runs SQL on the site's database; the parameters are @p0, @p1 ...</summary>
    Public Sub Sql(ByVal statement As String, ByVal ParamArray values() As Object)
        Using connection As New NpgsqlConnection("Host=127.0.0.1;Port=" & PgPort & ";Database=tvdisplay;Username=postgres")
            connection.Open()
            Using command As New NpgsqlCommand(statement, connection)
                For i As Integer = 0 To values.Length - 1
                    ' The value at index i becomes parameter "p" & i, which the statement names as
                    ' @p0, @p1 and so on.
                    command.Parameters.AddWithValue("p" & i, values(i))
                Next
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub Reset()
        ' All the listed tables are emptied in one statement, and RESTART IDENTITY resets their
        ' sequences so generated ids start again in each test.
        Sql("TRUNCATE TV_DISPLAY_UNIT, DOCTOR, DOCTOR_LEAVE, TV_PATIENT_CALL, OP_VISIT, BOOKING, TOKEN_CALL, TV_SCHEDULE RESTART IDENTITY")
    End Sub

    Public Function LogText() As String
        Dim folder As String = Path.Combine(RunFolder, "logs")
        If Not Directory.Exists(folder) Then Return ""
        ' Joins every log file with no separator, in the order GetFiles returns them; it returns
        ' "" before the logs folder exists.
        Return String.Join("", Directory.GetFiles(folder).Select(Function(name) File.ReadAllText(name)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        RunScript("stop")
        ' Runs after "stop", so the site's processes have been asked to end before their run
        ' folder is removed.
        Directory.Delete(RunFolder, True)
    End Sub
End Class

''' <summary>
''' xUnit gives every test class in the "Site" collection one shared SiteFixture, made before the
''' first test and disposed after the last.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

''' <summary>
''' A browser on the page: a GET, then refresh postbacks as the page's timer makes them (an
''' UpdatePanel async postback of btnrefreshs), keeping the session cookie and the form's fields.
''' Html is the page, or after a refresh the panels that came back; Scripts are the startup scripts.
''' </summary>
Public Class DisplayPage
    Private ReadOnly Client As HttpClient
    Private ReadOnly Address As String
    ''' <summary>
    ''' Holds each named input's last seen value, HTML-decoded, and Refresh posts them back as a
    ''' browser would.
    ''' </summary>
    Public ReadOnly Fields As New Dictionary(Of String, String)
    Public Html As String
    Public Scripts As New List(Of String)

    Public Sub New(ByVal site As SiteFixture, ByVal query As String, Optional ByVal clientAddress As String = Nothing)
        ' The cookie container carries the session cookie from the GET to every later postback.
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
        ' Sent only when an address is given, so the request appears to come from that client.
        If clientAddress IsNot Nothing Then Client.DefaultRequestHeaders.Add("X-Forwarded-For", clientAddress)
        Address = site.Url(query)
        Html = Client.GetStringAsync(Address).Result
        ReadFields(Html)
        ' Only scripts after the first "<body" are kept; Singleline lets a script span lines, and
        ' only the text between the tags is captured.
        Scripts = Regex.Matches(Html.Substring(Html.IndexOf("<body")), "<script type=""text/javascript"">(.*?)</script>", RegexOptions.Singleline).Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
    End Sub

    Private Sub ReadFields(ByVal markup As String)
        For Each input As Match In Regex.Matches(markup, "<input\b[^>]*>")
            Dim name As Match = Regex.Match(input.Value, "\bname=""([^""]*)""")
            Dim value As Match = Regex.Match(input.Value, "\bvalue=""([^""]*)""")
            ' A later input with the same name overwrites an earlier one, and an input without a
            ' value gets "".
            If name.Success Then Fields(name.Groups(1).Value) = If(value.Success, WebUtility.HtmlDecode(value.Groups(1).Value), "")
        Next
    End Sub

    Public Sub Refresh(Optional ByVal changed As Dictionary(Of String, String) = Nothing)
        ' Works on a copy, so changed values go out with this postback only; Fields is updated
        ' only from the response.
        Dim form As New Dictionary(Of String, String)(Fields)
        If changed IsNot Nothing Then
            For Each pair In changed
                form(pair.Key) = pair.Value
            Next
        End If
        form.Remove("btnrefreshs")
        ' The "panel|control" value names UpdatePanel2 as the panel and btnrefreshs as the control
        ' that caused the async postback.
        form("ScriptManger1") = "UpdatePanel2|btnrefreshs"
        form("__EVENTTARGET") = "btnrefreshs"
        form("__EVENTARGUMENT") = ""
        form("__ASYNCPOST") = "true"
        Dim request As New HttpRequestMessage(HttpMethod.Post, Address) With {.Content = New FormUrlEncodedContent(form)}
        ' This header asks for the length|type|id|content| delta format parsed below instead of a
        ' full page.
        request.Headers.Add("X-MicrosoftAjax", "Delta=true")
        Dim delta As String = Client.SendAsync(request).Result.Content.ReadAsStringAsync().Result
        Html = ""
        Scripts = New List(Of String)
        Dim position As Integer = 0
        ' For "5|updatePanel|UpdatePanel2|<b/>x|", lengthEnd is 1, typeEnd 13 and idEnd 26, so the
        ' content is the 5 characters "<b/>x". The next position is 33, the end of the string;
        ' because the length is counted, content may itself contain "|".
        Do While position < delta.Length
            Dim lengthEnd As Integer = delta.IndexOf("|"c, position)
            Dim typeEnd As Integer = delta.IndexOf("|"c, lengthEnd + 1)
            Dim idEnd As Integer = delta.IndexOf("|"c, typeEnd + 1)
            Dim kind As String = delta.Substring(lengthEnd + 1, typeEnd - lengthEnd - 1)
            Dim id As String = delta.Substring(typeEnd + 1, idEnd - typeEnd - 1)
            Dim content As String = delta.Substring(idEnd + 1, CInt(delta.Substring(position, lengthEnd - position)))
            If kind = "updatePanel" Then
                Html &= content
                ReadFields(content)
            ElseIf kind = "hiddenField" Then
                Fields(id) = content
            ElseIf kind = "scriptStartupBlock" Then
                ' The block's content ends with a "text" string property; the match takes its
                ' value and Regex.Unescape turns escapes such as \" back into plain characters.
                Scripts.Add(Regex.Unescape(Regex.Match(content, """text"":""(.*)""}$", RegexOptions.Singleline).Groups(1).Value))
            ElseIf kind = "error" Then
                Throw New InvalidOperationException(content)
            End If
            ' Skips the content and the "|" that follows it.
            position = idEnd + 1 + content.Length + 1
        Loop
    End Sub

    Public Function ScriptCount(ByVal text As String) As Integer
        ' Each script counts once, however often it contains the text.
        Return Scripts.Where(Function(script) script.Contains(text)).Count()
    End Function
End Class
