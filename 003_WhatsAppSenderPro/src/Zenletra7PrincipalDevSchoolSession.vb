' Obtains a session token by posting device credentials to a login endpoint on the local machine.
' It proceeds only when an environment opt-in, a fixed school code and minimum-length credentials
' are all present. OpenTestSchoolSession builds the JSON body by hand with JsonSafe and sends it.
' It then reads the reply with GetJsonString and accepts the token only if the echoed school code
' matches and the token has the expected shape. Each outcome is appended as one line to a log file
' in the temp folder, and failures return an empty string instead of throwing.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Public NotInheritable Class Zenletra7PrincipalDevSchoolSession

    Private Sub New()
    End Sub

    Private Shared Function JsonSafe(value As String) As String
        ' Backslash is escaped first so the backslashes added for quotes and control characters
        ' are not doubled again; Nothing becomes an empty string, and other control characters
        ' pass through unchanged.
        Return If(value, "").Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t")
    End Function

    Private Shared Function GetJsonString(json As String, key As String) As String
        ' Matches only a value with no quote or backslash inside, so an escaped value such as
        ' "a\"b" finds no match and yields an empty string; the first occurrence of the key
        ' anywhere in the text wins.
        Dim pattern = """" & Regex.Escape(key) & """\s*:\s*""([^""\\]*)"""
        Dim m = Regex.Match(json, pattern, RegexOptions.CultureInvariant)
        Return If(m.Success, m.Groups(1).Value, "")
    End Function

    Private Shared Sub LogSchoolSession(result As String)
        ' Logging errors are swallowed so an unwritable temp file never aborts the login path.
        Try
            File.AppendAllText(
                Path.Combine(Path.GetTempPath(), "DRAVOVO_PrincipalSession_DEV_HTTP.txt"),
                DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture) & " " & result & Environment.NewLine)
        Catch
        End Try
    End Sub

    Public Shared Function OpenTestSchoolSession() As String
        ' The opt-in check is exact and case-sensitive, so "yes" or "YES " leaves it disabled.
        If Not String.Equals(Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_LOCAL_SESSION"), "YES", StringComparison.Ordinal) Then
            LogSchoolSession("DEV_SCHOOL_LOGIN_SKIPPED=OPTIN_DISABLED")
            Return ""
        End If

        ' Appending "" turns a missing variable into an empty string, so Trim and Length never see
        ' Nothing.
        Dim schoolCode = (Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_SCHOOL_CODE") & "").Trim()
        Dim deviceSecret = Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_DEVICE_SECRET") & ""
        Dim deviceKey = Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_DEVICE_KEY") & ""
        If Not String.Equals(schoolCode, "52106", StringComparison.Ordinal) Then
            LogSchoolSession("DEV_SCHOOL_LOGIN_SKIPPED=SCHOOL_SCOPE")
            Return ""
        End If

        ' The secret and key are not trimmed, so surrounding whitespace counts toward the 12 and
        ' 16 character minimums.
        If deviceSecret.Length < 12 OrElse deviceKey.Length < 16 Then
            LogSchoolSession("DEV_SCHOOL_LOGIN_SKIPPED=DEVICE_CREDENTIALS_MISSING")
            Return ""
        End If

        Try
            Dim requestUri As New Uri("http://127.0.0.1:5218/api/school-client/login")
            Dim quote = """"
            Dim json = "{" & quote & "schoolCode" & quote & ":" & quote & JsonSafe(schoolCode) &
                quote & "," & quote & "activationCode" & quote & ":" & quote & quote &
                "," & quote & "deviceSecret" & quote & ":" & quote & JsonSafe(deviceSecret) & quote &
                "," & quote & "deviceKey" & quote & ":" & quote & JsonSafe(deviceKey) & quote &
                "," & quote & "deviceName" & quote & ":" & quote & "DRAVOVO-DEV" & quote &
                "," & quote & "rustDeskId" & quote & ":" & quote & quote & "}"
            Dim request = CType(WebRequest.Create(requestUri), HttpWebRequest)
            request.Method = WebRequestMethods.Http.Post
            request.ContentType = "application/json; charset=utf-8"
            request.Accept = "application/json"
            ' Redirects are not followed and no proxy is used, so the request only goes to the
            ' loopback address; the 4000 ms timeouts bound a dead server to about four seconds per
            ' phase.
            request.AllowAutoRedirect = False
            request.Proxy = Nothing
            request.Timeout = 4000
            request.ReadWriteTimeout = 4000

            Dim data = Encoding.UTF8.GetBytes(json)
            request.ContentLength = data.Length
            Using input = request.GetRequestStream()
                input.Write(data, 0, data.Length)
            End Using

            Using response = CType(request.GetResponse(), HttpWebResponse)
                ' Any other success code, such as 201, is also treated as a failure.
                If response.StatusCode <> HttpStatusCode.OK Then
                    LogSchoolSession("DEV_SCHOOL_LOGIN_HTTP=" & CInt(response.StatusCode).ToString(CultureInfo.InvariantCulture))
                    Return ""
                End If

                Using reader = New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    Dim responseJson = reader.ReadToEnd()
                    Dim responseSchool = GetJsonString(responseJson, "schoolCode")
                    Dim token = GetJsonString(responseJson, "token")
                    ' A reply without a schoolCode gives "", which can never equal the
                    ' already-checked code, so it is rejected.
                    If Not String.Equals(responseSchool, schoolCode, StringComparison.Ordinal) Then
                        LogSchoolSession("DEV_SCHOOL_LOGIN_RESPONSE=SCHOOL_MISMATCH")
                        Return ""
                    End If
                    ' \A and \z anchor the whole string, so exactly 64 base64-alphabet characters
                    ' without padding pass; a 65th character or trailing newline fails.
                    If Not Regex.IsMatch(token, "\A[A-Za-z0-9+/]{64}\z") Then
                        LogSchoolSession("DEV_SCHOOL_LOGIN_RESPONSE=TOKEN_FORMAT_INVALID")
                        Return ""
                    End If
                    LogSchoolSession("DEV_SCHOOL_LOGIN_SUCCESS")
                    Return token
                End Using
            End Using
        Catch ex As WebException
            Dim status = "NO_HTTP_RESPONSE"
            ' Error codes such as 401 arrive as a WebException carrying the response, which is
            ' disposed after its code is read; timeouts and refused connections log
            ' NO_HTTP_RESPONSE.
            If TypeOf ex.Response Is HttpWebResponse Then
                Using failedResponse = CType(ex.Response, HttpWebResponse)
                    status = CInt(failedResponse.StatusCode).ToString(CultureInfo.InvariantCulture)
                End Using
            End If
            LogSchoolSession("DEV_SCHOOL_LOGIN_HTTP=" & status)
        Catch ex As Exception
            LogSchoolSession("DEV_SCHOOL_LOGIN_EXCEPTION=" & ex.GetType().Name)
        End Try
        Return ""
    End Function

End Class
