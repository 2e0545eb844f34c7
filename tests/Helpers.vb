Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' A database made from src/cashdb.sql in a folder of the test's own, and rows put in by the test.
''' </summary>
Public Class TestDb
    Public ReadOnly Folder As String
    ''' <summary>
    ''' This is the path of cashdb.cdb inside Folder, and the file is created by the first Exec.
    ''' </summary>
    Public ReadOnly File As String

    Public Shared ReadOnly Property Repo As String
        Get
            Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
            Do Until IO.File.Exists(Path.Combine(dir, "start.sh"))
                ' TrimEnd matters because BaseDirectory ends in a slash, and GetDirectoryName of a
                ' path ending in a slash returns that same folder rather than its parent.
                dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
            Loop
            Return dir
        End Get
    End Property

    Public Sub New(ByVal folder As String)
        Me.Folder = folder
        Directory.CreateDirectory(folder)
        File = Path.Combine(folder, "cashdb.cdb")
        ' Mono.Data.Sqlite creates the missing file on open, so the schema script both makes and
        ' fills it.
        Exec(IO.File.ReadAllText(Path.Combine(Repo, "src", "cashdb.sql")))
    End Sub

    ''' <summary>
    ''' Each call opens and closes its own connection, so no handle stays on the file between calls;
    ''' this lets tests move the file away. Values bind to the question marks by position.
    ''' </summary>
    Public Sub Exec(ByVal sql As String, ParamArray values() As Object)
        Using conn As New SqliteConnection("Data Source=" & File)
            conn.Open()
            Using cmd As New SqliteCommand(sql, conn)
                For Each value As Object In values
                    cmd.Parameters.Add(New SqliteParameter() With {.Value = value})
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The first column of the first row comes back as SQLite types it, which is why counts are
    ''' compared with Long literals.
    ''' </summary>
    Public Function Scalar(ByVal sql As String) As Object
        Using conn As New SqliteConnection("Data Source=" & File)
            conn.Open()
            Using cmd As New SqliteCommand(sql, conn)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub AddPage(ByVal name As String, ByVal text As String, Optional ByVal indexed As String = Nothing, Optional ByVal description As String = Nothing)
        Exec("INSERT INTO Files (FileName, FileTypeID, PageText, IndexedPageText, GroupDescription, FileDescription) VALUES (?, 1, ?, ?, 'G', ?)", name, text, indexed, description)
    End Sub
End Class

''' <summary>
''' The site started by the README's start command on a free loopback port, from a copy of src/
''' that holds one page of the test's own (session.aspx, which sets the session values named in
''' its query), with the test's data folder and registry values. Dispose stops it.
''' </summary>
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' The site runs from a copy under this GUID folder, and browser cookie jars live here too, so
    ''' Dispose removes everything at once.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "cashinet-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Db As TestDb
    Public ReadOnly Url As String
    Private ReadOnly _Start As Process

    Public Sub New(ByVal langId As Integer, ByVal locale As String)
        Run("bash", "-c ""mkdir -p '" & Root & "/src' && cd '" & TestDb.Repo & "' && cp start.sh '" & Root & "' && cp -r src/bin src/img src/*.aspx src/Global.asax src/Web.config src/cashdb.sql '" & Root & "/src'""")
        ' This C# page copies each query-string pair into Session, so LogIn can set session values
        ' without passing the licence check.
        IO.File.WriteAllText(Path.Combine(Root, "src", "session.aspx"), "<%@ Page Language=""C#"" %><script runat=""server"">void Page_Load(object s, EventArgs e) { foreach (string k in Request.QueryString) Session[k] = Request.QueryString[k]; }</script>")
        Db = New TestDb(Path.Combine(Root, "data"))

        ' Port 0 asks the OS for a free port; the listener stops at once so the site can bind that
        ' port.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Url = "http://127.0.0.1:" & port & "/"

        ' start.sh reads the port, data folder, language id and locale from these variables.
        Dim info As New ProcessStartInfo("bash", "start.sh") With {.WorkingDirectory = Root, .UseShellExecute = False}
        info.EnvironmentVariables("CASH_PORT") = port.ToString()
        info.EnvironmentVariables("CASH_DATA") = Db.Folder
        info.EnvironmentVariables("CASH_LANGID") = langId.ToString()
        info.EnvironmentVariables("CASH_LOCALE") = locale
        _Start = Process.Start(info)
        Dim until As Date = Now.AddSeconds(60)
        ' The loop polls a static image every 250 ms for up to 60 seconds. With -i the answer
        ' starts with the status line, so a 200 means the site is up.
        Do Until New Browser(Me).GetPage("img/btnClose2.png").StartsWith("HTTP/1.1 200") OrElse Now > until
            Threading.Thread.Sleep(250)
        Loop
    End Sub

    Public Shared Function Run(ByVal file As String, ByVal args As String) As Byte()
        Dim info As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(info), output As New MemoryStream()
            ' stdout is read to the end before WaitForExit, so a full pipe cannot stall the child
            ' process.
            p.StandardOutput.BaseStream.CopyTo(output)
            p.WaitForExit()
            Return output.ToArray()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' SIGTERM goes to the bash process running start.sh, and the wait is capped at 30 seconds
        ' before the folder is removed.
        Run("kill", "-TERM " & _Start.Id)
        _Start.WaitForExit(30000)
        Run("rm", "-rf '" & Root & "'")
    End Sub
End Class

''' <summary>
''' One browser with its own cookies, talking to the site through curl. Answers carry their headers.
''' </summary>
Public Class Browser
    ''' <summary>
    ''' This is a desktop browser's user-agent string, used as the default Agent.
    ''' </summary>
    Public Const Chrome As String = "Mozilla/5.0 (X11; Linux x86_64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/131.0.0.0 Safari/537.36"
    Public Agent As String = Chrome
    ''' <summary>
    ''' curl binds to this local address with --interface; tests set another loopback address to
    ''' appear outside the local network.
    ''' </summary>
    Public From As String = "127.0.0.1"
    Private ReadOnly _Site As Site
    Private ReadOnly _Jar As String

    Public Sub New(ByVal site As Site)
        _Site = site
        ' The jar sits in the site's Root and is read with -b and written with -c on every call,
        ' so the session cookie carries over between requests.
        _Jar = Path.Combine(site.Root, Guid.NewGuid().ToString("N") & ".jar")
    End Sub

    Public Function Fetch(ByVal page As String, ParamArray form() As String) As Byte()
        Dim args As New StringBuilder("-s -i -b '" & _Jar & "' -c '" & _Jar & "' --interface " & From)
        ' An empty Agent sends a bare User-Agent header, which makes curl drop the header
        ' entirely.
        args.Append(If(Agent = "", " -H ""User-Agent:""", " -A """ & Agent & """"))
        For Each field As String In form
            ' Any --data-urlencode makes curl send a POST; embedded double quotes are escaped for
            ' the argument string.
            args.Append(" --data-urlencode """ & field.Replace("""", "\""") & """")
        Next
        args.Append(" """ & _Site.Url & page & """")
        Return Site.Run("curl", args.ToString())
    End Function

    Public Function GetPage(ByVal page As String, ParamArray form() As String) As String
        Return Encoding.UTF8.GetString(Fetch(page, form))
    End Function

    ''' <summary>
    ''' Posts a form back with the hidden fields that its GET rendered.
    ''' </summary>
    Public Function PostBack(ByVal page As String, ParamArray fields() As String) As String
        Dim form As New List(Of String)(fields)
        ' The GET renders the __ hidden fields that WebForms expects back; the pattern relies on
        ' the attribute order name, id, value. Both requests share the jar, so they share one
        ' session.
        For Each hidden As Match In Regex.Matches(GetPage(page), "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            form.Add(hidden.Groups(1).Value & "=" & hidden.Groups(2).Value)
        Next
        Return GetPage(page, form.ToArray())
    End Function

    ''' <summary>
    ''' Gives this browser the session values that default.aspx sets when the licence check passes.
    ''' </summary>
    Public Function LogIn(ByVal clientIP As String, Optional ByVal clientNum As Integer = 7) As Browser
        ' ClientNum chooses the name of the search result page, frmcprN.htm, so tests that search
        ' pass distinct numbers. The method returns Me so calls can chain.
        GetPage("session.aspx?Pass=1&StartUp=1&ClientNum=" & clientNum & "&RegNum=12-1234567890-1234&strRegDate=01.02.2026&CashVer=1.0.0&ClientName=LOCALHOST&CorpLic=0&LimEd=0&ClientIP=" & clientIP)
        Return Me
    End Function

    Public ReadOnly Property SessionID As String
        Get
            ' In the jar's tab-separated lines the cookie name comes just before its value.
            Return Regex.Match(IO.File.ReadAllText(_Jar), "ASP\.NET_SessionId\t(\w+)").Groups(1).Value
        End Get
    End Property

    Public Sub SetCookie(ByVal name As String, ByVal value As String)
        ' The line follows curl's cookie-file layout: domain, subdomain flag, path, secure flag,
        ' an expiry of 0 for a session cookie, then name and value.
        IO.File.AppendAllText(_Jar, "127.0.0.1" & vbTab & "FALSE" & vbTab & "/" & vbTab & "FALSE" & vbTab & "0" & vbTab & name & vbTab & value & vbLf)
    End Sub
End Class
