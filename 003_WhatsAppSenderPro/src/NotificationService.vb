' Sends an in-app notification to each of a list of students by POSTing one JSON request per
' student to a fixed HTTP endpoint, then builds an Arabic summary for the user. Send validates the
' request and loops over the IDs, calling SendToOneStudent for each valid ID. SendToOneStudent
' builds the body with BuildNotificationJson and JsonEscape, then judges the reply with
' IsSuccessResponse and ExtractJsonLong. Failed connections are turned into readable text by
' ReadWebExceptionText. The only shared state is the process-wide ServicePointManager settings,
' which are applied at the start of every Send call.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text

Public Class NotificationService

    ' API ثابت فقط
    ' أي فشل يخص الاتصال/التايم آوت لازم نوضحه للمستخدم باسم API المستخدم
    Private Const ServerBaseUrl As String = "https://api.dravovo.example"
    Private Const SendNotificationPath As String = "/api/send-notification-to-student"
    ''' <summary>
    ''' Used for both the connect/response timeout and the read/write timeout of each request.
    ''' ReadWebExceptionText rounds it to whole seconds (10000 becomes 10) for the timeout message.
    ''' </summary>
    Private Const RequestTimeoutMs As Integer = 10000

    ''' <summary>
    ''' One payload that is reused for every student in StudentIds. BuildNotificationJson trims each
    ''' string field and turns Nothing into an empty string. Numeric and Boolean fields are written
    ''' as they are.
    ''' </summary>
    Public Class NotificationRequest
        Public Property StudentIds As List(Of Integer)
        Public Property Title As String
        Public Property Body As String
        Public Property Importance As String
        Public Property ContentType As String
        Public Property AttachmentUrl As String
        Public Property AttachmentType As String
        Public Property AttachmentFileName As String
        Public Property AttachmentOriginalFileName As String
        Public Property AttachmentContentType As String
        Public Property AttachmentSizeBytes As Long
        Public Property RequireAck As Boolean
        Public Property TemplateId As Integer
    End Class

    ''' <summary>
    ''' One entry per element of StudentIds, in list order. When Send builds an entry, ErrorText and
    ''' ResponseText are never Nothing. They are empty strings when there is nothing to report.
    ''' </summary>
    Public Class StudentSendResult
        Public Property StudentId As Integer
        Public Property Success As Boolean
        Public Property ServerNotificationId As Integer
        Public Property ErrorText As String
        Public Property ResponseText As String
    End Class

    ''' <summary>
    ''' When validation fails, only Success and Message are set, and StudentResults is an empty
    ''' list. Otherwise, SuccessCount plus FailedCount equals TotalCount.
    ''' </summary>
    Public Class SendResult
        Public Property Success As Boolean
        Public Property SuccessCount As Integer
        Public Property FailedCount As Integer
        Public Property TotalCount As Integer
        Public Property ElapsedMs As Long
        Public Property Message As String
        Public Property StudentResults As List(Of StudentSendResult)
    End Class

    ''' <summary>
    ''' Sends to students one at a time on the calling thread. The worst-case duration therefore
    ''' grows by up to the timeout for each student.
    ''' </summary>
    Public Shared Function Send(requestData As NotificationRequest) As SendResult

        ' Runs before validation and before the stopwatch starts, so even rejected requests change
        ' the process-wide connection settings.
        ConfigureSecureConnection()

        Dim sw As Stopwatch = Stopwatch.StartNew()

        Dim result As New SendResult()
        result.StudentResults = New List(Of StudentSendResult)()

        Dim okCount As Integer = 0
        Dim failCount As Integer = 0
        Dim lastError As String = ""

        ' The checks run in a fixed order and the first failure returns at once. Titles and bodies
        ' that contain only whitespace count as empty.
        If requestData Is Nothing Then
            result.Success = False
            result.Message = "لا توجد بيانات للإرسال."
            Return result
        End If

        If requestData.StudentIds Is Nothing OrElse requestData.StudentIds.Count = 0 Then
            result.Success = False
            result.Message = "لم يتم تحديد أي طالب للإرسال."
            Return result
        End If

        If requestData.Title Is Nothing OrElse requestData.Title.Trim() = "" Then
            result.Success = False
            result.Message = "عنوان الرسالة فارغ."
            Return result
        End If

        If requestData.Body Is Nothing OrElse requestData.Body.Trim() = "" Then
            result.Success = False
            result.Message = "نص الرسالة فارغ."
            Return result
        End If

        ' Duplicate IDs are not removed. An ID that appears twice gets two requests and two result
        ' entries.
        For Each studentId As Integer In requestData.StudentIds

            ' IDs of zero or below are counted as failures without any network call. They still
            ' add an entry, so the per-student list stays aligned with StudentIds.
            If studentId <= 0 Then
                failCount += 1
                lastError = "رقم طالب غير صحيح."

                result.StudentResults.Add(New StudentSendResult() With {
                    .StudentId = studentId,
                    .Success = False,
                    .ServerNotificationId = 0,
                    .ErrorText = lastError,
                    .ResponseText = ""
                })

                Continue For
            End If

            ' SendToOneStudent never throws for network or server errors. Every failure comes back
            ' as Success = False with text attached.
            Dim singleResult As SingleSendResult = SendToOneStudent(studentId, requestData)

            result.StudentResults.Add(New StudentSendResult() With {
                .StudentId = studentId,
                .Success = singleResult.Success,
                .ServerNotificationId = singleResult.ServerNotificationId,
                .ErrorText = If(singleResult.ErrorText, ""),
                .ResponseText = If(singleResult.ResponseText, "")
            })

            If singleResult.Success Then
                okCount += 1
            Else
                failCount += 1

                ' The last failing student's message wins. ErrorText is preferred, and
                ' ResponseText is used only when ErrorText is blank.
                If singleResult.ErrorText IsNot Nothing AndAlso singleResult.ErrorText.Trim() <> "" Then
                    lastError = singleResult.ErrorText
                ElseIf singleResult.ResponseText IsNot Nothing AndAlso singleResult.ResponseText.Trim() <> "" Then
                    lastError = singleResult.ResponseText
                End If
            End If

        Next

        sw.Stop()

        ' TotalCount counts every element, including invalid IDs, which are already included in
        ' failCount.
        result.TotalCount = requestData.StudentIds.Count
        result.SuccessCount = okCount
        result.FailedCount = failCount
        result.ElapsedMs = sw.ElapsedMilliseconds
        ' The batch counts as successful if at least one student succeeded. For example, 1 success
        ' and 9 failures still gives Success = True.
        result.Success = okCount > 0

        result.Message =
            "نتيجة إرسال إشعارات التطبيق" & vbCrLf & vbCrLf &
            "عدد الطلاب المحددين : " & result.TotalCount.ToString() & vbCrLf &
            "تم الإرسال بنجاح  : " & result.SuccessCount.ToString() & vbCrLf &
            "فشل الإرسال       : " & result.FailedCount.ToString() & vbCrLf &
            "الوقت المستغرق    : " & FormatElapsed(result.ElapsedMs)

        ' Only the most recent error is shown, not one per student.
        If failCount > 0 AndAlso lastError.Trim() <> "" Then
            result.Message &= vbCrLf & vbCrLf &
                              "آخر خطأ:" & vbCrLf &
                              lastError
        End If

        ' The service address is added only when every student failed, which points the user to a
        ' connectivity or server problem.
        If okCount = 0 Then
            result.Message &= vbCrLf & vbCrLf &
                              "عنوان الخدمة المستخدم: https://api.dravovo.example"
        End If

        Return result

    End Function

    ''' <summary>
    ''' An internal result for a single HTTP attempt, which Send copies into StudentSendResult.
    ''' </summary>
    Private Class SingleSendResult
        Public Property Success As Boolean
        Public Property ErrorText As String
        Public Property ResponseText As String
        Public Property ServerNotificationId As Integer
    End Class

    ''' <summary>
    ''' Builds a fresh HttpWebRequest for each student. All outcomes, including exceptions, are
    ''' captured in the returned result instead of being thrown.
    ''' </summary>
    Private Shared Function SendToOneStudent(studentId As Integer,
                                             requestData As NotificationRequest) As SingleSendResult

        Dim result As New SingleSendResult()
        Dim request As HttpWebRequest = Nothing

        Try

            Dim jsonBody As String = BuildNotificationJson(studentId, requestData)

            Dim manualBody As Byte() = Encoding.UTF8.GetBytes(jsonBody)

            ' The endpoint is fixed. The student ID travels only inside the JSON body, not in the
            ' URL.
            request = CType(WebRequest.Create(ServerBaseUrl & SendNotificationPath), HttpWebRequest)

            request.Method = "POST"
            request.ContentType = "application/json; charset=utf-8"
            request.Accept = "application/json"
            request.UserAgent = "DRAVOVO-SchoolClient/1.0"

            request.Timeout = RequestTimeoutMs
            request.ReadWriteTimeout = RequestTimeoutMs
            request.KeepAlive = True
            request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            ' ContentLength is set to the UTF-8 byte count, not the character count, so Arabic
            ' text, which takes several bytes per character, is measured correctly before the body
            ' is written.
            request.ContentLength = manualBody.Length

            Using stream As Stream = request.GetRequestStream()
                stream.Write(manualBody, 0, manualBody.Length)
            End Using

            ' GetResponse normally raises WebException for error HTTP statuses. Those cases end up
            ' in ReadWebExceptionText, not in the Else branch below.
            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

                Dim responseText As String = ""

                Using sr As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    responseText = sr.ReadToEnd()
                End Using

                result.ResponseText = responseText
                ' The notificationId is read from the body before the status is checked, so it is
                ' filled in even for replies that are later judged unsuccessful. It is 0 when the
                ' key is absent.
                result.ServerNotificationId = CInt(ExtractJsonLong(responseText, "notificationId"))

                ' A 200, 201 or 202 status is necessary but not enough on its own. The body must
                ' also pass IsSuccessResponse.
                If response.StatusCode = HttpStatusCode.OK OrElse
                   response.StatusCode = HttpStatusCode.Created OrElse
                   response.StatusCode = HttpStatusCode.Accepted Then

                    result.Success = IsSuccessResponse(responseText)

                    If result.Success = False Then
                        result.ErrorText = "السيرفر رجع رد غير ناجح: " & responseText
                    End If

                Else

                    result.Success = False
                    result.ErrorText = "HTTP Status: " & CInt(response.StatusCode).ToString()

                End If

            End Using

        Catch webEx As WebException

            ' Timeouts, DNS, TLS and HTTP error statuses all arrive here and are converted to
            ' user-facing text.
            result.Success = False
            result.ErrorText = ReadWebExceptionText(webEx)

        Catch ex As Exception

            result.Success = False
            result.ErrorText = ex.Message

        End Try

        Return result

    End Function

    Private Shared Sub ConfigureSecureConnection()

        Try
            ' These settings are process-wide. They are applied on every Send call and affect
            ' other HttpWebRequest users in the same process.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ServicePointManager.Expect100Continue = False

            ' The connection limit is only ever raised to 20, never lowered. Any error while
            ' applying these settings is ignored.
            If ServicePointManager.DefaultConnectionLimit < 20 Then
                ServicePointManager.DefaultConnectionLimit = 20
            End If

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Builds the JSON by hand through string concatenation. String values go through JsonEscape,
    ''' and numbers use the invariant culture so they never get culture-specific separators.
    ''' </summary>
    Private Shared Function BuildNotificationJson(studentId As Integer,
                                                  requestData As NotificationRequest) As String

        Dim title As String = SafeString(requestData.Title)
        Dim body As String = SafeString(requestData.Body)
        Dim importance As String = SafeString(requestData.Importance)
        Dim contentType As String = SafeString(requestData.ContentType)

        Dim attachmentUrl As String = SafeString(requestData.AttachmentUrl)
        Dim attachmentType As String = SafeString(requestData.AttachmentType)
        Dim attachmentFileName As String = SafeString(requestData.AttachmentFileName)
        Dim attachmentOriginalFileName As String = SafeString(requestData.AttachmentOriginalFileName)
        Dim attachmentContentType As String = SafeString(requestData.AttachmentContentType)

        ' An empty or missing content type falls back to a fixed Arabic default label.
        If contentType.Trim() = "" Then
            contentType = "نص"
        End If

        Dim attachmentSize As String = requestData.AttachmentSizeBytes.ToString(CultureInfo.InvariantCulture)

        ' The RequireAck flag is written under two keys, requiresAcknowledgement and requireAck,
        ' with the same value. The attachment fields are always present, as empty strings or 0,
        ' even when there is no attachment.
        Dim json As String = "{" &
            """studentId"":" & studentId.ToString(CultureInfo.InvariantCulture) & "," &
            """title"":""" & JsonEscape(title) & """," &
            """body"":""" & JsonEscape(body) & """," &
            """importance"":""" & JsonEscape(importance) & """," &
            """contentType"":""" & JsonEscape(contentType) & """," &
            """requiresAcknowledgement"":" & BoolToJson(requestData.RequireAck) & "," &
            """requireAck"":" & BoolToJson(requestData.RequireAck) & "," &
            """templateId"":" & requestData.TemplateId.ToString(CultureInfo.InvariantCulture) & "," &
            """attachmentType"":""" & JsonEscape(attachmentType) & """," &
            """attachmentUrl"":""" & JsonEscape(attachmentUrl) & """," &
            """attachmentFileName"":""" & JsonEscape(attachmentFileName) & """," &
            """attachmentOriginalFileName"":""" & JsonEscape(attachmentOriginalFileName) & """," &
            """attachmentContentType"":""" & JsonEscape(attachmentContentType) & """," &
            """attachmentSizeBytes"":" & attachmentSize &
            "}"

        Return json

    End Function

    ''' <summary>
    ''' Classifies a reply using lowercased substring checks, not a JSON parser. Positive markers
    ''' are tested before negative ones.
    ''' </summary>
    Private Shared Function IsSuccessResponse(responseText As String) As Boolean

        ' An empty or whitespace-only body counts as success.
        If responseText Is Nothing OrElse responseText.Trim() = "" Then
            Return True
        End If

        Dim text As String = responseText.Trim().ToLowerInvariant()

        ' Because of the lowercasing, a key written as "Success": TRUE also matches. A match here
        ' wins even if the body also contains the word "error".
        If text.Contains("""success"":true") OrElse text.Contains("""success"": true") Then
            Return True
        End If

        If text.Contains("""sentcount"":1") OrElse text.Contains("""sentcount"": 1") Then
            Return True
        End If

        If text.Contains("""devicescount"":1") OrElse text.Contains("""devicescount"": 1") Then
            Return True
        End If

        ' Negative checks run only when no positive marker was found. For example,
        ' {"message":"Error sending"} returns False, {"ok":1} falls through to True, and
        ' {"success":false} returns False.
        If text.Contains("""success"":false") OrElse text.Contains("""success"": false") Then
            Return False
        End If

        If text.Contains("failed") OrElse
           text.Contains("error") OrElse
           text.Contains("exception") Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Finds the first occurrence of the quoted key, matched case-insensitively anywhere in the
    ''' text, and reads the unsigned digits after its colon. Any failure, including a missing key,
    ''' returns 0.
    ''' </summary>
    Private Shared Function ExtractJsonLong(responseText As String, keyName As String) As Long

        Try

            If responseText Is Nothing OrElse responseText.Trim() = "" Then
                Return 0
            End If

            If keyName Is Nothing OrElse keyName.Trim() = "" Then
                Return 0
            End If

            ' A worked example: for {"notificationId": "42"}, the pattern "notificationId" is
            ' found, the colon follows it, and the digit scan below yields 42.
            Dim pattern As String = """" & keyName.Trim() & """"
            Dim pos As Integer = responseText.IndexOf(pattern, StringComparison.OrdinalIgnoreCase)

            If pos < 0 Then
                Return 0
            End If

            Dim colonPos As Integer = responseText.IndexOf(":"c, pos + pattern.Length)

            If colonPos < 0 Then
                Return 0
            End If

            Dim i As Integer = colonPos + 1

            ' Skips spaces, tabs and an opening quote, so both numeric values and numbers written
            ' as strings are accepted.
            While i < responseText.Length AndAlso (responseText(i) = " "c OrElse responseText(i) = ControlChars.Tab OrElse responseText(i) = """"c)
                i += 1
            End While

            Dim startPos As Integer = i

            ' Only the digits 0–9 are taken. A leading minus sign or a non-numeric value such as
            ' null stops the scan at once, and the function returns 0.
            While i < responseText.Length AndAlso Char.IsDigit(responseText(i))
                i += 1
            End While

            If i <= startPos Then
                Return 0
            End If

            Dim numberText As String = responseText.Substring(startPos, i - startPos).Trim()

            Dim value As Long = 0
            Long.TryParse(numberText, value)

            Return value

        Catch
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Turns a WebException into user-facing text. Known connection-level statuses get fixed Arabic
    ''' messages. HTTP error replies get their status line and body. Anything else gets the
    ''' exception's own message.
    ''' </summary>
    Private Shared Function ReadWebExceptionText(webEx As WebException) As String

        Try

            ' These four categories return before the response is checked, because no usable HTTP
            ' response exists for them.
            Select Case webEx.Status

                Case WebExceptionStatus.Timeout
                    Return "انتهت مهلة الاتصال بخادم DRAVOVO بعد " & Math.Round(RequestTimeoutMs / 1000, 0).ToString() & " ثوانٍ. تحقق من الإنترنت ثم أعد المحاولة."

                Case WebExceptionStatus.NameResolutionFailure
                    Return "تعذر الوصول إلى api.dravovo.example. تحقق من اتصال الإنترنت أو إعدادات DNS."

                Case WebExceptionStatus.ConnectFailure
                    Return "تعذر الاتصال بخادم DRAVOVO. تحقق من الإنترنت وحالة السيرفر."

                Case WebExceptionStatus.TrustFailure, WebExceptionStatus.SecureChannelFailure
                    Return "فشل الاتصال الآمن HTTPS مع api.dravovo.example. تحقق من تاريخ الجهاز ودعم TLS 1.2."
            End Select

            ' For HTTP error statuses, the reply is formatted as "HTTP 500 - Internal Server
            ' Error", with the body on a new line when it is not blank. The Using block disposes
            ' the error response.
            If webEx.Response IsNot Nothing Then

                Using errorResponse As HttpWebResponse = CType(webEx.Response, HttpWebResponse)

                    Dim header As String =
                        "HTTP " & CInt(errorResponse.StatusCode).ToString() & " - " & errorResponse.StatusDescription

                    Dim body As String = ""

                    If errorResponse.GetResponseStream() IsNot Nothing Then

                        Using sr As New StreamReader(errorResponse.GetResponseStream(), Encoding.UTF8)
                            body = sr.ReadToEnd()
                        End Using

                    End If

                    If body.Trim() <> "" Then
                        Return header & vbCrLf & body
                    End If

                    Return header

                End Using

            End If

            Return webEx.Message

        Catch
            Return webEx.Message
        End Try

    End Function

    Private Shared Function BoolToJson(value As Boolean) As String

        If value Then
            Return "true"
        End If

        Return "false"

    End Function

    ''' <summary>
    ''' Trims as well as mapping Nothing to "". As a result, leading and trailing whitespace in
    ''' titles, bodies and file names is never sent.
    ''' </summary>
    Private Shared Function SafeString(value As String) As String

        If value Is Nothing Then
            Return ""
        End If

        Return value.Trim()

    End Function

    ''' <summary>
    ''' Produces text that is safe to place between JSON quotes. Order matters here: backslashes are
    ''' doubled first so the backslashes added later are not doubled again.
    ''' </summary>
    Private Shared Function JsonEscape(value As String) As String

        If value Is Nothing Then
            Return ""
        End If

        ' CRLF is replaced before lone CR and lone LF, so "A\r\nB" becomes A\nB (with a literal
        ' backslash-n), not two newlines. Tabs become spaces, and the regex then turns any
        ' remaining control character into a space.
        Return System.Text.RegularExpressions.Regex.Replace(value.Replace("\", "\\") _
                    .Replace("""", "\""") _
                    .Replace(vbCrLf, "\n") _
                    .Replace(vbCr, "\n") _
                    .Replace(vbLf, "\n") _
                    .Replace(vbTab, " "), "[\x00-\x1F]", " ")

    End Function

    ''' <summary>
    ''' Below one second the value is shown as whole milliseconds, for example 850.
    ''' </summary>
    Private Shared Function FormatElapsed(ms As Long) As String

        If ms < 1000 Then
            Return ms.ToString() & " مللي ثانية"
        End If

        ' From one second up, the value is shown in seconds rounded to two decimals, for example
        ' 1234 ms becomes 1.23. The decimal separator follows the current culture.
        Return Math.Round(ms / 1000, 2).ToString() & " ثانية"

    End Function

End Class
