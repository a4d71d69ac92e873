' Sends one composed message to the selected students over up to three channels (SMS, WhatsApp and
' in-app notification) and writes a log row for each app notification. btnSend_Click checks the
' wizard state, title, body, channels and attachment, then sends SMS first, WhatsApp second and
' app notifications last. If the app channel is not selected, it stops after SMS or WhatsApp with
' its own summary. App notifications go out either as one bulk request, or one request per student
' in attendance mode or when the text holds general variables. Each app path ends in
' SaveAppSendToWhatsAppMessageLogs, and all paths read shared form state such as selectedStudents,
' the uploaded attachment fields and the checkboxes.
Imports System.Data.SqlClient
Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml.Drawing.Charts
Partial Public Class UC_SendUnifiedMessage
    Inherits UserControl


    ''' <summary>
    ''' Runs the whole send in a fixed order: guards and validation, SMS, WhatsApp, then the app
    ''' notification path. Any failed check shows a message and returns before anything is sent.
    ''' Because SMS and WhatsApp run before the app path, their messages are already out even if a
    ''' later step fails or returns.
    ''' </summary>
    Private Sub btnSend_Click(sender As Object, e As EventArgs)
        ' In attendance mode, step 2 with an empty selection means no late cases are left. It
        ' returns before any validation, and the message tells the user that going back will not
        ' resend absences already sent.
        If attendanceNotificationMode AndAlso currentStep = 2 AndAlso selectedStudents.Count = 0 Then
            AppMsg.Info("لا توجد حالات تأخر جاهزة للإرسال." & vbCrLf & "يمكنك الرجوع للمراجعة لإضافة حالة متأخر، ولن يعاد إرسال الغياب الذي تم إرساله مسبقًا." & vbCrLf & "أو اضغط إنهاء المعالج إذا لم توجد حالات تأخر.")
            Return
        End If

        ' These ids feed only the bulk app request below; the personalized and attendance paths
        ' iterate selectedStudents instead.
        Dim studentIds As List(Of Integer) = GetSelectedStudentIds()

        If studentIds Is Nothing OrElse studentIds.Count = 0 Then
            AppMsg.Warning("يرجى تحديد طالب واحد على الأقل.")

            ' An empty selection sends the wizard back to step 1. currentStep is changed first,
            ' then header, content, footer and layout are rebuilt and the student filter is
            ' reapplied, so the user can pick students again.
            currentStep = 1
            BuildHeader()
            BuildStepContent()
            BuildFooter()
            ArrangeLayout()
            ApplyStudentsFilter()
            Return
        End If

        ' A missing textbox is treated as empty text, so the title check below rejects it rather
        ' than throwing.
        Dim titleText As String = If(txtTitle Is Nothing, "", txtTitle.Text.Trim())
        Dim bodyText As String = If(txtBody Is Nothing, "", txtBody.Text.Trim())

        ' Besides blank text, the template-picker prompt and the example hint text count as an
        ' unwritten title.
        If String.IsNullOrWhiteSpace(titleText) OrElse titleText = "اختر قالب" OrElse titleText.Contains("مثال: تنبيه من المدرسة") Then
            AppMsg.Warning("يرجى كتابة عنوان الرسالة قبل الإرسال.")
            If txtTitle IsNot Nothing Then
                txtTitle.Focus()
            End If
            Return
        End If

        ' The body's hint text also counts as empty, so a body left at its placeholder is
        ' rejected.
        If bodyText = "" OrElse bodyText.Contains("اكتب نص الرسالة هنا") Then
            AppMsg.Warning("يرجى كتابة نص الرسالة.")
            txtBody.Focus()
            Return
        End If

        ' A missing checkbox counts as unchecked.
        Dim channelApp As Boolean = (chkApp IsNot Nothing AndAlso chkApp.Checked)
        Dim channelSms As Boolean = (chkSms IsNot Nothing AndAlso chkSms.Checked)
        Dim channelWhatsApp As Boolean = (chkWhatsApp IsNot Nothing AndAlso chkWhatsApp.Checked)
        ' Read once here. "WEB" selects the WhatsApp Web sender; any other value uses the Cloud
        ' sender, which the progress label calls Meta.
        Dim whatsAppProviderMode As String = GetActiveWhatsAppProviderMode()

        If Not channelApp AndAlso Not channelSms AndAlso Not channelWhatsApp Then
            AppMsg.Warning("يرجى اختيار طريقة إرسال واحدة على الأقل.")
            Return
        End If

        ' Attendance mode always sends without an attachment, whatever the content-type box shows;
        ' an empty box also falls back to "no attachment".
        Dim contentTypeText As String = If(attendanceNotificationMode, "بدون مرفق", cmbContentType.Text.Trim())
        Dim attachmentText As String = ""

        If contentTypeText = "" Then
            contentTypeText = "بدون مرفق"
        End If

        ' A link needs text in txtAttachment. Image, PDF, video and audio need
        ' uploadedAttachmentUrl to be filled by an earlier upload. Any other content type sends no
        ' attachment.
        If attendanceNotificationMode Then
            attachmentText = ""
        ElseIf contentTypeText = "رابط" Then
            attachmentText = txtAttachment.Text.Trim()
            If attachmentText = "" Then
                AppMsg.Warning("يرجى إدخال الرابط.")
                txtAttachment.Focus()
                Return
            End If

        ElseIf contentTypeText = "صورة" OrElse
               contentTypeText = "PDF" OrElse
               contentTypeText = "فيديو" OrElse
               contentTypeText = "صوت" Then

            If uploadedAttachmentUrl.Trim() = "" Then
                AppMsg.Warning("يرجى اختيار المرفق ورفعه أولًا.")
                Return
            End If

            attachmentText = uploadedAttachmentUrl.Trim()
        Else
            attachmentText = ""
        End If

        ' Stays Nothing when SMS is not selected; later summaries test IsNot Nothing to decide
        ' whether to show SMS counts.
        Dim smsSendSummary As UnifiedSmsSendSummary = Nothing

        If channelSms Then
            lblResult.Text = "جاري إرسال الرسائل النصية SMS..."
            ' DoEvents lets the label repaint before the blocking send call.
            Application.DoEvents()

            ' Only the body is passed to SMS; the title is not part of the text message.
            smsSendSummary = SendSmsToSelectedStudents(bodyText)

            ' SMS-only sends end here. For example, 5 sent and 0 failed gives a success message
            ' and, in attendance mode, continues the workflow. 3 sent and 2 failed gives a partial
            ' warning without continuing. 0 sent shows FailureDetails, or a generic error if that
            ' is blank.
            If Not channelApp AndAlso Not channelWhatsApp Then
                lblResult.Text = "SMS تم: " & smsSendSummary.SuccessCount.ToString() & " | فشل: " & smsSendSummary.FailedCount.ToString()

                If smsSendSummary.SuccessCount > 0 AndAlso smsSendSummary.FailedCount = 0 Then
                    AppMsg.Success("تم إرسال رسائل SMS بنجاح." & vbCrLf & "عدد الرسائل: " & smsSendSummary.SuccessCount.ToString())
                    If attendanceNotificationMode Then
                        QueueAttendanceWorkflowContinuation()
                    End If
                    Return
                ElseIf smsSendSummary.SuccessCount > 0 Then
                    AppMsg.Warning("اكتمل إرسال SMS جزئيًا." & vbCrLf & "نجح: " & smsSendSummary.SuccessCount.ToString() & vbCrLf & "فشل: " & smsSendSummary.FailedCount.ToString())
                    Return
                Else
                    Dim smsErrorText As String = smsSendSummary.FailureDetails
                    If smsErrorText.Trim() = "" Then
                        smsErrorText = "تعذر إرسال الرسائل النصية."
                    End If
                    AppMsg.Error(smsErrorText)
                    Return
                End If
            End If
        End If
        ' Stays Nothing when WhatsApp is not selected, for the same label checks as the SMS
        ' summary.
        Dim whatsAppSendSummary As UnifiedWhatsAppSendSummary = Nothing

        If channelWhatsApp Then
            lblResult.Text = If(whatsAppProviderMode = "WEB",
                       "جاري إرسال الرسائل عبر WhatsApp Web...",
                       "جاري إرسال الرسائل عبر Meta...")
            Application.DoEvents()

            ' Both senders receive only the body text, like SMS.
            If whatsAppProviderMode = "WEB" Then
                whatsAppSendSummary = SendWhatsAppToSelectedStudents(bodyText)
            Else
                whatsAppSendSummary = SendWhatsAppCloudToSelectedStudents(bodyText)
            End If

            ' ✅ لو الإرسال عبر واتساب فقط
            If Not channelApp Then

                ' Totals merge WhatsApp and any SMS results. For example, WhatsApp 4/0 plus SMS
                ' 3/1 gives 7 successes and 1 failure, so the user sees a partial warning even
                ' though WhatsApp fully succeeded.
                Dim totalSuccess As Integer = whatsAppSendSummary.SuccessCount
                Dim totalFailed As Integer = whatsAppSendSummary.FailedCount

                ' لو كان فيه SMS شغال في نفس الوقت
                If smsSendSummary IsNot Nothing Then
                    totalSuccess += smsSendSummary.SuccessCount
                    totalFailed += smsSendSummary.FailedCount
                End If

                lblResult.Text = "واتساب تم: " & whatsAppSendSummary.SuccessCount.ToString() _
                & " | فشل: " & whatsAppSendSummary.FailedCount.ToString() _
                & If(smsSendSummary IsNot Nothing,
                     " | SMS تم: " & smsSendSummary.SuccessCount.ToString() &
                     " | فشل: " & smsSendSummary.FailedCount.ToString(),
                     "")

                ' Only a fully successful combined send continues the attendance workflow; partial
                ' and failed outcomes return without it.
                If totalSuccess > 0 AndAlso totalFailed = 0 Then
                    AppMsg.Success("تم إرسال الرسائل بنجاح." & vbCrLf &
                       "واتساب: " & whatsAppSendSummary.SuccessCount.ToString() &
                       If(smsSendSummary IsNot Nothing, vbCrLf & "SMS: " & smsSendSummary.SuccessCount.ToString(), ""))

                    If attendanceNotificationMode Then
                        QueueAttendanceWorkflowContinuation()
                    End If
                    Return

                ElseIf totalSuccess > 0 Then
                    AppMsg.Warning("اكتمل الإرسال جزئيًا." & vbCrLf &
                       "نجح: " & totalSuccess.ToString() & vbCrLf &
                       "فشل: " & totalFailed.ToString())
                    Return

                Else
                    ' When nothing succeeded, only WhatsApp's failure details are shown, even if
                    ' SMS also ran and failed.
                    Dim whatsAppErrorText As String = whatsAppSendSummary.FailureDetails
                    If whatsAppErrorText.Trim() = "" Then
                        whatsAppErrorText = "تعذر إرسال رسائل واتساب."
                    End If

                    AppMsg.Error(whatsAppErrorText)
                    Return
                End If

            End If
        End If

        ' Reached only when the app channel is selected. Attendance mode takes priority over
        ' variable detection, and both branches return, so the bulk request below handles only
        ' plain text in normal mode.
        If attendanceNotificationMode Then
            SendAttendanceNotificationMessages(titleText, bodyText, contentTypeText, attachmentText)
            Return
        End If

        If ContainsGeneralVariables(titleText) OrElse ContainsGeneralVariables(bodyText) Then
            SendGeneralPersonalizedMessages(titleText, bodyText, contentTypeText, attachmentText)
            Return
        End If
        ' The button is disabled during the send and re-enabled in Finally, whether the send
        ' succeeds or throws.
        btnSend.Enabled = False
        btnSend.Text = "جاري الإرسال..."
        lblResult.Text = "جاري إرسال الإشعارات..."
        Application.DoEvents()

        Try
            ' One request carries every selected id, and the title and body are the same for all
            ' recipients.
            Dim req As New NotificationService.NotificationRequest()

            req.StudentIds = studentIds
            req.Title = titleText
            req.Body = bodyText
            req.Importance = GetImportanceValue()
            req.ContentType = contentTypeText
            req.AttachmentUrl = attachmentText
            req.RequireAck = chkRequireAck.Checked
            req.TemplateId = 0

            ' Same mapping as ApplyAttachmentValuesToRequest, so the two must change together.
            ' Uploaded media copies the stored upload fields; a link sets type "link" with empty
            ' file data.
            If contentTypeText = "صورة" OrElse
               contentTypeText = "PDF" OrElse
               contentTypeText = "فيديو" OrElse
               contentTypeText = "صوت" Then

                req.AttachmentType = uploadedAttachmentType
                req.AttachmentFileName = uploadedAttachmentFileName
                req.AttachmentOriginalFileName = uploadedAttachmentOriginalFileName
                req.AttachmentContentType = uploadedAttachmentContentType
                req.AttachmentSizeBytes = uploadedAttachmentSizeBytes

            ElseIf contentTypeText = "رابط" Then
                req.AttachmentType = "link"
                req.AttachmentFileName = ""
                req.AttachmentOriginalFileName = ""
                req.AttachmentContentType = ""
                req.AttachmentSizeBytes = 0

            Else
                req.AttachmentType = ""
                req.AttachmentFileName = ""
                req.AttachmentOriginalFileName = ""
                req.AttachmentContentType = ""
                req.AttachmentSizeBytes = 0
            End If

            ' Send returns aggregate counts, ElapsedMs, a Message and per-student results, which
            ' are used for logging.
            Dim result As NotificationService.SendResult = NotificationService.Send(req)

            ' No studentsToLog is passed, so a row is written for every entry in selectedStudents,
            ' each matched to its result by server student id.
            Dim savedCount As Integer = SaveAppSendToWhatsAppMessageLogs(titleText, bodyText, contentTypeText, attachmentText, result)

            ' ElapsedMs is turned into seconds rounded to two places, e.g. 1534 ms shows as 1.53.
            ' SMS and WhatsApp counts are appended only when those channels ran.
            lblResult.Text = "التطبيق تم: " & result.SuccessCount.ToString() &
                 " | فشل: " & result.FailedCount.ToString() &
                 If(smsSendSummary IsNot Nothing,
                    " | SMS تم: " & smsSendSummary.SuccessCount.ToString() &
                         " | فشل: " & smsSendSummary.FailedCount.ToString(), "") &
                 If(whatsAppSendSummary IsNot Nothing,
                   " | واتساب تم: " & whatsAppSendSummary.SuccessCount.ToString() &
                     " | فشل: " & whatsAppSendSummary.FailedCount.ToString(), "") &
                         " | " & Math.Round(result.ElapsedMs / 1000.0, 2).ToString() & " ثانية" &
                         " | السجل: " & savedCount.ToString()

            ' The final dialog depends only on the app result's Success; SMS and WhatsApp outcomes
            ' appear only in the label.
            If result.Success Then
                AppMsg.Success(result.Message)
            Else
                AppMsg.Error(result.Message)
            End If

        Catch ex As Exception
            ' An exception from Send or logging replaces the label, and the Finally block still
            ' restores the button.
            lblResult.Text = "فشل الإرسال"
            AppMsg.Error("فشل إرسال الرسالة:" & vbCrLf & ex.Message)
        Finally
            btnSend.Enabled = True
            btnSend.Text = "إرسال الرسالة"
        End Try
    End Sub


    ''' <summary>
    ''' Sends one app request per student, with the title and body passed through
    ''' ApplyMessageVariables for that student. The school name is fetched once before the loop.
    ''' Counts and log rows build up as the loop runs, and the label updates after each student.
    ''' </summary>
    Private Sub SendGeneralPersonalizedMessages(titleTemplate As String,
                                                bodyTemplate As String,
                                                contentTypeText As String,
                                                finalAttachmentUrl As String)
        If selectedStudents Is Nothing OrElse selectedStudents.Count = 0 Then
            AppMsg.Warning("لا توجد قائمة طلاب للإرسال")
            Return
        End If

        btnSend.Enabled = False
        btnSend.Text = "جاري الإرسال..."
        lblResult.Text = "جاري إرسال الرسائل بالمتغيرات الخاصة بكل طالب..."
        Application.DoEvents()

        Dim totalSuccess As Integer = 0
        Dim totalFailed As Integer = 0
        Dim totalSavedRows As Integer = 0
        Dim startedAt As DateTime = DateTime.Now

        Try
            ' Fetched once rather than per student, since every student gets the same value.
            Dim schoolName As String = GetUnifiedSendSchoolName()

            For Each student As SelectedStudentInfo In selectedStudents
                ' Writes into the shared SelectedStudentInfo object before the variables are
                ' applied, so the value stays in selectedStudents after this call.
                student.SchoolName = schoolName

                Dim personalizedTitle As String = ApplyMessageVariables(titleTemplate, student)
                Dim personalizedBody As String = ApplyMessageVariables(bodyTemplate, student)

                Dim req As New NotificationService.NotificationRequest()

                req.StudentIds = New List(Of Integer) From {student.ServerStudentId}
                req.Title = personalizedTitle
                req.Body = personalizedBody
                req.Importance = GetImportanceValue()
                req.ContentType = contentTypeText
                req.AttachmentUrl = finalAttachmentUrl
                req.RequireAck = chkRequireAck.Checked
                req.TemplateId = 0

                ' Sets the attachment metadata to match the content type, as the bulk path does
                ' inline.
                ApplyAttachmentValuesToRequest(req, contentTypeText)

                Dim result As NotificationService.SendResult = NotificationService.Send(req)

                ' A Nothing result counts as exactly one failure for this student.
                If result IsNot Nothing Then
                    totalSuccess += result.SuccessCount
                    totalFailed += result.FailedCount
                Else
                    totalFailed += 1
                End If

                ' Logs only this student, with the personalized text rather than the template.
                totalSavedRows += SaveAppSendToWhatsAppMessageLogs(
                    personalizedTitle,
                    personalizedBody,
                    contentTypeText,
                    finalAttachmentUrl,
                    result,
                    New List(Of SelectedStudentInfo) From {student}
                )

                ' Remaining equals count minus processed, floored at zero, e.g. 10 students with 3
                ' sent and 1 failed shows 6. The floor covers results that report more than one
                ' count for a single request.
                lblResult.Text = "تم: " & totalSuccess.ToString() &
                      " | فشل: " & totalFailed.ToString() &
                      " | المتبقي: " & Math.Max(0, selectedStudents.Count - totalSuccess - totalFailed).ToString()
                ' DoEvents keeps the form responsive and the label visible between the blocking
                ' per-student sends.
                Application.DoEvents()
            Next

            Dim elapsed = (DateTime.Now - startedAt).TotalSeconds
            lblResult.Text = "تم: " & totalSuccess.ToString() &
                      " | فشل: " & totalFailed.ToString() &
                      " | " & elapsed.ToString("0.00") & " ثانية" &
                      " | السجل: " & totalSavedRows.ToString()

            ' Success is shown only when no request failed; otherwise the user gets a warning with
            ' both counts.
            If totalFailed = 0 Then
                AppMsg.Success("تم إرسال الرسائل بالمتغيرات بنجاح" & vbCrLf &
                       "عدد الطلاب: " & totalSuccess.ToString())
            Else
                AppMsg.Warning("اكتمل الإرسال" & vbCrLf &
                       "نجح: " & totalSuccess.ToString() & vbCrLf &
                       "فشل: " & totalFailed.ToString())
            End If

        Catch ex As Exception
            lblResult.Text = "فشل الإرسال"
            AppMsg.Error("فشل إرسال الرسائل بالمتغيرات:" & vbCrLf & ex.Message)
        Finally
            btnSend.Enabled = True
            btnSend.Text = "إرسال الرسالة"
        End Try
    End Sub

    ''' <summary>
    ''' Attendance version of the per-student loop. It uses ReplaceAttendanceVariables and does not
    ''' set SchoolName, so {اسم_المدرسة} gets whatever the student object already holds. Students
    ''' that are missing or have no positive server id count as failed without any request. The
    ''' workflow continues after the loop even when some sends failed.
    ''' </summary>
    Private Sub SendAttendanceNotificationMessages(titleTemplate As String,
                                                   bodyTemplate As String,
                                                   contentTypeText As String,
                                                   finalAttachmentUrl As String)
        If selectedStudents Is Nothing OrElse selectedStudents.Count = 0 Then
            AppMsg.Warning("لا توجد قائمة طلاب لإرسال إشعارات الحضور")
            Return
        End If

        btnSend.Enabled = False
        btnSend.Text = "جاري الإرسال..."
        lblResult.Text = "جاري تجهيز وإرسال إشعارات " & attendanceNotificationType & "..."
        Application.DoEvents()

        Dim totalSuccess As Integer = 0
        Dim totalFailed As Integer = 0
        Dim totalSavedRows As Integer = 0
        Dim startedAt As DateTime = DateTime.Now

        ' Maps the attendance type to the word used in dialogs and labels: late and absent get
        ' their noun forms, and any other type is shown as given.
        Dim titleTipoType As String = ""
        Select Case attendanceNotificationType.Trim()
            Case "متأخر"
                titleTipoType = "التأخر"
            Case "غائب"
                titleTipoType = "الغياب"
            Case Else
                titleTipoType = attendanceNotificationType.Trim()
        End Select

        Try
            For Each student As SelectedStudentInfo In selectedStudents
                ' Skipped students add to totalFailed, so the remaining count and the final dialog
                ' include them.
                If student Is Nothing OrElse student.ServerStudentId <= 0 Then
                    totalFailed += 1
                    Continue For
                End If

                Dim personalizedTitle As String = ReplaceAttendanceVariables(titleTemplate, student)
                Dim personalizedBody As String = ReplaceAttendanceVariables(bodyTemplate, student)

                Dim req As New NotificationService.NotificationRequest()
                req.StudentIds = New List(Of Integer) From {student.ServerStudentId}
                req.Title = personalizedTitle
                req.Body = personalizedBody
                req.Importance = GetImportanceValue()
                req.ContentType = contentTypeText
                req.AttachmentUrl = finalAttachmentUrl
                req.RequireAck = chkRequireAck.Checked
                req.TemplateId = 0

                ApplyAttachmentValuesToRequest(req, contentTypeText)

                Dim result As NotificationService.SendResult = NotificationService.Send(req)

                If result IsNot Nothing Then
                    totalSuccess += result.SuccessCount
                    totalFailed += result.FailedCount
                Else
                    totalFailed += 1
                End If

                totalSavedRows += SaveAppSendToWhatsAppMessageLogs(
                personalizedTitle,
                personalizedBody,
                contentTypeText,
                finalAttachmentUrl,
                result,
                New List(Of SelectedStudentInfo) From {student}
            )

                ' Same remaining formula as the general loop, floored at zero.
                lblResult.Text = "تم: " & totalSuccess.ToString() &
                   "   |   فشل: " & totalFailed.ToString() &
                   "   |   المتبقي: " & Math.Max(0, selectedStudents.Count - totalSuccess - totalFailed).ToString()
                Application.DoEvents()
            Next
            Dim elapsed = (DateTime.Now - startedAt).TotalSeconds
            lblResult.Text = "تم: " & totalSuccess.ToString() &
                    "   |   فشل: " & totalFailed.ToString() &
                    "   |   الوقت: " & elapsed.ToString("0.00") & " ثانية" &
                    "   |   السجل: " & totalSavedRows.ToString()
            If totalFailed = 0 Then
                AppMsg.Success("تم إرسال إشعارات " & titleTipoType & " بنجاح" & vbCrLf &
                       "عدد الطلاب: " & totalSuccess.ToString())
            Else
                AppMsg.Warning("اكتمل إرسال إشعارات " & titleTipoType & vbCrLf &
                       "نجح: " & totalSuccess.ToString() & vbCrLf &
                       "فشل: " & totalFailed.ToString())
            End If
            ' Runs after partial failures too, but not when an exception reaches the Catch block.
            QueueAttendanceWorkflowContinuation()
        Catch ex As Exception
            lblResult.Text = "فشل إرسال إشعارات " & titleTipoType
            AppMsg.Error("فشل إرسال إشعارات " & titleTipoType & ":" & vbCrLf & ex.Message)
        Finally
            ' The button is restored only while it still exists and is not disposed.
            If btnSend IsNot Nothing AndAlso Not btnSend.IsDisposed Then
                btnSend.Enabled = True
                btnSend.Text = "إرسال الرسالة"
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Copies attachment metadata into a request according to the content-type text. Image, PDF,
    ''' video and audio take the stored upload fields. A link gets type "link" with empty file
    ''' fields and size 0. Any other value clears all fields.
    ''' </summary>
    Private Sub ApplyAttachmentValuesToRequest(req As NotificationService.NotificationRequest,
                                               contentTypeText As String)
        If contentTypeText = "صورة" OrElse
           contentTypeText = "PDF" OrElse
           contentTypeText = "فيديو" OrElse
           contentTypeText = "صوت" Then

            req.AttachmentType = uploadedAttachmentType
            req.AttachmentFileName = uploadedAttachmentFileName
            req.AttachmentOriginalFileName = uploadedAttachmentOriginalFileName
            req.AttachmentContentType = uploadedAttachmentContentType
            req.AttachmentSizeBytes = uploadedAttachmentSizeBytes

        ElseIf contentTypeText = "رابط" Then
            req.AttachmentType = "link"
            req.AttachmentFileName = ""
            req.AttachmentOriginalFileName = ""
            req.AttachmentContentType = ""
            req.AttachmentSizeBytes = 0

        Else
            req.AttachmentType = ""
            req.AttachmentFileName = ""
            req.AttachmentOriginalFileName = ""
            req.AttachmentContentType = ""
            req.AttachmentSizeBytes = 0
        End If
    End Sub

    ''' <summary>
    ''' Fills the attendance placeholders for one student with plain string replacement. The date
    ''' uses yyyy/MM/dd under the current culture, and the weekday name comes from the ar-SA
    ''' culture. The first punch is shown as hh:mm tt, or a dash when there is none. Null text
    ''' fields become empty strings, and placeholders not listed here are left as they are.
    ''' </summary>
    Private Function ReplaceAttendanceVariables(templateText As String, student As SelectedStudentInfo) As String
        ' A Nothing template becomes an empty string, so Replace never runs on Nothing.
        Dim text As String = If(templateText, "")
        ' With no student the template comes back unchanged, placeholders included.
        If student Is Nothing Then Return text

        Dim dateText As String = student.AttendanceDate.ToString("yyyy/MM/dd")
        Dim dayText As String = student.AttendanceDate.ToString("dddd", New Globalization.CultureInfo("ar-SA"))
        Dim firstPunchText As String = "—"
        If student.FirstPunchTime.HasValue Then
            firstPunchText = student.FirstPunchTime.Value.ToString("hh:mm tt")
        End If
        text = text.Replace("{اسم_الطالب}", If(student.StudentName, ""))
        text = text.Replace("{رقم_الهوية}", If(student.NationalID, ""))
        text = text.Replace("{الصف}", If(student.GradeName, ""))
        text = text.Replace("{الفصل}", If(student.ClassName, ""))
        text = text.Replace("{اليوم}", dayText)
        text = text.Replace("{التاريخ}", dateText)
        text = text.Replace("{الحالة}", If(student.AttendanceStatus, ""))
        text = text.Replace("{وقت_الحضور}", firstPunchText)
        ' Negative late minutes are shown as 0, e.g. -3 becomes "0"; positive values are shown as
        ' they are.
        text = text.Replace("{دقائق_التأخر}", Math.Max(0, student.LateMinutes).ToString())
        text = text.Replace("{اسم_المدرسة}", If(student.SchoolName, ""))
        Return text
    End Function

    ''' <summary>
    ''' Writes one WhatsAppMessageLogs row per student for an app send and returns the total rows
    ''' affected. If the table is missing, it warns and returns 0. Any exception is shown as a
    ''' warning and the count saved so far is returned, so logging never fails the send itself.
    ''' </summary>
    Private Function SaveAppSendToWhatsAppMessageLogs(titleText As String,
                                                      bodyText As String,
                                                      contentTypeText As String,
                                                      finalAttachmentUrl As String,
                                                      result As NotificationService.SendResult,
                                                      Optional studentsToLog As List(Of SelectedStudentInfo) = Nothing) As Integer
        Dim savedCount As Integer = 0

        Try
            ' One connection is opened for the existence checks and all inserts of this call.
            Using con As New SqlConnection(ConnectionString)
                con.Open()

                If Not SqlTableExists(con, "WhatsAppMessageLogs") Then
                    AppMsg.Warning("تم الإرسال، لكن لم يتم حفظ السجل لأن جدول WhatsAppMessageLogs غير موجود.")
                    Return 0
                End If
                ' Optional columns are checked once per call, and only those present are included
                ' in each INSERT, so the code works with older and newer table layouts.
                Dim hasMessageBody = SqlColumnExists(con, "WhatsAppMessageLogs", "MessageBody")
                Dim hasSendChannel = SqlColumnExists(con, "WhatsAppMessageLogs", "SendChannel")
                Dim hasSentAt = SqlColumnExists(con, "WhatsAppMessageLogs", "SentAt")
                Dim hasFailedReason = SqlColumnExists(con, "WhatsAppMessageLogs", "FailedReason")
                Dim hasServerNotificationId = SqlColumnExists(con, "WhatsAppMessageLogs", "ServerNotificationId")
                Dim hasAppReadStatus = SqlColumnExists(con, "WhatsAppMessageLogs", "AppReadStatus")
                Dim hasAppReadAt = SqlColumnExists(con, "WhatsAppMessageLogs", "AppReadAt")
                Dim hasStudentID = SqlColumnExists(con, "WhatsAppMessageLogs", "StudentID")
                Dim hasStudentName = SqlColumnExists(con, "WhatsAppMessageLogs", "StudentName")

                ' Shared default text for MetaResponse; a per-student response or error replaces
                ' it below.
                Dim metaText As String = BuildAppLogMetaResponse(
                    titleText,
                    bodyText,
                    contentTypeText,
                    finalAttachmentUrl,
                    result
                )

                ' Without an explicit list, every selected student is logged.
                Dim targetStudents = If(studentsToLog, selectedStudents)

                For Each student As SelectedStudentInfo In targetStudents
                    ' Finds this student's entry in the aggregate result by server student id; it
                    ' is Nothing when no entry matches.
                    Dim studentResult As NotificationService.StudentSendResult = GetStudentSendResultByStudentId(result, student.ServerStudentId)
                    ' A row defaults to "failed" with no server notification id.
                    Dim logStatus As String = "failed"
                    Dim serverNotificationId As Integer = 0
                    Dim logMetaText As String = metaText

                    ' A per-student result decides the status and supplies the notification id.
                    ' Its ResponseText is preferred over ErrorText as the meta text, and blank
                    ' values keep the shared text.
                    If studentResult IsNot Nothing Then
                        If studentResult.Success Then
                            logStatus = "accepted"
                        Else
                            logStatus = "failed"
                        End If

                        serverNotificationId = studentResult.ServerNotificationId

                        If studentResult.ResponseText IsNot Nothing AndAlso studentResult.ResponseText.Trim() <> "" Then
                            logMetaText = studentResult.ResponseText
                        ElseIf studentResult.ErrorText IsNot Nothing AndAlso studentResult.ErrorText.Trim() <> "" Then
                            logMetaText = studentResult.ErrorText
                        End If

                    ElseIf result IsNot Nothing AndAlso result.Success Then
                        logStatus = "accepted"
                    End If
                    ' Column names and parameter names are added in matching pairs, so both lists
                    ' stay in the same order for the INSERT.
                    Dim columns As New List(Of String)
                    Dim values As New List(Of String)

                    columns.Add("PhoneNumber")
                    values.Add("@PhoneNumber")

                    columns.Add("TemplateName")
                    values.Add("@TemplateName")

                    If hasMessageBody Then
                        columns.Add("MessageBody")
                        values.Add("@MessageBody")
                    End If

                    columns.Add("LanguageCode")
                    values.Add("@LanguageCode")

                    columns.Add("MessageID")
                    values.Add("@MessageID")

                    columns.Add("MessageStatus")
                    values.Add("@MessageStatus")

                    columns.Add("MetaResponse")
                    values.Add("@MetaResponse")

                    If hasSendChannel Then
                        columns.Add("SendChannel")
                        values.Add("@SendChannel")
                    End If

                    If hasSentAt Then
                        columns.Add("SentAt")
                        values.Add("@SentAt")
                    End If

                    If hasFailedReason Then
                        columns.Add("FailedReason")
                        values.Add("@FailedReason")
                    End If

                    If hasServerNotificationId Then
                        columns.Add("ServerNotificationId")
                        values.Add("@ServerNotificationId")
                    End If

                    If hasAppReadStatus Then
                        columns.Add("AppReadStatus")
                        values.Add("@AppReadStatus")
                    End If

                    If hasAppReadAt Then
                        columns.Add("AppReadAt")
                        values.Add("@AppReadAt")
                    End If

                    If hasStudentID Then
                        columns.Add("StudentID")
                        values.Add("@StudentID")
                    End If

                    If hasStudentName Then
                        columns.Add("StudentName")
                        values.Add("@StudentName")
                    End If

                    ' Only fixed column names go into the SQL text; all values travel as
                    ' parameters.
                    Dim sql As String =
                    "INSERT INTO WhatsAppMessageLogs (" &
                    String.Join(", ", columns.ToArray()) &
                    ") VALUES (" &
                    String.Join(", ", values.ToArray()) &
                    ")"

                    Using cmd As New SqlCommand(sql, con)
                        ' A Nothing mobile number is stored as an empty string.
                        cmd.Parameters.AddWithValue("@PhoneNumber", If(student.MobileNumber Is Nothing, "", student.MobileNumber))
                        cmd.Parameters.AddWithValue("@TemplateName", titleText)

                        If hasMessageBody Then
                            cmd.Parameters.AddWithValue("@MessageBody", bodyText)
                        End If

                        cmd.Parameters.AddWithValue("@LanguageCode", "ar")

                        ' With a server id the MessageID is "APP-" plus that id. Otherwise it is
                        ' "APP-", a yyyyMMddHHmmssfff timestamp, "-" and the student id, e.g.
                        ' "APP-<timestamp>-42" for student 42.
                        If serverNotificationId > 0 Then
                            cmd.Parameters.AddWithValue("@MessageID", "APP-" & serverNotificationId.ToString())
                        Else
                            cmd.Parameters.AddWithValue("@MessageID", "APP-" & DateTime.Now.ToString("yyyyMMddHHmmssfff") & "-" & student.ServerStudentId.ToString())
                        End If

                        cmd.Parameters.AddWithValue("@MessageStatus", logStatus)
                        cmd.Parameters.AddWithValue("@MetaResponse", logMetaText)

                        If hasSendChannel Then
                            cmd.Parameters.AddWithValue("@SendChannel", "AppNotification")
                        End If

                        If hasSentAt Then
                            cmd.Parameters.AddWithValue("@SentAt", DateTime.Now)
                        End If

                        ' FailedReason repeats the meta text only for failed rows; accepted rows
                        ' get NULL.
                        If hasFailedReason Then
                            If logStatus = "failed" Then
                                cmd.Parameters.AddWithValue("@FailedReason", logMetaText)
                            Else
                                cmd.Parameters.AddWithValue("@FailedReason", DBNull.Value)
                            End If
                        End If

                        If hasServerNotificationId Then
                            If serverNotificationId > 0 Then
                                cmd.Parameters.AddWithValue("@ServerNotificationId", serverNotificationId)
                            Else
                                cmd.Parameters.AddWithValue("@ServerNotificationId", DBNull.Value)
                            End If
                        End If

                        If hasAppReadStatus Then
                            ' New rows always start with the "not viewed" read status and a NULL
                            ' read time.
                            cmd.Parameters.AddWithValue("@AppReadStatus", "لم يتم الاطلاع")
                        End If

                        If hasAppReadAt Then
                            cmd.Parameters.AddWithValue("@AppReadAt", DBNull.Value)
                        End If

                        ' Student ids of zero or below are stored as NULL rather than as the raw
                        ' value.
                        If hasStudentID Then
                            If student.ServerStudentId > 0 Then
                                cmd.Parameters.AddWithValue("@StudentID", student.ServerStudentId)
                            Else
                                cmd.Parameters.AddWithValue("@StudentID", DBNull.Value)
                            End If
                        End If

                        If hasStudentName Then
                            cmd.Parameters.AddWithValue("@StudentName", If(student.StudentName Is Nothing, "", student.StudentName.Trim()))
                        End If

                        ' ExecuteNonQuery returns the rows inserted, normally 1 per student, which
                        ' add up to the returned total.
                        savedCount += cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using

        Catch ex As Exception
            ' The warning says the message was sent, since logging runs only after Send has
            ' returned.
            AppMsg.Warning("تم الإرسال، لكن حدث خطأ أثناء حفظ سجل الإرسال:" & vbCrLf & ex.Message)
        End Try

        Return savedCount
    End Function

    ''' <summary>
    ''' Returns the first per-student entry whose StudentId matches, scanning in order. It returns
    ''' Nothing for a Nothing result, a Nothing list, no match, or any exception during the scan.
    ''' </summary>
    Private Function GetStudentSendResultByStudentId(result As NotificationService.SendResult,
                                                 serverStudentId As Integer) As NotificationService.StudentSendResult
        Try
            If result Is Nothing Then Return Nothing
            If result.StudentResults Is Nothing Then Return Nothing

            For Each item As NotificationService.StudentSendResult In result.StudentResults
                If item IsNot Nothing AndAlso item.StudentId = serverStudentId Then
                    Return item
                End If
            Next

        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the multi-line summary stored as MetaResponse: channel, title, body and content type,
    ''' then the attachment line only when the URL is not blank, then the ack and reply flags only
    ''' when those checkboxes exist, then totals, duration and server message only when a result
    ''' exists.
    ''' </summary>
    Private Function BuildAppLogMetaResponse(titleText As String,
                                             bodyText As String,
                                             contentTypeText As String,
                                             finalAttachmentUrl As String,
                                             result As NotificationService.SendResult) As String
        Dim sb As New System.Text.StringBuilder()

        sb.AppendLine("نوع الإرسال: إشعار التطبيق")
        sb.AppendLine("العنوان: " & titleText)
        sb.AppendLine("نص الرسالة: " & bodyText)
        sb.AppendLine("نوع المحتوى: " & contentTypeText)

        If finalAttachmentUrl.Trim() <> "" Then
            sb.AppendLine("المرفق: " & finalAttachmentUrl)
        End If

        If chkRequireAck IsNot Nothing Then
            sb.AppendLine("يتطلب تأكيد الاطلاع: " & If(chkRequireAck.Checked, "نعم", "لا"))
        End If

        If chkRequireReply IsNot Nothing Then
            sb.AppendLine("هل يحتاج رد: " & If(chkRequireReply.Checked, "نعم", "لا"))
        End If

        If result IsNot Nothing Then
            sb.AppendLine("عدد المستلمين: " & result.TotalCount.ToString())
            sb.AppendLine("تم: " & result.SuccessCount.ToString())
            sb.AppendLine("فشل: " & result.FailedCount.ToString())
            ' Duration is ElapsedMs in seconds rounded to two places, e.g. 2400 ms becomes 2.4.
            sb.AppendLine("المدة: " & Math.Round(result.ElapsedMs / 1000.0, 2).ToString() & " ثانية")
            sb.AppendLine("رسالة السيرفر: " & result.Message)
        End If

        Return sb.ToString()
    End Function


End Class
