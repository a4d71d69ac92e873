' A two-step WinForms user control for sending one message to many students: step 1 moves students
' into a selected list, and step 2 composes the message and sends it. Each change of step discards
' the whole control tree and rebuilds it through BuildScreen, and currentStep decides what
' BuildStepContent draws. Data that must survive a rebuild lives in fields such as
' selectedStudents, the attachment fields and the attendance fields, while the control fields are
' replaced on every rebuild. In attendance mode, which ConfigureAttendanceNotifications must set
' before Load, the control opens on step 2 with the recipients already selected and default text
' filled in. After a send, the control either loads a queued second batch or raises
' AttendanceWorkflowClosed.
Imports System.Data.OleDb
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.DataVisualization.Charting
Imports ClosedXML.Excel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class UC_SendUnifiedMessage
    Inherits System.Windows.Forms.UserControl

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Base address of the local web service that the WhatsApp sending code targets; it is a
    ''' loopback endpoint, so that service must run on the same machine.
    ''' </summary>
    Private Const WhatsAppWebServiceUrl As String = "http://127.0.0.1:7078"
    ''' <summary>
    ''' Raised once the last attendance batch is finished, either directly or through the deferred
    ''' continuation; the host is expected to close the workflow on it.
    ''' </summary>
    Public Event AttendanceWorkflowClosed As EventHandler
    ''' <summary>
    ''' Raised after LoadNextAttendanceNotificationBatch has rebuilt the screen for the second
    ''' batch, so the host can update its own view of the current step.
    ''' </summary>
    Public Event AttendanceNotificationStepChanged As EventHandler
    Public Event BackRequested As EventHandler

    Private pnlRoot As Panel
    Private pnlHeader As Panel
    Private pnlSteps As Panel
    Private pnlContent As Panel
    Private pnlFooter As Panel

    Private pnlStudentsCard As Panel
    Private pnlSelectedCard As Panel
    Private pnlTransferCard As Panel
    Private pnlAttachmentBox As Panel
    Private pnlSendMethods As FlowLayoutPanel

    Private cmbGrade As ComboBox
    Private cmbClass As ComboBox
    Private txtSearch As TextBox

    Private lblStudentsCount As Label
    Private dgvStudents As DataGridView
    Private dgvSelected As DataGridView
    Private lblSelectedCount As Label
    Private lblSelectedBadge As Label

    Private btnAddSelected As Button
    Private btnAddAll As Button
    Private btnRemoveSelected As Button
    Private btnRemoveAll As Button
    Private btnClearSelected As Button

    Private cmbTemplate As ComboBox
    Private txtTitle As TextBox
    Private txtBody As TextBox
    Private cmbMessageVariable As ComboBox
    Private btnInsertVariable As Button
    Private lastMessageEditor As TextBox

    Private cmbImportance As ComboBox
    Private cmbContentType As ComboBox
    Private chkRequireAck As CheckBox
    Private btnAttachment As Button

    Private chkApp As CheckBox
    Private chkWhatsApp As CheckBox
    Private chkWhatsAppCloud As CheckBox
    Private chkSms As CheckBox

    Private btnSend As Button
    Private btnNext As Button
    Private btnPrevious As Button
    Private btnCancel As Button
    Private lblResult As Label

    Private lblSummaryStudents As Label
    Private lblSummaryGrade As Label
    Private lblSummaryMethod As Label
    Private lblSummaryContent As Label
    Private lblSummaryAck As Label

    Private chkHeaderSelectAll As CheckBox
    Private isHeaderSelectAllChanging As Boolean = False
    Private isBulkSelectingStudents As Boolean = False

    Private dtStudents As DataTable
    ''' <summary>
    ''' Recipients chosen for sending; it survives BuildScreen rebuilds, which is what lets the step
    ''' 2 screen show the students picked in step 1.
    ''' </summary>
    Private selectedStudents As New List(Of SelectedStudentInfo)

    Private attendanceNotificationMode As Boolean = False
    Private attendanceNotificationType As String = ""
    Private attendanceNotificationDate As Date = Date.Today
    Private attendanceSchoolName As String = ""
    ''' <summary>
    ''' Recipients of the batch now on screen; ConfigureAttendanceNotifications and
    ''' LoadNextAttendanceNotificationBatch replace it with a fresh list rather than sharing the
    ''' caller's list.
    ''' </summary>
    Private attendanceRecipients As New List(Of AttendanceRecipient)
    Private attendanceNextNotificationType As String = ""
    ''' <summary>
    ''' Recipients queued for the second batch; this list, together with
    ''' attendanceNextNotificationType, is consumed once by LoadNextAttendanceNotificationBatch and
    ''' then emptied.
    ''' </summary>
    Private attendanceNextRecipients As New List(Of AttendanceRecipient)
    Private attendanceReviewBackAction As Action = Nothing
    ''' <summary>
    ''' Set while a continuation is queued, so that repeated completion calls before it runs do not
    ''' queue it twice.
    ''' </summary>
    Private attendanceContinuationPending As Boolean = False

    Private lblSummaryStudentsTitle As Label
    Private lblSummaryStudentsValue As Label
    Private lblSummaryImportanceTitle As Label
    Private lblSummaryImportanceValue As Label
    Private lblSummaryContentTitle As Label
    Private lblSummaryContentValue As Label
    Private lblSummaryAckTitle As Label
    Private lblSummaryAckValue As Label
    Private lblSummaryMethodTitle As Label
    Private lblSummaryMethodValue As Label

    Private pnlMessagePreviewFrame As Panel
    Private txtMessagePreview As TextBox
    Private lblMessagePreviewTitle As Label
    Private btnSaveTemplate As Button

    ''' <summary>
    ''' Attachment state is held in fields rather than controls, so it outlives screen rebuilds; the
    ''' empty strings and zero size mean no file is chosen or uploaded.
    ''' </summary>
    Private selectedAttachmentLocalPath As String = ""
    Private uploadedAttachmentUrl As String = ""
    Private uploadedAttachmentType As String = ""
    Private uploadedAttachmentFileName As String = ""
    Private uploadedAttachmentOriginalFileName As String = ""
    Private uploadedAttachmentContentType As String = ""
    Private uploadedAttachmentSizeBytes As Long = 0
    Private chkRequireReply As CheckBox
    Private isLoadingFilters As Boolean = False

    ''' <summary>
    ''' Current wizard step: 1 builds the recipients screen, and any other value builds the message
    ''' screen. The steps bar also reads it to mark step 1 done once this value is above 1.
    ''' </summary>
    Private currentStep As Integer = 1

    Private ReadOnly Navy As Color = Color.FromArgb(35, 45, 65)
    Private ReadOnly PageBack As Color = Color.FromArgb(245, 247, 250)
    Private ReadOnly BorderClr As Color = Color.FromArgb(220, 225, 235)
    Private ReadOnly SoftBorder As Color = Color.FromArgb(226, 232, 242)
    Private ReadOnly Green As Color = Color.FromArgb(0, 150, 90)
    Private ReadOnly Blue As Color = Color.FromArgb(25, 105, 190)
    Private ReadOnly Red As Color = Color.FromArgb(230, 60, 60)
    Private ReadOnly TextMuted As Color = Color.FromArgb(120, 130, 145)
    Private ReadOnly LightBlue As Color = Color.FromArgb(235, 243, 255)
    Private pnlAttendanceModeBanner As Panel
    Private lblAttendanceModeBannerTitle As Label
    Private lblAttendanceModeBannerHint As Label

    Private Const SearchPlaceholder As String = "بحث باسم الطالب أو رقم الهوية..."


    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Standard designer dispose pattern: the Finally block ensures the base control is
        ' disposed even if disposing the component container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0F, 19.0F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "UC_SendUnifiedMessage"
        Me.ResumeLayout(False)
    End Sub

    Private Sub UC_SendUnifiedMessage_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.RightToLeft = RightToLeft.Yes
        Me.BackColor = PageBack
        ' The recipients are converted before BuildScreen so that the step 2 screen is built with
        ' selectedStudents already filled. Attendance mode must therefore be configured before
        ' Load fires, or this branch is skipped.
        If attendanceNotificationMode Then
            PrepareAttendanceSelectedStudents(attendanceRecipients)
            currentStep = 2
        Else
            currentStep = 1
        End If
        BuildScreen()
        LoadStudents()
        ' Defaults are applied only after BuildScreen, because they write into txtTitle, txtBody
        ' and the combo boxes that BuildScreen creates.
        If attendanceNotificationMode Then
            ApplyAttendanceMessageDefaults()
        End If
    End Sub

    ''' <summary>
    ''' Switches the control into attendance mode and stores a first batch and an optional second
    ''' batch. It copies both recipient lists into new lists, so later Add or Remove calls on the
    ''' caller's lists do not change what is sent. Dates are cut to the day.
    ''' </summary>
    Public Sub ConfigureAttendanceNotifications(notificationType As String,
                                                attendanceDate As Date,
                                                schoolName As String,
                                                recipients As List(Of AttendanceRecipient),
                                                Optional nextNotificationType As String = "",
                                                Optional nextRecipients As List(Of AttendanceRecipient) = Nothing)
        attendanceNotificationMode = True
        attendanceNotificationType = notificationType.Trim()
        attendanceNotificationDate = attendanceDate.Date
        attendanceSchoolName = schoolName.Trim()
        attendanceRecipients = New List(Of AttendanceRecipient)()
        If recipients IsNot Nothing Then attendanceRecipients.AddRange(recipients)
        attendanceNextNotificationType = nextNotificationType.Trim()
        attendanceNextRecipients = New List(Of AttendanceRecipient)()
        If nextRecipients IsNot Nothing Then attendanceNextRecipients.AddRange(nextRecipients)
    End Sub

    ''' <summary>
    ''' A supplied action takes priority over the BackRequested event when the user asks to return
    ''' to the attendance review.
    ''' </summary>
    Public Sub ConfigureAttendanceReviewBackAction(backAction As Action)
        attendanceReviewBackAction = backAction
    End Sub

    Private Sub RequestAttendanceReview()
        If attendanceReviewBackAction IsNot Nothing Then
            attendanceReviewBackAction.Invoke()
        Else
            RaiseEvent BackRequested(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds selectedStudents from scratch; a null list leaves it empty. It skips null entries
    ''' and any entry whose ServerStudentId is zero or negative. LateMinutes is clamped at zero, so
    ''' -5 becomes 0 and 12 stays 12, and the attendance date keeps only its day part.
    ''' </summary>
    Private Sub PrepareAttendanceSelectedStudents(recipients As List(Of AttendanceRecipient))
        selectedStudents.Clear()
        If recipients Is Nothing Then Exit Sub

        For Each recipient In recipients
            If recipient Is Nothing OrElse recipient.ServerStudentId <= 0 Then Continue For
            selectedStudents.Add(New SelectedStudentInfo With {
                .ServerStudentId = recipient.ServerStudentId,
                .StudentName = recipient.StudentName,
                .MobileNumber = recipient.MobileNumber,
                .NationalID = recipient.NationalID,
                .GradeName = recipient.GradeName,
                .ClassName = recipient.ClassName,
                .AttendanceDate = recipient.AttendanceDate.Date,
                .AttendanceStatus = recipient.AttendanceStatus,
                .FirstPunchTime = recipient.FirstPunchTime,
                .LateMinutes = Math.Max(0, recipient.LateMinutes),
                .SchoolName = recipient.SchoolName
            })
        Next
    End Sub

    ''' <summary>
    ''' Fills in the message for the current attendance batch, and does nothing until the editors
    ''' exist. With the META provider it tries the named template for the absent or late type. In
    ''' WEB mode, or when no template is found, it writes fallback text with brace placeholders. For
    ''' example, META with a late batch and no "student_late" template still gets the late fallback
    ''' text.
    ''' </summary>
    Private Sub ApplyAttendanceMessageDefaults()
        If Not attendanceNotificationMode OrElse txtTitle Is Nothing OrElse txtBody Is Nothing Then Exit Sub

        Dim providerMode = GetActiveWhatsAppProviderMode()
        Dim metaTemplateSelected As Boolean = False
        If providerMode = "META" Then
            ' Only these two type strings map to templates; any other type leaves
            ' metaTemplateSelected False and falls through to the fallback text.
            Select Case attendanceNotificationType.Trim()
                Case "غائب"
                    metaTemplateSelected = SelectTemplateByName("student_absence")
                Case "متأخر"
                    metaTemplateSelected = SelectTemplateByName("student_late")
            End Select
        ElseIf cmbTemplate IsNot Nothing AndAlso cmbTemplate.Items.Count > 0 Then
            cmbTemplate.SelectedIndex = 0
        End If

        If providerMode = "WEB" OrElse Not metaTemplateSelected Then
            ' Any type other than the late string, including an empty or unknown one, gets the
            ' absence wording.
            If attendanceNotificationType = "متأخر" Then
                txtTitle.Text = "تنبيه تأخر الطالب {اسم_الطالب}"
                txtBody.Text = "نفيدكم بأن الطالب {اسم_الطالب} تم تسجيله متأخرًا بتاريخ {التاريخ} بمقدار {دقائق_التأخر} دقيقة."
            Else
                txtTitle.Text = "تنبيه غياب الطالب {اسم_الطالب}"
                txtBody.Text = "نفيدكم بغياب الطالب {اسم_الطالب} عن المدرسة بتاريخ {التاريخ}، الصف {الصف}، الفصل {الفصل}."
            End If
        End If
        If cmbImportance IsNot Nothing Then cmbImportance.SelectedItem = "مهم"
        If cmbContentType IsNot Nothing Then cmbContentType.SelectedItem = "بدون مرفق"
        If chkApp IsNot Nothing Then chkApp.Checked = True
        If chkRequireAck IsNot Nothing Then chkRequireAck.Checked = False
        ' Editing rules for META templates are applied after the text and options are set, so that
        ' they act on the final state of the editors.
        ApplyMetaTemplateEditingRules()
        If lblResult IsNot Nothing Then
            If attendanceNotificationType = "متأخر" Then
                ' Status line showing the batch kind and its recipient count, taken from
                ' selectedStudents after filtering, so skipped recipients are not counted.
                lblResult.Text = "أنت الآن في مرحلة إرسال إشعارات التأخر" & Space(3) & "•" & Space(3) & selectedStudents.Count.ToString() & " طالب"
            ElseIf attendanceNotificationType = "غائب" Then
                lblResult.Text = "أنت الآن في مرحلة إرسال إشعارات الغياب" & Space(3) & "•" & Space(3) & selectedStudents.Count.ToString() & " طالب"
            Else
                lblResult.Text = "إشعارات " & attendanceNotificationType & Space(3) & "•" & Space(3) & selectedStudents.Count.ToString() & " طالب"
            End If
        End If
        UpdateAttendanceModeBanner()
        UpdateSummaryCardValues()
    End Sub

    ''' <summary>
    ''' A second batch exists only while its type string is non-blank.
    ''' LoadNextAttendanceNotificationBatch clears it, so after the second batch this returns False.
    ''' </summary>
    Private Function HasNextAttendanceNotificationBatch() As Boolean
        Return attendanceNextNotificationType.Trim() <> ""
    End Function

    ''' <summary>
    ''' Defers the step after a completed send. BeginInvoke queues it on the UI thread, so it runs
    ''' after the current handler returns instead of rebuilding the screen during the send. Without
    ''' a window handle it runs at once. If queuing throws, the flag is reset and it runs inline.
    ''' </summary>
    Private Sub QueueAttendanceWorkflowContinuation()
        If attendanceContinuationPending Then Exit Sub
        attendanceContinuationPending = True
        If lblResult IsNot Nothing AndAlso Not lblResult.IsDisposed Then
            lblResult.Text = If(HasNextAttendanceNotificationBatch(),
                "اكتمل إرسال الغياب، جاري الانتقال إلى إرسال التأخر...",
                "اكتمل الإرسال، جاري إنهاء معالج الحضور...")
        End If

        Dim continueWorkflow As New MethodInvoker(
            Sub()
                ' The flag is cleared first so that a later batch can queue its own continuation;
                ' the IsDisposed check covers the control being closed while the call was queued.
                attendanceContinuationPending = False
                If IsDisposed Then Exit Sub
                If HasNextAttendanceNotificationBatch() Then
                    LoadNextAttendanceNotificationBatch()
                Else
                    RaiseEvent AttendanceWorkflowClosed(Me, EventArgs.Empty)
                End If
            End Sub)

        Try
            If IsHandleCreated Then
                BeginInvoke(continueWorkflow)
            Else
                continueWorkflow()
            End If
        Catch
            attendanceContinuationPending = False
            continueWorkflow()
        End Try
    End Sub

    ''' <summary>
    ''' Promotes the queued batch to the current one: it moves the type and recipients, empties the
    ''' queue, then rebuilds the screen at step 2 and applies defaults. Because the next type is
    ''' cleared, finishing this batch leads to AttendanceWorkflowClosed.
    ''' </summary>
    Private Sub LoadNextAttendanceNotificationBatch()
        If Not HasNextAttendanceNotificationBatch() Then
            RaiseEvent AttendanceWorkflowClosed(Me, EventArgs.Empty)
            Exit Sub
        End If

        attendanceNotificationType = attendanceNextNotificationType
        attendanceRecipients = New List(Of AttendanceRecipient)()
        If attendanceNextRecipients IsNot Nothing Then
            attendanceRecipients.AddRange(attendanceNextRecipients)
            attendanceNextRecipients.Clear()
        End If
        attendanceNextNotificationType = ""
        PrepareAttendanceSelectedStudents(attendanceRecipients)
        currentStep = 2
        BuildScreen()
        ApplyAttendanceMessageDefaults()
        RaiseEvent AttendanceNotificationStepChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Resize can fire before Load builds the screen; the pnlRoot check keeps ArrangeLayout from
    ''' running on controls that do not exist yet.
    ''' </summary>
    Private Sub UC_SendUnifiedMessage_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If pnlRoot IsNot Nothing Then
            ArrangeLayout()
        End If
    End Sub

    ''' <summary>
    ''' Clears every child control and creates a new root, content and footer. Each call therefore
    ''' replaces the previous control references, and any handlers attached to the old controls go
    ''' with them.
    ''' </summary>
    Private Sub BuildScreen()
        Me.Controls.Clear()

        pnlRoot = New Panel()
        pnlRoot.Dock = DockStyle.Fill
        pnlRoot.BackColor = PageBack
        pnlRoot.Padding = New Padding(18)
        Me.Controls.Add(pnlRoot)

        pnlContent = New RoundedPanel(18, Color.White, SoftBorder)

        pnlFooter = New Panel()
        pnlFooter.BackColor = PageBack

        pnlRoot.Controls.Add(pnlContent)
        pnlRoot.Controls.Add(pnlFooter)

        BuildStepContent()
        BuildFooter()
        ArrangeLayout()
    End Sub

    ''' <summary>
    ''' Does nothing unless pnlHeader has been assigned, since BuildScreen does not create it. When
    ''' it runs, it recreates pnlSteps and then fills it.
    ''' </summary>
    Private Sub BuildHeader()
        If pnlHeader Is Nothing Then Exit Sub

        pnlHeader.Controls.Clear()

        Dim picSend As New PictureBox()
        picSend.Name = "picSend"
        picSend.SizeMode = PictureBoxSizeMode.Zoom
        picSend.Image = GetResourceImage("ic_send_blue")
        picSend.BackColor = Color.Transparent

        Dim lblTitle As New Label()
        lblTitle.Name = "lblHeaderTitle"
        lblTitle.Text = "الإرسال الموحد"
        lblTitle.Font = New Font("Cairo", 17, FontStyle.Bold)
        lblTitle.ForeColor = Navy
        lblTitle.TextAlign = ContentAlignment.MiddleRight
        lblTitle.BackColor = Color.Transparent

        Dim lblSub As New Label()
        lblSub.Name = "lblHeaderSubTitle"
        ' The subtitle is set once per build, so it follows currentStep only because each step
        ' change rebuilds the header.
        lblSub.Text = If(currentStep = 1, "اختر المستلمين ثم انتقل لإعداد الرسالة", "أعد الرسالة ثم أرسلها إلى المستلمين")
        lblSub.Font = New Font("Cairo", 8, FontStyle.Regular)
        lblSub.ForeColor = TextMuted
        lblSub.TextAlign = ContentAlignment.MiddleRight
        lblSub.BackColor = Color.Transparent

        Dim btnClose As Button = CreateIconButton("btnHeaderClose", "", Color.White, Navy, "ic_close")
        AddHandler btnClose.Click, AddressOf btnCancel_Click

        pnlSteps = New Panel()
        pnlSteps.Name = "pnlSteps"
        pnlSteps.BackColor = Color.Transparent

        pnlHeader.Controls.Add(picSend)
        pnlHeader.Controls.Add(lblTitle)
        pnlHeader.Controls.Add(lblSub)
        pnlHeader.Controls.Add(btnClose)
        pnlHeader.Controls.Add(pnlSteps)

        BuildStepsBar()
    End Sub

    ''' <summary>
    ''' Step 1 shows a check mark once currentStep passes 1. Step 2 is never marked done, because
    ''' only two steps exist and sending does not advance past step 2.
    ''' </summary>
    Private Sub BuildStepsBar()
        pnlSteps.Controls.Clear()

        Dim lblLine As New Label()
        lblLine.Name = "lblStepLine"
        lblLine.BackColor = SoftBorder

        Dim lblStep1Circle As Label = CreateStepCircle("lblStep1Circle", "1", currentStep >= 1, currentStep > 1)
        Dim lblStep1Text As Label = CreateStepText("lblStep1Text", "اختيار المستلمين", currentStep = 1, currentStep > 1)
        Dim lblStep2Circle As Label = CreateStepCircle("lblStep2Circle", "2", currentStep = 2, False)
        Dim lblStep2Text As Label = CreateStepText("lblStep2Text", "إعداد الرسالة", currentStep = 2, False)

        pnlSteps.Controls.Add(lblLine)
        pnlSteps.Controls.Add(lblStep1Circle)
        pnlSteps.Controls.Add(lblStep1Text)
        pnlSteps.Controls.Add(lblStep2Circle)
        pnlSteps.Controls.Add(lblStep2Text)
    End Sub

    ''' <summary>
    ''' The color is chosen in order done, then active, then idle. A finished step therefore shows
    ''' the pale green check even though active is also True for it (currentStep &gt;= 1).
    ''' </summary>
    Private Function CreateStepCircle(nameValue As String, textValue As String, active As Boolean, done As Boolean) As Label
        Return New Label() With {
            .Name = nameValue,
            .Text = If(done, "✓", textValue),
            .Font = New Font("Cairo", 8, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Color.White,
            .BackColor = If(done, Color.FromArgb(185, 230, 210), If(active, Blue, Color.FromArgb(205, 210, 218))),
            .AutoSize = False
        }
    End Function

    ''' <summary>
    ''' The text color follows the opposite order to the circle: active wins over done. In practice
    ''' these never clash, because the callers pass currentStep = 1 and currentStep &gt; 1, which
    ''' cannot both be true.
    ''' </summary>
    Private Function CreateStepText(nameValue As String, textValue As String, active As Boolean, done As Boolean) As Label
        Return New Label() With {
            .Name = nameValue,
            .Text = textValue,
            .Font = New Font("Cairo", 8, If(active, FontStyle.Bold, FontStyle.Regular)),
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = If(active, Blue, If(done, Green, TextMuted)),
            .BackColor = Color.Transparent
        }
    End Function

    ''' <summary>
    ''' Only currentStep = 1 builds the recipients screen; every other value, including 0 or 3,
    ''' falls to the message screen.
    ''' </summary>
    Private Sub BuildStepContent()
        pnlContent.Controls.Clear()

        If currentStep = 1 Then
            BuildStepRecipients()
        Else
            BuildStepMessage()
        End If
    End Sub

    ''' <summary>
    ''' The three cards are added to pnlContent before their contents are built, so the Build
    ''' methods fill panels that are already parented. Positions are left to ArrangeLayout, which
    ''' BuildScreen calls afterwards.
    ''' </summary>
    Private Sub BuildStepRecipients()
        pnlStudentsCard = New RoundedPanel(14, Color.White, SoftBorder)
        pnlStudentsCard.Name = "pnlStudentsCard"

        pnlSelectedCard = New RoundedPanel(14, Color.White, SoftBorder)
        pnlSelectedCard.Name = "pnlSelectedCard"

        pnlTransferCard = New Panel()
        pnlTransferCard.Name = "pnlTransferCard"
        pnlTransferCard.BackColor = Color.White

        pnlContent.Controls.Add(pnlStudentsCard)
        pnlContent.Controls.Add(pnlSelectedCard)
        pnlContent.Controls.Add(pnlTransferCard)

        BuildStudentsCard()
        BuildSelectedCard()
        BuildTransferButtons()
    End Sub

End Class
