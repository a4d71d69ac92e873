Imports System.CodeDom.Compiler
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

' 002 (IxteNex.exe) run as 003 starts it: a process under mono with URL, SHA-256, target exe, pid,
' version and notes. The zip is served on 127.0.0.1; xdotool presses the window's OK/Close button.
Public Class UpdaterTests

    <Fact>
    Public Sub UpdatesTargetFolderFromZipAndStartsTarget()
        ' NewFolder gives each test its own temp root: target holds app.exe and app.cfg with the
        ' text "old", and work starts empty.
        Dim root = NewFolder()
        Dim zip = MakeUpdateZip(root)
        ' The hash is taken from the very bytes that are served, so the updater should accept the
        ' download and install it.
        RunUpdater(root, zip, Sha256Hex(zip))

        Assert.Equal("new", File.ReadAllText(Path.Combine(root, "target", "app.cfg")))
        ' Assert.Single requires exactly one app.cfg anywhere under work, at any depth. That copy
        ' must still read "old", so it is the backup of the replaced file, not the new one.
        Dim backups = Directory.GetFiles(Path.Combine(root, "work"), "app.cfg", SearchOption.AllDirectories)
        Assert.Equal("old", File.ReadAllText(Assert.Single(backups)))
        Dim started = Path.Combine(root, "target", "started.txt")
        ' The new app.exe writes started.txt into its working folder. Finding it in target
        ' therefore shows the target was started with target as its working directory. It runs as
        ' its own process, possibly after the updater has exited, so the test polls for up to 30
        ' s.
        Dim deadline = DateTime.Now.AddSeconds(30)
        Do Until File.Exists(started) OrElse DateTime.Now > deadline
            Thread.Sleep(200)
        Loop
        Assert.True(File.Exists(started), "the updated target was not started")
    End Sub

    <Fact>
    Public Sub RefusesZipWhoseSha256Differs()
        Dim root = NewFolder()
        Dim zip = MakeUpdateZip(root)
        ' These are the hash of other bytes. The zip itself is still served intact, so only the
        ' hash comparison can stop the update.
        RunUpdater(root, zip, Sha256Hex(Encoding.UTF8.GetBytes("another file")))

        Assert.Equal("old", File.ReadAllText(Path.Combine(root, "target", "app.cfg")))
        Assert.Equal("old", File.ReadAllText(Path.Combine(root, "target", "app.exe")))
        ' An empty work folder shows that no backup or downloaded file was left behind after the
        ' refusal.
        Assert.Empty(Directory.GetFiles(Path.Combine(root, "work"), "*", SearchOption.AllDirectories))
    End Sub

    Private Shared Function NewFolder() As String
        Dim root = Path.Combine(Path.GetTempPath(), "ixtenex-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "target"))
        Directory.CreateDirectory(Path.Combine(root, "work"))
        File.WriteAllText(Path.Combine(root, "target", "app.exe"), "old")
        File.WriteAllText(Path.Combine(root, "target", "app.cfg"), "old")
        Return root
    End Function

    ' The new version: app.cfg, and an app.exe that writes started.txt in its working folder.
    Private Shared Function MakeUpdateZip(root As String) As Byte()
        Dim content = Path.Combine(root, "zip")
        Directory.CreateDirectory(content)
        File.WriteAllText(Path.Combine(content, "app.cfg"), "new")
        ' The C# source writes started.txt by a relative path, so where it lands depends on the
        ' working directory the updater starts it with.
        Dim options As New CompilerParameters With {.GenerateExecutable = True, .OutputAssembly = Path.Combine(content, "app.exe")}
        Dim compiled = New Microsoft.CSharp.CSharpCodeProvider().CompileAssemblyFromSource(options,
            "class P { static void Main() { System.IO.File.WriteAllText(""started.txt"", ""started""); } }")
        ' Any compile error would leave the zip without a runnable app.exe, and the start check
        ' would fail for the wrong reason.
        Assert.Empty(compiled.Errors)
        Dim zipPath = Path.Combine(root, "update.zip")
        ' CreateFromDirectory omits the base folder by default, so app.cfg and app.exe sit at the
        ' zip's root rather than under "zip".
        ZipFile.CreateFromDirectory(content, zipPath)
        Return File.ReadAllBytes(zipPath)
    End Function

    Private Shared Function Sha256Hex(data As Byte()) As String
        Using sha = SHA256.Create()
            ' BitConverter gives pairs like "AB-CD-…"; removing the dashes leaves 64 upper-case
            ' hex digits.
            Return BitConverter.ToString(sha.ComputeHash(data)).Replace("-", "")
        End Using
    End Function

    ' Serves the zip on 127.0.0.1, runs the updater until its window is closed with its button.
    Private Shared Sub RunUpdater(root As String, zip As Byte(), sha As String)
        ' Port 0 makes the system choose a free port. The probe is stopped again so that
        ' HttpListener can bind that same number.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Using listener As New HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            Dim server As New Thread(
                Sub()
                    ' When the Using block disposes the listener, the blocked GetContext throws
                    ' one of the caught exceptions and the server thread ends quietly.
                    Try
                        Do
                            ' Every request gets the whole zip whatever its path, so "/update.zip"
                            ' only has to fall under the prefix. GetContext blocks until a request
                            ' arrives.
                            Dim context = listener.GetContext()
                            context.Response.ContentLength64 = zip.Length
                            context.Response.OutputStream.Write(zip, 0, zip.Length)
                            context.Response.Close()
                        Loop
                    Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                    End Try
                End Sub) With {.IsBackground = True}
            server.Start()

            ' Making work the updater's working directory is what the checks on work above rely
            ' on.
            Dim psi As New ProcessStartInfo("mono") With {.UseShellExecute = False, .WorkingDirectory = Path.Combine(root, "work")}
            ' The order is fixed: assembly path, URL, SHA-256, target exe, pid "0", version,
            ' notes. Each one is quoted so that "test notes" stays a single argument.
            psi.Arguments = String.Join(" ", {GetType(IxteNex.FrmUpdater).Assembly.Location,
                "http://127.0.0.1:" & port & "/update.zip", sha, Path.Combine(root, "target", "app.exe"), "0", "2.0.1", "test notes"}.
                Select(Function(a) """" & a & """"))
            ' This keeps MONO_IOMAP from the test run's environment out of the updater process.
            psi.EnvironmentVariables.Remove("MONO_IOMAP")
            Using updater = Process.Start(psi)
                Dim deadline = DateTime.Now.AddSeconds(90)
                ' Each round waits up to 1 s for exit, then clicks again, for at most 90 s. The
                ' point 279,283 is the button's centre: 217+62 and 264+19, half of 125x38.
                Do Until updater.WaitForExit(1000) OrElse DateTime.Now > deadline
                    ' The 125x38 button sits at (217,264) of the 560x320 window once the update ends. The pointer leaves
                    ' first: Mono's button takes no click from a pointer that was resting there before it was shown.
                    Using click = Process.Start(New ProcessStartInfo("xdotool", "mousemove 0 0 search --onlyvisible --name ^IxteNex$ mousemove --window %1 279 283 click 1") With {.UseShellExecute = False})
                        ' Waiting for xdotool keeps clicks from overlapping with the next round.
                        click.WaitForExit()
                    End Using
                Loop
                ' An updater that is still running at the deadline is killed, and the assertion
                ' below then fails, since a killed process does not report exit code 0.
                If Not updater.HasExited Then updater.Kill()
                Assert.True(updater.HasExited AndAlso updater.ExitCode = 0, "the updater did not close from its button")
            End Using
        End Using
    End Sub

End Class
