Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.Json.Nodes
Imports Microsoft.Data.Sqlite

''' <summary>
''' The built program in a folder of its own, run as its README starts it, against the SQL Server
''' and order service stand-ins on free ports with the test's own data, on the display of DISPLAY.
''' Dispose ends the processes it started, by their ids.
''' </summary>
Public Class Shop
    Implements IDisposable

    ''' <summary>
    ''' Four folders above the test assembly: the folder that holds src, stubs and tests, as the
    ''' paths below assume.
    ''' </summary>
    Private Shared ReadOnly Top As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("orderdownload").FullName
    Public ReadOnly SqlPort As Integer = FreePort()
    Public ReadOnly WebPort As Integer = FreePort()
    Public Program As Process
    Public SqlServer As Process
    Private ReadOnly mStarted As New List(Of Process)

    ''' <param name="rows">SQL run on the new database after Schema.sql.</param>
    ''' <param name="orders">The order service's data file.</param>
    Public Sub New(ByVal rows As String, ByVal orders As String)
        ' Copies the built program with its assemblies and config files into the test's folder, so
        ' its StartupPath is this folder and ServerDetail.txt, AppSettings.config and ErrLog land
        ' here.
        For Each file In Directory.GetFiles(Path.Combine(Top, "src/bin/Debug/net48")).Where(Function(f) f.EndsWith(".dll") OrElse f.EndsWith(".exe") OrElse f.EndsWith(".exe.config"))
            IO.File.Copy(file, Path.Combine(Folder, Path.GetFileName(file)))
        Next
        ' Running this copy of mono with OrderDownload.exe as its argument gives the process the
        ' file name OrderDownload.
        IO.File.Copy("/usr/bin/mono", Path.Combine(Folder, "OrderDownload"))
        IO.File.WriteAllText(Path.Combine(Folder, "rows.sql"), rows)
        ' rows.sql runs only when shop.db is created; the order service rereads orders.json on
        ' each request, so a test may rewrite it while the program runs.
        IO.File.WriteAllText(Path.Combine(Folder, "orders.json"), orders)
        Settings("http://127.0.0.1:" & WebPort & "/")
        ServerDetail("127.0.0.1," & SqlPort, "B1")
        StartSqlServer()
        Start("dotnet", Path.Combine(Top, "stubs/bin/Debug/net10.0/Stubs.dll") & " orders orders.json " & WebPort)
        ' The constructor returns once the order service's port accepts connections.
        WaitFor(Function() Answers(WebPort))
    End Sub

    Public Sub ServerDetail(ByVal server As String, ByVal branchCode As String, Optional ByVal minutes As String = "5")
        IO.File.WriteAllLines(Path.Combine(Folder, "ServerDetail.txt"), {server, "shop", "sa", "secret", branchCode, minutes})
    End Sub

    Public Sub Settings(ByVal internetCheckUrl As String)
        ' OrderServiceUrl always points at this shop's order service; its path does not matter
        ' there, since that service dispatches on the type query parameter alone.
        IO.File.WriteAllText(Path.Combine(Folder, "AppSettings.config"), "<appSettings><add key=""InternetCheckUrl"" value=""" & internetCheckUrl & """ /><add key=""OrderServiceUrl"" value=""http://127.0.0.1:" & WebPort & "/download"" /></appSettings>")
    End Sub

    Public Sub StartSqlServer()
        ' Numeric arguments give the port and the rest are SQL files, Schema.sql then rows.sql;
        ' these run only when shop.db is new, so a restart within a test keeps the data already
        ' written.
        SqlServer = Start("dotnet", Path.Combine(Top, "stubs/bin/Debug/net10.0/Stubs.dll") & " sqlserver shop.db " & SqlPort & " " & Path.Combine(Top, "src/Schema.sql") & " rows.sql")
        WaitFor(Function() Answers(SqlPort))
    End Sub

    Public Function StartProgram() As Process
        ' Program always holds the latest copy started; the return value lets a test keep hold of
        ' an earlier one.
        Program = Start(Path.Combine(Folder, "OrderDownload"), "OrderDownload.exe")
        Return Program
    End Function

    Private Function Start(ByVal file As String, ByVal arguments As String) As Process
        Dim info As New ProcessStartInfo(file, arguments) With {.WorkingDirectory = Folder}
        ' MONO_IOMAP lets Mono resolve the backslash paths that the program builds, such as
        ' StartupPath joined with \ServerDetail.txt.
        info.Environment("MONO_IOMAP") = "all"
        info.Environment("MONO_WINFORMS_XIM_STYLE") = "disabled"
        Dim started = Process.Start(info)
        mStarted.Add(started)
        Return started
    End Function

    ''' <summary>The rows of a query on the stand-in's database, each as its values joined by |.</summary>
    Public Function Query(ByVal sql As String) As List(Of String)
        Dim rows As New List(Of String)
        ' Pooling=False closes the file with the connection, so no pooled handle on shop.db
        ' outlives the query.
        Using db As New SqliteConnection("Data Source=" & Path.Combine(Folder, "shop.db") & ";Pooling=False"), command As New SqliteCommand(sql, db)
            db.Open()
            Using reader = command.ExecuteReader()
                While reader.Read()
                    ' A null value joins as an empty string, so a row of 50, D and null reads
                    ' 50|D|.
                    rows.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetValue(i))))
                End While
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>The orders of the data file that the program has reported as downloaded.</summary>
    Public Function Reported() As String
        ' The order service marks each reported order with a reported property in this same file.
        Dim orders = JsonNode.Parse(IO.File.ReadAllText(Path.Combine(Folder, "orders.json")))("B1").AsArray()
        Return String.Join(",", orders.Where(Function(o) o("reported") IsNot Nothing).Select(Function(o) o("c2RefNo").ToString()))
    End Function

    Public Function ErrLog(ByVal pattern As String) As String()
        Dim logs = Path.Combine(Folder, "ErrLog")
        ' Patterns take wildcards, as in Errlog_Dwnld*.txt; until the program has made the ErrLog
        ' folder, the answer is an empty array.
        Return If(Directory.Exists(logs), Directory.GetFiles(logs, pattern).Select(AddressOf IO.File.ReadAllText).ToArray(), {})
    End Function

    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 30) As Boolean
        ' Polls every 250 milliseconds and checks once more after the deadline, so a condition
        ' that turns true during the last sleep still counts.
        Dim deadline = Now.AddSeconds(seconds)
        While Now < deadline
            If condition() Then Return True
            Threading.Thread.Sleep(250)
        End While
        Return condition()
    End Function

    ''' <summary>Runs xdotool on the test display and returns what it printed.</summary>
    Public Shared Function Xdotool(ByVal arguments As String, Optional ByVal tool As String = "xdotool") As String
        ' The tool argument lets the same runner call xwininfo; only standard output is returned,
        ' trimmed.
        Dim run = Process.Start(New ProcessStartInfo(tool, arguments) With {.RedirectStandardOutput = True, .RedirectStandardError = True})
        Dim output = run.StandardOutput.ReadToEnd()
        run.WaitForExit()
        Return output.Trim()
    End Function

    ''' <summary>Whether a shown window of the program has this name (a button, a label, a dialog).</summary>
    Public Shared Function Shown(ByVal name As String) As Boolean
        ' The name is anchored as a regular expression, so only an exact match among visible
        ' windows counts.
        Return Xdotool("search --onlyvisible --name ""^" & name & "$""") <> ""
    End Function

    Public Shared Sub Click(ByVal name As String)
        WaitFor(Function() Shown(name))
        ' A second after the window shows, the pointer moves to it in two steps and clicks 20
        ' pixels right and 10 down from its corner; the first match is used when several windows
        ' share the name.
        Threading.Thread.Sleep(1000)
        Dim window = Xdotool("search --onlyvisible --name ""^" & name & "$""").Split(vbLf)(0)
        Xdotool("mousemove --window " & window & " 10 5 sleep 0.3 mousemove --window " & window & " 20 10 sleep 0.3 click 1")
    End Sub

    ''' <summary>Double-clicks the tray icon until the window shows; a balloon over it closes on a click.</summary>
    Public Shared Function DoubleClickTray() As Boolean
        ' xwininfo prints the tray's Absolute upper-left X and Y, and 12 is added to each to point
        ' inside the tray, so a tray at 1800,0 gives 1812,12.
        Dim tray = Xdotool("-name SystemTray", "xwininfo").Split(vbLf).Where(Function(l) l.Contains("Absolute upper-left")).Select(Function(l) CInt(l.Split(":"c)(1)) + 12).ToArray()
        Return WaitFor(Function()
                           ' Two clicks 0.1 seconds apart make the double-click; each try waits
                           ' two seconds for the Download button, and tries repeat for up to 15
                           ' seconds.
                           Xdotool("mousemove " & tray(0) & " " & tray(1) & " sleep 0.3 click 1 sleep 0.1 click 1")
                           Return WaitFor(Function() Shown("Download"), 2)
                       End Function, 15)
    End Function

    Private Shared Function Answers(ByVal port As Integer) As Boolean
        Try
            ' A connection succeeds only once the started process listens on the port.
            Using client As New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Shared Function FreePort() As Integer
        ' Port 0 lets the system pick an unused port, which Stop frees again so that a started
        ' process can bind it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only processes still running are killed, each waited for, before the folder and
        ' everything in it are deleted.
        For Each started In mStarted.Where(Function(p) Not p.HasExited)
            started.Kill()
            started.WaitForExit()
        Next
        Directory.Delete(Folder, True)
    End Sub
End Class
