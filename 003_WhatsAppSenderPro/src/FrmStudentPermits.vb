Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Every control is created in code by the Build* methods that the constructor calls, and most
''' other methods use the control fields those builders assign, so they assume BuildScreen has
''' already run.
''' </summary>
Public Class FrmStudentPermits

#Region "Repository والمتغيرات"

    ''' <summary>
    ''' Data access for students, permits, periods and the school name; SavePermit fills the permit
    ''' ID and number that later steps depend on.
    ''' </summary>
    Private ReadOnly _repository As New StudentPermitsRepository()

    ''' <summary>
    ''' Data access for open exit permits and return records, used by both dialogs.
    ''' </summary>
    Private ReadOnly _returnsRepository As New StudentPermitReturnsRepository()

    ''' <summary>
    ''' Prints a saved permit record to a printer chosen by name.
    ''' </summary>
    Private ReadOnly _printer As New PermitPrinter58mm()

    ''' <summary>
    ''' Current manual mode, holding one of the two literal type values that ApplyPermitMode stores.
    ''' It becomes the PermitType of every manual permit and decides which fields are required and
    ''' which rows are visible.
    ''' </summary>
    Private _permitType As String = "دخول"

    ''' <summary>
    ''' Student picked from the grid, or Nothing. HandleEnterAction compares its ContactID with the
    ''' current grid row to decide between selecting a student and saving the permit.
    ''' </summary>
    Private _selectedStudent As StudentPermitStudent = Nothing

    ''' <summary>
    ''' Raised while txtSearch_TextChanged rewrites the box itself, so the nested TextChanged
    ''' returns before converting or reloading again.
    ''' </summary>
    Private _changingSearchText As Boolean = False

    ''' <summary>
    ''' True only between a successful StartFingerprintEntryMode and StopFingerprintEntryMode. The
    ''' capture tick and the reset timer both check it before doing any work.
    ''' </summary>
    Private fingerprintEntryEnabled As Boolean = False

    ''' <summary>
    ''' Raised while one scan is being matched, saved and printed, or while an error is shown. The
    ''' capture tick skips every poll until ScheduleFingerprintEntryReset clears it.
    ''' </summary>
    Private fingerprintEntryBusy As Boolean = False

    ''' <summary>
    ''' Time of the last accepted capture, used for the 2.5 s debounce; starting at MinValue lets
    ''' the very first capture through.
    ''' </summary>
    Private fingerprintEntryLastCaptureAt As DateTime = DateTime.MinValue

    ''' <summary>
    ''' At most one pending reset timer exists at a time; ScheduleFingerprintEntryReset replaces it
    ''' and StopFingerprintEntryMode disposes it.
    ''' </summary>
    Private fingerprintEntryResetTimer As Timer

    ''' <summary>
    ''' SDK assembly loaded from disk at run time rather than referenced, so the form works on
    ''' machines without it until fingerprint mode is started.
    ''' </summary>
    Private zkSdkAssembly As Assembly = Nothing

    ''' <summary>
    ''' The SDK's static zkfp2 type. Nothing means the SDK is not initialized, and InvokeZkSdk then
    ''' throws.
    ''' </summary>
    Private zkSdkType As Type = Nothing

    ''' <summary>
    ''' Open reader handle; IntPtr.Zero means closed, and the capture tick and reset timer test this
    ''' before polling.
    ''' </summary>
    Private zkDeviceHandle As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Matching-engine handle from DBInit, passed to every DBMatch call; IntPtr.Zero means not
    ''' initialized.
    ''' </summary>
    Private zkDbHandle As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Polls the reader every 160 ms while fingerprint mode runs. It is stopped during processing
    ''' and restarted only by the reset timer.
    ''' </summary>
    Private zkCaptureTimer As Timer

    ''' <summary>
    ''' Receives the raw image on each capture; its size is width times height bytes.
    ''' </summary>
    Private zkCaptureBuffer As Byte()

    ''' <summary>
    ''' Receives the extracted template; only the first templateSize bytes reported by the SDK are
    ''' meaningful.
    ''' </summary>
    Private zkTemplateBuffer As Byte()

    Private zkImageWidth As Integer = 0

    ''' <summary>
    ''' Image dimensions read from the device when it opens; both return to 0 when the reader
    ''' closes.
    ''' </summary>
    Private zkImageHeight As Integer = 0

    ''' <summary>
    ''' Lowest best score accepted as a match. For example, a best score of 179 is rejected and 180
    ''' is accepted.
    ''' </summary>
    Private Const FingerprintMatchMinimumScore As Integer = 180

    ''' <summary>
    ''' Length of the window in which a second entry permit for the same student is refused in
    ''' fingerprint mode.
    ''' </summary>
    Private Const DuplicatePermitMinutes As Integer = 10

    ''' <summary>
    ''' Raised while code changes the ticket phrase list or text, so the two ticket handlers do not
    ''' undo each other's change.
    ''' </summary>
    Private _updatingTicketMessageChoice As Boolean = False

    ''' <summary>
    ''' The running speech recognizer process, or Nothing when idle.
    ''' </summary>
    Private voiceProcess As Process = Nothing

    ''' <summary>
    ''' 18 s listening timeout; Nothing when not listening.
    ''' </summary>
    Private voiceTimer As Timer = Nothing

    ''' <summary>
    ''' Readable failure reason captured from the recognizer's error stream. It is reset on each
    ''' start and shown if the process exits without producing a name.
    ''' </summary>
    Private voiceErrorDetails As String = ""

    ''' <summary>
    ''' True from starting the recognizer until a name is applied, the timeout fires or the process
    ''' exits. Late output is ignored once it is False.
    ''' </summary>
    Private voiceListening As Boolean = False

    ''' <summary>
    ''' One-shot 7 s timer that clears an unused voice result from the search box.
    ''' </summary>
    Private voiceSearchClearTimer As Timer = Nothing

    ''' <summary>
    ''' Raised while a voice result is written into txtSearch, so that write does not cancel the
    ''' auto-clear that follows.
    ''' </summary>
    Private applyingVoiceSearchText As Boolean = False

#End Region

#Region "بناء الشاشة"

    ''' <summary>
    ''' Sets form-wide appearance, builds the whole control tree and then wires lifecycle handlers.
    ''' KeyPreview lets FrmStudentPermits_KeyDown see F2–F5 and Escape while a child control has
    ''' focus.
    ''' </summary>
    Public Sub New()

        Text = "DRAVOVO - أذونات الطلاب"
        StartPosition = FormStartPosition.CenterScreen
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(1100, 700)
        BackColor = Color.FromArgb(247, 249, 252)
        Font = New Font("Cairo", 8.0F, FontStyle.Regular)
        RightToLeft = RightToLeft.Yes
        KeyPreview = True

        ' Runs before Load is wired, so every control exists by the time FrmStudentPermits_Load
        ' queries the database and fills them.
        BuildScreen()

        AddHandler Load, AddressOf FrmStudentPermits_Load
        AddHandler KeyDown, AddressOf FrmStudentPermits_KeyDown
        AddHandler FormClosed, AddressOf FrmStudentPermits_FormClosed
        ' Voice search is torn down while the form is closing, so the recognizer process is killed
        ' and its timers are disposed. The fingerprint reader is released separately on
        ' FormClosed.
        AddHandler FormClosing, Sub(sender, args)
                                    CancelVoiceSearchAutoClear()
                                    StopOfflineVoiceSearch()
                                End Sub

    End Sub

    ''' <summary>
    ''' Stacks five rows: the header (64 px), the search card (60 px), the main area and today's
    ''' list sharing the rest 70/30, and a 24 px status line.
    ''' </summary>
    Private Sub BuildScreen()

        rootLayout = New TableLayoutPanel()

        With rootLayout

            .Dock = DockStyle.Fill

            .Padding = New Padding(8)

            .BackColor = Me.BackColor

            .ColumnCount = 1

            .RowCount = 5

            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

            .RowStyles.Add(New RowStyle(SizeType.Absolute, 64))

            .RowStyles.Add(New RowStyle(SizeType.Absolute, 60))

            .RowStyles.Add(New RowStyle(SizeType.Percent, 70))

            .RowStyles.Add(New RowStyle(SizeType.Percent, 30))

            .RowStyles.Add(New RowStyle(SizeType.Absolute, 24))

            .Controls.Add(BuildHeader(), 0, 0)

            .Controls.Add(BuildSearchCard(), 0, 1)

            .Controls.Add(BuildMainArea(), 0, 2)

            .Controls.Add(BuildTodayArea(), 0, 3)

            ' The fingerprint panel is added at the search row with a two-row span, so it covers
            ' the search card and the main area. It stays hidden until StartFingerprintEntryMode
            ' shows it and brings it to the front.
            pnlFingerprintEntry = BuildFingerprintEntryPanel()
            .Controls.Add(pnlFingerprintEntry, 0, 1)
            .SetRowSpan(pnlFingerprintEntry, 2)
            pnlFingerprintEntry.Visible = False

            ' The status label is created before ApplyPermitMode runs below, because that call
            ' reaches LoadStudents through ClearCurrentPermit, and LoadStudents writes to
            ' lblStatus in both its success and failure paths.
            lblStatus = New Label()
            lblStatus.Dock = DockStyle.Fill
            lblStatus.Text = "جاهز"
            lblStatus.ForeColor = Color.FromArgb(90, 100, 115)
            lblStatus.TextAlign = ContentAlignment.MiddleRight
            .Controls.Add(lblStatus, 0, 4)

        End With

        Controls.Add(rootLayout)

        ' Starts the form in entry mode. This must stay after every control is built, because
        ' ApplyPermitMode restyles the header buttons, refills cmbReason, collapses form rows, and
        ' reloads the student grid through ClearCurrentPermit.
        ApplyPermitMode("دخول")

    End Sub

    ''' <summary>
    ''' Lays out the mode caption in a stretching column followed by five fixed-width action
    ''' buttons. The inner layout is set to left-to-right, so column positions do not mirror with
    ''' the form's right-to-left setting.
    ''' </summary>
    Private Function BuildHeader() As Control

        Dim card As Panel = CreateCard()
        card.Padding = New Padding(8, 8, 8, 8)

        Dim headerLayout As New TableLayoutPanel()
        headerLayout.Dock = DockStyle.Fill
        headerLayout.Margin = New Padding(0)
        headerLayout.Padding = New Padding(0)
        headerLayout.RightToLeft = RightToLeft.No
        headerLayout.ColumnCount = 6
        headerLayout.RowCount = 1

        headerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        headerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 175))

        headerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170))

        headerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 180))

        headerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 165))

        headerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 165))

        headerLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        lblMode = New Label()
        lblMode.Dock = DockStyle.Fill
        lblMode.Margin = New Padding(4, 0, 12, 0)
        lblMode.Font = New Font("Cairo", 12, FontStyle.Bold)
        lblMode.ForeColor = Color.FromArgb(8, 31, 78)
        lblMode.TextAlign = ContentAlignment.MiddleRight
        ' The third argument of CreateButton is only the initial width; docking to Fill below
        ' makes the column width govern each button.
        btnStudentsOutside = CreateButton("الطلاب خارج المدرسة", Color.FromArgb(198, 40, 40), 168)
        btnStudentReturn = CreateButton("تسجيل رجوع طالب", Color.FromArgb(0, 122, 105), 162)
        btnFingerprintEntry = CreateButton("دخول تلقائي بالبصمة", Color.FromArgb(0, 137, 123), 172)

        btnExit = CreateButton("إذن خروج للطالب", Color.FromArgb(190, 55, 55), 157)

        btnEntry = CreateButton("إذن دخول للفصل", Color.FromArgb(245, 124, 0), 157)

        btnStudentsOutside.Dock = DockStyle.Fill
        btnStudentReturn.Dock = DockStyle.Fill
        btnFingerprintEntry.Dock = DockStyle.Fill
        btnExit.Dock = DockStyle.Fill
        btnEntry.Dock = DockStyle.Fill
        btnStudentsOutside.Margin = New Padding(4, 3, 4, 3)
        btnStudentReturn.Margin = New Padding(4, 3, 4, 3)
        btnFingerprintEntry.Margin = New Padding(4, 3, 4, 3)
        btnExit.Margin = New Padding(4, 3, 4, 3)
        btnEntry.Margin = New Padding(4, 3, 4, 3)

        AddHandler btnStudentsOutside.Click, AddressOf btnStudentsOutside_Click
        AddHandler btnStudentReturn.Click, AddressOf btnStudentReturn_Click
        AddHandler btnFingerprintEntry.Click, AddressOf btnFingerprintEntry_Click
        ' Switching to manual entry or exit first leaves fingerprint mode, so the reader is
        ' released and its panel hidden before ApplyPermitMode resets the form.
        AddHandler btnEntry.Click, Sub()
                                       StopFingerprintEntryMode()
                                       ApplyPermitMode("دخول")
                                   End Sub
        AddHandler btnExit.Click, Sub()
                                      StopFingerprintEntryMode()
                                      ApplyPermitMode("خروج")
                                  End Sub

        headerLayout.Controls.Add(lblMode, 0, 0)
        headerLayout.Controls.Add(btnStudentsOutside, 1, 0)
        headerLayout.Controls.Add(btnStudentReturn, 2, 0)
        headerLayout.Controls.Add(btnFingerprintEntry, 3, 0)
        headerLayout.Controls.Add(btnExit, 4, 0)
        headerLayout.Controls.Add(btnEntry, 5, 0)

        card.Controls.Add(headerLayout)

        Return card

    End Function

    ''' <summary>
    ''' Fingerprint mode is stopped before the modal list opens, which stops the capture timer and
    ''' releases the reader.
    ''' </summary>
    Private Sub btnStudentsOutside_Click(sender As Object, e As EventArgs)

        StopFingerprintEntryMode()

        ShowStudentsOutsideNowDialog()

    End Sub

    ''' <summary>
    ''' Shows a fixed-size, borderless modal with one grid row per record from
    ''' LoadStudentsOutsideNow and a count line above. Any failure while loading or building shows a
    ''' single error message and no dialog.
    ''' </summary>
    Private Sub ShowStudentsOutsideNowDialog()

        Try

            ' EnsureTable runs on every open, the same call FrmStudentPermits_Load makes, before
            ' the outside-now query reads the returns data.
            _returnsRepository.EnsureTable()

            Dim studentsOutside As List(Of StudentOutsideSchoolRecord) = _returnsRepository.LoadStudentsOutsideNow()

            Dim dialog As New Form()

            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.Size = New Size(880, 540)
            dialog.MinimumSize = New Size(880, 540)
            dialog.MaximumSize = New Size(880, 540)
            dialog.FormBorderStyle = FormBorderStyle.None
            dialog.ShowInTaskbar = False
            dialog.BackColor = Color.FromArgb(247, 249, 252)
            dialog.Font = New Font("Cairo", 9.0F, FontStyle.Regular)
            dialog.RightToLeft = RightToLeft.No
            dialog.RightToLeftLayout = True

            Dim borderPanel As New Panel()
            borderPanel.Dock = DockStyle.Fill
            borderPanel.Padding = New Padding(2)
            borderPanel.BackColor = Color.FromArgb(190, 194, 200)
            borderPanel.RightToLeft = RightToLeft.No

            Dim contentPanel As New Panel()
            contentPanel.Dock = DockStyle.Fill
            contentPanel.BackColor = Color.FromArgb(247, 249, 252)

            borderPanel.Controls.Add(contentPanel)
            dialog.Controls.Add(borderPanel)

            Dim lblTitle As New Label()
            lblTitle.Text = "الطلاب خارج المدرسة الآن"
            lblTitle.Font = New Font("Cairo", 16, FontStyle.Bold)
            lblTitle.ForeColor = Color.FromArgb(8, 31, 78)
            lblTitle.TextAlign = ContentAlignment.MiddleRight
            lblTitle.RightToLeft = RightToLeft.No
            lblTitle.SetBounds(35, 18, 805, 42)

            Dim lblSubtitle As New Label()

            ' Three wordings by count. Zero gets a green "none" message, one gets a singular
            ' message, and two or more are prefixed with the number (for example, 4 gives "4 …");
            ' both non-empty cases are red.
            If studentsOutside.Count = 0 Then
                lblSubtitle.Text = "لا يوجد طلاب خارج المدرسة الآن"
                lblSubtitle.ForeColor = Color.FromArgb(0, 125, 85)
            ElseIf studentsOutside.Count = 1 Then
                lblSubtitle.Text = "طالب واحد خارج المدرسة الآن"
                lblSubtitle.ForeColor = Color.FromArgb(198, 40, 40)
            Else
                lblSubtitle.Text = studentsOutside.Count.ToString() & " طلاب خارج المدرسة الآن"
                lblSubtitle.ForeColor = Color.FromArgb(198, 40, 40)
            End If

            lblSubtitle.Font = New Font("Cairo", 9, FontStyle.Bold)
            lblSubtitle.TextAlign = ContentAlignment.MiddleRight
            lblSubtitle.RightToLeft = RightToLeft.No
            lblSubtitle.SetBounds(35, 60, 805, 30)

            Dim grid As New DataGridView()
            grid.SetBounds(35, 105, 805, 355)
            grid.RightToLeft = RightToLeft.Yes
            grid.BackgroundColor = Color.White
            grid.BorderStyle = BorderStyle.FixedSingle
            grid.GridColor = Color.FromArgb(225, 230, 238)
            grid.AllowUserToAddRows = False
            grid.AllowUserToDeleteRows = False
            grid.AllowUserToResizeRows = False
            grid.ReadOnly = True
            grid.MultiSelect = False
            grid.RowHeadersVisible = False
            grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            grid.EnableHeadersVisualStyles = False
            grid.ColumnHeadersHeight = 38
            grid.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(242, 245, 249)
            grid.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(35, 45, 65)
            grid.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
            grid.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            grid.DefaultCellStyle.Font = New Font("Cairo", 8.5F, FontStyle.Regular)
            grid.DefaultCellStyle.ForeColor = Color.FromArgb(45, 55, 70)
            grid.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(230, 240, 250)
            grid.DefaultCellStyle.SelectionForeColor = Color.FromArgb(35, 45, 65)
            grid.RowTemplate.Height = 30
            grid.Columns.Add("StudentName", "اسم الطالب")
            grid.Columns.Add("GradeName", "الصف")
            grid.Columns.Add("ClassName", "الفصل")
            grid.Columns.Add("PermitNumber", "رقم الإذن")
            grid.Columns.Add("ExitTime", "وقت الخروج")
            grid.Columns.Add("Duration", "المدة خارج المدرسة")
            grid.Columns.Add("Reason", "سبب الخروج")
            grid.Columns("StudentName").FillWeight = 165
            grid.Columns("GradeName").FillWeight = 70
            grid.Columns("ClassName").FillWeight = 70
            grid.Columns("PermitNumber").FillWeight = 100
            grid.Columns("ExitTime").FillWeight = 90
            grid.Columns("Duration").FillWeight = 110
            grid.Columns("Reason").FillWeight = 125

            ' ExitTime is shown on a 12-hour clock with an AM/PM marker. The duration cell is
            ' CurrentAbsenceMinutes formatted by FormatOutsideSchoolDuration; for example, 95
            ' becomes one hour and 35 minutes.
            For Each record As StudentOutsideSchoolRecord In studentsOutside

                grid.Rows.Add(
                    record.StudentName,
                    record.GradeName,
                    record.ClassName,
                    record.PermitNumber,
                    record.ExitTime.ToString("hh:mm tt"),
                    FormatOutsideSchoolDuration(record.CurrentAbsenceMinutes),
                    record.Reason
                )

            Next

            ' Image-only back button with transparent hover and press colors. Closing the dialog
            ' is its only action.
            Dim btnBack As New Button()
            btnBack.Name = "btnBackStudentsOutside"
            btnBack.Text = ""
            btnBack.Size = New Size(40, 40)
            btnBack.Location = New Point(35, 435)
            btnBack.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
            btnBack.BackgroundImage = My.Resources.BackButtonNavy
            btnBack.BackgroundImageLayout = ImageLayout.Zoom
            btnBack.FlatStyle = FlatStyle.Flat
            btnBack.FlatAppearance.BorderSize = 0
            btnBack.FlatAppearance.MouseOverBackColor = Color.Transparent
            btnBack.FlatAppearance.MouseDownBackColor = Color.Transparent
            btnBack.BackColor = Color.Transparent
            btnBack.UseVisualStyleBackColor = False
            btnBack.Cursor = Cursors.Hand
            btnBack.TabStop = False

            AddHandler btnBack.Click, Sub() dialog.Close()

            contentPanel.Controls.Add(lblTitle)
            contentPanel.Controls.Add(lblSubtitle)
            contentPanel.Controls.Add(grid)
            contentPanel.Controls.Add(btnBack)

            ' The button at y 435–475 overlaps the bottom of the grid (y 105–460), so it is
            ' brought to the front to stay drawn and clickable over the grid.
            btnBack.BringToFront()

            ' ShowDialog blocks until the back button closes the dialog. A form shown modally is
            ' not disposed by Close, so it is disposed explicitly here.
            dialog.ShowDialog(Me)

            dialog.Dispose()

        Catch ex As Exception

            AppMsg.Error("تعذر تحميل الطلاب خارج المدرسة:" & vbCrLf & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Splits minutes into whole hours and a remainder and picks one of three phrasings: under an
    ''' hour shows minutes only, whole hours show hours only, and anything else shows both. Negative
    ''' input is clamped to 0 first, so -5 shows as 0 minutes. For example, 135 gives 2 hours and 15
    ''' minutes.
    ''' </summary>
    Private Function FormatOutsideSchoolDuration(totalMinutes As Integer) As String

        totalMinutes = Math.Max(0, totalMinutes)

        Dim hours As Integer = totalMinutes \ 60

        Dim minutes As Integer = totalMinutes Mod 60

        If hours <= 0 Then
            Return minutes.ToString() & " دقيقة"
        End If

        If minutes <= 0 Then
            Return hours.ToString() & " ساعة"
        End If

        Return hours.ToString() & " ساعة و" & minutes.ToString() & " دقيقة"

    End Function

    ''' <summary>
    ''' Fingerprint mode is stopped before the return dialog opens, as with the other header
    ''' dialogs.
    ''' </summary>
    Private Sub btnStudentReturn_Click(sender As Object, e As EventArgs)

        StopFingerprintEntryMode()

        ShowStudentReturnDialog()

    End Sub

    ''' <summary>
    ''' Modal dialog with a search box, a five-line info card and a register button. The search
    ''' closure and the register handler share the local selectedOpenExitPermit. A search sets it
    ''' only when today's open exit permit is found and enables the button, and a successful
    ''' registration resets it to Nothing, so one preview cannot register the same return twice.
    ''' </summary>
    Private Sub ShowStudentReturnDialog()

        Dim dialog As New Form()

        dialog.StartPosition = FormStartPosition.CenterParent
        dialog.Size = New Size(650, 520)
        dialog.MinimumSize = New Size(650, 520)
        dialog.MaximumSize = New Size(650, 520)
        dialog.FormBorderStyle = FormBorderStyle.None
        ' Draws a 1 px frame. The rectangle is one pixel smaller than the client size so its right
        ' and bottom edges fall inside the drawable area.
        AddHandler dialog.Paint, Sub(s, pe)
                                     Dim r As New Rectangle(0, 0, dialog.ClientSize.Width - 1, dialog.ClientSize.Height - 1)
                                     Using p As New Pen(Color.FromArgb(165, 170, 120), 1.0F)
                                         pe.Graphics.DrawRectangle(p, r)
                                     End Using
                                 End Sub

        dialog.MaximizeBox = False
        dialog.MinimizeBox = False
        dialog.ShowInTaskbar = False
        dialog.BackColor = Color.FromArgb(247, 249, 252)
        dialog.Font = New Font("Cairo", 9.0F, FontStyle.Regular)
        dialog.RightToLeft = RightToLeft.No
        dialog.RightToLeftLayout = True

        ' Holds the permit that the register button will close; Nothing whenever no open exit
        ' permit is on display.
        Dim selectedOpenExitPermit As StudentOutsideSchoolRecord = Nothing

        ' Rows are the title (72 px), the search card (68 px), the info card taking the remaining
        ' space, an empty 14 px gap (row 3 is never filled) and the 54 px action row.
        Dim main As New TableLayoutPanel()
        main.Dock = DockStyle.Fill
        main.Padding = New Padding(18)
        main.Margin = New Padding(0)
        main.BackColor = dialog.BackColor
        main.RightToLeft = RightToLeft.No
        main.ColumnCount = 1
        main.RowCount = 5
        main.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 72))
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 68))
        main.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 14))
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 54))

        Dim titleArea As New Panel()
        titleArea.Dock = DockStyle.Fill
        titleArea.Margin = New Padding(0)
        titleArea.BackColor = Color.Transparent
        titleArea.RightToLeft = RightToLeft.No

        Dim lblTitle As New Label()
        lblTitle.Text = "تسجيل رجوع الطالب"
        lblTitle.Font = New Font("Cairo", 16, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(8, 31, 78)
        lblTitle.Dock = DockStyle.Top
        lblTitle.Height = 38
        lblTitle.TextAlign = ContentAlignment.MiddleRight
        lblTitle.RightToLeft = RightToLeft.No

        Dim lblHint As New Label()
        lblHint.Text = "ابحث بالاسم أو رقم الهوية أو رقم الإذن — ويمكن قراءة QR من نفس الحقل"
        lblHint.Font = New Font("Cairo", 8.5F, FontStyle.Regular)
        lblHint.ForeColor = Color.FromArgb(105, 115, 130)
        lblHint.Dock = DockStyle.Bottom
        lblHint.Height = 28
        lblHint.TextAlign = ContentAlignment.MiddleRight
        lblHint.RightToLeft = RightToLeft.No

        titleArea.Controls.Add(lblHint)
        titleArea.Controls.Add(lblTitle)

        Dim searchCard As New Panel()
        searchCard.Dock = DockStyle.Fill
        searchCard.Margin = New Padding(0, 4, 0, 6)
        searchCard.BackColor = Color.White
        searchCard.Padding = New Padding(10)
        searchCard.RightToLeft = RightToLeft.No

        Dim searchLayout As New TableLayoutPanel()
        searchLayout.Dock = DockStyle.Fill
        searchLayout.Margin = New Padding(0)
        searchLayout.Padding = New Padding(0)
        searchLayout.RightToLeft = RightToLeft.No
        searchLayout.ColumnCount = 2
        searchLayout.RowCount = 1
        searchLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        searchLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 105))

        Dim txtReturnStudent As New TextBox()
        txtReturnStudent.Dock = DockStyle.Fill
        txtReturnStudent.Margin = New Padding(0, 2, 8, 2)
        txtReturnStudent.Font = New Font("Cairo", 10, FontStyle.Regular)
        txtReturnStudent.TextAlign = HorizontalAlignment.Right
        txtReturnStudent.RightToLeft = RightToLeft.No
        txtReturnStudent.BorderStyle = BorderStyle.FixedSingle

        ' When the main screen already has a student selected, the box starts with that student's
        ' national ID, and the Shown handler then runs the search at once.
        If _selectedStudent IsNot Nothing AndAlso
           Not String.IsNullOrWhiteSpace(_selectedStudent.NationalID) Then

            txtReturnStudent.Text = _selectedStudent.NationalID.Trim()

        End If

        Dim btnSearchReturn As Button = CreateDialogButton("بحث", Color.FromArgb(24, 119, 242), 100, 38)
        btnSearchReturn.Dock = DockStyle.Fill
        btnSearchReturn.Margin = New Padding(0, 2, 0, 2)

        searchLayout.Controls.Add(txtReturnStudent, 0, 0)
        searchLayout.Controls.Add(btnSearchReturn, 1, 0)

        searchCard.Controls.Add(searchLayout)

        Dim infoCard As New Panel()
        infoCard.Dock = DockStyle.Fill
        infoCard.Margin = New Padding(0, 10, 0, 0)
        infoCard.Padding = New Padding(22, 12, 22, 12)
        infoCard.BackColor = Color.White
        infoCard.BorderStyle = BorderStyle.FixedSingle
        infoCard.RightToLeft = RightToLeft.No

        Dim infoLayout As New TableLayoutPanel()
        infoLayout.Dock = DockStyle.Fill
        infoLayout.Margin = New Padding(0)
        infoLayout.Padding = New Padding(0)
        infoLayout.RightToLeft = RightToLeft.No
        infoLayout.ColumnCount = 2
        infoLayout.RowCount = 6
        infoLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 68))
        infoLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 32))
        infoLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        infoLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        infoLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        infoLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        infoLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        infoLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim lblReturnStudent As New Label()
        lblReturnStudent.Text = "لم يتم اختيار طالب"
        lblReturnStudent.Dock = DockStyle.Fill
        lblReturnStudent.Margin = New Padding(0, 0, 12, 0)
        lblReturnStudent.Font = New Font("Cairo", 12, FontStyle.Bold)
        lblReturnStudent.ForeColor = Color.FromArgb(8, 31, 78)
        lblReturnStudent.TextAlign = ContentAlignment.MiddleRight
        lblReturnStudent.RightToLeft = RightToLeft.No

        Dim lblReturnDetails As New Label()
        lblReturnDetails.Text = "الصف: -   |   الفصل: -"
        lblReturnDetails.Dock = DockStyle.Fill
        lblReturnDetails.Margin = New Padding(0, 0, 12, 0)
        lblReturnDetails.Font = New Font("Cairo", 9, FontStyle.Regular)
        lblReturnDetails.ForeColor = Color.FromArgb(90, 100, 115)
        lblReturnDetails.TextAlign = ContentAlignment.MiddleRight
        lblReturnDetails.RightToLeft = RightToLeft.No

        Dim lblReturnPermit As New Label()
        lblReturnPermit.Text = "-"
        lblReturnPermit.Dock = DockStyle.Fill
        lblReturnPermit.Margin = New Padding(0, 0, 12, 0)
        lblReturnPermit.Font = New Font("Cairo", 9, FontStyle.Bold)
        lblReturnPermit.ForeColor = Color.FromArgb(55, 70, 95)
        lblReturnPermit.TextAlign = ContentAlignment.MiddleRight
        lblReturnPermit.RightToLeft = RightToLeft.No

        Dim lblReturnExitTime As New Label()
        lblReturnExitTime.Text = "-"
        lblReturnExitTime.Dock = DockStyle.Fill
        lblReturnExitTime.Margin = New Padding(0, 0, 12, 0)
        lblReturnExitTime.Font = New Font("Cairo", 9, FontStyle.Bold)
        lblReturnExitTime.ForeColor = Color.FromArgb(55, 70, 95)
        lblReturnExitTime.TextAlign = ContentAlignment.MiddleRight
        lblReturnExitTime.RightToLeft = RightToLeft.No

        Dim lblReturnDuration As New Label()
        lblReturnDuration.Text = "-"
        lblReturnDuration.Dock = DockStyle.Fill
        lblReturnDuration.Margin = New Padding(0, 0, 12, 0)
        lblReturnDuration.Font = New Font("Cairo", 9, FontStyle.Bold)
        lblReturnDuration.ForeColor = Color.FromArgb(190, 95, 25)
        lblReturnDuration.TextAlign = ContentAlignment.MiddleRight
        lblReturnDuration.RightToLeft = RightToLeft.No

        Dim lblReturnResult As New Label()
        lblReturnResult.Text = "ابحث عن الطالب لعرض إذن الخروج"
        lblReturnResult.Dock = DockStyle.Fill
        lblReturnResult.Margin = New Padding(0, 10, 0, 0)
        lblReturnResult.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
        lblReturnResult.ForeColor = Color.FromArgb(95, 105, 120)
        lblReturnResult.BackColor = Color.FromArgb(238, 242, 247)
        lblReturnResult.TextAlign = ContentAlignment.MiddleRight
        lblReturnResult.RightToLeft = RightToLeft.No
        lblReturnResult.Padding = New Padding(10, 0, 10, 0)

        Dim lblStudentCaption As Label = CreateReturnCaptionLabel("الطالب")
        Dim lblDetailsCaption As Label = CreateReturnCaptionLabel("البيانات")
        Dim lblPermitCaption As Label = CreateReturnCaptionLabel("رقم الإذن")
        Dim lblExitCaption As Label = CreateReturnCaptionLabel("وقت الخروج")
        Dim lblDurationCaption As Label = CreateReturnCaptionLabel("مدة الغياب")

        lblStudentCaption.Padding = New Padding(0, 0, 6, 0)
        lblDetailsCaption.Padding = New Padding(0, 0, 6, 0)
        lblPermitCaption.Padding = New Padding(0, 0, 6, 0)
        lblExitCaption.Padding = New Padding(0, 0, 6, 0)
        lblDurationCaption.Padding = New Padding(0, 0, 6, 0)

        infoLayout.Controls.Add(lblReturnStudent, 0, 0)
        infoLayout.Controls.Add(lblStudentCaption, 1, 0)
        infoLayout.Controls.Add(lblReturnDetails, 0, 1)
        infoLayout.Controls.Add(lblDetailsCaption, 1, 1)
        infoLayout.Controls.Add(lblReturnPermit, 0, 2)
        infoLayout.Controls.Add(lblPermitCaption, 1, 2)
        infoLayout.Controls.Add(lblReturnExitTime, 0, 3)
        infoLayout.Controls.Add(lblExitCaption, 1, 3)
        infoLayout.Controls.Add(lblReturnDuration, 0, 4)
        infoLayout.Controls.Add(lblDurationCaption, 1, 4)
        infoLayout.Controls.Add(lblReturnResult, 0, 5)
        infoLayout.SetColumnSpan(lblReturnResult, 2)

        infoCard.Controls.Add(infoLayout)

        Dim actionArea As New Panel()

        actionArea.Dock = DockStyle.Fill

        actionArea.Margin = New Padding(0)

        actionArea.BackColor = Color.Transparent

        ' Starts disabled; only a search that finds an open exit permit enables it. Its initial
        ' Left is computed before layout gives actionArea a real width, so the Resize handler
        ' re-pins it to the right edge once the panel is sized.
        Dim btnRegisterReturn As Button = CreateDialogButton("تسجيل الرجوع", Color.FromArgb(0, 145, 85), 150, 42)
        btnRegisterReturn.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnRegisterReturn.Location = New Point(actionArea.Width - btnRegisterReturn.Width, 5)
        AddHandler actionArea.Resize, Sub() btnRegisterReturn.Left = actionArea.ClientSize.Width - btnRegisterReturn.Width

        btnRegisterReturn.Enabled = False

        Dim btnBack As New Button()
        btnBack.Name = "btnBackStudentReturn"
        btnBack.Text = ""
        btnBack.Size = New Size(40, 40)
        btnBack.Location = New Point(0, 6)
        btnBack.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        btnBack.BackgroundImage = My.Resources.BackButtonNavy
        btnBack.BackgroundImageLayout = ImageLayout.Zoom
        btnBack.FlatStyle = FlatStyle.Flat
        btnBack.FlatAppearance.BorderSize = 0
        btnBack.FlatAppearance.MouseOverBackColor = Color.Transparent
        btnBack.FlatAppearance.MouseDownBackColor = Color.Transparent
        btnBack.BackColor = Color.Transparent
        btnBack.UseVisualStyleBackColor = False
        btnBack.Cursor = Cursors.Hand
        btnBack.TabStop = False
        AddHandler btnBack.Click, Sub() dialog.Close()

        actionArea.Controls.Add(btnRegisterReturn)
        actionArea.Controls.Add(btnBack)

        main.Controls.Add(titleArea, 0, 0)
        main.Controls.Add(searchCard, 0, 1)
        main.Controls.Add(infoCard, 0, 2)
        main.Controls.Add(actionArea, 0, 4)

        Dim borderPanel As New Panel()

        borderPanel.Dock = DockStyle.Fill

        borderPanel.Padding = New Padding(2)

        borderPanel.BackColor = Color.FromArgb(165, 170, 178)

        borderPanel.RightToLeft = RightToLeft.No

        main.Dock = DockStyle.Fill

        borderPanel.Controls.Add(main)

        dialog.Controls.Add(borderPanel)

        ' Resolves the text to one contact and shows one of four states. These are no match (red);
        ' an open exit permit today (ready, button enabled); already returned today, using
        ' GetLastReturn (green); or no confirmed exit today (amber). The button is disabled and
        ' the shared permit cleared at the start, so every early exit leaves nothing registrable.
        Dim findAndPreviewReturn As New System.Action(
            Sub()

                Dim searchText As String = NormalizeReturnSearchText(txtReturnStudent.Text)

                selectedOpenExitPermit = Nothing

                btnRegisterReturn.Enabled = False

                ' NormalizeReturnSearchText returns an empty string for blank or whitespace-only
                ' input, so this catches both cases.
                If searchText = "" Then

                    AppMsg.Warning("أدخل اسم الطالب أو رقم الهوية أو رقم الإذن أو اقرأ QR")

                    txtReturnStudent.Focus()

                    Exit Sub

                End If

                Try

                    ' Returns 0 when no permit or contact matches, and the non-positive test
                    ' treats that as not found.
                    Dim contactId As Integer = FindReturnContactID(searchText)

                    If contactId <= 0 Then

                        lblReturnStudent.Text = "لم يتم العثور على الطالب"

                        lblReturnDetails.Text = "الصف: -   |   الفصل: -"

                        lblReturnPermit.Text = "-"

                        lblReturnExitTime.Text = "-"

                        lblReturnDuration.Text = "-"

                        lblReturnResult.Text = "لا يوجد طالب أو إذن مطابق للبحث"

                        lblReturnResult.ForeColor = Color.FromArgb(190, 55, 55)

                        lblReturnResult.BackColor = Color.FromArgb(255, 235, 235)

                        Exit Sub

                    End If

                    ' Nothing here means the student has no exit permit today that is still
                    ' waiting for a return, according to the returns repository.
                    Dim openExitPermit As StudentOutsideSchoolRecord =
                        _returnsRepository.FindOpenExitPermit(contactId, Date.Today)

                    If openExitPermit Is Nothing Then

                        ' A return already recorded today is shown with its original exit time,
                        ' duration and return time instead of a "no exit" message.
                        Dim lastReturn As StudentPermitReturnRecord = _returnsRepository.GetLastReturn(contactId, Date.Today)

                        If lastReturn IsNot Nothing Then
                            lblReturnStudent.Text = lastReturn.StudentName
                            lblReturnDetails.Text = "الصف: " & lastReturn.GradeName & "   |   الفصل: " & lastReturn.ClassName
                            lblReturnPermit.Text = lastReturn.PermitNumber
                            lblReturnExitTime.Text = lastReturn.ExitTime.ToString("hh:mm tt")
                            lblReturnDuration.Text = FormatReturnDuration(lastReturn.AbsenceMinutes)
                            lblReturnResult.Text = "تم تسجيل رجوع الطالب مسبقًا الساعة " & lastReturn.ReturnTime.ToString("hh:mm tt")
                            lblReturnResult.ForeColor = Color.FromArgb(0, 120, 75)
                            lblReturnResult.BackColor = Color.FromArgb(226, 246, 236)
                        Else
                            ' GetStudentByContactId returns Nothing for inactive contacts, which
                            ' falls back to the generic "no open exit" caption.
                            Dim studentOnly As StudentPermitStudent = GetStudentByContactId(contactId)
                            If studentOnly IsNot Nothing Then
                                lblReturnStudent.Text = studentOnly.StudentName
                                lblReturnDetails.Text = "الصف: " & studentOnly.GradeName & "   |   الفصل: " & studentOnly.ClassName
                            Else
                                lblReturnStudent.Text = "لا يوجد خروج مفتوح"
                                lblReturnDetails.Text = "الصف: -   |   الفصل: -"
                            End If
                            lblReturnPermit.Text = "-"
                            lblReturnExitTime.Text = "-"
                            lblReturnDuration.Text = "-"
                            lblReturnResult.Text = "لا يوجد إذن خروج مؤكد لهذا الطالب اليوم"
                            lblReturnResult.ForeColor = Color.FromArgb(165, 95, 25)
                            lblReturnResult.BackColor = Color.FromArgb(255, 244, 225)
                        End If

                        Exit Sub

                    End If

                    ' Saved for the register handler; this is the only path that leaves it set.
                    selectedOpenExitPermit = openExitPermit

                    lblReturnStudent.Text = openExitPermit.StudentName

                    lblReturnDetails.Text = "الصف: " & openExitPermit.GradeName &
                        "   |   الفصل: " & openExitPermit.ClassName

                    lblReturnPermit.Text = openExitPermit.PermitNumber

                    lblReturnExitTime.Text = openExitPermit.ExitTime.ToString("hh:mm tt")

                    ' Minutes elapsed so far, formatted by FormatReturnDuration; the stored
                    ' duration is shown after registration instead.
                    lblReturnDuration.Text = FormatReturnDuration(openExitPermit.CurrentAbsenceMinutes)

                    lblReturnResult.Text = "الطالب خارج المدرسة — جاهز لتسجيل الرجوع"

                    lblReturnResult.ForeColor = Color.FromArgb(165, 55, 55)

                    lblReturnResult.BackColor = Color.FromArgb(255, 235, 235)

                    btnRegisterReturn.Enabled = True

                Catch ex As Exception

                    ' A lookup failure leaves the button disabled from the start of the search, so
                    ' nothing can be registered from a partial preview.
                    AppMsg.Error("تعذر البحث عن إذن خروج الطالب:" & vbCrLf & ex.Message)

                End Try

            End Sub)

        AddHandler btnSearchReturn.Click, Sub() findAndPreviewReturn()

        ' Enter in the box runs the same search; SuppressKeyPress stops the keystroke from
        ' reaching the text box.
        AddHandler txtReturnStudent.KeyDown,
            Sub(sender, e)

                If e.KeyCode = Keys.Enter Then

                    e.SuppressKeyPress = True

                    e.Handled = True

                    findAndPreviewReturn()

                End If

            End Sub

        ' The button is disabled before the database call so a double click cannot register twice.
        ' On success it stays disabled and the shared permit is cleared; on failure it is
        ' re-enabled so the user can retry.
        AddHandler btnRegisterReturn.Click,
            Sub()

                If selectedOpenExitPermit Is Nothing Then

                    AppMsg.Warning("ابحث عن الطالب أولًا")

                    Exit Sub

                End If

                Try

                    btnRegisterReturn.Enabled = False

                    ' Passes the permit and contact IDs, the current local time, a manual-method
                    ' label, the Windows user name and empty notes. The returned record supplies
                    ' the stored return time and absence minutes shown afterwards.
                    Dim returnedRecord As StudentPermitReturnRecord =
                        _returnsRepository.RegisterReturn(
                            selectedOpenExitPermit.PermitID,
                            selectedOpenExitPermit.ContactID,
                            DateTime.Now,
                            "يدوي",
                            Environment.UserName,
                            ""
                        )

                    lblReturnDuration.Text = FormatReturnDuration(returnedRecord.AbsenceMinutes)

                    lblReturnResult.Text = "تم تسجيل الرجوع بنجاح الساعة " &
                        returnedRecord.ReturnTime.ToString("hh:mm tt")

                    lblReturnResult.ForeColor = Color.FromArgb(0, 120, 75)

                    lblReturnResult.BackColor = Color.FromArgb(226, 246, 236)

                    selectedOpenExitPermit = Nothing

                    AppMsg.Success("تم تسجيل رجوع الطالب بنجاح" & vbCrLf &
                                   returnedRecord.StudentName & vbCrLf &
                                   "وقت الرجوع: " & returnedRecord.ReturnTime.ToString("hh:mm tt") & vbCrLf &
                                   "مدة الغياب: " & FormatReturnDuration(returnedRecord.AbsenceMinutes))

                    ' Refreshes the daily exit status line on the main form, which may belong to
                    ' the student just returned.
                    If _selectedStudent IsNot Nothing Then
                        LoadSelectedStudentDailyExitStatus()
                    End If

                Catch ex As Exception

                    btnRegisterReturn.Enabled = True

                    AppMsg.Error("تعذر تسجيل رجوع الطالب:" & vbCrLf & ex.Message)

                End Try

            End Sub

        ' Focusing the box and selecting all makes the next typed or scanned text replace the
        ' prefilled ID; a prefilled box is searched immediately.
        AddHandler dialog.Shown,
            Sub()

                txtReturnStudent.Focus()

                txtReturnStudent.SelectAll()

                If txtReturnStudent.Text.Trim() <> "" Then

                    findAndPreviewReturn()

                End If

            End Sub

        ' Enter pressed anywhere in the dialog runs the search, not the registration.
        dialog.AcceptButton = btnSearchReturn

        ' The dialog is disposed after it closes, because a form shown with ShowDialog is not
        ' disposed by closing.
        dialog.ShowDialog(Me)

        dialog.Dispose()

    End Sub

    ''' <summary>
    ''' Caption for the right-hand column of the return info card; all five captions share this
    ''' style, and the caller adds right padding afterwards.
    ''' </summary>
    Private Function CreateReturnCaptionLabel(text As String) As Label

        Return New Label() With {
            .Text = text,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Font = New Font("Cairo", 8.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(90, 100, 115),
            .TextAlign = ContentAlignment.MiddleRight,
            .RightToLeft = RightToLeft.Yes
        }

    End Function

    ''' <summary>
    ''' Flat, colored, bold-text button at an explicit size; callers still set Dock or Location
    ''' themselves.
    ''' </summary>
    Private Function CreateDialogButton(text As String,
                                        backColor As Color,
                                        width As Integer,
                                        height As Integer) As Button

        Dim dialogButton As New Button()
        dialogButton.Text = text
        dialogButton.Size = New Size(width, height)
        dialogButton.BackColor = backColor
        dialogButton.ForeColor = Color.White
        dialogButton.FlatStyle = FlatStyle.Flat
        dialogButton.FlatAppearance.BorderSize = 0
        dialogButton.Font = New Font("Cairo", 9, FontStyle.Bold)
        dialogButton.Cursor = Cursors.Hand

        Return dialogButton

    End Function

    ''' <summary>
    ''' Picks the single best contact for the return search in one query that unions two candidate
    ''' sets and sorts by rank. Today's exit permits rank 0–4: permit number exact, national ID
    ''' exact, folded name exact, name starts with, name contains. Active contacts rank 10–13 on the
    ''' same tests without the permit number, so a student with an exit permit today always outranks
    ''' a contact-only match. Returns 0 when nothing matches.
    ''' </summary>
    Private Function FindReturnContactID(searchText As String) As Integer

        Dim cleanSearch As String = NormalizeReturnSearchText(searchText)

        If cleanSearch = "" Then Return 0

        ' The client-folded text is compared with the name folded in SQL below, so exact and LIKE
        ' matches only hit when NormalizeArabicSearchText folds the same letters the same way.
        Dim arabicSearch As String = StudentPermitsRepository.NormalizeArabicSearchText(cleanSearch)

        Using conn As New SqlConnection(ModuleConnection.ConnectionString)

            conn.Open()

            Dim sql As New StringBuilder()

            sql.Append("SELECT TOP 1 ContactID ")
            sql.Append("FROM (")
            sql.Append("SELECT P.ContactID, ")
            sql.Append("CASE ")
            ' In the permit branch a permit-number match ranks first (0), ahead of national ID (1)
            ' and the three folded-name tests (2, 3, and 4 for contains via ELSE).
            sql.Append("WHEN P.PermitNumber=@SearchText THEN 0 ")
            sql.Append("WHEN ISNULL(C.NationalID,N'')=@SearchText THEN 1 ")
            ' Each name comparison treats a NULL name as empty and folds the three hamza forms of
            ' alef to bare alef, alef maqsura to yaa, and taa marbuta to haa before comparing.
            sql.Append("WHEN REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ISNULL(C.FullName,N''),N'أ',N'ا'),N'إ',N'ا'),N'آ',N'ا'),N'ى',N'ي'),N'ة',N'ه')=@ArabicText THEN 2 ")
            sql.Append("WHEN REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ISNULL(C.FullName,N''),N'أ',N'ا'),N'إ',N'ا'),N'آ',N'ا'),N'ى',N'ي'),N'ة',N'ه') LIKE @StartsWith THEN 3 ")
            sql.Append("ELSE 4 END AS SortOrder, ")
            ' SortID is the PermitID, sorted descending below, so when two of today's permits tie
            ' on rank the newest permit's contact wins.
            sql.Append("P.PermitID AS SortID ")
            sql.Append("FROM dbo.StudentPermits P ")
            sql.Append("INNER JOIN dbo.WhatsAppContacts C ")
            sql.Append("ON C.ContactID=P.ContactID ")
            ' Only exit permits dated today by the database server's clock are candidates here.
            ' Whether the permit is still open is decided afterwards by FindOpenExitPermit.
            sql.Append("WHERE P.PermitType=N'خروج' ")
            sql.Append("AND P.PermitDate=CAST(GETDATE() AS DATE) ")
            sql.Append("AND (")
            sql.Append("P.PermitNumber=@SearchText ")
            sql.Append("OR ISNULL(C.NationalID,N'')=@SearchText ")
            sql.Append("OR REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ISNULL(C.FullName,N''),N'أ',N'ا'),N'إ',N'ا'),N'آ',N'ا'),N'ى',N'ي'),N'ة',N'ه')=@ArabicText ")
            sql.Append("OR REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ISNULL(C.FullName,N''),N'أ',N'ا'),N'إ',N'ا'),N'آ',N'ا'),N'ى',N'ي'),N'ة',N'ه') LIKE @StartsWith ")
            sql.Append("OR REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ISNULL(C.FullName,N''),N'أ',N'ا'),N'إ',N'ا'),N'آ',N'ا'),N'ى',N'ي'),N'ة',N'ه') LIKE @Contains")
            sql.Append(") ")
            ' UNION ALL keeps duplicates from both branches; only the sort order matters, because
            ' just the top row is read.
            sql.Append("UNION ALL ")
            sql.Append("SELECT C.ContactID, ")
            sql.Append("CASE ")
            sql.Append("WHEN ISNULL(C.NationalID,N'')=@SearchText THEN 10 ")
            sql.Append("WHEN REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ISNULL(C.FullName,N''),N'أ',N'ا'),N'إ',N'ا'),N'آ',N'ا'),N'ى',N'ي'),N'ة',N'ه')=@ArabicText THEN 11 ")
            sql.Append("WHEN REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ISNULL(C.FullName,N''),N'أ',N'ا'),N'إ',N'ا'),N'آ',N'ا'),N'ى',N'ي'),N'ة',N'ه') LIKE @StartsWith THEN 12 ")
            sql.Append("ELSE 13 END AS SortOrder, ")
            ' Contact-only rows carry SortID 0 and therefore no recency, so among equally ranked
            ' contacts the returned one is whichever SQL Server yields first.
            sql.Append("0 AS SortID ")
            sql.Append("FROM dbo.WhatsAppContacts C ")
            ' A NULL IsActive counts as active. This filter applies only to the contact branch, so
            ' an inactive contact can still be found through one of today's permits in the first
            ' branch.
            sql.Append("WHERE ISNULL(C.IsActive,1)=1 ")
            sql.Append("AND (")
            sql.Append("ISNULL(C.NationalID,N'')=@SearchText ")
            sql.Append("OR REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ISNULL(C.FullName,N''),N'أ',N'ا'),N'إ',N'ا'),N'آ',N'ا'),N'ى',N'ي'),N'ة',N'ه')=@ArabicText ")
            sql.Append("OR REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ISNULL(C.FullName,N''),N'أ',N'ا'),N'إ',N'ا'),N'آ',N'ا'),N'ى',N'ي'),N'ة',N'ه') LIKE @StartsWith ")
            sql.Append("OR REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ISNULL(C.FullName,N''),N'أ',N'ا'),N'إ',N'ا'),N'آ',N'ا'),N'ى',N'ي'),N'ة',N'ه') LIKE @Contains")
            sql.Append(")")
            sql.Append(") X ")
            sql.Append("ORDER BY SortOrder, SortID DESC")

            Using cmd As New SqlCommand(sql.ToString(), conn)

                ' The raw and folded texts are sized at 200 characters, and the LIKE patterns at
                ' 210 to leave room for the added percent signs.
                cmd.Parameters.Add("@SearchText", SqlDbType.NVarChar, 200).Value = cleanSearch

                cmd.Parameters.Add("@ArabicText", SqlDbType.NVarChar, 200).Value = arabicSearch

                cmd.Parameters.Add("@StartsWith", SqlDbType.NVarChar, 210).Value = arabicSearch & "%"

                cmd.Parameters.Add("@Contains", SqlDbType.NVarChar, 210).Value = "%" & arabicSearch & "%"

                ' ExecuteScalar reads the first column of the first row, which is the top-ranked
                ' ContactID after the ORDER BY.
                Dim result As Object = cmd.ExecuteScalar()

                If result Is Nothing OrElse result Is DBNull.Value Then

                    Return 0

                End If

                Return Convert.ToInt32(result)

            End Using

        End Using

    End Function

    ''' <summary>
    ''' Removes CR, LF and tab anywhere in the text, so a multi-line scan collapses to one line,
    ''' then trims. If the text contains a permit number of the form EX-, eight digits, a dash and
    ''' more digits, only that part is returned in upper case; for example, "ref ex-12345678-9 x"
    ''' becomes "EX-12345678-9". Otherwise the cleaned text is returned; blank or whitespace-only
    ''' input gives an empty string.
    ''' </summary>
    Private Function NormalizeReturnSearchText(value As String) As String

        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If

        Dim cleanValue As String = value _
            .Replace(ChrW(13), "") _
            .Replace(ChrW(10), "") _
            .Replace(ChrW(9), "") _
            .Trim()

        Try

            ' The match is case-insensitive and may appear anywhere in the text. If the regex
            ' throws, the cleaned text is used as it is.
            Dim match As Match = Regex.Match(cleanValue, "EX-\d{8}-\d+", RegexOptions.IgnoreCase)

            If match.Success Then

                Return match.Value.ToUpperInvariant()

            End If

        Catch
        End Try

        Return cleanValue

    End Function

    ''' <summary>
    ''' Uses the same rules as FormatOutsideSchoolDuration: clamp at 0, then minutes only under an
    ''' hour, hours only on a whole hour, otherwise both. For example, 60 gives one hour and 61
    ''' gives 1 hour and 1 minute.
    ''' </summary>
    Private Function FormatReturnDuration(totalMinutes As Integer) As String

        totalMinutes = Math.Max(0, totalMinutes)

        Dim hours As Integer = totalMinutes \ 60

        Dim minutes As Integer = totalMinutes Mod 60

        If hours <= 0 Then
            Return minutes.ToString() & " دقيقة"
        End If

        If minutes <= 0 Then
            Return hours.ToString() & " ساعة"
        End If

        Return hours.ToString() & " ساعة و" & minutes.ToString() & " دقيقة"

    End Function

#Region "دخول المتأخرين تلقائيًا بالبصمة"

    ''' <summary>
    ''' Builds the panel shown while fingerprint mode runs: a title, a fixed instruction, then three
    ''' labels stored in fields (student, details, result) that SetFingerprintEntryMessage rewrites
    ''' after each scan, and a stop button in the bottom row.
    ''' </summary>
    Private Function BuildFingerprintEntryPanel() As Panel

        Dim panel As New Panel()

        panel.Dock = DockStyle.Fill

        panel.Margin = New Padding(4)

        panel.Padding = New Padding(22)

        panel.BackColor = Color.White

        Dim layout As New TableLayoutPanel()

        layout.Dock = DockStyle.Fill

        layout.ColumnCount = 1

        layout.RowCount = 6

        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        ' Row heights are title 58, instruction 105, student 55 and details 55; the result label
        ' takes the remaining space and the button row gets 52 px.
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))

        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 105))

        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 55))

        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 55))

        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))

        lblFingerprintEntryTitle = New Label()

        lblFingerprintEntryTitle.Dock = DockStyle.Fill

        lblFingerprintEntryTitle.Text = "إذن دخول المتأخرين بالبصمة"

        lblFingerprintEntryTitle.Font = New Font("Cairo", 18, FontStyle.Bold)

        lblFingerprintEntryTitle.ForeColor = Color.FromArgb(8, 31, 78)

        lblFingerprintEntryTitle.TextAlign = ContentAlignment.MiddleCenter

        Dim lblInstruction As New Label()

        lblInstruction.Dock = DockStyle.Fill

        lblInstruction.Text = "ضع إصبع الطالب على قارئ USB"

        lblInstruction.Font = New Font("Cairo", 24, FontStyle.Bold)

        lblInstruction.ForeColor = Color.FromArgb(0, 137, 123)

        lblInstruction.TextAlign = ContentAlignment.MiddleCenter

        lblFingerprintEntryStudent = New Label()

        lblFingerprintEntryStudent.Dock = DockStyle.Fill

        lblFingerprintEntryStudent.Text = "في انتظار بصمة الطالب..."

        lblFingerprintEntryStudent.Font = New Font("Cairo", 14, FontStyle.Bold)

        lblFingerprintEntryStudent.ForeColor = Color.FromArgb(60, 70, 90)

        lblFingerprintEntryStudent.TextAlign = ContentAlignment.MiddleCenter

        lblFingerprintEntryDetails = New Label()

        lblFingerprintEntryDetails.Dock = DockStyle.Fill

        lblFingerprintEntryDetails.Text = ""

        lblFingerprintEntryDetails.Font = New Font("Cairo", 10, FontStyle.Regular)

        lblFingerprintEntryDetails.ForeColor = Color.FromArgb(95, 105, 120)

        lblFingerprintEntryDetails.TextAlign = ContentAlignment.MiddleCenter

        lblFingerprintEntryResult = New Label()

        lblFingerprintEntryResult.Dock = DockStyle.Fill

        lblFingerprintEntryResult.Text = "جاري تجهيز قارئ البصمة..."

        lblFingerprintEntryResult.Font = New Font("Cairo", 13, FontStyle.Bold)

        lblFingerprintEntryResult.ForeColor = Color.FromArgb(245, 124, 0)

        lblFingerprintEntryResult.TextAlign = ContentAlignment.TopCenter

        btnStopFingerprintEntry = CreateButton(
            "إيقاف وضع البصمة",
            Color.FromArgb(125, 135, 150),
            180
        )

        ' With no docking and no anchors, the table cell centers the button at its own 180×38 size
        ' instead of stretching it.
        btnStopFingerprintEntry.Dock = DockStyle.None

        btnStopFingerprintEntry.Anchor = AnchorStyles.None

        btnStopFingerprintEntry.Height = 38

        ' Stopping also reapplies manual entry mode, which restores the mode caption that
        ' StartFingerprintEntryMode replaced and resets the form.
        AddHandler btnStopFingerprintEntry.Click, Sub()
                                                      StopFingerprintEntryMode()
                                                      ApplyPermitMode("دخول")
                                                  End Sub

        layout.Controls.Add(lblFingerprintEntryTitle, 0, 0)

        layout.Controls.Add(lblInstruction, 0, 1)

        layout.Controls.Add(lblFingerprintEntryStudent, 0, 2)

        layout.Controls.Add(lblFingerprintEntryDetails, 0, 3)

        layout.Controls.Add(lblFingerprintEntryResult, 0, 4)

        layout.Controls.Add(btnStopFingerprintEntry, 0, 5)

        panel.Controls.Add(layout)

        Return panel

    End Function

    Private Sub btnFingerprintEntry_Click(sender As Object, e As EventArgs)

        StartFingerprintEntryMode()

    End Sub

    ''' <summary>
    ''' Returns at once if the mode is already on. A usable receipt printer is required because
    ''' every accepted scan prints without further input. ApplyPermitMode runs while the flag is
    ''' still False, so it resets the form and styles the fingerprint button inactive before the
    ''' button is restyled active and the panel shown. The reader is opened last; any failure stops
    ''' the mode again, releasing whatever was opened, and reports the error.
    ''' </summary>
    Private Sub StartFingerprintEntryMode()

        If fingerprintEntryEnabled Then Return

        ' A disabled combo means LoadInstalledReceiptPrinters found no printers or failed to list
        ' them, and the combo then holds only a placeholder item.
        If cmbReceiptPrinter Is Nothing OrElse
           Not cmbReceiptPrinter.Enabled OrElse
           cmbReceiptPrinter.SelectedItem Is Nothing OrElse
           String.IsNullOrWhiteSpace(cmbReceiptPrinter.SelectedItem.ToString()) Then

            AppMsg.Warning("اختر طابعة الإيصال أولًا، ثم شغّل وضع الدخول بالبصمة.")

            Return

        End If

        ApplyPermitMode("دخول")

        fingerprintEntryEnabled = True

        fingerprintEntryBusy = False

        pnlFingerprintEntry.Visible = True

        pnlFingerprintEntry.BringToFront()

        ApplyModeButtonStyle(
            btnFingerprintEntry,
            True,
            Color.FromArgb(0, 137, 123)
        )

        lblMode.Text = "دخول المتأخرين تلقائيًا بالبصمة"

        ' The waiting and connecting text is shown before OpenFingerprintReader, which can take a
        ' moment.
        SetFingerprintEntryMessage(
            "في انتظار بصمة الطالب...",
            "",
            "جاري الاتصال بقارئ ZK9500...",
            Color.FromArgb(245, 124, 0)
        )

        Try

            OpenFingerprintReader()

            SetFingerprintEntryMessage(
                "في انتظار بصمة الطالب...",
                "",
                "القارئ جاهز — ضع إصبع الطالب على القارئ",
                Color.FromArgb(0, 145, 85)
            )

            lblStatus.ForeColor = Color.FromArgb(0, 145, 85)

            lblStatus.Text = "وضع إذن الدخول التلقائي بالبصمة يعمل الآن."

        Catch ex As Exception

            ' StopFingerprintEntryMode frees whatever OpenFingerprintReader had opened before it
            ' threw and hides the panel again.
            StopFingerprintEntryMode()

            AppMsg.Error("تعذر تشغيل قارئ ZK9500:" & vbCrLf & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Clears both flags, releases the reader and SDK, cancels any pending reset so it cannot
    ''' restart capture, hides the panel and restyles the button. Each step checks for missing
    ''' objects, so it also works when the mode was never started, as happens on F2, F3, the header
    ''' buttons and FormClosed.
    ''' </summary>
    Private Sub StopFingerprintEntryMode()

        fingerprintEntryEnabled = False

        fingerprintEntryBusy = False

        CloseFingerprintReader()

        If fingerprintEntryResetTimer IsNot Nothing Then

            fingerprintEntryResetTimer.Stop()

            fingerprintEntryResetTimer.Dispose()

            fingerprintEntryResetTimer = Nothing

        End If

        If pnlFingerprintEntry IsNot Nothing Then
            pnlFingerprintEntry.Visible = False
        End If

        If btnFingerprintEntry IsNot Nothing Then

            ApplyModeButtonStyle(btnFingerprintEntry, False, Color.FromArgb(0, 137, 123))

        End If

    End Sub

    ''' <summary>
    ''' Loads the SDK assembly from the first file FindZk9500ManagedSdkFile finds. It then calls
    ''' Init, GetDeviceCount, OpenDevice on device index 0 and DBInit in that order, throwing with a
    ''' message at the first failed step. Only after the image size is known are the buffers sized
    ''' and the 160 ms capture timer started, so a tick never sees half-built state.
    ''' </summary>
    Private Sub OpenFingerprintReader()

        ' Closing first drops handles and the SDK left from an earlier open, so repeated starts do
        ' not leak device or matching handles.
        CloseFingerprintReader()

        Dim sdkFile As String = FindZk9500ManagedSdkFile()

        If sdkFile = "" Then

            Throw New FileNotFoundException(
                "لم يتم العثور على libzkfpcsharp.dll." & vbCrLf &
                "انسخ ملفات ZKFinger SDK بجانب ملف تشغيل DRAVOVO.")

        End If

        ' Assembly.LoadFrom loads by file path; the assembly stays loaded for the process even
        ' after the fields are cleared.
        zkSdkAssembly = Assembly.LoadFrom(sdkFile)

        ' GetType is called with throwOnError True and a case-sensitive name, so a wrong or
        ' missing type raises an exception here instead of returning Nothing.
        zkSdkType = zkSdkAssembly.GetType("libzkfpcsharp.zkfp2", True, False)

        ' Init must return 0; any other value is reported with its numeric code.
        Dim initResult As Integer = Convert.ToInt32(InvokeZkSdk("Init", New Object() {}))

        If initResult <> 0 Then

            Throw New InvalidOperationException(
                "فشلت تهيئة مكتبة ZKFinger. رمز الخطأ: " & initResult.ToString())

        End If

        Dim deviceCount As Integer = Convert.ToInt32(InvokeZkSdk("GetDeviceCount", New Object() {}))

        If deviceCount <= 0 Then

            Throw New InvalidOperationException("لم يتم العثور على قارئ ZK9500 متصل بالكمبيوتر.")

        End If

        ' Index 0 opens the first attached reader only; a zero handle means the open failed.
        zkDeviceHandle = CType(InvokeZkSdk("OpenDevice", New Object() {0}), IntPtr)

        If zkDeviceHandle = IntPtr.Zero Then

            Throw New InvalidOperationException("تعذر فتح قارئ ZK9500.")

        End If

        ' DBInit creates the matching context that every DBMatch call in FindStudentByFingerprint
        ' needs.
        zkDbHandle = CType(InvokeZkSdk("DBInit", New Object() {}), IntPtr)

        If zkDbHandle = IntPtr.Zero Then

            Throw New InvalidOperationException("تعذر تهيئة محرك مطابقة البصمات.")

        End If

        LoadZk9500ImageDimensions()

        If zkImageWidth <= 0 OrElse
           zkImageHeight <= 0 Then

            Throw New InvalidOperationException("تعذر قراءة أبعاد صورة البصمة من القارئ.")

        End If

        ' One byte per pixel. For example, a 300×400 image needs a 120000-byte capture buffer.
        zkCaptureBuffer = New Byte(zkImageWidth * zkImageHeight - 1) {}

        ' Fixed 2048-byte template buffer; AcquireFingerprint reports the real template length
        ' through its last argument.
        zkTemplateBuffer = New Byte(2047) {}

        ' A Windows Forms timer, so Tick runs on the UI thread and the capture handler can update
        ' labels directly.
        zkCaptureTimer = New Timer()

        zkCaptureTimer.Interval = 160

        AddHandler zkCaptureTimer.Tick, AddressOf FingerprintCaptureTimer_Tick

        zkCaptureTimer.Start()

    End Sub

    ''' <summary>
    ''' Polls the reader once per tick. Ticks are ignored while the mode is off, a scan is already
    ''' being handled, or the device is closed. An accepted capture sets busy and stops the timer
    ''' before matching, so no second capture starts while the database search and printing run;
    ''' ScheduleFingerprintEntryReset later clears busy and restarts the timer.
    ''' </summary>
    Private Sub FingerprintCaptureTimer_Tick(sender As Object, e As EventArgs)

        If Not fingerprintEntryEnabled OrElse
           fingerprintEntryBusy OrElse
           zkDeviceHandle = IntPtr.Zero Then

            Return

        End If

        Try

            ' Starts at the full buffer length; the SDK overwrites this slot with the actual
            ' template size.
            Dim templateSize As Integer = zkTemplateBuffer.Length

            ' Reflection copies ByRef results back into this array rather than into the local
            ' variables, which is why the size is read back from sdkArgs(3) after the call.
            Dim sdkArgs() As Object = {
                zkDeviceHandle,
                zkCaptureBuffer,
                zkTemplateBuffer,
                templateSize
            }

            Dim captureResult As Integer = Convert.ToInt32(InvokeZkSdk("AcquireFingerprint", sdkArgs))

            templateSize = Convert.ToInt32(sdkArgs(3))

            ' A non-zero result (no finger, or a failed read) or a size outside the buffer means
            ' there is nothing usable this tick, and polling simply continues.
            If captureResult <> 0 OrElse
               templateSize <= 0 OrElse
               templateSize > zkTemplateBuffer.Length Then

                Return

            End If

            ' Debounce against the previous accepted capture. For example, accepted at 08:00:01.0
            ' and captured again at 08:00:02.5 is only 1.5 s apart, so it is ignored while the
            ' timer keeps running.
            If DateTime.Now.Subtract(fingerprintEntryLastCaptureAt).TotalSeconds < 2.5 Then

                Return

            End If

            fingerprintEntryLastCaptureAt = DateTime.Now

            fingerprintEntryBusy = True

            zkCaptureTimer.Stop()

            ' Copies exactly templateSize bytes, so matching sees only this capture's template and
            ' not leftover bytes from a longer earlier one.
            Dim templateData As Byte() = New Byte(templateSize - 1) {}

            Array.Copy(zkTemplateBuffer, templateData, templateSize)

            ProcessCapturedFingerprint(templateData)

        Catch ex As Exception
            ' Capture pauses while the error is shown; the reset scheduled below resumes it.
            fingerprintEntryBusy = True
            zkCaptureTimer?.Stop()
            ' سبب؟ لإظهار الخطأ الحقيقي بدل الرسالة العامة التي كانت تخفي تفاصيل المشكلة
            Dim detailedError As Exception = ex
            If TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing Then
                detailedError = ex.InnerException
            End If

            ' The message combines the unwrapped exception's type name, its message (or a
            ' placeholder when empty) and its full ToString text with the stack trace.
            Dim errorText As String =
                "نوع الخطأ: " & detailedError.GetType().FullName & vbCrLf &
                vbCrLf &
                "الرسالة: " & If(String.IsNullOrWhiteSpace(detailedError.Message), "لا توجد رسالة", detailedError.Message) & vbCrLf &
                vbCrLf &
                "التفاصيل الكاملة:" & vbCrLf &
                detailedError.ToString()

            ' The same file in the startup folder is overwritten on each error. A failed write is
            ' ignored so the message box still appears.
            Try
                IO.File.WriteAllText(
                    IO.Path.Combine(Application.StartupPath, "DRAVOVO_Fingerprint_Error.txt"),
                    errorText,
                    System.Text.Encoding.UTF8
                )
            Catch
            End Try

            ' RightAlign with RtlReading lays the message box out for right-to-left Arabic text.
            MessageBox.Show(
                errorText,
                "خطأ معالجة البصمة",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error,
                MessageBoxDefaultButton.Button1,
                MessageBoxOptions.RightAlign Or MessageBoxOptions.RtlReading
            )

            SetFingerprintEntryMessage(
                "تعذر معالجة البصمة",
                "",
                "حدث خطأ أثناء المطابقة. راجع رسالة الخطأ.",
                Color.FromArgb(190, 55, 55)
            )

            ' The longest pause: capture stays off for 8 s after an error before the reset timer
            ' resumes it.
            ScheduleFingerprintEntryReset(8000)
        End Try

    End Sub

    ''' <summary>
    ''' Turns a matched scan into a printed entry permit. Every outcome ends with
    ''' ScheduleFingerprintEntryReset, the only thing that resumes capture: no match waits 2.8 s, no
    ''' periods or a duplicate 3.2 s, success 3.5 s, and a save or print failure 4 s.
    ''' </summary>
    Private Sub ProcessCapturedFingerprint(capturedTemplate As Byte())

        ' Receives the top score from FindStudentByFingerprint, even when that score is below the
        ' threshold.
        Dim bestScore As Integer = 0

        Dim bestMatchedStudent As StudentPermitStudent = FindStudentByFingerprint(capturedTemplate, bestScore)

        If bestMatchedStudent Is Nothing Then

            SetFingerprintEntryMessage(
                "لم يتم التعرف على البصمة",
                "",
                "راجع وكيل المدرسة أو سجّل بصمة الطالب أولًا.",
                Color.FromArgb(190, 55, 55)
            )

            ScheduleFingerprintEntryReset(2800)

            Return

        End If

        ' The period whose time span covers the current time of day, as decided by
        ' GetCurrentPeriod.
        Dim currentPeriod As SchoolPeriodInfo = _repository.GetCurrentPeriod(DateTime.Now.TimeOfDay)

        If currentPeriod Is Nothing Then

            ' Outside every period span, the first loaded period is used instead, so a permit is
            ' still issued whenever any period exists.
            Dim periods As List(Of SchoolPeriodInfo) = _repository.LoadPeriods()

            If periods IsNot Nothing AndAlso periods.Count > 0 Then

                currentPeriod = periods.Item(0)

            End If

        End If

        If currentPeriod Is Nothing Then

            SetFingerprintEntryMessage(
                bestMatchedStudent.StudentName,
                "الصف: " & bestMatchedStudent.GradeName & "   |   الفصل: " & bestMatchedStudent.ClassName,
                "لا توجد أوقات حصص مسجلة، لذلك لم يصدر الإذن.",
                Color.FromArgb(190, 55, 55)
            )

            ScheduleFingerprintEntryReset(3200)

            Return

        End If

        ' Refuses a second entry permit within the last DuplicatePermitMinutes, so a student
        ' scanning twice in a row gets one ticket.
        If HasRecentAutomaticPermit(bestMatchedStudent.ContactID, DuplicatePermitMinutes) Then

            SetFingerprintEntryMessage(
                bestMatchedStudent.StudentName,
                "الصف: " & bestMatchedStudent.GradeName & "   |   الفصل: " & bestMatchedStudent.ClassName,
                "سبق إصدار إذن دخول لهذا الطالب خلال آخر " & DuplicatePermitMinutes.ToString() & " دقائق.",
                Color.FromArgb(245, 124, 0)
            )

            ScheduleFingerprintEntryReset(3200)

            Return

        End If

        ' The printer name is read from the combo at this moment; the check in
        ' StartFingerprintEntryMode happened only once, when the mode started.
        Dim selectedPrinterName As String = cmbReceiptPrinter.SelectedItem.ToString().Trim()

        ' Automatic permits use a fixed late-arrival reason, empty guardian fields, an issuer
        ' label naming the reader and a note marking them as automatic.
        Dim permitRecord As New StudentPermitRecord() With {
            .ContactID = bestMatchedStudent.ContactID,
            .StudentName = bestMatchedStudent.StudentName,
            .GradeName = bestMatchedStudent.GradeName,
            .ClassName = bestMatchedStudent.ClassName,
            .PermitType = "دخول",
            .PermitDate = Date.Today,
            .PermitTime = DateTime.Now,
            .PeriodNumber = currentPeriod.PeriodNumber,
            .PeriodName = currentPeriod.PeriodName,
            .Reason = "حضور متأخر",
            .GuardianName = "",
            .GuardianRelation = "",
            .GuardianMobile = "",
            .IssuedBy = "قارئ USB ZK9500",
            .Notes = "إذن دخول تلقائي بالبصمة",
            .SchoolName = _repository.GetSchoolName()
        }

        Try

            ' SavePermit returns the record with PermitID and PermitNumber filled in; the success
            ' message and MarkPermitPrinted use these.
            permitRecord = _repository.SavePermit(permitRecord)

            ' For an entry permit this returns immediately without touching the database.
            PreparePermitForExitGate(permitRecord)

            ' Printing comes before MarkPermitPrinted, so a printer failure leaves the permit
            ' saved but not marked printed, and the catch below reports it.
            _printer.PrintPermit(permitRecord, selectedPrinterName)

            _repository.MarkPermitPrinted(permitRecord.PermitID)

            LoadTodayPermits()

            SetFingerprintEntryMessage(
                bestMatchedStudent.StudentName,
                "الصف: " & bestMatchedStudent.GradeName &
                "   |   الفصل: " & bestMatchedStudent.ClassName &
                "   |   " & currentPeriod.PeriodName,
                "تم إصدار وطباعة إذن الدخول بنجاح — رقم الإذن: " & permitRecord.PermitNumber,
                Color.FromArgb(0, 145, 85)
            )

            lblStatus.ForeColor = Color.FromArgb(0, 145, 85)

            lblStatus.Text = "تم إصدار إذن دخول تلقائي للطالب: " & bestMatchedStudent.StudentName

            ScheduleFingerprintEntryReset(3500)

        Catch ex As Exception

            SetFingerprintEntryMessage(
                bestMatchedStudent.StudentName,
                "الصف: " & bestMatchedStudent.GradeName & "   |   الفصل: " & bestMatchedStudent.ClassName,
                "تعذر حفظ أو طباعة الإذن: " & ex.Message,
                Color.FromArgb(190, 55, 55)
            )

            ScheduleFingerprintEntryReset(4000)

        End Try

    End Sub

    ''' <summary>
    ''' Reads every active template of every active contact and scores each against the capture with
    ''' the SDK's DBMatch, keeping the highest. Only a strictly higher score replaces the current
    ''' best, so on a tie the first row read wins. For example, scores of 120, 195 and 190 pick the
    ''' 195 row; a top score of 170 returns Nothing. Needs zkDbHandle from OpenFingerprintReader.
    ''' </summary>
    Private Function FindStudentByFingerprint(
            capturedTemplate As Byte(),
            ByRef bestScore As Integer
        ) As StudentPermitStudent

        bestScore = 0

        Dim bestStudent As StudentPermitStudent = Nothing

        ' An empty capture cannot match anything, so it returns before opening a connection.
        If capturedTemplate Is Nothing OrElse
           capturedTemplate.Length = 0 Then

            Return Nothing

        End If

        Using conn As New SqlConnection(ModuleConnection.ConnectionString)
            conn.Open()

            Dim sql As String =
                "SELECT " &
                "SF.ContactID, " &
                "SF.TemplateData, " &
                "ISNULL(C.NationalID,N'') AS NationalID, " &
                "ISNULL(C.FullName,N'') AS StudentName, " &
                "ISNULL(C.GradeName,N'') AS GradeName, " &
                "ISNULL(C.ClassName,N'') AS ClassName " &
                "FROM dbo.StudentFingerprints SF " &
                "INNER JOIN dbo.WhatsAppContacts C " &
                "ON C.ContactID = SF.ContactID " &
                "WHERE ISNULL(SF.IsActive,1) = 1 " &
                "AND ISNULL(C.IsActive,1) = 1 " &
                "AND SF.TemplateData IS NOT NULL"

            Using cmd As New SqlCommand(sql, conn)
                ' Allows up to 60 s for the query, since it returns every template for an
                ' in-memory scan.
                cmd.CommandTimeout = 60

                Using reader As SqlDataReader = cmd.ExecuteReader()

                    While reader.Read()

                        If reader("TemplateData") Is DBNull.Value Then
                            Continue While
                        End If

                        Dim storedTemplate As Byte() = DirectCast(reader("TemplateData"), Byte())

                        ' Both storage formats are accepted: Base64 text held as bytes, or raw
                        ' template bytes.
                        Dim storedFingerprintData As Byte() = DecodeStoredFingerprintTemplate(storedTemplate)

                        If storedFingerprintData Is Nothing OrElse
                           storedFingerprintData.Length = 0 Then

                            Continue While
                        End If

                        Dim matchScore As Integer = 0

                        ' Higher DBMatch scores mean closer matches, as the comparison and
                        ' threshold below assume.
                        Try
                            matchScore = Convert.ToInt32(
                                InvokeZkSdk(
                                    "DBMatch",
                                    New Object() {zkDbHandle, capturedTemplate, storedFingerprintData}
                                )
                            )
                        Catch
                            ' سبب؟ بصمة واحدة فاسدة في قاعدة البيانات لا يجب أن توقف مطابقة باقي الطلاب
                            Continue While
                        End Try

                        ' Starting bestScore at 0 means a row must score above 0 to become a
                        ' candidate at all.
                        If matchScore > bestScore Then

                            bestScore = matchScore

                            bestStudent = New StudentPermitStudent() With {
                                .ContactID = Convert.ToInt32(reader("ContactID")),
                                .NationalID = Convert.ToString(reader("NationalID")),
                                .StudentName = Convert.ToString(reader("StudentName")),
                                .GradeName = Convert.ToString(reader("GradeName")),
                                .ClassName = Convert.ToString(reader("ClassName"))
                            }

                        End If

                    End While

                End Using

            End Using

        End Using

        If bestStudent Is Nothing Then
            Return Nothing
        End If

        ' سبب؟ درجة MINEX الأولية ليست محكًا مناسبًا للحضور التلقائي، فنشترط حدًا أعلى
        If bestScore < FingerprintMatchMinimumScore Then
            Return Nothing
        End If

        Return bestStudent

    End Function

    ''' <summary>
    ''' Reads the stored bytes as UTF-8 text and decodes them as Base64; if that throws, the
    ''' original bytes are returned unchanged. Null or empty input gives Nothing, which the caller
    ''' skips. Text that trims to empty also falls through to the raw bytes.
    ''' </summary>
    Private Function DecodeStoredFingerprintTemplate(storedBytes As Byte()) As Byte()

        If storedBytes Is Nothing OrElse storedBytes.Length = 0 Then
            Return Nothing
        End If

        Try
            ' سبب؟ النسخة الجديدة تحفظ MINEX كنص Base64 لأن الحفظ المباشر في NVARCHAR(MAX) كان يبطئ العرض
            Dim encodedText As String = System.Text.Encoding.UTF8.GetString(storedBytes).Trim()

            If encodedText <> "" Then
                Return Convert.FromBase64String(encodedText)
            End If
        Catch
            ' سبب؟ بعض النسخ القديمة قد تكون محفوظة كبايتات MINEX كما هي
        End Try

        Return storedBytes

    End Function

    ''' <summary>
    ''' Scores two templates with DBMatch against the open matching handle. It returns 0 when no
    ''' matching handle is open or the SDK call throws.
    ''' </summary>
    Private Function MatchFingerprintTemplates(
            firstTemplate As Byte(),
            secondTemplate As Byte()
        ) As Integer

        If zkDbHandle = IntPtr.Zero Then
            Return 0
        End If

        Try

            Return Convert.ToInt32(
                InvokeZkSdk(
                    "DBMatch",
                    New Object() {zkDbHandle, firstTemplate, secondTemplate}
                )
            )

        Catch
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Loads one active contact by ID, including the phone number as ParentMobile. Missing or
    ''' inactive contacts give Nothing; a NULL IsActive counts as active.
    ''' </summary>
    Private Function GetStudentByContactId(contactId As Integer) As StudentPermitStudent

        Using conn As New SqlConnection(ModuleConnection.ConnectionString)

            conn.Open()

            Dim sql As String =
                "SELECT TOP 1 " &
                "C.ContactID, " &
                "ISNULL(C.NationalID,N'') NationalID, " &
                "ISNULL(C.FullName,N'') StudentName, " &
                "ISNULL(C.GradeName,N'') GradeName, " &
                "ISNULL(C.ClassName,N'') ClassName, " &
                "ISNULL(C.PhoneNumber,N'') ParentMobile " &
                "FROM dbo.WhatsAppContacts C " &
                "WHERE C.ContactID=@ContactID " &
                "AND ISNULL(C.IsActive,1)=1"

            Using cmd As New SqlCommand(sql, conn)

                cmd.Parameters.Add("@ContactID", SqlDbType.Int).Value = contactId

                Using reader As SqlDataReader = cmd.ExecuteReader()

                    If reader.Read() Then

                        Return New StudentPermitStudent() With {
                            .ContactID = Convert.ToInt32(reader("ContactID")),
                            .NationalID = Convert.ToString(reader("NationalID")),
                            .StudentName = Convert.ToString(reader("StudentName")),
                            .GradeName = Convert.ToString(reader("GradeName")),
                            .ClassName = Convert.ToString(reader("ClassName")),
                            .ParentMobile = Convert.ToString(reader("ParentMobile"))
                        }

                    End If

                End Using

            End Using

        End Using

        Return Nothing

    End Function

    ''' <summary>
    ''' Counts entry permits for the contact whose PermitTime falls at or after the server's current
    ''' time minus the window. Every entry permit counts, manual ones included, because nothing
    ''' filters on the issuer. For example, with a 10-minute window at 08:30, any entry permit from
    ''' 08:20 on blocks a new one. The window is clamped to at least 1 minute.
    ''' </summary>
    Private Function HasRecentAutomaticPermit(
            contactId As Integer,
            minutesValue As Integer
        ) As Boolean

        Using conn As New SqlConnection(ModuleConnection.ConnectionString)

            conn.Open()

            Dim sql As String =
                "SELECT COUNT(1) " &
                "FROM dbo.StudentPermits " &
                "WHERE ContactID=@ContactID " &
                "AND PermitType=N'دخول' " &
                "AND PermitTime>=DATEADD(MINUTE,-@Minutes,GETDATE())"

            Using cmd As New SqlCommand(sql, conn)

                cmd.Parameters.Add("@ContactID", SqlDbType.Int).Value = contactId

                cmd.Parameters.Add("@Minutes", SqlDbType.Int).Value = Math.Max(1, minutesValue)

                Dim count As Integer = Convert.ToInt32(cmd.ExecuteScalar())

                Return count > 0

            End Using

        End Using

    End Function

    ''' <summary>
    ''' Keeps a single pending reset: a new call disposes the previous timer, so only the latest
    ''' delay counts. Delays under 1000 ms are raised to 1000. If the mode was stopped in between,
    ''' StopFingerprintEntryMode has already disposed the timer, so it never fires.
    ''' </summary>
    Private Sub ScheduleFingerprintEntryReset(delayMilliseconds As Integer)

        If fingerprintEntryResetTimer IsNot Nothing Then

            fingerprintEntryResetTimer.Stop()

            fingerprintEntryResetTimer.Dispose()

        End If

        fingerprintEntryResetTimer = New Timer()

        fingerprintEntryResetTimer.Interval = Math.Max(1000, delayMilliseconds)

        ' Fires once and disposes itself. Only if fingerprint mode is still on does it restore the
        ' waiting message, clear busy and restart polling, and polling restarts only while both
        ' the timer and the device handle still exist.
        AddHandler fingerprintEntryResetTimer.Tick,
            Sub()

                fingerprintEntryResetTimer.Stop()

                fingerprintEntryResetTimer.Dispose()

                fingerprintEntryResetTimer = Nothing

                If fingerprintEntryEnabled Then

                    SetFingerprintEntryMessage(
                        "في انتظار بصمة الطالب...",
                        "",
                        "القارئ جاهز — ضع إصبع الطالب على القارئ",
                        Color.FromArgb(0, 145, 85)
                    )

                    fingerprintEntryBusy = False

                    If zkCaptureTimer IsNot Nothing AndAlso
                       zkDeviceHandle <> IntPtr.Zero Then

                        zkCaptureTimer.Start()

                    End If

                End If

            End Sub

        fingerprintEntryResetTimer.Start()

    End Sub

    ''' <summary>
    ''' Each label is null-checked, so this can run before BuildFingerprintEntryPanel has assigned
    ''' the labels; the color applies only to the result line.
    ''' </summary>
    Private Sub SetFingerprintEntryMessage(
            studentText As String,
            detailsText As String,
            resultText As String,
            resultColor As Color
        )

        If lblFingerprintEntryStudent IsNot Nothing Then

            lblFingerprintEntryStudent.Text = studentText

        End If

        If lblFingerprintEntryDetails IsNot Nothing Then

            lblFingerprintEntryDetails.Text = detailsText

        End If

        If lblFingerprintEntryResult IsNot Nothing Then

            lblFingerprintEntryResult.Text = resultText

            lblFingerprintEntryResult.ForeColor = resultColor

        End If

    End Sub

    ''' <summary>
    ''' Checks three fixed locations under the startup folder in order and returns the first one
    ''' that exists. An empty string means none was found, which OpenFingerprintReader turns into a
    ''' FileNotFoundException.
    ''' </summary>
    Private Function FindZk9500ManagedSdkFile() As String

        Dim possibleFiles() As String = {
            IO.Path.Combine(Application.StartupPath, "libzkfpcsharp.dll"),
            IO.Path.Combine(Application.StartupPath, "C#", "lib", "libzkfpcsharp.dll"),
            IO.Path.Combine(Application.StartupPath, "ZKFinger", "libzkfpcsharp.dll")
        }

        For Each filePath As String In possibleFiles

            If IO.File.Exists(filePath) Then
                Return filePath
            End If

        Next

        Return ""

    End Function

    ''' <summary>
    ''' Queries two 4-byte device parameters through GetParameters: code 1 fills the buffer read as
    ''' width and code 2 the one read as height. Each is decoded as an Int32 in the machine's byte
    ''' order. Both start at 0, so if the calls leave the buffers unchanged the caller's size check
    ''' fails the open.
    ''' </summary>
    Private Sub LoadZk9500ImageDimensions()

        zkImageWidth = 0
        zkImageHeight = 0

        Dim widthBuffer(3) As Byte
        Dim heightBuffer(3) As Byte

        Dim paramSize As Integer = 4

        Dim widthArgs() As Object = {
            zkDeviceHandle,
            1,
            widthBuffer,
            paramSize
        }

        InvokeZkSdk("GetParameters", widthArgs)

        paramSize = 4

        Dim heightArgs() As Object = {
            zkDeviceHandle,
            2,
            heightBuffer,
            paramSize
        }

        InvokeZkSdk("GetParameters", heightArgs)

        ' BitConverter reads the first four bytes of each buffer; the byte order follows the
        ' machine's endianness.
        zkImageWidth = BitConverter.ToInt32(widthBuffer, 0)
        zkImageHeight = BitConverter.ToInt32(heightBuffer, 0)

    End Sub

    ''' <summary>
    ''' Reflection bridge to the static zkfp2 type. It picks the first public static method with an
    ''' exactly matching name and the same parameter count as the arguments, then invokes it with
    ''' the array, so ByRef results come back in that array. An SDK exception is rethrown as its
    ''' inner exception; no matching method raises MissingMethodException, and an unloaded SDK
    ''' raises InvalidOperationException.
    ''' </summary>
    Private Function InvokeZkSdk(
            methodName As String,
            arguments As Object()
        ) As Object

        If zkSdkType Is Nothing Then

            Throw New InvalidOperationException("لم تتم تهيئة مكتبة ZKFinger.")

        End If

        For Each sdkMethod As MethodInfo In zkSdkType.GetMethods(BindingFlags.Public Or BindingFlags.Static)

            ' Overloads are told apart only by parameter count, so for two overloads with equal
            ' counts, the first one GetMethods lists is the one called.
            If String.Equals(sdkMethod.Name, methodName, StringComparison.Ordinal) AndAlso
               sdkMethod.GetParameters().Length = arguments.Length Then

                Try

                    Return sdkMethod.Invoke(Nothing, arguments)

                Catch ex As TargetInvocationException

                    If ex.InnerException IsNot Nothing Then

                        Throw ex.InnerException

                    End If

                    Throw

                End Try

            End If

        Next

        Throw New MissingMethodException(
            "لم يتم العثور على الدالة " &
            methodName &
            " في مكتبة ZKFinger.")

    End Function

    ''' <summary>
    ''' Releases in reverse order of opening: the capture timer first so no tick touches handles
    ''' being freed, then DBFree, CloseDevice and Terminate, each in its own Try so one failure does
    ''' not skip the rest. All fields are then cleared, so a second call does nothing and
    ''' OpenFingerprintReader starts fresh.
    ''' </summary>
    Private Sub CloseFingerprintReader()

        If zkCaptureTimer IsNot Nothing Then

            zkCaptureTimer.Stop()

            ' Detaching the handler keeps a disposed timer from still referencing this form's tick
            ' method.
            RemoveHandler zkCaptureTimer.Tick, AddressOf FingerprintCaptureTimer_Tick

            zkCaptureTimer.Dispose()

            zkCaptureTimer = Nothing

        End If

        If zkDbHandle <> IntPtr.Zero Then

            Try
                InvokeZkSdk("DBFree", New Object() {zkDbHandle})
            Catch
            End Try

            zkDbHandle = IntPtr.Zero

        End If

        If zkDeviceHandle <> IntPtr.Zero Then

            Try
                InvokeZkSdk("CloseDevice", New Object() {zkDeviceHandle})
            Catch
            End Try

            zkDeviceHandle = IntPtr.Zero

        End If

        ' Terminate goes through InvokeZkSdk, which throws while zkSdkType is Nothing, so it is
        ' only attempted when the SDK was loaded.
        If zkSdkType IsNot Nothing Then

            Try
                InvokeZkSdk("Terminate", New Object() {})
            Catch
            End Try

        End If

        zkSdkType = Nothing

        zkSdkAssembly = Nothing

        zkImageWidth = 0

        zkImageHeight = 0

        zkCaptureBuffer = Nothing

        zkTemplateBuffer = Nothing

    End Sub

    ''' <summary>
    ''' Releases the reader and SDK when the form closes; voice search was already stopped in
    ''' FormClosing.
    ''' </summary>
    Private Sub FrmStudentPermits_FormClosed(sender As Object, e As FormClosedEventArgs)

        StopFingerprintEntryMode()

    End Sub

#End Region

    ''' <summary>
    ''' Three columns: an empty stretching column, a 600 px search box and a 120 px caption. The
    ''' search box sits inside a 1 px padded dark panel that acts as its border, with the voice
    ''' button docked right inside the same panel.
    ''' </summary>
    Private Function BuildSearchCard() As Control

        Dim card As Panel = CreateCard()
        card.Padding = New Padding(8, 7, 8, 7)

        Dim layout As New TableLayoutPanel()

        layout.Dock = DockStyle.Fill

        layout.Margin = New Padding(0)

        layout.RightToLeft = RightToLeft.No

        layout.ColumnCount = 3

        layout.RowCount = 1

        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 600))

        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))

        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim searchBorder As New Panel()

        searchBorder.Dock = DockStyle.Fill

        searchBorder.Margin = New Padding(3, 3, 3, 3)

        searchBorder.Padding = New Padding(1)

        searchBorder.BackColor = Color.FromArgb(85, 95, 110)

        ' AutoSize is off so a single-line box can keep a fixed 30 px height; it is positioned by
        ' the Resize handler instead of docking.
        txtSearch = New TextBox()

        txtSearch.AutoSize = False

        txtSearch.Multiline = False

        txtSearch.AcceptsReturn = False

        txtSearch.AcceptsTab = False

        txtSearch.BorderStyle = BorderStyle.None

        txtSearch.BackColor = Color.White

        txtSearch.Font = New Font("Cairo", 10, FontStyle.Regular)

        txtSearch.TextAlign = HorizontalAlignment.Center

        txtSearch.RightToLeft = RightToLeft.Yes

        txtSearch.Height = 30

        ' Centers the box vertically and leaves 44 px on the right for the 40 px voice button. For
        ' example, a 598×44 client area gives a width of 554 and a top of (44−30)/2 = 7. The width
        ' never drops below 10 and the top never below 1.
        AddHandler searchBorder.Resize,
            Sub()

                Dim textWidth As Integer = Math.Max(10, searchBorder.ClientSize.Width - 44)

                Dim verticalPosition As Integer =
                    Math.Max(1, CInt((searchBorder.ClientSize.Height - txtSearch.Height) / 2.0))

                txtSearch.SetBounds(1, verticalPosition, textWidth, txtSearch.Height)

            End Sub

        ' Each text change converts the keyboard layout and reloads the student grid from the
        ' database.
        AddHandler txtSearch.TextChanged, AddressOf txtSearch_TextChanged

        AddHandler txtSearch.KeyDown, AddressOf txtSearch_KeyDown

        searchBorder.Controls.Add(txtSearch)

        btnVoiceSearch = New Button()

        btnVoiceSearch.Name = "btnVoiceSearch"

        btnVoiceSearch.Text = ""

        ' The text stays empty; PaintVoiceSearchIcon draws a microphone over the button instead.
        btnVoiceSearch.Font = New Font("Segoe UI Emoji", 12, FontStyle.Regular)

        btnVoiceSearch.Size = New Size(40, 34)

        btnVoiceSearch.Dock = DockStyle.Right

        btnVoiceSearch.FlatStyle = FlatStyle.Flat

        btnVoiceSearch.FlatAppearance.BorderSize = 0

        btnVoiceSearch.BackColor = Color.FromArgb(235, 249, 242)

        btnVoiceSearch.ForeColor = Color.FromArgb(0, 122, 105)

        btnVoiceSearch.Cursor = Cursors.Hand

        btnVoiceSearch.TabStop = False

        btnVoiceSearch.AccessibleName = "البحث الصوتي عن الطالب"

        Dim voiceToolTip As New ToolTip()

        voiceToolTip.AutoPopDelay = 7000

        voiceToolTip.InitialDelay = 350

        voiceToolTip.SetToolTip(
            btnVoiceSearch,
            "البحث بالصوت: انطق اسم الطالب بدل الكتابة"
        )

        AddHandler btnVoiceSearch.Paint, AddressOf PaintVoiceSearchIcon

        AddHandler btnVoiceSearch.Click, AddressOf btnVoiceSearch_Click

        searchBorder.Controls.Add(btnVoiceSearch)

        ' Brings the voice button to the front of the panel's z-order so it draws above the text
        ' box.
        btnVoiceSearch.BringToFront()

        Dim lblHint As New Label()

        lblHint.Text = "البحث الذكي"

        lblHint.Dock = DockStyle.Fill

        lblHint.Margin = New Padding(4, 0, 4, 0)

        lblHint.Font = New Font("Cairo", 8.5F, FontStyle.Bold)

        lblHint.ForeColor = Color.FromArgb(8, 31, 78)

        lblHint.TextAlign = ContentAlignment.MiddleRight

        layout.Controls.Add(searchBorder, 1, 0)

        layout.Controls.Add(lblHint, 2, 0)

        card.Controls.Add(layout)

        Return card

    End Function

    ''' <summary>
    ''' Splits the main row 62/38 between the student grid and the permit form card.
    ''' </summary>
    Private Function BuildMainArea() As Control

        Dim mainLayout As New TableLayoutPanel()

        mainLayout.Dock = DockStyle.Fill

        mainLayout.Margin = New Padding(0, 3, 0, 3)

        mainLayout.RightToLeft = RightToLeft.No

        mainLayout.ColumnCount = 2

        mainLayout.RowCount = 1

        mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 62))

        mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 38))

        mainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        dgvStudents = New DataGridView()

        ConfigureGrid(dgvStudents)

        dgvStudents.BorderStyle = BorderStyle.FixedSingle

        dgvStudents.Margin = New Padding(0)

        ' Hidden ContactID column read by HandleEnterAction and SelectCurrentStudent. LoadStudents
        ' adds values in exactly this column order: ID, name, grade, class, national ID.
        dgvStudents.Columns.Add("ContactID", "الرقم")

        dgvStudents.Columns("ContactID").Visible = False

        dgvStudents.Columns.Add("StudentName", "اسم الطالب")

        dgvStudents.Columns.Add("GradeName", "الصف")

        dgvStudents.Columns.Add("ClassName", "الفصل")

        dgvStudents.Columns.Add("NationalID", "رقم الهوية")

        dgvStudents.Columns("StudentName").FillWeight = 220

        dgvStudents.Columns("GradeName").FillWeight = 85

        dgvStudents.Columns("ClassName").FillWeight = 70

        dgvStudents.Columns("NationalID").FillWeight = 100

        AddHandler dgvStudents.CellDoubleClick, AddressOf dgvStudents_CellDoubleClick

        AddHandler dgvStudents.KeyDown, AddressOf dgvStudents_KeyDown

        ' Row heights are recomputed on resize so about ten rows fill the visible grid.
        AddHandler dgvStudents.Resize, Sub() FitGridRows(dgvStudents, 10)

        Dim studentsCard As Panel = CreateCard()

        studentsCard.Padding = New Padding(6, 6, 6, 8)

        studentsCard.Controls.Add(dgvStudents)

        mainLayout.Controls.Add(studentsCard, 0, 0)

        mainLayout.Controls.Add(BuildPermitCard(), 1, 0)

        Return mainLayout

    End Function

    ''' <summary>
    ''' Builds the permit form as a 12-row, two-column table (field in the 72% column, caption in
    ''' the 28% column) above a fixed 42 px button row. SetPermitFieldVisibility hides fields by
    ''' setting rows 4–10 to zero height, so the row order created here and the row indexes passed
    ''' to AddField must stay in step with it.
    ''' </summary>
    Private Function BuildPermitCard() As Control

        Dim card As Panel = CreateCard()

        card.Padding = New Padding(10, 7, 10, 7)

        Dim layout As New TableLayoutPanel()

        layout.Dock = DockStyle.Fill

        layout.Margin = New Padding(0)

        layout.RightToLeft = RightToLeft.No

        layout.ColumnCount = 1

        layout.RowCount = 2

        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))

        permitFormLayout = New TableLayoutPanel()

        permitFormLayout.Dock = DockStyle.Fill

        permitFormLayout.Margin = New Padding(0)

        permitFormLayout.Padding = New Padding(0)

        permitFormLayout.RightToLeft = RightToLeft.No

        permitFormLayout.AutoScroll = False

        permitFormLayout.ColumnCount = 2

        permitFormLayout.RowCount = 12

        permitFormLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 72))
        permitFormLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 28))

        ' Rows 0–2 hold the student name (34 px), the grade and class (26 px) and the daily exit
        ' status (40 px).
        permitFormLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))

        permitFormLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))

        permitFormLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))

        ' Rows 3–8 are 30 px each and hold the reason, period, receiver name, relation, receiver
        ' mobile and printer.
        For rowIndex As Integer = 3 To 8

            permitFormLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))

        Next

        ' Row 9 holds the ticket phrase choice and row 10 the phrase text (37 px); row 11 stays at
        ' zero height.
        permitFormLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))

        permitFormLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 37))

        permitFormLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 0))

        lblStudent = New Label()

        lblStudent.Text = "لم يتم اختيار طالب"

        lblStudent.Font = New Font("Cairo", 10, FontStyle.Bold)

        lblStudent.ForeColor = Color.FromArgb(8, 31, 78)

        lblStudent.TextAlign = ContentAlignment.MiddleRight

        lblStudentDetails = New Label()

        lblStudentDetails.Text = "الصف: -   |   الفصل: -"

        lblStudentDetails.ForeColor = Color.FromArgb(95, 105, 120)

        lblStudentDetails.TextAlign = ContentAlignment.MiddleRight

        lblDailyExitStatus = New Label()

        lblDailyExitStatus.Text = "لم يتم اختيار طالب"

        lblDailyExitStatus.Font = New Font("Cairo", 8.5F, FontStyle.Bold)

        lblDailyExitStatus.ForeColor = Color.FromArgb(95, 105, 120)

        lblDailyExitStatus.BackColor = Color.FromArgb(242, 245, 249)

        lblDailyExitStatus.TextAlign = ContentAlignment.MiddleRight

        lblDailyExitStatus.Padding = New Padding(6, 0, 6, 0)

        ' Long status texts that include a permit number are cut with an ellipsis instead of
        ' wrapping.
        lblDailyExitStatus.AutoEllipsis = True

        cmbReason = CreateCombo()

        cmbPeriod = CreateCombo()

        txtGuardianName = CreateTextBox()

        cmbGuardianRelation = CreateCombo()

        cmbGuardianRelation.Items.AddRange(
            New Object() {
                "الأب",
                "الأم",
                "الأخ",
                "الأخت",
                "الجد",
                "العم",
                "الخال",
                "أخرى"
            }
        )

        txtGuardianMobile = CreateTextBox()

        ' Notes are never shown, but SaveAndPrintCurrentPermit still reads their trimmed text into
        ' the record, so saved notes are empty.
        txtNotes = CreateTextBox()

        txtNotes.Visible = False

        txtNotes.Text = ""

        cmbReceiptPrinter = CreateCombo()

        cmbReceiptPrinter.Name = "cmbReceiptPrinter"

        AddHandler cmbReceiptPrinter.SelectedIndexChanged, AddressOf cmbReceiptPrinter_SelectedIndexChanged

        AddField(permitFormLayout, lblStudent, "الطالب", 0)

        AddField(permitFormLayout, lblStudentDetails, "البيانات", 1)

        AddField(permitFormLayout, lblDailyExitStatus, "حالة اليوم", 2)

        AddField(permitFormLayout, cmbReason, "سبب الإذن", 3)

        ' AddField returns the caption label; kept captions are hidden together with their fields
        ' when the mode changes.
        lblPeriodField = AddField(permitFormLayout, cmbPeriod, "الحصة", 4)

        lblGuardianNameField = AddField(permitFormLayout, txtGuardianName, "اسم المستلم", 5)
        lblGuardianRelationField = AddField(permitFormLayout, cmbGuardianRelation, "صلة القرابة", 6)
        lblGuardianMobileField = AddField(permitFormLayout, txtGuardianMobile, "جوال المستلم", 7)

        ' The printer caption is top-aligned with 7 px top padding rather than centered like the
        ' others.
        lblPrinterField = AddField(permitFormLayout, cmbReceiptPrinter, "طابعة الإيصال", 8)
        lblPrinterField.TextAlign = ContentAlignment.TopRight
        lblPrinterField.Padding = New Padding(0, 7, 0, 0)
        lblPrinterField.Margin = New Padding(4, 0, 4, 0)

        ' The list has 18 entries: index 0 means no phrase, 1–16 are fixed phrases and 17 is the
        ' custom entry. TicketMessageChoiceChanged and TicketMessageTextChanged both rely on these
        ' positions.
        cmbTicketMessage = CreateCombo()
        cmbTicketMessage.DropDownStyle = ComboBoxStyle.DropDownList
        cmbTicketMessage.Items.AddRange(New Object() {
            "بدون عبارة — الشعار الافتراضي",
            "بداية العام — جد واجتهد",
            "رمضان — تقبل الله صيامكم وقيامكم",
            "الحج — حج مبرور وسعي مشكور",
            "اليوم الوطني — دام عزك يا وطن",
            "يوم التأسيس — يوم بدينا",
            "الاختبارات — بالجد والاجتهاد يتحقق النجاح",
            "الدفاع عن الوطن — الوطن عقيدة وكرامة",
            "الدفاع عن الوطن — شرف وواجب",
            "بأيدينا نبني وبعزيمتنا نحمي",
            "وطن لا نحميه",
            "عزيمة أبطالنا في الميدان",
            "أبطالنا يصنعون الأمان",
            "دعاء للمرابطين",
            "تحية لجنود الوطن",
            "عيون ساهرة تحمي الوطن",
            "دعاء لأمن الوطن",
            "عبارة مخصصة"
        })

        txtTicketMessage = CreateTextBox()
        txtTicketMessage.Name = "txtTicketMessage"
        ' Custom phrases are capped at 320 characters.
        txtTicketMessage.MaxLength = 320
        txtTicketMessage.Dock = DockStyle.Fill
        txtTicketMessage.Margin = New Padding(2, 3, 3, 3)
        txtTicketMessage.Font = New Font("Cairo", 8, FontStyle.Regular)
        txtTicketMessage.RightToLeft = RightToLeft.Yes
        txtTicketMessage.TextAlign = HorizontalAlignment.Right
        txtTicketMessage.BorderStyle = BorderStyle.FixedSingle
        txtTicketMessage.BackColor = Color.FromArgb(250, 252, 255)

        lblTicketMessageChoice = AddField(permitFormLayout, cmbTicketMessage, "عبارة التذكرة", 9)

        Dim ticketMessageRow As New TableLayoutPanel()
        ticketMessageRow.Dock = DockStyle.Fill
        ticketMessageRow.Margin = New Padding(0)
        ticketMessageRow.Padding = New Padding(0)
        ticketMessageRow.RightToLeft = RightToLeft.No
        ticketMessageRow.ColumnCount = 2
        ticketMessageRow.RowCount = 1
        ticketMessageRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' The 73 px column holds the 70 px save button plus its margin.
        ticketMessageRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 73))
        ticketMessageRow.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        btnSaveTicketMessage = CreateButton("اعتماد", Color.FromArgb(0, 122, 105), 70)
        btnSaveTicketMessage.Dock = DockStyle.Fill
        btnSaveTicketMessage.Margin = New Padding(2, 3, 0, 3)
        btnSaveTicketMessage.Font = New Font("Cairo", 7.5F, FontStyle.Bold)

        ticketMessageRow.Controls.Add(txtTicketMessage, 0, 0)
        ticketMessageRow.Controls.Add(btnSaveTicketMessage, 1, 0)

        lblTicketMessageText = AddField(permitFormLayout, ticketMessageRow, "نص العبارة", 10)

        AddHandler btnSaveTicketMessage.Click, AddressOf SaveTicketMessage_Click
        AddHandler txtTicketMessage.TextChanged, AddressOf TicketMessageTextChanged
        AddHandler cmbTicketMessage.SelectedIndexChanged, AddressOf TicketMessageChoiceChanged

        ' Selecting index 0 runs TicketMessageChoiceChanged, which empties the text;
        ' LoadSavedTicketMessage replaces it during Load.
        cmbTicketMessage.SelectedIndex = 0

        Dim buttonsPanel As New FlowLayoutPanel()

        buttonsPanel.Dock = DockStyle.Fill

        buttonsPanel.Margin = New Padding(0)

        buttonsPanel.RightToLeft = RightToLeft.No

        ' FlowDirection RightToLeft places Save and Print at the right edge with Clear to its
        ' left.
        buttonsPanel.FlowDirection = FlowDirection.RightToLeft

        buttonsPanel.WrapContents = False

        buttonsPanel.Padding = New Padding(0, 4, 0, 0)

        btnSavePrint = CreateButton("حفظ وطباعة", Color.FromArgb(8, 31, 78), 165)

        btnClear = CreateButton("مسح", Color.FromArgb(125, 135, 150), 100)

        btnSavePrint.Height = 36

        btnClear.Height = 36

        AddHandler btnSavePrint.Click, AddressOf btnSavePrint_Click

        AddHandler btnClear.Click, Sub() ClearCurrentPermit()

        buttonsPanel.Controls.Add(btnSavePrint)

        buttonsPanel.Controls.Add(btnClear)

        layout.Controls.Add(permitFormLayout, 0, 0)

        layout.Controls.Add(buttonsPanel, 0, 1)

        card.Controls.Add(layout)

        Return card

    End Function

    ''' <summary>
    ''' Any edit to the phrase text not made by code switches the list to the custom entry, index
    ''' 17. The guard flag is raised around that switch so TicketMessageChoiceChanged returns early
    ''' and does not overwrite what was typed.
    ''' </summary>
    Private Sub TicketMessageTextChanged(sender As Object, e As EventArgs)
        If _updatingTicketMessageChoice OrElse cmbTicketMessage Is Nothing Then
            Return
        End If

        If cmbTicketMessage.SelectedIndex <> 17 Then
            _updatingTicketMessageChoice = True
            Try
                cmbTicketMessage.SelectedIndex = 17
            Finally
                _updatingTicketMessageChoice = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes the preset phrase for the chosen index: index 0 clears the text and index 17 has no
    ''' case, so a custom phrase is kept. The flag is raised while writing so
    ''' TicketMessageTextChanged does not flip the choice back to custom.
    ''' </summary>
    Private Sub TicketMessageChoiceChanged(sender As Object, e As EventArgs)
        If cmbTicketMessage Is Nothing OrElse txtTicketMessage Is Nothing OrElse cmbTicketMessage.SelectedIndex < 0 OrElse _updatingTicketMessageChoice Then
            Return
        End If

        _updatingTicketMessageChoice = True
        Try
            Select Case cmbTicketMessage.SelectedIndex
                Case 0
                    txtTicketMessage.Text = ""
                Case 1
                    txtTicketMessage.Text = "بداية العام الدراسي.. جد واجتهد واصنع نجاحك"
                Case 2
                    txtTicketMessage.Text = "رمضان مبارك.. تقبل الله صيامكم وقيامكم"
                Case 3
                    txtTicketMessage.Text = "حج مبرور وسعي مشكور وذنب مغفور"
                Case 4
                    txtTicketMessage.Text = "دام عزك يا وطن.. اليوم الوطني السعودي"
                Case 5
                    txtTicketMessage.Text = "يوم التأسيس.. يوم بدينا، عز وفخر وامتداد"
                Case 6
                    txtTicketMessage.Text = "بالجد والاجتهاد يتحقق النجاح.. وفقكم الله"
                Case 7
                    txtTicketMessage.Text = "بالغو بالدفاع عن وطنكم فالوطن عقيدة وكرامة وعزة لا تساوم ولا تسمحوا لحاقد أو خائن أن ينال من أمنكم أو يشكك في ولائكم فالأوطان لا تحيا إلا بأبنائها"
                Case 8
                    txtTicketMessage.Text = "الدفاع عن الوطن شرف، وحمايته واجب، وولاؤنا له عهد لا ينقطع."
                Case 9
                    txtTicketMessage.Text = "بأيدينا نبني، وبعزيمتنا نحمي، ودام عزك يا وطن."
                Case 10
                    txtTicketMessage.Text = "وطن لا نحميه.. لا نستحق العيش فيه."
                Case 11
                    txtTicketMessage.Text = "عزيمة أبطالنا في الميدان.. فخر لنا في كل زمان ومكان."
                Case 12
                    txtTicketMessage.Text = "بأيدي أبطالنا يُصنع الأمان، وبعطائنا يستمر البناء."
                Case 13
                    txtTicketMessage.Text = "اللهم احفظ أبطالنا المرابطين، وسدد رميهم، وانصرهم نصراً مؤزراً."
                Case 14
                    txtTicketMessage.Text = "تحية إجلال وفخر لكل يدٍ تحرس ثغور هذا الوطن العظيم."
                Case 15
                    txtTicketMessage.Text = "عيون ساهرة تحمي الوطن، وقلوب تنبض بالوفاء.. اللهم احفظ جنودنا."
                Case 16
                    txtTicketMessage.Text = "حفظ الله بلادنا من كل مكروه، وأدام عليها نعمة الأمن والأمان"
            End Select
        Finally
            _updatingTicketMessageChoice = False
        End Try
    End Sub

    ''' <summary>
    ''' An empty stored phrase selects index 0; any other stored text is shown as the custom entry,
    ''' even when it equals a preset phrase. The flag mutes both handlers so neither undoes the
    ''' other's change.
    ''' </summary>
    Private Sub LoadSavedTicketMessage()
        If cmbTicketMessage Is Nothing OrElse txtTicketMessage Is Nothing Then
            Return
        End If

        Dim savedMessage As String = PermitTicketMessageStore.LoadMessage()
        _updatingTicketMessageChoice = True
        Try
            If savedMessage = "" Then
                cmbTicketMessage.SelectedIndex = 0
                txtTicketMessage.Text = ""
            Else
                cmbTicketMessage.SelectedIndex = 17
                txtTicketMessage.Text = savedMessage
            End If
        Finally
            _updatingTicketMessageChoice = False
        End Try
    End Sub

    ''' <summary>
    ''' Stores the trimmed phrase, where an empty string means the default logo. The button is
    ''' disabled during the save and re-enabled in Finally whether the save succeeds or fails.
    ''' </summary>
    Private Sub SaveTicketMessage_Click(sender As Object, e As EventArgs)
        Dim message As String = If(txtTicketMessage Is Nothing, "", txtTicketMessage.Text.Trim())
        Try
            If btnSaveTicketMessage IsNot Nothing Then
                btnSaveTicketMessage.Enabled = False
            End If

            PermitTicketMessageStore.SaveMessage(message)
            AppMsg.Success(If(message = "",
                         "تم اعتماد الشعار الافتراضي للتذكرة.",
                         "تم حفظ عبارة التذكرة للمدرسة، وستظهر في أذونات الدخول."))
        Catch ex As Exception
            AppMsg.Error("تعذر حفظ عبارة التذكرة: " & ex.Message)
        Finally
            If btnSaveTicketMessage IsNot Nothing Then
                btnSaveTicketMessage.Enabled = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Today's permits card: a 24 px title over a read-only grid whose columns come from data
    ''' binding in LoadTodayPermits.
    ''' </summary>
    Private Function BuildTodayArea() As Control

        Dim card As Panel = CreateCard()

        card.Padding = New Padding(6, 4, 6, 7)

        Dim layout As New TableLayoutPanel()

        layout.Dock = DockStyle.Fill

        layout.Margin = New Padding(0)

        layout.ColumnCount = 1

        layout.RowCount = 2

        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))

        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim lblTitle As New Label()

        lblTitle.Text = "أذونات اليوم"

        lblTitle.Dock = DockStyle.Fill

        lblTitle.Margin = New Padding(0)

        lblTitle.Font = New Font("Cairo", 8.5F, FontStyle.Bold)

        lblTitle.ForeColor = Color.FromArgb(8, 31, 78)

        lblTitle.TextAlign = ContentAlignment.MiddleRight

        dgvToday = New DataGridView()

        ConfigureGrid(dgvToday)

        dgvToday.ReadOnly = True

        dgvToday.BorderStyle = BorderStyle.FixedSingle

        dgvToday.Margin = New Padding(0)

        ' Row heights are recomputed on resize so about five rows fill the grid.
        AddHandler dgvToday.Resize, Sub() FitGridRows(dgvToday, 5)

        layout.Controls.Add(lblTitle, 0, 0)

        layout.Controls.Add(dgvToday, 0, 1)

        card.Controls.Add(layout)

        Return card

    End Function

    ''' <summary>
    ''' Ensures both repositories' tables before any query, then fills the periods, the saved ticket
    ''' phrase, the printers, the first ten students and today's permits. Any exception stops the
    ''' remaining steps and shows one error, leaving the later lists empty.
    ''' </summary>
    Private Sub FrmStudentPermits_Load(sender As Object, e As EventArgs)

        Try

            _repository.EnsureTables()
            _returnsRepository.EnsureTable()

            LoadPeriods()
            ' Runs after BuildPermitCard's SelectedIndex = 0, so the stored phrase replaces the
            ' empty default.
            LoadSavedTicketMessage()

            LoadInstalledReceiptPrinters()

            LoadStudents("")
            LoadTodayPermits()

            lblStatus.Text = "اكتب اسم الطالب، ثم اضغط Enter للاختيار، واضغط Enter مرة ثانية للحفظ والطباعة."

            txtSearch.Focus()

        Catch ex As Exception

            AppMsg.Error("تعذر فتح شاشة أذونات الطلاب:" & vbCrLf & ex.Message)

        End Try

    End Sub

#End Region

#Region "تنسيق شاشة الإذن"

    ''' <summary>
    ''' Switches the form between the two permit types: stores the type, restyles the header
    ''' buttons, refills the reason list with that type's four reasons and selects the first, shows
    ''' the matching fields, and clears the current student. The fingerprint button is only restyled
    ''' inactive when fingerprint mode is off, so StartFingerprintEntryMode can call this first and
    ''' then mark the button active.
    ''' </summary>
    Private Sub ApplyPermitMode(permitType As String)

        _permitType = permitType

        ' Only the exact entry value counts as entry; any other string is treated as exit.
        Dim isEntry As Boolean = permitType = "دخول"

        lblMode.Text = If(isEntry, "إذن دخول للفصل", "إذن خروج للطالب")

        ApplyModeButtonStyle(btnEntry, isEntry, Color.FromArgb(245, 124, 0))

        ApplyModeButtonStyle(btnExit, Not isEntry, Color.FromArgb(190, 55, 55))

        If Not fingerprintEntryEnabled AndAlso btnFingerprintEntry IsNot Nothing Then

            ApplyModeButtonStyle(btnFingerprintEntry, False, Color.FromArgb(0, 137, 123))

        End If

        cmbReason.Items.Clear()

        If isEntry Then

            cmbReason.Items.AddRange(
                New Object() {
                    "حضور متأخر",
                    "مراجعة الإدارة",
                    "عودة من العيادة",
                    "سبب آخر"
                }
            )

        Else

            cmbReason.Items.AddRange(
                New Object() {
                    "حضور ولي الأمر",
                    "موعد طبي",
                    "ظرف عائلي",
                    "سبب آخر"
                }
            )

        End If

        If cmbReason.Items.Count > 0 Then
            cmbReason.SelectedIndex = 0
        End If

        SetPermitFieldVisibility(isEntry)

        ' Changing mode always drops the selected student and the receiver fields, so a
        ' half-filled permit never carries over to the other type.
        ClearCurrentPermit()

    End Sub

    ''' <summary>
    ''' Collapses unused rows by setting their height to zero and hiding both field and caption.
    ''' Entry shows the period row (4) and the ticket rows (9–10); exit shows the three receiver
    ''' rows (5–7). The printer row (8) is visible in both modes, and PerformLayout applies the new
    ''' heights at once.
    ''' </summary>
    Private Sub SetPermitFieldVisibility(isEntry As Boolean)

        ' Returns if the permit card has not been built yet.
        If permitFormLayout Is Nothing Then
            Return
        End If

        ' سبب؟ الحصة حقل إضافي في الدخول فقط، ويجب إخفاؤها أثناء الخروج
        cmbPeriod.Visible = isEntry
        lblPeriodField.Visible = isEntry
        permitFormLayout.RowStyles(4).Height = If(isEntry, 30, 0)

        ' سبب؟ بيانات المستلم حقول إضافية في الخروج فقط
        txtGuardianName.Visible = Not isEntry
        lblGuardianNameField.Visible = Not isEntry
        permitFormLayout.RowStyles(5).Height = If(isEntry, 0, 30)

        cmbGuardianRelation.Visible = Not isEntry
        lblGuardianRelationField.Visible = Not isEntry
        permitFormLayout.RowStyles(6).Height = If(isEntry, 0, 30)

        txtGuardianMobile.Visible = Not isEntry
        lblGuardianMobileField.Visible = Not isEntry
        permitFormLayout.RowStyles(7).Height = If(isEntry, 0, 30)

        ' طابعة الإيصال تبقى ظاهرة في الوضعين وبنفس ارتفاع الحقول
        cmbReceiptPrinter.Visible = True
        lblPrinterField.Visible = True
        permitFormLayout.RowStyles(8).Height = 30
        cmbReceiptPrinter.BringToFront()

        ' عبارة التذكرة مخصصة لإذن الدخول فقط، ولا تظهر في الخروج
        cmbTicketMessage.Visible = isEntry
        txtTicketMessage.Visible = isEntry
        btnSaveTicketMessage.Visible = isEntry
        lblTicketMessageChoice.Visible = isEntry
        lblTicketMessageText.Visible = isEntry
        permitFormLayout.RowStyles(9).Height = If(isEntry, 30, 0)
        permitFormLayout.RowStyles(10).Height = If(isEntry, 37, 0)

        permitFormLayout.RowStyles(11).Height = 0

        permitFormLayout.PerformLayout()

    End Sub

    ''' <summary>
    ''' Active buttons are filled with the color and use white text; inactive ones are white with
    ''' text and a 1 px border in that color. Missing buttons are ignored.
    ''' </summary>
    Private Sub ApplyModeButtonStyle(
            button As Button,
            isActive As Boolean,
            activeColor As Color
        )

        If button Is Nothing Then
            Return
        End If

        If isActive Then

            button.BackColor = activeColor
            button.ForeColor = Color.White
            button.FlatAppearance.BorderSize = 0

        Else

            button.BackColor = Color.White
            button.ForeColor = activeColor
            button.FlatAppearance.BorderSize = 1
            button.FlatAppearance.BorderColor = activeColor

        End If

    End Sub

#End Region

#Region "البحث الصوتي المحلي بدون إنترنت"

    ''' <summary>
    ''' Stops the timeout, kills the recognizer if still running, disposes it, clears voiceListening
    ''' and re-enables the button. Once voiceListening is False, late output lines and the Exited
    ''' notice from the killed process do nothing. Each step checks for missing objects, so repeated
    ''' calls do nothing further.
    ''' </summary>
    Private Sub StopOfflineVoiceSearch()

        If voiceTimer IsNot Nothing Then
            voiceTimer.Stop()
            voiceTimer.Dispose()
            voiceTimer = Nothing
        End If

        If voiceProcess IsNot Nothing Then
            Try
                If Not voiceProcess.HasExited Then
                    voiceProcess.Kill()
                End If
            Catch
            End Try

            Try
                voiceProcess.Dispose()
            Catch
            End Try

            voiceProcess = Nothing
        End If

        voiceListening = False

        If btnVoiceSearch IsNot Nothing AndAlso Not btnVoiceSearch.IsDisposed Then
            btnVoiceSearch.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Draws a microphone: a capsule made of a rectangle capped by two circles, an arc under it, a
    ''' stem and a base, all around the button center. The transform is saved and restored so the
    ''' scaling does not affect later painting on the same Graphics.
    ''' </summary>
    Private Sub PaintVoiceSearchIcon(sender As Object, e As PaintEventArgs)

        Dim voiceButton As Button = DirectCast(sender, Button)

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim centerX As Single = voiceButton.Width / 2.0F

        Dim centerY As Single = voiceButton.Height / 2.0F

        Dim state As Drawing2D.GraphicsState = e.Graphics.Save()

        ' سبب؟ تصغير الأيقونة أكثر لأن الحجم السابق بدا كبيرًا مقارنة بشريط البحث
        e.Graphics.TranslateTransform(centerX, centerY)

        ' Scales to 83% about the center: translate to the center, scale, then translate back. For
        ' example, a point 10 px from the center is drawn 8.3 px away.
        e.Graphics.ScaleTransform(0.83F, 0.83F)

        e.Graphics.TranslateTransform(-centerX, -centerY)

        Using iconPen As New Pen(Color.FromArgb(0, 128, 95), 2.0F)

            iconPen.StartCap = Drawing2D.LineCap.Round
            iconPen.EndCap = Drawing2D.LineCap.Round

            Using iconBrush As New SolidBrush(Color.FromArgb(0, 128, 95))

                e.Graphics.FillRectangle(iconBrush, centerX - 3.3F, centerY - 6.0F, 6.6F, 7.0F)
                e.Graphics.FillEllipse(iconBrush, centerX - 3.3F, centerY - 9.0F, 6.6F, 6.6F)
                e.Graphics.FillEllipse(iconBrush, centerX - 3.3F, centerY - 2.0F, 6.6F, 6.6F)

            End Using

            e.Graphics.DrawArc(iconPen, centerX - 7.0F, centerY - 8.0F, 14.0F, 18.0F, 0, 180)

            e.Graphics.DrawLine(iconPen, centerX, centerY + 10.0F, centerX, centerY + 14.0F)

            e.Graphics.DrawLine(iconPen, centerX - 4.0F, centerY + 14.0F, centerX + 4.0F, centerY + 14.0F)

        End Using

        e.Graphics.Restore(state)

    End Sub

    ''' <summary>
    ''' Disposes any pending auto-clear timer; called on typing, selection, a new voice start and
    ''' closing.
    ''' </summary>
    Private Sub CancelVoiceSearchAutoClear()

        If voiceSearchClearTimer IsNot Nothing Then
            voiceSearchClearTimer.Stop()
            voiceSearchClearTimer.Dispose()
            voiceSearchClearTimer = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Replaces any pending auto-clear with a fresh 7 s one-shot timer.
    ''' </summary>
    Private Sub StartVoiceSearchAutoClear()

        CancelVoiceSearchAutoClear()

        voiceSearchClearTimer = New Timer() With {.Interval = 7000}

        AddHandler voiceSearchClearTimer.Tick, AddressOf VoiceSearchAutoClearTick

        voiceSearchClearTimer.Start()

    End Sub

    ''' <summary>
    ''' Clears the box only if the form and box still exist, no new listening has begun and no
    ''' student was selected meanwhile. Clearing raises TextChanged, which reloads the default
    ''' student list.
    ''' </summary>
    Private Sub VoiceSearchAutoClearTick(sender As Object, e As EventArgs)

        CancelVoiceSearchAutoClear()

        If Not Me.IsDisposed AndAlso txtSearch IsNot Nothing AndAlso Not txtSearch.IsDisposed AndAlso
           Not voiceListening AndAlso _selectedStudent Is Nothing Then

            txtSearch.Clear()

            txtSearch.Focus()

        End If

    End Sub

    ''' <summary>
    ''' Starts whisper-stream.exe from the Voice folder with the ggml-base.bin model, hidden, with
    ''' both output streams read asynchronously as UTF-8. voiceListening and the disabled button
    ''' block a second start, and an 18 s timer ends listening if no name arrives. Missing files
    ''' show a warning and nothing starts; a start failure cleans up through StopOfflineVoiceSearch.
    ''' </summary>
    Private Sub btnVoiceSearch_Click(sender As Object, e As EventArgs)

        If voiceListening Then Return

        CancelVoiceSearchAutoClear()

        If txtSearch Is Nothing OrElse Not txtSearch.Enabled Then
            Return
        End If

        Dim voiceFolder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Voice")
        Dim whisperPath As String = IO.Path.Combine(voiceFolder, "whisper-stream.exe")
        Dim modelPath As String = IO.Path.Combine(voiceFolder, "ggml-base.bin")

        If Not IO.File.Exists(whisperPath) OrElse Not IO.File.Exists(modelPath) Then
            AppMsg.Warning("ملفات البحث الصوتي المحلي غير مثبتة. البحث بالكتابة ما زال يعمل." & vbCrLf & "المطلوب داخل مجلد Voice: whisper-stream.exe و ggml-base.bin")
            Return
        End If

        Try
            ' Clears the error text left by a previous run, so an exit message always reflects
            ' this run.
            voiceErrorDetails = ""
            voiceListening = True
            btnVoiceSearch.Enabled = False

            If lblStatus IsNot Nothing Then
                lblStatus.Text = "استمع الآن: انطق اسم الطالب بوضوح، ثم انتظر ظهور النتيجة..."
            End If

            Dim startInfo As New ProcessStartInfo()
            startInfo.FileName = whisperPath
            startInfo.WorkingDirectory = voiceFolder
            ' سبب؟ VAD يلتقط الكلام بعد الصمت محليًا، بينما -l ar يمنع إضافة الترجمة الإنجليزية
            startInfo.Arguments = "-m """ & modelPath & """ -l ar -t 4 --step 0 --length 5000 -vth 0.6 -ng"
            startInfo.UseShellExecute = False
            startInfo.CreateNoWindow = True
            startInfo.RedirectStandardOutput = True
            startInfo.RedirectStandardError = True
            startInfo.StandardOutputEncoding = System.Text.Encoding.UTF8
            startInfo.StandardErrorEncoding = System.Text.Encoding.UTF8

            voiceProcess = New Process()
            voiceProcess.StartInfo = startInfo
            ' Exited is only raised when EnableRaisingEvents is True.
            voiceProcess.EnableRaisingEvents = True

            AddHandler voiceProcess.Exited, AddressOf VoiceProcessExited
            AddHandler voiceProcess.OutputDataReceived, AddressOf VoiceOutputReceived
            AddHandler voiceProcess.ErrorDataReceived, AddressOf VoiceErrorReceived

            If Not voiceProcess.Start() Then
                Throw New InvalidOperationException("تعذر بدء المحرك المحلي")
            End If

            ' Asynchronous line reading must begin after Start; each line then arrives on a
            ' background thread through the two DataReceived handlers.
            voiceProcess.BeginOutputReadLine()
            voiceProcess.BeginErrorReadLine()

            ' The timeout runs on the UI thread and is disposed by StopOfflineVoiceSearch.
            voiceTimer = New Timer() With {.Interval = 18000}
            AddHandler voiceTimer.Tick, AddressOf VoiceTimeout
            voiceTimer.Start()

        Catch ex As Exception
            StopOfflineVoiceSearch()
            AppMsg.Warning("تعذر تشغيل البحث الصوتي المحلي: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on a background thread for each error-stream line. It only records a readable reason
    ''' for known microphone or model-load messages, which HandleVoiceProcessExited shows later.
    ''' </summary>
    Private Sub VoiceErrorReceived(sender As Object, e As DataReceivedEventArgs)

        If String.IsNullOrWhiteSpace(e.Data) Then
            Return
        End If

        Dim errorLine As String = e.Data.Trim()

        ' سبب؟ هذا هو الفرق بين إغلاق المحرك طبيعيًا بعد الكلام وبين تعطله عند عدم وجود ميكروفون
        If errorLine.IndexOf("couldn't open an audio device", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           errorLine.IndexOf("audio.init() failed", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           errorLine.IndexOf("found 0 capture devices", StringComparison.OrdinalIgnoreCase) >= 0 Then
            voiceErrorDetails = "لا يوجد ميكروفون متاح في Windows. تأكد من توصيله والسماح للتطبيقات باستخدامه."
        ElseIf errorLine.IndexOf("failed to initialize whisper context", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               errorLine.IndexOf("failed to load model", StringComparison.OrdinalIgnoreCase) >= 0 Then
            voiceErrorDetails = "تعذر تحميل نموذج التعرف الصوتي."
        End If

    End Sub

    ''' <summary>
    ''' Exited is raised off the UI thread, so the handling is queued with BeginInvoke. A form that
    ''' is closing or has no handle skips it, and any BeginInvoke failure is ignored.
    ''' </summary>
    Private Sub VoiceProcessExited(sender As Object, e As EventArgs)

        Try
            If Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
                Me.BeginInvoke(New Action(AddressOf HandleVoiceProcessExited))
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Acts only when still listening, meaning neither a recognized name nor the timeout ended the
    ''' run first. The stored reason is shown, or a generic check-the-microphone message when none
    ''' was captured.
    ''' </summary>
    Private Sub HandleVoiceProcessExited()

        If voiceListening AndAlso Not Me.IsDisposed Then
            Dim statusMessage As String = voiceErrorDetails

            If String.IsNullOrWhiteSpace(statusMessage) Then
                statusMessage = "توقف محرك التعرف الصوتي قبل استقبال الاسم. تحقق من الميكروفون ثم حاول مجدداً."
            End If

            StopOfflineVoiceSearch()

            If lblStatus IsNot Nothing Then
                lblStatus.Text = statusMessage
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs on a background thread for each output line and passes only real transcript text to the
    ''' UI thread.
    ''' </summary>
    Private Sub VoiceOutputReceived(sender As Object, e As DataReceivedEventArgs)
        ' سبب؟ whisper-stream يرسل كل حصة كلام كسطر timestamp + نص
        If Not voiceListening Then
            Return
        End If

        If String.IsNullOrWhiteSpace(e.Data) Then
            Return
        End If

        ' Matches a timestamped line. For example, "[00:00:00.000 --> 00:00:04.500]  some words"
        ' captures "some words"; either a dot or a comma is accepted before the milliseconds.
        Dim result As Match = Regex.Match(e.Data, "^\s*\[\d\d:\d\d:\d\d[\.,]\d+\s*-->\s*\d\d:\d\d:\d\d[\.,]\d+\]\s*(.+?)\s*$")

        If result.Success Then
            Dim recognizedText As String = result.Groups(1).Value.Trim()

            ' Text that itself starts with a bracket is skipped, so only spoken words reach the
            ' search box.
            If recognizedText <> "" AndAlso Not recognizedText.StartsWith("[") Then
                Try
                    If Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
                        ' Queues the text to the UI thread; if several lines arrive,
                        ' ApplyVoiceResult accepts only the first one that is non-empty after
                        ' trimming.
                        Me.BeginInvoke(New Action(Of String)(AddressOf ApplyVoiceResult), recognizedText)
                    End If
                Catch
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' The first non-empty result wins: StopOfflineVoiceSearch clears voiceListening, so later
    ''' queued results return at the first check.
    ''' </summary>
    Private Sub ApplyVoiceResult(recognizedText As String)

        If Not voiceListening OrElse Me.IsDisposed Then
            Return
        End If

        Dim cleanText As String = recognizedText.Trim()
        ' Removes the full stop, the Arabic comma, the exclamation mark and the Arabic question
        ' mark from both ends only.
        cleanText = cleanText.Trim("."c, "،"c, "!"c, "؟"c)

        If cleanText = "" Then
            Return
        End If

        StopOfflineVoiceSearch()

        Dim fallbackToFirstName As Boolean = False

        ' While this flag is up, the TextChanged raised by writing the result does not cancel the
        ' auto-clear started below.
        applyingVoiceSearchText = True
        Try
            ' Setting Text runs txtSearch_TextChanged synchronously, including the keyboard-layout
            ' conversion and LoadStudents, so the row count checked next reflects this text.
            txtSearch.Text = cleanText

            ' سبب؟ بعض الطلاب غير مخزونين عندنا بالاسم الرباعي كاملًا فإذا لم تظهر نتيجة
            ' نقوم بمحاولة ثانية باستخدام الاسم الأول فقط ليعطي البحث المرن نتائج مطابقة
            If dgvStudents IsNot Nothing AndAlso dgvStudents.Rows.Count = 0 Then
                ' Retries with the first word only when the full text found no rows, has more than
                ' one word and the first word has at least three characters. For example, a
                ' three-word name with no match is searched again by its first word.
                Dim parts As String() = cleanText.Split(New Char() {" "c, ChrW(9)}, StringSplitOptions.RemoveEmptyEntries)

                If parts.Length > 1 Then
                    Dim firstName As String = parts(0).Trim()

                    If firstName.Length >= 3 Then
                        fallbackToFirstName = True
                        txtSearch.Text = firstName
                    End If
                End If
            End If
        Finally
            applyingVoiceSearchText = False
        End Try

        ' Puts the caret at the end, so further typing extends the recognized text.
        txtSearch.SelectionStart = txtSearch.TextLength
        txtSearch.Focus()

        ' The auto-clear runs only when no student is selected; selecting a student later cancels
        ' it anyway.
        If _selectedStudent Is Nothing Then
            StartVoiceSearchAutoClear()
        End If

        If lblStatus IsNot Nothing Then
            If fallbackToFirstName Then
                lblStatus.Text = "لم نجد الاسم الصوتي كاملًا: " & cleanText & " — نعرض الأسماء التي تطابق: " & txtSearch.Text & "؛ اختر الطالب الصحيح."
            Else
                lblStatus.Text = "نتيجة الصوت: " & cleanText & " — راجع النتائج واختر الطالب الصحيح."
            End If
        End If

    End Sub

    ''' <summary>
    ''' Ends listening after 18 s without a usable name; if a result already arrived, voiceListening
    ''' is False and nothing changes.
    ''' </summary>
    Private Sub VoiceTimeout(sender As Object, e As EventArgs)

        If voiceListening Then
            StopOfflineVoiceSearch()

            If lblStatus IsNot Nothing Then
                lblStatus.Text = "لم يتم التعرف على اسم واضح. جرب مجدداً أو استخدم الكتابة."
            End If
        End If

    End Sub

#End Region

#Region "البحث والاختيار"

    ''' <summary>
    ''' Converts Latin letters typed on the wrong layout to Arabic in place, keeping the caret, then
    ''' reloads the grid with the final text. The _changingSearchText flag makes the nested
    ''' TextChanged raised by the rewrite return early, so LoadStudents runs once per edit. Every
    ''' Latin letter in the mapping is converted, so Latin text cannot be searched in this box.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs)

        If Not applyingVoiceSearchText Then
            CancelVoiceSearchAutoClear()
        End If

        If _changingSearchText Then Return

        Dim convertedText As String = ConvertEnglishKeyboardToArabic(txtSearch.Text)

        If convertedText <> txtSearch.Text Then

            ' The text can grow because one key becomes two letters, so the old caret position is
            ' reused and clamped to the new length.
            Dim selectionPosition As Integer = txtSearch.SelectionStart

            _changingSearchText = True

            txtSearch.Text = convertedText

            txtSearch.SelectionStart = Math.Min(selectionPosition, txtSearch.Text.Length)

            _changingSearchText = False

        End If

        LoadStudents(txtSearch.Text)

    End Sub

    ''' <summary>
    ''' Keys from the search box drive the grid: Enter selects the student or saves, the arrow keys
    ''' move the grid row without leaving the box, and Escape clears the form.
    ''' </summary>
    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs)

        Select Case e.KeyCode

            Case Keys.Enter

                HandleEnterAction()

                e.Handled = True

                e.SuppressKeyPress = True

            Case Keys.Down

                MoveSelection(1)

                e.Handled = True

                e.SuppressKeyPress = True

            Case Keys.Up

                MoveSelection(-1)

                e.Handled = True

                e.SuppressKeyPress = True

            Case Keys.Escape

                ClearCurrentPermit()

                e.Handled = True

                e.SuppressKeyPress = True

        End Select

    End Sub

    Private Sub dgvStudents_KeyDown(sender As Object, e As KeyEventArgs)

        If e.KeyCode = Keys.Enter Then

            HandleEnterAction()

            e.Handled = True

            e.SuppressKeyPress = True

        End If

    End Sub

    ''' <summary>
    ''' A double click only selects the student; saving still needs Enter or the Save and Print
    ''' button.
    ''' </summary>
    Private Sub dgvStudents_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)

        If e.RowIndex >= 0 Then

            dgvStudents.CurrentCell = dgvStudents.Rows(e.RowIndex).Cells("StudentName")

            SelectCurrentStudent()

        End If

    End Sub

    ''' <summary>
    ''' Reads the hidden ContactID of the current row. The first Enter selects that student; a
    ''' second Enter on the same row saves and prints. Moving to another row makes the next Enter
    ''' select again instead of printing.
    ''' </summary>
    Private Sub HandleEnterAction()

        If dgvStudents Is Nothing OrElse
           dgvStudents.CurrentRow Is Nothing Then

            Return

        End If

        Dim currentContactId As Integer = Convert.ToInt32(dgvStudents.CurrentRow.Cells("ContactID").Value)

        ' سبب؟ Enter الأول يختار الطالب، وEnter الثاني يحفظ ويطبع
        If _selectedStudent Is Nothing OrElse
           _selectedStudent.ContactID <> currentContactId Then

            SelectCurrentStudent()

            txtSearch.Focus()

        Else

            SaveAndPrintCurrentPermit()

        End If

    End Sub

    ''' <summary>
    ''' Copies the current row's cells into a new _selectedStudent, cancels any pending voice
    ''' auto-clear, shows the name and class, and loads today's exit status for that student.
    ''' </summary>
    Private Sub SelectCurrentStudent()

        If dgvStudents.CurrentRow Is Nothing Then
            Return
        End If

        Dim row As DataGridViewRow = dgvStudents.CurrentRow

        CancelVoiceSearchAutoClear()

        _selectedStudent = New StudentPermitStudent() With {
            .ContactID = Convert.ToInt32(row.Cells("ContactID").Value),
            .StudentName = Convert.ToString(row.Cells("StudentName").Value),
            .GradeName = Convert.ToString(row.Cells("GradeName").Value),
            .ClassName = Convert.ToString(row.Cells("ClassName").Value),
            .NationalID = Convert.ToString(row.Cells("NationalID").Value)
        }

        lblStudent.Text = _selectedStudent.StudentName

        lblStudentDetails.Text = "الصف: " & _selectedStudent.GradeName & "   |   الفصل: " & _selectedStudent.ClassName

        LoadSelectedStudentDailyExitStatus()

        lblStatus.ForeColor = Color.FromArgb(0, 135, 80)

        lblStatus.Text = "تم اختيار الطالب: " & _selectedStudent.StudentName & " — اضغط Enter مرة ثانية للحفظ والطباعة."

        txtSearch.Focus()

    End Sub

    ''' <summary>
    ''' Shows the latest exit permit issued today (highest PermitID) for the selected student. The
    ''' three cases are none (green), confirmed at the gate (with the confirmation time when stored,
    ''' otherwise the permit time), or issued but not yet confirmed (red). Query errors show an
    ''' amber message instead of throwing.
    ''' </summary>
    Private Sub LoadSelectedStudentDailyExitStatus()

        If lblDailyExitStatus Is Nothing Then
            Return
        End If

        If _selectedStudent Is Nothing OrElse
           _selectedStudent.ContactID <= 0 Then

            lblDailyExitStatus.Text = "لم يتم اختيار طالب"

            lblDailyExitStatus.ForeColor = Color.FromArgb(95, 105, 120)

            lblDailyExitStatus.BackColor = Color.FromArgb(242, 245, 249)

            Return

        End If

        Try

            Using conn As New SqlConnection(ModuleConnection.ConnectionString)

                conn.Open()

                Dim sql As String =
                    "SELECT TOP 1 PermitNumber, PermitTime, ISNULL(ExitConfirmed,0) AS ExitConfirmed, ExitConfirmedAt " &
                    "FROM dbo.StudentPermits " &
                    "WHERE ContactID=@ContactID " &
                    "AND PermitType=N'خروج' " &
                    "AND PermitDate=@PermitDate " &
                    "ORDER BY PermitID DESC"

                Using cmd As New SqlCommand(sql, conn)

                    cmd.Parameters.Add("@ContactID", SqlDbType.Int).Value = _selectedStudent.ContactID

                    cmd.Parameters.Add("@PermitDate", SqlDbType.Date).Value = Date.Today

                    Using reader As SqlDataReader = cmd.ExecuteReader()

                        If Not reader.Read() Then

                            lblDailyExitStatus.Text = "لا يوجد إذن خروج لهذا الطالب اليوم"

                            lblDailyExitStatus.ForeColor = Color.FromArgb(0, 125, 85)

                            lblDailyExitStatus.BackColor = Color.FromArgb(232, 248, 240)

                            Return

                        End If

                        Dim permitNumber As String = Convert.ToString(reader("PermitNumber")).Trim()

                        Dim permitTime As DateTime = Convert.ToDateTime(reader("PermitTime"))

                        Dim exitConfirmed As Boolean = Convert.ToBoolean(reader("ExitConfirmed"))

                        ' Defaults to the permit's issue time and is replaced by ExitConfirmedAt
                        ' only when the exit was confirmed and that time is stored.
                        Dim exitTimeText As String = permitTime.ToString("hh:mm tt")

                        If exitConfirmed Then

                            If reader("ExitConfirmedAt") IsNot DBNull.Value Then
                                exitTimeText = Convert.ToDateTime(reader("ExitConfirmedAt")).ToString("hh:mm tt")
                            End If

                            lblDailyExitStatus.Text =
                                "✓ خرج من المدرسة اليوم — وقت الخروج: " & exitTimeText &
                                " — رقم الإذن: " &
                                permitNumber

                            lblDailyExitStatus.ForeColor = Color.FromArgb(0, 115, 75)

                            lblDailyExitStatus.BackColor = Color.FromArgb(224, 246, 236)

                        Else

                            lblDailyExitStatus.Text =
                                "⚠ يوجد إذن خروج صادر اليوم ولم يتم تأكيد الخروج — " &
                                permitTime.ToString("hh:mm tt") &
                                " — رقم الإذن: " &
                                permitNumber

                            lblDailyExitStatus.ForeColor = Color.FromArgb(170, 45, 45)

                            lblDailyExitStatus.BackColor = Color.FromArgb(255, 235, 235)

                        End If

                    End Using

                End Using

            End Using

        Catch ex As Exception

            lblDailyExitStatus.Text = "تعذر قراءة حالة خروج الطالب اليوم"

            lblDailyExitStatus.ForeColor = Color.FromArgb(170, 90, 20)

            lblDailyExitStatus.BackColor = Color.FromArgb(255, 244, 225)

        End Try

    End Sub

    ''' <summary>
    ''' Moves the grid row by the given step and clamps it to the first and last rows. For example,
    ''' with three rows and row 2 current, Down stays on row 2; with no current row, Down goes to
    ''' row 1.
    ''' </summary>
    Private Sub MoveSelection(direction As Integer)

        If dgvStudents.Rows.Count = 0 Then
            Return
        End If

        Dim index As Integer =
            If(dgvStudents.CurrentRow Is Nothing,
               0,
               dgvStudents.CurrentRow.Index) + direction

        index = Math.Max(0, Math.Min(index, dgvStudents.Rows.Count - 1))

        dgvStudents.CurrentCell = dgvStudents.Rows(index).Cells("StudentName")

        dgvStudents.Rows(index).Selected = True

    End Sub

#End Region

#Region "حفظ وطباعة"

    Private Sub btnSavePrint_Click(sender As Object, e As EventArgs)

        SaveAndPrintCurrentPermit()

    End Sub

    ''' <summary>
    ''' Checks in order: a selected student, a reason, a receiver name for exit permits, and a
    ''' usable printer; the first failure warns and focuses that field. It then builds the record,
    ''' adds the chosen period for entry permits, and runs save, exit-gate preparation, printing and
    ''' the printed mark in sequence. A failure at any step keeps the earlier steps, and the button
    ''' is always re-enabled in Finally.
    ''' </summary>
    Private Sub SaveAndPrintCurrentPermit()

        If _selectedStudent Is Nothing Then

            AppMsg.Warning("يرجى اختيار الطالب أولًا")

            txtSearch.Focus()

            Return

        End If

        If cmbReason.SelectedItem Is Nothing Then

            AppMsg.Warning("يرجى تحديد سبب الإذن")

            cmbReason.Focus()

            Return

        End If

        If _permitType = "خروج" AndAlso
           txtGuardianName.Text.Trim() = "" Then

            AppMsg.Warning("يرجى إدخال اسم مستلم الطالب")

            txtGuardianName.Focus()

            Return

        End If

        ' سبب؟ داخل المدرسة بدون طابعات النقاط يتم اختيار طابعة الإيصال
        ' لذلك الطباعة حدث إجباري ولا يمكن إصدار إذن دون تحديد طابعة عاملة
        If cmbReceiptPrinter Is Nothing OrElse
           Not cmbReceiptPrinter.Enabled OrElse
           cmbReceiptPrinter.SelectedItem Is Nothing OrElse
           String.IsNullOrWhiteSpace(cmbReceiptPrinter.SelectedItem.ToString()) Then

            AppMsg.Warning("يرجى اختيار طابعة الإيصال")

            cmbReceiptPrinter?.Focus()

            Return

        End If

        Dim selectedPrinterName As String = cmbReceiptPrinter.SelectedItem.ToString().Trim()

        ' Receiver fields are copied in both modes; in entry mode they are hidden and already
        ' cleared by ClearCurrentPermit, so they are saved empty.
        Dim permitRecord As New StudentPermitRecord() With {
            .ContactID = _selectedStudent.ContactID,
            .StudentName = _selectedStudent.StudentName,
            .GradeName = _selectedStudent.GradeName,
            .ClassName = _selectedStudent.ClassName,
            .PermitType = _permitType,
            .PermitDate = Date.Today,
            .PermitTime = DateTime.Now,
            .Reason = cmbReason.SelectedItem.ToString(),
            .GuardianName = txtGuardianName.Text.Trim(),
            .GuardianRelation = If(cmbGuardianRelation.SelectedItem Is Nothing, "", cmbGuardianRelation.SelectedItem.ToString()),
            .GuardianMobile = txtGuardianMobile.Text.Trim(),
            .IssuedBy = Environment.UserName,
            .Notes = txtNotes.Text.Trim(),
            .SchoolName = _repository.GetSchoolName()
        }

        ' The period is added only in entry mode, and only when the selected item really is a
        ' SchoolPeriodInfo; otherwise the period fields stay unset.
        If _permitType = "دخول" AndAlso
           TypeOf cmbPeriod.SelectedItem Is SchoolPeriodInfo Then

            Dim periodInfo As SchoolPeriodInfo = DirectCast(cmbPeriod.SelectedItem, SchoolPeriodInfo)

            permitRecord.PeriodNumber = periodInfo.PeriodNumber

            permitRecord.PeriodName = periodInfo.PeriodName

        End If

        Try

            btnSavePrint.Enabled = False

            ' For entry permits the current phrase text is stored through PermitTicketMessageStore
            ' before the permit is saved and printed.
            If String.Equals(_permitType, "دخول", StringComparison.Ordinal) Then
                PermitTicketMessageStore.SaveMessage(If(txtTicketMessage Is Nothing, "", txtTicketMessage.Text.Trim()))
            End If

            permitRecord = _repository.SavePermit(permitRecord)

            ' For exit permits this resets the gate-confirmation columns; if it throws, the permit
            ' stays saved but is neither printed nor marked.
            PreparePermitForExitGate(permitRecord)

            _printer.PrintPermit(permitRecord, selectedPrinterName)

            _repository.MarkPermitPrinted(permitRecord.PermitID)

            LoadTodayPermits()

            ' After a successful print the selection and the receiver fields are reset, ready for
            ' the next student.
            ClearCurrentPermit()

            lblStatus.ForeColor = Color.FromArgb(0, 145, 85)

            lblStatus.Text = "تم حفظ وطباعة الإذن بنجاح — رقم الإذن: " & permitRecord.PermitNumber

        Catch ex As Exception

            AppMsg.Error("تعذر حفظ أو طباعة الإذن:" & vbCrLf & ex.Message)

        Finally

            btnSavePrint.Enabled = True

            txtSearch.Focus()

        End Try

    End Sub

    ''' <summary>
    ''' Acts only on exit permits; other types return at once. It requires a saved permit (a
    ''' PermitID above 0 and a permit number). Then, in a serializable transaction, it sets the
    ''' status to Issued and clears every exit-confirmation column, matching on ID, number and type
    ''' together. Any affected-row count other than 1 throws and rolls back.
    ''' </summary>
    Private Sub PreparePermitForExitGate(record As StudentPermitRecord)

        If record Is Nothing Then
            Throw New ArgumentNullException(NameOf(record))
        End If

        If Not String.Equals(record.PermitType, "خروج", StringComparison.Ordinal) Then

            Return

        End If

        If record.PermitID <= 0 Then
            Throw New InvalidOperationException("تعذر تجهيز إذن الخروج للبوابة لأن رقم السجل غير صالح.")
        End If

        If String.IsNullOrWhiteSpace(record.PermitNumber) Then

            Throw New InvalidOperationException("تعذر تجهيز إذن الخروج للبوابة لأن رقم الإذن غير موجود.")

        End If

        Using conn As New SqlConnection(ModuleConnection.ConnectionString)

            conn.Open()

            Using transaction As SqlTransaction = conn.BeginTransaction(IsolationLevel.Serializable)

                Try

                    Dim sql As String =
                        "UPDATE dbo.StudentPermits " &
                        "SET PermitStatus=N'Issued', " &
                        "ExitConfirmed=0, " &
                        "ExitConfirmedAt=NULL, " &
                        "ExitConfirmedBy=NULL, " &
                        "ExitGateDevice=NULL, " &
                        "ExitGateNotes=NULL " &
                        "WHERE " &
                        "PermitID=@PermitID " &
                        "AND PermitNumber=@PermitNumber " &
                        "AND PermitType=N'خروج'"

                    Using cmd As New SqlCommand(sql, conn, transaction)

                        cmd.Parameters.Add("@PermitID", SqlDbType.Int).Value = record.PermitID

                        cmd.Parameters.Add("@PermitNumber", SqlDbType.NVarChar, 100).Value = record.PermitNumber.Trim()

                        Dim affectedRows As Integer = cmd.ExecuteNonQuery()

                        If affectedRows <> 1 Then
                            Throw New InvalidOperationException("لم يتم العثور على إذن الخروج بعد الحفظ لتجهيزه للبوابة.")
                        End If

                    End Using

                    transaction.Commit()

                Catch
                    Try
                        ' A failed rollback is ignored, so the original exception is the one
                        ' rethrown.
                        transaction.Rollback()
                    Catch
                    End Try

                    Throw

                End Try

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Drops the selected student, resets the student labels, the daily status and the receiver
    ''' fields, and selects the first relation. It then empties the search box and reloads the
    ''' default ten students. The chosen reason, period and printer are kept.
    ''' </summary>
    Private Sub ClearCurrentPermit()

        _selectedStudent = Nothing

        lblStudent.Text = "لم يتم اختيار طالب"

        lblStudentDetails.Text = "الصف: -   |   الفصل: -"

        If lblDailyExitStatus IsNot Nothing Then

            lblDailyExitStatus.Text = "لم يتم اختيار طالب"

            lblDailyExitStatus.ForeColor = Color.FromArgb(95, 105, 120)

            lblDailyExitStatus.BackColor = Color.FromArgb(242, 245, 249)

        End If

        txtGuardianName.Clear()

        txtGuardianMobile.Clear()

        txtNotes.Clear()

        If cmbGuardianRelation.Items.Count > 0 Then
            cmbGuardianRelation.SelectedIndex = 0
        End If

        txtSearch.Clear()

        LoadStudents("")

        txtSearch.Focus()

    End Sub

#End Region

#Region "تحميل البيانات"

    ''' <summary>
    ''' Loads up to 10 students for an empty search and up to 20 otherwise, then selects the first
    ''' row so Enter works immediately. A failure only shows a red status line and leaves the grid
    ''' as it was cleared or partly filled.
    ''' </summary>
    Private Sub LoadStudents(searchText As String)

        Try

            Dim cleanSearch As String = If(searchText Is Nothing, "", searchText.Trim())

            Dim topCount As Integer = If(cleanSearch = "", 10, 20)

            Dim students As List(Of StudentPermitStudent) = _repository.SearchStudents(cleanSearch, topCount)

            dgvStudents.Rows.Clear()

            For Each student As StudentPermitStudent In students

                dgvStudents.Rows.Add(
                    student.ContactID,
                    student.StudentName,
                    student.GradeName,
                    student.ClassName,
                    student.NationalID
                )

            Next

            If dgvStudents.Rows.Count > 0 Then

                dgvStudents.CurrentCell = dgvStudents.Rows(0).Cells("StudentName")

                dgvStudents.Rows(0).Selected = True

            End If

            FitGridRows(dgvStudents, 10)

            lblStatus.ForeColor = Color.FromArgb(90, 100, 115)

            If cleanSearch = "" Then

                lblStatus.Text = "يعرض أول " & dgvStudents.Rows.Count.ToString() & " طلاب — اكتب اسم الطالب للبحث في جميع الطلاب."

            Else

                lblStatus.Text = "عدد النتائج المطابقة: " & dgvStudents.Rows.Count.ToString() & " — Enter للاختيار، ثم Enter مرة ثانية للطباعة."

            End If

        Catch ex As Exception

            lblStatus.ForeColor = Color.FromArgb(190, 55, 55)

            lblStatus.Text = "فشل تحميل الطلاب"

        End Try

    End Sub

    ''' <summary>
    ''' Fills the period list and selects the entry whose PeriodNumber matches the current period.
    ''' With no current period the first entry is selected; if a current period exists but is
    ''' missing from the list, nothing is selected.
    ''' </summary>
    Private Sub LoadPeriods()

        cmbPeriod.Items.Clear()

        Dim periods As List(Of SchoolPeriodInfo) = _repository.LoadPeriods()

        For Each periodRecord As SchoolPeriodInfo In periods

            cmbPeriod.Items.Add(periodRecord)

        Next

        Dim currentPeriod As SchoolPeriodInfo = _repository.GetCurrentPeriod(DateTime.Now.TimeOfDay)

        If currentPeriod IsNot Nothing Then

            For index As Integer = 0 To cmbPeriod.Items.Count - 1

                Dim periodRecord As SchoolPeriodInfo = TryCast(cmbPeriod.Items(index), SchoolPeriodInfo)

                If periodRecord IsNot Nothing AndAlso
                   periodRecord.PeriodNumber = currentPeriod.PeriodNumber Then

                    cmbPeriod.SelectedIndex = index

                    Exit For

                End If

            Next

        ElseIf cmbPeriod.Items.Count > 0 Then

            cmbPeriod.SelectedIndex = 0

        End If

    End Sub

    ''' <summary>
    ''' Lists installed printers and preselects, in order, the saved choice, the system default
    ''' printer, then the first printer. On a listing error or an empty list it shows a single
    ''' placeholder item and disables both the combo and the save button.
    ''' </summary>
    Private Sub LoadInstalledReceiptPrinters()

        If cmbReceiptPrinter Is Nothing Then
            Return
        End If

        cmbReceiptPrinter.Items.Clear()
        cmbReceiptPrinter.Enabled = True

        Try

            For Each printerName As String In PrinterSettings.InstalledPrinters
                cmbReceiptPrinter.Items.Add(printerName)
            Next

        Catch ex As Exception

            cmbReceiptPrinter.Items.Clear()
            cmbReceiptPrinter.Items.Add("تعذر تحميل الطابعات")
            ' The combo is disabled before the placeholder is selected, so
            ' cmbReceiptPrinter_SelectedIndexChanged skips it and the placeholder is never saved
            ' as the preferred printer.
            cmbReceiptPrinter.Enabled = False
            cmbReceiptPrinter.SelectedIndex = 0

            If btnSavePrint IsNot Nothing Then
                btnSavePrint.Enabled = False
            End If

            lblStatus.ForeColor = Color.FromArgb(190, 55, 55)
            lblStatus.Text = "تعذر تحميل قائمة الطابعات: " & ex.Message
            Return

        End Try

        If cmbReceiptPrinter.Items.Count = 0 Then

            cmbReceiptPrinter.Items.Add("لا توجد طابعات مثبتة")
            cmbReceiptPrinter.Enabled = False
            cmbReceiptPrinter.SelectedIndex = 0

            If btnSavePrint IsNot Nothing Then
                btnSavePrint.Enabled = False
            End If

            lblStatus.ForeColor = Color.FromArgb(190, 55, 55)
            lblStatus.Text = "لا توجد طابعات مثبتة على الجهاز"
            Return

        End If

        If btnSavePrint IsNot Nothing Then
            btnSavePrint.Enabled = True
        End If

        ' The saved name is used only if it still matches an installed printer exactly.
        Dim savedPrinterName As String = GetSavedReceiptPrinterName()

        If Not String.IsNullOrWhiteSpace(savedPrinterName) AndAlso cmbReceiptPrinter.Items.Contains(savedPrinterName) Then
            cmbReceiptPrinter.SelectedItem = savedPrinterName
            Return
        End If

        Dim defaultPrinterName As String = ""

        Try
            ' A new PrinterSettings starts on the system default printer; if reading it fails, the
            ' name stays empty and the first printer is chosen.
            Dim settings As New PrinterSettings()
            defaultPrinterName = settings.PrinterName
        Catch
            defaultPrinterName = ""
        End Try

        If Not String.IsNullOrWhiteSpace(defaultPrinterName) AndAlso cmbReceiptPrinter.Items.Contains(defaultPrinterName) Then
            cmbReceiptPrinter.SelectedItem = defaultPrinterName
        Else
            cmbReceiptPrinter.SelectedIndex = 0
        End If

    End Sub

    ''' <summary>
    ''' Saves the name on each change while the combo is enabled, including the automatic choice
    ''' made during loading.
    ''' </summary>
    Private Sub cmbReceiptPrinter_SelectedIndexChanged(sender As Object, e As EventArgs)

        ' سبب؟ حفظ اختيار الطابعة عند تغيير القائمة حتى لا يطلب البرنامج الطابعة في كل مرة
        If cmbReceiptPrinter IsNot Nothing AndAlso
           cmbReceiptPrinter.Enabled AndAlso
           cmbReceiptPrinter.SelectedItem IsNot Nothing Then

            SaveReceiptPrinterName(cmbReceiptPrinter.SelectedItem.ToString())

        End If

    End Sub

    ''' <summary>
    ''' The file lives in Application.UserAppDataPath, so the choice is stored for each Windows
    ''' user.
    ''' </summary>
    Private Function GetReceiptPrinterSettingsFilePath() As String

        ' سبب؟ AppData خارج مجلد البرنامج فلا يتعارض مع التحديثات التلقائية
        Return Path.Combine(Application.UserAppDataPath, "receipt_printer.txt")

    End Function

    ''' <summary>
    ''' Returns an empty string when the file is missing or cannot be read, so the caller falls back
    ''' to the default printer.
    ''' </summary>
    Private Function GetSavedReceiptPrinterName() As String

        Try

            Dim filePath As String = GetReceiptPrinterSettingsFilePath()

            If Not File.Exists(filePath) Then
                Return ""
            End If

            Return File.ReadAllText(filePath, Encoding.UTF8).Trim()

        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Blank names are ignored. The folder is created when missing, and a failed write is
    ''' swallowed, so the choice is simply not remembered.
    ''' </summary>
    Private Sub SaveReceiptPrinterName(printerName As String)

        If String.IsNullOrWhiteSpace(printerName) Then
            Return
        End If

        Try

            Dim filePath As String = GetReceiptPrinterSettingsFilePath()

            Dim directoryPath As String = Path.GetDirectoryName(filePath)

            If Not Directory.Exists(directoryPath) Then

                Directory.CreateDirectory(directoryPath)

            End If

            File.WriteAllText(filePath, printerName.Trim(), Encoding.UTF8)

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Binds today's permits and hides PermitID. It then relabels, reorders and weights only the
    ''' columns the data source actually provides, and shows PermitTime on a 12-hour clock.
    ''' </summary>
    Private Sub LoadTodayPermits()

        dgvToday.DataSource = _repository.LoadTodayPermits(Date.Today)

        If dgvToday.Columns.Contains("PermitID") Then

            dgvToday.Columns("PermitID").Visible = False

        End If

        SetTodayColumn("PermitNumber", "رقم الإذن", 0, 95)

        SetTodayColumn("PermitType", "نوع الإذن", 1, 75)

        SetTodayColumn("PermitTime", "الوقت", 2, 80)

        SetTodayColumn("StudentName", "اسم الطالب", 3, 150)

        SetTodayColumn("GradeName", "الصف", 4, 90)

        SetTodayColumn("ClassName", "الفصل", 5, 80)

        SetTodayColumn("PeriodName", "الحصة", 6, 80)

        SetTodayColumn("Reason", "سبب الإذن", 7, 120)

        SetTodayColumn("IssuedBy", "أصدر الإذن", 8, 95)

        If dgvToday.Columns.Contains("PermitTime") Then

            dgvToday.Columns("PermitTime").DefaultCellStyle.Format = "hh:mm tt"

        End If

        dgvToday.ClearSelection()

        FitGridRows(dgvToday, 5)

    End Sub

    ''' <summary>
    ''' Columns missing from the bound data are skipped, so a different result shape does not throw
    ''' here.
    ''' </summary>
    Private Sub SetTodayColumn(
            columnName As String,
            headerText As String,
            displayIndex As Integer,
            fillWeight As Single
        )

        If dgvToday.Columns.Contains(columnName) Then

            Dim column As DataGridViewColumn = dgvToday.Columns(columnName)

            column.HeaderText = headerText

            column.DisplayIndex = displayIndex

            column.FillWeight = fillWeight

        End If

    End Sub

#End Region

#Region "اختصارات الكيبورد"

    ''' <summary>
    ''' F2 and F3 leave fingerprint mode and switch to manual entry or exit, F4 starts fingerprint
    ''' mode, F5 reloads today's permits and Escape clears the form.
    ''' </summary>
    Private Sub FrmStudentPermits_KeyDown(sender As Object, e As KeyEventArgs)

        If e.KeyCode = Keys.F2 Then

            StopFingerprintEntryMode()

            ApplyPermitMode("دخول")

        ElseIf e.KeyCode = Keys.F3 Then

            StopFingerprintEntryMode()

            ApplyPermitMode("خروج")

        ElseIf e.KeyCode = Keys.F4 Then

            StartFingerprintEntryMode()

        ElseIf e.KeyCode = Keys.F5 Then

            LoadTodayPermits()

        ElseIf e.KeyCode = Keys.Escape Then

            ClearCurrentPermit()

        End If

    End Sub

#End Region

#Region "أدوات الشاشة"

    ''' <summary>
    ''' Maps each Latin key to the Arabic letter in the same position on the Arabic keyboard; for
    ''' example, "h" becomes ا. Upper-case letters are lowered first, the "b" key produces two
    ''' letters, and characters not in the list (digits, Arabic, spaces) pass through unchanged.
    ''' </summary>
    Private Function ConvertEnglishKeyboardToArabic(value As String) As String

        If String.IsNullOrEmpty(value) Then

            Return ""

        End If

        ' The two constants are parallel, 34 characters each: position i of the Latin row maps to
        ' position i of the Arabic row.
        Const englishLetters As String = "`qwertyuiop[]asdfghjkl;'zxcvbnm,./"

        Const arabicLetters As String = "ذضصثقفغعهخحجدشسيبلاتنمكطئءؤرلىةوزظ"

        Dim result As New StringBuilder()

        For Each letter As Char In value

            Dim letterIndex As Integer = englishLetters.IndexOf(Char.ToLowerInvariant(letter))

            If letterIndex >= 0 AndAlso
               letterIndex < arabicLetters.Length Then

                ' مفتاح b في لوحة المفاتيح العربية يكتب حرفين: لا
                If englishLetters(letterIndex) = "b"c Then
                    result.Append("لا")
                Else
                    result.Append(arabicLetters(letterIndex))
                End If

            Else

                result.Append(letter)

            End If

        Next

        Return result.ToString()

    End Function

    ''' <summary>
    ''' White card panel filling its cell with a 4 px margin; callers set their own padding.
    ''' </summary>
    Private Function CreateCard() As Panel

        Return New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Margin = New Padding(4)
        }

    End Function

    ''' <summary>
    ''' Flat, bold-text button 38 px high with a fixed width; compatible text rendering and 1 px
    ''' bottom padding position the text.
    ''' </summary>
    Private Function CreateButton(
            textValue As String,
            backColorValue As Color,
            widthValue As Integer
        ) As Button

        Dim newButton As New Button()
        newButton.Text = textValue
        newButton.Width = widthValue
        newButton.Height = 38
        newButton.AutoSize = False
        newButton.Font = New Font("Cairo", 8, FontStyle.Bold)
        newButton.BackColor = backColorValue
        newButton.ForeColor = Color.White
        newButton.FlatStyle = FlatStyle.Flat
        newButton.FlatAppearance.BorderSize = 0
        newButton.TextAlign = ContentAlignment.MiddleCenter
        newButton.Padding = New Padding(0, 0, 0, 1)
        newButton.UseCompatibleTextRendering = True
        newButton.Cursor = Cursors.Hand

        Return newButton

    End Function

    ''' <summary>
    ''' DropDownList allows only listed items. IntegralHeight is off so the fixed 220 px drop-down
    ''' height takes effect.
    ''' </summary>
    Private Function CreateCombo() As ComboBox

        Return New ComboBox() With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Cairo", 8, FontStyle.Regular),
            .IntegralHeight = False,
            .DropDownHeight = 220
        }

    End Function

    ''' <summary>
    ''' Right-aligned, right-to-left text box with a single border and the small form font.
    ''' </summary>
    Private Function CreateTextBox() As TextBox

        Return New TextBox() With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Cairo", 8, FontStyle.Regular),
            .TextAlign = HorizontalAlignment.Right,
            .RightToLeft = RightToLeft.Yes,
            .BorderStyle = BorderStyle.FixedSingle
        }

    End Function

    ''' <summary>
    ''' Puts the control in column 0 and a caption in column 1 of the given row, docking and spacing
    ''' both, and returns the caption so callers can hide it with its field.
    ''' </summary>
    Private Function AddField(
            layout As TableLayoutPanel,
            control As Control,
            labelText As String,
            rowIndex As Integer
        ) As Label

        control.Dock = DockStyle.Fill

        control.Margin = New Padding(3, 3, 3, 3)

        Dim lbl As New Label()

        lbl.Text = labelText

        lbl.Dock = DockStyle.Fill

        lbl.Margin = New Padding(4, 0, 4, 0)

        lbl.Padding = New Padding(0)

        lbl.Font = New Font("Cairo", 7.5F, FontStyle.Bold)

        lbl.TextAlign = ContentAlignment.MiddleRight

        lbl.ForeColor = Color.FromArgb(60, 70, 90)

        layout.Controls.Add(control, 0, rowIndex)

        layout.Controls.Add(lbl, 1, rowIndex)

        Return lbl

    End Function

    ''' <summary>
    ''' Sizes rows so about visibleRowCount rows fill the grid, clamped to 25–34 px. For example, a
    ''' 340 px client height gives (340 − 34 − 2) / 10 = 30.4, floored to 30 px. The template is
    ''' updated too, so rows added later match.
    ''' </summary>
    Private Sub FitGridRows(grid As DataGridView, visibleRowCount As Integer)

        If grid Is Nothing OrElse grid.IsDisposed OrElse visibleRowCount <= 0 Then
            Return
        End If

        Dim availableHeight As Integer = grid.ClientSize.Height - grid.ColumnHeadersHeight - 2

        If availableHeight <= 0 Then
            Return
        End If

        Dim calculatedRowHeight As Integer = CInt(Math.Floor(availableHeight / visibleRowCount))

        calculatedRowHeight = Math.Max(25, Math.Min(34, calculatedRowHeight))

        grid.RowTemplate.Height = calculatedRowHeight

        For Each row As DataGridViewRow In grid.Rows
            row.Height = calculatedRowHeight
        Next

    End Sub

    ''' <summary>
    ''' Shared read-only, single-row-selection style for both main grids: fill-width columns, no row
    ''' headers, a fixed 34 px header height and no user resizing or reordering.
    ''' </summary>
    Private Sub ConfigureGrid(grid As DataGridView)

        grid.Dock = DockStyle.Fill

        grid.Margin = New Padding(0)

        grid.RightToLeft = RightToLeft.Yes

        grid.AllowUserToAddRows = False

        grid.AllowUserToDeleteRows = False

        grid.AllowUserToResizeRows = False

        grid.AllowUserToOrderColumns = False

        grid.RowHeadersVisible = False

        grid.MultiSelect = False

        grid.ReadOnly = True

        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect

        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None

        grid.ScrollBars = ScrollBars.Vertical

        grid.BackgroundColor = Color.White

        grid.BorderStyle = BorderStyle.FixedSingle

        grid.GridColor = Color.FromArgb(210, 216, 225)

        grid.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal

        grid.EnableHeadersVisualStyles = False

        grid.ColumnHeadersHeight = 34

        grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing

        grid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single

        grid.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(8, 31, 78)

        grid.ColumnHeadersDefaultCellStyle.ForeColor = Color.White

        grid.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 8, FontStyle.Bold)

        grid.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        grid.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False

        grid.DefaultCellStyle.Font = New Font("Cairo", 8, FontStyle.Regular)

        grid.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        grid.DefaultCellStyle.BackColor = Color.White

        grid.DefaultCellStyle.ForeColor = Color.FromArgb(35, 45, 60)

        grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(198, 239, 206)

        grid.DefaultCellStyle.SelectionForeColor = Color.FromArgb(0, 97, 0)

        grid.DefaultCellStyle.WrapMode = DataGridViewTriState.False

        grid.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 250, 253)

        grid.AlternatingRowsDefaultCellStyle.ForeColor = Color.FromArgb(35, 45, 60)

        grid.RowTemplate.Height = 28

    End Sub

#End Region

End Class
