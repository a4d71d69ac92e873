' Pulls punch records from networked fingerprint terminals through the zkemkeeper SDK, stores them
' in SQL Server without duplicates, turns them into daily student attendance rows and reports the
' outcome as text. ReadAttendanceLogsFromDevice fills a list of AttendanceDeviceLogItem for one
' date, and that list is the input SaveAttendanceDeviceLogs deduplicates and inserts.
' ApplyFingerprintAttendanceForDate then derives present, late and optionally absent rows from the
' stored logs. LoadAttendancePullCounts fills an AttendancePullSummary that
' BuildAttendancePullResultMessage renders. Shift start, grace minutes, absence cutoff and
' working-day status all come from GetAttendanceShiftRuleForDate for the given date.
Imports System.Data.SqlClient
Imports zkemkeeper

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Connects to one terminal, reads its whole general log and appends to resultLogs only the
    ''' records whose punch falls on attendanceDate and whose enroll number is not blank. It returns
    ''' False with errorText set on any failure. attendanceDate must carry no time part, since it is
    ''' compared directly with punchTime.Date. resultLogs is appended to and never cleared, so
    ''' several devices can fill one list.
    ''' </summary>
    Private Function ReadAttendanceLogsFromDevice(device As AttendancePullDevice, attendanceDate As Date, resultLogs As List(Of AttendanceDeviceLogItem), ByRef errorText As String) As Boolean
        errorText = ""
        If device Is Nothing Then
            errorText = "بيانات الجهاز غير صحيحة"
            Return False
        End If
        If device.Address.Trim() = "" Then
            errorText = "عنوان الجهاز غير مسجل"
            Return False
        End If
        ' A new SDK object is created for each call, and the Finally block passes it to
        ' RetainDisconnectedAttendanceSdk whatever the outcome.
        Dim deviceObj As New CZKEM()
        ' These two flags tell the Finally block what to undo: it disconnects only after a
        ' successful connect and re-enables the device only if disabling succeeded.
        Dim deviceConnected As Boolean = False
        Dim deviceDisabled As Boolean = False
        Try
            deviceConnected = deviceObj.Connect_Net(device.Address, device.Port)
            If deviceConnected = False Then
                ' A Return inside the Try still runs Finally; deviceConnected is False here, so
                ' only the retain step runs.
                errorText = GetFpSyncSdkError(deviceObj)
                Return False
            End If
            Try
                ' Disabling the terminal during the read is best effort. If the call throws,
                ' reading continues with the device enabled and Finally does not try to re-enable
                ' it.
                deviceDisabled = deviceObj.EnableDevice(device.MachineNumber, False)
            Catch
                deviceDisabled = False
            End Try
            Dim readOk As Boolean = False
            Try
                ' ReadGeneralLogData loads the device log into the SDK, after which
                ' SSR_GetGeneralLogData yields one record per call until it returns False.
                readOk = deviceObj.ReadGeneralLogData(device.MachineNumber)
            Catch ex As Exception
                errorText = ex.Message
                readOk = False
            End Try
            If readOk = False Then
                ' A caught exception message takes precedence; the SDK's own error text is fetched
                ' only when no exception text was recorded.
                If errorText = "" Then errorText = GetFpSyncSdkError(deviceObj)
                Return False
            End If
            Dim enrollNumber As String = ""
            Dim verifyMode As Integer = 0
            Dim inOutMode As Integer = 0
            Dim year As Integer = 0
            Dim month As Integer = 0
            Dim day As Integer = 0
            Dim hour As Integer = 0
            Dim minute As Integer = 0
            Dim second As Integer = 0
            Dim workCode As Integer = 0
            Dim counter As Integer = 0
            ' Each call fills the ByRef variables with the next record, and the loop stops when
            ' the SDK reports no more records.
            Do While deviceObj.SSR_GetGeneralLogData(device.MachineNumber, enrollNumber, verifyMode, inOutMode, year, month, day, hour, minute, second, workCode) = True
                counter += 1
                Try
                    ' An invalid date part, such as month 0, makes the DateTime constructor throw.
                    ' The empty Catch skips only that record and the loop goes on.
                    Dim punchTime As New DateTime(year, month, day, hour, minute, second)
                    If punchTime.Date = attendanceDate Then
                        Dim item As New AttendanceDeviceLogItem()
                        item.DeviceID = device.DeviceID
                        item.EnrollNumber = enrollNumber.Trim()
                        item.PunchTime = punchTime
                        item.VerifyMode = verifyMode
                        item.InOutMode = inOutMode
                        item.WorkCode = workCode
                        ' Blank enroll numbers are dropped because the attendance queries match
                        ' punches to contacts by enroll number.
                        If item.EnrollNumber <> "" Then
                            resultLogs.Add(item)
                        End If
                    End If
                Catch
                End Try
                ' Every output variable is reset before the next call, so a field the SDK leaves
                ' unwritten cannot carry over the previous record's value.
                enrollNumber = ""
                verifyMode = 0
                inOutMode = 0
                year = 0
                month = 0
                day = 0
                hour = 0
                minute = 0
                second = 0
                workCode = 0
                ' The message loop is pumped every 100 records so the form stays responsive during
                ' a long read.
                If counter Mod 100 = 0 Then Application.DoEvents()
            Loop
            ' True means the log was read to the end, even when no record matched the date.
            Return True
        Catch ex As Exception
            errorText = ex.Message
            Return False
        Finally
            ' Cleanup runs in a fixed order: re-enable, disconnect, then retain. Each SDK call is
            ' wrapped so that a failure during cleanup cannot replace the function's result.
            If deviceConnected Then
                If deviceDisabled Then
                    Try
                        deviceObj.EnableDevice(device.MachineNumber, True)
                    Catch
                    End Try
                End If
                Try
                    deviceObj.Disconnect()
                Catch
                End Try
            End If
            RetainDisconnectedAttendanceSdk(deviceObj)
        End Try
    End Function
    ''' <summary>
    ''' Keeps a reference to a used SDK object in the form-level fpSyncDisconnectedSdkObjects list,
    ''' so the reference outlives the caller. The Contains check adds the same object only once, and
    ''' any exception is swallowed so cleanup never throws.
    ''' </summary>
    Private Sub RetainDisconnectedAttendanceSdk(sdk As CZKEM)
        If sdk Is Nothing Then Exit Sub
        Try
            If fpSyncDisconnectedSdkObjects.Contains(sdk) = False Then
                fpSyncDisconnectedSdkObjects.Add(sdk)
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Writes logs to AttendanceDeviceLogs in one transaction. It reports how many rows were new
    ''' and how many were skipped, counting both repeats within the batch and rows already in the
    ''' table. Null or empty input leaves both counts at zero and opens no connection.
    ''' </summary>
    Private Sub SaveAttendanceDeviceLogs(logs As List(Of AttendanceDeviceLogItem), ByRef insertedCount As Integer, ByRef duplicateCount As Integer)
        insertedCount = 0
        duplicateCount = 0
        If logs Is Nothing OrElse logs.Count = 0 Then Exit Sub
        Dim logsMap As New Dictionary(Of String, AttendanceDeviceLogItem)(StringComparer.OrdinalIgnoreCase)
        For Each item In logs
            ' The key joins every stored column with "|", using ticks for full time precision. For
            ' example, device 3, enroll " 1001 ", verify 1, in/out 0 and work code 0 give
            ' "3|1001|<ticks>|1|0|0", so a second identical record raises duplicateCount instead
            ' of reaching the database. The comparer also treats enroll numbers that differ only
            ' in letter case as the same.
            Dim key As String = item.DeviceID.ToString() & "|" & item.EnrollNumber.Trim() & "|" & item.PunchTime.Ticks.ToString() & "|" & item.VerifyMode.ToString() & "|" & item.InOutMode.ToString() & "|" & item.WorkCode.ToString()
            If logsMap.ContainsKey(key) = False Then
                logsMap.Add(key, item)
            Else
                duplicateCount += 1
            End If
        Next
        Using cn As New SqlConnection(ConnectionString)
            cn.Open()
            Using tran As SqlTransaction = cn.BeginTransaction()
                Try
                    ' The existence check and the insert run as one batch. It returns 1 when a row
                    ' was inserted and 0 when an identical row already existed, which is how the
                    ' loop tells a new record from a duplicate.
                    Dim sql As String = "IF NOT EXISTS (SELECT 1 FROM AttendanceDeviceLogs WHERE DeviceID = @DeviceID AND EnrollNumber = @EnrollNumber AND PunchTime = @PunchTime AND VerifyMode = @VerifyMode AND InOutMode = @InOutMode AND WorkCode = @WorkCode) BEGIN INSERT INTO AttendanceDeviceLogs (DeviceID, EnrollNumber, PunchTime, VerifyMode, InOutMode, WorkCode) VALUES (@DeviceID, @EnrollNumber, @PunchTime, @VerifyMode, @InOutMode, @WorkCode); SELECT 1; END ELSE SELECT 0;"
                    Using cmd As New SqlCommand(sql, cn, tran)
                        ' The parameters are created once and only their values change per record,
                        ' so one command serves the whole batch.
                        Dim daviceparam = cmd.Parameters.Add("@DeviceID", SqlDbType.Int)
                        Dim enrollParam = cmd.Parameters.Add("@EnrollNumber", SqlDbType.NVarChar, 50)
                        Dim punchTimeParam = cmd.Parameters.Add("@PunchTime", SqlDbType.DateTime)
                        Dim verifymodeparam = cmd.Parameters.Add("@VerifyMode", SqlDbType.Int)
                        Dim inoutmodeparam = cmd.Parameters.Add("@InOutMode", SqlDbType.Int)
                        Dim workcodeparam = cmd.Parameters.Add("@WorkCode", SqlDbType.Int)
                        For Each kv In logsMap
                            Dim item = kv.Value
                            daviceparam.Value = item.DeviceID
                            enrollParam.Value = item.EnrollNumber.Trim()
                            punchTimeParam.Value = item.PunchTime
                            verifymodeparam.Value = item.VerifyMode
                            inoutmodeparam.Value = item.InOutMode
                            workcodeparam.Value = item.WorkCode
                            ' For example, 10 logs with 2 repeats inside the batch and 3 already
                            ' stored end with insertedCount 5 and duplicateCount 5.
                            Dim result As Integer = Convert.ToInt32(cmd.ExecuteScalar())
                            If result = 1 Then
                                insertedCount += 1
                            Else
                                duplicateCount += 1
                            End If
                        Next
                    End Using
                    tran.Commit()

                Catch
                    ' Any failure rolls back every insert of the batch and rethrows the error to
                    ' the caller.
                    tran.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Turns the stored device logs for one date into StudentAttendance rows, updating existing
    ''' rows and inserting missing ones. When finalizeAbsences is set, it also marks active contacts
    ''' without punches as absent. Dates that the shift rule marks as non-working return without
    ''' touching the database.
    ''' </summary>
    Private Sub ApplyFingerprintAttendanceForDate(attendanceDate As Date, shiftStart As TimeSpan, graceMinutes As Integer, finalizeAbsences As Boolean)
        If IsAttendanceWorkingDay(attendanceDate) = False Then Exit Sub

        Dim dayStart As Date = attendanceDate.Date
        Dim dayEnd As Date = dayStart.AddDays(1)
        Dim shiftStartDateTime As Date = dayStart.Add(shiftStart)
        ' For example, a 07:30 shift start with 15 grace minutes gives a 07:45 threshold: a first
        ' punch at exactly 07:45 counts as present, and one at 07:50 counts as late.
        Dim lateThreshold As Date = shiftStartDateTime.AddMinutes(graceMinutes)
        Dim absenceCutoffDateTime As Date = dayStart.Add(GetAttendanceAbsenceCutoffTime(attendanceDate))

        Using cn As New SqlConnection(ConnectionString)
            cn.Open()
            Using tran As SqlTransaction = cn.BeginTransaction()
                Try
                    ' The CTE matches an active contact (a null IsActive counts as active) when
                    ' its trimmed NationalID equals a trimmed enroll number punched within
                    ' [DayStart, DayEnd). For each such contact it takes the earliest and latest
                    ' punch and the smallest device id. Existing rows holding either of the two
                    ' excluded statuses are left as they are. LateMinutes counts from shift start,
                    ' not from the threshold: a 07:50 first punch against a 07:30 start gives 20.
                    Dim updateSql As String = ";WITH DailyLogs AS (" & _
                        "SELECT C.ContactID, MIN(L.PunchTime) AS FirstPunchTime, MAX(L.PunchTime) AS LastPunchTime, MIN(L.DeviceID) AS DeviceID " & _
                        "FROM AttendanceDeviceLogs L " & _
                        "INNER JOIN WhatsAppContacts C ON LTRIM(RTRIM(ISNULL(C.NationalID, N''))) = LTRIM(RTRIM(L.EnrollNumber)) " & _
                        "WHERE L.PunchTime >= @DayStart AND L.PunchTime < @DayEnd AND ISNULL(C.IsActive, 1) = 1 " & _
                        "GROUP BY C.ContactID) " & _
                        "UPDATE A SET " & _
                        "A.AttendanceStatus = CASE WHEN D.FirstPunchTime > @LateThreshold THEN N'متأخر' ELSE N'حاضر' END, " & _
                        "A.LateMinutes = CASE WHEN D.FirstPunchTime > @LateThreshold THEN DATEDIFF(MINUTE, @ShiftStart, D.FirstPunchTime) ELSE 0 END, " & _
                        "A.FirstPunchTime = D.FirstPunchTime, " & _
                        "A.LastPunchTime = D.LastPunchTime, " & _
                        "A.DeviceID = D.DeviceID, " & _
                        "A.SourceName = N'Fingerprint', " & _
                        "A.UpdatedAt = GETDATE() " & _
                        "FROM StudentAttendance A " & _
                        "INNER JOIN DailyLogs D ON D.ContactID = A.ContactID " & _
                        "WHERE A.AttendanceDate = @AttendanceDate " & _
                        "AND A.AttendanceStatus NOT IN (N'مستأذن', N'غياب بعذر');"

                    Using updateCmd As New SqlCommand(updateSql, cn, tran)
                        AddAttendancePullSqlParameters(updateCmd, attendanceDate, dayStart, dayEnd, shiftStartDateTime, lateThreshold, absenceCutoffDateTime)
                        updateCmd.ExecuteNonQuery()
                    End Using

                    ' The insert covers contacts that punched but have no row for the date yet.
                    ' Its NOT EXISTS stops a second row for contacts the update already handled or
                    ' whose row holds an excluded status.
                    Dim insertSql As String = ";WITH DailyLogs AS (" & _
                        "SELECT C.ContactID, MIN(L.PunchTime) AS FirstPunchTime, MAX(L.PunchTime) AS LastPunchTime, MIN(L.DeviceID) AS DeviceID " & _
                        "FROM AttendanceDeviceLogs L " & _
                        "INNER JOIN WhatsAppContacts C ON LTRIM(RTRIM(ISNULL(C.NationalID, N''))) = LTRIM(RTRIM(L.EnrollNumber)) " & _
                        "WHERE L.PunchTime >= @DayStart AND L.PunchTime < @DayEnd AND ISNULL(C.IsActive, 1) = 1 " & _
                        "GROUP BY C.ContactID) " & _
                        "INSERT INTO StudentAttendance (ContactID, AttendanceDate, AttendanceStatus, LateMinutes, FirstPunchTime, LastPunchTime, DeviceID, Notes, SourceName) " & _
                        "SELECT D.ContactID, @AttendanceDate, " & _
                        "CASE WHEN D.FirstPunchTime > @LateThreshold THEN N'متأخر' ELSE N'حاضر' END, " & _
                        "CASE WHEN D.FirstPunchTime > @LateThreshold THEN DATEDIFF(MINUTE, @ShiftStart, D.FirstPunchTime) ELSE 0 END, " & _
                        "D.FirstPunchTime, D.LastPunchTime, D.DeviceID, N'', N'Fingerprint' " & _
                        "FROM DailyLogs D " & _
                        "WHERE NOT EXISTS (" & _
                        "SELECT 1 FROM StudentAttendance A WHERE A.ContactID = D.ContactID AND A.AttendanceDate = @AttendanceDate);"

                    Using insertCmd As New SqlCommand(insertSql, cn, tran)
                        AddAttendancePullSqlParameters(insertCmd, attendanceDate, dayStart, dayEnd, shiftStartDateTime, lateThreshold, absenceCutoffDateTime)
                        insertCmd.ExecuteNonQuery()
                    End Using

                    ' Absences are written only when the caller asks for them.
                    If finalizeAbsences Then
                        ' Existing rows of active contacts with no punch that day, other than the
                        ' two excluded statuses, become absent. Their punch times and device id
                        ' are cleared.
                        Dim absentUpdateSql As String = "UPDATE A SET A.AttendanceStatus = N'غائب', A.LateMinutes = 0, A.FirstPunchTime = NULL, A.LastPunchTime = NULL, A.DeviceID = NULL, A.SourceName = N'Fingerprint', A.UpdatedAt = GETDATE() " & _
                            "FROM StudentAttendance A INNER JOIN WhatsAppContacts C ON C.ContactID = A.ContactID " & _
                            "WHERE A.AttendanceDate = @AttendanceDate AND ISNULL(C.IsActive, 1) = 1 " & _
                            "AND A.AttendanceStatus NOT IN (N'مستأذن', N'غياب بعذر') " & _
                            "AND NOT EXISTS (" & _
                            "SELECT 1 FROM AttendanceDeviceLogs L WHERE L.PunchTime >= @DayStart AND L.PunchTime < @DayEnd " & _
                            "AND LTRIM(RTRIM(L.EnrollNumber)) = LTRIM(RTRIM(ISNULL(C.NationalID, N''))));"
                        Using absentUpdateCmd As New SqlCommand(absentUpdateSql, cn, tran)
                            AddAttendancePullSqlParameters(absentUpdateCmd, attendanceDate, dayStart, dayEnd, shiftStartDateTime, lateThreshold, absenceCutoffDateTime)
                            absentUpdateCmd.ExecuteNonQuery()
                        End Using

                        ' Next, active contacts with neither a row nor a punch get a new absent
                        ' row. Together with the earlier insert, this gives every active contact a
                        ' row for the date.
                        Dim absentInsertSql As String = "INSERT INTO StudentAttendance (ContactID, AttendanceDate, AttendanceStatus, LateMinutes, FirstPunchTime, LastPunchTime, DeviceID, Notes, SourceName) " & _
                            "SELECT C.ContactID, @AttendanceDate, N'غائب', 0, NULL, NULL, NULL, N'', N'Fingerprint' " & _
                            "FROM WhatsAppContacts C " & _
                            "WHERE ISNULL(C.IsActive, 1) = 1 " & _
                            "AND NOT EXISTS (" & _
                            "SELECT 1 FROM StudentAttendance A WHERE A.ContactID = C.ContactID AND A.AttendanceDate = @AttendanceDate) " & _
                            "AND NOT EXISTS (" & _
                            "SELECT 1 FROM AttendanceDeviceLogs L WHERE L.PunchTime >= @DayStart AND L.PunchTime < @DayEnd " & _
                            "AND LTRIM(RTRIM(L.EnrollNumber)) = LTRIM(RTRIM(ISNULL(C.NationalID, N''))));"
                        Using absentInsertCmd As New SqlCommand(absentInsertSql, cn, tran)
                            AddAttendancePullSqlParameters(absentInsertCmd, attendanceDate, dayStart, dayEnd, shiftStartDateTime, lateThreshold, absenceCutoffDateTime)
                            absentInsertCmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' All statements for the date commit together; any error rolls back the whole
                    ' date and rethrows.
                    tran.Commit()
                Catch
                    tran.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub
    Private Sub AddAttendancePullSqlParameters(cmd As SqlCommand, attendanceDate As Date, dayStart As Date, dayEnd As Date, shiftStartDateTime As Date, lateThreshold As Date, absenceCutoffDateTime As Date)
        cmd.Parameters.AddWithValue("@AttendanceDate", attendanceDate.Date)
        cmd.Parameters.AddWithValue("@DayStart", dayStart)
        cmd.Parameters.AddWithValue("@DayEnd", dayEnd)
        cmd.Parameters.AddWithValue("@ShiftStart", shiftStartDateTime)
        cmd.Parameters.AddWithValue("@LateThreshold", lateThreshold)
        cmd.Parameters.AddWithValue("@AbsenceCutoff", absenceCutoffDateTime)
    End Sub
    ''' <summary>
    ''' Fills the summary's status counts and matching counts for one date from three result sets,
    ''' which one command returns and the reader consumes in order.
    ''' </summary>
    Private Sub LoadAttendancePullCounts(attendanceDate As Date, summary As AttendancePullSummary)
        Using cn As New SqlConnection(ConnectionString)
            cn.Open()
            Dim dayStart As Date = attendanceDate.Date
            Dim dayEnd As Date = dayStart.AddDays(1)
            ' SUM without GROUP BY always returns exactly one row, holding NULLs when the date has
            ' no rows; that is why the counts are read through GetAttendancePullReaderInteger. The
            ' second query counts distinct active contacts that punched. The third counts distinct
            ' enroll numbers that match no active contact; IsActive sits inside the LEFT JOIN
            ' condition, so punches by inactive contacts count as unmatched.
            Dim sql As String = "SELECT " & _
                "SUM(CASE WHEN AttendanceStatus = N'حاضر' THEN 1 ELSE 0 END) AS PresentCount, " & _
                "SUM(CASE WHEN AttendanceStatus = N'متأخر' THEN 1 ELSE 0 END) AS LateCount, " & _
                "SUM(CASE WHEN AttendanceStatus = N'غائب' THEN 1 ELSE 0 END) AS AbsentCount, " & _
                "SUM(CASE WHEN AttendanceStatus = N'مستأذن' THEN 1 ELSE 0 END) AS ExcusedCount, " & _
                "SUM(CASE WHEN AttendanceStatus = N'غياب بعذر' THEN 1 ELSE 0 END) AS ExcusedAbsenceCount " & _
                "FROM StudentAttendance WHERE AttendanceDate = @AttendanceDate; " & _
                "SELECT COUNT(DISTINCT C.ContactID) FROM AttendanceDeviceLogs L " & _
                "INNER JOIN WhatsAppContacts C ON LTRIM(RTRIM(ISNULL(C.NationalID, N''))) = LTRIM(RTRIM(L.EnrollNumber)) " & _
                "WHERE L.PunchTime >= @DayStart AND L.PunchTime < @DayEnd AND ISNULL(C.IsActive, 1) = 1; " & _
                "SELECT COUNT(DISTINCT L.EnrollNumber) FROM AttendanceDeviceLogs L " & _
                "LEFT JOIN WhatsAppContacts C ON LTRIM(RTRIM(ISNULL(C.NationalID, N''))) = LTRIM(RTRIM(L.EnrollNumber)) AND ISNULL(C.IsActive, 1) = 1 " & _
                "WHERE L.PunchTime >= @DayStart AND L.PunchTime < @DayEnd AND C.ContactID IS NULL;"
            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@AttendanceDate", attendanceDate.Date)
                cmd.Parameters.AddWithValue("@DayStart", dayStart)
                cmd.Parameters.AddWithValue("@DayEnd", dayEnd)
                Using rd As SqlDataReader = cmd.ExecuteReader()
                    If rd.Read() Then
                        summary.PresentCount = GetAttendancePullReaderInteger(rd, "PresentCount")
                        summary.LateCount = GetAttendancePullReaderInteger(rd, "LateCount")
                        summary.AbsentCount = GetAttendancePullReaderInteger(rd, "AbsentCount")
                        summary.ExcusedCount = GetAttendancePullReaderInteger(rd, "ExcusedCount")
                        summary.ExcusedAbsenceCount = GetAttendancePullReaderInteger(rd, "ExcusedAbsenceCount")
                    End If
                    ' NextResult moves to the next SELECT; each COUNT there returns one non-null
                    ' row.
                    If rd.NextResult() AndAlso rd.Read() Then
                        summary.MatchedStudents = Convert.ToInt32(rd(0))
                    End If
                    If rd.NextResult() AndAlso rd.Read() Then
                        summary.UnmatchedEnrollNumbers = Convert.ToInt32(rd(0))
                    End If
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' A NULL column is read as 0, so a date with no attendance rows yields zero counts instead of
    ''' failing.
    ''' </summary>
    Private Function GetAttendancePullReaderInteger(rd As SqlDataReader, columnName As String) As Integer
        If IsDBNull(rd(columnName)) Then Return 0
        Return Convert.ToInt32(rd(columnName))
    End Function
    ''' <summary>
    ''' Records the outcome of a connection attempt in FingerprintDevices. LastConnectionAt moves on
    ''' every call, but LastPullAt moves only when pullSucceeded is True. Errors are swallowed, so
    ''' status bookkeeping cannot abort a pull.
    ''' </summary>
    Private Sub UpdateAttendancePullDeviceStatus(deviceId As Integer, statusText As String, pullSucceeded As Boolean)
        Try
            Using cn As New SqlConnection(ConnectionString)
                cn.Open()
                Dim sql As String = "UPDATE FingerprintDevices SET LastConnectionStatus = @StatusText, LastConnectionAt = GETDATE(), LastPullAt = CASE WHEN @PullSucceeded = 1 THEN GETDATE() ELSE LastPullAt END, UpdatedAt = GETDATE() WHERE DeviceID = @DeviceID"
                Using cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@StatusText", statusText)
                    cmd.Parameters.AddWithValue("@PullSucceeded", If(pullSucceeded, 1, 0))
                    cmd.Parameters.AddWithValue("@DeviceID", deviceId)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' The parameterless overloads read the rule for today's date.
    ''' </summary>
    Private Function GetAttendanceShiftStartTime() As TimeSpan
        Return GetAttendanceShiftStartTime(Date.Today)
    End Function
    Private Function GetAttendanceShiftStartTime(attendanceDate As Date) As TimeSpan
        Return GetAttendanceShiftRuleForDate(attendanceDate).StartTime
    End Function
    Private Function GetAttendanceLateGraceMinutes() As Integer
        Return GetAttendanceLateGraceMinutes(Date.Today)
    End Function
    Private Function GetAttendanceLateGraceMinutes(attendanceDate As Date) As Integer
        Return GetAttendanceShiftRuleForDate(attendanceDate).LateGraceMinutes
    End Function
    ''' <summary>
    ''' Each of these accessors reads one field of the same per-date shift rule.
    ''' </summary>
    Private Function GetAttendanceAbsenceCutoffTime(attendanceDate As Date) As TimeSpan
        Return GetAttendanceShiftRuleForDate(attendanceDate).AbsenceCutoffTime
    End Function
    Private Function IsAttendanceWorkingDay(attendanceDate As Date) As Boolean
        Return GetAttendanceShiftRuleForDate(attendanceDate).IsWorkingDay
    End Function
    ''' <summary>
    ''' Builds the multi-line result text shown after a pull. A fixed block of counts and shift
    ''' settings comes first, and the sections after it are appended only when their conditions
    ''' hold.
    ''' </summary>
    Private Function BuildAttendancePullResultMessage(attendanceDate As Date, shiftStart As TimeSpan, graceMinutes As Integer, summary As AttendancePullSummary) As String
        Dim text As String = "نتيجة سحب سجلات البصمة" & vbCrLf & _
            "التاريخ: " & attendanceDate.ToString("yyyy/MM/dd") & vbCrLf & _
            "الأجهزة الناجحة: " & summary.SuccessfulDevices.ToString() & " من " & summary.TotalDevices.ToString() & vbCrLf & _
            "جميع السجلات المقروءة من الأجهزة: " & summary.ReadLogCount.ToString() & vbCrLf & _
            "السجلات الجديدة: " & summary.InsertedLogCount.ToString() & vbCrLf & _
            "السجلات المكررة التي تم تجاهلها: " & summary.DuplicateLogCount.ToString() & vbCrLf & _
            "السجلات التي تم التحقق من حفظها: " & summary.VerifiedLogCount.ToString() & vbCrLf & _
            "الطلاب المطابقون: " & summary.MatchedStudents.ToString() & vbCrLf & _
            "أرقام غير مطابقة لطلاب القاعدة: " & summary.UnmatchedEnrollNumbers.ToString() & vbCrLf & vbCrLf & _
            "الحاضرون: " & summary.PresentCount.ToString() & "   |   المتأخرون: " & summary.LateCount.ToString() & vbCrLf & _
            "الغائبون: " & summary.AbsentCount.ToString() & "   |   المستأذنون: " & summary.ExcusedCount.ToString() & "   |   بعذر: " & summary.ExcusedAbsenceCount.ToString() & vbCrLf & vbCrLf & _
            "بداية الدوام: " & attendanceDate.Add(shiftStart).ToString("hh:mm tt") & "   |   مهلة التأخر: " & graceMinutes.ToString() & " دقائق"
        ' When clearing was requested, the text reports cleared devices out of the successful ones
        ' plus any failures. A declined clear gets a note instead.
        If summary.ClearRequested Then
            text &= vbCrLf & vbCrLf & _
                "الأجهزة التي تم تفريغ سجلات الحضور منها: " & summary.ClearedDevices.ToString() & " من " & summary.SuccessfulDevices.ToString()
            If summary.ClearFailedDevices > 0 Then
                text &= vbCrLf & "الأجهزة التي تعذر تفريغها: " & summary.ClearFailedDevices.ToString()
            End If
        ElseIf summary.ClearDeclined Then
            text &= vbCrLf & vbCrLf & "لم يتم تفريغ سجلات الأجهزة حسب اختيار المستخدم. لن تتكرر في السيرفر بسبب حماية منع التكرار."
        End If
        If summary.ClearFailureDetails.Trim() <> "" Then
            text &= vbCrLf & vbCrLf & "تفاصيل الأجهزة التي تعذر تفريغها:" & vbCrLf & summary.ClearFailureDetails
        End If
        ' The absence note appears only when absences were not finalized and at least one device
        ' succeeded. For example, if all three devices were pulled today at 08:30 with a 09:00
        ' cutoff, the text names 09:00 as the time absence will be recorded; every other case gets
        ' the alternative notice.
        If summary.AbsencesFinalized = False AndAlso summary.SuccessfulDevices > 0 Then
            Dim rule As AttendanceShiftRule = GetAttendanceShiftRuleForDate(attendanceDate)
            If summary.SuccessfulDevices = summary.TotalDevices AndAlso attendanceDate.Date = Date.Today AndAlso Date.Now.TimeOfDay < rule.AbsenceCutoffTime Then
                text &= vbCrLf & vbCrLf & "لم يتم اعتماد الغياب بعد لأن وقت اعتماد الغياب هو " & attendanceDate.Add(rule.AbsenceCutoffTime).ToString("hh:mm tt") & "."
            Else
                text &= vbCrLf & vbCrLf & "تنبيه: تعذر سحب بعض الأجهزة، لذلك تم تحديث الحضور والتأخر من السجلات الناجحة فقط ولم يتم اعتماد الغياب."
            End If
        End If
        ' Per-device pull failure details are appended last, only when present.
        If summary.FailureDetails.Trim() <> "" Then
            text &= vbCrLf & vbCrLf & "تفاصيل الأجهزة التي تعذر سحبها:" & vbCrLf & summary.FailureDetails
        End If
        Return text
    End Function
End Class
