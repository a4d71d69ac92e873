' Writes the multipart body used by UploadMedia, maps file extensions to content types, reads
' error bodies, and sends the school's device list to the server. SyncSchoolDevices reads the
' local SchoolDevices table and posts every usable row in one JSON request with the current school
' token; the session methods call it after a session opens.
Imports System.IO
Imports System.Net
Imports System.Text

Partial Public NotInheritable Class Zenletra7WhatsAppService
#Region "WhatsApp"

    ''' <summary>
    ''' Writes one form part: boundary line, Content-Disposition header, blank line, value and CRLF.
    ''' The value is written unescaped, so it must not contain the boundary.
    ''' </summary>
    Private Shared Sub WriteMultipartTextField(output As Stream, boundary As String, fieldName As String, fieldValue As String)
        Dim text As String = "--" & boundary & vbCrLf &
                             "Content-Disposition: form-data; name=""" & fieldName & """" & vbCrLf & vbCrLf &
                             fieldValue & vbCrLf
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
        output.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' Writes the part header with the bare file name (double quotes removed) and a type from
    ''' GetMimeType, streams the file in 8 KB chunks, and ends with the CRLF that precedes the next
    ''' boundary.
    ''' </summary>
    Private Shared Sub WriteMultipartFileField(output As Stream, boundary As String, fieldName As String, localFilePath As String)
        Dim fileName As String = Path.GetFileName(localFilePath)
        Dim mimeType As String = GetMimeType(localFilePath)
        Dim header As String = "--" & boundary & vbCrLf &
                               "Content-Disposition: form-data; name=""" & fieldName & """; filename=""" & fileName.Replace("""", "") & """" & vbCrLf &
                               "Content-Type: " & mimeType & vbCrLf & vbCrLf
        Dim headerBytes As Byte() = Encoding.UTF8.GetBytes(header)
        output.Write(headerBytes, 0, headerBytes.Length)
        Using input As FileStream = File.OpenRead(localFilePath)
            Dim buffer(8191) As Byte
            Do
                Dim readCount As Integer = input.Read(buffer, 0, buffer.Length)
                If readCount <= 0 Then Exit Do
                output.Write(buffer, 0, readCount)
            Loop
        End Using
        Dim lineBreak As Byte() = Encoding.UTF8.GetBytes(vbCrLf)
        output.Write(lineBreak, 0, lineBreak.Length)
    End Sub

    ''' <summary>
    ''' The extension match ignores case; anything not listed, including no extension, is sent as
    ''' application/octet-stream.
    ''' </summary>
    Private Shared Function GetMimeType(localFilePath As String) As String
        Select Case Path.GetExtension(localFilePath).ToLowerInvariant()
            Case ".jpg", ".jpeg" : Return "image/jpeg"
            Case ".png" : Return "image/png"
            Case ".pdf" : Return "application/pdf"
            Case ".mp3" : Return "audio/mpeg"
            Case ".m4a" : Return "audio/mp4"
            Case ".aac" : Return "audio/aac"
            Case ".ogg", ".opus" : Return "audio/ogg"
            Case ".mp4" : Return "video/mp4"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

    ''' <summary>
    ''' Returns the error body, or "" when there is no response or reading fails; the response is
    ''' disposed after reading.
    ''' </summary>
    Private Shared Function ReadWebExceptionResponseText(webEx As WebException) As String
        Try
            If webEx Is Nothing OrElse webEx.Response Is Nothing Then Return ""
            Using response As HttpWebResponse = CType(webEx.Response, HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    Return reader.ReadToEnd()
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

#End Region

#Region "Platform Stability Heartbeat"

    ''' <summary>
    ''' Returns True on a secondary device without sending and False without a valid session. Rows
    ''' lacking DeviceKey or DeviceName are skipped and the rest are sent in DeviceID order. Success
    ''' is the substring "success":true matched ignoring case, with no space allowed after the
    ''' colon, and any exception gives False.
    ''' </summary>
    Public Shared Function SyncSchoolDevices() As Boolean
        If ModuleConnection.IsSecondaryDevice Then
            Return True
        End If
        If Not HasValidSchoolSession Then
            Return False
        End If

        Try
            Dim builder As New StringBuilder()
            builder.Append("{""devices"":[")

            Dim first As Boolean = True

            Using Connection As New SqlClient.SqlConnection(ModuleConnection.ConnectionString)
                Connection.Open()

                Using Command As New SqlClient.SqlCommand("
                SELECT
                    DeviceKey,
                    DeviceName,
                    DeviceType,
                    RustDeskId
                FROM dbo.SchoolDevices
                ORDER BY DeviceID
                ", Connection)

                    Using Reader As SqlClient.SqlDataReader = Command.ExecuteReader()
                        While Reader.Read()
                            Dim deviceKey As String = If(Reader.IsDBNull(0), "", Reader.GetString(0)).Trim()
                            Dim deviceName As String = If(Reader.IsDBNull(1), "", Reader.GetString(1)).Trim()
                            Dim deviceType As String = If(Reader.IsDBNull(2), "", Reader.GetString(2)).Trim()
                            Dim rustDeskId As String = If(Reader.IsDBNull(3), "", Reader.GetString(3)).Trim()

                            If deviceKey = "" OrElse deviceName = "" Then
                                Continue While
                            End If

                            If Not first Then
                                builder.Append(",")
                            End If
                            first = False

                            builder.Append("{")
                            builder.Append("""deviceKey"":""" & JsonEscape(deviceKey) & """,")
                            builder.Append("""deviceName"":""" & JsonEscape(deviceName) & """,")
                            builder.Append("""deviceType"":""" & JsonEscape(deviceType) & """,")
                            builder.Append("""rustDeskId"":""" & JsonEscape(rustDeskId) & """")
                            builder.Append("}")
                        End While
                    End Using
                End Using
            End Using

            builder.Append("]}")

            Dim responseText As String = SendJsonRequest(
                ApiBaseUrl & "/api/school-client/devices/sync",
                builder.ToString(),
                _currentSchoolToken
            )

            Return responseText.IndexOf("""success"":true", StringComparison.OrdinalIgnoreCase) >= 0

        Catch
            Return False
        End Try

    End Function

#End Region


End Class
