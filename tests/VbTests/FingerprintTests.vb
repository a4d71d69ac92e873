Imports System.Text
Imports WhatsAppSenderPro

Public Class FingerprintTests

    ''' <summary>A fingerprint template as the readers give it: Base64 text of bytes drawn from the seed.</summary>
    Private Shared Function Template(seed As Integer) As String
        ' Byte i is (i × seed + 11 × seed) mod 251, so seed 3 gives 33, 36, 39, and so on. Because
        ' the modulus is 251, every value fits CByte. Different seeds give different strings,
        ' which lets tests tell stored templates apart.
        Return Convert.ToBase64String(Enumerable.Range(0, 400).Select(Function(i) CByte((i * seed + 11 * seed) Mod 251)).ToArray())
    End Function

    Private Shared Function DeviceCount() As Integer
        ' Counts every row. After Reset, that is only the terminals added in the current test.
        Return CInt(TestDb.Scalar("SELECT COUNT(*) FROM dbo.FingerprintDevices"))
    End Function

    <Fact>
    Public Sub AddTerminal_RefusesAnEmptyAddress_ThenAddsAndConnects()
        TestDb.Reset()
        SignIn.AsAdministrator()
        ' Called before the main window opens, as in each test here that connects to a terminal.
        MainScreens.FeedTerminal("127.0.0.1")
        Using watcher As New DialogWatcher(), main = MainScreens.Open()
            ' An empty address must be refused with a message and no row written. The same name is
            ' then added again with a real address.
            MainScreens.AddTerminal(main, "البوابة", "")
            Assert.Contains("اكتب عنوان الجهاز", watcher.AllText)
            Assert.Equal(0, DeviceCount())
            MainScreens.AddTerminal(main, "البوابة", "127.0.0.1")
            Assert.Equal(1, DeviceCount())
            MainScreens.Field(Of ListBox)(main, "lstFingerprintDevices").SelectedIndex = 0
            MainScreens.Click(main, "اتصال")
            Assert.Contains("تم الاتصال بالجهاز بنجاح", watcher.AllText)
        End Using
        ' No port is given when adding, so 4370 is the default port stored for the terminal.
        Assert.Equal("البوابة|127.0.0.1|4370", String.Join("|", TestDb.Table("SELECT DeviceName, IPAddress, PortNumber FROM dbo.FingerprintDevices").Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub ParentAppSync_Toolbar_PlacesRefreshPlatformAndSearchSideBySide()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Using watcher As New DialogWatcher(), main = MainScreens.Open()
            MainScreens.Run(main, "ShowParentZenletra7Sync")
            Dim refresh = main.Controls.Find("btnRefreshParentZenletra7Sync", True)(0)
            Dim platform = main.Controls.Find("cmbParentZenletra7Platform", True)(0)
            Dim search = main.Controls.Find("txtParentZenletra7Search", True)(0)
            ' Each control's right edge must not pass the next control's left edge, so the three
            ' sit left to right without overlapping. The bounds are the failure message.
            Assert.True(refresh.Right <= platform.Left AndAlso platform.Right <= search.Left, refresh.Bounds.ToString() & platform.Bounds.ToString() & search.Bounds.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub DeleteTerminal_AnsweredNo_KeepsIt()
        TestDb.Reset()
        SignIn.AsAdministrator()
        MainScreens.FeedTerminal("127.0.0.1")
        ' The watcher answers No, so the delete confirmation is declined and the single device row
        ' must remain.
        Using watcher As New DialogWatcher(DialogResult.No), main = MainScreens.Open()
            MainScreens.AddTerminal(main, "البوابة", "127.0.0.1")
            MainScreens.Field(Of ListBox)(main, "lstFingerprintDevices").SelectedIndex = 0
            MainScreens.Click(main, "حذف")
            Assert.Contains("هل تريد حذف جهاز البصمة المحدد؟", watcher.AllText)
        End Using
        Assert.Equal(1, DeviceCount())
    End Sub

    ''' <summary>A national ID with a leading zero is enrolled under that same ID, the device user it was sent as.</summary>
    <Theory>
    <InlineData("1000000001")>
    <InlineData("0100000001")>
    Public Sub EnrollFinger_OnTheTerminal_SavesItsTemplate(nationalId As String)
        TestDb.Reset()
        SignIn.AsAdministrator()
        Dim student = MainScreens.AddStudents("1", nationalId)(0)
        ' The terminal's line carries the national ID, finger 3 and Template(3). The saved
        ' template and the USER and TEMPLATE lines below must use exactly this ID, leading zero
        ' included.
        MainScreens.FeedTerminal("127.0.0.1", "FINGER|" & nationalId & "|3|" & Template(3))
        Using main = MainScreens.Open()
            Using watcher As New DialogWatcher()
                MainScreens.AddTerminal(main, "البوابة", "127.0.0.1")
                MainScreens.Run(main, "ShowStudentFingerprints")
                MainScreens.Click(MainScreens.Field(Of Button)(main, "btnStudentFingerprintConnect"))
                MainScreens.Field(Of DataGridView)(main, "dgvStudentFingerprints").Rows(0).Selected = True
                MainScreens.Click(MainScreens.Field(Of Button)(main, "btnStudentFingerprintSend"))
                Assert.Contains("تم إرسال رقم هوية الطالب إلى الجهاز بنجاح", watcher.AllText)
            End Using
            ' In the hand window: press finger 3, which the terminal then reads, and answer Yes to saving it.
            Dim pressed = False, started = Date.Now
            ' A 50 ms timer drives the enrolment window while the Add button's handler runs. On
            ' each tick it answers any open FrmSmartMessage box with Yes. It presses finger 3 once
            ' when the window shows, and closes the window after the save status appears or after
            ' 30 s.
            Using poll As New Timer With {.Interval = 50}
                AddHandler poll.Tick, Sub()
                                          For Each box In Application.OpenForms.OfType(Of FrmSmartMessage)().Where(Function(f) f.Visible AndAlso f.DialogResult = DialogResult.None).ToList()
                                              box.DialogResult = DialogResult.Yes
                                          Next
                                          Dim hand = MainScreens.Field(Of Form)(main, "studentFingerprintEnrollForm")
                                          If hand Is Nothing OrElse Not hand.Visible Then Return
                                          If Not pressed Then
                                              pressed = True
                                              MainScreens.Run(main, "StudentFingerHotspot_Click", hand.Controls.Find("lblStudentFinger3", True)(0), EventArgs.Empty)
                                          ElseIf MainScreens.Field(Of Label)(main, "studentFingerprintEnrollStatus").Text.StartsWith("تم حفظ") OrElse (Date.Now - started).TotalSeconds > 30 Then
                                              hand.Close()
                                          End If
                                      End Sub
                poll.Start()
                ' The timer is started before the click because it is what answers the boxes and
                ' closes the enrolment window. Using disposes the timer after Click returns.
                MainScreens.Click(MainScreens.Field(Of Button)(main, "btnStudentFingerprintAdd"))
            End Using
        End Using
        ' The template is stored as the UTF-8 bytes of its Base64 text, so decoding them gives
        ' back the same string.
        Dim saved = CType(TestDb.Scalar("SELECT TemplateData FROM dbo.StudentFingerprints WHERE ContactID=@p0 AND FingerIndex=3", student), Byte())
        Assert.Equal(Template(3), Encoding.UTF8.GetString(saved))
        Assert.Contains("USER|" & nationalId & "|||0|1", MainScreens.TerminalLines("127.0.0.1"))
        Assert.Contains("TEMPLATE|" & nationalId & "|3|1|" & Template(3), MainScreens.TerminalLines("127.0.0.1"))
    End Sub

    <Fact>
    Public Sub EnrollFinger_OnTheUsbReader_SavesItsTemplate()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Dim student = MainScreens.AddStudents("1", "1000000001")(0)
        MainScreens.FeedTerminal("127.0.0.1")
        ' The USB reader is pointed through ZK9500_READER_DIR at a temp folder whose fingers.txt
        ' holds Template(4).
        Dim reader = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "vbtests-zk9500")).FullName
        IO.File.WriteAllText(IO.Path.Combine(reader, "fingers.txt"), Template(4))
        Environment.SetEnvironmentVariable("ZK9500_READER_DIR", reader)
        Using main = MainScreens.Open(), steps As New Steps()
            MainScreens.AddTerminal(main, "البوابة", "127.0.0.1")
            MainScreens.Run(main, "ShowStudentFingerprints")
            MainScreens.Field(Of DataGridView)(main, "dgvStudentFingerprints").Rows(0).Selected = True
            ' In the hand window: press finger 4, which the reader then gives, and close the window once the capture ends.
            steps.Add(Function(f) f Is MainScreens.Field(Of Form)(main, "studentFingerprintEnrollForm"),
                      Sub(hand)
                          MainScreens.Run(main, "StudentFingerHotspot_Click", hand.Controls.Find("lblStudentFinger4", True)(0), EventArgs.Empty)
                          DialogWatcher.PumpUntil(Function() Not MainScreens.Field(Of Boolean)(main, "studentFingerprintEnrollmentBusy"))
                          hand.Close()
                      End Sub)
            MainScreens.Click(MainScreens.Field(Of Button)(main, "btnStudentFingerprintUsb"))
        End Using
        ' The variable is cleared so that later tests do not read this folder.
        Environment.SetEnvironmentVariable("ZK9500_READER_DIR", Nothing)
        Dim saved = CType(TestDb.Scalar("SELECT TemplateData FROM dbo.StudentFingerprints WHERE ContactID=@p0 AND FingerIndex=4", student), Byte())
        Assert.Equal(Template(4), Encoding.UTF8.GetString(saved))
    End Sub

    <Fact>
    Public Sub SendStudents_ToTheTerminal_WritesTheirUsersAndTemplates()
        TestDb.Reset()
        SignIn.AsAdministrator()
        MainScreens.FeedTerminal("127.0.0.1")
        Using watcher As New DialogWatcher(DialogResult.Yes), main = MainScreens.Open()
            MainScreens.AddTerminal(main, "البوابة", "127.0.0.1")
            Dim students = MainScreens.AddStudents("1", "1000000001", "1000000002")
            MainScreens.Run(main, "ShowFingerprintDeviceSync")
            ' The template is inserted after the sync page opens, for the first student only, with
            ' finger 5 on device 1. Exactly one template is sent, so the summary must report 1.
            TestDb.Exec("INSERT INTO dbo.StudentFingerprints(ContactID,NationalID,DeviceID,FingerIndex,TemplateData) VALUES(@p0,N'1000000001',1,5,@p1)", students(0), Encoding.UTF8.GetBytes(Template(5)))
            MainScreens.Click(main, "تحديد كل الأجهزة")
            MainScreens.Click(main, "تحديد كل الطلاب")
            MainScreens.Click(main, "إرسال الطلاب والبصمات للأجهزة")
            Assert.Contains("البصمات المرسلة: 1", watcher.AllText)
        End Using
        Dim lines = MainScreens.TerminalLines("127.0.0.1")
        ' Each student is sent as a USER line whose name is the name AddStudents gave that
        ' student, built from the national ID.
        Assert.Contains("USER|1000000001|طالب 1000000001||0|1", lines)
        Assert.Contains("USER|1000000002|طالب 1000000002||0|1", lines)
        Assert.Contains("TEMPLATE|1000000001|5|1|" & Template(5), lines)
    End Sub

    <Fact>
    Public Sub DuplicateScan_ListsTheTwoStudentsSharingATemplate()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Dim ids = MainScreens.AddStudents("1", "1000000001", "1000000002", "1000000003")
        Using watcher As New DialogWatcher(), main = MainScreens.Open()
            MainScreens.Run(main, "ShowDuplicateFingerprintScan")
            ' Students 1 and 2 share Template(7) on different fingers, and student 3 has
            ' Template(9). Only the first pair matches, so the grid must hold one row naming both
            ' of them.
            For Each row In {(ids(0), 2, Template(7)), (ids(1), 6, Template(7)), (ids(2), 6, Template(9))}
                ' INSERT … SELECT takes the NationalID from the student's contact row, so it
                ' always agrees with ContactID.
                TestDb.Exec("INSERT INTO dbo.StudentFingerprints(ContactID,NationalID,DeviceID,FingerIndex,TemplateData) SELECT ContactID,NationalID,1,@p1,@p2 FROM dbo.WhatsAppContacts WHERE ContactID=@p0", row.Item1, row.Item2, Encoding.UTF8.GetBytes(row.Item3))
            Next
            MainScreens.Click(main, "بدء الفحص")
            Dim grid = MainScreens.All(Of DataGridView)(main).Single()
            ' The scan's result may arrive after Click returns, so messages are pumped until rows
            ' or a dialog appear.
            Assert.True(DialogWatcher.PumpUntil(Function() grid.Rows.Count > 0 OrElse watcher.Seen.Count > 0))
            Assert.Equal(1, grid.Rows.Count)
            Dim cells = grid.Rows(0).Cells.Cast(Of DataGridViewCell)().Select(Function(c) Convert.ToString(c.Value)).ToList()
            Assert.Contains("طالب 1000000001", cells)
            Assert.Contains("طالب 1000000002", cells)
        End Using
    End Sub

End Class
