' Runs the screen that pulls attendance punches from fingerprint devices for one date, saves them
' to SQL Server and then moves on to manual attendance review. The flow has a fixed order: the
' grid lists the active devices, the connect step opens an SDK connection to each checked device,
' and the pull step reads every connected device's log. The logs are merged and de-duplicated,
' then written to the server and re-read to confirm that each one was stored. State shared between
' the steps lives in form fields: attendancePullConnections (open SDK objects keyed by DeviceID),
' attendancePullPendingLogs, attendancePullSuccessfulDeviceIds and the attendancePullScreenBusy
' flag, which stops a second operation from starting while message pumping is active.
Imports Excel = ClosedXML.Excel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Drawing.Drawing2D
Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Rebuilds the grid from the active devices, with every row pre-checked in its first cell. The
    ''' status label and the connect button reflect whether any device exists.
    ''' </summary>
    Private Sub LoadAttendancePullDevicesGrid()
        If dgvAttendancePullDevices IsNot Nothing Then
            dgvAttendancePullDevices.Rows.Clear()
            Dim devices As List(Of AttendancePullDevice) = GetActiveAttendancePullDevices()
            For Each device As AttendancePullDevice In devices
                ' The cells are: checked, ID, name, "address:port", initial status text, a dash
                ' placeholder and a count of 0. For example, Address "dev1" with Port 4370 is
                ' shown as "dev1:4370".
                Dim rowIndex As Integer = dgvAttendancePullDevices.Rows.Add(True, device.DeviceID, device.DeviceName, device.Address & ":" & device.Port.ToString(), "غير متصل", "—", 0)
                ' The device object is kept on the row so that GetSelectedAttendancePullDevices
                ' can return it without parsing the visible cells.
                dgvAttendancePullDevices.Rows(rowIndex).Tag = device
            Next
            If devices.Count = 0 Then
                lblAttendancePullStatus.Text = "لا توجد أجهزة مفعلة. أضف جهازًا أو فعّله من شاشة إدارة أجهزة البصمة."
                lblAttendancePullStatus.ForeColor = Color.FromArgb(190, 55, 55)
                btnAttendancePullConnect.Enabled = False
            Else
                lblAttendancePullStatus.Text = "الأجهزة محددة تلقائيًا. اضغط اتصال بالأجهزة المحددة للبدء."
                lblAttendancePullStatus.ForeColor = Color.FromArgb(95, 105, 120)
                btnAttendancePullConnect.Enabled = True
            End If
            UpdateAttendancePullDeviceSummary()
        End If
    End Sub

    ''' <summary>
    ''' Checks or unchecks every row, but does nothing while an operation is running. Changing the
    ''' selection hides the start button and returns to stage 1, because a pull requires every
    ''' selected device to have been connected first.
    ''' </summary>
    Private Sub SetAttendancePullDeviceSelection(selectedValue As Boolean)
        If dgvAttendancePullDevices IsNot Nothing AndAlso Not attendancePullScreenBusy Then
            For Each row As DataGridViewRow In dgvAttendancePullDevices.Rows
                row.Cells("SelectedDevice").Value = selectedValue
            Next
            btnAttendancePullStart.Enabled = False
            btnAttendancePullStart.Visible = False
            ShowAttendancePullWizardStage(1)
            UpdateAttendancePullDeviceSummary()
        End If
    End Sub

    ''' <summary>
    ''' Returns the devices whose checkbox is true, in grid order. If the grid does not exist, it
    ''' returns an empty list.
    ''' </summary>
    Private Function GetSelectedAttendancePullDevices() As List(Of AttendancePullDevice)
        Dim result As New List(Of AttendancePullDevice)()
        If dgvAttendancePullDevices Is Nothing Then
            Return result
        End If
        ' EndEdit commits a checkbox the user has just clicked; without it, that cell could still
        ' hold its previous value.
        dgvAttendancePullDevices.EndEdit()
        For Each row As DataGridViewRow In dgvAttendancePullDevices.Rows
            Dim isSelected As Boolean = False
            ' A null value, or text that does not parse as a Boolean, leaves the row unselected.
            ' Selected rows whose Tag is not a device are skipped.
            If row.Cells("SelectedDevice").Value IsNot Nothing Then
                Boolean.TryParse(row.Cells("SelectedDevice").Value.ToString(), isSelected)
            End If
            If isSelected Then
                Dim device As AttendancePullDevice = TryCast(row.Tag, AttendancePullDevice)
                If device IsNot Nothing Then
                    result.Add(device)
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Drops any earlier connections, then connects to the selected devices one at a time. Each
    ''' successful SDK object is stored in attendancePullConnections, which
    ''' StartAttendancePullFromScreen requires for every selected device. The pull stage opens only
    ''' when all of them connect.
    ''' </summary>
    Private Sub ConnectSelectedAttendancePullDevices()
        If attendancePullScreenBusy Then
            AppMsg.Warning("توجد عملية قيد التنفيذ")
            Return
        End If
        Dim selectedDevices As List(Of AttendancePullDevice) = GetSelectedAttendancePullDevices()
        If selectedDevices.Count = 0 Then
            AppMsg.Warning("حدد جهازًا واحدًا على الأقل")
            Return
        End If
        ' The busy flag is set before any work and cleared in Finally, so the early Returns inside
        ' the Try also release it.
        attendancePullScreenBusy = True
        SetAttendancePullUiBusy(True)
        DisconnectAttendancePullDevices()
        btnAttendancePullStart.Visible = False
        ShowAttendancePullWizardStage(1)
        prgAttendancePull.Style = ProgressBarStyle.Continuous
        prgAttendancePull.Minimum = 0
        ' The progress bar gets one step per device; with 3 devices, Maximum is 3 and each device,
        ' whether it connected or not, adds 1.
        prgAttendancePull.Maximum = Math.Max(1, selectedDevices.Count)
        prgAttendancePull.Value = 0
        lblAttendancePullCounter.Text = "0 جهاز"
        lblAttendancePullStatus.Text = "جاري الاتصال بالأجهزة المحددة..."
        lblAttendancePullStatus.ForeColor = Color.FromArgb(24, 119, 242)
        Dim connectedCount As Integer = 0
        Try
            For Each device As AttendancePullDevice In selectedDevices
                SetAttendancePullDeviceRowStatus(device.DeviceID, "جاري الاتصال...", 0)
                ' DoEvents repaints the row status before the blocking connect call. UI events can
                ' also run at this point, which is why the busy flag guards the other actions.
                Application.DoEvents()
                Dim sdk As New zkemkeeper.CZKEM()
                Dim connected As Boolean = False
                Try
                    connected = sdk.Connect_Net(device.Address, device.Port)
                    ' The SDK error text is fetched on failure, but its return value is not used
                    ' here.
                    If Not connected Then
                        GetFpSyncSdkError(sdk)
                    End If
                Catch ex As Exception
                    connected = False
                End Try
                If connected Then
                    ' The connection stays open after this method returns. The pull step reuses
                    ' it, and DisconnectAttendancePullDevices releases it.
                    attendancePullConnections(device.DeviceID) = sdk
                    connectedCount += 1
                    SetAttendancePullDeviceRowStatus(device.DeviceID, "قراءة البيانات...", 0)
                    Application.DoEvents()
                    ' Reading the user count and the log count right after connecting lets the row
                    ' show how many records are waiting on the device.
                    Dim userCount As Integer = CountAttendancePullDeviceUsers(sdk, device.MachineNumber)
                    SetAttendancePullDeviceFingerprintCount(device.DeviceID, userCount)
                    Dim logCount As Integer = CountAttendancePullDeviceLogs(sdk, device.MachineNumber)
                    SetAttendancePullDeviceRowStatus(device.DeviceID, "متصل", logCount)
                    PlayAttendancePullDeviceThankYou(sdk)
                Else
                    SetAttendancePullDeviceRowStatus(device.DeviceID, "فشل الاتصال", 0)
                    ' An SDK object that failed to connect is handed to
                    ' RetainDisconnectedAttendanceSdk instead of being left unreferenced.
                    RetainDisconnectedAttendanceSdk(sdk)
                End If
                ' Math.Min keeps Value from exceeding Maximum, which would make the ProgressBar
                ' throw.
                prgAttendancePull.Value = Math.Min(prgAttendancePull.Maximum, prgAttendancePull.Value + 1)
                lblAttendancePullCounter.Text = connectedCount.ToString() & " جهاز متصل"
                Application.DoEvents()
            Next
            ' If every device connected, the bar is reset to a 0-100 scale and stage 2 opens with
            ' the start button shown. A partial or total failure keeps stage 1 with the start
            ' button hidden.
            If connectedCount = selectedDevices.Count Then
                lblAttendancePullStatus.Text = "تم الاتصال بجميع الأجهزة المحددة. يمكنك الآن سحب التسجيلات."
                lblAttendancePullStatus.ForeColor = Color.FromArgb(0, 130, 78)
                prgAttendancePull.Style = ProgressBarStyle.Continuous
                prgAttendancePull.Minimum = 0
                prgAttendancePull.Maximum = 100
                prgAttendancePull.Value = 0
                lblAttendancePullCounter.Text = "0 سجل"
                lblAttendancePullElapsed.Text = "الوقت المنصرم  00:00:00"
                btnAttendancePullStart.Enabled = True
                btnAttendancePullStart.Visible = True
                ShowAttendancePullWizardStage(2)
                Return
            End If
            ' Devices that did connect in a partial result stay in attendancePullConnections. The
            ' start check still rejects the run because the failed ones are missing.
            If connectedCount > 0 Then
                lblAttendancePullStatus.Text = "تم الاتصال ببعض الأجهزة فقط. أصلح الأجهزة غير المتصلة ثم أعد الاتصال قبل السحب."
                lblAttendancePullStatus.ForeColor = Color.FromArgb(205, 95, 0)
                btnAttendancePullStart.Enabled = False
                btnAttendancePullStart.Visible = False
                ShowAttendancePullWizardStage(1)
                Return
            End If
            lblAttendancePullStatus.Text = "تعذر الاتصال بالأجهزة المحددة. تحقق من الشبكة وعناوين الأجهزة."
            lblAttendancePullStatus.ForeColor = Color.FromArgb(190, 55, 55)
            btnAttendancePullStart.Enabled = False
            btnAttendancePullStart.Visible = False
            ShowAttendancePullWizardStage(1)
        Finally
            attendancePullScreenBusy = False
            SetAttendancePullUiBusy(False)
            UpdateAttendancePullDeviceSummary()
        End Try
    End Sub

    ''' <summary>
    ''' Validates in order: not busy, the date picker exists, the date is not in the future, it is a
    ''' configured working day, at least one device is selected, and every selected device is
    ''' connected. It then reads each device in turn and passes the merged logs to
    ''' SaveAttendancePullLogsToServer.
    ''' </summary>
    Private Sub StartAttendancePullFromScreen()
        If attendancePullScreenBusy Then
            AppMsg.Warning("توجد عملية سحب قيد التنفيذ")
            Return
        End If
        If dtpAttendancePullDate Is Nothing Then
            AppMsg.Warning("تعذر تحديد تاريخ السجلات")
            Return
        End If
        Dim attendanceDate As Date = dtpAttendancePullDate.Value.Date
        If attendanceDate > Date.Today Then
            AppMsg.Warning("لا يمكن سحب سجلات لتاريخ مستقبلي")
            Return
        End If
        If Not IsAttendanceWorkingDay(attendanceDate) Then
            AppMsg.Warning("اليوم المحدد غير مفعّل كيوم دراسي في إعدادات الدوام" & vbCrLf & "يمكنك تعديل اليوم من شاشة إعدادات الدوام")
            Return
        End If
        Dim selectedDevices As List(Of AttendancePullDevice) = GetSelectedAttendancePullDevices()
        If selectedDevices.Count = 0 Then
            AppMsg.Warning("حدد جهازًا واحدًا على الأقل")
            Return
        End If
        For Each device As AttendancePullDevice In selectedDevices
            If Not attendancePullConnections.ContainsKey(device.DeviceID) Then
                AppMsg.Warning("يجب أن تكون حالة جميع الأجهزة المحددة متصل قبل سحب التسجيلات")
                Return
            End If
        Next
        attendancePullScreenBusy = True
        SetAttendancePullUiBusy(True)
        ' These form-level lists are cleared for each run, because the save step reads them
        ' directly rather than receiving them as arguments.
        attendancePullPendingLogs.Clear()
        attendancePullSuccessfulDeviceIds.Clear()
        attendanceWizardDate = attendanceDate
        ShowAttendancePullWizardStage(2)
        StartAttendanceWizardPullTimer()
        prgAttendancePull.Style = ProgressBarStyle.Marquee
        prgAttendancePull.MarqueeAnimationSpeed = 28
        lblAttendancePullCounter.Text = "0 سجل"
        lblAttendancePullStatus.Text = "جاري سحب التسجيلات من الأجهزة... لا تغلق الشاشة حتى انتهاء العملية."
        lblAttendancePullStatus.ForeColor = Color.FromArgb(24, 119, 242)
        Dim totalReadCount As Integer = 0
        Dim failureLines As New List(Of String)()
        Try
            For Each device As AttendancePullDevice In selectedDevices
                SetAttendancePullDeviceRowStatus(device.DeviceID, "جاري السحب...", 0)
                Dim deviceLogs As New List(Of AttendanceDeviceLogItem)()
                Dim errorText As String = ""
                Dim sdk As zkemkeeper.CZKEM = attendancePullConnections(device.DeviceID)
                ' The callback captures the current device. It receives the running total across
                ' all devices and the count kept so far for this device.
                Dim progressAction As Action(Of Integer, Integer) = Sub(readTotal As Integer, deviceTotal As Integer)
                                                                        lblAttendancePullCounter.Text = readTotal.ToString() & " سجل"
                                                                        SetAttendancePullDeviceRowStatus(device.DeviceID, "جاري السحب...", deviceTotal)
                                                                    End Sub
                ' totalReadCount is passed ByRef, so it keeps growing across devices: 120 logs
                ' from the first device and 80 from the second leave the counter at 200.
                If ReadAttendanceLogsFromConnectedDevice(device, sdk, attendanceDate, deviceLogs, errorText, progressAction, totalReadCount) Then
                    attendancePullSuccessfulDeviceIds.Add(device.DeviceID)
                    attendancePullPendingLogs.AddRange(deviceLogs)
                    SetAttendancePullDeviceRowStatus(device.DeviceID, "تم السحب", deviceLogs.Count)
                Else
                    ' Logs from a failed device are not added to the pending list. Its name and
                    ' error are collected for the message shown later.
                    SetAttendancePullDeviceRowStatus(device.DeviceID, "فشل السحب", deviceLogs.Count)
                    failureLines.Add(device.DeviceName & ": " & errorText)
                End If
                Application.DoEvents()
            Next
            ' Duplicates are removed after all devices are merged, so the save and verify steps
            ' work on unique records.
            attendancePullPendingLogs = GetDistinctAttendancePullLogs(attendancePullPendingLogs)
            StopAttendanceWizardPullTimer()
            prgAttendancePull.Style = ProgressBarStyle.Continuous
            prgAttendancePull.Minimum = 0
            prgAttendancePull.Maximum = 100
            prgAttendancePull.Value = 100
            lblAttendancePullCounter.Text = attendancePullPendingLogs.Count.ToString() & " سجل"
            ' When no device succeeded, nothing is saved. The Return still runs the Finally block.
            If attendancePullSuccessfulDeviceIds.Count = 0 Then
                lblAttendancePullStatus.Text = "تعذر سحب التسجيلات من جميع الأجهزة."
                lblAttendancePullStatus.ForeColor = Color.FromArgb(190, 55, 55)
                If failureLines.Count > 0 Then
                    AppMsg.Error("فشل سحب التسجيلات:" & vbCrLf & String.Join(vbCrLf, failureLines.ToArray()))
                End If
                Return
            End If
            lblAttendancePullStatus.Text = "اكتمل السحب. جاري حفظ السجلات في السيرفر والتحقق منها..."
            lblAttendancePullStatus.ForeColor = Color.FromArgb(24, 119, 242)
            Application.DoEvents()
            ' The save can throw, for example when verification finds missing rows. The Catch
            ' below shows that message to the user.
            SaveAttendancePullLogsToServer(attendanceDate, selectedDevices, failureLines)
            Return
        Catch ex As Exception
            lblAttendancePullStatus.Text = "تعذر إكمال عملية السحب."
            lblAttendancePullStatus.ForeColor = Color.FromArgb(190, 55, 55)
            AppMsg.Error("تعذر إكمال عملية سحب التسجيلات:" & vbCrLf & ex.Message)
            Return
        Finally
            StopAttendanceWizardPullTimer()
            attendancePullScreenBusy = False
            SetAttendancePullUiBusy(False)
            ' The start button is shown again only while the wizard is still at step 2. A fully
            ' successful save moves attendanceWizardStep to 3.
            If attendanceWizardStep = 2 AndAlso btnAttendancePullStart IsNot Nothing AndAlso Not btnAttendancePullStart.IsDisposed Then
                btnAttendancePullStart.Enabled = True
                btnAttendancePullStart.Visible = True
            End If
            ' After an exception the bar may still be in marquee mode, so it is switched back and
            ' reset.
            If prgAttendancePull IsNot Nothing AndAlso prgAttendancePull.Style = ProgressBarStyle.Marquee Then
                prgAttendancePull.Style = ProgressBarStyle.Continuous
                prgAttendancePull.Value = 0
            End If
            UpdateAttendancePullDeviceSummary()
        End Try
    End Sub

    ''' <summary>
    ''' Fills resultLogs with this device's records and returns True on success, including for a
    ''' device that has no logs. It returns False with errorText set otherwise, and always
    ''' re-enables the device on exit.
    ''' </summary>
    Private Function ReadAttendanceLogsFromConnectedDevice(device As AttendancePullDevice, sdk As zkemkeeper.CZKEM, attendanceDate As Date, resultLogs As List(Of AttendanceDeviceLogItem), ByRef errorText As String, progressAction As Action(Of Integer, Integer), ByRef totalReadCount As Integer) As Boolean
        errorText = ""
        If device Is Nothing OrElse sdk Is Nothing Then
            errorText = "بيانات الاتصال بالجهاز غير مكتملة"
            Return False
        End If
        Try
            Try
                ' The device is disabled while it is being read and re-enabled in Finally.
                ' Failures of either call are ignored so that they cannot abort the read.
                sdk.EnableDevice(device.MachineNumber, False)
            Catch ex As Exception
            End Try
            Dim readOk As Boolean = False
            Try
                readOk = sdk.ReadGeneralLogData(device.MachineNumber)
            Catch ex As Exception
                errorText = ex.Message
                readOk = False
            End Try
            If Not readOk Then
                ' A read that fails without an exception on a device reporting zero logs is
                ' treated as an empty device, not an error. The progress callback still reports
                ' the current total.
                If errorText = "" AndAlso CountAttendancePullDeviceLogs(sdk, device.MachineNumber) = 0 Then
                    If progressAction IsNot Nothing Then
                        progressAction.Invoke(totalReadCount, 0)
                    End If
                    Return True
                End If
                ' If the read failed without an exception message, the SDK's own error text is
                ' used instead.
                If errorText = "" Then
                    errorText = GetFpSyncSdkError(sdk)
                End If
                Return False
            End If
            Dim enrollNumber As String = ""
            Dim verifyMode As Integer = 0
            Dim inOutMode As Integer = 0
            Dim punchYear As Integer = 0
            Dim punchMonth As Integer = 0
            Dim punchDay As Integer = 0
            Dim punchHour As Integer = 0
            Dim punchMinute As Integer = 0
            Dim punchSecond As Integer = 0
            Dim workCode As Integer = 0
            Dim readCount As Integer = 0
            ' Each call fills the ByRef arguments with the next record, and the loop ends when the
            ' SDK returns False.
            While sdk.SSR_GetGeneralLogData(device.MachineNumber, enrollNumber, verifyMode, inOutMode, punchYear, punchMonth, punchDay, punchHour, punchMinute, punchSecond, workCode)
                readCount += 1
                Try
                    ' Invalid date parts make the Date constructor throw. That record is skipped
                    ' but still counted in readCount.
                    Dim punchTime As New Date(punchYear, punchMonth, punchDay, punchHour, punchMinute, punchSecond)
                    Dim logItem As New AttendanceDeviceLogItem()
                    logItem.DeviceID = device.DeviceID
                    logItem.EnrollNumber = enrollNumber.Trim()
                    logItem.PunchTime = punchTime
                    logItem.VerifyMode = verifyMode
                    logItem.InOutMode = inOutMode
                    logItem.WorkCode = workCode
                    ' Records with an empty enroll number are dropped. Only kept records increase
                    ' totalReadCount.
                    If logItem.EnrollNumber <> "" Then
                        resultLogs.Add(logItem)
                        totalReadCount += 1
                    End If
                Catch ex As Exception
                End Try
                ' Resetting the outputs stops values from one record from carrying over into the
                ' next.
                enrollNumber = ""
                verifyMode = 0
                inOutMode = 0
                punchYear = 0
                punchMonth = 0
                punchDay = 0
                punchHour = 0
                punchMinute = 0
                punchSecond = 0
                workCode = 0
                ' Progress is reported and messages are pumped every 40 records read, for example
                ' at 40 and 80. One final report after the loop covers the remainder.
                If readCount Mod 40 = 0 Then
                    If progressAction IsNot Nothing Then
                        progressAction.Invoke(totalReadCount, resultLogs.Count)
                    End If
                    Application.DoEvents()
                End If
            End While
            If progressAction IsNot Nothing Then
                progressAction.Invoke(totalReadCount, resultLogs.Count)
            End If
            Return True
        Catch ex As Exception
            errorText = ex.Message
            Return False
        Finally
            Try
                sdk.EnableDevice(device.MachineNumber, True)
            Catch ex As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Keeps the first occurrence of each record and preserves order. The key combines device,
    ''' trimmed enroll number, punch ticks, verify mode, in/out mode and work code, and enroll
    ''' numbers that differ only in letter case count as the same. A null source returns an empty
    ''' list.
    ''' </summary>
    Private Function GetDistinctAttendancePullLogs(sourceLogs As List(Of AttendanceDeviceLogItem)) As List(Of AttendanceDeviceLogItem)
        Dim result As New List(Of AttendanceDeviceLogItem)()
        Dim seenKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If sourceLogs Is Nothing Then
            Return result
        End If
        For Each logItem As AttendanceDeviceLogItem In sourceLogs
            Dim key As String = logItem.DeviceID.ToString() & "|" & logItem.EnrollNumber.Trim() & "|" & logItem.PunchTime.Ticks.ToString() & "|" & logItem.VerifyMode.ToString() & "|" & logItem.InOutMode.ToString() & "|" & logItem.WorkCode.ToString()
            If seenKeys.Add(key) Then
                result.Add(logItem)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Saves the pending logs, then confirms every one is on the server before doing anything else.
    ''' It then applies attendance for the date, optionally clears the device logs and reports the
    ''' result. If every device succeeded, it hands off to the manual attendance screen at wizard
    ''' step 3.
    ''' </summary>
    Private Sub SaveAttendancePullLogsToServer(attendanceDate As Date, selectedDevices As List(Of AttendancePullDevice), failureLines As List(Of String))
        lblAttendancePullStatus.Text = "جاري حفظ السجلات في السيرفر والتحقق منها..."
        lblAttendancePullStatus.ForeColor = Color.FromArgb(24, 119, 242)
        prgAttendancePull.Style = ProgressBarStyle.Marquee
        prgAttendancePull.MarqueeAnimationSpeed = 24
        Application.DoEvents()
        Dim summary As New AttendancePullSummary()
        summary.TotalDevices = selectedDevices.Count
        summary.SuccessfulDevices = attendancePullSuccessfulDeviceIds.Count
        ' For example, 5 selected devices with 4 successes gives 1 failed device; the value is
        ' clamped so it cannot go below zero.
        summary.FailedDevices = Math.Max(0, summary.TotalDevices - summary.SuccessfulDevices)
        summary.ReadLogCount = attendancePullPendingLogs.Count
        SaveAttendanceDeviceLogs(attendancePullPendingLogs, summary.InsertedLogCount, summary.DuplicateLogCount)
        summary.VerifiedLogCount = VerifyAttendanceDeviceLogsSaved(attendancePullPendingLogs)
        ' The pending list is already de-duplicated, so a verified count equal to its size means
        ' each pulled record was found. Throwing here skips the apply and clear steps.
        If summary.VerifiedLogCount < attendancePullPendingLogs.Count Then
            Throw New Exception("تم حفظ جزء من السجلات فقط. تم التحقق من " & summary.VerifiedLogCount.ToString() & " من أصل " & attendancePullPendingLogs.Count.ToString() & " سجل. لن يتم تفريغ أي جهاز.")
        End If
        ' Whether absences can be finalized for the date is decided first and then passed to
        ' ApplyFingerprintAttendanceForDate.
        summary.AbsencesFinalized = CanFinalizeAttendanceAbsences(attendanceDate)
        Dim shiftStart As TimeSpan = GetAttendanceShiftStartTime(attendanceDate)
        Dim graceMinutes As Integer = GetAttendanceLateGraceMinutes(attendanceDate)
        ApplyFingerprintAttendanceForDate(attendanceDate, shiftStart, graceMinutes, summary.AbsencesFinalized)
        LoadAttendancePullCounts(attendanceDate, summary)
        If failureLines IsNot Nothing AndAlso failureLines.Count > 0 Then
            summary.FailureDetails = String.Join(vbCrLf, failureLines.ToArray())
        End If
        prgAttendancePull.Style = ProgressBarStyle.Continuous
        prgAttendancePull.Value = 100
        lblAttendancePullStatus.Text = "تم حفظ السجلات والتحقق منها بنجاح."
        lblAttendancePullStatus.ForeColor = Color.FromArgb(0, 130, 78)
        ' Clearing is offered only when logs were pulled and verification passed. With zero logs,
        ' neither ClearRequested nor ClearDeclined is set.
        If attendancePullPendingLogs.Count > 0 Then
            If AppMsg.Confirm("تم حفظ والتحقق من " & summary.VerifiedLogCount.ToString() & " سجل في السيرفر بنجاح." & vbCrLf & vbCrLf & "هل تريد تفريغ سجلات الحضور المحفوظة من الأجهزة الآن؟" & vbCrLf & vbCrLf & "مهم: سيتم مسح سجلات الحضور والانصراف فقط، ولن يتم حذف الطلاب أو الهويات أو قوالب البصمات.") = DialogResult.Yes Then
                summary.ClearRequested = True
                lblAttendancePullStatus.Text = "جاري تفريغ سجلات الحضور المحفوظة من الأجهزة..."
                lblAttendancePullStatus.ForeColor = Color.FromArgb(24, 119, 242)
                prgAttendancePull.Style = ProgressBarStyle.Marquee
                prgAttendancePull.MarqueeAnimationSpeed = 24
                Application.DoEvents()
                ClearSavedAttendanceLogsFromDevices(selectedDevices, summary)
            Else
                summary.ClearDeclined = True
                lblAttendancePullStatus.Text = "تم الحفظ بنجاح، وبقيت السجلات داخل الأجهزة حسب اختيار المستخدم."
                lblAttendancePullStatus.ForeColor = Color.FromArgb(205, 95, 0)
            End If
        End If
        prgAttendancePull.Style = ProgressBarStyle.Continuous
        prgAttendancePull.Value = 100
        Dim resultMessage As String = BuildAttendancePullResultMessage(attendanceDate, shiftStart, graceMinutes, summary)
        ' A warning is shown instead of a success message when any device failed to pull or failed
        ' to clear.
        If summary.ClearFailedDevices > 0 OrElse summary.FailedDevices > 0 Then
            AppMsg.Warning(resultMessage)
        Else
            AppMsg.Success(resultMessage)
        End If
        ' If any device failed to pull, connections are kept and the screen returns to stage 1 so
        ' that those devices can be reconnected. Otherwise the devices are disconnected and the
        ' manual attendance grid opens for the same date with the first status filter.
        If summary.FailedDevices > 0 Then
            lblAttendancePullStatus.Text = "تم حفظ السجلات الناجحة، لكن يجب نجاح السحب من جميع الأجهزة قبل مراجعة الغياب."
            lblAttendancePullStatus.ForeColor = Color.FromArgb(205, 95, 0)
            btnAttendancePullStart.Enabled = False
            btnAttendancePullStart.Visible = False
            btnAttendancePullConnect.Enabled = True
            ShowAttendancePullWizardStage(1)
            Return
        End If
        DisconnectAttendancePullDevices()
        attendanceWizardActive = True
        attendanceWizardDate = attendanceDate.Date
        attendanceWizardStep = 3
        attendanceWizardFirstSendStageCompleted = False
        attendanceWizardFirstSendType = ""
        ShowManualAttendance()
        If dtpManualAttendanceDate IsNot Nothing Then
            dtpManualAttendanceDate.Value = attendanceDate
        End If
        If cmbManualAttendanceStatus IsNot Nothing Then
            cmbManualAttendanceStatus.SelectedIndex = 0
        End If
        LoadManualAttendanceGrid()
        ApplyManualAttendanceStatusFilter()
    End Sub

    ''' <summary>
    ''' Returns how many distinct pulled logs exist in AttendanceDeviceLogs. A single query bounded
    ''' by the device IDs and the earliest and latest punch time is used, then keys are matched in
    ''' memory.
    ''' </summary>
    Private Function VerifyAttendanceDeviceLogsSaved(logs As List(Of AttendanceDeviceLogItem)) As Integer
        If logs Is Nothing OrElse logs.Count = 0 Then
            Return 0
        End If
        Dim distinctLogs As List(Of AttendanceDeviceLogItem) = GetDistinctAttendancePullLogs(logs)
        If distinctLogs.Count = 0 Then
            Return 0
        End If
        ' One pass collects the device set and the punch time range. For punches at 07:05 and
        ' 07:40, the query covers exactly that span.
        Dim deviceIds As New HashSet(Of Integer)()
        Dim minimumPunch As Date = distinctLogs(0).PunchTime
        Dim maximumPunch As Date = distinctLogs(0).PunchTime
        For Each logItem As AttendanceDeviceLogItem In distinctLogs
            deviceIds.Add(logItem.DeviceID)
            If logItem.PunchTime < minimumPunch Then
                minimumPunch = logItem.PunchTime
            End If
            If logItem.PunchTime > maximumPunch Then
                maximumPunch = logItem.PunchTime
            End If
        Next
        Dim parameterNames As New List(Of String)()
        Dim savedKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Using connection As New SqlConnection(ModuleConnection.ConnectionString)
            connection.Open()
            Using command As New SqlCommand()
                command.Connection = connection
                command.CommandTimeout = 60
                Dim parameterIndex As Integer = 0
                ' One parameter is added per device: IDs {3, 7} produce "IN (@Device0,@Device1)",
                ' with the values bound as parameters rather than written into the SQL.
                For Each deviceId As Integer In deviceIds
                    Dim parameterName As String = "@Device" & parameterIndex.ToString()
                    parameterNames.Add(parameterName)
                    command.Parameters.Add(parameterName, SqlDbType.Int).Value = deviceId
                    parameterIndex += 1
                Next
                command.Parameters.Add("@MinimumPunch", SqlDbType.DateTime).Value = minimumPunch
                command.Parameters.Add("@MaximumPunch", SqlDbType.DateTime).Value = maximumPunch
                command.CommandText = "SELECT DeviceID, EnrollNumber, PunchTime, VerifyMode, InOutMode, WorkCode FROM AttendanceDeviceLogs WHERE PunchTime >= @MinimumPunch AND PunchTime <= @MaximumPunch AND DeviceID IN (" & String.Join(",", parameterNames.ToArray()) & ")"
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        ' Stored rows and pulled logs are both keyed with
                        ' BuildAttendanceDeviceLogKey, so the two sides use the same format when
                        ' compared.
                        Dim key As String = BuildAttendanceDeviceLogKey(Convert.ToInt32(reader("DeviceID")), Convert.ToString(reader("EnrollNumber")), Convert.ToDateTime(reader("PunchTime")), Convert.ToInt32(reader("VerifyMode")), Convert.ToInt32(reader("InOutMode")), Convert.ToInt32(reader("WorkCode")))
                        savedKeys.Add(key)
                    End While
                End Using
            End Using
        End Using
        ' Only the distinct pulled logs are counted, so duplicate rows on the server cannot raise
        ' the result above the number of logs pulled.
        Dim verifiedCount As Integer = 0
        For Each logItem As AttendanceDeviceLogItem In distinctLogs
            Dim key As String = BuildAttendanceDeviceLogKey(logItem.DeviceID, logItem.EnrollNumber, logItem.PunchTime, logItem.VerifyMode, logItem.InOutMode, logItem.WorkCode)
            If savedKeys.Contains(key) Then
                verifiedCount += 1
            End If
        Next
        Return verifiedCount
    End Function
End Class
