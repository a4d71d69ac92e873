' Drives the fingerprint-device sync screen of the main form in three ways: disconnecting every
' device, pushing selected students and their stored fingerprint templates to devices, and
' comparing what each device holds against the program's students. All three share
' fpSyncConnections, a map from device ID to an open zkemkeeper SDK object. Sending and comparing
' call ConnectSelectedFpSyncDevices first, then work only on selected devices whose IDs are in
' that map. Disconnecting empties the map. Templates come from the StudentFingerprints table
' through LoadFpSyncTemplates and are attached to student objects before any device call. Each
' per-student, per-device outcome is recorded through SaveFpSyncResult. Everything runs on the UI
' thread, and Application.DoEvents keeps the form responsive between device calls.
Option Strict On
Imports System.Data.SqlClient
Imports System.Threading

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Re-enables and disconnects every open device, then resets the grid and summary whatever the
    ''' outcome. With showMessage False it runs silently, and even the busy warning is suppressed.
    ''' </summary>
    Private Sub DisconnectAllFpSyncDevices(Optional showMessage As Boolean = False)
        ' fpSyncOperationBusy guards against re-entry. DoEvents inside the loop lets the user
        ' click again while a disconnect is still in progress.
        If fpSyncOperationBusy Then
            If showMessage Then AppMsg.Warning("توجد عملية أخرى قيد التنفيذ")
            Return
        End If

        ' With nothing connected, the grid rows are still forced to the disconnected state, so
        ' stale "connected" labels are cleared.
        If fpSyncConnections Is Nothing OrElse fpSyncConnections.Count = 0 Then
            SetAllFpSyncDeviceRowsDisconnected()
            UpdateFpSyncSummary()

            If showMessage Then AppMsg.Info("لا توجد أجهزة متصلة حاليًا")
            Return
        End If

        fpSyncOperationBusy = True
        Cursor.Current = Cursors.WaitCursor

        Dim disconnectedCount As Integer = 0
        Dim failedDisconnectCount As Integer = 0

        Try
            ' The loop works on a snapshot of the pairs. A handler run by DoEvents that changes
            ' fpSyncConnections then cannot break the enumeration below.
            Dim activeConnections As New List(Of KeyValuePair(Of Integer, zkemkeeper.CZKEM))

            For Each item As KeyValuePair(Of Integer, zkemkeeper.CZKEM) In fpSyncConnections
                activeConnections.Add(item)
            Next

            For Each connection As KeyValuePair(Of Integer, zkemkeeper.CZKEM) In activeConnections
                Dim sdk As zkemkeeper.CZKEM = connection.Value

                ' A null SDK entry counts as a failed disconnect. It is not added to
                ' fpSyncDisconnectedSdkObjects.
                If sdk Is Nothing Then
                    failedDisconnectCount += 1
                    Continue For
                End If

                ' The machine number comes from the device's grid row and falls back to 1 when the
                ' row is missing or its cell cannot be converted.
                Dim machineNumber As Integer = 1

                Try
                    Dim oldRow As DataGridViewRow = FindFpSyncDeviceRow(connection.Key)

                    If oldRow IsNot Nothing AndAlso oldRow.Cells("MachineNumber").Value IsNot Nothing Then
                        machineNumber = Convert.ToInt32(oldRow.Cells("MachineNumber").Value)
                    End If
                Catch
                    machineNumber = 1
                End Try

                Try
                    ' The device is re-enabled before disconnecting, since
                    ' SendSelectedFpSyncStudents disables devices while writing. Errors are
                    ' ignored so the disconnect is still attempted.
                    sdk.EnableDevice(machineNumber, True)
                Catch
                End Try

                ' This gives the UI a chance to repaint, plus a short pause between the enable and
                ' disconnect calls on the same device.
                Application.DoEvents()
                Thread.Sleep(80)

                Try
                    sdk.Disconnect()
                    disconnectedCount += 1
                Catch
                    failedDisconnectCount += 1
                End Try

                Try
                    ' Each SDK object is recorded at most once. The Contains check stops
                    ' duplicates if the same object sits under two device keys.
                    If Not fpSyncDisconnectedSdkObjects.Contains(sdk) Then
                        fpSyncDisconnectedSdkObjects.Add(sdk)
                    End If
                Catch
                End Try

                Application.DoEvents()
            Next

            ' The map is cleared even when some disconnects failed, so a device that refused to
            ' disconnect is still treated as disconnected from here on.
            fpSyncConnections.Clear()
            SetAllFpSyncDeviceRowsDisconnected()
            UpdateFpSyncSummary()

            If showMessage Then
                Dim message As String = "تم قطع الاتصال عن " & disconnectedCount.ToString() & " جهاز"

                If failedDisconnectCount > 0 Then
                    message &= vbCrLf &
                               "تعذر فصل: " & failedDisconnectCount.ToString() & " جهاز"
                End If

                ' Any success shows a success message that can still carry a failure line. For
                ' example, 2 disconnected and 1 failed gives a success message listing both
                ' counts. Zero successes shows an error.
                If disconnectedCount > 0 Then
                    AppMsg.Success(message)
                Else
                    AppMsg.Error(message)
                End If
            End If

        Catch ex As Exception
            ' The error path also clears the map and resets the grid, so the screen never keeps
            ' showing devices as connected after an unexpected exception.
            Try
                fpSyncConnections.Clear()
            Catch
            End Try

            SetAllFpSyncDeviceRowsDisconnected()
            UpdateFpSyncSummary()

            If showMessage Then
                AppMsg.Error("تعذر قطع الاتصال بأجهزة البصمة:" & vbCrLf & ex.Message)
            End If

        Finally
            ' The busy flag and the cursor are restored in Finally, so a failure cannot leave the
            ' screen locked out of further sync operations.
            fpSyncOperationBusy = False
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Marks every real device row as disconnected, in red, and zeroes its user count. It does
    ''' nothing when the grid has not been created.
    ''' </summary>
    Private Sub SetAllFpSyncDeviceRowsDisconnected()
        If dgvFpSyncDevices Is Nothing Then Return

        For Each row As DataGridViewRow In dgvFpSyncDevices.Rows
            ' The grid's placeholder new row holds no device and is skipped here and in the other
            ' row loops.
            If row.IsNewRow Then Continue For

            row.Cells("ConnectionStatus").Value = "غير متصل"
            row.Cells("DeviceUserCount").Value = 0
            row.Cells("ConnectionStatus").Style.ForeColor = Color.FromArgb(210, 55, 65)
        Next
    End Sub

    ''' <summary>
    ''' Finds the first grid row whose DeviceID cell equals deviceId, using a linear scan, and
    ''' returns Nothing when there is no match. A null DeviceID cell converts to 0, so such a row
    ''' matches device ID 0.
    ''' </summary>
    Private Function FindFpSyncDeviceRow(deviceId As Integer) As DataGridViewRow
        For Each row As DataGridViewRow In dgvFpSyncDevices.Rows
            If row.IsNewRow Then Continue For

            If Convert.ToInt32(row.Cells("DeviceID").Value) = deviceId Then
                Return row
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Counts the users stored on the device. ReadAllUserID loads them into the SDK, then
    ''' SSR_GetAllUserInfo is called repeatedly until it returns False. Any exception ends the loop
    ''' and returns the count reached so far, which is 0 if the initial read fails.
    ''' </summary>
    Private Function CountFpSyncDeviceUsers(sdk As zkemkeeper.CZKEM, machineNumber As Integer) As Integer
        Dim userCount As Integer = 0

        Try
            sdk.ReadAllUserID(machineNumber)
            Dim userId As String = ""
            Dim userName As String = ""
            Dim password As String = ""
            Dim privilege As Integer = 0
            Dim enabled As Boolean = True

            While sdk.SSR_GetAllUserInfo(machineNumber, userId, userName, password, privilege, enabled)
                userCount += 1

                ' The ByRef outputs are reset before each call, so one user's values are not
                ' carried into the next read.
                userId = ""
                userName = ""
                password = ""
                privilege = 0
                enabled = True
            End While
        Catch
        End Try

        Return userCount
    End Function

    ''' <summary>
    ''' Sends every selected student to every selected device that connects. It writes the user
    ''' record first, then each stored finger template, and records one SYNCED, PARTIAL, FAILED or
    ''' INVALID result per student-device pair. All counters below are per pair, so a student
    ''' failing on two devices is counted twice.
    ''' </summary>
    Private Sub SendSelectedFpSyncStudents()
        Dim selectedDevices As List(Of StudentFingerprintDeviceItem) = GetSelectedFpSyncDevices()
        Dim selectedStudents As List(Of FpSyncStudent) = GetSelectedFpSyncStudents()

        If selectedDevices.Count = 0 Then
            AppMsg.Warning("حدد جهازًا واحدًا على الأقل")
            Return
        End If

        If selectedStudents.Count = 0 Then
            AppMsg.Warning("حدد طالبًا واحدًا على الأقل")
            Return
        End If

        ' The total shown is students times devices. For example, 5 students and 3 devices gives
        ' 15 sync operations.
        If AppMsg.Confirm(
                "سيتم إرسال " & selectedStudents.Count.ToString() &
                " طالبًا مع بصماتهم إلى " & selectedDevices.Count.ToString() & " أجهزة." & vbCrLf &
                vbCrLf &
                "إجمالي عمليات المزامنة: " & (selectedStudents.Count * selectedDevices.Count).ToString() & vbCrLf &
                "هل تريد المتابعة؟"
            ) <> DialogResult.Yes Then
            Return
        End If

        ConnectSelectedFpSyncDevices(
                ignoreErrors:=False,
                showMessage:=True
            )

        ' Only selected devices that ended up in fpSyncConnections after connecting are used.
        ' Devices that failed to connect are silently left out of the run.
        Dim connectedDevices As New List(Of StudentFingerprintDeviceItem)()

        For Each device As StudentFingerprintDeviceItem In selectedDevices
            If fpSyncConnections.ContainsKey(device.DeviceID) Then
                connectedDevices.Add(device)
            End If
        Next

        If connectedDevices.Count = 0 Then
            AppMsg.Error("تعذر الاتصال بأي جهاز من الأجهزة المحددة")
            Return
        End If

        ' The HashSet collapses duplicate contact IDs, so the template query filter sees each
        ' contact once.
        Dim contactIds As New HashSet(Of Integer)()

        For Each student As FpSyncStudent In selectedStudents
            contactIds.Add(student.ContactID)
        Next

        Dim templates = LoadFpSyncTemplates(contactIds)

        For Each student As FpSyncStudent In selectedStudents
            ' Each student first gets an empty dictionary, so Templates.Count is 0 rather than
            ' failing for students with no stored fingerprints. Students sharing a ContactID
            ' receive the same dictionary instance.
            student.Templates = New Dictionary(Of Integer, String)()

            If templates.ContainsKey(student.ContactID) Then
                student.Templates = templates(student.ContactID)
            End If
        Next

        Dim successCount As Integer = 0
        Dim partialCount As Integer = 0
        Dim failedCount As Integer = 0
        Dim invalidIdentityCount As Integer = 0
        Dim noTemplateCount As Integer = 0
        Dim sentTemplateCount As Integer = 0
        Dim failedTemplateCount As Integer = 0

        Cursor.Current = Cursors.WaitCursor

        Try
            For Each device As StudentFingerprintDeviceItem In connectedDevices
                Dim sdk As zkemkeeper.CZKEM = fpSyncConnections(device.DeviceID)

                Try
                    ' The device is disabled while users and templates are written. The Finally
                    ' below re-enables it even if the student loop throws.
                    sdk.EnableDevice(device.MachineNumber, False)
                Catch
                End Try

                Try
                    For Each student As FpSyncStudent In selectedStudents
                        Application.DoEvents()

                        ' Identity validation runs separately for each device. An invalid student
                        ' is therefore counted and saved as INVALID once per device, and is never
                        ' sent. IsNumeric also accepts decimal or signed text.
                        If student.NationalID Is Nothing OrElse
                           student.NationalID.Trim() = "" OrElse
                           Not IsNumeric(student.NationalID) Then

                            invalidIdentityCount += 1

                            SaveFpSyncResult(
                                    student.ContactID,
                                    If(student.NationalID, ""),
                                    device.DeviceID,
                                    student.Templates.Count,
                                    0,
                                    "INVALID",
                                    "رقم الهوية غير صحيح"
                                )

                            Continue For
                        End If

                        ' The trimmed ID is written back onto the student object. Later devices,
                        ' saved results and the identity mark all use the trimmed value.
                        student.NationalID = student.NationalID.Trim()

                        Dim studentSaved As Boolean = False
                        Dim studentError As String = ""

                        Try
                            ' The user is stored under the national ID with the student name, an
                            ' empty password, privilege 0 and enabled. The templates below are
                            ' attached to that same ID.
                            studentSaved = sdk.SSR_SetUserInfo(
                                    device.MachineNumber,
                                    student.NationalID,
                                    student.StudentName,
                                    "",
                                    0,
                                    True
                                )

                            If studentSaved = False Then
                                studentError = GetFpSyncSdkError(sdk)
                            End If
                        Catch ex As Exception
                            studentSaved = False
                            studentError = ex.Message
                        End Try

                        ' When the user record cannot be written, no templates are attempted for
                        ' this device. The pair is saved as FAILED and counted in failedCount, not
                        ' failedTemplateCount.
                        If studentSaved = False Then
                            failedCount += 1

                            SaveFpSyncResult(
                                    student.ContactID,
                                    student.NationalID,
                                    device.DeviceID,
                                    student.Templates.Count,
                                    0,
                                    "FAILED",
                                    "فشل إرسال بيانات الطالب: " & studentError
                                )

                            Continue For
                        End If

                        Dim templateSuccessCount As Integer = 0
                        Dim templateFailedCount As Integer = 0
                        Dim templateFailureReasons As New List(Of String)()
                        ' The all-templates flag starts True only when the student has at least
                        ' one template. Any rejected or skipped finger clears it.
                        Dim studentHasAllTemplates As Boolean = student.Templates.Count > 0

                        ' A student with no stored templates still has a user record on the
                        ' device. The pair ends as PARTIAL with a "no fingerprint" reason, and it
                        ' also counts toward noTemplateCount.
                        If student.Templates.Count = 0 Then
                            noTemplateCount += 1
                            studentHasAllTemplates = False
                            templateFailureReasons.Add("لا توجد بصمة محفوظة للطالب في قاعدة البيانات")
                        Else
                            For Each template As KeyValuePair(Of Integer, String) In student.Templates
                                Dim fingerIndex As Integer = template.Key
                                Dim templateData As String = template.Value

                                Dim templateSaved As Boolean = False
                                Dim deviceErrorCode As Integer = 0
                                Dim templateError As String = ""

                                ' Only finger indexes 0 to 9 are sent. Others are counted as
                                ' failed templates without calling the device.
                                If fingerIndex < 0 OrElse fingerIndex > 9 Then
                                    studentHasAllTemplates = False
                                    templateFailedCount += 1
                                    failedTemplateCount += 1
                                    templateFailureReasons.Add("رقم الإصبع غير صحيح: " & fingerIndex.ToString())
                                    Continue For
                                End If

                                If templateData Is Nothing OrElse
                                   templateData.Trim() = "" Then

                                    studentHasAllTemplates = False
                                    templateFailedCount += 1
                                    failedTemplateCount += 1
                                    ' Messages show fingers numbered from 1. Index 0 appears as
                                    ' finger 1, and index 9 as finger 10.
                                    templateFailureReasons.Add("قالب الإصبع رقم " & (fingerIndex + 1).ToString() & " فارغ")
                                    Continue For
                                End If

                                Try
                                    ' The template string is sent exactly as LoadFpSyncTemplates
                                    ' decoded it from the stored bytes.
                                    templateSaved = sdk.SetUserTmpExStr(
                                            device.MachineNumber,
                                            student.NationalID,
                                            fingerIndex,
                                            1,
                                            templateData
                                        )

                                    If templateSaved = False Then
                                        ' When the SDK returns False without throwing, its last
                                        ' error code is read. A code of 0, or a failure to read
                                        ' it, falls back to a generic rejection message.
                                        Try
                                            sdk.GetLastError(deviceErrorCode)
                                        Catch
                                            deviceErrorCode = 0
                                        End Try

                                        If deviceErrorCode <> 0 Then
                                            templateError = "خطأ الجهاز رقم " & deviceErrorCode.ToString()
                                        Else
                                            templateError = "رفض الجهاز قالب البصمة"
                                        End If
                                    End If
                                Catch ex As Exception
                                    templateSaved = False
                                    templateError = ex.Message
                                End Try

                                If templateSaved = True Then
                                    templateSuccessCount += 1
                                    sentTemplateCount += 1
                                Else
                                    studentHasAllTemplates = False
                                    templateFailedCount += 1
                                    failedTemplateCount += 1

                                    templateFailureReasons.Add(
                                            "الإصبع رقم " & (fingerIndex + 1).ToString() & ": " &
                                            templateError
                                        )
                                End If

                                Application.DoEvents()
                            Next
                        End If

                        ' The device data is refreshed after each student, and once more after the
                        ' whole student loop. Refresh errors are ignored.
                        Try
                            sdk.RefreshData(device.MachineNumber)
                        Catch
                        End Try

                        ' The identity is marked as sent whenever the user record was saved, even
                        ' if some or all templates failed or none existed.
                        MarkStudentIdentitySentToDevice(
                                student.ContactID,
                                student.NationalID,
                                device.DeviceID
                            )

                        ' SYNCED requires every template to be saved. For example, 3 templates
                        ' with 2 saved gives PARTIAL, with the single failure reason as its
                        ' message. Several reasons are joined with " | ".
                        If studentHasAllTemplates AndAlso
                           templateSuccessCount = student.Templates.Count Then

                            successCount += 1

                            SaveFpSyncResult(
                                    student.ContactID,
                                    student.NationalID,
                                    device.DeviceID,
                                    student.Templates.Count,
                                    templateSuccessCount,
                                    "SYNCED",
                                    ""
                                )
                        Else
                            partialCount += 1

                            Dim statusMessage As String = ""

                            If templateFailureReasons.Count > 0 Then
                                statusMessage = String.Join(" | ", templateFailureReasons.ToArray())
                            Else
                                ' This fallback text covers a PARTIAL outcome that collected no
                                ' reasons.
                                statusMessage = "لم يتم إرسال بعض البصمات"
                            End If

                            SaveFpSyncResult(
                                    student.ContactID,
                                    student.NationalID,
                                    device.DeviceID,
                                    student.Templates.Count,
                                    templateSuccessCount,
                                    "PARTIAL",
                                    statusMessage
                                )
                        End If
                    Next

                    Try
                        sdk.RefreshData(device.MachineNumber)
                    Catch
                    End Try

                Finally
                    ' An exception escaping the student loop still re-enables this device. It then
                    ' reaches the outer Catch, which abandons any remaining devices and skips the
                    ' summary message.
                    Try
                        sdk.EnableDevice(device.MachineNumber, True)
                    Catch
                    End Try
                End Try
            Next

            ' Every ticked student row is labelled as sent and needing review, whatever its
            ' per-device outcome. Row height is also fixed at 23 and resizing turned off.
            If dgvFpSyncStudents IsNot Nothing AndAlso
               Not dgvFpSyncStudents.IsDisposed Then

                For Each row As DataGridViewRow In dgvFpSyncStudents.Rows
                    If row.IsNewRow Then Continue For

                    row.Height = 23
                    row.Resizable = DataGridViewTriState.False

                    If row.Cells("SelectStudent").Value IsNot Nothing AndAlso
                       Convert.ToBoolean(row.Cells("SelectStudent").Value) Then

                        row.Cells("ReviewStatus").Value = "تم الإرسال — يحتاج مراجعة"

                    End If
                Next

                dgvFpSyncStudents.Invalidate()
                dgvFpSyncStudents.Refresh()

            End If

            ' The summary always lists devices, students, successes and templates sent. Each other
            ' count is added only when it is non-zero.
            Dim message As String =
                    "اكتملت عملية الإرسال" & vbCrLf & vbCrLf &
                    "الأجهزة: " & connectedDevices.Count.ToString() & vbCrLf &
                    "الطلاب: " & selectedStudents.Count.ToString() & vbCrLf &
                    "تم بنجاح: " & successCount.ToString() & vbCrLf &
                    "البصمات المرسلة: " & sentTemplateCount.ToString()


            If partialCount > 0 Then
                message &= vbCrLf &
                           "تم جزئيًا: " & partialCount.ToString()
            End If

            If failedCount > 0 Then
                message &= vbCrLf &
                           "فشل: " & failedCount.ToString()
            End If

            If failedTemplateCount > 0 Then
                message &= vbCrLf &
                           "بصمات لم تُرسل: " & failedTemplateCount.ToString()
            End If

            If noTemplateCount > 0 Then
                message &= vbCrLf &
                           "طلاب بدون بصمات: " & noTemplateCount.ToString()
            End If

            If invalidIdentityCount > 0 Then
                message &= vbCrLf &
                           "هويات غير صحيحة: " & invalidIdentityCount.ToString()
            End If

            ' The run is reported as a success if any pair fully or partially synced, even when
            ' others failed.
            If successCount > 0 OrElse
               partialCount > 0 Then

                AppMsg.Success(message)

            Else

                AppMsg.Error(message)

            End If

        Catch ex As Exception
            AppMsg.Error("تعذر إكمال مزامنة الأجهزة:" & vbCrLf & ex.Message)

        Finally
            ' The cursor and device summary are restored in Finally, so an aborted run still
            ' updates the screen.
            Cursor.Current = Cursors.Default
            UpdateFpSyncSummary()
        End Try
    End Sub

    ''' <summary>
    ''' Returns, per ContactID, a map from finger index to template text, holding only the newest
    ''' active template for each contact and finger. Contacts with no usable template have no entry.
    ''' Passing Nothing for contactIds loads every contact.
    ''' </summary>
    Private Function LoadFpSyncTemplates(contactIds As HashSet(Of Integer)) _
                        As Dictionary(Of Integer, Dictionary(Of Integer, String))

        Dim templates As New Dictionary(Of Integer, Dictionary(Of Integer, String))()

        Using con As New SqlConnection(ConnectionString)
            con.Open()

            ' ROW_NUMBER keeps the latest row per ContactID and FingerIndex by RegisteredAt, with
            ' StudentFingerprintID breaking ties. A NULL IsActive counts as active, and NULL
            ' template data is excluded.
            Dim sql As String =
                    ";WITH RankedTemplates AS (" &
                    "SELECT ContactID, FingerIndex, TemplateData, " &
                    "ROW_NUMBER() OVER (PARTITION BY ContactID, FingerIndex " &
                    "ORDER BY RegisteredAt DESC, StudentFingerprintID DESC) AS RowNumber " &
                    "FROM StudentFingerprints " &
                    "WHERE ISNULL(IsActive, 1) = 1 " &
                    "AND TemplateData IS NOT NULL" &
                    ") " &
                    "SELECT ContactID, FingerIndex, TemplateData " &
                    "FROM RankedTemplates " &
                    "WHERE RowNumber = 1"

            Using cmd As New SqlCommand(sql, con)
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim contactId As Integer = Convert.ToInt32(reader("ContactID"))

                        ' The contact filter is applied while reading rows, so the query itself
                        ' returns templates for all contacts.
                        If contactIds IsNot Nothing AndAlso
                           Not contactIds.Contains(contactId) Then Continue While

                        Dim fingerIndex As Integer = Convert.ToInt32(reader("FingerIndex"))
                        ' TemplateData is read as bytes and decoded as UTF-8 into the string form
                        ' that SetUserTmpExStr receives.
                        Dim templateBytes As Byte() = CType(reader("TemplateData"), Byte())
                        Dim templateData As String =
                                System.Text.Encoding.UTF8.GetString(templateBytes)

                        If Not templates.ContainsKey(contactId) Then
                            templates.Add(
                                contactId,
                                New Dictionary(Of Integer, String)()
                            )
                        End If

                        ' The indexer assignment means a repeated contact and finger pair would
                        ' keep the last row read rather than throw. The query already yields one
                        ' row per pair.
                        templates(contactId)(fingerIndex) = templateData
                    End While
                End Using
            End Using
        End Using

        Return templates
    End Function

    ''' <summary>
    ''' Compares each connected selected device against all program students. It produces rows for
    ''' students only in the program, users only on the device, exact matches and mismatches, and
    ''' saves each as PROGRAM_ONLY, DEVICE_ONLY, MATCH or DIFFERENT.
    ''' </summary>
    Private Sub CompareSelectedFpSyncDevices()
        Dim selectedDevices As List(Of StudentFingerprintDeviceItem) = GetSelectedFpSyncDevices()

        If selectedDevices.Count = 0 Then
            AppMsg.Warning("حدد جهازًا واحدًا على الأقل للمراجعة")
            Return
        End If

        ConnectSelectedFpSyncDevices(
                ignoreErrors:=False, showMessage:=True)

        Dim connectedDevices As New List(Of StudentFingerprintDeviceItem)()

        For Each device As StudentFingerprintDeviceItem In selectedDevices
            If fpSyncConnections.ContainsKey(device.DeviceID) Then
                connectedDevices.Add(device)
            End If
        Next

        ' No comparison is attempted when none of the selected devices connected.
        If connectedDevices.Count = 0 Then
            AppMsg.Error("تعذر الاتصال بأي جهاز للمراجعة")
            Return
        End If

        ' Students are keyed by the same string ID that device users are keyed by, and that key is
        ' what matching uses below.
        Dim programStudents = LoadAllFpSyncStudents()
        Dim contactIds As New HashSet(Of Integer)()

        For Each item As KeyValuePair(Of String, FpSyncStudent) In programStudents
            contactIds.Add(item.Value.ContactID)
        Next

        Dim templates = LoadFpSyncTemplates(contactIds)

        For Each item As KeyValuePair(Of String, FpSyncStudent) In programStudents
            If templates.ContainsKey(item.Value.ContactID) Then
                item.Value.Templates = templates(item.Value.ContactID)
            End If
        Next

        Dim comparisonTable = CreateFpSyncComparisonTable()
        ' These counters accumulate across devices. For each student, match counts the devices
        ' that hold it, and exact counts the devices where the data also matched. Both go to
        ' UpdateFpSyncReviewSummary together with the device count.
        Dim studentMatchCount As New Dictionary(Of String, Integer)()
        Dim studentExactCount As New Dictionary(Of String, Integer)()

        For Each key As String In programStudents.Keys
            studentMatchCount.Add(key, 0)
            studentExactCount.Add(key, 0)
        Next

        Cursor.Current = Cursors.WaitCursor

        Try
            For Each device As StudentFingerprintDeviceItem In connectedDevices
                Dim sdk As zkemkeeper.CZKEM = fpSyncConnections(device.DeviceID)
                Dim deviceUsers = ReadFpSyncDeviceUsers(sdk, device.MachineNumber)
                ' pending starts as a case-insensitive copy of the device users. Each matched ID
                ' is removed, so whatever remains afterwards exists only on the device.
                Dim pending As New Dictionary(Of String, FpSyncDeviceUser)(deviceUsers, StringComparer.OrdinalIgnoreCase)

                For Each studentEntry As KeyValuePair(Of String, FpSyncStudent) In programStudents
                    Dim id As String = studentEntry.Key
                    Dim student As FpSyncStudent = studentEntry.Value

                    If Not deviceUsers.ContainsKey(id) Then
                        comparisonTable.Rows.Add(device.DeviceName, id, student.StudentName, "", student.Templates.Count, 0, "موجود في البرنامج فقط", "الطالب غير موجود داخل الجهاز")
                        SaveFpSyncResult(student.ContactID, id, device.DeviceID, student.Templates.Count, 0, "PROGRAM_ONLY", "الطالب غير موجود داخل الجهاز")
                    Else
                        studentMatchCount(id) += 1
                        Dim deviceUser = deviceUsers(id)
                        pending.Remove(id)
                        Dim differences As String = ""

                        ' When the comparison reports a difference, the text left in differences
                        ' is what is shown and saved for that row.
                        If CompareFpSyncStudent(student, deviceUser, differences) Then
                            studentExactCount(id) += 1
                            comparisonTable.Rows.Add(device.DeviceName, id, student.StudentName, deviceUser.UserName, student.Templates.Count, deviceUser.Templates.Count, "موجود في البرنامج والجهاز", "البيانات والبصمات متطابقة")
                            SaveFpSyncResult(student.ContactID, id, device.DeviceID, student.Templates.Count, deviceUser.Templates.Count, "MATCH", "")
                        Else
                            comparisonTable.Rows.Add(device.DeviceName, id, student.StudentName, deviceUser.UserName, student.Templates.Count, deviceUser.Templates.Count, "بياناته مختلفة", differences)
                            SaveFpSyncResult(student.ContactID, id, device.DeviceID, student.Templates.Count, deviceUser.Templates.Count, "DIFFERENT", differences)
                        End If
                    End If
                Next

                ' Device-only users have no program contact, so their result is saved with no
                ' ContactID and zero program templates.
                For Each deviceOnlyEntry As KeyValuePair(Of String, FpSyncDeviceUser) In pending
                    Dim deviceUser As FpSyncDeviceUser = deviceOnlyEntry.Value
                    comparisonTable.Rows.Add(device.DeviceName, deviceOnlyEntry.Key, "", deviceUser.UserName, 0, deviceUser.Templates.Count, "موجود في الجهاز فقط", "لا يوجد طالب مطابق في قاعدة البرنامج")
                    SaveFpSyncResult(Nothing, deviceOnlyEntry.Key, device.DeviceID, 0, deviceUser.Templates.Count, "DEVICE_ONLY", "لا يوجد طالب مطابق في قاعدة البرنامج")
                Next

                ' The device's grid row shows the number of users just read. This stays silent
                ' when the device has no row.
                Dim row As DataGridViewRow = FindFpSyncDeviceRow(device.DeviceID)
                If row IsNot Nothing Then row.Cells(
                    "DeviceUserCount").Value = deviceUsers.Count
                Application.DoEvents()
            Next

            ' The summary and results window are shown only after every device has been read. An
            ' exception on any device skips both and reports an error instead.
            UpdateFpSyncReviewSummary(studentMatchCount, studentExactCount, connectedDevices.Count)
            ShowFpSyncComparisonResults(comparisonTable,
                                        connectedDevices.Count)
        Catch ex As Exception
            AppMsg.Error("تعذر إكمال مراجعة الأجهزة:" & vbCrLf &
                         ex.Message)
        Finally
            Cursor.Current = Cursors.Default
            UpdateFpSyncSummary()
        End Try
    End Sub
End Class
