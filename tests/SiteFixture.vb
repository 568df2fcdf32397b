Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Xml.Linq
Imports Mono.Data.Sqlite

''' <summary>Starts the site as the README does (start.sh) from its own copy of src/, with its own database, on a free port.</summary>
Public Class SiteFixture
    Implements IDisposable

    Public Const BillPage As String = "SampleCollectionInterface.aspx?BillNo=OPB1001&Bsno=1001&Pt_No=P0001&IPOP=O"
    Public ReadOnly Root As String
    Public ReadOnly BaseUrl As String
    Private ReadOnly server As Process

    Public Sub New()
        Me.New(New Dictionary(Of String, String))
    End Sub

    Protected Sub New(ByVal appSettings As Dictionary(Of String, String))
        Dim repo = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs from the test output folder until a folder holds start.sh. Trimming the trailing
        ' slash makes GetDirectoryName step to the parent instead of returning the same folder.
        Do Until File.Exists(Path.Combine(repo, "start.sh"))
            repo = Path.GetDirectoryName(repo.TrimEnd("/"c))
        Loop
        ' A fresh folder for each fixture keeps each server's files, Web.config and database apart
        ' from the others'.
        Root = Path.Combine(Path.GetTempPath(), "labsite-" & Guid.NewGuid().ToString("N"))
        CopyFolder(Path.Combine(repo, "src"), Root)
        Dim config = XDocument.Load(Path.Combine(Root, "Web.config"))
        ' Only keys that Web.config already has are changed, so a setting the file lacks is never
        ' added.
        For Each setting In config.Descendants("appSettings").Elements("add").Where(Function(e) appSettings.ContainsKey(e.Attribute("key").Value))
            setting.SetAttributeValue("value", appSettings(setting.Attribute("key").Value))
        Next
        config.Save(Path.Combine(Root, "Web.config"))
        ' Port 0 lets the system pick a free port. The port is read and then released so the
        ' server can bind it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim start As New ProcessStartInfo("bash", """" & Path.Combine(repo, "start.sh") & """ " & port) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        ' SITE_ROOT points start.sh at the copy rather than at src/.
        start.EnvironmentVariables("SITE_ROOT") = Root
        start.EnvironmentVariables("SKIP_BUILD") = "1"
        server = Process.Start(start)
        Dim line = server.StandardOutput.ReadLine()
        Do Until line Is Nothing OrElse line.StartsWith("http://")
            line = server.StandardOutput.ReadLine()
        Loop
        Assert.NotNull(line)
        BaseUrl = "http://127.0.0.1:" & port & "/LabResult/"
    End Sub

    Private Shared Sub CopyFolder(ByVal source As String, ByVal target As String)
        Directory.CreateDirectory(target)
        For Each file In Directory.GetFiles(source)
            IO.File.Copy(file, Path.Combine(target, Path.GetFileName(file)))
        Next
        ' obj and node_modules folders are skipped at every depth.
        For Each folder In Directory.GetDirectories(source).Where(Function(d) Not {"obj", "node_modules"}.Contains(Path.GetFileName(d)))
            CopyFolder(folder, Path.Combine(target, Path.GetFileName(folder)))
        Next
    End Sub

    ''' <summary>Lays the start data anew, as start.sh does.</summary>
    Public Sub ResetDatabase()
        ' Deleting the file first means the schema and seed run on an empty database, which
        ' opening the connection creates.
        File.Delete(Path.Combine(Root, "App_Data", "lab.db"))
        Execute(File.ReadAllText(Path.Combine(Root, "App_Data", "schema.sql")) & File.ReadAllText(Path.Combine(Root, "App_Data", "seed.sql")))
    End Sub

    ''' <summary>
    ''' Each call opens its own connection, and the Using blocks close it, so no connection stays
    ''' open between calls.
    ''' </summary>
    Private Function Connect() As SqliteConnection
        Dim connection As New SqliteConnection("Data Source=" & Path.Combine(Root, "App_Data", "lab.db"))
        connection.Open()
        Return connection
    End Function

    Public Sub Execute(ByVal sql As String)
        Using connection = Connect(), command As New SqliteCommand(sql, connection)
            command.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Value(ByVal sql As String) As String
        Using connection = Connect(), command As New SqliteCommand(sql, connection)
            ' A NULL result and an empty result set both come back as an empty string.
            Return Convert.ToString(command.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Each lab test's sub test code with its value of a column, in sub test order: "CBC=W1 DBIL=S1 ...".</summary>
    Public Function Tests(Optional ByVal column As String = "SMC_SLNO") As String
        ' The subquery sorts by sub test code before GROUP_CONCAT, and IFNULL leaves nothing after
        ' "=" for a missing value, as in "CBC= DBIL=S1". column is pasted into the SQL, so it may
        ' be an expression such as "SMC_USER || ' ' || SMC_OUTLET".
        Return Value("SELECT GROUP_CONCAT(TSC_PDCODESUB || '=' || IFNULL(" & column & ", ''), ' ') FROM (SELECT * FROM LAB_TEST ORDER BY TSC_PDCODESUB)")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends SIGTERM through kill, waits up to 20 seconds for the server to end, then removes
        ' the copied site.
        Process.Start("kill", "-TERM " & server.Id).WaitForExit()
        server.WaitForExit(20000)
        Directory.Delete(Root, True)
    End Sub
End Class

''' <summary>A test on a site: the start data laid anew and a new browser session for each test.</summary>
Public MustInherit Class SiteTest
    Protected ReadOnly site As SiteFixture
    Protected ReadOnly browser As Browser

    ''' <summary>
    ''' xUnit makes a new test class instance for each test, so this constructor gives each test
    ''' fresh data and a browser with no cookies.
    ''' </summary>
    Protected Sub New(ByVal site As SiteFixture)
        Me.site = site
        site.ResetDatabase()
        browser = New Browser(site)
    End Sub
End Class

''' <summary>
''' Classes in the "Site" collection share one SiteFixture, and xUnit runs them one after another
''' rather than in parallel.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

''' <summary>One user's browser session on the site: pages, their postbacks and the page's methods.</summary>
Public Class Browser
    Private ReadOnly site As SiteFixture
    Private ReadOnly client As HttpClient

    Public Sub New(ByVal site As SiteFixture)
        Me.site = site
        ' The cookie container carries the session cookie from one request to the next.
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
    End Sub

    Public Function GetPage(Optional ByVal page As String = SiteFixture.BillPage) As String
        ' Blocks on the task. GetStringAsync throws on an error status, so a failing page fails
        ' the test, whereas PostBack returns any body.
        Return client.GetStringAsync(site.BaseUrl & page).Result
    End Function

    ''' <summary>The fields a browser would post from the page's form.</summary>
    Public Shared Function FormOf(ByVal html As String) As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        ' Groups 1 and 2 are an input's tag name and attributes. Groups 3, 4 and 5 are a
        ' textarea's or select's tag name, attributes and body, and \3 ends the match at its own
        ' closing tag. Singleline lets the body span lines.
        For Each tag As Match In Regex.Matches(html, "<(input)\b([^>]*)>|<(textarea|select)\b([^>]*)>(.*?)</\3>", RegexOptions.Singleline)
            Dim element = tag.Groups(1).Value & tag.Groups(3).Value
            ' Only double-quoted attributes are read, with names lower-cased and values
            ' HTML-decoded. A repeated attribute name makes ToDictionary throw.
            Dim attributes = Regex.Matches(tag.Groups(2).Value & tag.Groups(4).Value, "([\w-]+)=""([^""]*)""").Cast(Of Match)().ToDictionary(Function(m) m.Groups(1).Value.ToLower(), Function(m) HttpUtility.HtmlDecode(m.Groups(2).Value))
            ' Nameless and disabled fields are left out, as a browser would leave them. disabled
            ' is seen only in its disabled="..." form.
            If Not attributes.ContainsKey("name") OrElse attributes.ContainsKey("disabled") Then Continue For
            Dim type = If(attributes.ContainsKey("type"), attributes("type"), "")
            If element = "textarea" Then
                form(attributes("name")) = HttpUtility.HtmlDecode(tag.Groups(5).Value)
            ElseIf element = "select" Then
                Dim options = Regex.Matches(tag.Groups(5).Value, "<option[^>]*value=""([^""]*)""")
                ' A select posts its first option's value, and a select with no options posts
                ' nothing.
                If options.Count > 0 Then form(attributes("name")) = options(0).Groups(1).Value
            ElseIf type = "checkbox" Then
                If attributes.ContainsKey("checked") Then form(attributes("name")) = "on"
            ElseIf type <> "button" AndAlso type <> "submit" Then
                form(attributes("name")) = If(attributes.ContainsKey("value"), attributes("value"), "")
            End If
        Next
        Return form
    End Function

    ''' <summary>The control name prefix of the bill row whose sub test is subPdCode ("RptBillDetails$ctl03$").</summary>
    Public Shared Function RowOf(ByVal form As Dictionary(Of String, String), ByVal subPdCode As String) As String
        Return form.First(Function(field) field.Key.EndsWith("$hidsubpdcode") AndAlso field.Value = subPdCode).Key.Replace("hidsubpdcode", "")
    End Function

    Public Function PostBack(ByVal form As Dictionary(Of String, String), Optional ByVal page As String = SiteFixture.BillPage) As String
        Dim body = String.Join("&", form.Select(Function(field) HttpUtility.UrlEncode(field.Key) & "=" & HttpUtility.UrlEncode(field.Value)))
        Using content As New StringContent(body, Encoding.UTF8, "application/x-www-form-urlencoded")
            Return client.PostAsync(site.BaseUrl & page, content).Result.Content.ReadAsStringAsync().Result
        End Using
    End Function

    ''' <summary>Opens the bill, leaves the tests in skip unchosen, sets the fields in changes (a bill row's as "SUBTEST$field") and clicks Generate.</summary>
    Public Function Generate(Optional ByVal skip As String() = Nothing, Optional ByVal changes As Dictionary(Of String, String) = Nothing, Optional ByVal page As String = SiteFixture.BillPage) As String
        Dim form = FormOf(GetPage(page))
        For Each subPdCode In If(skip, {})
            ' Removing a row's checkbox leaves its test unchosen, just as an unticked box is not
            ' posted.
            form.Remove(RowOf(form, subPdCode) & "ChkGenSlno")
        Next
        For Each change In If(changes, New Dictionary(Of String, String))
            ' A key with "$" names a bill row, so "GLU$txtRemarks" becomes RowOf(form, "GLU") &
            ' "txtRemarks". Any other key, such as "hdnmaxduration", is set as it stands.
            form(If(change.Key.Contains("$"), RowOf(form, change.Key.Split("$"c)(0)) & change.Key.Split("$"c)(1), change.Key)) = change.Value
        Next
        ' Posting btSave with the button's own text is what marks Generate as clicked.
        form("btSave") = " Generate "
        Return PostBack(form, page)
    End Function

    ''' <summary>Calls a page method of the sample collection page and answers its "d".</summary>
    Public Function CallMethod(ByVal name As String, ByVal arguments As Object) As Object
        Dim json As New JavaScriptSerializer()
        Using content As New StringContent(json.Serialize(arguments), Encoding.UTF8, "application/json")
            Dim answer = client.PostAsync(site.BaseUrl & "SampleCollectionInterface.aspx/" & name, content).Result.Content.ReadAsStringAsync().Result
            ' The properties of arguments become the method's JSON parameters. The method's result
            ' sits under "d" in the answer, for example "1" or "Success".
            Return CType(json.DeserializeObject(answer), Dictionary(Of String, Object))("d")
        End Using
    End Function
End Class
