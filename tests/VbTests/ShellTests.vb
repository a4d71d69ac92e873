Imports System.IO
Imports System.Reflection
Imports WhatsAppSenderPro

''' <summary>
''' Jobs 7, 8, 13, 53 and 54: the main window's sidebar and hubs, school data, system settings and
''' backup/restore. FrmMain is built but not shown (showing it runs the activation check, which
''' refuses a test database); the tests start with the code that runs after that check.
''' </summary>
Public Class ShellTests

    Private Shared Function Invoke(target As Object, name As String, ParamArray args() As Object) As Object
        Try
            Return target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Private Shared Function Find(Of T As Control)(root As Control, name As String) As T
        Return DirectCast(root.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>The first control under root that fits, depth first.</summary>
    Private Shared Function FirstWhere(root As Control, test As Func(Of Control, Boolean)) As Control
        For Each child As Control In root.Controls
            If test(child) Then Return child
            Dim found = FirstWhere(child, test)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>Raises Click as a user's click does (PerformClick needs a shown form).</summary>
    Private Shared Sub Click(control As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(control, {EventArgs.Empty})
    End Sub

    Private Shared Sub ClickTile(main As FrmMain, action As String)
        Click(FirstWhere(main, Function(c) TypeOf c Is Panel AndAlso Equals(c.Tag, action)))
    End Sub

    Private Shared Function OpenMain() As FrmMain
        Dim main As New FrmMain()
        Invoke(main, "FrmMain_Load", main, EventArgs.Empty)
        Return main
    End Function

    <Fact>
    Public Sub Sidebar_OpensEachHub_AndItsBackButtonReturnsToTheDashboard()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Using watcher As New DialogWatcher(), main = OpenMain()
            Invoke(main, "LoadApplicationStartup")
            Assert.NotEmpty(main.Controls.Find("pnlWelcomeDashboard", True))
            For Each hub In {"btnAttendance|btnBackAttendanceTiles", "btnImport|btnBackImportTiles", "btnMessages|btnBackMessagesTiles",
                             "btnReports|btnBackReportsTiles", "btnSidebarPlatformSettings|btnBackSettingsTiles", "btnSidebarFingerprintSettings|btnBackFingerprintTiles"}
                Dim names = hub.Split("|"c)
                Click(Find(Of Button)(main, names(0)))
                Click(Find(Of Button)(main, names(1)))
                Assert.NotEmpty(main.Controls.Find("pnlDashboardCards", True))
            Next
            Click(Find(Of Button)(main, "btnSettings"))
            Assert.NotEmpty(main.Controls.Find("pnlWelcomeDashboard", True))
        End Using
    End Sub

    <Fact>
    Public Sub SidebarEntry_KeepsItsCodedHeight_OnceTheWindowIsShown()
        TestDb.Reset()
        SignIn.AsAdministrator()
        ' Showing runs Load and then the activation check, which refuses and closes the window.
        Using watcher As New DialogWatcher(), main As New FrmMain()
            Dim entry = Find(Of Button)(main, "btnStudents")
            main.Show()
            Assert.Equal(29, entry.Height)
        End Using
    End Sub

    ''' <summary>
    ''' Application.ProductVersion is the entry assembly's: in this run the xunit runner's
    ''' ("2.9.3+commit"), which the notes skip. A second application domain has no entry assembly,
    ''' so there it is the program's own; the notes are opened twice there, view-only.
    ''' </summary>
    <Fact>
    Public Sub ReleaseNotes_OpenOncePerVersion()
        Dim domain = AppDomain.CreateDomain("notes", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.DoCallBack(AddressOf OpenReleaseNotesTwice)
            Dim seen = CStr(domain.GetData("notes")).Split("|"c)
            Assert.Contains("تم تحديث المنصة إلى الإصدار 1.0.2", seen(0))
            Assert.Equal("True", seen(1)) ' its button closed it, though view-only
            Assert.Equal("", seen(2))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    Private Shared Sub OpenReleaseNotesTwice()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\DRAVOVO\Desktop")
            key.DeleteValue("LastReleaseNotesVersion", False)
        End Using
        Dim seen As New List(Of String)
        For attempt = 1 To 2
            Using main = OpenMain()
                ' As FrmMain_Shown does once the activation check has passed.
                GetType(FrmMain).GetField("startupLoadingCompleted", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(main, True)
                main.Show()
                ' As a subscription check that fails leaves it: view-only.
                Invoke(main, "SetPlatformSubscriptionReadOnly", True)
                Invoke(main, "ScheduleZenletra7ReleaseNotesAfterLoading")
                Dim notes = Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "DRAVOVO - ما الجديد")
                seen.Add(If(DialogWatcher.PumpUntil(Function() notes() IsNot Nothing, 3000), FirstWhere(notes(), Function(c) c.Text.Contains("الإصدار")).Text, ""))
                If notes() IsNot Nothing Then
                    Invoke(main, "PlatformReadOnlyTimer_Tick", main, EventArgs.Empty)
                    DirectCast(FirstWhere(notes(), Function(c) c.Text = "بدء الاستخدام"), Button).PerformClick()
                    seen.Add(CStr(DialogWatcher.PumpUntil(Function() notes() Is Nothing, 3000)))
                End If
            End Using
        Next
        AppDomain.CurrentDomain.SetData("notes", String.Join("|", seen))
    End Sub

    ''' <summary>
    ''' The statistics the main window shows after three idle minutes, on a database where no
    ''' attendance screen has run yet.
    ''' </summary>
    <Fact>
    Public Sub IdleStatistics_OnAFreshDatabase_LoadTheirFigures()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Ui.AddStudents("1000000001|سالم أحمد الحربي|الأول|1|0501000001", "1000000002|خالد علي القحطاني|الأول|1|0501000002")
        TestDb.Exec("INSERT INTO dbo.WhatsAppMessageLogs(PhoneNumber, MessageStatus, SentAt, SendChannel) VALUES(N'0501000001', N'accepted', @p0, N'SMS')", Date.Now)
        Using watcher As New DialogWatcher(), main = OpenMain()
            Invoke(main, "ShowSystemStatisticsOverlay", True)
            Assert.StartsWith("آخر تحديث", Ui.Field(Of Label)(main, "lblSystemStatsLastUpdate").Text)
            Assert.Equal("2|0|1", String.Join("|", {"lblSystemStatsStudents", "lblSystemStatsPresent", "lblSystemStatsMessagesToday"}.Select(Function(n) Ui.Field(Of Label)(main, n).Text)))
        End Using
    End Sub

    Private Shared Sub FillSchoolInfo(main As FrmMain, name As String, ministryNumber As String, principal As String)
        Click(Find(Of Button)(main, "btnSchoolInfo"))
        Find(Of TextBox)(main, "txtSchoolName").Text = name
        Find(Of TextBox)(main, "txtSchoolCode").Text = ministryNumber
        Find(Of TextBox)(main, "txtPrincipalName").Text = principal
        Click(FirstWhere(main, Function(c) TypeOf c Is Button AndAlso c.Text = "حفظ البيانات"))
    End Sub

    <Fact>
    Public Sub SchoolData_IsSaved_AndReadBackAfterReopening()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Using watcher As New DialogWatcher(), main = OpenMain()
            FillSchoolInfo(main, "مدرسة الاختبار", "123456", "أحمد المدير")
            Assert.Contains("تم حفظ بيانات المدرسة بنجاح", watcher.AllText)
        End Using
        Using watcher As New DialogWatcher(), main = OpenMain()
            Click(Find(Of Button)(main, "btnSchoolInfo"))
            Assert.Equal("مدرسة الاختبار", Find(Of TextBox)(main, "txtSchoolName").Text)
            Assert.Equal("123456", Find(Of TextBox)(main, "txtSchoolCode").Text)
            Assert.Equal("أحمد المدير", Find(Of TextBox)(main, "txtPrincipalName").Text)
        End Using
    End Sub

    <Fact>
    Public Sub SchoolData_WithoutMinistryNumber_IsRefusedWithTheCodesMessage()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Using watcher As New DialogWatcher(), main = OpenMain()
            FillSchoolInfo(main, "مدرسة الاختبار", "", "أحمد المدير")
            Assert.Contains("فضلاً أدخل رقم المدرسة الوزاري", watcher.AllText)
            Assert.Equal(0, CInt(TestDb.Scalar("SELECT COUNT(*) FROM dbo.SchoolInfo")))
        End Using
    End Sub

    <Fact>
    Public Sub SystemSettings_SaveFromTheSettingsHub_WritesEachSetting()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Using watcher As New DialogWatcher(), main = OpenMain()
            Click(Find(Of Button)(main, "btnSidebarPlatformSettings"))
            ClickTile(main, "SETTINGS_SYSTEM")
            Find(Of TextBox)(main, "txtDefaultCity").Text = "الرياض"
            Find(Of CheckBox)(main, "chkShowHijriDate").Checked = False
            Find(Of CheckBox)(main, "chkEnableFingerprintDevices").Checked = True
            Click(Find(Of Button)(main, "btnSaveSystemSettings"))
            Assert.Contains("تم الحفظ", watcher.AllText)
            For Each pair In {"DefaultCity|الرياض", "ShowHijriDate|0", "ShowGregorianDate|1", "EnableFingerprintDevices|1"}
                Dim parts = pair.Split("|"c)
                Assert.Equal(parts(1), CStr(TestDb.Scalar("SELECT SettingValue FROM dbo.SystemSettings WHERE SettingName=@p0", parts(0))))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Backup_IsTakenToTheBackupFolder_AndRestoreBringsItBack()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Using watcher As New DialogWatcher(), main = OpenMain()
            Click(Find(Of Button)(main, "btnSidebarPlatformSettings"))
            ClickTile(main, "BACKUP")
            ' The program names a Windows folder (D:\ or C:\zenletra7Backups); the SQL Server stand-in
            ' writes C:\ paths under /, where this machine's server side finds that folder.
            Dim folder = CStr(Invoke(main, "GetBestLocalBackupFolder")).Replace("C:\", "/")
            Directory.CreateDirectory(folder)
            Dim before = Directory.GetFiles(folder, "*.bak")
            Click(Find(Of Button)(main, "btnCreateBackup"))
            Assert.Contains("تم إنشاء النسخة الاحتياطية", watcher.AllText)
            Dim backupFile = Directory.GetFiles(folder, "*.bak").Except(before).Single()

            TestDb.Exec("INSERT INTO dbo.SystemSettings(SettingName,SettingValue) VALUES(N'AfterBackup',N'1')")
            ' The restore button asks for the file and a confirmation, restores, then restarts the
            ' program; the test runs the restore it calls.
            Invoke(main, "RestoreDatabaseBackup", backupFile)
            Assert.Equal(0, CInt(TestDb.Scalar("SELECT COUNT(*) FROM dbo.SystemSettings WHERE SettingName=N'AfterBackup'")))
            Assert.Equal(1, CInt(TestDb.Scalar("SELECT COUNT(*) FROM dbo.SystemUsers WHERE UserName=@p0", SignIn.AdminUserName)))
            File.Delete(backupFile)
        End Using
    End Sub

End Class
