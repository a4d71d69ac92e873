' Sends WhatsApp template, free-form and media messages through the school API, runs the principal
' OTP, creation and mobile-change requests, and keeps the encrypted device credentials and the
' device identity. The send and upload methods reopen the saved session from the DPAPI-protected
' credential file when HasValidSchoolSession is false, while the principal methods throw instead.
' Principal requests go to the production API with the school bearer token, or to a loopback
' development server only when the opt-in variable DRAVOVO_PRINCIPAL_DEV_LOCAL_SESSION, the
' verified development context and a stored development session all agree.
' BeginPrincipalDevSessionAtLogin fills the _principalDev* fields, the begin step of
' PrincipalMobileChangeStep fills the _principalMobileFlow* fields, and ClearPrincipalDevSession
' empties both sets.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public NotInheritable Class Zenletra7WhatsAppService
#Region "WhatsApp"

    ''' <summary>
    ''' Posts a template message and reports session, validation, HTTP and other failures through
    ''' the returned object, with Success False and an Arabic Message. Success needs both the
    ''' literal key "messages" somewhere in the reply and a non-blank "id", which ReadJsonString
    ''' takes from the first "id" key anywhere in the text.
    ''' </summary>
    Public Shared Function SendTemplate(mobileNumber As String,
                                        templateName As String,
                                        Optional languageCode As String = "ar",
                                        Optional bodyParameters As List(Of String) = Nothing) As Zenletra7WhatsAppSendResult

        Dim result As New Zenletra7WhatsAppSendResult()

        ' A missing token, or one expiring within a minute, triggers one attempt to reopen the
        ' saved session; the call stops here only when that attempt fails.
        If Not HasValidSchoolSession Then
            Dim sessionResult As Zenletra7SchoolSessionResult = OpenSavedSchoolSession()

            If Not sessionResult.Success Then
                result.Success = False
                result.Message = sessionResult.Message

                If result.Message.Trim() = "" Then
                    result.Message = "جلسة المدرسة غير موجودة أو منتهية."
                End If

                Return result
            End If
        End If

        ' All three arguments are trimmed and Nothing becomes "", so a whitespace-only number or
        ' template name fails the checks below.
        mobileNumber = SafeString(mobileNumber)
        templateName = SafeString(templateName)
        languageCode = SafeString(languageCode)

        If mobileNumber = "" Then
            result.Success = False
            result.Message = "رقم جوال المستلم غير صحيح."
            Return result
        End If

        If templateName = "" Then
            result.Success = False
            result.Message = "اسم قالب واتساب مطلوب."
            Return result
        End If

        ' A blank language code falls back to "ar", the same value as the optional default.
        If languageCode = "" Then
            languageCode = "ar"
        End If

        ' BuildJsonStringArray reads values.Count, so a missing list is replaced by an empty one,
        ' which is serialized as [].
        If bodyParameters Is Nothing Then
            bodyParameters = New List(Of String)()
        End If

        ' Sets the process-wide TLS and connection options before the request is created.
        ConfigureSecureConnection()

        Try
            Dim endpoint As String = ApiBaseUrl & "/api/whatsapp/send-template"

            ' The body is assembled by hand and every value passes through JsonEscape. Example:
            ' number 966512345678, template "welcome", language "ar" and parameters {"Ali"} give
            ' {"to":"966512345678","templateName":"welcome","languageCode":"ar","bodyParameters":["Ali"]}.
            Dim json As String =
                "{" &
                """to"":""" & JsonEscape(mobileNumber) & """," &
                """templateName"":""" & JsonEscape(templateName) & """," &
                """languageCode"":""" & JsonEscape(languageCode) & """," &
                """bodyParameters"":" & BuildJsonStringArray(bodyParameters) &
                "}"

            ' SendJsonRequest throws WebException for HTTP error statuses; the first Catch turns
            ' that into a message.
            Dim responseText As String = SendJsonRequest(endpoint, json, _currentSchoolToken)

            result.ResponseText = responseText
            result.MessageId = ReadJsonString(responseText, "id")

            ' Both tests must pass: a reply with "messages" but no id, or an id without
            ' "messages", counts as rejected.
            result.Success = responseText.IndexOf("""messages""", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                             result.MessageId.Trim() <> ""

            If result.Success Then
                result.Message = "تم قبول رسالة واتساب للإرسال."
            Else
                ' On rejection the server's own "message" is shown, with a fixed fallback when the
                ' reply has none.
                result.Message = ReadJsonString(responseText, "message")

                If result.Message.Trim() = "" Then
                    result.Message = "لم يقبل السيرفر رسالة واتساب."
                End If
            End If

            Return result

        Catch ex As WebException
            result.Success = False
            ' ReadWebExceptionMessage reads the error body and prefers its "message" field over
            ' the HTTP status line.
            result.Message = ReadWebExceptionMessage(ex)
            Return result

        Catch ex As Exception
            result.Success = False
            result.Message = "تعذر إرسال رسالة واتساب:" & vbCrLf & ex.Message
            Return result
        End Try

    End Function

    ''' <summary>
    ''' Sends a non-template message of one of five types. A text message needs text, and the four
    ''' media types need a mediaId obtained beforehand from UploadMedia, as SendFreeFormFile does.
    ''' Unlike SendTemplate it also reports RequiresTemplate, read from the reply both on success
    ''' and on an HTTP error.
    ''' </summary>
    Public Shared Function SendFreeForm(mobileNumber As String,
                                        messageType As String,
                                        Optional text As String = "",
                                        Optional mediaId As String = "",
                                        Optional caption As String = "",
                                        Optional fileName As String = "") As Zenletra7WhatsAppSendResult

        Dim result As New Zenletra7WhatsAppSendResult

        If Not HasValidSchoolSession Then
            Dim sessionResult As Zenletra7SchoolSessionResult = OpenSavedSchoolSession()

            If Not sessionResult.Success Then
                result.Success = False
                result.Message = sessionResult.Message

                If result.Message.Trim() = "" Then
                    result.Message = "جلسة المدرسة غير موجودة أو منتهية."
                End If

                Return result
            End If
        End If

        mobileNumber = SafeString(mobileNumber)
        ' Type is trimmed and lower-cased, so "Image" and " IMAGE " both match; a blank type
        ' becomes "text" below.
        messageType = SafeString(messageType).ToLowerInvariant()
        text = (If(text, "")).Trim()
        mediaId = SafeString(mediaId)
        caption = (If(caption, "")).Trim()
        ' Only the name part is kept: "C:\docs\report.pdf" becomes "report.pdf".
        fileName = Path.GetFileName((If(fileName, "")).Trim())

        If mobileNumber = "" Then
            result.Success = False
            result.Message = "رقم جوال المستلم غير صحيح."
            Return result
        End If

        If messageType = "" Then
            messageType = "text"
        End If

        ' Any type other than text, image, document, audio or video is rejected before a network
        ' call is made.
        If messageType <> "text" AndAlso
           messageType <> "image" AndAlso
           messageType <> "document" AndAlso
           messageType <> "audio" AndAlso
           messageType <> "video" Then
            result.Success = False
            result.Message = "نوع رسالة واتساب غير مدعوم."
            Return result
        End If

        If messageType = "text" AndAlso text = "" Then
            result.Success = False
            result.Message = "نص الرسالة مطلوب."
            Return result
        End If

        ' Media is sent by reference, so the upload has to have happened first.
        If messageType <> "text" AndAlso mediaId = "" Then
            result.Success = False
            result.Message = "يجب رفع المرفق قبل الإرسال."
            Return result
        End If

        ConfigureSecureConnection()

        Try
            Dim endpoint As String = ApiBaseUrl & "/api/whatsapp/send-freeform"

            ' All six fields are always sent, empty when unused; for a text message mediaId,
            ' caption and fileName go out as "".
            Dim json As String =
                "{" &
                """to"":""" & JsonEscape(mobileNumber) & """," &
                """messageType"":""" & JsonEscape(messageType) & """," &
                """text"":""" & JsonEscape(text) & """," &
                """mediaId"":""" & JsonEscape(mediaId) & """," &
                """caption"":""" & JsonEscape(caption) & """," &
                """fileName"":""" & JsonEscape(fileName) & """" &
                "}"

            Dim responseText As String = SendJsonRequest(endpoint, json, _currentSchoolToken)

            result.ResponseText = responseText
            result.MessageId = ReadJsonString(responseText, "id")
            ' ReadJsonBoolean gives False when the key is missing or its value is not a literal
            ' true.
            result.RequiresTemplate = ReadJsonBoolean(responseText, "requiresTemplate")

            result.Success = responseText.IndexOf("""messages""", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                             result.MessageId.Trim() <> ""

            If result.Success Then
                result.Message = "تم قبول رسالة واتساب للإرسال."
            Else
                result.Message = ReadJsonString(responseText, "message")

                If result.Message.Trim() = "" Then
                    result.Message = "لم يقبل السيرفر رسالة واتساب."
                End If
            End If

            Return result

        Catch ex As WebException
            result.Success = False
            ' The error body is read once and reused for ResponseText, RequiresTemplate and the
            ' message; ReadWebExceptionMessage is consulted only when that body has no "message".
            Dim responseText As String = ReadWebExceptionResponseText(ex)
            result.ResponseText = responseText
            result.RequiresTemplate = ReadJsonBoolean(responseText, "requiresTemplate")
            result.Message = ReadJsonString(responseText, "message")
            If result.Message.Trim() = "" Then result.Message = ReadWebExceptionMessage(ex)
            Return result

        Catch ex As Exception
            result.Success = False
            result.Message = "تعذر إرسال رسالة واتساب:" & vbCrLf & ex.Message
            Return result
        End Try

    End Function

    ''' <summary>
    ''' Uploads a local file as multipart/form-data with the fields "to" and "file" and returns the
    ''' server-assigned media id, type, original name and size. It builds its own request rather
    ''' than using SendJsonRequest, with 120-second timeouts for larger files. Success comes only
    ''' from the reply's "success" flag.
    ''' </summary>
    Public Shared Function UploadMedia(mobileNumber As String, localFilePath As String) As Zenletra7WhatsAppMediaUploadResult
        Dim result As New Zenletra7WhatsAppMediaUploadResult()
        If Not HasValidSchoolSession Then
            Dim sessionResult As Zenletra7SchoolSessionResult = OpenSavedSchoolSession()
            If Not sessionResult.Success Then
                result.Success = False
                result.Message = sessionResult.Message
                If result.Message.Trim() = "" Then result.Message = "جلسة المدرسة غير موجودة أو منتهية."
                Return result
            End If
        End If
        mobileNumber = SafeString(mobileNumber)
        localFilePath = (If(localFilePath, "")).Trim()
        If mobileNumber = "" Then
            result.Success = False
            result.Message = "رقم جوال المستلم غير صحيح."
            Return result
        End If
        ' The file has to exist now; WriteMultipartFileField opens it later, so a file removed in
        ' between surfaces as an exception in the general Catch.
        If localFilePath = "" OrElse Not File.Exists(localFilePath) Then
            result.Success = False
            result.Message = "ملف المرفق غير موجود."
            Return result
        End If
        ConfigureSecureConnection()
        Try
            ' A fresh GUID in "N" form (32 hex digits) makes each boundary unique per request, so
            ' it is unlikely to occur inside the file bytes.
            Dim boundary As String = "----ZENLETRA7Boundary" & Guid.NewGuid().ToString("N")
            Dim request As HttpWebRequest = CType(WebRequest.Create(ApiBaseUrl & "/api/whatsapp/upload-media"), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "multipart/form-data; boundary=" & boundary
            request.Accept = "application/json"
            request.UserAgent = "DRAVOVO-SchoolClient/1.0"
            request.Timeout = 120000
            request.ReadWriteTimeout = 120000
            request.KeepAlive = False
            request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            request.Headers(HttpRequestHeader.Authorization) = "Bearer " & _currentSchoolToken.Trim()
            ' Parts are written in the order to, file, closing delimiter; each part writer starts
            ' its own "--boundary" line, and the ending line adds the trailing "--".
            Using stream As Stream = request.GetRequestStream()
                WriteMultipartTextField(stream, boundary, "to", mobileNumber)
                WriteMultipartFileField(stream, boundary, "file", localFilePath)
                Dim ending As Byte() = Encoding.UTF8.GetBytes("--" & boundary & "--" & vbCrLf)
                stream.Write(ending, 0, ending.Length)
            End Using
            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    Dim responseText As String = reader.ReadToEnd()
                    result.ResponseText = responseText
                    ' Every field comes from the JSON reply; SizeBytes is 0 when "sizeBytes" is
                    ' missing or is not a plain digit run.
                    result.Success = ReadJsonBoolean(responseText, "success")
                    result.Message = ReadJsonString(responseText, "message")
                    result.MediaId = ReadJsonString(responseText, "mediaId")
                    result.MediaType = ReadJsonString(responseText, "mediaType")
                    result.OriginalFileName = ReadJsonString(responseText, "originalFileName")
                    result.SizeBytes = ReadJsonLong(responseText, "sizeBytes")
                    If Not result.Success AndAlso result.Message.Trim() = "" Then result.Message = "تعذر رفع مرفق واتساب."
                    Return result
                End Using
            End Using
        Catch ex As WebException
            result.Success = False
            ' The error body is kept in ResponseText so that SendFreeFormFile can read
            ' requiresTemplate from it.
            result.ResponseText = ReadWebExceptionResponseText(ex)
            result.Message = ReadJsonString(result.ResponseText, "message")
            If result.Message.Trim() = "" Then result.Message = ReadWebExceptionMessage(ex)
            Return result
        Catch ex As Exception
            result.Success = False
            result.Message = "تعذر رفع مرفق واتساب:" & vbCrLf & ex.Message
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Two-step send: UploadMedia, then SendFreeForm with the server's mediaType as the message
    ''' type, so a type outside the five SendFreeForm accepts is rejected at that point. Each step
    ''' reopens the session on its own if needed, and an upload failure is mapped onto a send result
    ''' carrying requiresTemplate from the upload reply.
    ''' </summary>
    Public Shared Function SendFreeFormFile(mobileNumber As String, localFilePath As String, Optional caption As String = "") As Zenletra7WhatsAppSendResult
        Dim uploaded As Zenletra7WhatsAppMediaUploadResult = UploadMedia(mobileNumber, localFilePath)
        If Not uploaded.Success Then Return New Zenletra7WhatsAppSendResult() With {.Success = False, .Message = uploaded.Message, .ResponseText = uploaded.ResponseText, .RequiresTemplate = ReadJsonBoolean(uploaded.ResponseText, "requiresTemplate")}
        Return SendFreeForm(mobileNumber, uploaded.MediaType, mediaId:=uploaded.MediaId, caption:=caption, fileName:=uploaded.OriginalFileName)
    End Function

    ''' <summary>
    ''' Keeps only the digits and converts the local forms to the 12-digit 966 form, throwing
    ''' ArgumentException for anything else. Examples: "0512 345 678" becomes "0512345678" and then
    ''' "966512345678"; "512345678" gains the 966 prefix; "+966 51 234 5678" is already
    ''' "966512345678". "0112345678" stays at 10 digits and fails the final pattern.
    ''' </summary>
    Private Shared Function NormalizePrincipalMobile(mobile As String) As String
        Dim normalized As String = Regex.Replace(If(mobile, ""), "[^0-9]", "")
        If normalized.Length = 10 AndAlso normalized.StartsWith("05") Then normalized = "966" & normalized.Substring(1)
        If normalized.Length = 9 AndAlso normalized.StartsWith("5") Then normalized = "966" & normalized
        If Not Regex.IsMatch(normalized, "^9665[0-9]{8}$") Then Throw New ArgumentException("رقم الجوال يجب أن يكون رقمًا سعوديًا صحيحًا يبدأ بـ 05.")
        Return normalized
    End Function

    ''' <summary>
    ''' Sends the normalized number to the OTP request route and returns the raw reply text, which
    ''' the caller parses.
    ''' </summary>
    Public Shared Function RequestPrincipalOtp(mobile As String) As String
        Dim normalized As String = NormalizePrincipalMobile(mobile)
        Return SendPrincipalOtpRequest("/api/school-client/principal-otp/request", "{""mobile"":""" & JsonEscape(normalized) & """}")
    End Function

    ''' <summary>
    ''' The code must be exactly six characters 0 to 9 with nothing around it, so " 123456" with a
    ''' space is refused before any request.
    ''' </summary>
    Public Shared Function VerifyPrincipalOtp(mobile As String, code As String) As String
        Dim normalized As String = NormalizePrincipalMobile(mobile)
        If Not Regex.IsMatch(If(code, ""), "^[0-9]{6}$") Then Throw New ArgumentException("رمز التحقق يجب أن يتكون من 6 أرقام.")
        Return SendPrincipalOtpRequest("/api/school-client/principal-otp/verify", "{""mobile"":""" & JsonEscape(normalized) & """,""code"":""" & JsonEscape(code) & """}")
    End Function

    ''' <summary>
    ''' Verifies the OTP and accepts the reply only when it is bound to the current school: success
    ''' and verified true, the same school code, a 64-hex creationProof and a lifetime of 1 to 300
    ''' seconds. The session and school code are checked again after the network call, so a session
    ''' cleared or switched while the request ran makes the verification throw rather than return a
    ''' proof for another school.
    ''' </summary>
    Public Shared Function VerifyPrincipalOtpForCurrentSchool(mobile As String, code As String) As Zenletra7PrincipalOtpVerificationResult
        Dim verified As New Zenletra7PrincipalOtpVerificationResult()
        Dim schoolCode As String = CurrentSchoolCode.Trim()
        If Not HasValidSchoolSession OrElse schoolCode = "" Then Throw New InvalidOperationException("جلسة المدرسة الحالية غير صالحة للتحقق من مدير المدرسة.")
        Dim normalizedMobile As String = NormalizePrincipalMobile(mobile)
        ' VerifyPrincipalOtp normalizes again; an already normalized number such as "966512345678"
        ' passes through unchanged.
        Dim responseText As String = VerifyPrincipalOtp(normalizedMobile, code)
        verified.Message = ReadJsonString(responseText, "message")
        Dim responseSchoolCode As String = ReadJsonString(responseText, "schoolCode").Trim()
        Dim creationProof As String = ReadJsonString(responseText, "creationProof").Trim()
        Dim proofExpiresSeconds As Long = ReadJsonLong(responseText, "proofExpiresInSeconds")
        If Not ReadJsonBoolean(responseText, "success") OrElse
           Not ReadJsonBoolean(responseText, "verified") OrElse
           Not String.Equals(responseSchoolCode, schoolCode, StringComparison.OrdinalIgnoreCase) OrElse
           Not Regex.IsMatch(creationProof, "\A[0-9A-Fa-f]{64}\z") OrElse
           proofExpiresSeconds <= 0 OrElse proofExpiresSeconds > 300 OrElse
           Not HasValidSchoolSession OrElse Not String.Equals(CurrentSchoolCode, schoolCode, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("لم يتم تأكيد رمز المدير لجلسة المدرسة الحالية.")
        End If
        verified.Success = True
        verified.SchoolCode = responseSchoolCode
        verified.Mobile = normalizedMobile
        verified.CreationProof = creationProof
        ' The 300-second cap checked above guarantees that the value fits in Integer.
        verified.ProofExpiresInSeconds = CInt(proofExpiresSeconds)
        Return verified
    End Function

    ''' <summary>
    ''' Asks the server to authorize creating the principal, sending the mobile, the operationId,
    ''' the names and the creationProof from VerifyPrincipalOtpForCurrentSchool. The operationId
    ''' must parse as a non-empty GUID, and the reply must echo the same school code and operationId
    ''' with success and authorized true, otherwise InvalidOperationException is thrown.
    ''' AdministratorCreated stays False here; ConfirmPrincipalCreationOnServer is the method that
    ''' checks a server-reported administratorCreated.
    ''' </summary>
    Public Shared Function CompletePrincipalCreationOnServer(mobile As String, creationProof As String, operationId As String, fullName As String, userName As String, password As String) As Zenletra7PrincipalCompletionResult
        Dim schoolCode As String = CurrentSchoolCode.Trim()
        If Not HasValidSchoolSession OrElse schoolCode = "" Then Throw New InvalidOperationException("جلسة المدرسة غير صالحة لإنشاء المدير.")
        Dim normalizedMobile As String = NormalizePrincipalMobile(mobile)
        Dim parsedOperationId As Guid
        If Not Regex.IsMatch(If(creationProof, ""), "\A[0-9A-Fa-f]{64}\z") OrElse Not Guid.TryParse(operationId, parsedOperationId) OrElse parsedOperationId = Guid.Empty Then Throw New InvalidOperationException("تفويض المدير غير صالح.")
        Dim json As String = PrincipalCreationJson(normalizedMobile, operationId, fullName, userName, creationProof)
        Dim responseText As String = SendPrincipalOtpRequest("/api/school-client/principal-otp/complete", json)
        Dim result As New Zenletra7PrincipalCompletionResult()
        result.Success = ReadJsonBoolean(responseText, "success")
        result.AdministratorCreated = False
        result.SchoolCode = ReadJsonString(responseText, "schoolCode").Trim()
        result.OperationId = ReadJsonString(responseText, "operationId").Trim()
        ' School code and operationId are compared as text, ignoring case, against the trimmed
        ' current code and the caller's string.
        If Not result.Success OrElse
           Not ReadJsonBoolean(responseText, "authorized") OrElse
           Not String.Equals(result.SchoolCode, schoolCode, StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(result.OperationId, operationId, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("الخادم لم يمنح تصريح إنشاء المدير الحالي.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Builds the body shared by the creation routes. The mobile is normalized again here, so
    ''' invalid input throws; names are trimmed, and a Nothing proof becomes "". Validate and
    ''' Confirm pass an empty proof, and a Nothing fullName or userName throws at Trim.
    ''' </summary>
    Private Shared Function PrincipalCreationJson(mobile As String, operationId As String, fullName As String, userName As String, proof As String) As String
        Return "{""mobile"":""" & JsonEscape(NormalizePrincipalMobile(mobile)) & """,""operationId"":""" & JsonEscape(operationId) & """,""fullName"":""" & JsonEscape(fullName.Trim()) & """,""userName"":""" & JsonEscape(userName.Trim()) & """,""proof"":""" & JsonEscape(If(proof, "")) & """}"
    End Function

    ''' <summary>
    ''' Asks the server whether this operationId is authorized for the given principal details, and
    ''' throws unless success and authorized are true and the reply echoes the current school code
    ''' and the same operationId.
    ''' </summary>
    Public Shared Sub ValidatePrincipalCreationAuthorization(mobile As String, operationId As String, fullName As String, userName As String)
        Dim responseText As String = SendPrincipalOtpRequest("/api/school-client/principal-otp/validate-creation", PrincipalCreationJson(mobile, operationId, fullName, userName, ""))
        If Not ReadJsonBoolean(responseText, "success") OrElse
           Not ReadJsonBoolean(responseText, "authorized") OrElse
           Not String.Equals(ReadJsonString(responseText, "schoolCode"), CurrentSchoolCode, StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(ReadJsonString(responseText, "operationId"), operationId, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("تم رفض تفويض إنشاء المدير من الخادم.")
        End If
    End Sub

    ''' <summary>
    ''' Reports a finished creation and throws unless the reply confirms administratorCreated for
    ''' the current school and the same operationId; its message tells the user the data was saved
    ''' locally and to retry with the same operation.
    ''' </summary>
    Public Shared Sub ConfirmPrincipalCreationOnServer(mobile As String, operationId As String, fullName As String, userName As String)
        Dim responseText As String = SendPrincipalOtpRequest("/api/school-client/principal-otp/confirm-creation", PrincipalCreationJson(mobile, operationId, fullName, userName, ""))
        If Not ReadJsonBoolean(responseText, "success") OrElse
           Not ReadJsonBoolean(responseText, "administratorCreated") OrElse
           Not String.Equals(ReadJsonString(responseText, "schoolCode"), CurrentSchoolCode, StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(ReadJsonString(responseText, "operationId"), operationId, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("تم الحفظ محلياً لكن تأكيد الخادم لم يكتمل. أعد المحاولة بنفس العملية.")
        End If
    End Sub

    ''' <summary>
    ''' Shared sender for the principal OTP and creation routes: a JSON POST with the school bearer
    ''' token to the production base URL. It throws when no valid session exists instead of
    ''' reopening one.
    ''' </summary>
    Private Shared Function SendPrincipalOtpRequest(route As String, json As String) As String
        Dim baseUrl As String = ApiBaseUrl

        ' Any non-blank DRAVOVO_PRINCIPAL_OTP_DEV_URL ends in an exception: a malformed or
        ' non-loopback value fails the check below and an accepted one reaches the throw after it,
        ' so requests go out only while the variable is unset or blank.
        Dim devUrl As String = Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_OTP_DEV_URL")
        If Not String.IsNullOrWhiteSpace(devUrl) Then
            Dim parsedDevUrl As Uri = Nothing
            If Not Uri.TryCreate(devUrl, UriKind.Absolute, parsedDevUrl) OrElse
               parsedDevUrl.Scheme <> Uri.UriSchemeHttp OrElse
               (Not parsedDevUrl.Host.Equals("localhost", StringComparison.OrdinalIgnoreCase) AndAlso parsedDevUrl.Host <> "127.0.0.1") Then
                Throw New InvalidOperationException("عنوان اختبار OTP يجب أن يكون localhost فقط.")
            End If
            baseUrl = parsedDevUrl.GetLeftPart(UriPartial.Authority)
            Throw New InvalidOperationException("جلسة المدرسة الحالية تخص خادم الإنتاج. يجب توفير جلسة تطوير موثقة قبل اختبار OTP محليًا.")
        End If

        If Not HasValidSchoolSession Then Throw New InvalidOperationException("يجب فتح جلسة مدرسة موثقة قبل طلب رمز المدير.")
        ConfigureSecureConnection()
        Return SendJsonRequest(baseUrl & route, json, _currentSchoolToken)
    End Function

    ''' <summary>
    ''' True only when every gate holds: the opt-in variable is exactly "YES" (case-sensitive), the
    ''' active database name and the signed-in user's ID, name and role match fixed values, and a
    ''' live query finds exactly one SchoolInfo row whose SchoolCode and MinistryNumber both equal
    ''' TEST_PRINCIPAL_DEV_SCHOOL_NUMBER. The database is queried on every call, and any exception
    ''' from connecting, querying or converting yields False.
    ''' </summary>
    Private Shared Function IsFentaliaPrincipalDevContext() As Boolean
        If Not String.Equals(Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_LOCAL_SESSION"), "YES", StringComparison.Ordinal) Then Return False
        If Not String.Equals(ModuleConnection.ActiveSchoolDatabase, "WhatsAppSenderPro", StringComparison.OrdinalIgnoreCase) Then Return False
        Dim user As SecurityUser = SecurityManager.CurrentUser
        If user Is Nothing OrElse user.UserID <> 4 OrElse
           Not String.Equals(user.UserName, "DevPrincipal", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(user.RoleCode, "SCHOOL_ADMIN", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        Try
            Using connection As New SqlClient.SqlConnection(ModuleConnection.ConnectionString)
                connection.Open()
                ' Confirms that the connection actually opened that database, not only that the
                ' configured name matches.
                If Not String.Equals(connection.Database, "WhatsAppSenderPro", StringComparison.OrdinalIgnoreCase) Then Return False
                Using command As New SqlClient.SqlCommand("SELECT COUNT_BIG(1) FROM dbo.SchoolInfo WHERE SchoolCode=@school AND MinistryNumber=@ministry", connection)
                    command.Parameters.Add("@school", SqlDbType.NVarChar, 100).Value = TEST_PRINCIPAL_DEV_SCHOOL_NUMBER
                    command.Parameters.Add("@ministry", SqlDbType.NVarChar, 100).Value = TEST_PRINCIPAL_DEV_SCHOOL_NUMBER
                    ' COUNT_BIG returns bigint, hence Convert.ToInt64; zero rows and several rows
                    ' both give False.
                    Return Convert.ToInt64(command.ExecuteScalar()) = 1
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs one step of the principal mobile-change flow and returns the raw reply. Steps and
    ''' argument shapes: begin takes name1 "newMobile" with an empty value1 and no second pair;
    ''' send-new takes flowId (GUID in "N" form) and newMobile, which is normalized; verify-old and
    ''' verify-new take flowId and a six-digit code. Two bodies are built per step: safeJson, with
    ''' camelCase keys, is what is sent, and developmentJson, with PascalCase keys, is the canonical
    ''' text whose hash SendPrincipalSignedRequest signs.
    ''' </summary>
    Public Shared Function PrincipalMobileChangeStep(stepName As String, name1 As String, value1 As String,
                                                     Optional name2 As String = "", Optional value2 As String = "") As String
        ' Only the verified development context may opt into the isolated localhost issuer.
        Dim devSessionReady As Boolean =
            String.Equals(Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_LOCAL_SESSION"), "YES", StringComparison.Ordinal) AndAlso
            IsFentaliaPrincipalDevContext() AndAlso
            _principalDevSchoolToken.Length >= 40 AndAlso Regex.IsMatch(If(_principalDevSession, ""), "^[0-9A-Fa-f]{64}$")
        ' The ordinary school session is required only when the development path is not ready.
        If Not devSessionReady AndAlso (Not HasValidSchoolSession OrElse CurrentSchoolCode.Trim() = "") Then Throw New InvalidOperationException("جلسة المدرسة غير صالحة.")
        ' Array.IndexOf compares exactly and with case, so "Begin" is rejected.
        If Array.IndexOf(New String() {"begin", "verify-old", "send-new", "verify-new"}, stepName) < 0 Then Throw New ArgumentException("مرحلة التحقق غير صالحة.")
        Dim safeJson As String = "" : Dim developmentJson As String = ""
        Select Case stepName
            Case "begin"
                If name1 <> "newMobile" OrElse name2 <> "" OrElse Not String.IsNullOrEmpty(value1) Then Throw New ArgumentException("مرحلة البدء لا تستقبل الرقم الجديد.")
                safeJson = "{""newMobile"":null}" : developmentJson = "{""NewMobile"":null}"
            Case "send-new"
                Dim sendFlowId As Guid
                If name1 <> "flowId" OrElse name2 <> "newMobile" OrElse String.IsNullOrWhiteSpace(value1) Then Throw New ArgumentException("بيانات إرسال الرقم الجديد غير مكتملة.")
                ' TryParseExact with "N" accepts only 32 hex digits, with no hyphens or braces.
                If Not Guid.TryParseExact(value1, "N", sendFlowId) Then Throw New ArgumentException("معرف العملية غير صالح.")
                Dim newMobile As String = NormalizePrincipalMobile(value2)
                safeJson = "{""flowId"":""" & JsonEscape(value1) & """,""newMobile"":""" & JsonEscape(newMobile) & """}"
                developmentJson = "{""FlowId"":""" & JsonEscape(value1) & """,""NewMobile"":""" & JsonEscape(newMobile) & """}"
            Case "verify-old", "verify-new"
                Dim verifyFlowId As Guid
                If name1 <> "flowId" OrElse Not Guid.TryParseExact(value1, "N", verifyFlowId) OrElse name2 <> "code" OrElse Not Regex.IsMatch(If(value2, ""), "^[0-9]{6}$") Then Throw New ArgumentException("بيانات رمز التحقق غير صحيحة.")
                safeJson = "{""flowId"":""" & JsonEscape(value1) & """,""code"":""" & JsonEscape(value2) & """}"
                developmentJson = "{""FlowId"":""" & JsonEscape(value1) & """,""Code"":""" & JsonEscape(value2) & """}"
        End Select
        ConfigureSecureConnection()
        Dim route As String = "/api/school-client/principal-mobile-change/" & stepName
        ' Development path: begin resets the flow state and needs an unexpired development
        ' session, and every later step must present the flowId captured at begin while its
        ' authorization is still valid. SendPrincipalSignedRequest then adds that authorization as
        ' a header.
        If devSessionReady Then
            If stepName = "begin" Then
                ClearPrincipalMobileFlow()
                If _principalDevSessionExpiry <= DateTime.UtcNow Then Throw New InvalidOperationException("جلسة مدير الاختبار منتهية؛ سجل الدخول من جديد.")
            ElseIf Not String.Equals(_principalMobileFlowId, value1, StringComparison.OrdinalIgnoreCase) OrElse
                   _principalMobileFlowExpiresUtc <= DateTime.UtcNow OrElse
                   Not Regex.IsMatch(_principalMobileFlowAuthorization, "^[0-9A-Fa-f]{64}$") Then
                Throw New InvalidOperationException("تصريح استمرار عملية تغيير الجوال غير صالح أو منتهٍ.")
            End If
            ' Passing the development token and the test school code makes
            ' SendPrincipalSignedRequest apply its loopback checks and headers.
            Dim developmentResult As String = SendPrincipalSignedRequest("http://127.0.0.1:5218" & route, route, safeJson, developmentJson, _principalDevSchoolToken, TEST_PRINCIPAL_DEV_SCHOOL_NUMBER)
            ' A begin reply without a valid flow leaves the flow fields empty, and the next line
            ' turns that into an exception.
            If stepName = "begin" Then CapturePrincipalMobileFlow(developmentResult)
            If stepName = "begin" AndAlso _principalMobileFlowAuthorization = "" Then Throw New InvalidOperationException("لم يصدر API تصريح استمرار العملية.")
            ' verify-new ends the flow, so its authorization cannot be used for a further step.
            If stepName = "verify-new" Then ClearPrincipalMobileFlow()
            Return developmentResult
        End If
        ' With the opt-in set but the development session not ready, the call stops here instead
        ' of falling through to the production API.
        If String.Equals(Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_LOCAL_SESSION"), "YES", StringComparison.Ordinal) Then Throw New InvalidOperationException("تعذر مطابقة جلسة المدير مع مدرسة الاختبار (52106). لم يُرسل أي طلب إلى الإنتاج.")
        ' The production path uses no flow fields, so any development flow state is cleared before
        ' sending.
        ClearPrincipalMobileFlow()
        Return SendPrincipalSignedRequest(ApiBaseUrl & route, route, safeJson, developmentJson)
    End Function

    ''' <summary>
    ''' Resets the three flow fields together; Nothing for a date is DateTime.MinValue, which every
    ''' expiry comparison treats as expired.
    ''' </summary>
    Private Shared Sub ClearPrincipalMobileFlow()
        _principalMobileFlowId = "" : _principalMobileFlowAuthorization = "" : _principalMobileFlowExpiresUtc = Nothing
    End Sub

    ''' <summary>
    ''' Stores the flow from a begin reply only if every part is acceptable: success true, flowId a
    ''' GUID in "N" form, flowAuthorization 64 hex digits, and an expiry after now but at most 11
    ''' minutes ahead. The fields are cleared first, so any rejection leaves no flow. Example: an
    ''' expiresAtUnixSeconds 600 seconds ahead is kept; 900 seconds ahead, or one already past, is
    ''' dropped.
    ''' </summary>
    Private Shared Sub CapturePrincipalMobileFlow(responseText As String)
        ClearPrincipalMobileFlow()
        If Not ReadJsonBoolean(responseText, "success") Then Return
        Dim flowId As String = ReadJsonString(responseText, "flowId"), authorization As String = ReadJsonString(responseText, "flowAuthorization")
        Dim expiresUnixSeconds As Long = ReadJsonLong(responseText, "expiresAtUnixSeconds"), parsedFlowId As Guid
        If Not Guid.TryParseExact(flowId, "N", parsedFlowId) OrElse Not Regex.IsMatch(If(authorization, ""), "^[0-9A-Fa-f]{64}$") Then
            Return
        End If
        Dim epoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Dim expiresUtc As DateTime
        Try
            ' AddSeconds throws for a value outside DateTime's range, and that case is handled
            ' like any other bad reply.
            expiresUtc = epoch.AddSeconds(expiresUnixSeconds)
        Catch ex As ArgumentOutOfRangeException
            Return
        End Try
        If expiresUtc <= DateTime.UtcNow OrElse expiresUtc > DateTime.UtcNow.AddMinutes(11) Then
            Return
        End If
        _principalMobileFlowId = flowId : _principalMobileFlowAuthorization = authorization : _principalMobileFlowExpiresUtc = expiresUtc
    End Sub

    ''' <summary>
    ''' Forgets the development session together with its mobile flow; ClearSchoolSession and
    ''' BeginPrincipalDevSessionAtLogin both call it.
    ''' </summary>
    Public Shared Sub ClearPrincipalDevSession()
        ClearPrincipalMobileFlow()
        _principalDevSchoolToken = "" : _principalDevSession = "" : _principalDevSessionExpiry = Nothing
    End Sub

    ''' <summary>
    ''' Each call appends one line, "&lt;UTC round-trip timestamp&gt; PRINCIPAL_DEV=&lt;stage&gt;",
    ''' to a file in the user's temp folder, and any I/O error is swallowed so logging cannot
    ''' interrupt login.
    ''' </summary>
    Private Shared Sub LogPrincipalDevIssuerStage(stage As String)
        ' Never records credentials/tokens. The only dynamic values are fixed enum-like tokens.
        Try
            Dim logPath As String = Path.Combine(Path.GetTempPath(), "DRAVOVO_PrincipalSession_DEV_HTTP.txt")
            File.AppendAllText(logPath, DateTime.UtcNow.ToString("o", Globalization.CultureInfo.InvariantCulture) & " PRINCIPAL_DEV=" & stage & Environment.NewLine, Encoding.UTF8)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' At login, tries to obtain a development principal session from the loopback server and
    ''' stores it in the _principalDev* fields. Each gate (opt-in, verified context, test school
    ''' session, credentials present) either passes or logs a stage code and returns with the state
    ''' already cleared, so a failed attempt leaves no partial session. Nothing reaches the caller:
    ''' HTTP and other errors are logged and clear the state again.
    ''' </summary>
    Public Shared Sub BeginPrincipalDevSessionAtLogin(userName As String, password As String)
        ClearPrincipalDevSession()
        If Not String.Equals(Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_LOCAL_SESSION"), "YES", StringComparison.Ordinal) Then
            LogPrincipalDevIssuerStage("OPTIN_DISABLED") : Return
        End If
        If Not IsFentaliaPrincipalDevContext() Then
            LogPrincipalDevIssuerStage("CONTEXT_NOT_AUTHORIZED") : Return
        End If
        ' Zenletra7PrincipalDevSchoolSession.OpenTestSchoolSession supplies the bearer token for
        ' this request, and a blank result counts as failure.
        Dim schoolToken As String = Zenletra7PrincipalDevSchoolSession.OpenTestSchoolSession()
        If String.IsNullOrWhiteSpace(schoolToken) Then
            LogPrincipalDevIssuerStage("SCHOOL_SESSION_FAILED") : Return
        End If
        LogPrincipalDevIssuerStage("SCHOOL_SESSION_OK")

        If String.IsNullOrEmpty(password) OrElse String.IsNullOrEmpty(userName) Then
            LogPrincipalDevIssuerStage("PRINCIPAL_CREDENTIAL_INPUT_MISSING") : Return
        End If

        Try
            Dim endpoint As New Uri("http://127.0.0.1:5218/api/school-client/principal-session/dev-login")
            If endpoint.Host <> "127.0.0.1" OrElse endpoint.Scheme <> "http" Then
                ' A hard-coded invariant; fail closed without sending the payload.
                Return
            End If

            Dim json As String = "{""userName"":""" & JsonEscape(userName) & """,""password"":""" & JsonEscape(password) & """}"
            Dim request As HttpWebRequest = CType(WebRequest.Create(endpoint), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json; charset=utf-8"
            request.Accept = "application/json"
            ' Three-second timeouts, no redirects and no proxy make the call fail fast when the
            ' local server is not running and keep it a direct connection.
            request.Timeout = 3000
            request.ReadWriteTimeout = 3000
            request.AllowAutoRedirect = False
            request.Proxy = Nothing
            request.Headers(HttpRequestHeader.Authorization) = "Bearer " & schoolToken

            Dim bodyBytes As Byte() = Encoding.UTF8.GetBytes(json)
            request.ContentLength = bodyBytes.Length
            Using requestStream As System.IO.Stream = request.GetRequestStream()
                requestStream.Write(bodyBytes, 0, bodyBytes.Length)
            End Using

            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                ' GetResponse already throws for error statuses; this covers any other non-200
                ' status that reaches here.
                If response.StatusCode <> HttpStatusCode.OK Then
                    LogPrincipalDevIssuerStage("HTTP_NON_200") : Return
                End If
                Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    Dim responseText As String = reader.ReadToEnd()
                    Dim principalSession As String = ReadJsonString(responseText, "principalSession")
                    Dim expiresAtText As String = ReadJsonString(responseText, "expiresAtUtc")
                    ' The principal session must be exactly 64 hex digits; anything else is
                    ' discarded.
                    If Not Regex.IsMatch(If(principalSession, ""), "^[0-9A-Fa-f]{64}$") Then
                        LogPrincipalDevIssuerStage("RESPONSE_TOKEN_INVALID") : Return
                    End If

                    Dim parsedExpiry As DateTime
                    ' The expiry is parsed in the invariant culture, taken as UTC when it carries
                    ' no zone, and kept in UTC.
                    If Not DateTime.TryParse(expiresAtText, Globalization.CultureInfo.InvariantCulture,
                                             Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal,
                                             parsedExpiry) Then
                        LogPrincipalDevIssuerStage("RESPONSE_EXPIRY_INVALID") : Return
                    End If
                    If parsedExpiry.ToUniversalTime() <= DateTime.UtcNow Then
                        LogPrincipalDevIssuerStage("RESPONSE_ALREADY_EXPIRED") : Return
                    End If

                    ' The three fields are set together and only after every check passes;
                    ' IsSupportPrincipalDevReady and PrincipalMobileChangeStep rely on them as a
                    ' set.
                    _principalDevSession = principalSession
                    _principalDevSessionExpiry = parsedExpiry.ToUniversalTime()
                    _principalDevSchoolToken = schoolToken
                    LogPrincipalDevIssuerStage("PRINCIPAL_SESSION_OK")
                End Using
            End Using

        Catch ex As WebException
            Dim statusCodeText As String = "NO_HTTP_RESPONSE"
            Dim issuerStageText As String = "NONE"
            Dim denyCodeText As String = "NONE"
            ' Only whitelisted values reach the log: the numeric status, an issuer stage header
            ' from STEP_01 to STEP_07, and one of three deny codes; any other header value is
            ' logged as NONE.
            If TypeOf ex.Response Is HttpWebResponse Then
                Using response As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                    statusCodeText = CInt(response.StatusCode).ToString(Globalization.CultureInfo.InvariantCulture)
                    Dim issuerStage As String = If(response.Headers("X-DRAVOVO-Dev-Issuer-503"), "")
                    If Regex.IsMatch(issuerStage, "^STEP_0[1-7]$", RegexOptions.CultureInvariant) Then issuerStageText = issuerStage
                    Dim denyCode As String = If(response.Headers("X-DRAVOVO-Principal-Deny"), "")
                    If denyCode = "SCHOOL_SESSION" OrElse denyCode = "SCHOOL_CODE" OrElse denyCode = "SCHOOL_ID" Then denyCodeText = denyCode
                End Using
            End If
            LogPrincipalDevIssuerStage("HTTP_" & statusCodeText & "_ISSUER_" & issuerStageText & "_DENY_" & denyCodeText)
            ClearPrincipalDevSession()
        Catch ex As Exception
            LogPrincipalDevIssuerStage("CLIENT_EXCEPTION_" & ex.GetType().Name)
            ClearPrincipalDevSession()
        End Try
    End Sub

    ''' <summary>
    ''' Sends a signed principal request and returns the reply text. The signature covers six
    ''' LF-joined lines: POST, route, school code, Unix time in seconds, a fresh 32-hex nonce, and
    ''' the uppercase hex SHA-256 of canonical, while json is the body actually sent; for begin the
    ''' hashed text is {"NewMobile":null} and the body {"newMobile":null}. A non-empty
    ''' isolatedDevSchoolToken selects the test school code and is allowed only on the loopback URL;
    ''' production requests carry the current school token instead.
    ''' </summary>
    Private Shared Function SendPrincipalSignedRequest(url As String, route As String, json As String, canonical As String,
                                                       Optional isolatedDevSchoolToken As String = "",
                                                       Optional isolatedDevSchoolCode As String = "") As String
        Const THUMBPRINT_VALUE_NAME As String = "DRAVOVO_PRINCIPAL_CERT_THUMBPRINT"
        ' Spaces are removed before the 40-hex-digit check, so a thumbprint written in
        ' space-separated groups is accepted.
        Dim thumbprint As String = If(Environment.GetEnvironmentVariable(THUMBPRINT_VALUE_NAME), "").Replace(" ", "").Trim()
        If Not Regex.IsMatch(thumbprint, "^[0-9A-Fa-f]{40}$") Then Throw New InvalidOperationException("لم يتم تعيين شهادة توقيع مدير المدرسة المعتمدة.")

        Dim epoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Dim timestamp As String = CLng((DateTime.UtcNow - epoch).TotalSeconds).ToString(Globalization.CultureInfo.InvariantCulture)
        Dim nonce As String = Guid.NewGuid().ToString("N")
        Dim bodyHash As String
        Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Dim hash As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(canonical))
            ' BitConverter yields "AB-CD-..."; dropping the hyphens leaves 64 uppercase hex
            ' digits.
            bodyHash = BitConverter.ToString(hash).Replace("-", "")
        End Using
        Dim schoolCode As String = CurrentSchoolCode.Trim()
        If Not String.IsNullOrEmpty(isolatedDevSchoolToken) Then
            ' A development token is accepted only together with the test school code and a
            ' verified development context, and that code then replaces CurrentSchoolCode in the
            ' signed text.
            If Not String.Equals(isolatedDevSchoolCode, "52106", StringComparison.Ordinal) OrElse Not IsFentaliaPrincipalDevContext() Then
                Throw New InvalidOperationException("مدرسة الاختبار غير معتمدة.")
            End If
            schoolCode = isolatedDevSchoolCode
        End If
        Dim signedText As String =
            String.Join(ChrW(10), New String() {"POST", route, schoolCode, timestamp, nonce, bodyHash})
        Dim signature As Byte() = Nothing

        Using store As New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
            store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
            Dim certificates As System.Security.Cryptography.X509Certificates.X509Certificate2Collection = store.Certificates.Find(System.Security.Cryptography.X509Certificates.X509FindType.FindByThumbprint, thumbprint, False)
            ' Exactly one match holding a private key is required, and its validity dates are
            ' checked in UTC before signing.
            If certificates.Count <> 1 OrElse Not certificates(0).HasPrivateKey Then Throw New InvalidOperationException("شهادة المدير غير موجودة أو لا تحتوي على مفتاح خاص.")
            If DateTime.UtcNow < certificates(0).NotBefore.ToUniversalTime() OrElse DateTime.UtcNow > certificates(0).NotAfter.ToUniversalTime() Then
                Throw New InvalidOperationException("انتهت صلاحية شهادة المدير أو لم تبدأ بعد.")
            End If
            ' Only a CSP-backed RSA key is accepted; SignData with the SHA256 OID gives a PKCS#1
            ' v1.5 signature over the UTF-8 signed text.
            Dim rsa As System.Security.Cryptography.RSACryptoServiceProvider = TryCast(certificates(0).PrivateKey, System.Security.Cryptography.RSACryptoServiceProvider)
            If rsa Is Nothing Then Throw New InvalidOperationException("شهادة المدير يجب أن تستخدم RSA/CSP المتوافق مع VS2012.")
            signature = rsa.SignData(Encoding.UTF8.GetBytes(signedText), System.Security.Cryptography.CryptoConfig.MapNameToOID("SHA256"))
        End Using

        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = "POST" : request.ContentType = "application/json; charset=utf-8" : request.Accept = "application/json" : request.Timeout = RequestTimeoutMs : request.ReadWriteTimeout = RequestTimeoutMs
        ' Only URLs starting with the loopback development address take the development transport;
        ' every other URL is treated as production.
        Dim useLocalDevelopmentTransport As Boolean = url.StartsWith("http://127.0.0.1:5218/", StringComparison.OrdinalIgnoreCase)
        ' The development transport re-checks every gate, and the token passed in must equal the
        ' stored _principalDevSchoolToken exactly.
        If useLocalDevelopmentTransport Then
            If Not String.Equals(schoolCode, "52106", StringComparison.OrdinalIgnoreCase) OrElse
               Not IsFentaliaPrincipalDevContext() OrElse
               Not String.Equals(Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_LOCAL_SESSION"), "YES", StringComparison.Ordinal) OrElse
               Not String.Equals(isolatedDevSchoolToken, _principalDevSchoolToken, StringComparison.Ordinal) OrElse
               String.IsNullOrWhiteSpace(isolatedDevSchoolToken) Then
                Throw New InvalidOperationException("جلسة التطوير المعزولة غير صالحة.")
            End If
            request.Headers(HttpRequestHeader.Authorization) = "Bearer " & isolatedDevSchoolToken
        Else
            ' A development token is never allowed to travel with a production URL.
            If Not String.IsNullOrEmpty(isolatedDevSchoolToken) Then
                Throw New InvalidOperationException("ممنوع إرسال جلسة التطوير إلى الإنتاج.")
            End If
            request.Headers(HttpRequestHeader.Authorization) = "Bearer " & _currentSchoolToken.Trim()
        End If
        ' The principal session header is added only while the stored development session is
        ' unexpired and well formed.
        If useLocalDevelopmentTransport AndAlso
           String.Equals(Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_LOCAL_SESSION"), "YES", StringComparison.Ordinal) AndAlso
           _principalDevSessionExpiry > DateTime.UtcNow AndAlso Regex.IsMatch(_principalDevSession, "^[0-9A-Fa-f]{64}$") Then
            request.Headers("X-Dravovo-Principal-Session") = _principalDevSession
        End If
        ' The mobile-flow header is added only under the same development conditions and while a
        ' captured flow is still valid, so nothing is sent after ClearPrincipalMobileFlow.
        If url.StartsWith("http://127.0.0.1:5218/", StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_LOCAL_SESSION"), "YES", StringComparison.Ordinal) AndAlso
           String.Equals(schoolCode, "52106", StringComparison.OrdinalIgnoreCase) AndAlso
           IsFentaliaPrincipalDevContext() AndAlso
           _principalMobileFlowExpiresUtc > DateTime.UtcNow AndAlso
           Regex.IsMatch(_principalMobileFlowAuthorization, "^[0-9A-Fa-f]{64}$") Then
            request.Headers("X-Dravovo-Mobile-Flow-Token") = _principalMobileFlowAuthorization
        End If
        ' Timestamp, nonce and the Base64 signature travel as headers; they are the same values
        ' placed in the signed text above.
        request.Headers("X-Dravovo-Principal-Timestamp") = timestamp : request.Headers("X-Dravovo-Principal-Nonce") = nonce : request.Headers("X-Dravovo-Principal-Signature") = Convert.ToBase64String(signature)
        Dim body As Byte() = Encoding.UTF8.GetBytes(json) : request.ContentLength = body.Length
        Using stream As Stream = request.GetRequestStream() : stream.Write(body, 0, body.Length) : End Using
        Try
            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8) : Return reader.ReadToEnd() : End Using
            End Using
        Catch webEx As WebException
            ' On an HTTP failure one trace line is appended to a temp file with the status code
            ' and, for loopback URLs only, the URL; other URLs are logged as NON_LOCAL_ENDPOINT.
            ' Trace errors are ignored and the original WebException is rethrown.
            Try
                Dim httpCode As String = "NO_RESPONSE"
                If TypeOf webEx.Response Is HttpWebResponse Then httpCode = CInt(DirectCast(webEx.Response, HttpWebResponse).StatusCode).ToString()
                Dim urlKind As String = "NON_LOCAL_ENDPOINT"
                If url.StartsWith("http://127.0.0.1:5218/", StringComparison.OrdinalIgnoreCase) Then urlKind = url
                Dim traceFile As String = Path.Combine(Path.GetTempPath(), "DRAVOVO_Principal_Request_TRACE.log")
                System.IO.File.AppendAllText(traceFile, DateTime.UtcNow.ToString("o") & " HTTP=" & httpCode & " URL=" & urlKind & Environment.NewLine)
            Catch
            End Try
            Throw
        End Try
    End Function

    ''' <summary>
    ''' True only when the reply contains "success" with a literal true; a missing key or the string
    ''' "true" gives False.
    ''' </summary>
    Public Shared Function PrincipalMobileChangeSucceeded(result As String) As Boolean
        Return ReadJsonBoolean(result, "success")
    End Function

    ''' <summary>
    ''' Returns the first "flowId" string in a reply, or "" when there is none; callers pass it back
    ''' as value1 in later steps.
    ''' </summary>
    Public Shared Function PrincipalMobileChangeFlowId(result As String) As String
        Return ReadJsonString(result, "flowId")
    End Function

    ''' <summary>
    ''' True when the opt-in, the verified context, an unexpired 64-hex development session and a
    ''' school token of exactly 64 Base64 characters all hold; PostSupportPrincipalDev refuses to
    ''' send otherwise.
    ''' </summary>
    Public Shared ReadOnly Property IsSupportPrincipalDevReady As Boolean
        Get
            If Not String.Equals(Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_LOCAL_SESSION"), "YES", StringComparison.Ordinal) Then
                Return False
            End If
            If Not IsFentaliaPrincipalDevContext() Then
                Return False
            End If
            If _principalDevSessionExpiry <= DateTime.UtcNow Then
                Return False
            End If
            If Not Regex.IsMatch(If(_principalDevSession, ""), "^[0-9A-Fa-f]{64}$") Then
                Return False
            End If
            Return Regex.IsMatch(If(_principalDevSchoolToken, ""), "^[A-Za-z0-9+/]{64}$")
        End Get
    End Property

    ''' <summary>
    ''' Posts JSON to one of three fixed support routes on the loopback development server, with the
    ''' development school token and the principal session header, and returns the reply text. The
    ''' route list and the parsed URI check restrict it to that host, port and those paths. Timeouts
    ''' are 15 seconds and redirects are not followed.
    ''' </summary>
    Private Shared Function PostSupportPrincipalDev(route As String, jsonBody As String) As String
        If Not IsSupportPrincipalDevReady Then Throw New InvalidOperationException("يلزم دخول مدير مدرسة الاختبار في وضع التطوير قبل طلب الدعم.")
        If route <> "/api/support/dev-otp/begin" AndAlso
           route <> "/api/support/dev-otp/verify" AndAlso
           route <> "/api/support/principal-assertion" Then
            Throw New InvalidOperationException("مسار الدعم غير مصرح به.")
        End If

        Dim endpoint As New Uri("http://127.0.0.1:5218" & route)
        If endpoint.Scheme <> "http" OrElse
           endpoint.Host <> "127.0.0.1" OrElse endpoint.Port <> 5218 Then
            Throw New InvalidOperationException("يتطلب الاختبار خادم التطوير المحلي.")
        End If

        Dim request As HttpWebRequest = CType(WebRequest.Create(endpoint), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/json; charset=utf-8"
        request.Accept = "application/json"
        request.AllowAutoRedirect = False
        request.Timeout = 15000
        request.ReadWriteTimeout = 15000
        request.Headers(HttpRequestHeader.Authorization) = "Bearer " & _principalDevSchoolToken
        request.Headers("X-Dravovo-Principal-Session") = _principalDevSession
        Dim body As Byte() = Encoding.UTF8.GetBytes(jsonBody)
        request.ContentLength = body.Length
        Using stream As Stream = request.GetRequestStream()
            stream.Write(body, 0, body.Length)
        End Using

        Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
            ' Error statuses raise WebException from GetResponse and reach the caller unchanged;
            ' this check covers any other non-200 response.
            If response.StatusCode <> HttpStatusCode.OK Then Throw New InvalidOperationException("رفض خادم التطوير طلب الدخول للدعم.")
            Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Starts a support OTP challenge and returns its id, which must be a GUID in "N" form; pass it
    ''' with the code to VerifySupportPrincipalDevOtp.
    ''' </summary>
    Public Shared Function BeginSupportPrincipalDevOtp() As String
        Dim challengeId As String = ReadJsonString(PostSupportPrincipalDev("/api/support/dev-otp/begin", "{}"), "challengeId")
        Dim parsedChallengeId As Guid
        If Not Guid.TryParseExact(challengeId, "N", parsedChallengeId) Then Throw New InvalidOperationException("لم يصدر معرف تحدي OTP صالح.")
        Return challengeId
    End Function

    ''' <summary>
    ''' Both inputs are checked locally before posting, and the server must answer otpVerified true
    ''' or an exception is thrown.
    ''' </summary>
    Public Shared Sub VerifySupportPrincipalDevOtp(challengeId As String, otpCode As String)
        Dim parsedChallengeId As Guid
        If Not Guid.TryParseExact(If(challengeId, ""), "N", parsedChallengeId) OrElse
           Not Regex.IsMatch(If(otpCode, ""), "^[0-9]{6}$") Then
            Throw New InvalidOperationException("رمز التحقق غير صالح.")
        End If
        Dim json As String = "{""challengeId"":""" & JsonEscape(challengeId) & """,""code"":""" & JsonEscape(otpCode) & """}"
        If Not ReadJsonBoolean(PostSupportPrincipalDev("/api/support/dev-otp/verify", json), "otpVerified") Then
            Throw New InvalidOperationException("لم يؤكد الخادم صحة رمز التحقق.")
        End If
    End Sub

    ''' <summary>
    ''' Returns a two-element array, payload first and signature second. The payload must be 1 to
    ''' 4096 Base64url characters and the signature 64 lowercase hex digits, so uppercase hex is
    ''' rejected.
    ''' </summary>
    Public Shared Function IssueSupportPrincipalDevAssertion() As String()
        Dim responseText As String = PostSupportPrincipalDev("/api/support/principal-assertion", "{}")
        Dim payload As String = ReadJsonString(responseText, "payload")
        Dim signature As String = ReadJsonString(responseText, "signature")
        If Not Regex.IsMatch(If(payload, ""), "^[A-Za-z0-9_-]{1,4096}$") OrElse
           Not Regex.IsMatch(If(signature, ""), "^[0-9a-f]{64}$") Then
            Throw New InvalidOperationException("لم يصدر إثبات دعم موقّع صالح.")
        End If
        Return New String() {payload, signature}
    End Function


    ''' <summary>
    ''' Forgets the in-memory school session and the development principal state but leaves the
    ''' saved credential file; DeleteSavedSchoolCredentials removes that too.
    ''' </summary>
    Public Shared Sub ClearSchoolSession()
        ClearPrincipalDevSession()
        _currentSchoolToken = ""
        _currentTokenExpiresAtUtc = Nothing
        _currentSchoolCode = ""
        _currentSchoolName = ""
    End Sub

    ''' <summary>
    ''' Saves the school code and device secret as "code LF secret", DPAPI-encrypted for the current
    ''' Windows user, overwriting any earlier file. Example: code "ABC" and secret "s3" give the
    ''' clear text "ABC" LF "s3" before protection. Failures come back as False with errorMessage
    ''' set, not as exceptions.
    ''' </summary>
    Private Shared Function SaveSchoolCredentials(schoolCode As String, deviceSecret As String, ByRef errorMessage As String) As Boolean
        errorMessage = ""
        Try
            schoolCode = SafeString(schoolCode)
            deviceSecret = If(deviceSecret, "")

            If schoolCode = "" OrElse deviceSecret = "" Then
                errorMessage = "بيانات المدرسة غير مكتملة."
                Return False
            End If

            ' A CR or LF in the secret would break the single split at the first LF that
            ' LoadSchoolCredentials performs, so such secrets are refused.
            If deviceSecret.IndexOf(vbCr) >= 0 OrElse deviceSecret.IndexOf(vbLf) >= 0 Then
                errorMessage = "كود التفعيل يحتوي على أحرف غير مسموحة."
                Return False
            End If

            Dim clear As String = schoolCode & vbLf & deviceSecret
            Dim protectedBytes As Byte() = ProtectForCurrentWindowsUser(Encoding.UTF8.GetBytes(clear))
            Dim credentialPath As String = GetCredentialFilePath()
            Dim folder As String = Path.GetDirectoryName(credentialPath)

            If Not Directory.Exists(folder) Then
                Directory.CreateDirectory(folder)
            End If

            File.WriteAllBytes(credentialPath, protectedBytes)
            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reverses SaveSchoolCredentials: decrypts the file and splits at the first LF into a trimmed
    ''' school code and the untrimmed secret. Outputs start as "", and errorMessage explains any
    ''' False: no file, no separator or an empty code, an empty part, or a read or decryption error
    ''' such as a file protected for another Windows user.
    ''' </summary>
    Private Shared Function LoadSchoolCredentials(ByRef schoolCode As String, ByRef deviceSecret As String, ByRef errorMessage As String) As Boolean
        schoolCode = ""
        deviceSecret = ""
        errorMessage = ""

        Try
            Dim path As String = GetCredentialFilePath()

            If Not File.Exists(path) Then
                errorMessage = "لم يتم ربط خدمة واتساب بحساب المدرسة بعد."
                Return False
            End If

            Dim protectedBytes As Byte() = File.ReadAllBytes(path)
            Dim clearBytes As Byte() = UnprotectForCurrentWindowsUser(protectedBytes)
            Dim clear As String = Encoding.UTF8.GetString(clearBytes)
            Dim separator As Integer = clear.IndexOf(vbLf, StringComparison.Ordinal)

            ' A separator at 0 means an empty school code and -1 means no LF at all; both are
            ' rejected.
            If separator <= 0 Then
                errorMessage = "ملف توثيق المدرسة غير صالح."
                Return False
            End If

            schoolCode = clear.Substring(0, separator).Trim()
            deviceSecret = clear.Substring(separator + 1)

            If schoolCode = "" OrElse deviceSecret = "" Then
                errorMessage = "ملف توثيق المدرسة غير مكتمل."
                Return False
            End If

            Return True

        Catch ex As Exception
            errorMessage = "تعذر قراءة بيانات المدرسة المشفرة: " & ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "School Device Identity"

    ''' <summary>
    ''' Derives a per-machine key: SHA-256 of the upper-cased "machine|domain|OS version" text,
    ''' returned as 64 uppercase hex digits. A change in any of the three values, such as a new OS
    ''' version string, yields a different key.
    ''' </summary>
    Private Shared Function GetZenletra7DeviceKey() As String
        Dim source As String =
            Environment.MachineName.Trim().ToUpperInvariant() & "|" &
            Environment.UserDomainName.Trim().ToUpperInvariant() & "|" &
            Environment.OSVersion.VersionString.Trim().ToUpperInvariant()

        Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Dim hash As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(source))
            Return BitConverter.ToString(hash).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' Returns the RustDeskId stored in install.ini under the common application data folder;
    ''' failing that, runs the executable found by FindZenletra7RustDeskExe with --get-id, takes the
    ''' first digit run from its output and caches it back to install.ini. A failure at either stage
    ''' gives "", so session opening goes on without an id. The process fallback can take up to
    ''' about 11 seconds.
    ''' </summary>
    Private Shared Function GetZenletra7RustDeskId() As String
        Try
            Dim installIniPath As String = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                CredentialFolderName,
                "install.ini"
            )

            If File.Exists(installIniPath) Then
                Dim lines() As String = File.ReadAllLines(installIniPath)

                For Each rawLine In lines
                    Dim line As String = If(rawLine, "").Trim()

                    ' The key match ignores case; the first line with a valid value wins, and
                    ' invalid values are skipped.
                    If line.StartsWith("RustDeskId=", StringComparison.OrdinalIgnoreCase) Then
                        Dim value As String = line.Substring("RustDeskId=".Length).Trim()

                        If IsValidZenletra7RustDeskId(value) Then
                            Return value
                        End If
                    End If
                Next
            End If
        Catch
        End Try

        Try
            Dim rustDeskExePath As String = FindZenletra7RustDeskExe()

            If rustDeskExePath = "" Then
                Return ""
            End If

            Using proc As Process = Process.Start(New ProcessStartInfo With {
                .FileName = rustDeskExePath,
                .Arguments = "--get-id",
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .WindowStyle = ProcessWindowStyle.Hidden,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True
            })
                If proc Is Nothing Then
                    Return ""
                End If

                ' Both output streams are drained in the background while waiting, so a full
                ' pipe cannot block the child process.
                Dim outputTask As System.Threading.Tasks.Task(Of String) = proc.StandardOutput.ReadToEndAsync()
                Dim errorTask As System.Threading.Tasks.Task(Of String) = proc.StandardError.ReadToEndAsync()
                ' After 10 seconds the process is killed, and errors from the kill itself are
                ' ignored.
                If Not proc.WaitForExit(10000) Then
                    Try
                        proc.Kill()
                    Catch
                    End Try
                End If
                ' Waits at most one more second for the output; a timeout leaves output empty and
                ' the method ends with "".
                Dim output As String = If(outputTask.Wait(1000), outputTask.Result, "")

                Dim rustDeskId As String = ExtractZenletra7RustDeskId(output)

                If IsValidZenletra7RustDeskId(rustDeskId) Then
                    SaveZenletra7RustDeskIdToInstallIni(rustDeskId)
                    Return rustDeskId
                End If
            End Using

        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Looks for RustDesk\rustdesk.exe under ProgramFiles, then ProgramFilesX86, and returns the
    ''' first existing path, or "" when none exists or the lookup fails.
    ''' </summary>
    Private Shared Function FindZenletra7RustDeskExe() As String
        Try
            Dim paths As New List(Of String)()

            Dim programFiles As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            Dim programFilesX86 As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)

            If programFiles <> "" Then
                paths.Add(Path.Combine(programFiles, "RustDesk", "rustdesk.exe"))
            End If

            If programFilesX86 <> "" Then
                paths.Add(Path.Combine(programFilesX86, "RustDesk", "rustdesk.exe"))
            End If

            For Each candidatePath In paths
                If File.Exists(candidatePath) Then
                    Return candidatePath
                End If
            Next
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Takes the first run of 6 to 30 digits that is not part of a longer digit run. Example: "ID:
    ''' 123 456789" gives "456789", while a lone 31-digit run gives "".
    ''' </summary>
    Private Shared Function ExtractZenletra7RustDeskId(value As String) As String
        value = If(value, "").Trim()

        If value = "" Then
            Return ""
        End If

        Dim match As Match = Regex.Match(value, "(?<!\d)\d{6,30}(?!\d)")

        If match.Success Then
            Return match.Value.Trim()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Valid ids are 6 to 30 \d characters after trimming; in .NET \d also matches non-ASCII
    ''' decimal digits.
    ''' </summary>
    Private Shared Function IsValidZenletra7RustDeskId(value As String) As Boolean
        value = If(value, "").Trim()
        Return Regex.IsMatch(value, "^\d{6,30}$")
    End Function

    ''' <summary>
    ''' Rewrites install.ini keeping every other line: the first RustDeskId= line is replaced, or a
    ''' new one is appended. The folder is created when missing, and every error is swallowed.
    ''' </summary>
    Private Shared Sub SaveZenletra7RustDeskIdToInstallIni(rustDeskId As String)
        If Not IsValidZenletra7RustDeskId(rustDeskId) Then
            Return
        End If

        Try
            Dim folder As String = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                CredentialFolderName
            )

            Directory.CreateDirectory(folder)

            Dim installIniPath As String = Path.Combine(folder, "install.ini")
            Dim lines As New List(Of String)()

            If File.Exists(installIniPath) Then
                lines.AddRange(File.ReadAllLines(installIniPath))
            End If

            Dim replaced As Boolean = False

            For i As Integer = 0 To lines.Count - 1
                If If(lines(i), "").Trim().StartsWith("RustDeskId=", StringComparison.OrdinalIgnoreCase) Then
                    lines(i) = "RustDeskId=" & rustDeskId
                    replaced = True
                    Exit For
                End If
            Next

            If Not replaced Then
                lines.Add("RustDeskId=" & rustDeskId)
            End If

            File.WriteAllLines(installIniPath, lines.ToArray())
        Catch
        End Try
    End Sub

#End Region

#Region "Encrypted Credential File"

    ''' <summary>
    ''' The file sits in the user's local application data folder under CredentialFolderName, so
    ''' each Windows user has a separate file.
    ''' </summary>
    Private Shared Function GetCredentialFilePath() As String
        Return Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            CredentialFolderName,
            CredentialFileName
        )
    End Function

    ''' <summary>
    ''' Encrypts with DPAPI bound to the current Windows user, with CredentialEntropy as extra input
    ''' and no UI prompt allowed. The input blobs come from AllocHGlobal and are freed with
    ''' FreeHGlobal, while the output blob is allocated by the API and released with LocalFree in
    ''' the Finally block after its bytes are copied.
    ''' </summary>
    Private Shared Function ProtectForCurrentWindowsUser(clearBytes As Byte()) As Byte()
        Dim inputBlob As NativeDataBlob = CreateNativeDataBlob(clearBytes)
        Dim entropyBlob As NativeDataBlob = CreateNativeDataBlob(CredentialEntropy)
        Dim outputBlob As New NativeDataBlob()

        Try
            If Not CryptProtectData(inputBlob, "DRAVOVO School WhatsApp Credentials", entropyBlob, IntPtr.Zero, IntPtr.Zero,
                                    CryptProtectUiForbidden, outputBlob) Then
                ' SetLastError on the import makes GetLastWin32Error return the API's own error
                ' code.
                Throw New ComponentModel.Win32Exception(System.Runtime.InteropServices.Marshal.GetLastWin32Error())
            End If

            Return CopyNativeDataBlob(outputBlob)
        Finally
            FreeInputDataBlob(inputBlob)
            FreeInputDataBlob(entropyBlob)

            If outputBlob.DataPointer <> IntPtr.Zero Then
                LocalFree(outputBlob.DataPointer)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Mirror of ProtectForCurrentWindowsUser: it succeeds only for the same Windows user and the
    ''' same entropy bytes, and it also frees the description string the API returns.
    ''' </summary>
    Private Shared Function UnprotectForCurrentWindowsUser(protectedBytes As Byte()) As Byte()
        Dim inputBlob As NativeDataBlob = CreateNativeDataBlob(protectedBytes)
        Dim entropyBlob As NativeDataBlob = CreateNativeDataBlob(CredentialEntropy)
        Dim outputBlob As New NativeDataBlob()
        Dim descriptionPointer As IntPtr = IntPtr.Zero

        Try
            If Not CryptUnprotectData(inputBlob, descriptionPointer, entropyBlob, IntPtr.Zero, IntPtr.Zero,
                                      CryptProtectUiForbidden, outputBlob) Then
                Throw New ComponentModel.Win32Exception(System.Runtime.InteropServices.Marshal.GetLastWin32Error())
            End If

            Return CopyNativeDataBlob(outputBlob)
        Finally
            FreeInputDataBlob(inputBlob)
            FreeInputDataBlob(entropyBlob)

            If outputBlob.DataPointer <> IntPtr.Zero Then
                LocalFree(outputBlob.DataPointer)
            End If

            If descriptionPointer <> IntPtr.Zero Then
                LocalFree(descriptionPointer)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Copies managed bytes into unmanaged memory; Nothing or empty input gives a zero blob, which
    ''' FreeInputDataBlob and CopyNativeDataBlob treat as nothing to free or copy.
    ''' </summary>
    Private Shared Function CreateNativeDataBlob(bytes As Byte()) As NativeDataBlob
        Dim blob As New NativeDataBlob()

        If bytes Is Nothing OrElse bytes.Length = 0 Then
            Return blob
        End If

        blob.DataLength = bytes.Length
        blob.DataPointer = System.Runtime.InteropServices.Marshal.AllocHGlobal(bytes.Length)
        System.Runtime.InteropServices.Marshal.Copy(bytes, 0, blob.DataPointer, bytes.Length)

        Return blob
    End Function

    ''' <summary>
    ''' Copies DataLength bytes out of a blob; a null pointer or a non-positive length yields an
    ''' empty array.
    ''' </summary>
    Private Shared Function CopyNativeDataBlob(blob As NativeDataBlob) As Byte()
        If blob.DataPointer = IntPtr.Zero OrElse blob.DataLength <= 0 Then
            Return New Byte(-1) {}
        End If

        Dim bytes(blob.DataLength - 1) As Byte
        System.Runtime.InteropServices.Marshal.Copy(blob.DataPointer, bytes, 0, blob.DataLength)
        Return bytes
    End Function

    ''' <summary>
    ''' ByRef so the caller's blob is zeroed after freeing, which makes a second call do nothing.
    ''' </summary>
    Private Shared Sub FreeInputDataBlob(ByRef blob As NativeDataBlob)
        If blob.DataPointer <> IntPtr.Zero Then
            System.Runtime.InteropServices.Marshal.FreeHGlobal(blob.DataPointer)
            blob.DataPointer = IntPtr.Zero
            blob.DataLength = 0
        End If
    End Sub

#End Region

End Class
