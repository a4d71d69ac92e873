' Opens, restores and keeps alive the school session that the WhatsApp and principal methods rely
' on. OpenSchoolSession posts the school code with either an activation code or a saved device
' secret and, on success, fills the shared _currentSchool* fields; OpenAndRememberSchoolSession
' and OpenSavedSchoolSession wrap it to save or load the encrypted credentials and then push the
' device list through SyncSchoolDevices. The recovery methods run a separate OTP exchange without
' a bearer token that yields a new device secret and an administrator grant, used by
' AuthorizeRecoveredAdministrator and then CompleteRecoveredAdministrator. The heartbeat and
' embedded-signup calls reuse the session and reopen it when needed.
Imports System.Globalization
Imports System.Net
Imports System.Text.RegularExpressions

Partial Public NotInheritable Class Zenletra7WhatsAppService
#Region "School System Stability"

    ''' <summary>
    ''' Reports presence for the primary device and returns False without sending on a secondary
    ''' device, with no saved credentials, or when the session cannot be restored. Every exception
    ''' becomes False, so callers only get a Boolean.
    ''' </summary>
    Public Shared Function SendPlatformPresenceHeartbeat() As Boolean
        If ModuleConnection.IsSecondaryDevice Then
            Return False
        End If

        If Not HasSavedSchoolCredentials Then
            Return False
        End If

        Try
            If Not HasValidSchoolSession Then
                Dim restoredSession As Zenletra7SchoolSessionResult = OpenSavedSchoolSession()

                If restoredSession Is Nothing OrElse Not restoredSession.Success Then
                    Return False
                End If
            End If

            ' Checked again because a reopened session whose token expires within a minute still
            ' fails HasValidSchoolSession.
            If Not HasValidSchoolSession Then
                Return False
            End If

            ConfigureSecureConnection()

            Dim response As String = SendJsonRequest(
                ApiBaseUrl & "/api/school-client/presence/heartbeat",
                "{}",
                _currentSchoolToken
            )

            Return ReadJsonBoolean(response, "success")
        Catch
            Return False
        End Try
    End Function

#End Region

#Region "WhatsApp Embedded Signup"

    ''' <summary>
    ''' Asks the server for the WhatsApp embedded-signup link; a success reply without connectUrl is
    ''' turned into a failure, so ConnectUrl is non-blank whenever Success is True.
    ''' </summary>
    Public Shared Function CreateEmbeddedSignupLink() As Zenletra7EmbeddedSignupStartResult
        Dim result As New Zenletra7EmbeddedSignupStartResult()

        If Not HasValidSchoolSession Then
            Dim sessionResult As Zenletra7SchoolSessionResult = OpenSavedSchoolSession()

            If Not sessionResult.Success Then
                result.Success = False
                result.Message = sessionResult.Message
                Return result
            End If
        End If

        ConfigureSecureConnection()

        Try
            Dim responseText As String = SendJsonRequest(
                ApiBaseUrl & "/api/whatsapp/embedded-signup/start",
                "{}",
                _currentSchoolToken
            )

            result.Success = ReadJsonBoolean(responseText, "success")
            result.Message = ReadJsonString(responseText, "message")
            result.ConnectUrl = ReadJsonString(responseText, "connectUrl")

            If result.Success AndAlso result.ConnectUrl.Trim() = "" Then
                result.Success = False
                result.Message = "لم يُرجع الخادم رابط ربط واتساب."
            End If

            Return result

        Catch ex As WebException
            result.Success = False
            result.Message = ReadWebExceptionMessage(ex)
            Return result

        Catch ex As Exception
            result.Success = False
            result.Message = "تعذر إنشاء رابط ربط واتساب:" & vbCrLf & ex.Message
            Return result
        End Try
    End Function
 
#End Region

#Region "School Session"

    ''' <summary>
    ''' First recovery step: sends the upper-cased school code, the registered mobile as typed
    ''' (trimmed, not normalized) and this machine's device key without a bearer token. It returns
    ''' the server's message, throws that message as InvalidOperationException when success is
    ''' false, and lets HTTP errors propagate as WebException.
    ''' </summary>
    Public Shared Function RequestExistingSubscriptionRecoveryOtp(schoolCode As String, registeredMobile As String) As String
        ConfigureSecureConnection()

        Dim normalizedCode As String = If(schoolCode, "").Trim().ToUpperInvariant()
        Dim normalizedMobile As String = If(registeredMobile, "").Trim()

        If normalizedCode = "" OrElse normalizedMobile = "" Then
            Throw New InvalidOperationException("أدخل رقم الجوال المسجل للاشتراك.")
        End If

        Dim json As String =
            "{""schoolCode"":""" & JsonEscape(normalizedCode) &
            """,""mobile"":""" & JsonEscape(normalizedMobile) &
            """,""deviceKey"":""" & JsonEscape(GetZenletra7DeviceKey()) & """}"

        Dim responseText As String = SendJsonRequest(
            ApiBaseUrl & "/api/school-recovery/request",
            json,
            ""
        )

        If Not ReadJsonBoolean(responseText, "success") Then
            Throw New InvalidOperationException(ReadJsonString(responseText, "message"))
        End If

        Return ReadJsonString(responseText, "message")
    End Function

    ''' <summary>
    ''' Second recovery step: checks the six-digit code locally, then exchanges it for a new device
    ''' secret. The reply's schoolCode must equal the requested one, and the secret is saved
    ''' encrypted before the session is opened with it. The returned result carries the one-time
    ''' administrator grant and operation id, and its DeviceSecret is cleared.
    ''' </summary>
    Public Shared Function VerifyAndRestoreExistingSubscription(schoolCode As String,
                                                                registeredMobile As String,
                                                                code As String) As Zenletra7SchoolSessionResult
        Dim result As New Zenletra7SchoolSessionResult()

        ConfigureSecureConnection()

        Dim normalizedCode As String = If(schoolCode, "").Trim().ToUpperInvariant()
        Dim normalizedMobile As String = If(registeredMobile, "").Trim()
        Dim normalizedCode6 As String = If(code, "").Trim()

        ' This is the only check made before the Try; school code and mobile are left to the
        ' server.
        If Not Regex.IsMatch(normalizedCode6, "^[0-9]{6}$") Then
            result.Message = "رمز التحقق يجب أن يتكون من 6 أرقام."
            Return result
        End If

        Try
            Dim json As String =
                "{""schoolCode"":""" & JsonEscape(normalizedCode) &
                """,""mobile"":""" & JsonEscape(normalizedMobile) &
                """,""deviceKey"":""" & JsonEscape(GetZenletra7DeviceKey()) &
                """,""deviceName"":""" & JsonEscape(Environment.MachineName) &
                """,""otp"":""" & JsonEscape(normalizedCode6) & """}"

            Dim responseText As String = SendJsonRequest(
                ApiBaseUrl & "/api/school-recovery/verify",
                json,
                ""
            )

            If Not ReadJsonBoolean(responseText, "success") Then
                result.Message = ReadJsonString(responseText, "message")
                Return result
            End If

            Dim secret As String = ReadJsonString(responseText, "deviceSecret")
            Dim resolvedSchoolCode As String = ReadJsonString(responseText, "schoolCode")

            ' Prevents saving a secret for a school other than the one the user asked to restore.
            If String.IsNullOrEmpty(secret) OrElse
               Not String.Equals(resolvedSchoolCode, normalizedCode, StringComparison.OrdinalIgnoreCase) Then
                result.Message = "لم يرجع الخادم مفتاح جهاز متطابقًا مع المدرسة."
                Return result
            End If

            Dim errorMessage As String = ""
            If Not SaveSchoolCredentials(normalizedCode, secret, errorMessage) Then
                result.Message = "نجح التحقق لكن تعذر حفظ مفتاح الجهاز مشفرًا: " & errorMessage
                Return result
            End If

            ' Keep the one-time administrator-recovery grant inside this local
            ' process only.  It is deliberately not persisted with the device
            ' session.
            Dim recoveryAdminGrant As String = ReadJsonString(responseText, "adminRecoveryGrant")
            Dim recoveryOperationId As String = ReadJsonString(responseText, "adminOperationId")

            ' Opens the session with the new secret exactly as a normal start does, so the saved
            ' file and the live session use the same credentials.
            result = OpenSchoolSession(normalizedCode, "", secret)

            If Not result.Success Then
                Return result
            End If

            result.RecoveryAdminGrant = recoveryAdminGrant
            result.RecoveryAdminOperationId = recoveryOperationId
            result.DeviceSecret = ""
            SyncSchoolDevices()

            Return result
        Catch ex As Exception
            result.Success = False
            result.Message = "تعذر إكمال الاستعادة: " & ex.Message
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Exchanges the recovery grant for an operation GUID that authorizes one administrator with
    ''' these names; pass the same grant and GUID to CompleteRecoveredAdministrator. Throws when
    ''' success is false or operationId is not a GUID.
    ''' </summary>
    Public Shared Function AuthorizeRecoveredAdministrator(schoolCode As String,
                                                           grant As String,
                                                           fullName As String,
                                                           userName As String) As Guid
        Dim json As String =
            "{""schoolCode"":""" & JsonEscape(schoolCode) &
            """,""deviceKey"":""" & JsonEscape(GetZenletra7DeviceKey()) &
            """,""grant"":""" & JsonEscape(grant) &
            """,""fullName"":""" & JsonEscape(fullName) &
            """,""userName"":""" & JsonEscape(userName) & """}"

        Dim responseText As String = SendJsonRequest(
            ApiBaseUrl & "/api/school-recovery/authorize-admin",
            json,
            ""
        )

        If Not ReadJsonBoolean(responseText, "success") Then
            Throw New InvalidOperationException(ReadJsonString(responseText, "message"))
        End If

        Dim operationId As Guid
        If Not Guid.TryParse(ReadJsonString(responseText, "operationId"), operationId) Then
            Throw New InvalidOperationException("تصريح إنشاء المدير غير مكتمل.")
        End If

        Return operationId
    End Function

    ''' <summary>
    ''' Final recovery step; the GUID is sent in "D" form (hyphens, no braces), and, as in the other
    ''' recovery calls, the device key and grant are sent instead of a bearer token.
    ''' </summary>
    Public Shared Sub CompleteRecoveredAdministrator(schoolCode As String,
                                                     grant As String,
                                                     operationId As Guid)
        Dim json As String =
            "{""schoolCode"":""" & JsonEscape(schoolCode) &
            """,""deviceKey"":""" & JsonEscape(GetZenletra7DeviceKey()) &
            """,""grant"":""" & JsonEscape(grant) &
            """,""operationId"":""" & operationId.ToString("D") & """}"

        Dim responseText As String = SendJsonRequest(
            ApiBaseUrl & "/api/school-recovery/complete-admin",
            json,
            ""
        )

        If Not ReadJsonBoolean(responseText, "success") Then
            Throw New InvalidOperationException(ReadJsonString(responseText, "message"))
        End If
    End Sub

    ''' <summary>
    ''' Logs the device in with an activation code or a device secret and, on success, replaces the
    ''' shared session fields; on a non-success reply it calls ClearSchoolSession, which also drops
    ''' the development principal state. The request includes the device key and the RustDesk id,
    ''' whose lookup may start an external process and wait about 11 seconds.
    ''' </summary>
    Public Shared Function OpenSchoolSession(schoolCode As String, activationCode As String, Optional deviceSecret As String = "") As Zenletra7SchoolSessionResult
        Dim result As New Zenletra7SchoolSessionResult()

        schoolCode = SafeString(schoolCode).ToUpperInvariant()
        activationCode = If(activationCode, "").Trim()
        deviceSecret = If(deviceSecret, "").Trim()

        If schoolCode = "" Then
            result.Success = False
            result.Message = "يرجى إدخال رقم المدرسة."
            Return result
        End If

        If activationCode = "" AndAlso deviceSecret = "" Then
            result.Success = False
            result.Message = "بيانات توثيق المدرسة غير مكتملة."
            Return result
        End If

        ConfigureSecureConnection()

        Try
            Dim endpoint As String = ApiBaseUrl & "/api/school-client/login"
            Dim rustDeskId As String = GetZenletra7RustDeskId()

            Dim deviceKey As String = GetZenletra7DeviceKey()

            Dim json As String =
                "{" &
                """schoolCode"":""" & JsonEscape(schoolCode) & """," &
                """activationCode"":""" & JsonEscape(activationCode) & """," &
                """deviceSecret"":""" & JsonEscape(deviceSecret) & """," &
                """deviceKey"":""" & JsonEscape(deviceKey) & """," &
                """deviceName"":""" & JsonEscape(Environment.MachineName) & """," &
                """rustDeskId"":""" & JsonEscape(rustDeskId) & """" &
                "}"

            Dim responseText As String = SendJsonRequest(endpoint, json, "")

            result.Success = ReadJsonBoolean(responseText, "success")
            result.Message = ReadJsonString(responseText, "message")
            result.SchoolCode = ReadJsonString(responseText, "schoolCode")
            result.SchoolName = ReadJsonString(responseText, "schoolName")
            result.Token = ReadJsonString(responseText, "token")
            result.DeviceSecret = ReadJsonString(responseText, "deviceSecret")
            result.SubscriptionStatus = ReadJsonString(responseText, "subscriptionStatus")
            result.WhatsAppEnabled = ReadJsonBoolean(responseText, "whatsappEnabled")
            ' CInt over ReadJsonLong gives 0 when the key is absent; a value above
            ' Integer.MaxValue raises OverflowException, handled by the general Catch.
            result.DailyMessageLimit = CInt(ReadJsonLong(responseText, "dailyMessageLimit"))

            Dim expiryText As String = ReadJsonString(responseText, "expiresAtUtc")
            Dim expiry As Date

            ' RoundtripKind keeps a trailing Z or offset so the conversion is exact; a value
            ' without a zone is treated as local time by ToUniversalTime.
            If Date.TryParse(expiryText, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, expiry) Then
                result.ExpiresAtUtc = expiry.ToUniversalTime()
            End If

            ' A success flag without a token is not accepted as a session.
            If result.Success AndAlso result.Token.Trim() = "" Then
                result.Success = False
                result.Message = "لم يرجع السيرفر جلسة مدرسة صالحة."
            End If

            If result.Success Then
                _currentSchoolToken = result.Token
                _currentTokenExpiresAtUtc = result.ExpiresAtUtc
                _currentSchoolCode = result.SchoolCode
                _currentSchoolName = result.SchoolName
            Else
                ClearSchoolSession()
            End If

            Return result

        Catch ex As WebException
            result.Success = False
            result.Message = ReadWebExceptionMessage(ex)
            Return result

        Catch ex As Exception
            result.Success = False
            result.Message = "تعذر توثيق المدرسة مع خادم DRAVOVO:" & vbCrLf & ex.Message
            Return result
        End Try
    End Function

    ''' <summary>
    ''' First-time activation: opens with the activation code, then requires a device secret in the
    ''' reply and saves it for later OpenSavedSchoolSession calls. A missing secret closes the
    ''' session again, while a save failure keeps the session open with Success True and only
    ''' changes Message, so later starts cannot rely on the saved file.
    ''' </summary>
    Public Shared Function OpenAndRememberSchoolSession(schoolCode As String, activationCode As String) As Zenletra7SchoolSessionResult
        Dim result As Zenletra7SchoolSessionResult = OpenSchoolSession(schoolCode, activationCode)

        If Not result.Success Then
            Return result
        End If

        If result.DeviceSecret.Trim() = "" Then
            result.Success = False
            result.Message = "تم فتح الجلسة، لكن لم يرجع السيرفر مفتاح الجهاز الآمن."
            ClearSchoolSession()
            Return result
        End If

        Dim errorMessage As String = ""

        If Not SaveSchoolCredentials(schoolCode, result.DeviceSecret, errorMessage) Then
            result.Message = "تم توثيق المدرسة، لكن تعذر حفظ بيانات الجلسة المشفرة:" & vbCrLf & errorMessage
        End If

        SyncSchoolDevices()

        Return result
    End Function

    ''' <summary>
    ''' Reopens the session from the encrypted credential file with the device secret; the send,
    ''' upload, heartbeat and signup methods call it when HasValidSchoolSession is false. On success
    ''' the device list is synced too.
    ''' </summary>
    Public Shared Function OpenSavedSchoolSession() As Zenletra7SchoolSessionResult
        Dim schoolCode As String = ""
        Dim deviceSecret As String = ""
        Dim errorMessage As String = ""

        If Not LoadSchoolCredentials(schoolCode, deviceSecret, errorMessage) Then
            Return New Zenletra7SchoolSessionResult() With {
            .Success = False,
            .Message = errorMessage
        }
        End If

        Dim result As Zenletra7SchoolSessionResult = OpenSchoolSession(schoolCode, "", deviceSecret)

        If result.Success Then
            SyncSchoolDevices()
        End If

        Return result
    End Function

    ''' <summary>
    ''' Clears the session in memory first, then removes the credential file; deletion errors are
    ''' ignored, so the file can remain.
    ''' </summary>
    Public Shared Sub DeleteSavedSchoolCredentials()
        ClearSchoolSession()

        Try
            Dim path As String = GetCredentialFilePath()

            If IO.File.Exists(path) Then
                IO.File.Delete(path)
            End If
        Catch
        End Try
    End Sub

#End Region

End Class
