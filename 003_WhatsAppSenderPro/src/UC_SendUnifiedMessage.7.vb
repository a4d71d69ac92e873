' Sends and logs SMS messages and handles file attachments for the unified message control. Two
' SMS gateway calls each post a JSON body over HTTPS with a bearer token, and a logger writes each
' SMS attempt as a row in WhatsAppMessageLogs. Attachments flow from the content-type combo, which
' decides whether a file can be picked, through the file dialog and local checks, to an immediate
' multipart upload. The parsed upload reply fills the class-level uploadedAttachment fields that
' the rest of the control reads. ClearAttachmentState resets those fields whenever the type or
' file changes, so an earlier upload never outlives a new choice.
Imports System.IO
Imports System.Data.SqlClient

Partial Public Class UC_SendUnifiedMessage
    Inherits UserControl

    ''' <summary>
    ''' Endpoint that UploadAttachmentToServer posts every picked file to as a single multipart form
    ''' field named "file".
    ''' </summary>
    Private Const ServerUploadUrl As String = "https://api.sender-host.example/api/upload-attachment"
    ' ===== SMS Sender Helpers =====

    Private Function SaveSmsSendToMessageLogs(
    student As SelectedStudentInfo,
    messageBody As String,
    isSuccess As Boolean,
    providerName As String,
    failureReason As String
) As Integer

        ' Without a student there is no phone number or name to store, so nothing is written.
        If student Is Nothing Then Return 0

        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()

                Dim sql As String = "INSERT INTO WhatsAppMessageLogs (PhoneNumber, TemplateName, LanguageCode, MessageID, MessageStatus, MetaResponse, SentAt, FailedReason, SendChannel, MessageBody, AppReadStatus, AppReadAt, StudentID, StudentName) VALUES (@PhoneNumber, @TemplateName, @LanguageCode, @MessageID, @MessageStatus, @MetaResponse, @SentAt, @FailedReason, @SendChannel, @MessageBody, @AppReadStatus, @AppReadAt, @StudentID, @StudentName)"

                Using cmd As New SqlCommand(sql, conn)

                    ' Each text input is turned to an empty string when Nothing and trimmed, so a
                    ' missing value never becomes a Nothing that AddWithValue would have to carry.
                    Dim phoneText As String =
                    If(student.MobileNumber Is Nothing, "", student.MobileNumber.Trim())

                    Dim providerText As String =
                    If(providerName Is Nothing, "", providerName.Trim())

                    Dim reasonText As String =
                    If(failureReason Is Nothing, "", failureReason.Trim())

                    Dim statusText As String =
                    If(isSuccess, "accepted", "failed")

                    ' Builds a unique MessageID from the local time to the millisecond plus the
                    ' server student id. For example, id 42 gives "SMS-" followed by 17 time
                    ' digits and "-42". An id of 0 still yields a trailing "-0" here, even though
                    ' StudentID is stored as NULL further down.
                    Dim generatedCampaignId As String =
                    "SMS-" & DateTime.Now.ToString("yyyyMMddHHmmssfff") & "-" & student.ServerStudentId.ToString()

                    ' MetaResponse holds the provider name, and the trimmed failure reason after "
                    ' | " when one was given. For example, provider "X" with reason "timeout"
                    ' gives "SMS Provider: X | timeout".
                    Dim responseText As String =
                    "SMS Provider: " & providerText

                    If reasonText <> "" Then
                        responseText = responseText & " | " & reasonText
                    End If

                    cmd.Parameters.AddWithValue("@PhoneNumber", phoneText)
                    ' TemplateName and SendChannel are both fixed to "SMS", which sets these rows
                    ' apart from template-based WhatsApp rows in the same table.
                    cmd.Parameters.AddWithValue("@TemplateName", "SMS")
                    cmd.Parameters.AddWithValue("@LanguageCode", "ar")
                    cmd.Parameters.AddWithValue("@MessageID", generatedCampaignId)
                    cmd.Parameters.AddWithValue("@MessageStatus", statusText)
                    cmd.Parameters.AddWithValue("@MetaResponse", responseText)
                    cmd.Parameters.AddWithValue("@SentAt", DateTime.Now)

                    ' A successful send stores NULL as the failure reason. A failed send with no
                    ' reason text falls back to a fixed Arabic message, so a failed row always has
                    ' a non-empty FailedReason.
                    If isSuccess Then
                        cmd.Parameters.AddWithValue("@FailedReason", DBNull.Value)
                    Else
                        cmd.Parameters.AddWithValue("@FailedReason", If(reasonText = "", "فشل إرسال SMS", reasonText))
                    End If

                    cmd.Parameters.AddWithValue("@SendChannel", "SMS")
                    cmd.Parameters.AddWithValue("@MessageBody", If(messageBody Is Nothing, "", messageBody))

                    ' SMS has no read receipts, so the app read status gets a dash placeholder and
                    ' the read time stays NULL.
                    cmd.Parameters.AddWithValue("@AppReadStatus", "—")
                    cmd.Parameters.AddWithValue("@AppReadAt", DBNull.Value)

                    ' Only positive server ids are stored as a reference; zero or negative ids
                    ' become NULL.
                    If student.ServerStudentId > 0 Then
                        cmd.Parameters.AddWithValue("@StudentID", student.ServerStudentId)
                    Else
                        cmd.Parameters.AddWithValue("@StudentID", DBNull.Value)
                    End If

                    cmd.Parameters.AddWithValue("@StudentName",
                    If(student.StudentName Is Nothing, "", student.StudentName.Trim()))

                    Return cmd.ExecuteNonQuery()
                End Using
            End Using

        Catch ex As Exception
            AppMsg.Error("فشل حفظ SMS في سجل الرسائل:" & vbCrLf & ex.Message)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Sends one SMS through the first gateway and returns True when the HTTP status is 2xx.
    ''' Missing settings, token, sender name, number or text throw before any network call.
    ''' Transport and HTTP errors are rethrown as a plain Exception whose message carries the
    ''' server's error body when there is one, so callers must catch exceptions as well as check the
    ''' result.
    ''' </summary>
    Private Function SendSmsViaMadar(cfg As UnifiedSmsProviderConfig,
                                 mobile As String,
                                 messageText As String) As Boolean

        If cfg Is Nothing Then
            Throw New Exception("إعدادات مزود المدار التقني غير متوفرة.")
        End If

        ' A blank configured URL falls back to the gateway's built-in send address. Unlike
        ' SendSmsViaOurSms, a missing sender name here is an error and not a default.
        Dim url As String = If(cfg.ApiSendUrl, "").Trim()

        If url = "" Then
            url = "https://app.mobile.net.sa/api/v1/send"
        End If

        Dim token As String = If(cfg.ApiKey, "").Trim()
        Dim senderName As String = If(cfg.SenderName, "").Trim()

        If token = "" Then
            Throw New Exception("API Token الخاص بالمدار التقني غير موجود.")
        End If

        If senderName = "" Then
            Throw New Exception("اسم المرسل الخاص بالمدار التقني غير محدد.")
        End If

        If String.IsNullOrWhiteSpace(mobile) Then
            Throw New Exception("رقم الجوال غير صالح للإرسال عبر المدار التقني.")
        End If

        If String.IsNullOrWhiteSpace(messageText) Then
            Throw New Exception("نص رسالة SMS فارغ.")
        End If

        ' Forces TLS 1.2 through ServicePointManager. This setting is process-wide, so it also
        ' affects every later HttpWebRequest in the application.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        ' The JSON is assembled by hand, and each user value passes through EscapeSmsJson. The
        ' body asks for immediate delivery and sets allow_duplicate to true, so the gateway
        ' accepts repeated identical texts to the same number.
        Dim jsonBody As String =
        "{" &
        """number"":""" & EscapeSmsJson(mobile) & """," &
        """senderName"":""" & EscapeSmsJson(senderName) & """," &
        """sendAtOption"":""Now""," &
        """messageBody"":""" & EscapeSmsJson(messageText) & """," &
        """allow_duplicate"":true" &
        "}"

        Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(jsonBody)

        Dim req As System.Net.HttpWebRequest =
        CType(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)

        req.Method = "POST"
        req.ContentType = "application/json"
        req.Accept = "application/json"
        ' Both timeouts are 20000 ms, which is 20 seconds each for getting a response and for
        ' reading or writing the stream.
        req.Timeout = 20000
        req.ReadWriteTimeout = 20000
        req.UserAgent = "MsgSender/1.0"
        req.Headers(System.Net.HttpRequestHeader.Authorization) = "Bearer " & token
        req.ContentLength = data.Length

        Try
            Using stream As System.IO.Stream = req.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using

            Using resp As System.Net.HttpWebResponse = CType(req.GetResponse(), System.Net.HttpWebResponse)

                Dim responseBody As String = ""

                Using sr As New System.IO.StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8)
                    responseBody = sr.ReadToEnd()
                End Using

                ' HttpWebRequest normally raises WebException for 4xx and 5xx replies, so in
                ' practice this check matters mainly for other non-2xx codes that reach this
                ' point.
                Dim isHttpSuccess As Boolean =
                (CInt(resp.StatusCode) >= 200 AndAlso CInt(resp.StatusCode) < 300)

                If Not isHttpSuccess Then
                    Return False
                End If

                ' An empty 2xx body counts as accepted, because there is nothing to inspect.
                If String.IsNullOrWhiteSpace(responseBody) Then
                    Return True
                End If

                ' Looks for a "status" key whose value is "Success", allowing any spacing around
                ' the colon and any letter case. For example, {"Status" : "success"} matches.
                Dim successPattern As String = """status""\s*:\s*""Success"""

                If System.Text.RegularExpressions.Regex.IsMatch(
                responseBody,
                successPattern,
                System.Text.RegularExpressions.RegexOptions.IgnoreCase
            ) Then
                    Return True
                End If

                ' Because isHttpSuccess is already known to be True here, a 2xx reply with an
                ' unrecognised body is also treated as sent.
                Return isHttpSuccess

            End Using

        Catch ex As System.Net.WebException

            ' Starts with the framework's message and replaces it with the server's error body
            ' when that body is non-blank. Any failure while reading the body is ignored so the
            ' original message survives.
            Dim errorMsg As String = ex.Message

            Try
                If ex.Response IsNot Nothing Then
                    Using errResp As System.Net.WebResponse = ex.Response
                        Using sr As New System.IO.StreamReader(errResp.GetResponseStream(), System.Text.Encoding.UTF8)
                            Dim txt As String = sr.ReadToEnd()
                            If txt.Trim() <> "" Then
                                errorMsg = txt
                            End If
                        End Using
                    End Using
                End If
            Catch
            End Try

            Throw New Exception("فشل إرسال SMS عبر المدار التقني: " & errorMsg)

        End Try

    End Function

    ''' <summary>
    ''' Sends one SMS through the second gateway and returns True only for a 2xx status. Error
    ''' handling matches SendSmsViaMadar: a WebException becomes a plain Exception carrying the
    ''' server error text. The settings are trimmed directly, so this method relies on cfg and its
    ''' ApiSendUrl, ApiKey and SenderName being non-Nothing.
    ''' </summary>
    Private Function SendSmsViaOurSms(cfg As UnifiedSmsProviderConfig,
                                  mobile As String,
                                  messageText As String) As Boolean

        Dim url As String = cfg.ApiSendUrl.Trim()
        If url = "" Then
            url = "https://api.oursms.com/msgs/sms"
        End If

        Dim token As String = cfg.ApiKey.Trim()
        Dim senderName As String = cfg.SenderName.Trim()

        If token = "" Then
            Throw New Exception("API Token الخاص بـ OurSMS غير موجود.")
        End If

        If senderName = "" Then
            ' A blank sender name falls back to a fixed default, so only the token is required.
            senderName = "oursms"
        End If

        ' TLS 1.2 لحماية الاتصال
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        ' بناء JSON للطلب ضمن القيم المدخلة
        Dim jsonBody As String =
    "{""src"":""" & EscapeSmsJson(senderName) & """," &
    """dests"":[""" & EscapeSmsJson(mobile) & """]," &
    """body"":""" & EscapeSmsJson(messageText) & """" &
    "}"

        ' The body sends the single number inside a one-element "dests" array; "src" carries the
        ' sender name and "body" the text.
        Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(jsonBody)

        Dim req As System.Net.HttpWebRequest =
    CType(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)

        req.Method = "POST"
        req.ContentType = "application/json"
        req.Accept = "application/json"
        req.Timeout = 20000
        req.ReadWriteTimeout = 20000
        req.UserAgent = "MsgSender/1.0"
        req.Headers(System.Net.HttpRequestHeader.Authorization) = "Bearer " & token
        req.ContentLength = data.Length

        Try
            Using stream As System.IO.Stream = req.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using

            Using resp As System.Net.HttpWebResponse = CType(req.GetResponse(), System.Net.HttpWebResponse)
                ' The response body is read fully but thrown away, so the result depends only on
                ' the status code.
                Using sr As New System.IO.StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8)
                    sr.ReadToEnd()
                End Using

                Return CInt(resp.StatusCode) >= 200 AndAlso CInt(resp.StatusCode) < 300
            End Using

        Catch ex As System.Net.WebException
            Dim errorMsg As String = ex.Message

            Try
                If ex.Response IsNot Nothing Then
                    Using errResp As System.Net.WebResponse = ex.Response
                        Using sr As New System.IO.StreamReader(errResp.GetResponseStream(), System.Text.Encoding.UTF8)
                            Dim txt As String = sr.ReadToEnd()
                            If txt.Trim() <> "" Then
                                errorMsg = txt
                            End If
                        End Using
                    End Using
                End If
            Catch
            End Try

            Throw New Exception("فشل إرسال SMS عبر OurSMS: " & errorMsg)
        End Try

    End Function

    ''' <summary>
    ''' Shared change handler for summary inputs. It refreshes the card values and restyles the two
    ''' option checkboxes, skipping either one that has not been created.
    ''' </summary>
    Private Sub AnySummaryValueChanged(sender As Object, e As EventArgs)
        UpdateSummaryCardValues()
        If chkRequireAck IsNot Nothing Then StyleOptionCheck(chkRequireAck)
        If chkRequireReply IsNot Nothing Then StyleOptionCheck(chkRequireReply)
    End Sub

    Private Sub UpdateSummaryCard()
        UpdateSummaryCardValues()
    End Sub

    ''' <summary>
    ''' Describes the grades of the selected students for the summary card. It returns the Arabic
    ''' text for "none" when there are no non-blank grades, and the grade itself when there is
    ''' exactly one. Otherwise it returns the count with an Arabic plural; for example, grades A, A,
    ''' B give 2 distinct grades and the text "2 صفوف".
    ''' </summary>
    Private Function GetSelectedGradesSummary() As String
        Dim grades As List(Of String) = selectedStudents.
        Select(Function(s) s.GradeName).
        Where(Function(x) x.Trim() <> "").
        Distinct().ToList()

        If grades.Count = 0 Then Return "لا يوجد"
        If grades.Count = 1 Then Return grades(0)
        Return grades.Count.ToString() & " صفوف"
    End Function

    ''' <summary>
    ''' Resets the attachment whenever the content type changes, so an upload made for the old type
    ''' is never sent under the new one. Does nothing if any of the three controls is still Nothing.
    ''' </summary>
    Private Sub cmbContentType_SelectedIndexChanged(sender As Object, e As EventArgs)
        If cmbContentType Is Nothing OrElse txtAttachment Is Nothing OrElse btnAttachment Is Nothing Then Return

        ClearAttachmentState()
        txtAttachment.Text = ""
        txtAttachment.ForeColor = TextMuted

        Dim typeName As String = cmbContentType.Text.Trim()

        ' The "no attachment" type locks the box and disables file picking. The "link" type leaves
        ' the box editable for a typed URL, with picking disabled. Every other type enables the
        ' pick button and shows the "no file chosen" placeholder.
        If typeName = "بدون مرفق" Then
            txtAttachment.Text = "لا يوجد مرفق"
            txtAttachment.ReadOnly = True
            btnAttachment.Enabled = False
            btnAttachment.BackColor = Color.FromArgb(235, 238, 245)
            btnAttachment.ForeColor = TextMuted

        ElseIf typeName = "رابط" Then
            txtAttachment.Text = ""
            txtAttachment.ReadOnly = False
            txtAttachment.ForeColor = System.Drawing.Color.Black
            btnAttachment.Enabled = False
            btnAttachment.BackColor = Color.FromArgb(235, 238, 245)
            btnAttachment.ForeColor = TextMuted

        Else
            txtAttachment.Text = "لم يتم اختيار ملف"
            txtAttachment.ReadOnly = True
            btnAttachment.Enabled = True
            btnAttachment.BackColor = Color.FromArgb(245, 249, 255)
            btnAttachment.ForeColor = Blue
        End If

        UpdateSummaryCardValues()
    End Sub

    ''' <summary>
    ''' Opens a file dialog whose filter matches the current content type, then validates and
    ''' uploads the chosen file straight away. Types without a file filter, such as link or no
    ''' attachment, only show a warning.
    ''' </summary>
    Private Sub btnAttachment_Click(sender As Object, e As EventArgs)
        Dim filter As String = ""
        Dim typeName As String = cmbContentType.Text.Trim()

        Select Case typeName
            Case "صورة"
                filter = "ملفات الصور|*.jpg;*.jpeg;*.png"
            Case "PDF"
                filter = "ملفات PDF|*.pdf"
            Case "فيديو"
                filter = "ملفات الفيديو|*.mp4"
            Case "صوت"
                filter = "ملفات الصوت|*.mp3;*.ogg;*.m4a;*.aac;*.amr"
            Case Else
                AppMsg.Warning("اختر نوع محتوى مناسب أولاً.")
                Return
        End Select

        Using ofd As New OpenFileDialog()
            ofd.Title = "اختيار المرفق"
            ofd.Filter = filter
            ofd.Multiselect = False

            If ofd.ShowDialog() = DialogResult.OK Then
                ' Clears earlier upload results before recording the new path, so a failed
                ' validation or upload cannot leave the previous file's URL in place.
                ClearAttachmentState()

                selectedAttachmentLocalPath = ofd.FileName
                txtAttachment.Text = Path.GetFileName(ofd.FileName)
                txtAttachment.ForeColor = Navy

                ' On a failed check the state is cleared again and the placeholder text restored,
                ' so selectedAttachmentLocalPath is never left pointing at a rejected file.
                If Not ValidateAttachmentFile(ofd.FileName) Then
                    ClearAttachmentState()
                    txtAttachment.Text = "لم يتم اختيار ملف"
                    Return
                End If

                UploadSelectedAttachmentNow(ofd.FileName)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Empties every attachment field shared with the send path. Call it before any new selection
    ''' so the local path and the upload result always describe the same file.
    ''' </summary>
    Private Sub ClearAttachmentState()
        selectedAttachmentLocalPath = ""
        uploadedAttachmentUrl = ""
        uploadedAttachmentType = ""
        uploadedAttachmentFileName = ""
        uploadedAttachmentOriginalFileName = ""
        uploadedAttachmentContentType = ""
        uploadedAttachmentSizeBytes = 0
    End Sub

    ''' <summary>
    ''' Checks that the file exists and that its extension suits the selected type. It then compares
    ''' the file length against a per-type byte limit. It warns and returns False on the first
    ''' problem, and any exception, such as an access error, also gives False.
    ''' </summary>
    Private Function ValidateAttachmentFile(localFilePath As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(localFilePath) OrElse Not IO.File.Exists(localFilePath) Then
                AppMsg.Warning("الملف غير موجود.")
                Return False
            End If

            Dim ext As String = IO.Path.GetExtension(localFilePath).ToLower()
            Dim sizeBytes As Long = New IO.FileInfo(localFilePath).Length
            Dim maxAllowed As Long = 0

            Select Case cmbContentType.Text.Trim()
                Case "صورة"
                    If ext <> ".jpg" AndAlso ext <> ".jpeg" AndAlso ext <> ".png" Then
                        AppMsg.Warning("نوع الصورة غير مسموح. المسموح: JPG, JPEG, PNG")
                        Return False
                    End If
                    ' 3 * 1024 * 1024 is 3,145,728 bytes. PDF allows 5 MB and video 15 MB, and the
                    ' same MB formula is used for each.
                    maxAllowed = 3 * 1024 * 1024

                Case "PDF"
                    If ext <> ".pdf" Then
                        AppMsg.Warning("يجب اختيار ملف PDF.")
                        Return False
                    End If
                    maxAllowed = 5 * 1024 * 1024

                Case "فيديو"
                    If ext <> ".mp4" Then
                        AppMsg.Warning("يجب اختيار ملف MP4.")
                        Return False
                    End If
                    maxAllowed = 15 * 1024 * 1024

                Case "صوت"
                    If ext <> ".mp3" AndAlso ext <> ".ogg" AndAlso ext <> ".m4a" AndAlso ext <> ".aac" AndAlso ext <> ".amr" Then
                        AppMsg.Warning("نوع الملف الصوتي غير مسموح. المسموح: MP3, OGG, M4A, AAC, AMR")
                        Return False
                    End If
                    ' No client-side size limit is set for audio.
                    maxAllowed = Long.MaxValue

                Case Else
                    AppMsg.Warning("اختر نوع محتوى مناسب أولاً.")
                    Return False
            End Select

            ' For the warning the limit is shown in MB rounded to two places; for example,
            ' 3,145,728 / 1024 / 1024 gives "3 MB". Audio can never exceed its limit, since that
            ' limit is Long.MaxValue.
            If sizeBytes > maxAllowed Then
                AppMsg.Warning("حجم الملف أكبر من المسموح." & vbCrLf & _
                               "الحد الأعلى: " & Math.Round(maxAllowed / 1024 / 1024, 2).ToString() & " MB")
                Return False
            End If

            Return True

        Catch ex As Exception
            AppMsg.Error("فشل التحقق من المرفق:" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the upload on the UI thread and disables the attach and send buttons meanwhile.
    ''' DoEvents lets the "uploading" texts repaint before the blocking call.
    ''' </summary>
    Private Sub UploadSelectedAttachmentNow(localFilePath As String)
        Dim oldAttachmentText As String = btnAttachment.Text
        Dim oldSendEnabled As Boolean = (btnSend Is Nothing OrElse btnSend.Enabled)

        Try
            btnAttachment.Enabled = False
            If btnSend IsNot Nothing Then btnSend.Enabled = False
            btnAttachment.Text = "جاري الرفع..."
            lblResult.Text = "جاري رفع المرفق للسيرفر..."
            Application.DoEvents()

            Dim res As UploadAttachmentResult = UploadAttachmentToServer(localFilePath)

            ' On success, every uploadedAttachment field is taken from the server reply, and the
            ' box shows the returned URL. On failure, only the URL is blanked and the local path
            ' is kept.
            If res.Success Then
                uploadedAttachmentUrl = res.FileUrl
                uploadedAttachmentType = res.AttachmentType
                uploadedAttachmentFileName = res.SavedFileName
                uploadedAttachmentOriginalFileName = res.OriginalFileName
                uploadedAttachmentContentType = res.ContentType
                uploadedAttachmentSizeBytes = res.SizeBytes

                txtAttachment.Text = uploadedAttachmentUrl
                txtAttachment.ForeColor = Navy
                lblResult.Text = "تم رفع المرفق بنجاح"
                AppMsg.Success("تم رفع المرفق بنجاح.")
            Else
                uploadedAttachmentUrl = ""
                txtAttachment.Text = Path.GetFileName(localFilePath)
                lblResult.Text = "فشل رفع المرفق"
                AppMsg.Error("فشل رفع المرفق:" & vbCrLf & res.Message)
            End If
        Finally
            btnAttachment.Text = oldAttachmentText
            btnAttachment.Enabled = True
            If btnSend IsNot Nothing Then btnSend.Enabled = oldSendEnabled
        End Try
    End Sub

    ''' <summary>
    ''' Posts the file as multipart/form-data and maps the JSON reply into an
    ''' UploadAttachmentResult. It never throws: a missing path or file, HTTP errors and any other
    ''' exception all come back as Success = False with a message.
    ''' </summary>
    Private Function UploadAttachmentToServer(localFilePath As String) As UploadAttachmentResult
        Dim res As New UploadAttachmentResult()

        Try
            If String.IsNullOrWhiteSpace(localFilePath) Then
                res.Success = False
                res.Message = "لم يتم اختيار ملف"
                Return res
            End If

            If Not IO.File.Exists(localFilePath) Then
                res.Success = False
                res.Message = "الملف غير موجود"
                Return res
            End If

            ' The boundary is a run of dashes followed by the current tick count in hex. This
            ' makes it differ between calls and keeps it unlikely to appear inside the file bytes.
            Dim boundary As String = "---------------------------" & DateTime.Now.Ticks.ToString("x")
            Dim newLine As String = vbCrLf
            Dim req As Net.HttpWebRequest = CType(Net.WebRequest.Create(ServerUploadUrl), Net.HttpWebRequest)
            req.Method = "POST"
            req.ContentType = "multipart/form-data; boundary=" & boundary
            req.KeepAlive = True
            ' 120000 ms gives the whole upload two minutes.
            req.Timeout = 120000
            Dim fileName As String = Path.GetFileName(localFilePath)
            ' The whole file is read into memory, so ContentLength can be set to the exact total
            ' of the header, the file and the footer before the stream is opened.
            Dim fileBytes As Byte() = File.ReadAllBytes(localFilePath)
            Dim headerText As String =
                "--" & boundary & newLine &
                "Content-Disposition: form-data; name=""file""; filename=""" & fileName & """" & newLine &
                "Content-Type: application/octet-stream" & newLine & newLine

            ' The footer starts with CRLF because a multipart closing delimiter must begin on its
            ' own line after the file bytes.
            Dim footerText As String =
                newLine & "--" & boundary & "--" & newLine

            Dim headerBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(headerText)
            Dim footerBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(footerText)
            req.ContentLength = headerBytes.Length + fileBytes.Length + footerBytes.Length

            Using rs As IO.Stream = req.GetRequestStream()
                rs.Write(headerBytes, 0, headerBytes.Length)
                rs.Write(fileBytes, 0, fileBytes.Length)
                rs.Write(footerBytes, 0, footerBytes.Length)
            End Using

            Dim responseText As String = ""
            Using resp As Net.HttpWebResponse = CType(req.GetResponse(), Net.HttpWebResponse)
                Using sr As New StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8)
                    responseText = sr.ReadToEnd()
                End Using
            End Using

            ' ========= Parse basic JSON manually =========
            ' يتوقع response مثل:
            '{
            '  "success": true,
            '  "attachmentType": "pdf",
            '  "savedFileName": "xxx.pdf",
            '  "originalFileName": "abc.pdf",
            '  "contentType": "application/pdf",
            '  "sizeBytes": 12345,
            '  "message": "تم رفع الملف بنجاح"
            '}

            res.Success = responseText.Contains("""success"":true")

            ' Fields are pulled out by plain text search rather than a JSON parser, so each one
            ' needs the key, a colon and an opening quote with no spaces between them. Any key
            ' that is not found becomes "" or 0.
            res.FileUrl = ExtractJsonValue(responseText, "fileUrl")
            res.AttachmentType = ExtractJsonValue(responseText, "attachmentType")
            res.SavedFileName = ExtractJsonValue(responseText, "savedFileName")
            res.OriginalFileName = ExtractJsonValue(responseText, "originalFileName")
            res.ContentType = ExtractJsonValue(responseText, "contentType")
            res.SizeBytes = ExtractJsonLong(responseText, "sizeBytes")
            res.Message = ExtractJsonValue(responseText, "message")

            ' When the server sends no "message", the raw reply is shown instead, so the user
            ' always sees some text.
            If res.Message = "" Then
                res.Message = responseText
            End If

            Return res

        Catch ex As Net.WebException
            res.Success = False

            Try
                If ex.Response IsNot Nothing Then
                    Using errResp As Net.HttpWebResponse = CType(ex.Response, Net.HttpWebResponse)
                        Using er As New StreamReader(errResp.GetResponseStream(), System.Text.Encoding.UTF8)
                            Dim errText As String = er.ReadToEnd()
                            res.Message = ExtractJsonValue(errText, "message")
                            If res.Message = "" Then res.Message = errText
                        End Using
                    End Using
                Else
                    res.Message = ex.Message
                End If
            Catch
                res.Message = ex.Message
            End Try

            Return res

        Catch ex As Exception
            res.Success = False
            res.Message = ex.Message
            Return res
        End Try
    End Function

    ''' <summary>
    ''' Returns the text between "key":" and the next quote, with \/ turned into /. For example,
    ''' "fileUrl":"a\/b.pdf" gives "a/b.pdf". It returns "" for Nothing input, a missing key or a
    ''' non-string value.
    ''' </summary>
    Private Function ExtractJsonValue(json As String, key As String) As String
        Try
            If json Is Nothing Then Return ""

            Dim quote As String = """"
            Dim pattern As String = quote & key & quote & ":" & quote
            Dim startIndex As Integer = json.IndexOf(pattern)

            If startIndex < 0 Then Return ""

            startIndex += pattern.Length

            Dim endIndex As Integer = json.IndexOf(quote, startIndex)
            If endIndex < 0 Then Return ""

            Return json.Substring(startIndex, endIndex - startIndex).Replace("\/", "/")

        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reads a bare number after "key": up to the next comma, or up to the next brace when no comma
    ''' follows. For example, "sizeBytes": 12345, gives " 12345", which trims and parses to 12345.
    ''' Missing keys and unparseable text give 0.
    ''' </summary>
    Private Function ExtractJsonLong(json As String, key As String) As Long
        Try
            If json Is Nothing Then Return 0

            Dim quote As String = """"
            Dim pattern As String = quote & key & quote & ":"
            Dim startIndex As Integer = json.IndexOf(pattern)

            If startIndex < 0 Then Return 0

            startIndex += pattern.Length

            Dim endIndex As Integer = json.IndexOf(",", startIndex)
            If endIndex < 0 Then endIndex = json.IndexOf("}", startIndex)
            If endIndex < 0 Then Return 0

            Dim raw As String = json.Substring(startIndex, endIndex - startIndex).Trim()
            Dim value As Long = 0
            Long.TryParse(raw, value)
            Return value

        Catch
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' Maps the importance label to the value the send path uses: "important", "urgent", or
    ''' "normal" for any other text or a missing combo.
    ''' </summary>
    Private Function GetImportanceValue() As String
        If cmbImportance Is Nothing Then
            Return "normal"
        End If

        Select Case cmbImportance.Text.Trim()
            Case "مهم"
                Return "important"
            Case "مهم جدًا"
                Return "urgent"
            Case Else
                Return "normal"
        End Select
    End Function

End Class
