' UI logic for a unified message-sending control: it keeps the grid, labels and summary in step
' with the selected-students list and handles step navigation and cancel. It decides between a
' WhatsApp Web route and an official-template route. The Web route talks to a local HTTP device
' service, and the template route goes through a cloud send service. Provider mode comes from an
' activation scope, a settings row and live device discovery, in that order. The mode then drives
' template locking and how each send result is built and explained.
Imports System.Data.SqlClient

Partial Public Class UC_SendUnifiedMessage
    Inherits UserControl

    ''' <summary>
    ''' Rebuilds the grid from scratch on each call, so callers can change selectedStudents freely
    ''' and then call this once. Rows are sorted by name for display only, and the list itself keeps
    ''' its own order.
    ''' </summary>
    Private Sub RefreshSelectedStudentsGrid()
        If dgvSelected Is Nothing Then Return

        dgvSelected.Rows.Clear()

        For Each student In selectedStudents.OrderBy(Function(x) x.StudentName)
            dgvSelected.Rows.Add(
                student.ServerStudentId,
                student.StudentName,
                student.MobileNumber
            )
        Next

        ' The same count text feeds both the full label and the compact badge, so the two never
        ' disagree.
        Dim textValue As String = selectedStudents.Count.ToString() & " طالب"

        If lblSelectedCount IsNot Nothing Then
            lblSelectedCount.Text = "عدد الطلاب المختارين: " & textValue
        End If

        If lblSelectedBadge IsNot Nothing Then
            lblSelectedBadge.Text = textValue
        End If
        UpdateSummaryCardValues()
    End Sub

    ''' <summary>
    ''' Any failure reading the cell, such as a column name the grid lacks, is swallowed and gives
    ''' an empty string, the same result as a null cell value.
    ''' </summary>
    Private Function GetRowString(row As DataGridViewRow, columnName As String) As String
        Try
            If row.Cells(columnName).Value Is Nothing Then Return ""
            Return row.Cells(columnName).Value.ToString()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 for an empty, missing or non-numeric cell, because TryParse leaves value at 0 on
    ''' failure.
    ''' </summary>
    Private Function GetRowInt(row As DataGridViewRow, columnName As String) As Integer
        Dim value As Integer = 0
        Integer.TryParse(GetRowString(row, columnName), value)
        Return value
    End Function

    ''' <summary>
    ''' Distinct removes duplicate server ids, so a student added twice is still counted and sent
    ''' once by callers that use this list.
    ''' </summary>
    Private Function GetSelectedStudentIds() As List(Of Integer)
        Return selectedStudents.
            Select(Function(s) s.ServerStudentId).
            Distinct().
            ToList()
    End Function

    ''' <summary>
    ''' Strips spaces and dashes, then turns a 12-digit international form into a local one; e.g.
    ''' "966512345678" has Substring(3) = "512345678", giving "0512345678". Any other shape is
    ''' returned cleaned but unchanged.
    ''' </summary>
    Private Function FormatMobileForDisplay(mobile As String) As String
        If mobile Is Nothing Then Return ""
        mobile = mobile.Trim().Replace(" ", "").Replace("-", "")
        If mobile.StartsWith("9665") AndAlso mobile.Length = 12 Then
            Return "0" & mobile.Substring(3)
        End If
        Return mobile
    End Function

    Private Sub btnNext_Click(sender As Object, e As EventArgs)
        ' Step 2 needs at least one recipient, so the wizard stays on step 1 and shows a warning
        ' when the list is empty.
        If selectedStudents.Count = 0 Then
            AppMsg.Warning("يرجى اختيار طالب واحد على الأقل قبل الانتقال لإعداد الرسالة.")
            Return
        End If

        ' The step number must be set before the rebuild calls, because header, content and footer
        ' are all built for currentStep.
        currentStep = 2
        BuildHeader()
        BuildStepContent()
        BuildFooter()
        ArrangeLayout()
        UpdateSummaryCard()
    End Sub

    Private Sub btnPrevious_Click(sender As Object, e As EventArgs)
        ' In attendance flows, going back returns to the attendance review rather than to the
        ' student-selection step.
        If attendanceReviewBackAction IsNot Nothing OrElse attendanceNotificationMode Then
            RequestAttendanceReview()
            Return
        End If

        currentStep = 1
        BuildHeader()
        BuildStepContent()
        BuildFooter()
        ArrangeLayout()
        ' Reapplies the student filter after step 1 is rebuilt, so the candidate list matches the
        ' current filter state.
        ApplyStudentsFilter()
    End Sub

    Public Sub HandleStandardBackButton()
        ' The hosting screen's back button follows the same rules as Previous: attendance flows go
        ' to review, step 2 goes to step 1, and step 1 asks the host to leave the control.
        If attendanceReviewBackAction IsNot Nothing OrElse attendanceNotificationMode Then
            RequestAttendanceReview()
            Return
        End If

        If currentStep = 2 Then
            btnPrevious_Click(Nothing, EventArgs.Empty)
        Else
            RaiseEvent BackRequested(Me, EventArgs.Empty)
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs)
        If attendanceNotificationMode Then
            ' In attendance mode, cancelling on step 2 with no students left closes the whole
            ' attendance workflow; in every other attendance case it returns to review.
            If currentStep = 2 AndAlso selectedStudents.Count = 0 Then
                RaiseEvent AttendanceWorkflowClosed(Me, EventArgs.Empty)
            Else
                RequestAttendanceReview()
            End If
            Return
        End If

        RaiseEvent BackRequested(Me, EventArgs.Empty)
    End Sub

    Private Function GetActiveWhatsAppProviderMode() As String
        ' An activation scope forces WEB before the database is read, so a scoped install ignores
        ' the settings row.
        If GetComplexWhatsAppScope() <> "" Then Return "WEB"

        Try
            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()
                Dim sql As String = "SELECT SettingValue FROM SystemSettings WHERE SettingName = @SettingName"
                Using cmd As New SqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@SettingName", "WhatsAppActiveProvider")
                    Dim rawValue = cmd.ExecuteScalar()
                    ' Only the exact values WEB or META, compared after trim and uppercase, are
                    ' accepted; any other stored value, a missing row or a database error falls
                    ' through to the checks below.
                    If rawValue IsNot Nothing AndAlso Not rawValue Is DBNull.Value Then
                        Dim mode = rawValue.ToString().Trim().ToUpperInvariant()
                        If mode = "WEB" OrElse mode = "META" Then Return mode
                    End If
                End Using
            End Using
        Catch
        End Try

        If GetComplexWhatsAppScope() <> "" Then Return "WEB"
        ' With no valid setting, a live connected Web device selects WEB; otherwise the result
        ' defaults to META.
        If GetConnectedWhatsAppWebDeviceId() > 0 Then Return "WEB"
        Return "META"
    End Function

    Private Function GetExpectedAttendanceMetaTemplateName() As String
        If Not attendanceNotificationMode Then Return ""

        ' Maps the two Arabic attendance types to the template names student_absence and
        ' student_late; any other type, or non-attendance mode, gives an empty name.
        Select Case attendanceNotificationType.Trim()
            Case "غائب"
                Return "student_absence"
            Case "متأخر"
                Return "student_late"
            Case Else
                Return ""
        End Select
    End Function

    Private Sub ApplyMetaTemplateEditingRules()
        If txtTitle Is Nothing OrElse txtBody Is Nothing Then Return

        Dim providerMode = GetActiveWhatsAppProviderMode()
        Dim whatsAppSelected = chkWhatsApp IsNot Nothing AndAlso chkWhatsApp.Checked
        Dim selectedTemplate As TemplateComboItem = Nothing
        If cmbTemplate IsNot Nothing Then
            selectedTemplate = TryCast(cmbTemplate.SelectedItem, TemplateComboItem)
        End If
        ' Locking needs all three conditions: META mode, the WhatsApp option checked and an
        ' official template selected. Unchecking WhatsApp or switching templates unlocks the
        ' fields again.
        Dim shouldLockOfficialMetaTemplate =
            providerMode = "META" AndAlso whatsAppSelected AndAlso IsOfficialMetaTemplate(selectedTemplate)

        If shouldLockOfficialMetaTemplate Then
            ' While locked, the boxes show the template's stored title and body exactly, so the
            ' text sent matches the approved template.
            txtTitle.Text = If(selectedTemplate.DisplayName, "")
            txtBody.Text = If(selectedTemplate.MessageBody, "")
            txtTitle.ReadOnly = True
            txtBody.ReadOnly = True
            txtTitle.ForeColor = Color.FromArgb(198, 40, 40)
            txtBody.ForeColor = Color.FromArgb(198, 40, 40)

            If btnSaveTemplate IsNot Nothing Then
                btnSaveTemplate.Enabled = False
            End If
        Else
            ' Unlocking only restores editability and colour; the locked template text stays in
            ' the boxes until the user or another routine changes it.
            txtTitle.ReadOnly = False
            txtBody.ReadOnly = False
            txtTitle.ForeColor = Color.Black
            txtBody.ForeColor = Color.Black

            If btnSaveTemplate IsNot Nothing Then
                btnSaveTemplate.Enabled = True
            End If
        End If
    End Sub

    Private Sub ApplySendingMethodsAvailability()
        If chkApp IsNot Nothing Then
            chkApp.Enabled = True
            chkApp.ForeColor = Navy
        End If

        If chkWhatsApp IsNot Nothing Then
            chkWhatsApp.Enabled = True
            chkWhatsApp.ForeColor = Navy
        End If

        ' The separate cloud checkbox is always unchecked, disabled and hidden here, so it can
        ' never be a chosen sending method from this path.
        If chkWhatsAppCloud IsNot Nothing Then
            chkWhatsAppCloud.Checked = False
            chkWhatsAppCloud.Enabled = False
            chkWhatsAppCloud.Visible = False
            chkWhatsAppCloud.ForeColor = Color.Gray
        End If

        If chkSms IsNot Nothing Then
            ' SMS is offered only when an active SMS provider exists; when none exists the box is
            ' also unchecked so a stale choice is not sent.
            Dim smsReady = HasActiveSmsProvider()
            chkSms.Enabled = smsReady
            If smsReady Then
                chkSms.ForeColor = Navy
            Else
                chkSms.Checked = False
                chkSms.ForeColor = Color.Gray
            End If
        End If

        ' Runs after availability changes, because locking depends on whether WhatsApp is still
        ' checked.
        ApplyMetaTemplateEditingRules()
        StyleSendingMethodChecks()
        UpdateSummaryCardValues()
    End Sub

    Private Sub SendingMethod_CheckedChanged(sender As Object, e As EventArgs)
        ApplyMetaTemplateEditingRules()
        StyleSendingMethodChecks()
        UpdateSummaryCardValues()
    End Sub

    Private Sub StyleSendingMethodChecks()
        If chkApp IsNot Nothing Then StyleOptionCheck(chkApp)
        If chkWhatsApp IsNot Nothing Then StyleOptionCheck(chkWhatsApp)
        If chkSms IsNot Nothing Then StyleOptionCheck(chkSms)
    End Sub

    Private Function GetSelectedOfficialWhatsAppTemplate() As TemplateComboItem
        If cmbTemplate Is Nothing Then Return Nothing

        Dim item = TryCast(cmbTemplate.SelectedItem, TemplateComboItem)
        ' A template counts as official only if it is approved, has a name, and that name does not
        ' start with "TPL_" (any case); otherwise Nothing is returned.
        If item Is Nothing OrElse Not item.IsApproved OrElse String.IsNullOrWhiteSpace(item.TemplateName) OrElse item.TemplateName.StartsWith("TPL_", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        Return item
    End Function

    Private Function BuildWhatsAppCloudBodyParameters(templateBody As String, student As SelectedStudentInfo) As List(Of String)
        Dim parameters As New List(Of String)
        If String.IsNullOrWhiteSpace(templateBody) OrElse student Is Nothing Then Return parameters

        ' Collects each brace token in order of appearance; the resulting list order is the order
        ' the template's parameters are sent in.
        Dim matches = System.Text.RegularExpressions.Regex.Matches(templateBody, "\{[^\{\}]+\}")
        For Each match As System.Text.RegularExpressions.Match In matches
            Dim token = match.Value
            ' Positional tokens such as {1} are skipped, so a body like "Hello {Name}, ref {1}"
            ' yields one parameter, taken from {Name}.
            If System.Text.RegularExpressions.Regex.IsMatch(token, "^\{\d+\}$") Then Continue For

            ' Each token is resolved on its own with the same variable rules as the message text,
            ' attendance or general, so each parameter holds just that token's value.
            Dim value = If(attendanceNotificationMode,
                           ReplaceAttendanceVariables(token, student),
                           ApplyMessageVariables(token, student))
            parameters.Add(If(value, ""))
        Next

        Return parameters
    End Function

    Private Function SendWhatsAppViaZenletra7Cloud(mobile As String, template As TemplateComboItem, student As SelectedStudentInfo) As WhatsAppApiSendResult
        Dim result As New WhatsAppApiSendResult()
        ' Without a template there is nothing to send, so a failure result is returned with only
        ' FailureReason set.
        If template Is Nothing Then
            result.FailureReason = "اختر قالب واتساب رسميًا معتمدًا من Meta قبل الإرسال."
            Return result
        End If

        Dim languageCode = If(template.LanguageCode, "").Trim()
        ' A blank language code defaults to "ar".
        If languageCode = "" Then languageCode = "ar"

        Dim sendResult As Zenletra7WhatsAppSendResult = Zenletra7WhatsAppService.SendTemplate(
            mobile,
            template.TemplateName,
            languageCode,
            BuildWhatsAppCloudBodyParameters(template.MessageBody, student))

        result.Success = sendResult.Success
        result.MessageID = If(sendResult.MessageId, "")
        result.ResponseText = If(sendResult.ResponseText, "")
        ' Null fields from the service become empty strings, and a failed send with no message
        ' gets a fixed fallback reason, so FailureReason is never blank on failure.
        If Not sendResult.Success Then
            result.FailureReason = If(sendResult.Message, "")
            If result.FailureReason.Trim() = "" Then
                result.FailureReason = "تعذر إرسال رسالة واتساب الرسمية عبر خادم DRAVOVO."
            End If
        End If
        Return result
    End Function

    Private Function GetComplexWhatsAppScope() As String
        Try
            ' Reads the per-user activation file first. The first PlatformActivationSchoolCode
            ' line decides the result: its value is returned uppercased if it starts with CMP, or
            ' "" otherwise, and the database is not consulted in either case.
            Dim activationFile = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DRAVOVO", "activation.settings")
            If IO.File.Exists(activationFile) Then
                For Each line In IO.File.ReadAllLines(activationFile, System.Text.Encoding.UTF8)
                    Dim item = line.Trim()
                    If item.StartsWith("PlatformActivationSchoolCode=", StringComparison.OrdinalIgnoreCase) Then
                        Dim code = item.Substring(item.IndexOf("="c) + 1).Trim().ToUpperInvariant()
                        If code.StartsWith("CMP", StringComparison.OrdinalIgnoreCase) Then Return code
                        Return ""
                    End If
                Next
            End If
        Catch
        End Try

        Try
            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()
                ' Reached only when the file is absent, unreadable or has no matching line; the
                ' same key is then looked up in SystemSettings with the same CMP rule.
                Using cmd As New SqlCommand("SELECT TOP 1 SettingValue FROM dbo.SystemSettings WHERE SettingName=@Key", conn)
                    cmd.Parameters.AddWithValue("@Key", "PlatformActivationSchoolCode")
                    Dim raw = cmd.ExecuteScalar()
                    Dim code As String = If(raw Is Nothing OrElse raw Is DBNull.Value, "", Convert.ToString(raw)).Trim().ToUpperInvariant()
                    If code.StartsWith("CMP", StringComparison.OrdinalIgnoreCase) Then Return code
                End Using
            End Using
        Catch
        End Try

        ' When neither source gives a CMP code but the active database name has the fixed school
        ' prefix, "CMP_UNRESOLVED" is returned so callers still treat the install as scoped.
        If If(ModuleConnection.ActiveSchoolDatabase, "").Trim().StartsWith("DRAVOVO_SCHOOL_", StringComparison.OrdinalIgnoreCase) Then
            Return "CMP_UNRESOLVED"
        End If

        Return ""
    End Function

    Private Function GetConnectedWhatsAppWebDeviceId() As Integer
        Try
            Dim request = DirectCast(System.Net.WebRequest.Create("http://127.0.0.1:7078/api/devices"), System.Net.HttpWebRequest)
            request.Method = "GET"
            request.Accept = "application/json"
            ' Short timeouts keep provider detection from stalling the UI when the local service
            ' is not running; any failure gives 0.
            request.Timeout = 2500
            request.ReadWriteTimeout = 2500

            Using response = DirectCast(request.GetResponse(), System.Net.HttpWebResponse)
                Using reader As New System.IO.StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8)
                    Dim body = reader.ReadToEnd()
                    ' Splits the response into brace-delimited objects without parsing JSON, so
                    ' only objects with no nested braces are examined.
                    Dim matches = System.Text.RegularExpressions.Regex.Matches(body, "\{[^{}]*\}", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Dim scope = GetComplexWhatsAppScope()
                    ' With a scope such as "CMP001", only devices named exactly "CMP:CMP001" (any
                    ' case) qualify; without a scope, every device is considered.
                    Dim expectedName = "CMP:" & scope

                    For Each match As System.Text.RegularExpressions.Match In matches
                        Dim item = match.Value
                        If scope <> "" Then
                            Dim nameMatch = System.Text.RegularExpressions.Regex.Match(item, """name""\s*:\s*""([^""\r\n]*)""", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                            If Not nameMatch.Success OrElse Not String.Equals(nameMatch.Groups(1).Value.Trim(), expectedName, StringComparison.OrdinalIgnoreCase) Then Continue For
                        End If
                        Dim phoneMatch = System.Text.RegularExpressions.Regex.Match(item, """phone""\s*:\s*""([^""\r\n]*)""", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                        ' Keeps only the digits of the phone, so separators do not affect the
                        ' comparison below.
                        Dim phone = If(phoneMatch.Success, System.Text.RegularExpressions.Regex.Replace(phoneMatch.Groups(1).Value, "\D", ""), "")
                        ' Devices whose digits equal one of these three fixed numbers are skipped
                        ' even if connected.
                        If phone = "0500000000" OrElse phone = "966500000000" OrElse phone = "500000000" Then Continue For
                        ' The first device marked connected that has a positive numeric id wins;
                        ' later devices are not checked.
                        If System.Text.RegularExpressions.Regex.IsMatch(item, """connected""\s*:\s*true", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                            Dim idMatch = System.Text.RegularExpressions.Regex.Match(item, """id""\s*:\s*(\d+)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                            Dim id As Integer = 0
                            If idMatch.Success AndAlso Integer.TryParse(idMatch.Groups(1).Value, id) AndAlso id > 0 Then
                                Return id
                            End If
                        End If
                    Next
                End Using
            End Using
        Catch
            Return 0
        End Try
        Return 0
    End Function

    Private Function ExtractWhatsAppWebMessageId(responseText As String) As String
        ' Pulls messageId from the JSON text by pattern; a blank input, no match or a regex error
        ' gives "".
        If String.IsNullOrWhiteSpace(responseText) Then Return ""

        Try
            Dim match = System.Text.RegularExpressions.Regex.Match(
                responseText,
                """messageId""\s*:\s*""([^""]+)""",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If match.Success Then Return match.Groups(1).Value
        Catch
        End Try

        Return ""
    End Function

    Private Function GetFriendlyWhatsAppWebFailure(details As String) As String
        Dim text = If(details, "").ToLowerInvariant()
        ' The "not connected" checks must come before the generic "connect" test below, because
        ' that text also contains "connect" and would get the wrong message.
        If text.Contains("not connected") OrElse text.Contains("device is not connected") Then
            Return "جهاز واتساب ويب غير متصل." & vbCrLf &
                   "افتح إدارة ربط واتساب وتأكد أن الحالة متصل."
        End If
        If text.Contains("phone number is required") Then
            Return "رقم جوال ولي الأمر غير صالح للإرسال عبر واتساب."
        End If
        If text.Contains("message is required") Then
            Return "نص رسالة واتساب فارغ."
        End If
        ' Connection-level words from network exceptions map to a message asking the user to start
        ' the local WhatsApp service.
        If text.Contains("connect") OrElse text.Contains("refused") OrElse text.Contains("name resolution") OrElse text.Contains("timed out") Then
            Return "خدمة واتساب ويب غير مشغلة على هذا الجهاز." & vbCrLf &
                   "شغّل خدمة DRAVOVO WhatsApp ثم أعد الإرسال."
        End If
        Return "تعذر إرسال الرسالة عبر واتساب ويب." & vbCrLf &
               "تحقق من اتصال الجهاز ثم أعد المحاولة."
    End Function

    Private Function SendWhatsAppViaWeb(deviceId As Integer, mobile As String, messageBody As String) As WhatsAppApiSendResult
        Dim sendResult As New WhatsAppApiSendResult()
        ' Inputs are validated before any network call, and each failure carries the same message
        ' the service-side text would map to.
        If deviceId <= 0 Then
            sendResult.FailureReason = "لا يوجد جهاز واتساب ويب متصل."
            Return sendResult
        End If
        If String.IsNullOrWhiteSpace(mobile) Then
            sendResult.FailureReason = "رقم جوال ولي الأمر غير صالح للإرسال عبر واتساب."
            Return sendResult
        End If
        If String.IsNullOrWhiteSpace(messageBody) Then
            sendResult.FailureReason = "نص رسالة واتساب فارغ."
            Return sendResult
        End If

        ' The JSON is built by hand; phone and message go through EscapeSmsJson so quotes and
        ' control characters do not break the payload.
        Dim body = "{""deviceId"":" & deviceId.ToString() & ",""phone"":""" & EscapeSmsJson(mobile) & """,""message"":""" & EscapeSmsJson(messageBody) & """}"
        Dim bytes = System.Text.Encoding.UTF8.GetBytes(body)

        Dim request = DirectCast(System.Net.WebRequest.Create("http://127.0.0.1:7078/api/send"), System.Net.HttpWebRequest)
        request.Method = "POST"
        request.Accept = "application/json"
        request.ContentType = "application/json; charset=utf-8"
        ' Sending gets a much longer timeout than device discovery, since delivery through the
        ' device can take time.
        request.Timeout = 30000
        request.ReadWriteTimeout = 30000
        request.ContentLength = bytes.Length

        Try
            Using stream = request.GetRequestStream()
                stream.Write(bytes, 0, bytes.Length)
            End Using
            Using response = DirectCast(request.GetResponse(), System.Net.HttpWebResponse)
                Using reader As New System.IO.StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8)
                    sendResult.ResponseText = reader.ReadToEnd()
                End Using
                ' A 2xx status alone is not enough: the body must also contain "success":true
                ' written with no space, otherwise the send is treated as failed.
                sendResult.Success = CInt(response.StatusCode) >= 200 AndAlso CInt(response.StatusCode) < 300 AndAlso
                                     sendResult.ResponseText.IndexOf("""success"":true", StringComparison.OrdinalIgnoreCase) >= 0
                sendResult.MessageID = ExtractWhatsAppWebMessageId(sendResult.ResponseText)
                If Not sendResult.Success Then
                    sendResult.FailureReason = GetFriendlyWhatsAppWebFailure(sendResult.ResponseText)
                End If
            End Using
        Catch ex As System.Net.WebException
            ' For HTTP error statuses, the service's response body replaces the exception message
            ' when it is non-empty, so the friendly mapping sees the service's own error text.
            Dim responseText = ex.Message
            Try
                If ex.Response IsNot Nothing Then
                    Using responseStream = ex.Response
                        Using reader As New System.IO.StreamReader(responseStream.GetResponseStream(), System.Text.Encoding.UTF8)
                            Dim body2 = reader.ReadToEnd()
                            If body2.Trim() <> "" Then responseText = body2
                        End Using
                    End Using
                End If
            Catch
            End Try
            sendResult.Success = False
            sendResult.ResponseText = responseText
            sendResult.FailureReason = GetFriendlyWhatsAppWebFailure(responseText)
        Catch ex As Exception
            ' Any other exception, such as a socket or stream error, is reported the same way,
            ' with its message used for both the response text and the mapping.
            sendResult.Success = False
            sendResult.ResponseText = ex.Message
            sendResult.FailureReason = GetFriendlyWhatsAppWebFailure(ex.Message)
        End Try

        Return sendResult
    End Function


    ''' <summary>
    ''' Returns a 12-digit 9665… number or ""; e.g. "+966 51-234-5678" cleans to "966512345678", and
    ''' "0512345678" or "512345678" become the same value.
    ''' </summary>
    Private Function NormalizeWhatsAppMobile(mobile As String) As String
        If String.IsNullOrWhiteSpace(mobile) Then Return ""

        Dim clean = mobile.Trim()
        clean = clean.Replace("+", "").
                      Replace(" ", "").
                      Replace("-", "").
                      Replace("(", "").
                      Replace(")", "")

        ' Dropping the leading "00" turns "00966512345678" into "966512345678" before the length
        ' checks.
        If clean.StartsWith("00966") Then
            clean = clean.Substring(2)
        End If

        If clean.StartsWith("05") AndAlso clean.Length = 10 Then
            clean = "966" & clean.Substring(1)
        ElseIf clean.StartsWith("5") AndAlso clean.Length = 9 Then
            clean = "966" & clean
        End If

        ' Any other length or prefix after cleaning, such as a landline or a foreign number, gives
        ' "" so callers can reject the recipient.
        If clean.StartsWith("9665") AndAlso clean.Length = 12 Then
            Return clean
        End If

        Return ""
    End Function


End Class
