Imports WhatsAppSenderPro

''' <summary>
''' Exit permits, the exit gate and period times, opened from the main window's tiles. The ticket is
''' printed on the CUPS queue the test script sets up (a cups-pdf printer: the ticket becomes a PDF).
''' </summary>
Public Class PermitsTests

    Private Shared Sub Tile(main As FrmMain, tag As String)
        ' A throwaway panel whose Tag names the section stands for the clicked tile, as the main
        ' window's tile handler reads it.
        Ui.Run(main, "SectionTile_Click", New Panel With {.Tag = tag}, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The ticket drawn as the 58 mm printer draws it carries a QR code that ZXing reads back to the
    ''' permit number, the number the exit gate confirms.
    ''' </summary>
    <Fact>
    Public Sub PermitTicket_QrCode_ReadsBackToThePermitNumber()
        Dim record As New StudentPermitRecord With {.PermitNumber = "EX-20250907-12", .PermitType = "خروج", .SchoolName = "مدرسة النموذج", .StudentName = "خالد علي القحطاني"}
        ' Finds the printer's private static methods by name.
        Dim method = Function(name As String) GetType(PermitPrinter58mm).GetMethod(name, Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        ' A white bitmap drawn in points, as a printer page is measured.
        Using ticket As New Bitmap(220, 600), g = Graphics.FromImage(ticket)
            g.Clear(Color.White)
            g.PageUnit = GraphicsUnit.Point
            ' DrawTicket receives the graphics, three numeric layout values, the lines BuildLines
            ' makes from the record with an empty second argument, and the permit number.
            method("DrawTicket").Invoke(Nothing, {g, 6.0F, 7.0F, 153.0F, method("BuildLines").Invoke(Nothing, {record, ""}), record.PermitNumber})
            ' The null-conditional gives Nothing when no code is found, so the assertion fails
            ' instead of throwing.
            Assert.Equal(record.PermitNumber, New ZXing.BarcodeReader().Decode(ticket)?.Text)
        End Using
    End Sub

    <Fact>
    Public Sub PeriodTimes_SummerAndWinter_RefuseAnEndBeforeTheStart()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Using main = Ui.Main(), watcher As New DialogWatcher()
            Tile(main, "SCHOOL_PERIODS")
            ' Main is never shown, so Load is raised by hand.
            Dim periods = Ui.Loaded(Ui.All(Of FrmSchoolPeriods)(main).Single())
            Dim save = Sub(schedule As String, startAt As String, endAt As String)
                           Ui.Field(Of ComboBox)(periods, "cmbScheduleType").SelectedItem = schedule
                           Ui.Field(Of StandardTimePickerHost)(periods, "dtpStartTime").Value = Date.Today.Add(TimeSpan.Parse(startAt))
                           Ui.Field(Of StandardTimePickerHost)(periods, "dtpEndTime").Value = Date.Today.Add(TimeSpan.Parse(endAt))
                           Ui.Click(periods, "حفظ")
                       End Sub
            ' One valid period per schedule, then a winter period whose 08:00 end comes before its
            ' 08:30 start.
            save("صيفي", "06:30", "07:15")
            save("شتوي", "07:00", "07:45")
            save("شتوي", "08:30", "08:00")
            ' The last recorded message is the refusal of the third save.
            Assert.Contains("وقت نهاية الحصة يجب أن يكون بعد وقت البداية", watcher.Seen.Last())
        End Using
        Dim saved = TestDb.Table("SELECT ScheduleType, PeriodNumber, StartTime, EndTime FROM dbo.SchoolPeriods ORDER BY StartTime")
        ' Only the two valid rows are stored, each numbered 1 in its own schedule. Ordering by
        ' start time puts the summer 06:30 row first.
        Assert.Equal({"صيفي 1 06:30:00-07:15:00", "شتوي 1 07:00:00-07:45:00"},
                     saved.Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString() & " " & r(1).ToString() & " " & r(2).ToString() & "-" & r(3).ToString()))
    End Sub

    ''' <summary>Opening the period times again releases the screen it replaces.</summary>
    <Fact>
    Public Sub PeriodTimes_OpenedAgain_ReleaseTheScreenTheyReplace()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Using main = Ui.Main(), watcher As New DialogWatcher()
            Tile(main, "SCHOOL_PERIODS")
            Dim first = Ui.All(Of FrmSchoolPeriods)(main).Single()
            ' The second tile click replaces the first screen, which must come back disposed.
            Tile(main, "SCHOOL_PERIODS")
            Assert.True(first.IsDisposed)
            Assert.NotSame(first, Ui.All(Of FrmSchoolPeriods)(main).Single())
        End Using
    End Sub

    ''' <summary>
    ''' Before the exit gate has scanned anything: the students-outside list opens empty and the return
    ''' search finds no open exit for the student.
    ''' </summary>
    <Fact>
    Public Sub StudentsOutside_AndTheReturnSearch_OpenBeforeAnyGateScan()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Ui.AddStudents("1000000002|خالد علي القحطاني|الأول|1|0501000002")
        Dim outside As New List(Of String), returnStatus = ""
        Using main = Ui.Main(), steps As New Steps()
            ' The tile opens the permits window modally. Its two clicks each open a nested modal
            ' window, taken by the next two steps in order.
            steps.Add(Function(f) TypeOf f Is FrmStudentPermits,
                      Sub(f)
                          Ui.Click(f, "الطلاب خارج المدرسة")
                          Ui.Click(f, "تسجيل رجوع طالب")
                          f.Close()
                      End Sub)
            steps.Add(Function(f) f.Controls.Count > 0 AndAlso Ui.All(Of Label)(f).Any(Function(l) l.Text = "الطلاب خارج المدرسة الآن"),
                      Sub(f)
                          ' The row count of the outside list, expected to be 0.
                          outside.Add(Ui.All(Of DataGridView)(f).Single().Rows.Count.ToString())
                          f.Close()
                      End Sub)
            steps.Add(Function(f) f.Controls.Count > 0 AndAlso Ui.All(Of Button)(f).Any(Function(b) b.Text = "تسجيل الرجوع"),
                      Sub(f)
                          Ui.All(Of TextBox)(f).Single().Text = "1000000002"
                          Ui.Click(f, "بحث")
                          ' Every label of the return window, joined so the assertion can look for
                          ' the status text.
                          returnStatus = String.Join("|", Ui.All(Of Label)(f).Select(Function(l) l.Text))
                          f.Close()
                      End Sub)
            Tile(main, "STUDENT_PERMISSION")
        End Using
        Assert.Equal({"0"}, outside)
        Assert.Contains("لا يوجد إذن خروج مؤكد لهذا الطالب اليوم", returnStatus)
    End Sub

    ''' <summary>
    ''' An exit confirmed by two gates lists the student outside once, with the latest confirmation.
    ''' </summary>
    <Fact>
    Public Sub StudentsOutside_ListEachStudentOnce_WhenTwoGatesConfirmedTheExit()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Ui.AddStudents("1000000002|خالد علي القحطاني|الأول|1|0501000002")
        ' One exit permit dated today for the single contact.
        TestDb.Exec("INSERT INTO dbo.StudentPermits(PermitNumber,ContactID,PermitType,PermitDate,PermitTime) SELECT N'EX-1',ContactID,N'خروج',CAST(GETDATE() AS DATE),GETDATE() FROM dbo.WhatsAppContacts")
        For Each gateDevice In {"GATE-1", "GATE-2"}
            ' Two confirmed gate rows for that permit, from GATE-1 and GATE-2.
            TestDb.Exec("INSERT INTO dbo.StudentPermitGateLog(PermitID,ContactID,PermitNumber,ConfirmedAt,OperationResult,IsConfirmed,GateDevice) SELECT PermitID,ContactID,PermitNumber,GETDATE(),N'Confirmed',1,@p0 FROM dbo.StudentPermits", gateDevice)
        Next
        Dim outside As New List(Of String)
        Using main = Ui.Main(), steps As New Steps()
            steps.Add(Function(f) TypeOf f Is FrmStudentPermits,
                      Sub(f)
                          Ui.Click(f, "الطلاب خارج المدرسة")
                          f.Close()
                      End Sub)
            steps.Add(Function(f) f.Controls.Count > 0 AndAlso Ui.All(Of Label)(f).Any(Function(l) l.Text = "الطلاب خارج المدرسة الآن"),
                      Sub(f)
                          outside.AddRange(Ui.All(Of DataGridView)(f).Single().Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("StudentName").Value) & " " & CStr(r.Cells("PermitNumber").Value)))
                          f.Close()
                      End Sub)
            Tile(main, "STUDENT_PERMISSION")
        End Using
        Assert.Equal({"خالد علي القحطاني EX-1"}, outside)
    End Sub

    ''' <summary>
    ''' An exit permit found by name is saved and printed; the gate confirms it once by its number; the
    ''' student is then listed outside the school until the return is recorded.
    ''' </summary>
    <Fact>
    Public Sub ExitPermit_PrintedConfirmedAtTheGate_AndClosedByTheReturn()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Ui.AddStudents("1000000001|سالم أحمد الحربي|الأول|1|0501000001", "1000000002|خالد علي القحطاني|الأول|1|0501000002")
        TestDb.Exec("INSERT INTO dbo.SchoolInfo(SchoolName) VALUES(N'مدرسة النموذج')")
        Dim issued = "", gate As New List(Of String), outside As New List(Of String)
        ' Reads the one permit row's number each time it is called, so it follows the saved
        ' permit.
        Dim permitNumber = Function() CStr(TestDb.Scalar("SELECT PermitNumber FROM dbo.StudentPermits"))
        Dim outsideNow = Function(f As Form) f.Controls.Count > 0 AndAlso Ui.All(Of Label)(f).Any(Function(l) l.Text = "الطلاب خارج المدرسة الآن")
        Dim readOutside = Sub(f As Form)
                              outside.Add(String.Join(",", Ui.All(Of DataGridView)(f).Single().Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells("StudentName").Value & " " & r.Cells("PermitNumber").Value)))
                              f.Close()
                          End Sub
        Using main = Ui.Main(), steps As New Steps()
            steps.Add(Function(f) TypeOf f Is FrmStudentPermits,
                      Sub(f)
                          ' HandleEnterAction is what Enter runs. It is called once after the
                          ' search text and once after the guardian name.
                          Ui.Click(f, "إذن خروج للطالب")
                          Ui.Field(Of TextBox)(f, "txtSearch").Text = "القحطاني"
                          Ui.Run(f, "HandleEnterAction")
                          Ui.Field(Of TextBox)(f, "txtGuardianName").Text = "علي القحطاني"
                          Ui.Run(f, "HandleEnterAction")
                          issued = Ui.Field(Of Label)(f, "lblStatus").Text
                          f.Close()
                      End Sub)
            Tile(main, "STUDENT_PERMISSION")
            Assert.Equal("تم حفظ وطباعة الإذن بنجاح — رقم الإذن: " & permitNumber(), issued)
            ' PrintedAt is set once the ticket is printed.
            Assert.NotNull(TestDb.Scalar("SELECT PrintedAt FROM dbo.StudentPermits"))

            steps.Add(Function(f) TypeOf f Is FrmExitGateVerification,
                      Sub(f)
                          Dim scan = Sub()
                                         Ui.Field(Of TextBox)(f, "txtPermitCode").Text = permitNumber()
                                         ' The KeyDown handler is called with Enter, as a scanner
                                         ' ending its input would.
                                         Ui.Run(f, "txtPermitCode_KeyDown", Nothing, New KeyEventArgs(Keys.Enter))
                                         gate.Add(Ui.Field(Of Label)(f, "lblResultTitle").Text)
                                     End Sub
                          ' The first scan reads valid. After the confirm, the second scan reports
                          ' the exit as already confirmed.
                          scan()
                          Ui.Click(f, "تأكيد خروج الطالب")
                          scan()
                          f.Close()
                      End Sub)
            Tile(main, "EXIT_GATE_VERIFICATION")
            Assert.Equal({"إذن خروج صالح", "تم تأكيد الخروج سابقاً"}, gate)

            ' Outside list, return window, then outside list again. The next three steps take
            ' these nested windows in that order, with readOutside reading both lists.
            steps.Add(Function(f) TypeOf f Is FrmStudentPermits,
                      Sub(f)
                          Ui.Click(f, "الطلاب خارج المدرسة")
                          Ui.Click(f, "تسجيل رجوع طالب")
                          Ui.Click(f, "الطلاب خارج المدرسة")
                          f.Close()
                      End Sub)
            steps.Add(outsideNow, readOutside)
            steps.Add(Function(f) f.Controls.Count > 0 AndAlso Ui.All(Of Button)(f).Any(Function(b) b.Text = "تسجيل الرجوع"),
                      Sub(f)
                          Ui.All(Of TextBox)(f).Single().Text = permitNumber()
                          Ui.Click(f, "بحث")
                          Ui.Click(f, "تسجيل الرجوع")
                          f.Close()
                      End Sub)
            steps.Add(outsideNow, readOutside)
            Tile(main, "STUDENT_PERMISSION")
            Assert.Contains("تم تسجيل رجوع الطالب بنجاح", steps.AllText)
        End Using
        ' The student is listed once before the return, then the list is an empty string, meaning
        ' no rows.
        Assert.Equal({"خالد علي القحطاني " & permitNumber(), ""}, outside)
        ' Exactly one return row is stored.
        Assert.Equal(1, TestDb.Scalar("SELECT COUNT(*) FROM dbo.StudentPermitReturns"))
    End Sub

End Class
