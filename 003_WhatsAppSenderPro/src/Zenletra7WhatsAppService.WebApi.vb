' Holds the HTTP and JSON helpers that most API calls in this class go through. SendJsonRequest
' posts a UTF-8 JSON body and returns the reply text, ConfigureSecureConnection sets the
' process-wide transport options beforehand, and ReadWebExceptionMessage turns failures into a
' user message. JSON is written by concatenation through JsonEscape and read with regular
' expressions that take the first matching key anywhere in the text, without parsing structure.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public NotInheritable Class Zenletra7WhatsAppService
#Region "API Network Helpers"

    ''' <summary>
    ''' Error statuses make GetResponse throw WebException, which callers catch; the Authorization
    ''' header is left out when the token is blank, as the login and recovery calls do.
    ''' </summary>
    Private Shared Function SendJsonRequest(endpoint As String, jsonBody As String, bearerToken As String) As String
        Dim request As HttpWebRequest = CType(WebRequest.Create(endpoint), HttpWebRequest)

        request.Method = "POST"
        request.ContentType = "application/json; charset=utf-8"
        request.Accept = "application/json"
        request.UserAgent = "DRAVOVO-SchoolClient/1.0"
        request.Timeout = RequestTimeoutMs
        request.ReadWriteTimeout = RequestTimeoutMs
        request.KeepAlive = False
        request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate

        If bearerToken IsNot Nothing AndAlso bearerToken.Trim() <> "" Then
            request.Headers(HttpRequestHeader.Authorization) = "Bearer " & bearerToken.Trim()
        End If

        Dim bodyBytes As Byte() = Encoding.UTF8.GetBytes(jsonBody)
        request.ContentLength = bodyBytes.Length

        Using requestStream As Stream = request.GetRequestStream()
            requestStream.Write(bodyBytes, 0, bodyBytes.Length)
        End Using

        Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
            Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Builds a JSON array of trimmed, escaped strings; Nothing items become "". Example: {" a ",
    ''' Nothing} gives ["a",""], and an empty list gives []. The list itself must not be Nothing.
    ''' </summary>
    Private Shared Function BuildJsonStringArray(values As List(Of String)) As String
        Dim sb As New StringBuilder()

        sb.Append("[")

        For i As Integer = 0 To values.Count - 1
            If i > 0 Then
                sb.Append(",")
            End If

            sb.Append("""")
            sb.Append(JsonEscape(SafeString(values(i))))
            sb.Append("""")
        Next

        sb.Append("]")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Changes ServicePointManager for the whole process: TLS 1.2 only, no Expect: 100-continue
    ''' round trip, and at least 20 connections per host.
    ''' </summary>
    Private Shared Sub ConfigureSecureConnection()
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        ServicePointManager.Expect100Continue = False

        If ServicePointManager.DefaultConnectionLimit < 20 Then
            ServicePointManager.DefaultConnectionLimit = 20
        End If
    End Sub

    ''' <summary>
    ''' Order of preference: the reply's "message", then "HTTP &lt;code&gt; - &lt;description&gt;",
    ''' then an Arabic text chosen by WebExceptionStatus, then the exception's own message. The
    ''' error response is disposed after reading.
    ''' </summary>
    Private Shared Function ReadWebExceptionMessage(webEx As WebException) As String
        Try
            If webEx.Response IsNot Nothing Then
                Using response As HttpWebResponse = CType(webEx.Response, HttpWebResponse)
                    Dim responseText As String = ""

                    Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                        responseText = reader.ReadToEnd()
                    End Using

                    Dim serverMessage As String = ReadJsonString(responseText, "message")

                    If serverMessage.Trim() <> "" Then
                        Return serverMessage
                    End If

                    Return "HTTP " & CInt(response.StatusCode).ToString() & " - " & response.StatusDescription
                End Using
            End If

            Select Case webEx.Status
                Case WebExceptionStatus.Timeout
                    Return "انتهت مهلة الاتصال بخادم DRAVOVO."

                Case WebExceptionStatus.NameResolutionFailure
                    Return "تعذر الوصول إلى api.dravovo.example."

                Case WebExceptionStatus.ConnectFailure
                    Return "تعذر الاتصال بخادم DRAVOVO حاليًا."

                Case WebExceptionStatus.TrustFailure,
                     WebExceptionStatus.SecureChannelFailure
                    Return "فشل الاتصال الآمن بخادم DRAVOVO."

                Case Else
                    Return webEx.Message
            End Select

        Catch
            Return webEx.Message
        End Try
    End Function

    ''' <summary>
    ''' Matches the key ignoring case, followed by a literal true or false; a quoted "true", a
    ''' missing key or Nothing all give False.
    ''' </summary>
    Private Shared Function ReadJsonBoolean(json As String, propertyName As String) As Boolean
        If json Is Nothing Then
            Return False
        End If

        Dim pattern As String = """" & Regex.Escape(propertyName) & """\s*:\s*(true|false)"
        Dim match As Match = Regex.Match(json, pattern, RegexOptions.IgnoreCase)

        Return match.Success AndAlso
               String.Equals(match.Groups(1).Value, "true", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Captures the first string value for the key, allowing escaped quotes inside, and unescapes
    ''' it; numbers, null or a missing key give "".
    ''' </summary>
    Private Shared Function ReadJsonString(json As String, propertyName As String) As String
        If json Is Nothing Then
            Return ""
        End If

        Dim pattern As String = """" & Regex.Escape(propertyName) & """\s*:\s*""((?:\\.|[^""\\])*)"""
        Dim match As Match = Regex.Match(json, pattern, RegexOptions.IgnoreCase)

        If Not match.Success Then
            Return ""
        End If

        Return JsonUnescape(match.Groups(1).Value)
    End Function

    ''' <summary>
    ''' Only unsigned digit runs match, so a negative number, a quoted number or a value beyond
    ''' Long's range gives 0.
    ''' </summary>
    Private Shared Function ReadJsonLong(json As String, propertyName As String) As Long
        If json Is Nothing Then
            Return 0
        End If

        Dim pattern As String = """" & Regex.Escape(propertyName) & """\s*:\s*(\d+)"
        Dim match As Match = Regex.Match(json, pattern, RegexOptions.IgnoreCase)

        If Not match.Success Then
            Return 0
        End If

        Dim value As Long = 0
        Long.TryParse(match.Groups(1).Value, value)

        Return value
    End Function

    Private Shared Function SafeString(value As String) As String
        If value Is Nothing Then
            Return ""
        End If

        Return value.Trim()
    End Function

    Private Shared Function JsonEscape(value As String) As String
        If value Is Nothing Then
            Return ""
        End If

        Return Regex.Replace(value.
            Replace("\", "\\").
            Replace("""", "\""").
            Replace(ChrW(13) & ChrW(10), "\n").
            Replace(ChrW(13), "\n").
            Replace(ChrW(10), "\n").
            Replace(ChrW(9), "\t"), "[\x00-\x1F]", Function(m) "\u" & AscW(m.Value(0)).ToString("x4"))
    End Function

    Private Shared Function JsonUnescape(value As String) As String
        If value Is Nothing Then
            Return ""
        End If

        ' One left-to-right pass, so an escaped backslash is never read as the start of another
        ' escape.
        Return Regex.Replace(value, "\\(u[0-9a-fA-F]{4}|.)", AddressOf DecodeJsonEscape)
    End Function

    ''' <summary>
    ''' \n decodes to CR LF, matching how JsonEscape folds line breaks; \b, \f and unknown escapes
    ''' come back unchanged with their backslash.
    ''' </summary>
    Private Shared Function DecodeJsonEscape(match As Match) As String
        Dim code As String = match.Groups(1).Value

        If code.Length = 5 AndAlso code.StartsWith("u") Then
            Return ChrW(Convert.ToInt32(code.Substring(1), 16))
        End If

        Select Case code
            Case "n" : Return ChrW(13) & ChrW(10)
            Case "r" : Return ChrW(13)
            Case "t" : Return ChrW(9)
            Case """" : Return """"
            Case "\" : Return "\"
            Case "/" : Return "/"
            Case Else : Return match.Value
        End Select
    End Function

#End Region

End Class
