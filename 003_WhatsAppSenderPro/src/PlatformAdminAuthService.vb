' Signs a platform administrator in by posting the user name, password, machine name and school
' name as JSON to a remote HTTPS login endpoint. It then reads fields from the reply with regular
' expressions rather than a JSON parser. Login returns a result object and also stores the session
' token and expiry in shared fields, which every failure path clears. Web errors become
' user-facing messages chosen by network status, by the server's own message, or by the HTTP code.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' ExpiresAtUtc keeps its default value when the reply has no expiry that can be parsed.
''' </summary>
Public Class PlatformAdminLoginResult
    Public Property Success As Boolean
    Public Property Message As String
    Public Property FullName As String
    Public Property UserName As String
    Public Property RoleName As String
    Public Property Token As String
    Public Property ExpiresAtUtc As DateTime
End Class

Public NotInheritable Class PlatformAdminAuthService
    Private Const ApiBaseUrl As String = "https://api.dravovo.com"
    Private Const RequestTimeoutMs As Integer = 10000

    ''' <summary>
    ''' Written by every Login call: set on success, and reset to "" and DateTime.MinValue on
    ''' failure or exception.
    ''' </summary>
    Public Shared CurrentToken As String = ""
    Public Shared CurrentExpiresAtUtc As DateTime = DateTime.MinValue

    Private Sub New()
    End Sub

    Public Shared Function Login(userName As String, password As String, schoolName As String) As PlatformAdminLoginResult
        Dim result As New PlatformAdminLoginResult()

        ' Only the user name is trimmed, so leading or trailing spaces in the password are sent as
        ' typed.
        userName = If(userName, "").Trim()
        password = If(password, "")

        If userName = "" OrElse password = "" Then
            result.Success = False
            result.Message = "يرجى إدخال اسم المستخدم وكلمة المرور."
            Return result
        End If

        Try
            ' This assignment changes the protocol setting for the whole process, not just this
            ' request.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            Dim request As HttpWebRequest = CType(WebRequest.Create(ApiBaseUrl & "/api/platform-admin/login"), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json; charset=utf-8"
            request.Accept = "application/json"
            request.Timeout = RequestTimeoutMs
            request.ReadWriteTimeout = RequestTimeoutMs
            request.KeepAlive = False

            ' The body is built by string concatenation, and JsonEscape turns a Nothing schoolName
            ' into "".
            Dim json As String =
                "{""userName"":""" & JsonEscape(userName) & """," &
                """password"":""" & JsonEscape(password) & """," &
                """deviceName"":""" & JsonEscape(Environment.MachineName) & """," &
                """schoolName"":""" & JsonEscape(schoolName) & """}"

            Dim data As Byte() = Encoding.UTF8.GetBytes(json)
            ' ContentLength must be the UTF-8 byte count, not the character count; an Arabic
            ' letter, for example, takes two bytes.
            request.ContentLength = data.Length

            Using stream = request.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using

            Dim responseText As String = ""

            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    responseText = reader.ReadToEnd()
                End Using
            End Using

            ' قراءة نجاح / فشل JSON بدون الاعتماد على ConvertToBoolean
            result.Success = ReadJsonBoolean(responseText, "success")
            result.Message = ReadJsonString(responseText, "message")
            result.FullName = ReadJsonString(responseText, "fullName")
            result.UserName = ReadJsonString(responseText, "userName")
            result.RoleName = ReadJsonString(responseText, "roleName")
            result.Token = ReadJsonString(responseText, "token")

            Dim expiresText As String = ReadJsonString(responseText, "expiresAtUtc")
            Dim parsedExpiresAtUtc As DateTime

            ' RoundtripKind keeps the kind written in the text, so a value ending in "Z" parses as
            ' Utc. If parsing fails, ExpiresAtUtc is left unchanged.
            If DateTime.TryParse(expiresText, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, parsedExpiresAtUtc) Then
                result.ExpiresAtUtc = parsedExpiresAtUtc
            End If

            ' ReadJsonString returns "" rather than Nothing for a missing key, so Trim always has
            ' a string here.
            If result.Success AndAlso result.Token.Trim() = "" Then
                result.Success = False
                result.Message = "لم يُرجع خادم DRAVOVO جلسة دخول صالحة."
            End If

            If result.Success Then
                CurrentToken = result.Token
                If CurrentToken Is Nothing Then CurrentToken = ""
                CurrentExpiresAtUtc = result.ExpiresAtUtc
            Else
                CurrentToken = ""
                CurrentExpiresAtUtc = DateTime.MinValue
            End If
            Return result

        Catch webEx As WebException
            CurrentToken = ""
            CurrentExpiresAtUtc = DateTime.MinValue
            result.Success = False
            result.Message = ReadWebExceptionMessage(webEx)
            Return result
        Catch ex As Exception
            CurrentToken = ""
            CurrentExpiresAtUtc = DateTime.MinValue
            result.Success = False
            result.Message = "تعذر الاتصال بخادم DRAVOVO:" & vbCrLf & ex.Message
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Network-level statuses get fixed text first. Otherwise the error body's message is used,
    ''' then the HTTP code. Any failure while reading the body falls back to the exception message.
    ''' </summary>
    Private Shared Function ReadWebExceptionMessage(webEx As WebException) As String
        Try
            Select Case webEx.Status
                Case WebExceptionStatus.Timeout
                    Return "انتهت مهلة الاتصال بخادم DRAVOVO." & vbCrLf & "تحقق من الإنترنت ثم أعد المحاولة."

                Case WebExceptionStatus.NameResolutionFailure
                    Return "تعذر الوصول إلى api.dravovo.com." & vbCrLf & "تحقق من اتصال الإنترنت."

                Case WebExceptionStatus.ConnectFailure
                    Return "تعذر الاتصال بخادم DRAVOVO حاليًا."

                Case WebExceptionStatus.TrustFailure, WebExceptionStatus.SecureChannelFailure
                    Return "فشل الاتصال الآمن بخادم DRAVOVO."
            End Select

            If webEx.Response IsNot Nothing Then
                Using response = CType(webEx.Response, HttpWebResponse)
                    Dim responseText As String = ""
                    Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                        responseText = reader.ReadToEnd()
                    End Using

                    Dim serverMessage As String = ReadJsonString(responseText, "message")
                    If serverMessage.Trim() <> "" Then
                        Return serverMessage
                    End If

                    ' A 500 response without a message, for example, ends with the line "HTTP
                    ' 500".
                    Return "فشل الدخول إلى خادم DRAVOVO." & vbCrLf & "HTTP " & CInt(response.StatusCode).ToString()
                End Using
            End If

            Return webEx.Message
        Catch
            Return webEx.Message
        End Try
    End Function

    Private Shared Function ReadJsonBoolean(json As String, propertyName As String) As Boolean
        If json Is Nothing Then Return False

        ' The match ignores case and takes the first occurrence anywhere in the text. A quoted
        ' "true" or a missing key yields False.
        Dim pattern As String = """" & Regex.Escape(propertyName) & """\s*:\s*(true|false)"
        Dim m As Match = Regex.Match(json, pattern, RegexOptions.IgnoreCase)

        If Not m.Success Then Return False

        Return String.Equals(m.Groups(1).Value, "true", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function ReadJsonString(json As String, propertyName As String) As String
        If json Is Nothing Then Return ""

        ' The capture accepts backslash pairs or any character except a quote or backslash. So in
        ' "a\"b" the escaped quote is kept and capture stops at the real closing quote.
        Dim pattern As String = """" & Regex.Escape(propertyName) & """\s*:\s*""((?:\\.|[^""\\])*)"""
        Dim m As Match = Regex.Match(json, pattern, RegexOptions.IgnoreCase)

        If Not m.Success Then Return ""

        Return JsonUnescape(m.Groups(1).Value)
    End Function

    Private Shared Function JsonEscape(value As String) As String
        If value Is Nothing Then Return ""
        ' CrLf is replaced before a lone CR or LF, so a Windows line break becomes one \n instead
        ' of two.
        Return value.Replace("\", "\\").Replace("""", "\""").Replace(ControlChars.CrLf, "\n").Replace(vbCr, "\n").Replace(vbLf, "\n").Replace(vbTab, "\t")
    End Function

    Private Shared Function JsonUnescape(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("\n", ControlChars.CrLf).Replace("\r", vbCr).Replace("\t", vbTab).Replace("\""", """").Replace("\\", "\")
    End Function

End Class
