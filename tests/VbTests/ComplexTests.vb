Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports WhatsAppSenderPro

''' <summary>
''' Issue 7: schools of a complex, announcements, secondary computers, desktop update. Each test
''' drives FrmMain's own handlers (private, so through reflection) on the SQL Server stand-in.
''' </summary>
Public Class ComplexTests

    ''' <summary>
    ''' Invokes a non-public instance method of target by name through reflection, so tests can call
    ''' the form's private handlers directly. The name must match exactly one such method, and args
    ''' must fit its parameters.
    ''' </summary>
    Private Shared Function Run(target As Object, name As String, ParamArray args() As Object) As Object
        Try
            Return target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args)
        Catch ex As TargetInvocationException
            ' Rethrowing the inner exception makes a failing handler report its own exception
            ' instead of the reflection wrapper. Because it is rethrown here, the stack trace
            ' starts at this line.
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Raises Click as a user's click does; the forms are never shown here.</summary>
    Private Shared Sub Click(control As Control)
        ' OnClick is protected on Control, so it is reached by reflection. It raises the Click
        ' handlers of any control, not only buttons, because PerformClick exists only on button
        ' controls.
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(control, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Searches depth first: each direct child is tested before that child's own descendants, and
    ''' the first match in Controls order wins. With text Nothing, any control of type T matches.
    ''' Otherwise Text only has to contain text, so a search for "Save" would also match "Save all".
    ''' Returns Nothing when no control matches.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(parent As Control, Optional text As String = Nothing) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T AndAlso (text Is Nothing OrElse c.Text.Contains(text)) Then Return CType(c, T)
            Dim inner = Find(Of T)(c, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens its own connection to the named database, so the query reads that database whichever
    ''' one the program or TestDb is currently using. It returns the first column of the first row,
    ''' or Nothing when there is no row.
    ''' </summary>
    Private Shared Function ScalarIn(databaseName As String, sql As String) As Object
        Using cn As New SqlConnection(TestDb.ConnectionString(databaseName)), cmd As New SqlCommand(sql, cn)
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Two schools are added to one complex, one after the other, through the stage picker and its
    ''' add dialog. The switch handler is then called for each school and must make that school's
    ''' own database the active one.
    ''' </summary>
    <Fact>
    Public Sub AddedComplexSchoolsGetTheirOwnDatabasesAndTheSwitchOpensEach()
        TestDb.Reset()
        SignIn.AsAdministrator()
        ' Setting the activation school code to CMPTEST7 gives this database that complex code.
        ' The directory count at the end of the test filters on the same code.
        TestDb.Exec("UPDATE dbo.SystemSettings SET SettingValue=@p0 WHERE SettingName=N'PlatformActivationSchoolCode'", "CMPTEST7")
        ' Any complex-schools and activation files left under the application-data folders by an
        ' earlier run are deleted, so they cannot carry over into this run. The complex file is
        ' deleted again in Finally.
        Dim complexFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "DRAVOVO", "complex-schools.ini")
        If File.Exists(complexFile) Then File.Delete(complexFile)
        Dim activationFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DRAVOVO", "activation.settings")
        If File.Exists(activationFile) Then File.Delete(activationFile)
        ' Each entry holds the stage name to pick in the combo box, the school name, and the
        ' ministry number. The asserts below expect the ministry number to name the school's
        ' database as DRAVOVO_SCHOOL_ followed by that number.
        Dim stages = {({"الابتدائي", "ابتدائية النور", "T7001"}), ({"المتوسط", "متوسطة النور", "T7002"})}
        Try
            Using main As New FrmMain(), steps As New Steps()
                For Each stage In stages
                    ' A database left from an earlier run for this ministry number is dropped
                    ' through master first. The SchoolCode read below can then only come from a
                    ' database created in this run.
                    Using cn As New SqlConnection(TestDb.ConnectionString("master")), cmd As New SqlCommand("IF DB_ID(N'DRAVOVO_SCHOOL_" & stage(2) & "') IS NOT NULL DROP DATABASE [DRAVOVO_SCHOOL_" & stage(2) & "];", cn)
                        cn.Open()
                        cmd.ExecuteNonQuery()
                    End Using
                    ' Added as a user does, from the stage picker (the switch menu's add entry opens
                    ' it) and its add dialog, first without the ministry number.
                    steps.Add(Function(f) f.Text = "اختيار المرحلة - DRAVOVO",
                              Sub(f)
                                  ' In the picker, the add-stage button is pressed first and then
                                  ' the exit button. The step after this one answers the add
                                  ' dialog.
                                  Ui.Click(f, "+ إضافة مرحلة")
                                  Ui.Click(f, "خروج")
                              End Sub)
                    steps.Add(Function(f) f.Text = "إضافة مدرسة للمجمع",
                              Sub(f)
                                  ' The dialog has exactly one combo box, since Single throws
                                  ' otherwise. TextBox 0 takes the school name and TextBox 1 the
                                  ' ministry number.
                                  Ui.All(Of ComboBox)(f).Single().SelectedItem = stage(0)
                                  Ui.All(Of TextBox)(f)(0).Text = stage(1)
                                  ' The first save is pressed while the ministry number is still
                                  ' empty, which raises the prompt checked after the loop. The
                                  ' number is then typed and saved a second time.
                                  Ui.Click(f, "حفظ وإضافة")
                                  Ui.All(Of TextBox)(f)(1).Text = stage(2)
                                  Ui.Click(f, "حفظ وإضافة")
                              End Sub)
                    ' Called once for each stage. The steps registered above answer the forms it
                    ' opens, and it must return False both times.
                    Assert.False(CBool(Run(main, "EnsureComplexSchoolSelected")))
                Next
                ' steps.AllText collects the text of the forms seen during the steps. The prompt
                ' for the missing ministry number must appear in it at least once.
                Assert.Contains("أدخل الرقم الوزاري", steps.AllText)

                ' Exactly two schools must load. Index i is paired with stages(i) below, so the
                ' list must follow the order in which the schools were added.
                Dim schools = CType(Run(main, "LoadComplexSchools"), IList)
                Assert.Equal(2, schools.Count)
                For i = 0 To 1
                    ' The handler is expected to read its school from the sender's Tag. A new menu
                    ' item carrying that school therefore drives the switch without opening the
                    ' menu.
                    Run(main, "ComplexSchoolMenuItem_Click", New ToolStripMenuItem() With {.Tag = schools(i)}, EventArgs.Empty)
                    ' ActiveSchoolDatabase is read by reflection as a shared property, with
                    ' Nothing as the target. It must name the database of the school just switched
                    ' to.
                    Dim active = CStr(GetType(FrmMain).Assembly.GetType("WhatsAppSenderPro.ModuleConnection").GetProperty("ActiveSchoolDatabase").GetValue(Nothing))
                    Assert.Equal("DRAVOVO_SCHOOL_" & stages(i)(2), active)
                    ' Queries the school's database directly. Its SchoolInfo row must hold the
                    ' ministry number as SchoolCode, which shows the database was created for this
                    ' school.
                    Assert.Equal(stages(i)(2), ScalarIn(active, "SELECT SchoolCode FROM dbo.SchoolInfo"))
                    ' A message naming the stage switched to must also have been shown.
                    Assert.Contains("تم الانتقال إلى " & stages(i)(0), steps.AllText)
                Next
            End Using
            ' Checked after the forms are disposed: the directory must hold exactly one row for
            ' each of the two added schools under the complex code.
            Assert.Equal(2, TestDb.Scalar("SELECT COUNT(*) FROM dbo.ZENLETRA7ComplexSchoolDirectory WHERE ComplexCode=N'CMPTEST7'"))
        Finally
            If File.Exists(complexFile) Then File.Delete(complexFile)
            ' TestDb is pointed back at the main database, so later tests run against it whatever
            ' the school switch changed.
            TestDb.UseDatabase(TestDb.MainDatabase)
        End Try
    End Sub

    ''' <summary>
    ''' Only the title and body are filled in before publishing. The stored row must then show
    ''' TargetType 'all' and an expiry exactly seven days after the publish time.
    ''' </summary>
    <Fact>
    Public Sub PublishedAnnouncementIsStoredWithItsExpiry()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Using main As New FrmMain(), watcher As New DialogWatcher()
            Run(main, "ShowAnnouncementsPage")
            main.Controls.Find("txtAnnouncementTitle", True)(0).Text = "اجتماع أولياء الأمور"
            main.Controls.Find("txtAnnouncementBody", True)(0).Text = "يوم الأحد بعد الظهر"
            Click(main.Controls.Find("btnPublishAnnouncement", True)(0))
            Assert.Contains("تم حفظ الإعلان", watcher.AllText)
        End Using
        ' Single fails if publishing wrote no row or more than one.
        Dim row = TestDb.Table("SELECT Title, TargetType, PublishDate, ExpiryDate FROM dbo.DRAVOVO_ParentAnnouncements").Rows.Cast(Of DataRow).Single()
        Assert.Equal("اجتماع أولياء الأمور", row("Title"))
        Assert.Equal("all", row("TargetType"))
        ' The expiry date defaults to a week after the publish date, at the same time.
        Assert.Equal(TimeSpan.FromDays(7), CDate(row("ExpiryDate")) - CDate(row("PublishDate")))
    End Sub

    <Fact>
    Public Sub GradeAnnouncementIsStoredWithItsGradeAndClass()
        TestDb.Reset()
        SignIn.AsAdministrator()
        ' Two students of the same grade, in classes 1 and 2, give the grade and class picked
        ' below.
        Ui.AddStudents("1000000001|سالم أحمد|الأول|1|0501000001", "1000000002|خالد علي|الأول|2|0501000002")
        Using main As New FrmMain(), watcher As New DialogWatcher()
            Run(main, "ShowAnnouncementsPage")
            main.Controls.Find("txtAnnouncementTitle", True)(0).Text = "رحلة الصف الأول"
            main.Controls.Find("txtAnnouncementBody", True)(0).Text = "يوم الخميس"
            ' Index 1 of the target combo box is expected to be the per-class target, which is
            ' stored as TargetType 'class'.
            CType(main.Controls.Find("cmbAnnouncementTarget", True)(0), ComboBox).SelectedIndex = 1
            CType(main.Controls.Find("cmbAnnouncementGrade", True)(0), ComboBox).SelectedItem = "الأول"
            CType(main.Controls.Find("cmbAnnouncementClass", True)(0), ComboBox).SelectedItem = "2"
            Click(main.Controls.Find("btnPublishAnnouncement", True)(0))
            Assert.Contains("تم حفظ الإعلان", watcher.AllText)
        End Using
        ' The first row's three columns are joined with "|", so the expected value is TargetType,
        ' grade and class in that order.
        Assert.Equal("class|الأول|2", String.Join("|", TestDb.Table("SELECT TargetType, GradeName, ClassName FROM dbo.DRAVOVO_ParentAnnouncements").Rows(0).ItemArray))
    End Sub

    ''' <summary>
    ''' Two pending device requests are seeded directly in the table. The first is approved and the
    ''' second rejected through the preview window's buttons.
    ''' </summary>
    <Fact>
    Public Sub PendingSecondaryComputersAreApprovedOrRejected()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Dim devices = {Guid.NewGuid(), Guid.NewGuid()}
        For i = 0 To 1
            ' PublicKeyHash is 32 bytes, each equal to i + 1. Device 0 gets 0x01 repeated and
            ' device 1 gets 0x02 repeated, so device 0's hex column reads "01" 32 times.
            TestDb.Exec("INSERT INTO dbo.Zenletra7DeviceApprovals(DeviceId,DeviceName,PublicKeyHash,ApprovalStatus,RequestedAt,LastSeenAt) VALUES(@p0,@p1,@p2,N'PENDING',SYSUTCDATETIME(),SYSUTCDATETIME())", devices(i), "LAB-PC-" & i, Enumerable.Repeat(CByte(i + 1), 32).ToArray())
        Next
        Using main As New FrmMain(), watcher As New DialogWatcher(DialogResult.Yes)
            Run(main, "OpenSecondaryDevicesPreview", Nothing, EventArgs.Empty)
            ' The preview is found by searching main's control tree, so it must be hosted inside
            ' the main window rather than opened as a separate top-level form.
            Dim preview = Find(Of FrmSecondaryDevicesPreview)(main)
            ' The refresh button is pressed so the grid is filled from the seeded table.
            Click(Find(Of Button)(preview, "تحديث الطلبات"))
            Dim grid = Find(Of DataGridView)(preview)
            ' The key column shows the key hash as hex (CONVERT style 2).
            Assert.Equal(String.Concat(Enumerable.Repeat("01", 32)), grid.Rows.Cast(Of DataGridViewRow).Single(Function(r) Guid.Parse(CStr(r.Cells(0).Value)) = devices(0)).Cells("بصمة المفتاح").Value)
            For Each item In {(devices(0), "اعتماد", "APPROVED"), (devices(1), "رفض", "REJECTED")}
                ' Rows are matched by the GUID in the first cell, not by position, so the grid's
                ' sort order does not matter. Setting CurrentCell picks the row the next button
                ' acts on.
                Dim row = grid.Rows.Cast(Of DataGridViewRow).Single(Function(r) Guid.Parse(CStr(r.Cells(0).Value)) = item.Item1)
                grid.CurrentCell = row.Cells(0)
                Click(Find(Of Button)(preview, item.Item2))
                ' The status is read back right after each click, so each button must write its
                ' decision to the table before its handler returns.
                Assert.Equal(item.Item3, TestDb.Scalar("SELECT ApprovalStatus FROM dbo.Zenletra7DeviceApprovals WHERE DeviceId=@p0", item.Item1))
            Next
            ' Approving must record the signed-in administrator's user name in ApprovedBy.
            Assert.Equal(SignIn.AdminUserName, TestDb.Scalar("SELECT ApprovedBy FROM dbo.Zenletra7DeviceApprovals WHERE DeviceId=@p0", devices(0)))
        End Using
    End Sub

    <Fact>
    Public Sub SubscriptionsPageWithoutThePlatformServerStaysReadOnly()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Using main As New FrmMain(), watcher As New DialogWatcher()
            Run(main, "ShowSubscriptionsPage")
            ' The page must come up read-only. The private flag is read by reflection, and
            ' pressing the SMS button must then show the label saying the SMS service is
            ' unavailable.
            Assert.True(CBool(GetType(FrmMain).GetField("platformSubscriptionReadOnly", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(main)))
            Click(Find(Of Button)(main, "الرسائل النصية SMS"))
            Assert.NotNull(Find(Of Label)(main, "خدمة الرسائل النصية SMS غير متاحة"))
        End Using
    End Sub

    ''' <summary>
    ''' The updater replaces the files of the running program's folder and waits for that process to
    ''' end, so the update is started from a second test run whose program (the xunit runner) was
    ''' copied into a test folder. That run feeds the update check's result to FrmMain and presses
    ''' "update now"; this one serves the zip on 127.0.0.1 and waits for the folder's file.
    ''' </summary>
    <Fact>
    Public Sub UpdateNowStartsTheUpdaterWhichReplacesTheProgramsFiles()
        ' The same test serves two roles. When VBTESTS_UPDATE_URL is set, this is the child run:
        ' it fills in the update card's private fields and presses "update now". Otherwise it is
        ' the parent run: it builds the test folder and zip, serves the zip, and starts the child.
        Dim childUrl = Environment.GetEnvironmentVariable("VBTESTS_UPDATE_URL")
        If childUrl IsNot Nothing Then
            Using main As New FrmMain(), watcher As New DialogWatcher(DialogResult.Yes)
                ' Shows the card for version 9.9.9, and the dialog text must later contain that
                ' version.
                Run(main, "ShowSidebarUpdateCard", "9.9.9", "تحسينات", False)
                GetType(FrmMain).GetField("sidebarUpdateDownloadUrl", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(main, childUrl)
                ' This is the SHA-256 of the zip that the parent computed, as lowercase hex with
                ' no dashes. The file the child downloads is expected to match it.
                GetType(FrmMain).GetField("sidebarUpdateSha256", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(main, Environment.GetEnvironmentVariable("VBTESTS_UPDATE_SHA"))
                GetType(FrmMain).GetField("sidebarUpdateFileExists", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(main, True)
                Run(main, "btnSidebarUpdateNow_Click", Nothing, EventArgs.Empty)
                Assert.Contains("9.9.9", watcher.AllText)
            End Using
            ' Returning ends the child's test here. The child's exit code then tells the parent
            ' whether these asserts passed.
            Return
        End If

        Dim folder = Path.Combine(Path.GetTempPath(), "vbtests-update-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' Every file beside the running test runner (command-line argument 0) is copied into a new
        ' folder named with a GUID. The child is started from these copies, so the updater
        ' replaces files there and not in the build output.
        For Each f In Directory.GetFiles(Path.GetDirectoryName(Path.GetFullPath(Environment.GetCommandLineArgs()(0))))
            File.Copy(f, Path.Combine(folder, Path.GetFileName(f)))
        Next
        ' The updater, IxteNex.exe, is copied with overwrite allowed, because the runner's folder
        ' may already contain it.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IxteNex.exe"), Path.Combine(folder, "IxteNex.exe"), True)
        ' notes.txt starts out as "old" and the zip's notes.txt holds "new". The file's content
        ' therefore shows whether the update was applied.
        File.WriteAllText(Path.Combine(folder, "notes.txt"), "old")
        Dim zip As Byte()
        Using ms As New MemoryStream()
            ' leaveOpen True keeps the MemoryStream usable after the archive is disposed. The
            ' archive has to be disposed before ToArray so that its central directory is written.
            Using archive As New ZipArchive(ms, ZipArchiveMode.Create, True), w As New StreamWriter(archive.CreateEntry("notes.txt").Open())
                w.Write("new")
            End Using
            zip = ms.ToArray()
        End Using
        ' Port 0 makes the OS pick a free loopback port. The probe is stopped so that HttpListener
        ' can use the same port number.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Using listener As New HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            ' Only one request is served: the callback answers the first request, whatever its
            ' path, with the zip bytes. No further BeginGetContext is issued after it.
            listener.BeginGetContext(Sub(ar)
                                         Dim context = listener.EndGetContext(ar)
                                         context.Response.OutputStream.Write(zip, 0, zip.Length)
                                         context.Response.Close()
                                     End Sub, Nothing)
            ' The child runs the copied xunit console under mono against this test assembly,
            ' filtered by -method to this test alone. UseShellExecute must be False for
            ' EnvironmentVariables to apply.
            Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(folder, "xunit.console.exe") & """ """ & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VbTests.dll") & """ -method VbTests.ComplexTests." & NameOf(UpdateNowStartsTheUpdaterWhichReplacesTheProgramsFiles)) With {.UseShellExecute = False}
            psi.EnvironmentVariables("VBTESTS_UPDATE_URL") = "http://127.0.0.1:" & port & "/update.zip"
            psi.EnvironmentVariables("VBTESTS_UPDATE_SHA") = BitConverter.ToString(SHA256.Create().ComputeHash(zip)).Replace("-", "").ToLowerInvariant()
            Using child = Process.Start(psi)
                ' Waits up to 120 s for the child, and exit code 0 means its one test passed.
                Assert.True(child.WaitForExit(120000))
                Assert.Equal(0, child.ExitCode)
            End Using
            Try
                ' The updater keeps running after the child exits, so notes.txt is polled for up
                ' to 90 s while messages are pumped.
                Assert.True(DialogWatcher.PumpUntil(Function() File.ReadAllText(Path.Combine(folder, "notes.txt")) = "new", 90000))
                ' The replaced file was backed up first.
                Assert.Contains("old", Directory.GetFiles(folder, "notes.txt", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)))
            Finally
                ' The updater waits on its "done" screen; it is the only process run from this folder.
                For Each p In Process.GetProcesses()
                    ' Each process's command line is read from Linux /proc/<pid>/cmdline, so
                    ' processes are only found where /proc exists. Matching the updater's full
                    ' path in this folder picks out only the copy started for this test.
                    Dim cmdline = Path.Combine("/proc", p.Id.ToString(), "cmdline")
                    If File.Exists(cmdline) AndAlso File.ReadAllText(cmdline).Contains(Path.Combine(folder, "IxteNex.exe")) Then p.Kill()
                Next
                ' The recursive delete removes the copied runner files, the backup and the updated
                ' file together.
                Directory.Delete(folder, True)
            End Try
        End Using
    End Sub

End Class
