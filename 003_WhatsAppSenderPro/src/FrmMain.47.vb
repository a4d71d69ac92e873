' Drives a USB fingerprint reader through its managed SDK, which is loaded at run time by
' reflection. It serves two jobs: enrolling a chosen finger of a student, and a separate reader
' window that captures a print and searches the stored templates for its owner. Both start paths
' run the same fixed sequence: load the SDK assembly, call Init, check the device count, open
' device 0, create the matching handle, read the image dimensions, size the buffers and start a
' 140 ms polling timer. Both close the reader on any failure. The capture fields and the last
' captured template are shared state that each entry point resets before capture begins.
' Identification reads every active template from SQL Server, scores each one with the SDK
' matcher, and keeps the top two scores to decide between a match, a miss and an ambiguous result.
Imports System.Data.SqlClient

Partial Public Class FrmMain
    Inherits Form

#Region "المتغيرات العامة والخصائص - Private Variables & Properties"
    ' اسم الطالب المختار لتسجيل البصمة

    ' لوحة حالة التسجيل في نافذة البصمة

    ' بدء تسجيل بصمة الطالب عبر قارئ USB للإصبع المحدد
    Private Sub StartStudentUsbFingerprintEnrollment(ByVal fingerIndex As Integer)

        ' A session that is already running is stopped first, so choosing another finger restarts
        ' capture for that finger instead of opening the reader a second time.
        If studentFingerprintEnrollmentBusy Then
            StopStudentUsbFingerprintEnrollment()
        End If

        HideStudentFingerprintInlineActionPanel()
        EnsureStudentFingerprintEnrollFormVisible()
        ' The modal's contact, national ID, name and device are copied into the shared capture
        ' fields. The saved flag and last template are cleared so nothing from an earlier capture
        ' carries over to this finger.
        studentFingerprintSelectedFingerIndex = fingerIndex
        studentFingerprintEnrollmentBusy = True
        zk9500StudentCaptureMode = True
        zk9500CaptureContactId = studentFingerprintModalContactId
        zk9500CaptureNationalId = studentFingerprintModalNationalId
        zk9500CaptureStudentName = selectedStudentFingerprintName
        zk9500CaptureDeviceId = studentFingerprintModalDeviceId
        zk9500CaptureFingerIndex = fingerIndex
        zk9500CaptureSaved = False
        zk9500LastTemplateBase64 = ""
        ' Runs after the selection fields are set, so it sees the new finger index and busy state.
        UpdateStudentFingerHotspots()

        ' Orange marks the starting state. The text turns blue once the timer is running, or red
        ' in the catch block.
        studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(245, 124, 0)
        studentFingerprintEnrollStatus.Text = "جارٍ تشغيل قارئ بصمة USB — ضع " & GetStudentFingerName(fingerIndex) & " على القارئ"

        Try
            ' Resets any earlier reader state before the SDK is loaded again, so this path can
            ' follow a stopped or failed session.
            CloseZk9500Reader()

            ' An empty path means the SDK file was not found. Throwing sends control to the catch
            ' block, which returns the enrollment form to its idle state.
            Dim sdkFile As String = FindZk9500ManagedSdkFile()
            If sdkFile = "" Then
                Throw New IO.FileNotFoundException("لم يتم العثور على libzkfpcsharp.dll." & vbCrLf & "انسخ ملفات مكتبة قارئ USB بجانب ملف تشغيل DRAVOVO.")
            End If

            ' The SDK type is resolved by name with throwOnError True and case-sensitive matching,
            ' so a wrong assembly throws here instead of returning Nothing.
            zk9500SdkAssembly = System.Reflection.Assembly.LoadFrom(sdkFile)
            zk9500SdkType = zk9500SdkAssembly.GetType("libzkfpcsharp.zkfp2", True, False)

            ' Init must return 0 before any other SDK call is made. Any other value is reported
            ' together with its code.
            Dim initResult As Integer = Convert.ToInt32(InvokeZk9500Sdk("Init"))
            If initResult <> 0 Then
                Throw New InvalidOperationException("فشلت تهيئة قارئ بصمة USB. رمز الخطأ: " & initResult.ToString())
            End If

            Dim deviceCount As Integer = Convert.ToInt32(InvokeZk9500Sdk("GetDeviceCount"))
            If deviceCount <= 0 Then
                Throw New InvalidOperationException("لم يتم العثور على قارئ بصمة USB متصل بالكمبيوتر.")
            End If

            ' Opens the first reader, at index 0. A zero handle means the open failed.
            zk9500DeviceHandle = CType(InvokeZk9500Sdk("OpenDevice", 0), IntPtr)
            If zk9500DeviceHandle = IntPtr.Zero Then
                Throw New InvalidOperationException("تعذر فتح قارئ بصمة USB.")
            End If

            ' DBInit creates the matching handle that is later passed to DBMatch. The image
            ' dimensions are read only after the device is open, and a non-positive width or
            ' height aborts the start.
            zk9500DbHandle = CType(InvokeZk9500Sdk("DBInit"), IntPtr)
            LoadZk9500ImageDimensions()

            If zk9500ImageWidth <= 0 OrElse zk9500ImageHeight <= 0 Then
                Throw New InvalidOperationException("تعذر قراءة أبعاد صورة البصمة من قارئ USB.")
            End If

            ' ReDim takes the upper bound, so width*height-1 gives a buffer of width*height bytes;
            ' for example, 300 by 400 gives 120000. The template buffer gets 2048 bytes, indices 0
            ' to 2047.
            ReDim zk9500CaptureBuffer(zk9500ImageWidth * zk9500ImageHeight - 1)
            ReDim zk9500TemplateBuffer(2047)

            ' A 140 ms interval polls about seven times a second. The timer is started last, so it
            ' never ticks before the buffers and handles exist.
            zk9500CaptureTimer = New Timer() With {
                .Interval = 140
            }
            AddHandler zk9500CaptureTimer.Tick, AddressOf Zk9500CaptureTimer_Tick
            zk9500CaptureTimer.Start()

            studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(35, 105, 190)
            studentFingerprintEnrollStatus.Text = "ضع " & GetStudentFingerName(fingerIndex) & " على قارئ بصمة USB — ويمكنك اختيار إصبع آخر قبل الالتقاط"

        Catch ex As Exception
            ' On failure the reader is closed and the busy flag and finger selection (-1) are
            ' reset, so the next click starts a fresh session. The status keeps the exception
            ' text.
            CloseZk9500Reader()
            studentFingerprintEnrollmentBusy = False
            studentFingerprintSelectedFingerIndex = -1
            UpdateStudentFingerHotspots()
            studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(210, 55, 65)
            studentFingerprintEnrollStatus.Text = "تعذر تشغيل قارئ بصمة USB: " & ex.Message
            EnsureStudentFingerprintEnrollFormVisible()
        End Try
    End Sub

    ' إيقاف جلسة تسجيل البصمة (عند إغلاق أو إلغاء التسجيل)
    Private Sub StopStudentUsbFingerprintEnrollment()
        ' Closes the reader first, then clears the student capture flags and the busy flag,
        ' leaving the next start free to open a new session.
        CloseZk9500Reader()

        zk9500StudentCaptureMode = False
        zk9500CaptureSaved = False

        studentFingerprintEnrollmentBusy = False
    End Sub

#End Region

#Region "متغيرات وخصائص نافذة اختبار قارئ ZK9500 - ZK9500 Reader Test Window"
    ' مكتبة المصنع المُجمّعة مسبقًا (Managed wrapper) لقارئ البصمة ZK9500 عبر USB
    Private btnZk9500CompareHaifa As Button

    ' وضع تسجيل بصمة الطالب في قاعدة البيانات

#End Region

#Region "نافذة اختبار قارئ ZK9500 والتعرف على الطالب - ZK9500 Reader Test & Identification"

    ' عرض نافذة اختبار قارئ البصمة أو تسجيل بصمة الطالب
    Private Sub ShowZK9500UsbReaderTest(Optional ByVal studentCaptureMode As Boolean = False, Optional ByVal contactId As Integer = 0, Optional ByVal nationalId As String = "", Optional ByVal studentName As String = "", Optional ByVal deviceId As Integer = 0, Optional ByVal fingerIndex As Integer = -1)
        ' The capture fields are set before the existing-window check, so reusing an open window
        ' still updates them, but its header and note text are not rebuilt.
        zk9500StudentCaptureMode = studentCaptureMode
        zk9500CaptureContactId = contactId
        zk9500CaptureNationalId = nationalId.Trim()
        zk9500CaptureStudentName = studentName.Trim()
        zk9500CaptureDeviceId = deviceId
        zk9500CaptureFingerIndex = fingerIndex
        zk9500CaptureSaved = False
        zk9500LastTemplateBase64 = ""

        ' Only one reader window exists at a time. A live one is brought forward and the method
        ' returns.
        If zk9500ReaderForm IsNot Nothing AndAlso Not zk9500ReaderForm.IsDisposed Then
            zk9500ReaderForm.Activate()
            Return
        End If

        zk9500ReaderForm = New Form()
        ' The title, header, note and the visibility of the identification button all depend on
        ' the capture mode set above.
        zk9500ReaderForm.Text = If(zk9500StudentCaptureMode, "تسجيل بصمة الطالب بواسطة USB", "اختبار قارئ البصمة USB ZK9500")
        zk9500ReaderForm.StartPosition = FormStartPosition.CenterParent
        zk9500ReaderForm.Size = New Size(760, 610)
        zk9500ReaderForm.MinimumSize = New Size(700, 560)
        zk9500ReaderForm.FormBorderStyle = FormBorderStyle.FixedDialog
        zk9500ReaderForm.MaximizeBox = False
        zk9500ReaderForm.MinimizeBox = False
        zk9500ReaderForm.ShowInTaskbar = False
        zk9500ReaderForm.BackColor = Color.White
        ' With RightToLeftLayout on, the absolute locations below are mirrored, so X positions
        ' count from the right edge.
        zk9500ReaderForm.RightToLeft = RightToLeft.Yes
        zk9500ReaderForm.RightToLeftLayout = True

        Dim headerPanel As New Panel()
        headerPanel.Dock = DockStyle.Top
        headerPanel.Height = 78
        headerPanel.BackColor = Color.FromArgb(35, 45, 65)

        Dim headerLabel As New Label()
        headerLabel.Dock = DockStyle.Fill
        If zk9500StudentCaptureMode Then
            headerLabel.Text = "تسجيل بصمة الطالب بواسطة USB ZK9500" & vbCrLf & zk9500CaptureStudentName & " — " & GetStudentFingerName(zk9500CaptureFingerIndex)
        Else
            headerLabel.Text = "قارئ البصمة USB ZK9500" & vbCrLf & "اختبار الاتصال والتقاط البصمة دون تغيير البيانات الحالية"
        End If
        headerLabel.Font = New Font("Cairo", 12.0F, FontStyle.Bold)
        headerLabel.ForeColor = Color.White
        headerLabel.TextAlign = ContentAlignment.MiddleCenter
        headerPanel.Controls.Add(headerLabel)

        Dim picturePanel As New Panel()
        picturePanel.Size = New Size(330, 390)
        picturePanel.Location = New Point(390, 100)
        picturePanel.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        picturePanel.BackColor = Color.FromArgb(235, 238, 243)
        picturePanel.Padding = New Padding(2)

        ' Zoom fits the reader image to the panel while keeping its aspect ratio, whatever the
        ' image size.
        picZk9500Fingerprint = New PictureBox()
        picZk9500Fingerprint.Dock = DockStyle.Fill
        picZk9500Fingerprint.BackColor = Color.White
        picZk9500Fingerprint.SizeMode = PictureBoxSizeMode.Zoom
        picturePanel.Controls.Add(picZk9500Fingerprint)

        lblZk9500Status = New Label()
        lblZk9500Status.Location = New Point(30, 112)
        lblZk9500Status.Size = New Size(330, 80)
        lblZk9500Status.Font = New Font("Cairo", 10.0F, FontStyle.Bold)
        lblZk9500Status.ForeColor = Color.FromArgb(90, 100, 115)
        lblZk9500Status.TextAlign = ContentAlignment.MiddleRight
        lblZk9500Status.Text = "الحالة: جاهز لبدء الاختبار"

        lblZk9500TemplateInfo = New Label()
        lblZk9500TemplateInfo.Location = New Point(30, 205)
        lblZk9500TemplateInfo.Size = New Size(330, 95)
        lblZk9500TemplateInfo.Font = New Font("Cairo", 9.0F, FontStyle.Regular)
        lblZk9500TemplateInfo.ForeColor = Color.FromArgb(90, 100, 115)
        lblZk9500TemplateInfo.TextAlign = ContentAlignment.TopRight
        lblZk9500TemplateInfo.Text = "لم يتم التقاط قالب بعد." & vbCrLf & "ضع إصبعك على القارئ بعد تشغيله."

        btnZk9500Start = CreateZk9500Button("تشغيل القارئ", Color.FromArgb(0, 150, 90))
        btnZk9500Start.Location = New Point(220, 325)
        AddHandler btnZk9500Start.Click, AddressOf btnZk9500Start_Click

        btnZk9500Stop = CreateZk9500Button("إيقاف القارئ", Color.FromArgb(220, 70, 70))
        btnZk9500Stop.Location = New Point(70, 325)
        ' Stop starts disabled and is enabled only after the reader opens successfully.
        btnZk9500Stop.Enabled = False
        AddHandler btnZk9500Stop.Click, AddressOf btnZk9500Stop_Click

        ' The identification button is hidden in enrollment mode and starts disabled until a
        ' template is available.
        btnZk9500CompareHaifa = CreateZk9500Button("التعرف على الطالب", Color.FromArgb(123, 31, 162))
        btnZk9500CompareHaifa.Location = New Point(70, 375)
        btnZk9500CompareHaifa.Size = New Size(290, 40)
        btnZk9500CompareHaifa.Enabled = False
        btnZk9500CompareHaifa.Visible = Not zk9500StudentCaptureMode
        AddHandler btnZk9500CompareHaifa.Click, AddressOf btnZk9500CompareHaifa_Click

        Dim noteLabel As New Label()
        noteLabel.Location = New Point(30, 425)
        noteLabel.Size = New Size(330, 80)
        noteLabel.Font = New Font("Cairo", 8.5F, FontStyle.Regular)
        noteLabel.ForeColor = Color.FromArgb(120, 125, 135)
        noteLabel.TextAlign = ContentAlignment.MiddleRight
        If zk9500StudentCaptureMode Then
            noteLabel.Text = "سيتم حفظ القالب بعد أول قراءة ناجحة للإصبع المحدد. الحفظ يتم في قاعدة البيانات للجهاز المختار، ولا يتم إرساله إلى جهاز الشبكة في هذه الخطوة."
        Else
            noteLabel.Text = "هذا اختبار آمن فقط. يتم عرض الصورة وقراءة القالب في الذاكرة، ولا يتم حفظه في قاعدة البيانات أو إرساله إلى أجهزة الدوام."
        End If

        Dim closeButton As Button = CreateZk9500Button("إغلاق", Color.FromArgb(35, 45, 65))
        closeButton.Location = New Point(30, 505)
        AddHandler closeButton.Click, Sub(clickSender As Object, clickArgs As EventArgs)
                                          CloseZk9500ReaderWindow()
                                      End Sub

        AddHandler zk9500ReaderForm.FormClosed, AddressOf Zk9500ReaderForm_FormClosed

        ' The docked header is added first; the other controls are placed by absolute location.
        zk9500ReaderForm.Controls.Add(headerPanel)
        zk9500ReaderForm.Controls.Add(picturePanel)
        zk9500ReaderForm.Controls.Add(lblZk9500Status)
        zk9500ReaderForm.Controls.Add(lblZk9500TemplateInfo)
        zk9500ReaderForm.Controls.Add(btnZk9500Start)
        zk9500ReaderForm.Controls.Add(btnZk9500Stop)
        zk9500ReaderForm.Controls.Add(btnZk9500CompareHaifa)
        zk9500ReaderForm.Controls.Add(noteLabel)
        zk9500ReaderForm.Controls.Add(closeButton)
        ' ShowDialog blocks until the window closes, so control returns to the caller only after
        ' that.
        zk9500ReaderForm.ShowDialog(Me)
    End Sub

    ' إنشاء زر بتنسيق موحد لنافذة القارئ
    Private Function CreateZk9500Button(ByVal buttonText As String, ByVal buttonColor As Color) As Button
        ' Gives every reader-window button the same look: flat, borderless, white text on the
        ' given color, 140 by 40 unless resized afterwards.
        Dim btn As New Button() With {
            .Text = buttonText,
            .Size = New Size(140, 40),
            .Font = New Font("Cairo", 9.5F, FontStyle.Bold),
            .BackColor = buttonColor,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand
        }
        btn.FlatAppearance.BorderSize = 0
        Return btn
    End Function

    ' تشغيل قارئ البصمة من نافذة الاختبار
    Private Sub btnZk9500Start_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Start is disabled during initialization so a second click cannot begin another open.
            ' The catch block re-enables it.
            btnZk9500Start.Enabled = False
            SetZk9500Status("جاري تهيئة قارئ ZK9500...", Color.FromArgb(245, 124, 0))

            ' Follows the same start sequence as enrollment. This path terminates the SDK itself
            ' before throwing when no device is found or opening fails, and it reports errors in a
            ' message box rather than an enrollment status label.
            Dim sdkFile As String = FindZk9500ManagedSdkFile()
            If sdkFile = "" Then
                Throw New IO.FileNotFoundException("لم يتم العثور على libzkfpcsharp.dll." & vbCrLf & "انسخ ملفات مجلد C#\lib بجانب ملف تشغيل DRAVOVO.")
            End If

            zk9500SdkAssembly = System.Reflection.Assembly.LoadFrom(sdkFile)
            zk9500SdkType = zk9500SdkAssembly.GetType("libzkfpcsharp.zkfp2", True, False)

            Dim initResult As Integer = Convert.ToInt32(InvokeZk9500Sdk("Init"))
            If initResult <> 0 Then
                Throw New InvalidOperationException("فشلت تهيئة مكتبة ZKFinger. رمز الخطأ: " & initResult.ToString())
            End If

            If Convert.ToInt32(InvokeZk9500Sdk("GetDeviceCount")) <= 0 Then
                SafeTerminateZk9500Sdk()
                Throw New InvalidOperationException("لم يتم العثور على قارئ ZK9500 متصل بالكمبيوتر.")
            End If

            zk9500DeviceHandle = CType(InvokeZk9500Sdk("OpenDevice", 0), IntPtr)
            If zk9500DeviceHandle = IntPtr.Zero Then
                SafeTerminateZk9500Sdk()
                Throw New InvalidOperationException("تعذر فتح قارئ ZK9500.")
            End If

            zk9500DbHandle = CType(InvokeZk9500Sdk("DBInit"), IntPtr)
            LoadZk9500ImageDimensions()

            If zk9500ImageWidth <= 0 OrElse zk9500ImageHeight <= 0 Then
                Throw New InvalidOperationException("تعذر قراءة أبعاد صورة البصمة من القارئ.")
            End If

            ReDim zk9500CaptureBuffer(zk9500ImageWidth * zk9500ImageHeight - 1)
            ReDim zk9500TemplateBuffer(2047)

            zk9500CaptureTimer = New Timer() With {
                .Interval = 140
            }
            AddHandler zk9500CaptureTimer.Tick, AddressOf Zk9500CaptureTimer_Tick
            zk9500CaptureTimer.Start()

            ' Stop is enabled only here, after the timer is running.
            btnZk9500Stop.Enabled = True
            SetZk9500Status("تم الاتصال بنجاح. ضع إصبعك على القارئ.", Color.FromArgb(0, 150, 90))

        Catch ex As Exception
            ' Any failure closes the reader and restores the button pair to Start enabled and Stop
            ' disabled.
            CloseZk9500Reader()
            btnZk9500Start.Enabled = True
            btnZk9500Stop.Enabled = False
            SetZk9500Status("فشل تشغيل القارئ", Color.FromArgb(220, 70, 70))
            AppMsg.Error("تعذر تشغيل قارئ ZK9500:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ' إيقاف قارئ البصمة من نافذة الاختبار
    Private Sub btnZk9500Stop_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Returns the buttons to their idle pair after the reader is closed.
        CloseZk9500Reader()
        btnZk9500Start.Enabled = True
        btnZk9500Stop.Enabled = False
        SetZk9500Status("تم إيقاف القارئ بأمان", Color.FromArgb(90, 100, 115))
    End Sub

    ' التعرف على الطالب من آخر بصمة ملتقطة
    Private Sub btnZk9500CompareHaifa_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Identification needs both a captured template and the matching handle created by DBInit.
        ' If either is missing, the method stops here with a warning.
        If String.IsNullOrWhiteSpace(zk9500LastTemplateBase64) Then
            AppMsg.Warning("ضع الإصبع على القارئ أولًا، ثم اضغط زر التعرف على الطالب.")
            Return
        End If

        If zk9500DbHandle = IntPtr.Zero Then
            AppMsg.Warning("محرك مطابقة البصمات غير مهيأ." & vbCrLf & "أوقف القارئ ثم شغّله من جديد.")
            Return
        End If

        If btnZk9500CompareHaifa IsNot Nothing Then
            ' The button stays disabled while searching, so repeated clicks cannot start
            ' overlapping searches. Finally re-enables it only if a template is still present, and
            ' it runs for every Return inside the Try.
            btnZk9500CompareHaifa.Enabled = False
        End If

        Try
            SetZk9500Status("جاري البحث عن صاحب البصمة...", Color.FromArgb(245, 124, 0))

            Dim result As UsbFingerprintIdentificationResult = IdentifyStudentByUsbFingerprint(zk9500LastTemplateBase64)

            ' Results are checked in order: error, ambiguous, no match, then success. An ambiguous
            ' result also has IsMatched False, so the ambiguity check must come before the miss
            ' check.
            If result.ErrorMessage <> "" Then
                SetZk9500Status("فشل التعرف على البصمة", Color.FromArgb(220, 70, 70))
                AppMsg.Error(result.ErrorMessage)
                Return
            End If

            If result.IsAmbiguous Then
                SetZk9500Status("النتيجة غير حاسمة، أعد وضع الإصبع", Color.FromArgb(245, 124, 0))
                AppMsg.Warning("ظهرت أكثر من نتيجة متقاربة." & vbCrLf & "يرجى رفع الإصبع ووضعه مرة أخرى بشكل مستقيم وكامل." & vbCrLf & vbCrLf & "أعلى درجة: " & result.Score.ToString() & vbCrLf & "ثاني أعلى درجة: " & result.SecondBestScore.ToString())
                Return
            End If

            If Not result.IsMatched Then
                SetZk9500Status("لم يتم التعرف على البصمة", Color.FromArgb(220, 70, 70))
                ' A miss reports the best score, the threshold and the number of compared
                ' templates, so a near miss can be told apart from an empty comparison.
                AppMsg.Warning("لم يتم العثور على طالب مطابق." & vbCrLf & vbCrLf & "أعلى درجة ظهرت: " & result.Score.ToString() & vbCrLf & "الحد المطلوب: " & ZK9500_MATCH_THRESHOLD.ToString() & vbCrLf & vbCrLf & "عدد القوالب التي تمت مقارنتها: " & result.ComparedTemplatesCount.ToString())
                Return
            End If

            SetZk9500Status("تم التعرف على الطالب: " & result.StudentName, Color.FromArgb(0, 150, 90))

            Dim message As String = "تم التعرف على صاحب البصمة بنجاح." & vbCrLf & vbCrLf & "اسم الطالب: " & result.StudentName & vbCrLf & "رقم الهوية: " & result.NationalID & vbCrLf & "الإصبع المطابق: " & result.FingerName & vbCrLf & "درجة المطابقة: " & result.Score.ToString() & vbCrLf & "الجهاز المسجل منه: " & result.DeviceName & vbCrLf & vbCrLf & "عدد القوالب التي تمت مقارنتها: " & result.ComparedTemplatesCount.ToString()
            ShowMetaResponseDialog("نتيجة التعرف على الطالب", message)
            Return

        Catch ex As Exception
            SetZk9500Status("فشل التعرف على البصمة", Color.FromArgb(220, 70, 70))
            AppMsg.Error("تعذر تنفيذ عملية التعرف:" & vbCrLf & ex.Message)
            Return
        Finally
            If btnZk9500CompareHaifa IsNot Nothing Then
                btnZk9500CompareHaifa.Enabled = Not String.IsNullOrWhiteSpace(zk9500LastTemplateBase64)
            End If
        End Try
    End Sub

    ' مقارنة القالب الملتقط مع جميع قوالب البصمات الفعالة في قاعدة البيانات
    Private Function IdentifyStudentByUsbFingerprint(ByVal capturedTemplateBase64 As String) As UsbFingerprintIdentificationResult
        ' Every path returns this result object. Failures set ErrorMessage instead of throwing,
        ' and the outer catch turns unexpected errors, such as a failed connection, into a
        ' message.
        Dim result As New UsbFingerprintIdentificationResult()

        Try
            If String.IsNullOrWhiteSpace(capturedTemplateBase64) Then
                result.ErrorMessage = "لا يوجد قالب بصمة ملتقط للمقارنة."
                Return result
            End If

            If zk9500DbHandle = IntPtr.Zero Then
                result.ErrorMessage = "محرك مطابقة البصمات غير مهيأ."
                Return result
            End If

            Dim capturedBytes As Byte()
            Dim bestScore As Integer
            Dim secondBestScore As Integer

            Try
                ' An undecodable captured template is reported separately from database or
                ' matching errors.
                capturedBytes = Convert.FromBase64String(capturedTemplateBase64)
            Catch ex As Exception
                result.ErrorMessage = "تعذر تحويل قالب بصمة قارئ USB."
                Return result
            End Try

            ' Both scores start at Integer.MinValue, so the first compared template always becomes
            ' the best.
            bestScore = Integer.MinValue
            secondBestScore = Integer.MinValue

            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()

                ' Reads only templates that have data and whose fingerprint and contact rows are
                ' active, with NULL counted as active. The device join is optional and falls back
                ' to a default name. Ordering by contact and then finger decides which row wins
                ' when scores are equal.
                Dim sql As String = "SELECT SF.ContactID, SF.FingerIndex, SF.TemplateData, ISNULL(WC.FullName, N'') AS FullName, ISNULL(WC.NationalID, N'') AS NationalID, ISNULL(FD.DeviceName, N'جهاز غير محدد') AS DeviceName FROM StudentFingerprints SF INNER JOIN WhatsAppContacts WC ON WC.ContactID = SF.ContactID LEFT JOIN FingerprintDevices FD ON FD.DeviceID = SF.DeviceID WHERE SF.TemplateData IS NOT NULL AND DATALENGTH(SF.TemplateData) > 0 AND ISNULL(SF.IsActive, 1) = 1 AND ISNULL(WC.IsActive, 1) = 1 ORDER BY SF.ContactID, SF.FingerIndex"

                Using cmd As New SqlCommand(sql, conn)
                    cmd.CommandTimeout = 60

                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        While reader.Read()
                            Dim storedBytes As Byte()
                            ' The total counts every row read, including rows that are rejected
                            ' later.
                            result.TotalTemplatesCount += 1
                            storedBytes = CType(reader("TemplateData"), Byte())

                            Try
                                ' A row whose template converts to nothing, or whose processing
                                ' throws, is counted as rejected and skipped instead of ending the
                                ' search.
                                Dim storedTemplate As Byte() = ConvertStoredFingerprintTemplate(storedBytes)
                                If storedTemplate Is Nothing OrElse storedTemplate.Length = 0 Then
                                    result.RejectedTemplatesCount += 1
                                    Continue While
                                End If

                                ' DBMatch compares the captured bytes with the stored template
                                ' using the handle from DBInit. Only calls that return are counted
                                ' as compared.
                                Dim matchArgs As Object() = New Object() {zk9500DbHandle, capturedBytes, storedTemplate}
                                Dim score As Integer = Convert.ToInt32(InvokeZk9500Sdk("DBMatch", matchArgs))
                                result.ComparedTemplatesCount += 1

                                ' Keeps the top two scores. A new best pushes the old best
                                ' down to second. The student fields follow only the best row.
                                ' A score equal to the best is not a new best, so the earlier
                                ' row in query order keeps the match. The second best only
                                ' counts templates of a different student.
                                Dim rowContactId As Integer = Convert.ToInt32(reader("ContactID"))
                                ' For example, scores A:60, B:85, A:90 in that order give best 90
                                ' for A and second 85 for B. The order A:60, A:90 leaves second at
                                ' MinValue, which is later reported as 0.
                                If score > bestScore Then
                                    If rowContactId <> result.ContactID Then
                                        secondBestScore = bestScore
                                    End If
                                    bestScore = score
                                    result.ContactID = rowContactId
                                    result.StudentName = reader("FullName").ToString().Trim()
                                    result.NationalID = reader("NationalID").ToString().Trim()
                                    result.FingerIndex = Convert.ToInt32(reader("FingerIndex"))
                                    result.FingerName = GetStudentFingerName(result.FingerIndex)
                                    result.DeviceName = reader("DeviceName").ToString().Trim()
                                ElseIf score > secondBestScore AndAlso rowContactId <> result.ContactID Then
                                    secondBestScore = score
                                End If
                            Catch ex As Exception
                                result.RejectedTemplatesCount += 1
                            End Try
                        End While
                    End Using
                End Using
            End Using

            ' Having no rows at all and having rows that all failed conversion or matching produce
            ' different messages.
            If result.TotalTemplatesCount = 0 Then
                result.ErrorMessage = "لا توجد قوالب بصمات فعالة في قاعدة البيانات."
                Return result
            End If

            If result.ComparedTemplatesCount = 0 Then
                result.ErrorMessage = "تم العثور على " & result.TotalTemplatesCount.ToString() & " قالب بصمة، لكن محرك المطابقة لم يتمكن من معالجة أي قالب."
                Return result
            End If

            If bestScore = Integer.MinValue Then
                bestScore = 0
            End If

            ' A second score that never changed is reported as 0. For example, a single compared
            ' template scoring 70 gives best 70 and second 0.
            If secondBestScore = Integer.MinValue Then
                secondBestScore = 0
            End If

            result.Score = bestScore
            result.SecondBestScore = secondBestScore

            ' A best score below the threshold is a miss, whatever the second score is.
            If bestScore < ZK9500_MATCH_THRESHOLD Then
                result.IsMatched = False
                Return result
            End If

            ' A match is ambiguous only when the runner-up also reaches the threshold and trails
            ' by less than the minimum difference. For example, best 80 and second 72 are
            ' ambiguous only if 72 meets the threshold and 8 is below the required gap.
            If secondBestScore >= ZK9500_MATCH_THRESHOLD AndAlso bestScore - secondBestScore < ZK9500_MIN_SCORE_DIFFERENCE Then
                result.IsAmbiguous = True
                result.IsMatched = False
                Return result
            End If

            result.IsMatched = True
            Return result

        Catch ex As Exception
            result.IsMatched = False
            result.ErrorMessage = "تعذر تنفيذ عملية التعرف على البصمة:" & vbCrLf & ex.Message
            Return result
        End Try
    End Function

    ' تحويل القالب المخزن: إن كان نص Base64 يتم فكه، وإلا يُعاد كما هو
    Private Function ConvertStoredFingerprintTemplate(ByVal storedBytes As Byte()) As Byte()
        ' Missing or empty data returns Nothing, which the caller counts as rejected.
        If storedBytes Is Nothing OrElse storedBytes.Length = 0 Then
            Return Nothing
        End If

        Try
            ' The stored bytes are first read as UTF-8 text and decoded as Base64. If that throws
            ' or yields nothing, the original bytes are returned unchanged and used as a binary
            ' template.
            Dim text As String = System.Text.Encoding.UTF8.GetString(storedBytes).Trim()
            If Not String.IsNullOrWhiteSpace(text) Then
                Dim decoded As Byte() = Convert.FromBase64String(text)
                If decoded IsNot Nothing AndAlso decoded.Length > 0 Then
                    Return decoded
                End If
            End If
        Catch ex As Exception
        End Try

        Return storedBytes
    End Function

#End Region

End Class
