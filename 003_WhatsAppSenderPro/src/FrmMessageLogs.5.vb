' Loads message log rows from the WhatsAppMessageLogs table into the dgvLogs grid and adds read
' status for app-notification rows, fetched from a remote HTTP endpoint. The rows are filtered by
' search text, status, date range and the channels chosen on the form. LoadMessageLogs drives the
' flow: it builds the query, fills a DataTable and adds two in-memory columns.
' PrepareReadStatusColumns then writes defaults into those columns, MergeReadStatusFromServer
' overwrites them in batches, and the table is bound and the summary counters refreshed. Grid
' events turn raw channel and status codes into display text and open a fixed-size details dialog
' built from label rows.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization

Partial Public Class FrmMessageLogs
    Inherits Form

    ''' <summary>
    ''' Base address for the read-status request; RequestReadStatusFromServer trims a trailing slash
    ''' before appending the endpoint path, so the constant works with or without one.
    ''' </summary>
    Private Const ParentApiBaseUrl As String = "https://api.dravovo.com"

    ''' <summary>
    ''' Shared fonts for the channel and status cells, created once per form, so
    ''' dgvLogs_CellFormatting, which runs for every painted cell, assigns the same instances
    ''' instead of building a new Font on each call.
    ''' </summary>
    Private ReadOnly logsChannelCellFont As New Font("Cairo", 9.0!, FontStyle.Regular)
    Private ReadOnly logsStatusCellFont As New Font("Cairo", 9.0!, FontStyle.Bold)

#Region "Message Logs Cards"

    ''' <summary>
    ''' Rebuilds the grid from the database on every call; empty optional arguments switch their
    ''' filters off, and useDateFilter reads the two date pickers directly rather than taking dates
    ''' as parameters.
    ''' </summary>
    Private Sub LoadMessageLogs(Optional ByVal phoneSearch As String = "",
                                Optional ByVal statusFilter As String = "",
                                Optional ByVal useDateFilter As Boolean = False)
        Try
            Using con As New SqlClient.SqlConnection(ConnectionString)
                con.Open()

                Dim selectedChannels As List(Of String) = GetSelectedChannels()
                ' Probing the optional columns lets one query run against tables that lack
                ' SendChannel, MessageBody or ServerNotificationId; each missing column is
                ' replaced by a constant under the same alias, so the result always has those
                ' columns and later code reads them without checks.
                Dim hasSendChannelColumn As Boolean = SqlColumnExists(con, "WhatsAppMessageLogs", "SendChannel")
                Dim hasMessageBodyColumn As Boolean = SqlColumnExists(con, "WhatsAppMessageLogs", "MessageBody")
                Dim hasServerNotificationIdColumn As Boolean = SqlColumnExists(con, "WhatsAppMessageLogs", "ServerNotificationId")

                ' With no channel ticked nothing can match, so the grid gets an empty table and
                ' the counters drop to zero without querying.
                If selectedChannels.Count = 0 Then
                    dgvLogs.DataSource = New DataTable()
                    UpdateSummaryCountersFromGrid()
                    Exit Sub
                End If

                Dim sendChannelSelect As String
                If hasSendChannelColumn Then
                    ' A NULL channel is treated as WhatsApp, here and in the channel filter below,
                    ' so rows without a stored channel still show under the WhatsApp choice.
                    sendChannelSelect = "ISNULL(SendChannel, 'WhatsApp') AS SendChannel"
                Else
                    sendChannelSelect = "'WhatsApp' AS SendChannel"
                End If

                Dim messageBodySelect As String
                If hasMessageBodyColumn Then
                    messageBodySelect = "ISNULL(MessageBody, N'') AS MessageBody"
                Else
                    messageBodySelect = "N'' AS MessageBody"
                End If

                Dim serverNotificationIdSelect As String
                If hasServerNotificationIdColumn Then
                    serverNotificationIdSelect = "ISNULL(ServerNotificationId, 0) AS ServerNotificationId"
                Else
                    serverNotificationIdSelect = "0 AS ServerNotificationId"
                End If

                ' Blank template names and the free-text markers are shown as a generic WhatsApp
                ' message label; the brackets in LIKE N'freeform[_]%' make the underscore literal,
                ' so "freeform_x" matches but "freeformx" does not. WHERE 1 = 1 lets every later
                ' condition start with AND.
                Dim sqlText As String =
                    "SELECT LogID, PhoneNumber, StudentID, StudentName, " &
                    "CASE WHEN LTRIM(RTRIM(ISNULL(TemplateName,N''))) IN (N'',N'free_text',N'freeform_text',N'freeform_') OR TemplateName LIKE N'freeform[_]%' THEN N'رسالة واتساب' ELSE TemplateName END AS TemplateName, " &
                    messageBodySelect & ", MessageStatus, " &
                    sendChannelSelect & ", " &
                    serverNotificationIdSelect & ", " &
                    "MessageID, SentAt, LanguageCode, MetaResponse, " &
                    "DeliveredAt, ReadAt, FailedReason " &
                    "FROM WhatsAppMessageLogs WHERE 1 = 1 "

                ' One search box covers phone, template, body, status and channel; without a
                ' SendChannel column the constant N'WhatsApp' is tested instead, so a search such
                ' as "whats" matches every row.
                If phoneSearch.Trim() <> "" Then
                    sqlText &=
                        "AND (" &
                        "PhoneNumber LIKE @SmartSearch " &
                        "OR ISNULL(TemplateName, N'') LIKE @SmartSearch " &
                        If(hasMessageBodyColumn, "OR ISNULL(MessageBody, N'') LIKE @SmartSearch ", "") &
                        "OR ISNULL(MessageStatus, N'') LIKE @SmartSearch " &
                        If(hasSendChannelColumn, "OR ISNULL(SendChannel, N'') LIKE @SmartSearch", "OR N'WhatsApp' LIKE @SmartSearch") &
                        ") "
                End If

                If statusFilter.Trim() <> "" Then
                    sqlText &= "AND MessageStatus = @MessageStatus "
                End If

                If useDateFilter Then
                    ' The upper bound is exclusive and is bound to the day after the To date, so
                    ' choosing the same day in both pickers covers that whole day, from midnight
                    ' up to but not including the next midnight.
                    sqlText &= "AND SentAt >= @FromDate AND SentAt < @ToDate "
                End If

                If hasSendChannelColumn Then
                    Dim channelConditions As New List(Of String)

                    ' The WhatsApp choice expands to the three stored WhatsApp variants; every
                    ' other choice becomes a parameter named after its list position. For
                    ' {"WhatsApp","SMS"} this yields the IN test OR "= @Channel1" with no
                    ' @Channel0, which matches the binding loop below that skips the same index.
                    For i As Integer = 0 To selectedChannels.Count - 1
                        If selectedChannels(i).Equals("WhatsApp", StringComparison.OrdinalIgnoreCase) Then
                            channelConditions.Add("LTRIM(RTRIM(ISNULL(SendChannel, 'WhatsApp'))) IN ('WhatsApp', 'WhatsApp Web', 'WhatsApp Cloud')")
                        Else
                            channelConditions.Add("ISNULL(SendChannel, 'WhatsApp') = @Channel" & i.ToString())
                        End If
                    Next

                    sqlText &= "AND (" & String.Join(" OR ", channelConditions.ToArray()) & ") "

                Else
                    ' Without a SendChannel column every row counts as WhatsApp, so when WhatsApp
                    ' is not selected the query must return nothing; AND 1 = 0 does that while
                    ' keeping the result's column shape.
                    If Not selectedChannels.Contains("WhatsApp") Then
                        sqlText &= "AND 1 = 0 "
                    End If
                End If

                sqlText &= "ORDER BY LogID DESC"

                Using cmd As New SqlClient.SqlCommand(sqlText, con)

                    If phoneSearch.Trim() <> "" Then
                        ' The search text is wrapped in % on both sides so it matches anywhere in
                        ' each searched column, and it is passed as a parameter rather than
                        ' spliced into the SQL.
                        cmd.Parameters.AddWithValue("@SmartSearch", "%" & phoneSearch.Trim() & "%")
                    End If

                    If statusFilter.Trim() <> "" Then
                        cmd.Parameters.AddWithValue("@MessageStatus", statusFilter.Trim())
                    End If

                    If useDateFilter Then
                        cmd.Parameters.AddWithValue("@FromDate", dtpFromDate.Value.Date)
                        ' Adding one day to the To date gives the exclusive bound used by the date
                        ' condition above.
                        cmd.Parameters.AddWithValue("@ToDate", dtpToDate.Value.Date.AddDays(1))
                    End If

                    If hasSendChannelColumn Then
                        For i As Integer = 0 To selectedChannels.Count - 1
                            If Not selectedChannels(i).Equals("WhatsApp", StringComparison.OrdinalIgnoreCase) Then
                                cmd.Parameters.AddWithValue("@Channel" & i.ToString(), selectedChannels(i))
                            End If
                        Next
                    End If

                    Dim da As New SqlClient.SqlDataAdapter(cmd)
                    Dim dt As New DataTable()
                    da.Fill(dt)

                    ' The two read-status columns never come from SQL; they exist only in memory
                    ' and must be added before PrepareReadStatusColumns writes to them, since
                    ' writing to an unknown column fails.
                    If Not dt.Columns.Contains("AppReadStatus") Then
                        dt.Columns.Add("AppReadStatus", GetType(String))
                    End If

                    If Not dt.Columns.Contains("AppReadAt") Then
                        dt.Columns.Add("AppReadAt", GetType(DateTime))
                    End If

                    ' Order matters: defaults are written first and server answers overwrite them,
                    ' so a failed or partial server request still leaves every row with a status
                    ' text.
                    PrepareReadStatusColumns(dt)
                    MergeReadStatusFromServer(dt)

                    dgvLogs.DataSource = dt
                    FormatLogsGridColumns()

                    ' Counters are taken from the bound grid rows, so they reflect the filtered
                    ' result rather than the whole table.
                    UpdateSummaryCountersFromGrid()

                End Using

            End Using

        Catch ex As Exception
            ' Any failure in connecting, querying or binding is reported with the exception
            ' message, and the grid keeps whatever it showed before.
            AppMsg.Error("خطأ في تحميل سجل الرسائل:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Counts the visible rows per channel from raw cell values, which dgvLogs_CellFormatting does
    ''' not alter, so "WhatsApp Web" and "WhatsApp Cloud" still appear here and are folded into the
    ''' WhatsApp count. A row whose channel is empty or unknown adds only to the total.
    ''' </summary>
    Private Sub UpdateSummaryCountersFromGrid()
        Dim totalCount As Integer = 0
        Dim appCount As Integer = 0
        Dim whatsAppCount As Integer = 0
        Dim smsCount As Integer = 0

        If dgvLogs IsNot Nothing Then
            For Each row As DataGridViewRow In dgvLogs.Rows
                ' The placeholder new row at the bottom of an editable grid is skipped so it is
                ' not counted.
                If row IsNot Nothing AndAlso Not row.IsNewRow Then

                    totalCount += 1

                    Dim channelValue As String = ""

                    If dgvLogs.Columns.Contains("SendChannel") Then
                        If row.Cells("SendChannel").Value IsNot Nothing AndAlso row.Cells("SendChannel").Value IsNot DBNull.Value Then
                            channelValue = row.Cells("SendChannel").Value.ToString().Trim()
                        End If
                    End If

                    If channelValue.Equals("AppNotification", StringComparison.OrdinalIgnoreCase) Then
                        appCount += 1
                    ElseIf channelValue.Equals("WhatsApp", StringComparison.OrdinalIgnoreCase) _
                           OrElse channelValue.Equals("WhatsApp Web", StringComparison.OrdinalIgnoreCase) _
                           OrElse channelValue.Equals("WhatsApp Cloud", StringComparison.OrdinalIgnoreCase) Then
                        whatsAppCount += 1
                    ElseIf channelValue.Equals("SMS", StringComparison.OrdinalIgnoreCase) Then
                        smsCount += 1
                    End If

                End If
            Next
        End If

        ' Each label is checked for Nothing, so the method can run before all labels exist.
        If lblTotalMessages IsNot Nothing Then
            lblTotalMessages.Text = totalCount.ToString()
        End If

        If lblTotalApp IsNot Nothing Then
            lblTotalApp.Text = appCount.ToString()
        End If

        If lblTotalWhatsApp IsNot Nothing Then
            lblTotalWhatsApp.Text = whatsAppCount.ToString()
        End If

        If lblTotalSms IsNot Nothing Then
            lblTotalSms.Text = smsCount.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Fills the two in-memory read columns with defaults before any server data arrives: a dash
    ''' for non-notification channels, an unread text for notifications linked to a server id, and
    ''' an unlinked text for notifications without one.
    ''' </summary>
    Private Sub PrepareReadStatusColumns(dt As DataTable)
        If dt Is Nothing Then Return

        For Each row As DataRow In dt.Rows
            Dim sendChannel As String = ""

            If dt.Columns.Contains("SendChannel") AndAlso row("SendChannel") IsNot DBNull.Value Then
                sendChannel = row("SendChannel").ToString().Trim()
            End If

            ' قراءة جهاز الأبناء تظهر فقط لرسائل إشعار التطبيق.
            If Not sendChannel.Equals("AppNotification", StringComparison.OrdinalIgnoreCase) Then
                row("AppReadStatus") = "—"
                row("AppReadAt") = DBNull.Value
            Else
                ' The id may come from the column or from MetaResponse; once it is written back
                ' into the row's column below, later calls to GetRowServerNotificationId find it
                ' on the first check.
                Dim serverNotificationId As Integer = GetRowServerNotificationId(row)

                If serverNotificationId > 0 Then
                    ' هذا السطر يحدث فقط داخل الذاكرة وليس SQL
                    ' لاستخدامه بعد جلب حالة الاطلاع من السيرفر.
                    row("ServerNotificationId") = serverNotificationId

                    ' هنا لا نخزن حالة ثابتة محليًا، بل نجهز العمود
                    ' حتى يتم ملؤه لاحقًا من السيرفر.
                    ' عند تعذر جلب حالة الاطلاع من السيرفر نعرض غير مقروء افتراضيًا.
                    row("AppReadStatus") = "لم يتم الاطلاع"
                    row("AppReadAt") = DBNull.Value
                Else
                    ' إذا أضيفت رسالة قديمة قبل التحديث ولا يوجد ServerNotificationId،
                    ' نعرضها كغير مرتبطة بدل اعتبارها مقروءة.
                    row("AppReadStatus") = "غير مرتبط"
                    row("AppReadAt") = DBNull.Value
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the server notification id for a row, or 0 when none is found; callers treat any
    ''' value above 0 as a link to the server. It reads the ServerNotificationId column first and
    ''' searches the MetaResponse text only when that yields 0.
    ''' </summary>
    Private Function GetRowServerNotificationId(row As DataRow) As Integer
        Try
            If row Is Nothing Then Return 0

            Dim serverNotificationId As Integer = 0

            If row.Table.Columns.Contains("ServerNotificationId") AndAlso row("ServerNotificationId") IsNot DBNull.Value Then
                ' TryParse leaves 0 for text that is not a whole number or that overflows Integer,
                ' which sends the lookup on to MetaResponse.
                Integer.TryParse(row("ServerNotificationId").ToString(), serverNotificationId)
            End If

            If serverNotificationId > 0 Then
                Return serverNotificationId
            End If

            ' دعم البيانات القديمة التي يمكن أن يكون MetaResponse فيها notificationId.
            If row.Table.Columns.Contains("MetaResponse") AndAlso row("MetaResponse") IsNot DBNull.Value Then
                Dim metaResponseText As String = row("MetaResponse").ToString()

                ' Matches a JSON-style key anywhere in the text, case-insensitive, with optional
                ' spaces around the colon: a MetaResponse containing {"NotificationId": 42} yields
                ' 42. Only an unquoted run of digits is accepted, so "notificationId":"42" does
                ' not match.
                Dim notificationIdMatch As Match = Regex.Match(metaResponseText, """notificationId""\s*:\s*(\d+)", RegexOptions.IgnoreCase)

                If notificationIdMatch.Success Then
                    Integer.TryParse(notificationIdMatch.Groups(1).Value, serverNotificationId)
                End If
            End If

            Return serverNotificationId

        Catch
            ' Any unexpected error while reading the row is treated as no link.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Collects the distinct linked ids from the whole table and asks the server about them in
    ''' batches of at most 500, applying each reply as it arrives; a batch with an empty reply is
    ''' skipped, so its rows keep their defaults.
    ''' </summary>
    Private Sub MergeReadStatusFromServer(dt As DataTable)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return

        Dim notificationIds As New List(Of Integer)

        For Each row As DataRow In dt.Rows
            Dim notificationId As Integer = GetRowServerNotificationId(row)

            ' The Contains check keeps the list distinct; several rows sharing one id are still
            ' all updated, because ApplyReadStatusResponse scans every row for each answer.
            If notificationId > 0 AndAlso Not notificationIds.Contains(notificationId) Then
                notificationIds.Add(notificationId)
            End If
        Next

        If notificationIds.Count = 0 Then Return

        Const batchSize As Integer = 500

        Dim i As Integer = 0

        While i < notificationIds.Count
            Dim batch As New List(Of Integer)

            ' With 1200 ids the batches cover indices 0–499, 500–999 and 1000–1199, and i advances
            ' by each batch's size until it reaches 1200.
            For j As Integer = i To Math.Min(i + batchSize - 1, notificationIds.Count - 1)
                batch.Add(notificationIds(j))
            Next

            Dim responseText As String = RequestReadStatusFromServer(batch)

            If responseText.Trim() <> "" Then
                ApplyReadStatusResponse(dt, responseText)
            End If

            i += batch.Count
        End While
    End Sub

    ''' <summary>
    ''' Posts the ids as a JSON body and returns the raw reply text. It returns an empty string for
    ''' an empty list or on any error, including timeouts and error status codes, which GetResponse
    ''' raises as a WebException.
    ''' </summary>
    Private Function RequestReadStatusFromServer(notificationIds As List(Of Integer)) As String
        Try
            If notificationIds Is Nothing OrElse notificationIds.Count = 0 Then
                Return ""
            End If

            Dim endpoint As String = ParentApiBaseUrl.TrimEnd("/"c) & "/api/notifications-read-status"
            ' The ids are integers, so joining them needs no JSON escaping: {12, 40} becomes
            ' {"notificationIds":[12,40]}.
            Dim idsText As String = String.Join(",", notificationIds.ToArray())

            Dim jsonBody As String =
                "{""notificationIds"":[" & idsText & "]}"

            Dim request As HttpWebRequest = CType(WebRequest.Create(endpoint), HttpWebRequest)

            request.Method = "POST"
            request.ContentType = "application/json; charset=utf-8"
            request.Accept = "application/json"
            ' The connection wait and the stream read/write are each limited to 15000 ms, after
            ' which the exception path returns an empty reply for this batch.
            request.Timeout = 15000
            request.ReadWriteTimeout = 15000

            Dim dataBytes As Byte() = Encoding.UTF8.GetBytes(jsonBody)
            ' ContentLength has to be set before GetRequestStream is called, and it is the UTF-8
            ' byte count, not the string length.
            request.ContentLength = dataBytes.Length

            Using stream As Stream = request.GetRequestStream()
                stream.Write(dataBytes, 0, dataBytes.Length)
            End Using

            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    Return reader.ReadToEnd()
                End Using
            End Using

        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reads each flat JSON object in the reply and copies its read state onto every row with the
    ''' same notification id.
    ''' </summary>
    Private Sub ApplyReadStatusResponse(dt As DataTable, responseText As String)
        Try
            If dt Is Nothing Then Exit Sub
            If String.IsNullOrWhiteSpace(responseText) Then Exit Sub

            ' نستخدم Regex هنا بدل تحويل JSON إلى كائن معقّد
            ' لأن الاستجابة بسيطة ومتوقعة:
            ' {"notificationId":123,"isRead":true,"readAt":"..."}
            Dim pattern As String =
            "\{[^{}]*""notificationId""\s*:\s*(\d+)[^{}]*""isRead""\s*:\s*(true|false)[^{}]*""readAt""\s*:\s*""([^""]*)""[^{}]*\}"

            Dim matches As MatchCollection = Regex.Matches(responseText, pattern, RegexOptions.IgnoreCase)

            For Each m As Match In matches
                Dim notificationId As Integer = 0
                Integer.TryParse(m.Groups(1).Value, notificationId)

                Dim isRead As Boolean =
                    m.Groups(2).Value.Equals("true", StringComparison.OrdinalIgnoreCase)

                Dim readAtText As String = m.Groups(3).Value.Trim()

                ' Ids that fail to parse come out as 0 and are skipped, so no row is updated from
                ' them.
                If notificationId <= 0 Then Continue For

                For Each row As DataRow In dt.Rows
                    Dim rowNotificationId As Integer = GetRowServerNotificationId(row)

                    If rowNotificationId = notificationId Then
                        If isRead Then
                            ' AppReadStatus و AppReadAt أعمدة وقتية داخل الذاكرة فقط.
                            row("AppReadStatus") = "تم الاطلاع"

                            Dim readDate As DateTime
                            ' The exact server format is tried first with the invariant culture,
                            ' and only then the machine's current culture. Text that neither
                            ' accepts leaves the read time empty while the status still says read.
                            If DateTime.TryParseExact(readAtText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, readDate) Then
                                row("AppReadAt") = readDate
                            ElseIf DateTime.TryParse(readAtText, readDate) Then
                                row("AppReadAt") = readDate
                            Else
                                row("AppReadAt") = DBNull.Value
                            End If
                        Else
                            ' An unread answer resets any earlier read state, so when several
                            ' objects carry the same id the last one wins.
                            row("AppReadStatus") = "لم يتم الاطلاع"
                            row("AppReadAt") = DBNull.Value
                        End If
                    End If
                Next
            Next

        Catch
            ' لا نوقف تحميل سجل الرسائل بسبب خطأ في الاطلاع من السيرفر
        End Try
    End Sub

    ''' <summary>
    ''' Changes only what the grid shows; the bound DataTable keeps the raw values, which
    ''' UpdateSummaryCountersFromGrid reads.
    ''' </summary>
    Private Sub dgvLogs_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles dgvLogs.CellFormatting
        If dgvLogs.Columns.Count = 0 OrElse e.ColumnIndex < 0 Then Exit Sub
        ' DBNull values are not Nothing and pass this check; they print as empty text in the
        ' branches below.
        If e.Value Is Nothing Then Exit Sub

        If dgvLogs.Columns(e.ColumnIndex).Name = "PhoneNumber" Then

            Dim phone As String = e.Value.ToString().Trim()

            phone = phone.Replace("+", "")
            phone = phone.Replace(" ", "")
            phone = phone.Replace("-", "")
            phone = phone.Replace("(", "")
            phone = phone.Replace(")", "")

            ' After stripping punctuation, numbers are rewritten into a leading-zero form: "+966
            ' 51 234 5678" becomes "966512345678" and then "0512345678". A nine-digit number
            ' starting with 5 gets a 0 prefixed, and anything else is shown stripped but otherwise
            ' unchanged.
            If phone.StartsWith("9665") AndAlso phone.Length >= 12 Then
                e.Value = "0" & phone.Substring(3)
            ElseIf phone.StartsWith("5") AndAlso phone.Length = 9 Then
                e.Value = "0" & phone
            Else
                e.Value = phone
            End If

            e.FormattingApplied = True

        ElseIf dgvLogs.Columns(e.ColumnIndex).Name = "TemplateName" Then

            Try
                ' SMS rows whose template is the literal text SMS get a readable label; the Try
                ' means a missing SendChannel column or a bad row index leaves the value as it
                ' was.
                Dim row As DataGridViewRow = dgvLogs.Rows(e.RowIndex)
                Dim sendChannel As String = ""

                If row.Cells("SendChannel").Value IsNot Nothing Then
                    sendChannel = row.Cells("SendChannel").Value.ToString().Trim()
                End If

                Dim currentTemplateText As String = e.Value.ToString().Trim()

                If sendChannel.Equals("SMS", StringComparison.OrdinalIgnoreCase) AndAlso currentTemplateText.Equals("SMS", StringComparison.OrdinalIgnoreCase) Then
                    e.Value = "رسالة SMS"
                    e.FormattingApplied = True
                End If

            Catch
            End Try

        ElseIf dgvLogs.Columns(e.ColumnIndex).Name = "SendChannel" Then

            ' The three WhatsApp variants collapse to one label and AppNotification gets the
            ' notification label; unknown channels keep their raw text but still receive the blue
            ' style.
            Dim sendChannel As String = e.Value.ToString().Trim()

            If sendChannel.Equals("WhatsApp", StringComparison.OrdinalIgnoreCase) _
           OrElse sendChannel.Equals("WhatsApp Web", StringComparison.OrdinalIgnoreCase) _
           OrElse sendChannel.Equals("WhatsApp Cloud", StringComparison.OrdinalIgnoreCase) Then
                e.Value = "WhatsApp"
            ElseIf sendChannel.Equals("SMS", StringComparison.OrdinalIgnoreCase) Then
                e.Value = "SMS"
            ElseIf sendChannel.Equals("AppNotification", StringComparison.OrdinalIgnoreCase) Then
                e.Value = "إشعار"
            End If

            e.CellStyle.ForeColor = Color.FromArgb(25, 105, 190)

            ' خط احترافي
            e.CellStyle.Font = logsChannelCellFont

            ' تثبيت الألوان عند التظليل
            e.CellStyle.SelectionForeColor = Color.White

            e.FormattingApplied = True

        ElseIf dgvLogs.Columns(e.ColumnIndex).Name = "MessageStatus" Then

            ' The status is lower-cased before comparing, so "Accepted" and "FAILED" match too;
            ' any other status keeps its raw text and the grid's default style.
            Dim statusValue As String = e.Value.ToString().Trim().ToLower()

            If statusValue = "accepted" Then

                e.Value = "تم الإرسال"

                ' لون احترافي هادئ للحالة الناجحة
                e.CellStyle.ForeColor = Color.FromArgb(0, 150, 90)
                e.CellStyle.Font = logsStatusCellFont

                ' تثبيت الألوان عند التظليل
                e.CellStyle.SelectionForeColor = Color.White

                e.FormattingApplied = True

            ElseIf statusValue = "failed" Then

                e.Value = "فشل الإرسال"

                ' لون أحمر واضح للحالة الفاشلة
                e.CellStyle.ForeColor = Color.FromArgb(180, 50, 50)
                e.CellStyle.Font = logsStatusCellFont

                ' تثبيت الألوان عند التظليل
                e.CellStyle.SelectionForeColor = Color.White

                e.FormattingApplied = True
            End If

        End If
    End Sub

    Private Sub dgvLogs_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvLogs.CellDoubleClick
        ' RowIndex is -1 for header clicks, so those are ignored.
        If e.RowIndex < 0 Then Exit Sub
        If dgvLogs Is Nothing OrElse dgvLogs.Rows.Count = 0 Then Exit Sub

        Dim row As DataGridViewRow = dgvLogs.Rows(e.RowIndex)

        If row Is Nothing OrElse row.IsNewRow Then Exit Sub

        ShowMessageDetails(row)
    End Sub

    ''' <summary>
    ''' Builds a borderless, fixed 500 × 395 dialog from the row's cell texts. It turns channel and
    ''' status codes into the same labels the grid shows and lays the fields out top to bottom at
    ''' fixed pixel positions.
    ''' </summary>
    Private Sub ShowMessageDetails(row As DataGridViewRow)
        If row Is Nothing Then Exit Sub

        Dim dlg As New Form() With {
        .Text = "",
        .StartPosition = FormStartPosition.CenterParent,
        .FormBorderStyle = FormBorderStyle.None,
        .BackColor = Color.White,
        .Size = New Size(500, 395),
        .MinimumSize = New Size(500, 395),
        .MaximumSize = New Size(500, 395),
        .RightToLeft = RightToLeft.Yes,
        .RightToLeftLayout = True,
        .ShowInTaskbar = False,
        .TopMost = True,
        .KeyPreview = True
    }

        ' ألوان احترافية هادئة
        Dim titleColor As Color = Color.FromArgb(35, 45, 65)
        Dim labelColor As Color = Color.FromArgb(95, 105, 120)
        Dim borderColor As Color = Color.FromArgb(205, 210, 218)
        Dim lineColor As Color = Color.FromArgb(232, 235, 240)
        Dim successColor As Color = Color.FromArgb(0, 145, 85)
        Dim errorColor As Color = Color.FromArgb(190, 55, 55)

        Dim phone As String = GetGridCellText(row, "PhoneNumber")
        Dim templateName As String = GetGridCellText(row, "TemplateName")
        Dim messageBody As String = GetGridCellText(row, "MessageBody")
        Dim sendChannel As String = GetGridCellText(row, "SendChannel")
        Dim messageStatus As String = GetGridCellText(row, "MessageStatus")
        Dim sentAt As String = GetGridCellDisplayText(row, "SentAt")
        Dim deliveredAt As String = GetGridCellDisplayText(row, "DeliveredAt")
        Dim readAt As String = GetGridCellDisplayText(row, "ReadAt")
        Dim appReadAt As String = GetGridCellDisplayText(row, "AppReadAt")
        Dim failedReason As String = GetGridCellText(row, "FailedReason")

        ' تحويل أنواع الرسائل إلى عرض أوضح
        Dim channelText As String = sendChannel
        If sendChannel.Equals("AppNotification", StringComparison.OrdinalIgnoreCase) Then
            channelText = "إشعار"
        ElseIf sendChannel.Equals("WhatsApp", StringComparison.OrdinalIgnoreCase) _
           OrElse sendChannel.Equals("WhatsApp Web", StringComparison.OrdinalIgnoreCase) _
           OrElse sendChannel.Equals("WhatsApp Cloud", StringComparison.OrdinalIgnoreCase) Then
            channelText = "WhatsApp"
        ElseIf sendChannel.Equals("SMS", StringComparison.OrdinalIgnoreCase) Then
            channelText = "SMS"
        End If

        ' تحويل حالة الرسالة
        Dim statusText As String = messageStatus
        ' Only the status row is coloured by result; the other values use the title colour.
        Dim statusColor As Color = titleColor

        If messageStatus.Equals("accepted", StringComparison.OrdinalIgnoreCase) Then
            statusText = "تم الإرسال"
            statusColor = successColor
        ElseIf messageStatus.Equals("failed", StringComparison.OrdinalIgnoreCase) Then
            statusText = "فشل الإرسال"
            statusColor = errorColor
        End If

        If templateName.Equals("SMS", StringComparison.OrdinalIgnoreCase) Then
            templateName = "رسالة SMS"
        End If

        If String.IsNullOrWhiteSpace(templateName) Then templateName = "—"
        If String.IsNullOrWhiteSpace(messageBody) Then messageBody = "—"
        If String.IsNullOrWhiteSpace(sentAt) Then sentAt = "—"
        If String.IsNullOrWhiteSpace(deliveredAt) Then deliveredAt = "—"

        ' The notification read time from the server is preferred, rows without one fall back to
        ' the ReadAt column, and a dash is shown when both are empty.
        Dim receiverReadAt As String = appReadAt

        If String.IsNullOrWhiteSpace(receiverReadAt) Then receiverReadAt = readAt
        If String.IsNullOrWhiteSpace(receiverReadAt) Then receiverReadAt = "—"
        If String.IsNullOrWhiteSpace(failedReason) Then failedReason = "—"

        Dim pnl As New Panel() With {
        .Dock = DockStyle.Fill,
        .BackColor = Color.White,
        .Padding = New Padding(18)
    }

        AddHandler pnl.Paint, Sub(sender, ev)

                              End Sub

        dlg.Controls.Add(pnl)

        ' Each detail row takes 38 pixels from y = 16, so after seven rows y is 282. The body
        ' block then spans up to 72 pixels and y moves on by 78 to 360, where the failure row sits
        ' with its divider at 392, just inside the 395-pixel height.
        Dim y As Integer = 16

        AddProfessionalDetailRow(pnl, "النوع", channelText, y, titleColor, labelColor, lineColor)
        y += 38

        AddProfessionalDetailRow(pnl, "الجوال", FormatPhoneForDisplay(phone), y, titleColor, labelColor, lineColor)
        y += 38

        AddProfessionalDetailRow(pnl, "العنوان", templateName, y, titleColor, labelColor, lineColor)
        y += 38

        AddProfessionalDetailRow(pnl, "الحالة", statusText, y, statusColor, labelColor, lineColor)
        y += 38

        AddProfessionalDetailRow(pnl, "وقت الإرسال", sentAt, y, titleColor, labelColor, lineColor)
        y += 38

        AddProfessionalDetailRow(pnl, "وقت التسليم", deliveredAt, y, titleColor, labelColor, lineColor)
        y += 38

        AddProfessionalDetailRow(pnl, "وقت الاطلاع", receiverReadAt, y, titleColor, labelColor, lineColor)
        y += 38

        Dim lblBodyCaption As New Label() With {
        .Text = "نص الرسالة",
        .Font = New Font("Cairo", 8.2!, FontStyle.Bold),
        .ForeColor = labelColor,
        .TextAlign = ContentAlignment.TopLeft,
        .RightToLeft = RightToLeft.Yes
    }
        lblBodyCaption.SetBounds(380, y + 3, 82, 24)

        Dim lblBodyColon As New Label() With {
        .Text = ":",
        .Font = New Font("Cairo", 9.0!, FontStyle.Bold),
        .ForeColor = labelColor,
        .TextAlign = ContentAlignment.TopCenter
    }
        lblBodyColon.SetBounds(355, y + 2, 18, 24)

        Dim lblBodyValue As New Label() With {
        .Text = messageBody,
        .Font = New Font("Cairo", 8.5!, FontStyle.Regular),
        .ForeColor = titleColor,
        .AutoSize = False,
        .TextAlign = ContentAlignment.TopRight,
        .RightToLeft = RightToLeft.No,
        .AutoEllipsis = False,
        .Padding = New Padding(0, 0, 0, 0)
    }

        ' The body label is not auto-sized and has no ellipsis, so text longer than its 228 × 72
        ' box is clipped rather than growing the dialog.
        lblBodyValue.SetBounds(120, y + 2, 228, 72)

        pnl.Controls.Add(lblBodyCaption)
        pnl.Controls.Add(lblBodyColon)
        pnl.Controls.Add(lblBodyValue)

        y += 78

        ' The failure reason appears only for failed messages that have one; the dash substitution
        ' above is what the <> "—" test detects.
        If messageStatus.Equals("failed", StringComparison.OrdinalIgnoreCase) _
       AndAlso failedReason <> "—" Then
            AddProfessionalDetailRow(pnl, "سبب الفشل", failedReason, y, errorColor, labelColor, lineColor)
        End If

        AddHandler dlg.Shown, Sub(sender, ev)

                              End Sub

        AddHandler dlg.Resize, Sub(sender, ev)

                               End Sub

        AddCloseOnClick(dlg, dlg)

        ' KeyPreview is set on the dialog, so Escape closes it even when a child control has
        ' focus.
        AddHandler dlg.KeyDown, Sub(sender, ev)
                                    If ev.KeyCode = Keys.Escape Then
                                        dlg.Close()
                                    End If
                                End Sub

        dlg.ShowDialog(Me)
        ' ShowDialog blocks until the dialog closes, and a form shown modally is not disposed when
        ' closed, so it is disposed here.
        dlg.Dispose()

    End Sub

    ''' <summary>
    ''' Adds a caption, colon and value label at row y, plus a 1-pixel divider 32 pixels below.
    ''' Positions are fixed for the 500-pixel-wide right-to-left dialog: caption at x 380, colon at
    ''' 355, value from 120 to 348, divider from 18 to 462. The value label uses an ellipsis, so
    ''' long text is cut short instead of running into the colon.
    ''' </summary>
    Private Sub AddProfessionalDetailRow(ByVal parent As Control,
                                     ByVal caption As String,
                                     ByVal valueText As String,
                                     ByVal y As Integer,
                                     ByVal valueColor As Color,
                                     ByVal captionColor As Color,
                                     ByVal lineColor As Color)

        Dim lblCaption As New Label() With {
        .Text = caption,
        .Font = New Font("Cairo", 8.2!, FontStyle.Bold),
        .ForeColor = captionColor,
        .TextAlign = ContentAlignment.MiddleLeft,
        .RightToLeft = RightToLeft.Yes
    }
        lblCaption.SetBounds(380, y, 82, 28)

        Dim lblColon As New Label() With {
        .Text = ":",
        .Font = New Font("Cairo", 9.0!, FontStyle.Bold),
        .ForeColor = captionColor,
        .TextAlign = ContentAlignment.MiddleCenter
    }
        lblColon.SetBounds(355, y, 18, 28)

        Dim lblValue As New Label() With {
        .Text = valueText,
        .Font = New Font("Cairo", 8.8!, FontStyle.Regular),
        .ForeColor = valueColor,
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.No,
        .AutoEllipsis = True
    }
        lblValue.SetBounds(120, y, 228, 28)

        parent.Controls.Add(lblCaption)
        parent.Controls.Add(lblColon)
        parent.Controls.Add(lblValue)

        Dim pnlLine As New Panel() With {
        .BackColor = lineColor
    }
        pnlLine.SetBounds(18, y + 32, 444, 1)
        parent.Controls.Add(pnlLine)

    End Sub
    ''' <summary>
    ''' Builds a closed rounded-rectangle outline from four quarter arcs of diameter 2 × radius,
    ''' going clockwise from the top-left corner; GraphicsPath joins consecutive arcs with straight
    ''' lines. A radius of 0 or less gives a plain rectangle, and the caller owns and disposes the
    ''' returned path.
    ''' </summary>
    Private Shared Function CreateRoundedRectanglePath(ByVal rect As Rectangle, ByVal radius As Integer) As Drawing2D.GraphicsPath
        Dim path As New Drawing2D.GraphicsPath()
        Dim d As Integer = radius * 2

        If d <= 0 Then
            path.AddRectangle(rect)
            Return path
        End If

        Dim arcRect As New Rectangle(rect.X, rect.Y, d, d)
        path.AddArc(arcRect, 180, 90)

        ' One arcRect is moved corner by corner: for rect (0,0,100,50) and radius 10, the 20 × 20
        ' arcs sit at (0,0), (80,0), (80,30) and (0,30).
        arcRect.X = rect.Right - d
        path.AddArc(arcRect, 270, 90)

        arcRect.Y = rect.Bottom - d
        path.AddArc(arcRect, 0, 90)

        arcRect.X = rect.Left
        path.AddArc(arcRect, 90, 90)

        path.CloseFigure()
        Return path
    End Function

#End Region


End Class
