' Pulls a day's attendance punches from fingerprint terminals through the zkemkeeper SDK, saves
' and applies them, and can then clear the saved logs from the terminals.
' PullManualAttendanceLogsFromScreen checks the date and the device list and asks for
' confirmation. It then runs PullManualAttendanceLogsCore behind a wait screen, which reads each
' active device, saves the merged logs and decides whether absences may be finalized. Form-level
' state is shared across methods: attendancePullConnections maps device IDs to open SDK objects,
' attendancePullSuccessfulDeviceIds holds the devices read successfully, and
' attendancePullPendingLogs is counted per device. Grid helpers find a device's row by its
' DeviceID cell and write status and count cells, which the CellFormatting handler then colours by
' status text.
Imports System.Data.SqlClient

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Joins the six punch fields with pipes into one identity string. For example, device 3,
    ''' enroll " 105 ", verify 1, in/out 0 and work code 0 give "3|105|&lt;ticks&gt;|1|0|0". Ticks
    ''' keep the full timestamp precision, and a Nothing enroll number becomes an empty field. Two
    ''' punches share a key only when all six fields match.
    ''' </summary>
    Private Function BuildAttendanceDeviceLogKey(deviceId As Integer, enrollNumber As String, punchTime As DateTime, verifyMode As Integer, inOutMode As Integer, workCode As Integer) As String
        Return $"{deviceId.ToString()}|{If(enrollNumber, "").Trim()}|{punchTime.Ticks.ToString()}|{verifyMode.ToString()}|{inOutMode.ToString()}|{workCode.ToString()}"
    End Function

    ''' <summary>
    ''' Clears the attendance log on each selected device, tallies cleared and failed devices into
    ''' summary, and ends with a status-label message. Devices are handled one at a time on the
    ''' calling thread, with each device's grid row updated before and after its clear.
    ''' </summary>
    Private Sub ClearSavedAttendanceLogsFromDevices(selectedDevices As List(Of AttendancePullDevice), summary As AttendancePullSummary)
        If selectedDevices Is Nothing Then
            Return
        End If

        Dim failures As New List(Of String)()
        For Each deviceInfo In selectedDevices
            ' Devices that were not read successfully in this pull are skipped, so their logs are
            ' not erased before being read. Skipped devices count as neither cleared nor failed.
            If Not attendancePullSuccessfulDeviceIds.Contains(deviceInfo.DeviceID) Then
                Continue For
            End If

            ' A device that was read but no longer has an open connection counts as a clear
            ' failure, with a fixed message.
            If Not attendancePullConnections.ContainsKey(deviceInfo.DeviceID) Then
                summary.ClearFailedDevices += 1
                failures.Add($"{deviceInfo.DeviceName}: الاتصال بالجهاز غير متاح")
                Continue For
            End If

            Dim sdk = attendancePullConnections(deviceInfo.DeviceID)
            Dim errorText As String = ""
            Try
                SetAttendancePullDeviceRowStatus(deviceInfo.DeviceID, "جاري التفريغ...", GetAttendancePendingLogCountForDevice(deviceInfo.DeviceID))

                ' The device is disabled during the clear, and any error from disabling is
                ' ignored. The Finally block re-enables it whether the clear succeeds, is refused
                ' or throws.
                Try
                    sdk.EnableDevice(deviceInfo.MachineNumber, False)
                Catch
                End Try

                ' When ClearGLog returns False, the SDK's error text is used if it is not blank.
                ' Otherwise a fixed refusal message is used. The row keeps the device's
                ' pending-log count instead of 0.
                If sdk.ClearGLog(deviceInfo.MachineNumber) Then
                    Try
                        sdk.RefreshData(deviceInfo.MachineNumber)
                    Catch
                    End Try
                    summary.ClearedDevices += 1
                    SetAttendancePullDeviceRowStatus(deviceInfo.DeviceID, "تم التفريغ", 0)
                Else
                    errorText = GetFpSyncSdkError(sdk)
                    If errorText.Trim() = "" Then
                        errorText = "رفض الجهاز عملية التفريغ"
                    End If
                    summary.ClearFailedDevices += 1
                    failures.Add($"{deviceInfo.DeviceName}: {errorText}")
                    SetAttendancePullDeviceRowStatus(deviceInfo.DeviceID, "تعذر التفريغ", GetAttendancePendingLogCountForDevice(deviceInfo.DeviceID))
                End If
            Catch ex As Exception
                summary.ClearFailedDevices += 1
                failures.Add($"{deviceInfo.DeviceName}: {ex.Message}")
                SetAttendancePullDeviceRowStatus(deviceInfo.DeviceID, "تعذر التفريغ", GetAttendancePendingLogCountForDevice(deviceInfo.DeviceID))
            Finally
                Try
                    sdk.EnableDevice(deviceInfo.MachineNumber, True)
                Catch
                End Try
            End Try
            ' Pumps the message loop between devices so the grid repaints, because the whole loop
            ' runs on the UI thread.
            Application.DoEvents()
        Next

        ' The message is chosen only by ClearFailedDevices, so a run in which every device was
        ' skipped still shows the success text.
        summary.ClearFailureDetails = String.Join(vbCrLf, failures.ToArray())
        If summary.ClearFailedDevices = 0 Then
            lblAttendancePullStatus.Text = "تم تفريغ سجلات الحضور من الأجهزة بنجاح."
            lblAttendancePullStatus.ForeColor = Color.FromArgb(0, 130, 78)
        Else
            lblAttendancePullStatus.Text = "تم الحفظ، لكن تعذر تفريغ بعض الأجهزة. السجلات محفوظة ولن تتكرر في السيرفر."
            lblAttendancePullStatus.ForeColor = Color.FromArgb(205, 95, 0)
        End If
    End Sub

    ''' <summary>
    ''' Linear scan of attendancePullPendingLogs. Returns 0 when the device has no entries.
    ''' </summary>
    Private Function GetAttendancePendingLogCountForDevice(deviceId As Integer) As Integer
        Dim count As Integer = 0
        For Each itemValue In attendancePullPendingLogs
            If itemValue.DeviceID = deviceId Then
                count += 1
            End If
        Next
        Return count
    End Function

    ''' <summary>
    ''' Absences may be finalized only when every active device was read, the date is a working day,
    ''' the date is not in the future and, for today, the rule's absence cutoff has passed.
    ''' </summary>
    Private Function CanFinalizeAttendanceAbsences(attendanceDate As DateTime) As Boolean
        Dim allDevices As List(Of AttendancePullDevice) = GetActiveAttendancePullDevices()
        If allDevices.Count = 0 Then
            Return False
        End If

        ' The count check rejects extra or missing IDs quickly. The loop then confirms that each
        ' active device is in the successful set. For example, three active devices with three
        ' successful IDs, one of them an inactive device's ID, fail in the loop.
        If attendancePullSuccessfulDeviceIds.Count <> allDevices.Count Then
            Return False
        End If

        For Each deviceInfo In allDevices
            If Not attendancePullSuccessfulDeviceIds.Contains(deviceInfo.DeviceID) Then
                Return False
            End If
        Next

        Dim ruleItem As AttendanceShiftRule = GetAttendanceShiftRuleForDate(attendanceDate)
        If Not ruleItem.IsWorkingDay Then
            Return False
        End If

        If attendanceDate.Date > Date.Today Then
            Return False
        End If

        ' Example: for today, with a cutoff of 09:00 and a current time of 08:30, this returns
        ' False even when all devices were read.
        If attendanceDate.Date = Date.Today Then
            If DateTime.Now.TimeOfDay < ruleItem.AbsenceCutoffTime Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Every control is null-checked. When busyValue is False, the start button is left as it is
    ''' rather than re-enabled.
    ''' </summary>
    Private Sub SetAttendancePullUiBusy(busyValue As Boolean)
        If btnAttendancePullConnect IsNot Nothing Then btnAttendancePullConnect.Enabled = Not busyValue
        If btnAttendancePullStart IsNot Nothing AndAlso busyValue Then btnAttendancePullStart.Enabled = False
        If dtpAttendancePullDate IsNot Nothing Then dtpAttendancePullDate.Enabled = Not busyValue
        If dgvAttendancePullDevices IsNot Nothing Then dgvAttendancePullDevices.Enabled = Not busyValue
        Me.Cursor = If(busyValue, Cursors.WaitCursor, Cursors.Default)
    End Sub

    Private Sub UpdateAttendancePullDeviceSummary()
        If dgvAttendancePullDevices Is Nothing OrElse lblAttendancePullDeviceSummary Is Nothing Then Return

        Dim totalCount As Integer = dgvAttendancePullDevices.Rows.Count
        Dim selectedCount As Integer = 0
        Dim connectedCount As Integer = 0

        For Each row As DataGridViewRow In dgvAttendancePullDevices.Rows
            Dim checked As Boolean = False
            ' A missing or unparsable checkbox value leaves checked False. An unparsable DeviceID
            ' becomes 0 and counts as connected only if key 0 exists.
            If row.Cells("SelectedDevice").Value IsNot Nothing Then Boolean.TryParse(row.Cells("SelectedDevice").Value.ToString(), checked)
            If checked Then selectedCount += 1

            Dim deviceId As Integer = 0
            Integer.TryParse(Convert.ToString(row.Cells("DeviceID").Value), deviceId)
            If attendancePullConnections.ContainsKey(deviceId) Then
                connectedCount += 1
            End If
        Next

        lblAttendancePullDeviceSummary.Text = "الأجهزة: " & totalCount.ToString() & "   |   المحدد: " & selectedCount.ToString() & "   |   المتصل: " & connectedCount.ToString()
    End Sub

    ''' <summary>
    ''' Asks the device for status code 2. If that call returns False or throws, it falls back to
    ''' scanning users for fingerprints. It returns -1 only when sdk is Nothing or the fallback
    ''' fails.
    ''' </summary>
    Private Function CountAttendancePullDeviceUsers(sdk As zkemkeeper.CZKEM, machineNumber As Integer) As Integer
        If sdk Is Nothing Then Return -1

        Try
            Dim adminCount As Integer = 0
            If sdk.GetDeviceStatus(machineNumber, 2, adminCount) Then
                Return Math.Max(0, adminCount)
            End If
        Catch
        End Try

        Return CountAttendancePullFingerprintStudents(sdk, machineNumber)
    End Function

    ''' <summary>
    ''' Errors from the voice call are swallowed, so a device without the voice does not interrupt
    ''' the caller.
    ''' </summary>
    Private Sub PlayAttendancePullDeviceThankYou(sdk As zkemkeeper.CZKEM)
        If sdk Is Nothing Then Return
        Try
            sdk.PlayVoiceByIndex(0)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Asks for status code 6 and clamps negatives to 0. It returns -1, not 0, when the value
    ''' cannot be read, so callers can tell an unknown count from an empty log.
    ''' </summary>
    Private Function CountAttendancePullDeviceLogs(sdk As zkemkeeper.CZKEM, machineNumber As Integer) As Integer
        If sdk Is Nothing Then Return -1

        Try
            Dim recordCount As Integer = 0
            If sdk.GetDeviceStatus(machineNumber, 6, recordCount) Then
                Return Math.Max(0, recordCount)
            End If
        Catch
        End Try

        Return -1
    End Function

    ''' <summary>
    ''' Loads all user IDs and templates into the SDK before iterating users. If either load fails,
    ''' or anything throws, the result is -1.
    ''' </summary>
    Private Function CountAttendancePullFingerprintStudents(sdk As zkemkeeper.CZKEM, machineNumber As Integer) As Integer
        If sdk Is Nothing Then Return -1

        Try
            If Not sdk.ReadAllUserID(machineNumber) Then Return -1
            If Not sdk.ReadAllTemplate(machineNumber) Then Return -1

            Dim studentCount As Integer = 0
            Dim enrollNumber As String = ""
            Dim nameText As String = ""
            Dim fingerIndex As String = ""
            Dim privilege As Integer = 0
            Dim enabledFlag As Boolean = True

            While sdk.SSR_GetAllUserInfo(machineNumber, enrollNumber, nameText, fingerIndex, privilege, enabledFlag)
                Dim hasFingerprint As Boolean = False
                ' Only users with privilege 0 are checked. A user counts once if any finger index
                ' from 0 to 9 returns a successful call with a positive length and non-blank
                ' template text. The loop stops at the first such finger.
                If privilege = 0 Then
                    For template As Integer = 0 To 9
                        Dim readyFlag As Integer = 0
                        Dim templateData As String = ""
                        Dim dwLength As Integer = 0
                        Dim ok As Boolean = False
                        Try
                            ok = sdk.GetUserTmpExStr(machineNumber, enrollNumber, template, readyFlag, templateData, dwLength)
                        Catch
                            ok = False
                        End Try
                        If ok AndAlso dwLength > 0 AndAlso templateData.Trim() <> "" Then
                            hasFingerprint = True
                            Exit For
                        End If
                    Next
                End If
                If hasFingerprint Then
                    studentCount += 1
                End If

                ' The ByRef outputs are reset before the next call, so the next user's values do
                ' not start from the previous user's.
                enrollNumber = ""
                nameText = ""
                fingerIndex = ""
                privilege = 0
                enabledFlag = True
            End While

            Return studentCount
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Writes the count into the first row whose DeviceID matches, skipping the grid's new-row
    ''' placeholder. A negative count shows a failure text instead of a number.
    ''' </summary>
    Private Sub SetAttendancePullDeviceFingerprintCount(deviceId As Integer, studentCount As Integer)
        If dgvAttendancePullDevices Is Nothing Then Return

        For Each row As DataGridViewRow In dgvAttendancePullDevices.Rows
            If row.IsNewRow Then Continue For
            Dim rowDeviceId As Integer = 0
            Integer.TryParse(Convert.ToString(row.Cells("DeviceID").Value), rowDeviceId)
            If rowDeviceId = deviceId Then
                If studentCount >= 0 Then
                    row.Cells("FingerprintStudentCount").Value = studentCount.ToString()
                Else
                    row.Cells("FingerprintStudentCount").Value = "تعذر"
                End If
                dgvAttendancePullDevices.InvalidateRow(row.Index)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Updates only the first matching row. A negative logCount shows a failure text in the
    ''' PulledCount cell, while 0 and above are stored as the number.
    ''' </summary>
    Private Sub SetAttendancePullDeviceRowStatus(deviceId As Integer, statusText As String, logCount As Integer)
        If dgvAttendancePullDevices Is Nothing Then Return

        For Each row As DataGridViewRow In dgvAttendancePullDevices.Rows
            Dim rowDeviceId As Integer = 0
            Integer.TryParse(Convert.ToString(row.Cells("DeviceID").Value), rowDeviceId)
            If rowDeviceId = deviceId Then
                row.Cells("ConnectionStatus").Value = statusText
                If logCount >= 0 Then
                    row.Cells("PulledCount").Value = logCount
                Else
                    row.Cells("PulledCount").Value = "تعذر"
                End If
                dgvAttendancePullDevices.InvalidateRow(row.Index)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Count columns get a bold centred style. ConnectionStatus cells are coloured by exact status
    ''' text after trimming: connected or pulled in green, in-progress states in blue, connect or
    ''' pull failures in red, and any other text in grey.
    ''' </summary>
    Private Sub AttendancePullDevices_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If dgvAttendancePullDevices Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim columnName As String = dgvAttendancePullDevices.Columns(e.ColumnIndex).Name

        If columnName = "FingerprintStudentCount" OrElse columnName = "PulledCount" Then
            e.CellStyle.Font = New Font("Cairo", 7.7!, System.Drawing.FontStyle.Bold)
            e.CellStyle.ForeColor = Color.FromArgb(8, 31, 78)
            e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            Return
        End If

        If columnName <> "ConnectionStatus" Then Return

        Dim statusText As String = Convert.ToString(e.Value).Trim()
        Select Case statusText
            Case "متصل", "تم السحب"
                e.CellStyle.BackColor = Color.FromArgb(226, 247, 237)
                e.CellStyle.ForeColor = Color.FromArgb(0, 125, 73)
            Case "جاري الاتصال...", "قراءة البيانات...", "جاري السحب...", "جاري الحفظ..."
                e.CellStyle.BackColor = Color.FromArgb(230, 241, 255)
                e.CellStyle.ForeColor = Color.FromArgb(24, 100, 190)
            Case "فشل الاتصال", "فشل السحب"
                e.CellStyle.BackColor = Color.FromArgb(254, 233, 233)
                e.CellStyle.ForeColor = Color.FromArgb(185, 45, 45)
            Case Else
                e.CellStyle.BackColor = Color.FromArgb(243, 246, 250)
                e.CellStyle.ForeColor = Color.FromArgb(95, 105, 120)
        End Select
        ' Selection colours copy the status colours, so a selected row still shows its status
        ' colour.
        e.CellStyle.SelectionBackColor = e.CellStyle.BackColor
        e.CellStyle.SelectionForeColor = e.CellStyle.ForeColor
        e.CellStyle.Font = New Font("Cairo", 8.0!, System.Drawing.FontStyle.Bold)
        e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
    End Sub

    ''' <summary>
    ''' Disconnects every open SDK object, swallowing errors, and passes each one to
    ''' RetainDisconnectedAttendanceSdk before emptying the connection map. It then resets the grid
    ''' and hides the start button.
    ''' </summary>
    Private Sub DisconnectAttendancePullDevices()
        If attendancePullConnections Is Nothing Then
            Return
        End If

        For Each item In attendancePullConnections
            Dim sdk = item.Value
            If sdk IsNot Nothing Then
                Try
                    sdk.Disconnect()
                Catch
                End Try
                RetainDisconnectedAttendanceSdk(sdk)
            End If
        Next

        attendancePullConnections.Clear()

        If dgvAttendancePullDevices IsNot Nothing Then
            For Each row As DataGridViewRow In dgvAttendancePullDevices.Rows
                Dim status As String = Convert.ToString(row.Cells("ConnectionStatus").Value).Trim()
                ' Only the connected and in-progress statuses are reset to "not connected". Result
                ' statuses such as pulled or failed stay visible, but every fingerprint count is
                ' reset to a dash.
                If status = "متصل" OrElse status = "جاري الاتصال..." OrElse status = "قراءة البيانات..." Then
                    row.Cells("ConnectionStatus").Value = "غير متصل"
                End If
                row.Cells("FingerprintStudentCount").Value = "—"
            Next
            dgvAttendancePullDevices.Invalidate()
        End If

        If btnAttendancePullStart IsNot Nothing AndAlso Not btnAttendancePullStart.IsDisposed Then
            btnAttendancePullStart.Enabled = False
            btnAttendancePullStart.Visible = False
        End If
        UpdateAttendancePullDeviceSummary()
    End Sub

    Private Sub PullManualAttendanceLogsFromScreen()
        ' The flag blocks a second pull while one is running. It is cleared in the Finally block
        ' below, so an exception cannot leave it set.
        If manualAttendancePullInProgress Then
            AppMsg.Warning("توجد عملية سحب سجلات قيد التنفيذ")
            Return
        End If

        If Not IsFingerprintEnabled() Then
            ShowFingerprintDisabledMessage()
            Return
        End If

        If dtpManualAttendanceDate Is Nothing Then
            AppMsg.Warning("تعذر تحديد تاريخ التحضير")
            Return
        End If

        Dim attendanceDate As Date = dtpManualAttendanceDate.Value.Date
        If attendanceDate > Date.Today Then
            AppMsg.Warning("لا يمكن سحب سجلات لتاريخ مستقبلي")
            Return
        End If
        ' Future dates and days not enabled as working days are rejected before any device is
        ' contacted.
        If Not IsAttendanceWorkingDay(attendanceDate) Then
            AppMsg.Warning("اليوم المحدد غير مفعّل كيوم دراسي في إعدادات الدوام")
            Return
        End If

        EnsureFingerprintDevicesTable()
        EnsureManualAttendanceTable()

        Dim devices As List(Of AttendancePullDevice) = GetActiveAttendancePullDevices()
        If devices.Count = 0 Then
            AppMsg.Warning("لا توجد أجهزة بصمة مفعلة" & vbCrLf & "أضف جهازًا أو فعّل جهازًا من شاشة إدارة الأجهزة")
            Return
        End If

        Dim shiftStartTime As TimeSpan = GetAttendanceShiftStartTime(attendanceDate)
        Dim graceMinutes As Integer = GetAttendanceLateGraceMinutes(attendanceDate)
        ' Example: a shift start of 07:30 with 15 grace minutes shows lateness counted after
        ' 07:45. The same start and grace values are passed to the core.
        Dim lateAfterDisplay As DateTime = attendanceDate.Add(shiftStartTime).AddMinutes(graceMinutes)
        Dim confirmText As String = $"سيتم سحب سجلات يوم {attendanceDate.ToString("yyyy/MM/dd")} من جميع الأجهزة المفعلة ({devices.Count.ToString()})." & vbCrLf & vbCrLf &
                                        $"وقت بداية الدوام: {attendanceDate.Add(shiftStartTime).ToString("hh:mm tt")}" & vbCrLf &
                                        $"يُحسب التأخر بعد: {lateAfterDisplay.ToString("hh:mm tt")} (مهلة {graceMinutes.ToString()} دقائق)" & vbCrLf & vbCrLf &
                                        "هل تريد المتابعة؟"

        If AppMsg.Confirm(confirmText) <> Windows.Forms.DialogResult.Yes Then
            Return
        End If

        manualAttendancePullInProgress = True
        Dim result As AttendancePullSummary = Nothing
        Dim pullError As String = ""

        Try
            ' The core runs inside the wait screen's callback, and its summary comes back through
            ' the captured result variable. Result stays Nothing if the callback does not
            ' complete.
            OpenScreenWithWait("جاري الاتصال بالأجهزة وسحب سجلات البصمة...", Sub()
                                                                                  result = PullManualAttendanceLogsCore(attendanceDate, devices, shiftStartTime, graceMinutes)
                                                                              End Sub)
            ' The grid is reloaded before the result is checked, so logs saved by a partial run
            ' are shown even when an error message follows.
            LoadManualAttendanceGrid()
            ApplyManualAttendanceStatusFilter()

            If pullError <> "" Then
                AppMsg.Error("تعذر إكمال سحب سجلات البصمة:" & vbCrLf & pullError)
                Return
            End If

            If result Is Nothing Then
                AppMsg.Error("لم تكتمل عملية سحب السجلات")
                Return
            End If

            Dim resultText As String = BuildAttendancePullResultMessage(attendanceDate, shiftStartTime, graceMinutes, result)
            ' Severity follows the device tallies: error when no device was read, warning when
            ' some failed, and success only when none failed.
            If result.SuccessfulDevices = 0 Then
                AppMsg.Error(resultText)
            ElseIf result.FailedDevices > 0 Then
                AppMsg.Warning(resultText)
            Else
                AppMsg.Success(resultText)
            End If

            If lblManualAttendanceDayState IsNot Nothing Then
                If result.AbsencesFinalized Then
                    lblManualAttendanceDayState.Text = "تم سحب سجلات البصمة   •   " & Date.Now.ToString("hh:mm tt")
                    lblManualAttendanceDayState.ForeColor = Color.FromArgb(0, 130, 78)
                Else
                    lblManualAttendanceDayState.Text = "سحب جزئي   •   لم يتم اعتماد الغياب بسبب تعذر قراءة بعض الأجهزة"
                    lblManualAttendanceDayState.ForeColor = Color.FromArgb(205, 95, 0)
                End If
            End If
        Finally
            manualAttendancePullInProgress = False
        End Try
    End Sub

    ''' <summary>
    ''' Reads each device in turn and merges the logs of the successful ones. If at least one device
    ''' succeeded, it saves and verifies the merged list, applies attendance for the date and loads
    ''' the counts into the summary.
    ''' </summary>
    Private Function PullManualAttendanceLogsCore(attendanceDate As Date, devices As List(Of AttendancePullDevice), shiftStart As TimeSpan, graceMinutes As Integer) As AttendancePullSummary
        Dim summary As New AttendancePullSummary()
        summary.TotalDevices = devices.Count

        Dim allLogs As New List(Of AttendanceDeviceLogItem)()
        Dim failures As New List(Of String)()

        For Each deviceInfo In devices
            Dim logs As New List(Of AttendanceDeviceLogItem)()
            Dim errorText As String = ""

            ' ReadAttendanceLogsFromDevice fills logs and errorText. A failed device's logs are
            ' discarded, and its name and error are kept for FailureDetails.
            If ReadAttendanceLogsFromDevice(deviceInfo, attendanceDate, logs, errorText) Then
                summary.SuccessfulDevices += 1
                summary.ReadLogCount += logs.Count
                allLogs.AddRange(logs)
                UpdateAttendancePullDeviceStatus(deviceInfo.DeviceID, "تم السحب", True)
            Else
                summary.FailedDevices += 1
                failures.Add($"{deviceInfo.DeviceName}: {errorText}")
                UpdateAttendancePullDeviceStatus(deviceInfo.DeviceID, "فشل السحب", False)
            End If

            Application.DoEvents()
        Next

        summary.FailureDetails = String.Join(vbCrLf, failures.ToArray())
        ' When no device was read, nothing is saved or applied. The summary then carries only the
        ' failure tallies and details.
        If summary.SuccessfulDevices = 0 Then
            Return summary
        End If

        SaveAttendanceDeviceLogs(allLogs, summary.InsertedLogCount, summary.DuplicateLogCount)
        summary.VerifiedLogCount = VerifyAttendanceDeviceLogsSaved(allLogs)

        ' Absences are finalized only when every device was read. For example, 4 of 5 successful
        ' gives False, and that flag is passed on when attendance is applied.
        summary.AbsencesFinalized = (summary.SuccessfulDevices = summary.TotalDevices)
        ApplyFingerprintAttendanceForDate(attendanceDate, shiftStart, graceMinutes, summary.AbsencesFinalized)
        LoadAttendancePullCounts(attendanceDate, summary)
        Return summary
    End Function

    ''' <summary>
    ''' Loads active devices ordered by name, treating a NULL IsActive as active. A machine number
    ''' of 0 or below is replaced with 1. Returns an empty list when no rows match.
    ''' </summary>
    Private Function GetActiveAttendancePullDevices() As List(Of AttendancePullDevice)
        Dim devices As New List(Of AttendancePullDevice)()
        Using conn As New SqlConnection(ModuleConnection.ConnectionString)
            conn.Open()
            Dim sql As String = "SELECT DeviceID, DeviceName, IPAddress, PortNumber, MachineNumber FROM FingerprintDevices WHERE ISNULL(IsActive, 1) = 1 ORDER BY DeviceName"
            Using cmd As New SqlCommand(sql, conn)
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim deviceInfo As New AttendancePullDevice()
                        deviceInfo.DeviceID = Convert.ToInt32(reader("DeviceID"))
                        deviceInfo.DeviceName = Convert.ToString(reader("DeviceName")).Trim()
                        deviceInfo.Address = Convert.ToString(reader("IPAddress")).Trim()
                        deviceInfo.Port = Convert.ToInt32(reader("PortNumber"))
                        deviceInfo.MachineNumber = Convert.ToInt32(reader("MachineNumber"))
                        If deviceInfo.MachineNumber <= 0 Then
                            deviceInfo.MachineNumber = 1
                        End If
                        devices.Add(deviceInfo)
                    End While
                End Using
            End Using
        End Using
        Return devices
    End Function

End Class
