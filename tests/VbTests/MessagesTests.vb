Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports WhatsAppSenderPro

''' <summary>
''' Drives a screen as its buttons do: private handlers and fields of the program's forms, reached by
''' name, and the modal windows a click opens, answered in order (Steps).
''' </summary>
Friend NotInheritable Class Ui

    ''' <summary>
    ''' Creates the main window without showing it, so tests drive it entirely through its private
    ''' handlers and fields.
    ''' </summary>
    Public Shared Function Main() As FrmMain
        Dim form As New FrmMain()
        ' Reading Handle creates the native window. BeginInvoke, and any screen hosted inside
        ' main, then work even though main is never shown.
        Dim handle = form.Handle
        Return form
    End Function

    ''' <summary>
    ''' Looks up the method by name among the target type's non-public instance methods and passes
    ''' args as its parameters. A missing name leaves GetMethod returning Nothing, and an overloaded
    ''' name makes it throw.
    ''' </summary>
    Public Shared Function Run(target As Object, methodName As String, ParamArray args() As Object) As Object
        Try
            Return target.GetType().GetMethod(methodName, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args)
        Catch ex As TargetInvocationException
            ' Rethrows the handler's own exception with its original stack trace. A failing test
            ' then reports the form's error rather than the reflection wrapper.
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            ' Never reached, because Throw does not return; it only gives every path a return
            ' value.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a private field of the target's own type, usually a designer control, and casts it to
    ''' T. CType also unboxes value fields, so Field(Of Boolean) and Field(Of Integer) work.
    ''' </summary>
    Public Shared Function Field(Of T)(target As Object, name As String) As T
        Return CType(target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target), T)
    End Function

    ''' <summary>
    ''' Depth-first walk of every control below root, excluding root itself. Each match comes before
    ''' its own descendants, in Controls order, and callers' First and Single depend on that order.
    ''' </summary>
    Public Shared Function All(Of T As Control)(root As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each c As Control In root.Controls
            If TypeOf c Is T Then found.Add(CType(c, T))
            found.AddRange(All(Of T)(c))
        Next
        Return found
    End Function

    ''' <summary>Clicks the button with this text (hidden windows ignore PerformClick).</summary>
    Public Shared Sub Click(root As Control, buttonText As String)
        ' The text must match exactly. First throws when no button has it, and takes the earliest
        ' in tree order when several do.
        Click(All(Of Button)(root).First(Function(b) b.Text = buttonText))
    End Sub

    Public Shared Sub Click(target As Control)
        ' Calls the protected OnClick on Control directly, which raises Click whether or not the
        ' window is shown.
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Raises Load on a screen hosted in the hidden main window (it is raised when a window shows).
    ''' </summary>
    Public Shared Function Loaded(Of T As Control)(screen As T) As T
        ' OnLoad is resolved on the screen's runtime type by its single EventArgs parameter. Each
        ' call raises the Load handlers again, so calling it twice loads the screen twice.
        screen.GetType().GetMethod("OnLoad", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {GetType(EventArgs)}, Nothing).Invoke(screen, {EventArgs.Empty})
        Return screen
    End Function

    ''' <summary>The unified-send screen as the messages tile opens it, loaded.</summary>
    Public Shared Function UnifiedSend(main As FrmMain) As UC_SendUnifiedMessage
        ' The main window's own handler builds the screen and places it among main's controls.
        ' Single then fails if the handler left no such screen or more than one.
        Run(main, "ShowUnifiedMessageInsideMain")
        Return Loaded(All(Of UC_SendUnifiedMessage)(main).Single())
    End Function

    ''' <summary>Adds active students already synced with the parent app (the only ones unified send lists).</summary>
    Public Shared Sub AddStudents(ParamArray rows() As String)
        ' Each row is NationalID|FullName|GradeName|ClassName|PhoneNumber. A row with fewer than
        ' five fields throws when v(4) is read.
        For Each row In rows
            Dim v = row.Split("|"c)
            ' ServerStudentId is the national ID after its first six characters: 1000000003 gives
            ' "0003", stored as 3.
            TestDb.Exec("INSERT INTO dbo.WhatsAppContacts(NationalID,FullName,GradeName,ClassName,PhoneNumber,IsActive,IsSynced,ServerStudentId) VALUES(@p0,@p1,@p2,@p3,@p4,1,1,@p5)",
                        v(0), v(1), v(2), v(3), v(4), CInt(v(0).Substring(6)))
        Next
    End Sub

End Class

''' <summary>
''' While a click runs, hands each modal window it opens to the next step that accepts it; any other
''' modal window (message boxes, confirmations) is recorded in Seen and closed with Answer.
''' </summary>
Friend NotInheritable Class Steps
    Implements IDisposable

    ''' <summary>
    ''' Descriptions of the modal windows no step took, in the order the timer met them. Windows
    ''' handed to a step are not recorded here.
    ''' </summary>
    Public ReadOnly Seen As New List(Of String)
    ''' <summary>
    ''' Yes by default, so confirmations the test does not script take their Yes path.
    ''' </summary>
    Public Property Answer As DialogResult = DialogResult.Yes
    ''' <summary>
    ''' Only the head of the queue is tested against a new window. A window meant for a later step
    ''' is answered as an unexpected one, so steps must be queued in the order their windows open.
    ''' </summary>
    Private ReadOnly pending As New Queue(Of Tuple(Of Func(Of Form, Boolean), Action(Of Form)))
    ''' <summary>
    ''' Each window is considered once, on the first tick it is modal and visible. A window its step
    ''' keeps open is therefore not handed out again or answered.
    ''' </summary>
    Private ReadOnly handled As New HashSet(Of Form)
    ''' <summary>
    ''' This timer ticks on the thread's message loop, so it keeps firing while a modal window's own
    ''' loop runs inside ShowDialog. The 50 ms interval is how soon a new window is found.
    ''' </summary>
    Private ReadOnly poll As New Timer With {.Interval = 50}

    ''' <summary>
    ''' Polling starts here, so the instance must exist before the click that opens windows, and it
    ''' must be disposed to stop.
    ''' </summary>
    Public Sub New()
        AddHandler poll.Tick, AddressOf Poll_Tick
        poll.Start()
    End Sub

    ''' <summary>
    ''' Returns itself so calls chain. Steps may also be added between clicks, while polling runs.
    ''' </summary>
    Public Function Add(accepts As Func(Of Form, Boolean), action As Action(Of Form)) As Steps
        pending.Enqueue(Tuple.Create(accepts, action))
        Return Me
    End Function

    ''' <summary>
    ''' Joined so one Assert.Contains can look for a message in any recorded window.
    ''' </summary>
    Public ReadOnly Property AllText As String
        Get
            Return String.Join(Environment.NewLine, Seen)
        End Get
    End Property

    Private Sub Poll_Tick(sender As Object, e As EventArgs)
        ' ToList copies OpenForms first, because windows closed or opened during the loop would
        ' change the live collection.
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal OrElse Not f.Visible OrElse handled.Contains(f) Then Continue For
            handled.Add(f)
            ' A step whose test rejects this window stays at the head for a later window.
            If pending.Count > 0 AndAlso pending.Peek().Item1.Invoke(f) Then
                ' Run from the window's own message loop, not inside this tick.
                Dim action = pending.Dequeue().Item2
                ' An action may open nested modal windows. Because this tick has already returned,
                ' later ticks still find those windows and hand them to the following steps.
                f.BeginInvoke(New MethodInvoker(Sub() action(f)))
            Else
                Seen.Add(DialogWatcher.Describe(f))
                ' Setting DialogResult on a modal window closes it, and its ShowDialog returns
                ' Answer to the code that opened it.
                f.DialogResult = Answer
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only stops polling. Windows still open are left open, and steps still queued are dropped.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        poll.Stop()
        poll.Dispose()
    End Sub

End Class

''' <summary>
''' The WhatsApp Web and SMS gateway stand-ins (stubs/WhatsAppWeb on 7078, stubs/SmsGateway on 7079):
''' started from their build output when nothing answers on the port, and read over HTTP.
''' </summary>
Friend NotInheritable Class StandIns

    Public Shared Sub Ensure(name As String, port As Integer)
        ' Something already accepting connections on the port is reused, so the process starts at
        ' most once per test run.
        If Listening(port) Then Return
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Dim dll As String = Nothing
        ' Climbs from the test output directory toward the root, checking stubs/<name>/bin in each
        ' ancestor. It takes the first <name>StandIn.dll found anywhere below that folder.
        Do While dir IsNot Nothing AndAlso dll Is Nothing
            Dim bin = IO.Path.Combine(dir, "stubs", name, "bin")
            If IO.Directory.Exists(bin) Then dll = IO.Directory.GetFiles(bin, name & "StandIn.dll", IO.SearchOption.AllDirectories).FirstOrDefault()
            ' TrimEnd removes the trailing separator BaseDirectory carries, so GetDirectoryName
            ' goes up one level. At the root it returns Nothing, which ends the loop.
            dir = IO.Path.GetDirectoryName(dir.TrimEnd(IO.Path.DirectorySeparatorChar))
        Loop
        If dll Is Nothing Then Throw New InvalidOperationException("stubs/" & name & " is not built")
        ' A fixed folder per name under the temp path is passed as --data, the same on every run.
        Dim data = IO.Path.Combine(IO.Path.GetTempPath(), "vbtests-" & name)
        Dim p = Process.Start(New ProcessStartInfo("dotnet", """" & dll & """ --data """ & data & """") With {
                                  .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        ' Reads the redirected output and error streams asynchronously, which keeps their pipes
        ' drained so the child cannot stall writing to them.
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        ' Kills the child, if still running, when the test process or its domain ends.
        Dim ending = Sub(sender As Object, e As EventArgs) If Not p.HasExited Then p.Kill()
        AddHandler AppDomain.CurrentDomain.DomainUnload, ending
        AddHandler AppDomain.CurrentDomain.ProcessExit, ending
        ' Pumps messages for up to 15000 ms until the port accepts a connection.
        DialogWatcher.PumpUntil(Function() Listening(port), 15000)
    End Sub

    ''' <summary>
    ''' A port counts as listening when a TCP connect to loopback succeeds. A refused connect raises
    ''' SocketException and gives False.
    ''' </summary>
    Private Shared Function Listening(port As Integer) As Boolean
        Try
            Using c As New TcpClient()
                c.Connect("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Without a body this is a GET whatever method says. With a body, the text is sent as UTF-8
    ''' using method. A non-success status throws WebException.
    ''' </summary>
    Public Shared Function Http(method As String, url As String, Optional body As String = Nothing) As String
        Using wc As New WebClient With {.Encoding = Text.Encoding.UTF8}
            Return If(body Is Nothing, wc.DownloadString(url), wc.UploadString(url, method, body))
        End Using
    End Function

    ''' <summary>The recorded messages, one JSON object each, that contain the text.</summary>
    Public Shared Function Records(url As String, containing As String) As List(Of String)
        ' The pattern matches brace groups with no braces inside them, so only flat JSON objects
        ' come back. The filter is a plain substring test on each object's raw text.
        Return Text.RegularExpressions.Regex.Matches(Http("GET", url), "\{[^{}]*\}").Cast(Of Text.RegularExpressions.Match)().
            Select(Function(m) m.Value).Where(Function(r) r.Contains(containing)).ToList()
    End Function

End Class

Public Class MessagesTests

    ''' <summary>
    ''' AddStudents rows. The first three share grade الأول and class 1, the fourth is الأول class
    ''' 2, and the fifth is grade الثاني. That gives the group counts 4 and 1 and the three class
    ''' recipients below.
    ''' </summary>
    Private Shared ReadOnly Students As String() = {
        "1000000001|سالم أحمد الحربي|الأول|1|0501000001", "1000000002|خالد علي القحطاني|الأول|1|0501000002",
        "1000000003|فهد سعد الدوسري|الأول|1|0501000003", "1000000004|ماجد ناصر الشمري|الأول|2|0501000004",
        "1000000005|عمر يوسف العتيبي|الثاني|1|0501000005"}

    <Fact>
    Public Sub Templates_AddThenEdit_KeepTheBodyWithItsVariables()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Dim saveOutside As New List(Of String)
        Dim fill = Sub(f As Form, name As String, body As String)
                       ' Save must lie inside the dialog, where a user can click it.
                       Dim save = Ui.Field(Of Button)(f, "btnSave")
                       ' The button's bounds go to screen coordinates and back into the dialog's
                       ' client area, so nesting in panels does not matter. Failing template names
                       ' are collected and asserted only after the windows close.
                       If Not f.ClientRectangle.Contains(f.RectangleToClient(save.RectangleToScreen(save.ClientRectangle))) Then saveOutside.Add(name)
                       Ui.Field(Of TextBox)(f, "txtTemplateName").Text = name
                       Ui.Field(Of TextBox)(f, "txtDisplayName").Text = "تنبيه الغياب"
                       Ui.Field(Of TextBox)(f, "txtMessageBody").Text = body
                       Ui.Click(f, "حفظ")
                   End Sub
        Using main = Ui.Main(), steps As New Steps()
            Ui.Run(main, "ShowTemplates")
            ' Queued before the click, because the editor opens modally inside Click, and the
            ' queue is read while it is open.
            steps.Add(Function(f) TypeOf f Is FrmTemplateEditor, Sub(f) fill(f, "absence_notice", "ولي أمر الطالب {اسم_الطالب}: تغيب ابنكم اليوم"))
            Ui.Click(main, "إضافة قالب")
            ' The page was rebuilt after the save; its grid fills its rows once it has a window handle.
            Dim grid = Ui.Field(Of DataGridView)(main, "dgvTemplatesMain")
            Dim handle = grid.Handle
            ' Selects the one saved template before the edit click.
            grid.CurrentCell = grid.Rows(0).Cells("TemplateName")
            steps.Add(Function(f) TypeOf f Is FrmTemplateEditor, Sub(f) fill(f, "absence_notice", "ولي أمر الطالب {اسم_الطالب} في {الصف}: تغيب ابنكم اليوم {التاريخ}"))
            Ui.Click(main, "تعديل قالب")
            ' Only the two success messages went unanswered by a step: the add's first, then the
            ' edit's.
            Assert.Equal(2, steps.Seen.Count)
            Assert.Contains("تم حفظ القالب بنجاح", steps.Seen(0))
            Assert.Contains("تم تعديل القالب بنجاح", steps.Seen(1))
        End Using
        Assert.Empty(saveOutside)
        Dim saved = TestDb.Table("SELECT TemplateName, MessageBody, Status FROM dbo.WhatsAppTemplates")
        ' A single row shows the edit changed the template instead of adding a second one. The row
        ' holds the edited body with all three variables, and status Pending.
        Assert.Equal(1, saved.Rows.Count)
        Assert.Equal("absence_notice|ولي أمر الطالب {اسم_الطالب} في {الصف}: تغيب ابنكم اليوم {التاريخ}|Pending", String.Join("|", saved.Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub Groups_ListEachGroupWithItsStudentCount()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Using main = Ui.Main(), watcher As New DialogWatcher()
            ' Saved in the student editor, as its add button opens it behind the platform check.
            For Each student In Students
                ' Shown without a dialog so its handle and controls exist. Its save handler is
                ' then called directly with the editor as sender.
                Using editor As New FrmStudentEditor()
                    editor.Show()
                    Dim v = student.Split("|"c)
                    ' The five field names follow the order of a student row.
                    For i = 0 To 4
                        Ui.Field(Of TextBox)(editor, {"txtNationalID", "txtFullName", "txtGradeName", "txtClassName", "txtPhoneNumber"}(i)).Text = v(i)
                    Next
                    Ui.Run(editor, "btnSave_Click", editor, EventArgs.Empty)
                End Using
            Next
            Ui.Run(main, "ShowGroups")
            ' Rows group students by grade: four in الأول across classes 1 and 2, and one in
            ' الثاني.
            Dim grid = Ui.All(Of DataGridView)(main).Single(Function(g) g.Name = "dgvGroups")
            Assert.Equal({"اسم المجموعة", "عدد الطلاب"}, grid.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.HeaderText))
            Assert.Equal({"الأول=4", "الثاني=1"}, grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells(0).Value.ToString() & "=" & r.Cells(1).Value.ToString()))
            Assert.Equal("عدد المجموعات: 2", Ui.All(Of Label)(main).Single(Function(l) l.Name = "lblGroupsCount").Text)
        End Using
    End Sub

    ''' <summary>
    ''' Grade and class pick three of five students; the message goes through the WhatsApp Web stand-in
    ''' with each student's name filled in, and each send is logged.
    ''' </summary>
    <Fact>
    Public Sub UnifiedSend_WhatsAppWeb_ReachesTheClassParentsWithTheirNames()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Ui.AddStudents(Students)
        ' Gives {اسم_المدرسة} a value, checked below as مدرسة النموذج.
        TestDb.Exec("INSERT INTO dbo.SchoolInfo(SchoolName) VALUES(N'مدرسة النموذج')")
        StandIns.Ensure("WhatsAppWeb", 7078)
        ' Creates a device on the WhatsApp service and takes its numeric id from the JSON reply.
        ' The link call then connects that device to a phone.
        Dim device = Text.RegularExpressions.Regex.Match(StandIns.Http("POST", "http://127.0.0.1:7078/api/devices/new", "{""name"":""جوال المدرسة""}"), """deviceId"":(\d+)").Groups(1).Value
        StandIns.Http("POST", "http://127.0.0.1:7078/api/devices/" & device & "/link", "{""phone"":""966555000111""}")
        ' Eight hex characters unique to this run. Records filters by them, so messages the
        ' service kept from earlier runs are not counted.
        Dim stamp = Guid.NewGuid().ToString("N").Substring(0, 8)
        Using main = Ui.Main(), watcher As New DialogWatcher()
            Dim send = Ui.UnifiedSend(main)
            ' Grade الأول with class 1 narrows the list to the first three students before all are
            ' added.
            Ui.Field(Of ComboBox)(send, "cmbGrade").SelectedItem = "الأول"
            Ui.Field(Of ComboBox)(send, "cmbClass").SelectedItem = "1"
            Ui.Click(send, "إضافة الكل")
            Ui.Click(send, "التالي")
            Ui.Field(Of TextBox)(send, "txtTitle").Text = "تنبيه"
            Ui.Field(Of TextBox)(send, "txtBody").Text = "ولي أمر {اسم_الطالب} ({الصف} {الفصل}) من {اسم_المدرسة}: اجتماع الغد " & stamp
            Ui.Field(Of CheckBox)(send, "chkWhatsApp").Checked = True
            Ui.Click(send, "إرسال الرسالة")
            Assert.Contains("تم إرسال الرسائل بنجاح", watcher.AllText)
        End Using
        Dim sent = StandIns.Records("http://127.0.0.1:7078/api/messages", stamp)
        Assert.Equal(3, sent.Count)
        For i = 0 To 2
            Dim v = Students(i).Split("|"c)
            ' The phone 0501000001 is expected as 966501000001: its first two characters are
            ' replaced by 9665.
            Assert.Contains(sent, Function(r) r.Contains("""to"":""9665" & v(4).Substring(2) & """") AndAlso r.Contains("ولي أمر " & v(1) & " (الأول 1) من مدرسة النموذج"))
        Next
        Dim logs = TestDb.Table("SELECT StudentName, MessageBody, MessageStatus, SendChannel FROM dbo.WhatsAppMessageLogs ORDER BY StudentName")
        Assert.Equal(3, logs.Rows.Count)
        ' Each log row must hold its student's rendered body, status accepted and channel WhatsApp
        ' Web.
        Assert.All(logs.Rows.Cast(Of DataRow)(), Sub(r) Assert.Equal("ولي أمر " & r(0).ToString() & " (الأول 1) من مدرسة النموذج: اجتماع الغد " & stamp & "|accepted|WhatsApp Web", String.Join("|", r(1), r(2), r(3))))
    End Sub

    ''' <summary>A provider saved on the providers screen with its send URL on the SMS stand-in carries the unified send.</summary>
    <Fact>
    Public Sub UnifiedSend_Sms_GoesThroughTheProviderSavedOnItsScreen()
        TestDb.Reset()
        SignIn.AsAdministrator()
        ' Only the fifth student, so exactly one SMS is expected.
        Ui.AddStudents(Students(4))
        StandIns.Ensure("SmsGateway", 7079)
        Dim stamp = Guid.NewGuid().ToString("N").Substring(0, 8)
        Using main = Ui.Main(), steps As New Steps()
            steps.Add(Function(f) TypeOf f Is FrmSmsProviders,
                      Sub(f)
                          Ui.Field(Of TextBox)(f, "txtProviderCode").Text = "madar"
                          Ui.Field(Of TextBox)(f, "txtProviderName").Text = "المدار التقني"
                          Ui.Field(Of TextBox)(f, "txtApiSendUrl").Text = "http://127.0.0.1:7079/api/v1/send"
                          Ui.Field(Of TextBox)(f, "txtApiKey").Text = "token-123"
                          Ui.Field(Of ComboBox)(f, "cmbSenderName").Text = "SCHOOL"
                          Ui.Field(Of CheckBox)(f, "chkIsActive").Checked = True
                          ' The save handler is called with no sender. Its confirmation message is
                          ' answered by the poll and recorded.
                          Ui.Run(f, "btnSave_Click", Nothing, EventArgs.Empty)
                          f.Close()
                      End Sub)
            ' Opens the providers window modally. The queued step fills it, saves and closes it
            ' before this call returns.
            Ui.Run(main, "ManageSmsProviders")
            Assert.Contains("تم حفظ بيانات مزود الرسائل النصية", steps.AllText)
            Dim send = Ui.UnifiedSend(main)
            ' No grade or class is picked here; the single student is the whole list.
            Ui.Click(send, "إضافة الكل")
            Ui.Click(send, "التالي")
            Ui.Field(Of TextBox)(send, "txtTitle").Text = "تنبيه"
            Ui.Field(Of TextBox)(send, "txtBody").Text = "الطالب {اسم_الطالب} غائب " & stamp
            Ui.Field(Of CheckBox)(send, "chkSms").Checked = True
            Ui.Click(send, "إرسال الرسالة")
            Assert.Contains("تم إرسال رسائل SMS بنجاح", steps.AllText)
        End Using
        Dim sent = StandIns.Records("http://127.0.0.1:7079/messages", stamp).Single()
        ' The code entered as madar reaches the gateway as MADAR, and 0501000005 becomes
        ' 966501000005.
        Assert.Contains("""provider"":""MADAR"",""sender"":""SCHOOL"",""to"":""966501000005"",""text"":""الطالب عمر يوسف العتيبي غائب " & stamp & """", sent)
        Assert.Equal("SMS|accepted", String.Join("|", TestDb.Table("SELECT SendChannel, MessageStatus FROM dbo.WhatsAppMessageLogs").Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub UnifiedSend_WithNoRecipient_StaysOnTheFirstStep()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Ui.AddStudents(Students(0))
        Using main = Ui.Main(), watcher As New DialogWatcher()
            Dim send = Ui.UnifiedSend(main)
            ' Next is clicked with no recipient added.
            Ui.Click(send, "التالي")
            Assert.Contains("يرجى اختيار طالب واحد على الأقل قبل الانتقال لإعداد الرسالة.", watcher.AllText)
            ' The add-all button is still found, so the recipient step is still on screen.
            Assert.Contains(Ui.All(Of Button)(send), Function(b) b.Text = "إضافة الكل")
        End Using
    End Sub

    ''' <summary>An MP3 picked for the audio content type passes the check that runs before its upload.</summary>
    <Fact>
    Public Sub UnifiedSend_AudioAttachment_PassesTheFileCheck()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Ui.AddStudents(Students(0))
        Dim audio = IO.Path.Combine(IO.Path.GetTempPath(), "vbtests-voice.mp3")
        ' Writes a 1024-byte file under the temp path so the check has a real file at that path.
        IO.File.WriteAllBytes(audio, New Byte(1023) {})
        Using main = Ui.Main(), watcher As New DialogWatcher()
            Dim send = Ui.UnifiedSend(main)
            Ui.Click(send, "إضافة الكل")
            Ui.Click(send, "التالي")
            Ui.Field(Of ComboBox)(send, "cmbContentType").SelectedItem = "صوت"
            ' The recorded messages are passed as the failure text, showing why the check refused.
            Assert.True(CBool(Ui.Run(send, "ValidateAttachmentFile", audio)), watcher.AllText)
        End Using
    End Sub

    <Fact>
    Public Sub MessageStatistics_CountTheLoggedMessagesByChannel()
        TestDb.Reset()
        SignIn.AsAdministrator()
        ' Three SMS log rows: two dated now and one 40 days back.
        For Each sentAt In {Date.Now, Date.Now, Date.Today.AddDays(-40)}
            TestDb.Exec("INSERT INTO dbo.WhatsAppMessageLogs(PhoneNumber, MessageStatus, SentAt, SendChannel) VALUES(N'0501000001', N'accepted', @p0, N'SMS')", sentAt)
        Next
        Ui.AddStudents(Students(0), Students(1))
        StandIns.Ensure("WhatsAppWeb", 7078)
        Dim device = Text.RegularExpressions.Regex.Match(StandIns.Http("POST", "http://127.0.0.1:7078/api/devices/new", "{""name"":""جوال المدرسة""}"), """deviceId"":(\d+)").Groups(1).Value
        StandIns.Http("POST", "http://127.0.0.1:7078/api/devices/" & device & "/link", "{""phone"":""966555000111""}")
        Using main = Ui.Main(), watcher As New DialogWatcher()
            Dim send = Ui.UnifiedSend(main)
            Ui.Click(send, "إضافة الكل")
            Ui.Click(send, "التالي")
            Ui.Field(Of TextBox)(send, "txtTitle").Text = "تنبيه"
            Ui.Field(Of TextBox)(send, "txtBody").Text = "اجتماع الغد"
            Ui.Field(Of CheckBox)(send, "chkWhatsApp").Checked = True
            Ui.Click(send, "إرسال الرسالة")
            Assert.Contains("تم إرسال الرسائل بنجاح", watcher.AllText)
            ' Cleared so the next assertion sees only windows opened by the logs tile.
            watcher.Seen.Clear()
            ' A throwaway panel whose Tag names the section stands for the tile clicked.
            Ui.Run(main, "SectionTile_Click", New Panel With {.Tag = "MSG_LOGS"}, EventArgs.Empty)
            Assert.Equal("", watcher.AllText)
            ' The row 40 days back is in none of the counts. Total 4 is the two SMS rows plus the
            ' two WhatsApp sends above, all of them today.
            Assert.Equal("4|4|2|2", String.Join("|", {"lblStatTotalMessages", "lblStatTodayMessages", "lblStatSmsMessages", "lblStatWhatsAppMessages"}.Select(Function(n) Ui.Field(Of Label)(main, n).Text)))
        End Using
    End Sub

    ''' <summary>
    ''' From the WhatsApp setup hub: the devices screen adds a device on the stand-in, shows it waiting for
    ''' its QR scan, shows it connected once the phone links it, and deletes it.
    ''' </summary>
    <Fact>
    Public Sub WhatsAppDevices_AddLinkAndDeleteFromTheSetupHub()
        TestDb.Reset()
        SignIn.AsAdministrator()
        StandIns.Ensure("WhatsAppWeb", 7078)
        Dim name = "جهاز " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim statusSeen As New List(Of String)
        Using main = Ui.Main(), steps As New Steps()
            Dim devices As Form = Nothing
            ' Reads the devices window captured by its step, so it is only called after that step
            ' has run.
            Dim status = Function() Ui.Field(Of Label)(devices, "lblMainStatus").Text
            ' The hub is matched by its title. Its WhatsApp Web button opens the devices window
            ' modally, so the next step runs before the hub is closed.
            steps.Add(Function(f) f.Text = "إعداد واتساب المدرسة", Sub(f)
                                                                    Ui.Click(Ui.All(Of Button)(f).First(Function(b) b.Text.StartsWith("WhatsApp Web")))
                                                                    f.Close()
                                                                End Sub)
            steps.Add(Function(f) TypeOf f Is FrmWhatsAppDevice,
                      Sub(f)
                          devices = f
                          ' Waits for the window's first refresh to finish before adding.
                          DialogWatcher.PumpUntil(Function() Not Ui.Field(Of Boolean)(f, "isRefreshing"), 5000)
                          ' Opens the name prompt, which is answered by the third step.
                          Ui.Click(f, "+ إضافة جهاز")
                          DialogWatcher.PumpUntil(Function() status().Contains("امسح رمز QR"), 5000)
                          statusSeen.Add(status())
                          Dim id = Ui.Field(Of Integer)(f, "selectedDeviceId")
                          ' Links the new device on the service as a phone scan would.
                          StandIns.Http("POST", "http://127.0.0.1:7078/api/devices/" & id & "/link", "{""phone"":""966555000222""}")
                          Ui.Click(f, "تحديث")
                          DialogWatcher.PumpUntil(Function() status().Contains("متصل"), 5000)
                          statusSeen.Add(status())
                          ' The delete confirmation is answered by the fourth step, and the
                          ' success message is left for Seen.
                          Ui.Click(f, "حذف")
                          f.Close()
                      End Sub)
            ' The prompt has no type of its own, so it is recognised by its add button once it has
            ' controls.
            steps.Add(Function(f) f.Controls.Count > 0 AndAlso Ui.All(Of Button)(f).Any(Function(b) b.Text = "إضافة"),
                      Sub(f)
                          Ui.All(Of TextBox)(f).Single().Text = name
                          Ui.Click(f, "إضافة")
                      End Sub)
            steps.Add(Function(f) Ui.All(Of Button)(f).Any(Function(b) b.Text = "نعم"), Sub(f) Ui.Click(f, "نعم"))
            ' All four steps run within this call, each window opening from inside the previous
            ' one.
            Ui.Run(main, "ShowWhatsAppSettingsHub")
            Assert.Contains("تم حذف جهاز واتساب بنجاح", steps.AllText)
        End Using
        Assert.Matches("^● امسح رمز QR لربط الجهاز رقم \d+$", statusSeen(0))
        Assert.Equal("● جهاز واتساب متصل - 966555000222", statusSeen(1))
        Assert.DoesNotContain(name, StandIns.Http("GET", "http://127.0.0.1:7078/api/devices"))
        ' Working from the hub's WhatsApp Web choice leaves WEB stored as the active provider.
        Assert.Equal("WEB", TestDb.Scalar("SELECT SettingValue FROM dbo.SystemSettings WHERE SettingName = N'WhatsAppActiveProvider'"))
    End Sub

End Class
