Imports System.IO
Imports System.Reflection
Imports WhatsAppSenderPro

''' <summary>
''' Drives FrmMain's attendance and fingerprint screens as their tiles and buttons do. The main
''' window gets a handle but is not shown: showing it runs the activation check, which the tests
''' stay behind.
''' </summary>
Friend Module MainScreens

    Public Function Open() As FrmMain
        Dim main As New FrmMain()
        ' Reading Handle forces the form's native window to be created without calling Show, so
        ' the screens can be built while the window stays hidden; the unused local exists only to
        ' make that read happen.
        Dim handle = main.Handle
        Return main
    End Function

    ''' <summary>
    ''' Calls a private instance method of FrmMain by name through reflection, so a test follows the
    ''' same code path as the tile or button that calls that method.
    ''' </summary>
    Public Sub Run(main As FrmMain, methodName As String, ParamArray args() As Object)
        Try
            GetType(FrmMain).GetMethod(methodName, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(main, args)
        Catch ex As TargetInvocationException
            ' Reflection wraps any exception from the called method in TargetInvocationException;
            ' rethrowing the inner exception through ExceptionDispatchInfo keeps its original
            ' stack trace, so a failing test reports the form's own error.
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
        End Try
    End Sub

    Public Function Field(Of T)(main As FrmMain, name As String) As T
        ' Returns the live object held in the private field, not a copy, so setting its Text,
        ' Value or SelectedItem changes the real screen.
        Return CType(GetType(FrmMain).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(main), T)
    End Function

    ''' <summary>
    ''' Searches depth-first, checking each control before its children, so results come in
    ''' Controls-collection order with parents before children; the tests rely on that order when
    ''' they pick pickers(0), pickers(1) and the first NumericUpDown.
    ''' </summary>
    Public Function All(Of T As Control)(root As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each c As Control In root.Controls
            If TypeOf c Is T Then found.Add(CType(c, T))
            ' Children are searched whether or not their parent matched, so controls nested inside
            ' a matching container are also returned.
            found.AddRange(All(Of T)(c))
        Next
        Return found
    End Function

    ''' <summary>Clicks the button with this text on the current screen (the window is hidden, so PerformClick would not).</summary>
    Public Sub Click(main As FrmMain, buttonText As String)
        ' First throws InvalidOperationException when no button has exactly this text, so the test
        ' fails at the missing button; if several buttons share the text, the first in search
        ' order is clicked.
        Click(All(Of Button)(main).First(Function(b) b.Text = buttonText))
    End Sub

    Public Sub Click(target As Control)
        ' Invokes the protected OnClick directly, which raises the Click handlers even though the
        ' control is not visible.
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, {EventArgs.Empty})
    End Sub

    ''' <summary>Adds active students of grade "الأول" and returns their ContactIDs.</summary>
    Public Function AddStudents(className As String, ParamArray nationalIds() As String) As List(Of Integer)
        Dim ids As New List(Of Integer)
        For Each nid In nationalIds
            ' SCOPE_IDENTITY in the same batch returns the new row's ContactID. The phone is "05"
            ' plus the national ID from its third character on, so "1000000001" gives
            ' "0500000001".
            ids.Add(CInt(TestDb.Scalar("INSERT INTO dbo.WhatsAppContacts(NationalID,FullName,GradeName,ClassName,PhoneNumber,IsActive) VALUES(@p0,@p1,N'الأول',@p2,@p3,1); SELECT CAST(SCOPE_IDENTITY() AS INT);",
                                       nid, "طالب " & nid, className, "05" & nid.Substring(2))))
        Next
        Return ids
    End Function

    ''' <summary>A terminal stand-in at this address holding these lines, in a fresh terminals folder.</summary>
    Public Sub FeedTerminal(address As String, ParamArray lines() As String)
        ' The folder is deleted and recreated on every call, so lines from any earlier call are
        ' gone and only this address's file remains.
        Dim folder = Path.Combine(Path.GetTempPath(), "vbtests-terminals")
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        ' Setting the variable at process level lets the form, running in the same process, find
        ' this folder.
        Environment.SetEnvironmentVariable("ZKTECO_TERMINALS_DIR", folder)
        File.WriteAllLines(Path.Combine(folder, address & ".txt"), lines)
    End Sub

    Public Function TerminalLines(address As String) As String()
        ' Builds the path from the same environment variable, so FeedTerminal must have run
        ' earlier in this process.
        Return File.ReadAllLines(Path.Combine(Environment.GetEnvironmentVariable("ZKTECO_TERMINALS_DIR"), address & ".txt"))
    End Function

    ''' <summary>Adds a terminal on the devices screen the way its add button does.</summary>
    Public Sub AddTerminal(main As FrmMain, name As String, address As String)
        ' The devices screen is shown first so its fields and add button are in the control tree
        ' that Click searches.
        Run(main, "ShowFingerprintDevices")
        Field(Of TextBox)(main, "txtFpDeviceName").Text = name
        Field(Of TextBox)(main, "txtFpAddress").Text = address
        Click(main, "إضافة جهاز")
    End Sub

    Public Function StatusOf(contactId As Integer, day As Date) As String
        ' day.Date drops the time part to match the stored attendance date; a student with no row
        ' is expected to give Nothing.
        Return CStr(TestDb.Scalar("SELECT AttendanceStatus FROM dbo.StudentAttendance WHERE ContactID=@p0 AND AttendanceDate=@p1", contactId, day.Date))
    End Function

End Module

Public Class AttendanceTests

    <Fact>
    Public Sub ManualAttendance_SavesPresentAbsentLateForAClass()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Dim ids = MainScreens.AddStudents("1", "1000000001", "1000000002", "1000000003")
        ' A student in class "2" is added so the test can check that saving class "1" leaves that
        ' student with no row.
        Dim other = MainScreens.AddStudents("2", "1000000009")(0)
        Using watcher As New DialogWatcher(), main = MainScreens.Open()
            MainScreens.Run(main, "ShowManualAttendance")
            ' Selecting the class is expected to fill the grid through the combo box's selection
            ' handling, which the row count checks.
            MainScreens.Field(Of ComboBox)(main, "cmbManualAttendanceClass").SelectedItem = "1"
            Dim grid = MainScreens.Field(Of DataGridView)(main, "dgvManualAttendance")
            Assert.Equal(3, grid.Rows.Count)
            Dim statuses = {"حاضر", "غائب", "متأخر"}
            For i = 0 To 2
                grid.Rows(i).Cells("AttendanceStatus").Value = statuses(i)
            Next
            MainScreens.Click(main, "اعتماد وحفظ التحضير")
            ' The confirmation dialog is captured by DialogWatcher, and AllText holds its text.
            Assert.Contains("عدد الطلاب المحفوظين: 3", watcher.AllText)
        End Using
        For i = 0 To 2
            Assert.Equal({"حاضر", "غائب", "متأخر"}(i), MainScreens.StatusOf(ids(i), Date.Today))
        Next
        Assert.Null(MainScreens.StatusOf(other, Date.Today))
        ' The late student at index 2 still gets a FirstPunchTime, even though attendance was
        ' entered by hand.
        Assert.NotNull(TestDb.Scalar("SELECT FirstPunchTime FROM dbo.StudentAttendance WHERE ContactID=@p0", ids(2)))
    End Sub

    <Fact>
    Public Sub ManualAttendance_ReopeningASavedDay_KeepsTheLateArrivalTime()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Dim id = MainScreens.AddStudents("1", "1000000001")(0)
        Dim arrival = Date.Today.AddHours(7).AddMinutes(40)
        Using watcher As New DialogWatcher(), main = MainScreens.Open()
            ' The table is made sure to exist before the row is inserted directly.
            MainScreens.Run(main, "EnsureManualAttendanceTable")
            TestDb.Exec("INSERT INTO dbo.StudentAttendance(ContactID,AttendanceDate,AttendanceStatus,LateMinutes,FirstPunchTime,SourceName) VALUES(@p0,@p1,N'متأخر',40,@p2,N'Manual')", id, Date.Today, arrival)
            MainScreens.Run(main, "ShowManualAttendance")
            ' The stored 07:40 arrival must appear in the grid as "07:40:00"; saving again must
            ' not replace it with a new time.
            Assert.Equal("07:40:00", MainScreens.Field(Of DataGridView)(main, "dgvManualAttendance").Rows(0).Cells("FirstPunchTime").Value)
            MainScreens.Click(main, "اعتماد وحفظ التحضير")
            Assert.Contains("عدد الطلاب المحفوظين: 1", watcher.AllText)
        End Using
        Assert.Equal(arrival, CDate(TestDb.Scalar("SELECT FirstPunchTime FROM dbo.StudentAttendance WHERE ContactID=@p0", id)))
    End Sub

    <Fact>
    Public Sub ShiftSettings_SavesTheSchoolDayHours()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Using watcher As New DialogWatcher(), main = MainScreens.Open()
            MainScreens.Run(main, "ShowShiftSettings")
            ' The unified fields come first: start, grace minutes, absence cutoff.
            MainScreens.All(Of CheckBox)(main).First(Function(c) c.Text = "تطبيق نفس الوقت على جميع الأيام").Checked = True
            Dim pickers = MainScreens.All(Of DateTimePicker)(main)
            pickers(0).Value = Date.Today.AddHours(7).AddMinutes(30)
            MainScreens.All(Of NumericUpDown)(main)(0).Value = 5
            pickers(1).Value = Date.Today.AddHours(8)
            MainScreens.Click(main, "حفظ إعدادات الدوام")
        End Using
        ' DayOfWeekNumber 0 is taken as Sunday, and the unified hours are expected on it: 07:30
        ' start, 5 minutes' grace, 08:00 cutoff.
        Dim sunday = TestDb.Table("SELECT StartTime, LateGraceMinutes, AbsenceCutoffTime FROM dbo.AttendanceShiftSettings WHERE DayOfWeekNumber=0").Rows(0)
        Assert.Equal(New TimeSpan(7, 30, 0), CType(sunday("StartTime"), TimeSpan))
        Assert.Equal(5, CInt(sunday("LateGraceMinutes")))
        Assert.Equal(New TimeSpan(8, 0, 0), CType(sunday("AbsenceCutoffTime"), TimeSpan))
    End Sub

    <Fact>
    Public Sub PullFromTerminal_ComputesPresentLateAndAbsentFromTheShift()
        TestDb.Reset()
        SignIn.AsAdministrator()
        ' Adds the setting row with value 1 before the form opens.
        TestDb.Exec("INSERT INTO dbo.SystemSettings(SettingName,SettingValue) VALUES(N'EnableFingerprintDevices',N'1')")
        Dim ids = MainScreens.AddStudents("1", "1000000001", "1000000002", "1000000003")
        ' The last Sunday to Thursday before today: a school day under the default shift (07:00, 10 minutes' grace).
        Dim day = Date.Today.AddDays(-1)
        ' Friday (5) and Saturday (6) are greater than Thursday (4), so they are skipped; for
        ' example, if today is Sunday, yesterday is Saturday and the loop stops on Thursday.
        Do While day.DayOfWeek > DayOfWeek.Thursday
            day = day.AddDays(-1)
        Loop
        Dim d = day.ToString("yyyy-MM-dd")
        ' Student 1 punches at 06:52:10, before 07:00, and is expected present. Student 2 first
        ' punches at 07:25, past the 10 minutes' grace, and later again at 12:30. Student 3 has no
        ' punch and is expected absent. The three lines match the saved count of 3.
        MainScreens.FeedTerminal("127.0.0.1", "LOG|1000000001|" & d & " 06:52:10|1|0|0", "LOG|1000000002|" & d & " 07:25:00|1|0|0", "LOG|1000000002|" & d & " 12:30:00|1|1|0")
        Using watcher As New DialogWatcher(), main = MainScreens.Open()
            MainScreens.AddTerminal(main, "البوابة", "127.0.0.1")
            MainScreens.Run(main, "ShowAttendancePullLogs")
            MainScreens.Field(Of DateTimePicker)(main, "dtpAttendancePullDate").Value = day
            ' Connect is clicked before start, as a user would do.
            MainScreens.Click(MainScreens.Field(Of Button)(main, "btnAttendancePullConnect"))
            MainScreens.Click(MainScreens.Field(Of Button)(main, "btnAttendancePullStart"))
            Assert.Contains("تم حفظ والتحقق من 3 سجل", watcher.AllText)
        End Using
        Assert.Equal("حاضر", MainScreens.StatusOf(ids(0), day))
        Assert.Equal("متأخر", MainScreens.StatusOf(ids(1), day))
        ' 25 is 07:25 minus the 07:00 start, not minus the end of the grace period (which would
        ' give 15).
        Assert.Equal(25, CInt(TestDb.Scalar("SELECT LateMinutes FROM dbo.StudentAttendance WHERE ContactID=@p0", ids(1))))
        Assert.Equal("غائب", MainScreens.StatusOf(ids(2), day))
    End Sub

    <Fact>
    Public Sub NoorUpload_ResultFile_AppliesMatchedAndNotFoundLines_ToItemsAndBatch()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Dim batch = Guid.NewGuid()
        ' The folder under local application data where bridge result files are read; the test
        ' writes the file itself.
        Dim results = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DRAVOVO", "NoorBridge", "results")
        Using watcher As New DialogWatcher(), main = MainScreens.Open()
            MainScreens.Run(main, "ShowNoorUpload")
            ' The queued batch holds two items, with AttendanceIDs 11 and 12, that the result
            ' file's lines refer to.
            TestDb.Exec("INSERT INTO dbo.NoorUploadBatches(BatchID,AttendanceDate,BatchState,TotalItems) VALUES(@p0,@p1,N'Queued',2)", batch, Date.Today)
            For Each attendanceId In {11, 12}
                TestDb.Exec("INSERT INTO dbo.NoorUploadItems(BatchID,AttendanceID,ContactID,StudentName,AttendanceStatus,NoorStatus,UploadState) VALUES(@p0,@p1,1,N'طالب',N'غائب',N'غائب',N'Queued')", batch, attendanceId)
            Next
            Directory.CreateDirectory(results)
            ' The header's last field is the form's own database identity, UTF-8 encoded and then
            ' Base64, so the file matches the identity the import reads from the same method.
            Dim identity = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(CStr(StudentsTests.Invoke(main, "GetNoorDatabaseIdentity"))))
            File.WriteAllLines(Path.Combine(results, batch.ToString() & ".result"),
                               {String.Join(vbTab, "DRAVOVO-NOOR-RESULT", "2", batch.ToString(), "", identity), "11" & vbTab & "Matched" & vbTab & "", "12" & vbTab & "NotFound" & vbTab & ""})
            Assert.True(CBool(StudentsTests.Invoke(main, "ImportNoorBridgeResults")))
        End Using
        Assert.Equal("Matched|NotFound", String.Join("|", TestDb.Table("SELECT UploadState FROM dbo.NoorUploadItems ORDER BY AttendanceID").Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        ' With one item Matched and one NotFound, the batch is expected to move to InProgress.
        Assert.Equal("InProgress", CStr(TestDb.Scalar("SELECT BatchState FROM dbo.NoorUploadBatches WHERE BatchID=@p0", batch)))
    End Sub

End Class
