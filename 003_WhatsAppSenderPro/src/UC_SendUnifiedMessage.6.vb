' Sends one message to every student in selectedStudents over one of three channels: a linked
' WhatsApp Web device, the official WhatsApp Cloud API through Zenletra7WhatsAppService, or the
' active SMS provider. Each send method fills a summary with success and failure counts plus the
' first failure text. While sending, it collects one pending log per student and writes those logs
' only after the loop, so database work never interrupts delivery. WhatsApp outcomes go through
' SaveWhatsAppSendToMessageLogs, one WhatsAppMessageLogs row per call. SMS settings come from the
' SmsProviders table via GetActiveSmsProvider. Per-student text comes from filling the shared
' template after the student's school name is set.
Imports System.Data.SqlClient

Partial Public Class UC_SendUnifiedMessage
    Inherits UserControl

    ''' <summary>
    ''' Sends through the connected WhatsApp Web device and returns counts in which every selected
    ''' student ends up either in SuccessCount or FailedCount, never both. It always adds exactly
    ''' one pending log per student.
    ''' </summary>
    Private Function SendWhatsAppToSelectedStudents(bodyTemplate As String) As UnifiedWhatsAppSendSummary
        Dim summary As New UnifiedWhatsAppSendSummary()

        ' A device id of zero or less means no usable session. The whole batch is then reported as
        ' failed without trying any student. The message shown depends on whether a complex scope
        ' is configured.
        Dim deviceId As Integer = GetConnectedWhatsAppWebDeviceId()
        If deviceId <= 0 Then
            summary.FailedCount = selectedStudents.Count
            summary.FailureDetails = If(GetComplexWhatsAppScope() <> "",
                                        "لا توجد جلسة واتساب ويب متصلة ومخصصة لهذا المجمع. سمِّ الجهاز CMP:رمز_تفعيل_المجمع ثم اربطه.",
                                        "لا يوجد جهاز واتساب ويب متصل. افتح إدارة ربط واتساب وتأكد أن الحالة متصل.")
            Return summary
        End If

        If selectedStudents Is Nothing OrElse selectedStudents.Count = 0 Then Return summary

        ' The school name is resolved once and stamped onto each student so that the template
        ' variables see the same value for the whole batch.
        Dim schoolForSend As String = GetUnifiedSendSchoolName()
        Dim logBuffer As New List(Of WhatsAppPendingLog)()
        For Each student In selectedStudents
            Try
                ' A number that NormalizeWhatsAppMobile cannot normalize comes back empty. Such a
                ' student is counted as failed and logged with an empty body, and sending moves on
                ' to the next student.
                Dim mobile As String = NormalizeWhatsAppMobile(student.MobileNumber)
                If mobile = "" Then
                    summary.FailedCount += 1
                    logBuffer.Add(New WhatsAppPendingLog With {
                        .Student = student,
                        .MessageBody = "",
                        .IsSuccess = False,
                        .MessageID = "",
                        .MetaResponse = "",
                        .FailureReason = "رقم الجوال غير صالح للإرسال عبر واتساب."
                    })
                    Continue For
                End If

                ' This assigns onto the student object itself, so the change stays visible to the
                ' caller after the method returns.
                student.SchoolName = schoolForSend
                ' Attendance mode uses the attendance-specific variable replacement. Any other
                ' send uses the general message variables.
                Dim body As String = If(attendanceNotificationMode,
                                        ReplaceAttendanceVariables(bodyTemplate, student),
                                        ApplyMessageVariables(bodyTemplate, student))
                Dim apiResult As WhatsAppApiSendResult = SendWhatsAppViaWeb(deviceId, mobile, body)
                If apiResult.Success Then
                    summary.SuccessCount += 1
                    logBuffer.Add(New WhatsAppPendingLog With {
                        .Student = student,
                        .MessageBody = body,
                        .IsSuccess = True,
                        .MessageID = apiResult.MessageID,
                        .MetaResponse = apiResult.ResponseText,
                        .FailureReason = ""
                    })
                Else
                    summary.FailedCount += 1
                    logBuffer.Add(New WhatsAppPendingLog With {
                        .Student = student,
                        .MessageBody = body,
                        .IsSuccess = False,
                        .MessageID = apiResult.MessageID,
                        .MetaResponse = apiResult.ResponseText,
                        .FailureReason = apiResult.FailureReason
                    })
                    ' FailureDetails keeps only the first failure reason seen. Later failures
                    ' still raise the count but leave this text unchanged.
                    If summary.FailureDetails = "" Then summary.FailureDetails = apiResult.FailureReason
                End If
            Catch ex As Exception
                summary.FailedCount += 1
                logBuffer.Add(New WhatsAppPendingLog With {
                    .Student = student,
                    .MessageBody = "",
                    .IsSuccess = False,
                    .MessageID = "",
                    .MetaResponse = ex.Message,
                    .FailureReason = ex.Message
                })
                If summary.FailureDetails = "" Then
                    summary.FailureDetails = ex.Message
                End If
            End Try
        Next

        Dim logInsertFailures As Integer = 0
        Dim logSaveError As String = ""
        ' Logs are written in a second pass, one insert per buffered item. A zero row count or an
        ' exception is counted as a log failure without affecting the send summary.
        For Each item In logBuffer
            Try
                ' The log's template name is the trimmed title text. It falls back to a fixed
                ' label when the title box is missing or blank. Language is always "ar" for this
                ' channel.
                Dim ldRows As Integer = SaveWhatsAppSendToMessageLogs(item.Student, item.MessageBody, item.IsSuccess, item.MessageID, item.MetaResponse, item.FailureReason, "WhatsApp Web", If(txtTitle Is Nothing OrElse String.IsNullOrWhiteSpace(txtTitle.Text), "رسالة واتساب", txtTitle.Text.Trim()), "ar")
                If ldRows <= 0 Then
                    logInsertFailures += 1
                    If logSaveError = "" Then logSaveError = "لم تتم إضافة أي صف إلى جدول السجل."
                End If
            Catch ldex As Exception
                logInsertFailures += 1
                If logSaveError = "" Then logSaveError = ldex.Message
            End Try
        Next
        ' A single warning reports how many log rows were lost, together with the first save
        ' error. The summary is returned regardless.
        If logInsertFailures > 0 Then
            AppMsg.Warning("تمت معالجة إرسال واتساب، لكن تعذر حفظ " & logInsertFailures.ToString() & " سجل/سجلات في قاعدة المدرسة الحالية." & vbCrLf & logSaveError)
        End If

        Return summary
    End Function

    ''' <summary>
    ''' Sends through the Cloud API either as an approved template, when one is selected in the
    ''' template list, or as free-form text or media. Several checks run first, and each one fails
    ''' the whole batch before any message leaves.
    ''' </summary>
    Private Function SendWhatsAppCloudToSelectedStudents(bodyTemplate As String) As UnifiedWhatsAppSendSummary
        Dim summary As New UnifiedWhatsAppSendSummary()

        ' Unlike the Web path, an empty selection returns here before any validation runs, giving
        ' zero counts.
        If selectedStudents Is Nothing OrElse selectedStudents.Count = 0 Then Return summary

        Dim selectedTemplate = GetSelectedOfficialWhatsAppTemplate()
        Dim isTemplateSend As Boolean = selectedTemplate IsNot Nothing

        ' In attendance mode, the selected template must match the expected attendance template
        ' name, compared case-insensitively. For example, selecting no template while a name is
        ' expected compares "" against it and fails every student. An empty expected name skips
        ' this check.
        If attendanceNotificationMode Then
            Dim expectedTemplateName As String = GetExpectedAttendanceMetaTemplateName()
            If expectedTemplateName <> "" AndAlso Not String.Equals(If(selectedTemplate Is Nothing, "", selectedTemplate.TemplateName), expectedTemplateName, StringComparison.OrdinalIgnoreCase) Then
                summary.FailedCount = selectedStudents.Count
                summary.FailureDetails = If(attendanceNotificationType.Trim() = "متأخر",
                                            "إشعار التأخر عبر Meta يجب أن يستخدم قالب student_late فقط.",
                                            "إشعار الغياب عبر Meta يجب أن يستخدم قالب student_absence فقط.")
                Return summary
            End If
        End If

        ' Approved templates cannot have their text changed. The body typed in the editor must
        ' therefore equal the selected template's body after trimming, using an exact ordinal
        ' comparison.
        If isTemplateSend AndAlso Not String.Equals(If(bodyTemplate, "").Trim(), If(selectedTemplate.MessageBody, "").Trim(), StringComparison.Ordinal) Then
            summary.FailedCount = selectedStudents.Count
            summary.FailureDetails = "تم تعديل نص القالب الرسمي بعد اختياره." & vbCrLf &
                                     "أعد اختيار القالب من القائمة؛ فقوالب Meta لا تسمح بتغيير النص المعتمد."
            Return summary
        End If

        ' Attendance notices never carry an attachment. Otherwise the content-type combo decides,
        ' and a blank value is treated as no attachment.
        Dim contentType As String = If(attendanceNotificationMode, "بدون مرفق", If(cmbContentType Is Nothing, "بدون مرفق", cmbContentType.Text.Trim()))
        If contentType = "" Then contentType = "بدون مرفق"
        ' The combo's labels map to image, document, video or audio. Any other label, including
        ' the no-attachment one, becomes "text".
        Dim messageType As String = If(contentType = "صورة", "image",
                                      If(contentType = "PDF", "document",
                                      If(contentType = "فيديو", "video",
                                      If(contentType = "صوت", "audio", "text"))))
        ' A free-form media send needs an attachment path that exists on disk. Template sends skip
        ' this check because no file is uploaded for them.
        If Not isTemplateSend AndAlso messageType <> "text" Then
            If String.IsNullOrWhiteSpace(selectedAttachmentLocalPath) OrElse Not System.IO.File.Exists(selectedAttachmentLocalPath) Then
                summary.FailedCount = selectedStudents.Count
                summary.FailureDetails = "يرجى اختيار ملف المرفق قبل الإرسال عبر واتساب الرسمي."
                Return summary
            End If
        End If
        Dim schoolForCloud As String = GetUnifiedSendSchoolName()
        Dim logBuffer As New List(Of WhatsAppPendingLog)()

        For Each student In selectedStudents
            Try
                Dim mobile As String = NormalizeWhatsAppMobile(student.MobileNumber)
                If mobile = "" Then
                    summary.FailedCount += 1
                    logBuffer.Add(New WhatsAppPendingLog With {
                        .Student = student,
                        .MessageBody = "",
                        .IsSuccess = False,
                        .MessageID = "",
                        .MetaResponse = "",
                        .FailureReason = "رقم الجوال غير صالح للإرسال عبر واتساب."
                    })
                    Continue For
                End If

                student.SchoolName = schoolForCloud
                Dim msg As String = If(attendanceNotificationMode,
                                       ReplaceAttendanceVariables(bodyTemplate, student),
                                       ApplyMessageVariables(bodyTemplate, student))

                Dim success As Boolean = False
                Dim messageID As String = ""
                Dim responseText As String = ""
                Dim failureReason As String = ""
                ' Template sends pass the student so the service can fill the template's
                ' parameters. Null fields in the result are turned into empty strings before
                ' logging.
                If isTemplateSend Then
                    Dim apiResult As WhatsAppApiSendResult = SendWhatsAppViaZenletra7Cloud(mobile, selectedTemplate, student)
                    success = apiResult.Success
                    messageID = If(apiResult.MessageID, "")
                    responseText = If(apiResult.ResponseText, "")
                    failureReason = If(apiResult.FailureReason, "")
                Else
                    ' For plain text, the message goes in the caption argument and the body
                    ' argument stays empty. For media, the roles swap once the upload succeeds.
                    Dim sendBody As String = ""
                    Dim sendCaption As String = msg
                    Dim mediaId As String = ""
                    If messageType <> "text" Then
                        ' The attachment is uploaded again for every student, keyed by that
                        ' student's number. The returned media id is used only for that one send.
                        Dim upload = Zenletra7WhatsAppService.UploadMedia(mobile, selectedAttachmentLocalPath)
                        ' A missing result, an unsuccessful upload or a blank media id all count
                        ' as an upload failure. The student is logged and counted here directly
                        ' and skips the shared logging below, so nothing is counted twice.
                        If upload Is Nothing OrElse Not upload.Success OrElse String.IsNullOrWhiteSpace(upload.MediaId) Then
                            success = False
                            messageID = ""
                            responseText = If(upload Is Nothing, "", upload.ResponseText)
                            failureReason = If(upload IsNot Nothing, If(upload.Message, "تعذر رفع المرفق إلى واتساب."), "تعذر رفع المرفق إلى واتساب.")
                            summary.FailedCount += 1
                            If summary.FailureDetails = "" Then summary.FailureDetails = failureReason
                            logBuffer.Add(New WhatsAppPendingLog With {
                                .Student = student,
                                .MessageBody = msg,
                                .IsSuccess = False,
                                .MessageID = "",
                                .MetaResponse = responseText,
                                .FailureReason = failureReason
                            })
                            Continue For
                        End If

                        mediaId = upload.MediaId.Trim()
                        sendBody = msg
                        sendCaption = ""
                    End If

                    Dim fileName As String = ""
                    ' Only document sends carry a file name, taken from the local path without its
                    ' folder.
                    If messageType = "document" AndAlso Not String.IsNullOrWhiteSpace(selectedAttachmentLocalPath) Then
                        fileName = System.IO.Path.GetFileName(selectedAttachmentLocalPath)
                    End If

                    Dim apiResult As Zenletra7WhatsAppSendResult = Zenletra7WhatsAppService.SendFreeForm(
                        mobile,
                        messageType,
                        sendCaption,
                        mediaId,
                        sendBody,
                        fileName)
                    success = apiResult.Success
                    messageID = If(apiResult.MessageId, "")
                    responseText = If(apiResult.ResponseText, "")
                    failureReason = If(apiResult.Message, "")
                    ' When the service reports that a template is required, its message is
                    ' replaced by a fixed explanation that the chat window for this number is
                    ' closed.
                    If Not apiResult.Success AndAlso apiResult.RequiresTemplate Then
                        failureReason = "نافذة محادثة واتساب لهذا الرقم مغلقة." & vbCrLf &
                                        "يجب استخدام قالب Meta معتمد لبدء المحادثة، وبعد رد ولي الأمر يمكن إرسال النصوص والمرفقات العادية."
                    End If
                End If

                ' Every student that reaches this point gets exactly one count and one log entry.
                ' The upload-failure and invalid-number branches return early, so they are not
                ' counted again.
                If success Then
                    summary.SuccessCount += 1
                Else
                    summary.FailedCount += 1
                    If summary.FailureDetails = "" Then summary.FailureDetails = failureReason
                End If

                logBuffer.Add(New WhatsAppPendingLog With {
                    .Student = student,
                    .MessageBody = msg,
                    .IsSuccess = success,
                    .MessageID = messageID,
                    .MetaResponse = responseText,
                    .FailureReason = failureReason
                })

            Catch ex As Exception
                summary.FailedCount += 1
                logBuffer.Add(New WhatsAppPendingLog With {
                    .Student = student,
                    .MessageBody = "",
                    .IsSuccess = False,
                    .MessageID = "",
                    .MetaResponse = ex.Message,
                    .FailureReason = ex.Message
                })
                If summary.FailureDetails = "" Then summary.FailureDetails = ex.Message
            End Try
        Next

        ' The log's template name and language are fixed for the whole batch. Template sends
        ' record the template's own name and language, falling back to "ar" when the language is
        ' blank. Free-form sends record the title text or the default label.
        Dim logTemplateName As String = "free_text"
        Dim logLanguageCode As String = "ar"
        If isTemplateSend Then
            logTemplateName = selectedTemplate.TemplateName
            logLanguageCode = If(selectedTemplate.LanguageCode, "").Trim()
            If logLanguageCode = "" Then logLanguageCode = "ar"
        Else
            logTemplateName = If(txtTitle Is Nothing OrElse String.IsNullOrWhiteSpace(txtTitle.Text), "رسالة واتساب", txtTitle.Text.Trim())
        End If

        Dim logInsertFailures As Integer = 0
        Dim logSaveError As String = ""
        For Each item In logBuffer
            Try
                Dim ldRows As Integer = SaveWhatsAppSendToMessageLogs(item.Student, item.MessageBody, item.IsSuccess, item.MessageID, item.MetaResponse, item.FailureReason, "WhatsApp Cloud", logTemplateName, logLanguageCode)
                If ldRows <= 0 Then
                    logInsertFailures += 1
                    If logSaveError = "" Then logSaveError = "لم تتم إضافة أي صف إلى جدول السجل."
                End If
            Catch ldex As Exception
                logInsertFailures += 1
                If logSaveError = "" Then logSaveError = ldex.Message
            End Try
        Next

        If logInsertFailures > 0 Then
            AppMsg.Warning("تمت معالجة إرسال واتساب، لكن تعذر حفظ " & logInsertFailures.ToString() & " سجل/سجلات في قاعدة المدرسة الحالية." & vbCrLf & logSaveError)
        End If

        Return summary
    End Function
    ''' <summary>
    ''' Inserts one WhatsAppMessageLogs row and returns the affected row count, which callers treat
    ''' as a failure when it is zero or less. A Nothing student returns 0 without opening a
    ''' connection.
    ''' </summary>
    Private Function SaveWhatsAppSendToMessageLogs(student As SelectedStudentInfo,
                                                   messageBody As String,
                                                   isSuccess As Boolean,
                                                   messageId As String,
                                                   metaResponse As String,
                                                   failureReason As String,
                                                   Optional sendChannel As String = "WhatsApp Web",
                                                   Optional templateName As String = "free_text",
                                                   Optional languageCode As String = "ar") As Integer
        If student Is Nothing Then Return 0

        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()
                Dim sql As String =
                    "INSERT INTO WhatsAppMessageLogs " &
                    "(PhoneNumber, TemplateName, LanguageCode, MessageID, MessageStatus, MetaResponse, SentAt, FailedReason, SendChannel, MessageBody, " &
                    "AppReadStatus, AppReadAt, StudentID, StudentName) " &
                    "VALUES (@PhoneNumber, @TemplateName, @LanguageCode, @MessageID, @MessageStatus, @MetaResponse, @SentAt, @FailedReason, @SendChannel, @MessageBody, " &
                    "@AppReadStatus, @AppReadAt, @StudentID, @StudentName)"

                Using cmd As New SqlCommand(sql, con)
                    Dim finalStatus As String = If(isSuccess, "accepted", "failed")
                    ' When no message id was returned, a local id is built from "WA-", the current
                    ' time down to milliseconds, and the student's server id. This way each row
                    ' still gets a value in that column.
                    Dim finalMessageID As String = If(String.IsNullOrWhiteSpace(messageId),
                                                      "WA-" & DateTime.Now.ToString("yyyyMMddHHmmssfff") & "-" & student.ServerStudentId.ToString(),
                                                      messageId)

                    cmd.Parameters.AddWithValue("@PhoneNumber", If(student.MobileNumber, "").Trim())
                    cmd.Parameters.AddWithValue("@TemplateName", If(templateName, ""))
                    cmd.Parameters.AddWithValue("@LanguageCode", If(languageCode, ""))
                    cmd.Parameters.AddWithValue("@MessageID", finalMessageID)
                    cmd.Parameters.AddWithValue("@MessageStatus", finalStatus)
                    cmd.Parameters.AddWithValue("@MetaResponse", If(metaResponse, ""))
                    cmd.Parameters.AddWithValue("@SentAt", DateTime.Now)

                    ' A successful send stores NULL as the failure reason. A failed send with a
                    ' blank reason stores a generic failure text instead.
                    If isSuccess Then
                        cmd.Parameters.AddWithValue("@FailedReason", DBNull.Value)
                    Else
                        cmd.Parameters.AddWithValue("@FailedReason", If(String.IsNullOrWhiteSpace(failureReason),
                                                                       "فشل إرسال واتساب",
                                                                       failureReason))
                    End If

                    ' If sendChannel is passed as Nothing explicitly, the row records a plain
                    ' "WhatsApp" rather than the optional default.
                    cmd.Parameters.AddWithValue("@SendChannel", If(sendChannel, "WhatsApp"))
                    cmd.Parameters.AddWithValue("@MessageBody", If(messageBody, ""))
                    cmd.Parameters.AddWithValue("@AppReadStatus", "—")
                    cmd.Parameters.AddWithValue("@AppReadAt", DBNull.Value)

                    ' A server student id of zero or below is stored as NULL, so no student
                    ' reference is recorded.
                    If student.ServerStudentId > 0 Then
                        cmd.Parameters.AddWithValue("@StudentID", student.ServerStudentId)
                    Else
                        cmd.Parameters.AddWithValue("@StudentID", DBNull.Value)
                    End If

                    cmd.Parameters.AddWithValue("@StudentName", If(student.StudentName, "").Trim())
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            ' Every database error is rethrown as ApplicationException, with a prefixed message
            ' and the original exception as its inner exception. Both send methods catch it and
            ' record its message as the log-save error.
            Throw New ApplicationException("تعذر حفظ سجل واتساب في قاعدة المدرسة الحالية: " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when an active provider row was read with a positive id. Any error while
    ''' reading is treated as no provider.
    ''' </summary>
    Private Function HasActiveSmsProvider() As Boolean
        Try
            Dim provider = GetActiveSmsProvider()
            Return provider IsNot Nothing AndAlso provider.ProviderID > 0
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Picks one active provider, preferring rows flagged as default and then the lowest
    ''' ProviderID. ISNULL keeps text columns from coming back as DBNull. The method returns Nothing
    ''' both when no active row exists and when any exception occurs.
    ''' </summary>
    Private Function GetActiveSmsProvider() As UnifiedSmsProviderConfig
        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()
                Dim sql As String =
                    "SELECT TOP 1 ProviderID, ISNULL(ProviderCode,N'') ProviderCode, ISNULL(ProviderName,N'') ProviderName, " &
                    "ISNULL(ApiSendUrl,N'') ApiSendUrl, ISNULL(Username,N'') Username, ISNULL(ApiKey,N'') ApiKey, " &
                    "ISNULL(ApiSecret,N'') ApiSecret, ISNULL(SenderName,N'') SenderName, ISNULL(AuthType,N'') AuthType " &
                    "FROM dbo.SmsProviders " &
                    "WHERE ISNULL(IsActive,0)=1 " &
                    "ORDER BY ISNULL(IsDefault,0) DESC, ProviderID"
                Using cmd As New SqlCommand(sql, con)
                    Using rdr = cmd.ExecuteReader()
                        If Not rdr.Read() Then Return Nothing
                        Return New UnifiedSmsProviderConfig With {
                            .ProviderID = Convert.ToInt32(rdr("ProviderID")),
                            .ProviderCode = rdr("ProviderCode").ToString().Trim(),
                            .ProviderName = rdr("ProviderName").ToString().Trim(),
                            .ApiSendUrl = rdr("ApiSendUrl").ToString().Trim(),
                            .Username = rdr("Username").ToString().Trim(),
                            .ApiKey = rdr("ApiKey").ToString().Trim(),
                            .ApiSecret = rdr("ApiSecret").ToString(),
                            .SenderName = rdr("SenderName").ToString().Trim(),
                            .AuthType = rdr("AuthType").ToString().Trim()
                        }
                    End Using
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Normalizes a number to a 12-digit international form beginning 9665, or returns "" when that
    ''' is not possible. For example, "+966 50-000-0001", "00966500000001", "0500000001" and
    ''' "500000001" all become "966500000001".
    ''' </summary>
    Private Function NormalizeSaudiSmsMobile(mobile As String) As String
        If String.IsNullOrWhiteSpace(mobile) Then Return ""
        Dim out As String = mobile.Trim()
        out = out.Replace("+", "").Replace(" ", "").Replace("-", "").Replace("(", "").Replace(")", "")
        ' Removing the first two characters turns a 00966 prefix into 966 before the local-format
        ' checks run.
        If out.StartsWith("00966") Then out = out.Substring(2)
        If out.StartsWith("05") AndAlso out.Length = 10 Then
            out = "966" & out.Substring(1)
        ElseIf out.StartsWith("5") AndAlso out.Length = 9 Then
            out = "966" & out
        End If
        If out.StartsWith("9665") AndAlso out.Length = 12 Then Return out
        Return ""
    End Function
    ''' <summary>
    ''' The backslash is escaped first so the backslashes added by later replacements are not
    ''' doubled. CRLF is replaced before lone CR and LF, so each line break becomes one \n rather
    ''' than two.
    ''' </summary>
    Private Function EscapeSmsJson(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("\", "\\").Replace("""", "\""").Replace(vbCrLf, "\n").Replace(vbCr, "\n").Replace(vbLf, "\n").Replace(vbTab, "\t")
    End Function
    ''' <summary>
    ''' Sends SMS through the active provider, with one attempt per student. As in the WhatsApp
    ''' methods, outcomes are buffered and logged after the loop.
    ''' </summary>
    Private Function SendSmsToSelectedStudents(bodyTemplate As String) As UnifiedSmsSendSummary
        Dim summary As New UnifiedSmsSendSummary()
        Dim provider = GetActiveSmsProvider()

        ' Without an active provider, every selected student is counted as failed and nothing is
        ' attempted.
        If provider Is Nothing OrElse provider.ProviderID <= 0 Then
            summary.FailedCount = selectedStudents.Count
            summary.FailureDetails = "لا يوجد مزود رسائل SMS نشط."
            Return summary
        End If

        If selectedStudents Is Nothing OrElse selectedStudents.Count = 0 Then Return summary

        ' The provider code is trimmed and upper-cased once, then compared against the two
        ' supported codes for each student.
        Dim providerCode As String = provider.ProviderCode.Trim().ToUpperInvariant()
        Dim schoolForSend As String = GetUnifiedSendSchoolName()
        Dim logBuffer As New List(Of SmsPendingLog)()
        For Each student In selectedStudents
            Try
                Dim mobile As String = NormalizeSaudiSmsMobile(student.MobileNumber)
                If mobile = "" Then
                    summary.FailedCount += 1
                    logBuffer.Add(New SmsPendingLog With {
                        .Student = student,
                        .MessageBody = "",
                        .IsSuccess = False,
                        .ProviderName = provider.ProviderName,
                        .FailureReason = "رقم الجوال غير صالح للإرسال عبر SMS."
                    })
                    Continue For
                End If

                student.SchoolName = schoolForSend
                ' SMS text always goes through ApplyMessageVariables, whether or not attendance
                ' mode is on.
                Dim msg As String = ApplyMessageVariables(bodyTemplate, student)

                Dim success As Boolean = False
                If providerCode = "OURSMS" Then
                    success = SendSmsViaOurSms(provider, mobile, msg)
                ElseIf providerCode = "MADAR" Then
                    success = SendSmsViaMadar(provider, mobile, msg)
                Else
                    ' An unsupported provider code throws inside the per-student Try. Each student
                    ' is therefore logged as failed with this message, and the first one sets
                    ' FailureDetails.
                    Throw New Exception("مزود SMS الحالي غير مربوط بالإرسال الموحد: " & provider.ProviderName)
                End If

                If success Then
                    summary.SuccessCount += 1
                    logBuffer.Add(New SmsPendingLog With {
                        .Student = student,
                        .MessageBody = msg,
                        .IsSuccess = True,
                        .ProviderName = provider.ProviderName,
                        .FailureReason = ""
                    })
                Else
                    ' A False result from the provider raises the failed count but does not set
                    ' FailureDetails. In this loop that text is filled only from exceptions.
                    summary.FailedCount += 1
                    logBuffer.Add(New SmsPendingLog With {
                        .Student = student,
                        .MessageBody = msg,
                        .IsSuccess = False,
                        .ProviderName = provider.ProviderName,
                        .FailureReason = "مزود SMS لم يرجع نتيجة إرسال ناجحة."
                    })
                End If

            Catch ex As Exception
                summary.FailedCount += 1
                logBuffer.Add(New SmsPendingLog With {
                    .Student = student,
                    .MessageBody = "",
                    .IsSuccess = False,
                    .ProviderName = provider.ProviderName,
                    .FailureReason = ex.Message
                })
                If summary.FailureDetails = "" Then summary.FailureDetails = ex.Message
            End Try
        Next

        ' Each log is saved independently, and any exception is discarded. A failed SMS log write
        ' is neither counted nor shown to the user.
        For Each item In logBuffer
            Try
                SaveSmsSendToMessageLogs(item.Student, item.MessageBody, item.IsSuccess, item.ProviderName, item.FailureReason)
            Catch
            End Try
        Next

        Return summary
    End Function
End Class
