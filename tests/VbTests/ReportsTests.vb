Imports System.IO
Imports ClosedXML.Excel
Imports WhatsAppSenderPro

''' <summary>
''' Jobs 38, 39 and 40: the students and teachers reports, the attendance report and the message
''' log, each exported through its own buttons into a file the test reads back. Workbooks that
''' the code builds through Excel automation come from the Excel stand-in (stubs/Excel).
''' </summary>
Public Class ReportsTests

    ''' <summary>
    ''' Each call builds a new path in the temp folder, so every test writes its export to its own
    ''' file and repeated runs never reuse one. The test deletes the file once its Using block ends.
    ''' </summary>
    Private Shared Function TempFile(extension As String) As String
        Return Path.Combine(Path.GetTempPath(), "report_" & Guid.NewGuid().ToString("N") & extension)
    End Function

    ''' <summary>
    ''' Inserts an active student and returns its ContactID, read back by national ID. Each test
    ''' gives its students distinct national IDs, so the read-back finds one row.
    ''' </summary>
    Private Shared Function AddStudent(nationalId As String, name As String, grade As String, className As String, phone As String) As Integer
        TestDb.Exec("INSERT INTO dbo.WhatsAppContacts(NationalID,FullName,GradeName,ClassName,PhoneNumber,IsActive) VALUES(@p0,@p1,@p2,@p3,@p4,1)", nationalId, name, grade, className, phone)
        Return CInt(TestDb.Scalar("SELECT ContactID FROM dbo.WhatsAppContacts WHERE NationalID=@p0", nationalId))
    End Function

    ''' <summary>Every non-empty cell value of the first sheet.</summary>
    Private Shared Function SheetTexts(file As String) As List(Of String)
        ' Reads every used cell of the exported workbook as text. The checks can then look for a
        ' value anywhere on the first sheet without depending on its row or column.
        Using wb As New XLWorkbook(file)
            Return wb.Worksheet(1).CellsUsed().Select(Function(c) c.GetString()).ToList()
        End Using
    End Function

    <Fact>
    Public Sub StudentsReport_ExportsTheFilteredStudentsToExcel()
        ' Starts from a fresh database so that only the three students added below exist.
        StudentsTests.ResetDb()
        AddStudent("1012345678", "سالم أحمد", "الأول", "1", "966501112233")
        AddStudent("1022222222", "خالد يوسف", "الأول", "2", "966509998877")
        ' The third student has no phone and is in a different grade, so the grade filter below
        ' keeps two of the three rows.
        AddStudent("1033333333", "فهد علي", "الثاني", "1", "")
        Dim file = TempFile(".xlsx")
        ' FilePath makes the answerer type this path into the file dialog that the export opens.
        ' The main window gets a handle so its grids bind, but it is never shown.
        Using answers As New ModalAnswerer With {.FilePath = file}, main As FrmMain = StudentsTests.OpenMain()
            StudentsTests.Invoke(main, "ShowStudentsReport")
            ' No filter is set yet, so the total counts all three students.
            Assert.Equal("3", StudentsTests.Find(Of Label)(main, "lblStudentsReportTotal").Text)

            Dim grade = StudentsTests.Find(Of ComboBox)(main, "cmbStudentsReportGrade")
            ' Two students share this grade, so the grid drops to 2 rows. The name search then
            ' narrows it to one row within that grade.
            grade.SelectedItem = "الأول"
            Assert.Equal(2, StudentsTests.Find(Of DataGridView)(main, "dgvStudentsReport").Rows.Count)
            StudentsTests.Find(Of TextBox)(main, "txtStudentsReportSearch").Text = "خالد"
            Assert.Equal(1, StudentsTests.Find(Of DataGridView)(main, "dgvStudentsReport").Rows.Count)

            ' The sheet must hold only the filtered row: the report's title plus the remaining
            ' student's ID and phone. The first student's ID, removed by the search, must not
            ' appear.
            StudentsTests.Click(StudentsTests.Find(Of Button)(main, "btnStudentsReportExcel"))
            Dim texts = SheetTexts(file)
            Assert.Contains("تقرير الطلاب", texts)
            Assert.Contains("1022222222", texts)
            Assert.Contains("966509998877", texts)
            Assert.DoesNotContain("1012345678", texts)
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub TeachersReport_ExportsAPdf()
        StudentsTests.ResetDb()
        ' Only the second teacher has an empty phone number, so choosing the without-number status
        ' leaves one row.
        TestDb.Exec("INSERT INTO dbo.Teachers(NationalID,FullName,PhoneNumber,Specialization,IsActive) VALUES(N'1122334455',N'أحمد المعلم',N'0551234567',N'رياضيات',1),(N'1122334466',N'سعد المعلم',N'',N'علوم',1)")
        Dim file = TempFile(".pdf")
        Using answers As New ModalAnswerer With {.FilePath = file}, main As FrmMain = StudentsTests.OpenMain()
            StudentsTests.Invoke(main, "ShowTeachersReport")
            StudentsTests.Find(Of ComboBox)(main, "cmbTeachersReportMobileStatus").SelectedItem = "بدون رقم جوال"
            Assert.Equal(1, StudentsTests.Find(Of DataGridView)(main, "dgvTeachersReport").Rows.Count)

            StudentsTests.Click(StudentsTests.Find(Of Button)(main, "btnTeachersReportPdf"))
            ' The answerer records the success message box shown after the export.
            Assert.Contains("بنجاح", answers.AllText)
            ' The first four bytes must be the PDF signature, and a page object marker must appear
            ' in the ASCII text, showing that at least one page was written.
            Dim head = IO.File.ReadAllBytes(file)
            Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(head, 0, 4))
            Assert.Contains("/Type /Page ", Text.Encoding.ASCII.GetString(head))
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub TeachersReport_SearchWithAnAsterisk_MatchesItAsText()
        StudentsTests.ResetDb()
        TestDb.Exec("INSERT INTO dbo.Teachers(NationalID,FullName,PhoneNumber,Specialization,IsActive) VALUES(N'1122334455',N'أحمد المعلم',N'0551234567',N'رياضيات',1),(N'1122334466',N'سعد المعلم',N'',N'علوم',1)")
        Using answers As New ModalAnswerer(), main As FrmMain = StudentsTests.OpenMain()
            StudentsTests.Invoke(main, "ShowTeachersReport")
            Dim search = StudentsTests.Find(Of TextBox)(main, "txtTeachersReportSearch")
            search.Text = "أحمد"
            Assert.Equal(1, StudentsTests.Find(Of DataGridView)(main, "dgvTeachersReport").Rows.Count)
            ' Both words match the first teacher, yet joining them with an asterisk gives no rows.
            ' This shows the asterisk is compared as a literal character, not used as a wildcard.
            search.Text = "أحمد*المعلم"
            Assert.Equal(0, StudentsTests.Find(Of DataGridView)(main, "dgvTeachersReport").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AttendanceReport_DateRange_ExportsToExcel()
        StudentsTests.ResetDb()
        Dim inRange = AddStudent("1012345678", "سالم أحمد", "الأول", "1", "966501112233")
        Dim outOfRange = AddStudent("1022222222", "خالد يوسف", "الأول", "1", "966509998877")
        Dim file = TempFile(".xlsx")
        Using answers As New ModalAnswerer With {.FilePath = file}, main As FrmMain = StudentsTests.OpenMain()
            ' The first student's record is dated 10 March 2025 with 12 late minutes; the second
            ' student's is dated 20 April, outside the range set below. Both rows are inserted
            ' after the window is built.
            TestDb.Exec("INSERT INTO dbo.StudentAttendance(ContactID,AttendanceDate,AttendanceStatus,LateMinutes) VALUES(@p0,@p1,N'متأخر',12),(@p2,@p3,N'حاضر',0)",
                        inRange, New Date(2025, 3, 10), outOfRange, New Date(2025, 4, 20))

            StudentsTests.Invoke(main, "ShowAttendanceReport")
            ' Field reads the private control field directly instead of searching the control
            ' tree. The view is chosen before the dates and the search.
            StudentsTests.Field(Of ComboBox)(main, "cmbAttendanceReportView").SelectedItem = "السجل اليومي"
            StudentsTests.Field(Of DateTimePicker)(main, "dtpAttendanceReportFrom").Value = New Date(2025, 3, 1)
            StudentsTests.Field(Of DateTimePicker)(main, "dtpAttendanceReportTo").Value = New Date(2025, 3, 31)
            ' The search button is located by its caption, through the recursive search at the end
            ' of the class.
            StudentsTests.Click(FindButtonByText(main, "بحث"))
            Dim grid = StudentsTests.Field(Of DataGridView)(main, "dgvAttendanceReport")
            ' Of the two records, only the 10 March one lies within 1 to 31 March, so one row
            ' remains and it names the first student.
            Assert.Equal(1, grid.Rows.Count)
            Assert.Equal("سالم أحمد", grid.Rows(0).Cells("StudentName").Value)

            StudentsTests.Click(StudentsTests.Find(Of Button)(main, "btnAttendanceReportExcel"))
            Dim texts = SheetTexts(file)
            Assert.Contains("سالم أحمد", texts)
            Assert.Contains("متأخر", texts)
            Assert.DoesNotContain("خالد يوسف", texts)
        End Using
        IO.File.Delete(file)
    End Sub

    ''' <summary>The late-students report opened before the permits and period-times screens have run.</summary>
    <Fact>
    Public Sub LateStudentsReport_OnAFreshDatabase_ListsTheLateEntries()
        StudentsTests.ResetDb()
        Dim student = AddStudent("1012345678", "سالم أحمد", "الأول", "1", "966501112233")
        ' A single entry permit dated today is the only late entry in the database.
        TestDb.Exec("INSERT INTO dbo.StudentPermits(PermitNumber,ContactID,PermitType,PermitDate,PermitTime,PeriodNumber,PeriodName,Reason) VALUES(N'IN-1',@p0,N'دخول',@p1,@p2,1,N'الحصة الأولى',N'حضور متأخر')",
                    student, Date.Today, Date.Now)
        Using watcher As New DialogWatcher(), main As FrmMain = StudentsTests.OpenMain()
            ' Opens the report as its dashboard tile does: the handler receives a panel whose Tag
            ' holds the tile's action code.
            Ui.Run(main, "SectionTile_Click", New Panel With {.Tag = "REPORT_LATE_STUDENTS"}, EventArgs.Empty)
            ' The tile must have opened exactly one late-students form.
            Dim report = Ui.Loaded(Ui.All(Of FrmLateStudentsReport)(main).Single())
            ' Empty watcher text means no message box appeared while the report loaded on the
            ' fresh database.
            Assert.Equal("", watcher.AllText)
            Assert.Equal("سالم أحمد", Ui.Field(Of DataGridView)(report, "dgvReport").Rows(0).Cells("StudentName").Value)
        End Using
    End Sub

    ''' <summary>A name typed in the late-students search filters the list; erasing it lists every entry again.</summary>
    <Fact>
    Public Sub LateStudentsReport_ErasingTheSearch_ListsEveryLateEntryAgain()
        StudentsTests.ResetDb()
        ' Each array holds a national ID, a name and a phone. The permit number is built from the
        ' national ID so the two permits differ, and AddStudent supplies each ContactID inline.
        For Each s In {({"1012345678", "سالم أحمد", "966501112233"}), ({"1022222222", "خالد يوسف", "966509998877"})}
            TestDb.Exec("INSERT INTO dbo.StudentPermits(PermitNumber,ContactID,PermitType,PermitDate,PermitTime,PeriodNumber,PeriodName,Reason) VALUES(@p0,@p1,N'دخول',@p2,@p3,1,N'الحصة الأولى',N'حضور متأخر')",
                        "IN-" & s(0), AddStudent(s(0), s(1), "الأول", "1", s(2)), Date.Today, Date.Now)
        Next
        Using watcher As New DialogWatcher(), main As FrmMain = StudentsTests.OpenMain()
            Ui.Run(main, "SectionTile_Click", New Panel With {.Tag = "REPORT_LATE_STUDENTS"}, EventArgs.Empty)
            Dim report = Ui.Loaded(Ui.All(Of FrmLateStudentsReport)(main).Single())
            Dim grid = Ui.Field(Of DataGridView)(report, "dgvReport")
            Dim search = Ui.Field(Of TextBox)(report, "txtStudentSearch")
            Assert.Equal(2, grid.Rows.Count)

            search.Text = "خالد"
            ' The grid may update after the text changes, so the test pumps messages for up to 5
            ' seconds until one row remains.
            Assert.True(DialogWatcher.PumpUntil(Function() grid.Rows.Count = 1, 5000))
            search.Text = ""
            ' Clearing the search must bring both rows back within 3 seconds.
            Assert.True(DialogWatcher.PumpUntil(Function() grid.Rows.Count = 2, 3000))
            Assert.Equal("", watcher.AllText)
        End Using
    End Sub

    <Fact>
    Public Sub MessageLog_ExportsToExcelThroughExcelAutomation()
        StudentsTests.ResetDb()
        ' A single log row with status accepted and dated today. The export is expected to show it
        ' with the sent-status text checked below.
        TestDb.Exec("INSERT INTO dbo.WhatsAppMessageLogs(PhoneNumber,TemplateName,MessageStatus,StudentName,SentAt,SendChannel,MessageBody) VALUES(N'966501112233',N'غياب',N'accepted',N'سالم أحمد',@p0,N'SMS',N'تم تسجيل غياب الطالب')", Date.Today)
        Dim file = TempFile(".xlsx")
        Using answers As New ModalAnswerer With {.FilePath = file}, main As FrmMain = StudentsTests.OpenMain()
            StudentsTests.Invoke(main, "ShowMessageLogsPage")
            ' The log form is embedded in a window that is never shown, so its Load (which builds and
            ' fills it) is raised here as showing the window would.
            Dim logs = StudentsTests.Find(Of Panel)(main, "pnlMessageLogsHost").Controls.OfType(Of FrmMessageLogs)().Single()
            ' OnLoad is a protected member of Form, so it is reached through reflection with the
            ' NonPublic flag.
            GetType(Form).GetMethod("OnLoad", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(logs, {EventArgs.Empty})
            StudentsTests.Click(StudentsTests.Find(Of Button)(main, "btnExportExcel"))
            ' If the file is missing, the failure message lists everything the answerer recorded,
            ' such as an error box.
            Assert.True(IO.File.Exists(file), answers.AllText)
            Dim texts = SheetTexts(file)
            Assert.Contains("سجل الرسائل", texts)
            Assert.Contains("سالم أحمد", texts)
            Assert.Contains("تم الإرسال", texts)
        End Using
        IO.File.Delete(file)
    End Sub

    ''' <summary>
    ''' Searches nested containers depth first for the first button whose caption equals text. It
    ''' returns Nothing when no button matches.
    ''' </summary>
    Private Shared Function FindButtonByText(root As Control, text As String) As Button
        For Each child As Control In root.Controls
            If TypeOf child Is Button AndAlso child.Text = text Then Return DirectCast(child, Button)
            Dim found = FindButtonByText(child, text)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

End Class
