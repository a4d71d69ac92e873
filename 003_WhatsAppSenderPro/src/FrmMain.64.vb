' Handles the student fingerprint enrollment window: enrolling, re-enrolling and deleting a
' student's fingers on the attendance device, and storing each template in the StudentFingerprints
' table. StartStudentFingerEnrollment starts capture on the device. The SDK's enroll event stores
' the reported finger in pending fields and hands off to a UI timer. The timer polls the device
' for the template and passes it to CompleteStudentFingerprintEnrollment, which asks the user and
' saves after a duplicate check against every stored template. The busy flag, the
' registered-finger set and the replacement backup fields are shared state across these steps.
' ClearFailedStudentFingerprintEnrollment is the single rollback path that puts the device and
' that set back to a consistent state.
Imports System.Data.SqlClient

Partial Public Class FrmMain
    Inherits Form

    ' ========================Fingerprint attendance SDK===============================

    Private Sub EnsureStudentFingerprintEnrollFormVisible()

        ' Brings the enroll window back after message boxes or cleanup, restoring it first if
        ' minimized. Any exception from a window that is closing is swallowed so callers in
        ' failure paths never throw from here.
        If studentFingerprintEnrollForm IsNot Nothing AndAlso Not studentFingerprintEnrollForm.IsDisposed Then
            Try
                If studentFingerprintEnrollForm.WindowState = FormWindowState.Minimized Then
                    studentFingerprintEnrollForm.WindowState = FormWindowState.Normal
                End If
                studentFingerprintEnrollForm.BringToFront()
                studentFingerprintEnrollForm.Activate()
            Catch
            End Try
        End If

    End Sub


    ' ===== نافذة تسجيل البصمات =====

    Private Sub StartStudentFingerEnrollment(ByVal fingerIndex As Integer)

        ' The window is surfaced before the connection check so the disconnect message below is
        ' seen. The check runs before any state changes, so nothing needs undoing when it fails.
        HideStudentFingerprintInlineActionPanel()
        EnsureStudentFingerprintEnrollFormVisible()

        If fingerprintSdk Is Nothing OrElse Not fingerprintSdkConnected Then
            If studentFingerprintEnrollStatus IsNot Nothing AndAlso Not studentFingerprintEnrollStatus.IsDisposed Then
                studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(210, 55, 65)
                studentFingerprintEnrollStatus.Text = "انقطع الاتصال بجهاز البصمة"
            End If

            EnsureStudentFingerprintEnrollFormVisible()
            Exit Sub
        End If

        studentFingerprintSelectedFingerIndex = fingerIndex
        ' Re-enrolling a finger already in the registered set counts as a replacement. The stored
        ' database template is kept as a backup, so a cancelled or failed capture can put the old
        ' finger back on the device through ClearFailedStudentFingerprintEnrollment.
        studentFingerprintReplacingExisting = studentFingerprintRegisteredFingers.Contains(fingerIndex)
        studentFingerprintReplacementBackupTemplate = ""
        studentFingerprintReplacementBackupFingerIndex = -1

        If studentFingerprintReplacingExisting Then
            ' An empty string comes back when no active row exists or the read fails. The rollback
            ' check on Trim() <> "" then treats it as having no backup.
            studentFingerprintReplacementBackupTemplate = GetStudentFingerprintTemplateFromDatabase(
                studentFingerprintModalNationalId,
                studentFingerprintModalDeviceId,
                fingerIndex
            )
            studentFingerprintReplacementBackupFingerIndex = fingerIndex
        End If

        ' The busy flag blocks deletes while a capture is in progress. Every failure branch below
        ' clears it again, and success clears it in CompleteStudentFingerprintEnrollment.
        studentFingerprintEnrollmentBusy = True
        UpdateStudentFingerHotspots()
        studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(35, 105, 190)
        studentFingerprintEnrollStatus.Text = "ضع " & GetStudentFingerName(fingerIndex) & " على الجهاز ثلاث مرات"

        Try
            ' Any template the device already holds for this finger is removed before capture. The
            ' device user is then created or updated with empty name and password fields so
            ' StartEnrollEx has a user to attach the finger to.
            fingerprintSdk.SSR_DeleteEnrollData(studentFingerprintModalMachineNumber, studentFingerprintModalNationalId, fingerIndex)
            fingerprintSdk.SSR_SetUserInfo(studentFingerprintModalMachineNumber, studentFingerprintModalNationalId, "", "", 0, True)

            ' The ID is passed as stored, so leading zeros are kept and it matches the device user
            ' created above. The template is later read back using the enroll number the SDK
            ' event reports, not the ID stored on this form.
            If Not fingerprintSdk.StartEnrollEx(studentFingerprintModalNationalId, fingerIndex, 1) Then
                ' A refused start runs the same rollback as a later failure, so a replaced finger
                ' gets its backup template restored to the device.
                studentFingerprintEnrollmentBusy = False
                ClearFailedStudentFingerprintEnrollment(fingerIndex)
                studentFingerprintSelectedFingerIndex = -1
                UpdateStudentFingerHotspots()
                studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(210, 55, 65)
                studentFingerprintEnrollStatus.Text = "فشل بدء تسجيل البصمة" & GetFingerprintSdkErrorSuffix()
            End If
        Catch ex As Exception
            studentFingerprintEnrollmentBusy = False
            ClearFailedStudentFingerprintEnrollment(fingerIndex)
            studentFingerprintSelectedFingerIndex = -1
            UpdateStudentFingerHotspots()
            studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(210, 55, 65)
            studentFingerprintEnrollStatus.Text = "تعذر بدء التسجيل: " & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' The SDK's enroll event handler. It only records which user, finger and flag were reported
    ''' and resets the retry counter. The template itself is read later on the UI thread, because
    ''' the timer and the status label must be touched from the thread that owns the form.
    ''' </summary>
    Private Sub StudentFingerprint_OnEnrollFingerEx(ByVal enrollNumber As String,
                                                   ByVal fingerIndex As Integer,
                                                   ByVal flag As Integer,
                                                   ByVal templateLength As Integer)

        studentFingerprintPendingEnrollNumber = enrollNumber
        studentFingerprintPendingFingerIndex = fingerIndex
        studentFingerprintPendingFlag = flag
        studentFingerprintTemplateAttempts = 0

        ' BeginInvoke queues the work instead of blocking the SDK's calling thread while the UI
        ' thread handles it.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(AddressOf BeginStudentFingerprintTemplateRead))
        Else
            BeginStudentFingerprintTemplateRead()
        End If

    End Sub

    Private Sub BeginStudentFingerprintTemplateRead()

        ' If the user closed the enroll window before the event arrived, only the busy flag is
        ' released and no template read is scheduled.
        If studentFingerprintEnrollForm Is Nothing OrElse studentFingerprintEnrollForm.IsDisposed Then
            studentFingerprintEnrollmentBusy = False
            Exit Sub
        End If

        studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(245, 124, 0)
        studentFingerprintEnrollStatus.Text = "تم التقاط الإصبع، جارٍ تجهيز البصمة..."

        ' The timer is created and its Tick handler attached only once, so repeated enrollments do
        ' not stack handlers. Stop followed by Start restarts the full 700 ms wait even if a
        ' previous read was still counting down.
        If studentFingerprintTemplateTimer Is Nothing Then
            studentFingerprintTemplateTimer = New Timer()
            studentFingerprintTemplateTimer.Interval = 700
            AddHandler studentFingerprintTemplateTimer.Tick, AddressOf StudentFingerprintTemplateTimer_Tick
        End If

        studentFingerprintTemplateTimer.Stop()
        studentFingerprintTemplateTimer.Start()

    End Sub

    ''' <summary>
    ''' Polls the device for the newly captured template. The counter goes up before the check, so
    ''' ticks 1 to 5 restart the timer and tick 6 gives up. That is at most six reads, the first 700
    ''' ms after the event, for about 4.2 seconds in total.
    ''' </summary>
    Private Sub StudentFingerprintTemplateTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)

        ' Stopping first keeps the timer from firing again while the SDK calls below block. Each
        ' retry branch restarts it explicitly.
        studentFingerprintTemplateTimer.Stop()
        studentFingerprintTemplateAttempts += 1

        Try
            If fingerprintSdk Is Nothing OrElse Not fingerprintSdkConnected Then
                FinishStudentFingerprintTemplateFailure("انقطع الاتصال بالجهاز")
                Exit Sub
            End If

            ' Both bulk reads run before every lookup, the same order
            ' StudentFingerprintExistsOnDevice uses before calling GetUserTmpExStr.
            fingerprintSdk.ReadAllUserID(studentFingerprintModalMachineNumber)
            fingerprintSdk.ReadAllTemplate(studentFingerprintModalMachineNumber)

            Dim templateData As String = ""
            Dim templateLength As Integer = 0
            Dim flag As Integer = studentFingerprintPendingFlag

            ' Success needs all three conditions: the call returns True, it reports a positive
            ' length and it gives non-blank text. An empty result counts as not ready yet and is
            ' retried, not treated as an error.
            If fingerprintSdk.GetUserTmpExStr(studentFingerprintModalMachineNumber, studentFingerprintPendingEnrollNumber, studentFingerprintPendingFingerIndex, flag, templateData, templateLength) AndAlso
               templateLength > 0 AndAlso templateData.Trim() <> "" Then
                CompleteStudentFingerprintEnrollment(studentFingerprintPendingFingerIndex, templateData)
                Exit Sub
            End If

            If studentFingerprintTemplateAttempts < 6 Then
                studentFingerprintTemplateTimer.Start()
            Else
                FinishStudentFingerprintTemplateFailure("فشل الحصول على قالب البصمة من الجهاز")
            End If

        Catch ex As Exception
            ' Exceptions get the same retry budget as empty reads. Only the sixth failure reports
            ' the exception text.
            If studentFingerprintTemplateAttempts < 6 Then
                studentFingerprintTemplateTimer.Start()
            Else
                FinishStudentFingerprintTemplateFailure("تعذر قراءة قالب البصمة: " & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Runs once the device has yielded a template. The finger is shown as registered and the
    ''' window repainted before the modal confirmation, so the user sees the result while deciding.
    ''' </summary>
    Private Sub CompleteStudentFingerprintEnrollment(ByVal fingerIndex As Integer, ByVal templateData As String)

        studentFingerprintEnrollmentBusy = False
        studentFingerprintRegisteredFingers.Add(fingerIndex)
        UpdateStudentFingerHotspots()
        studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(46, 125, 50)
        studentFingerprintEnrollStatus.Text = "تم تسجيل " & GetStudentFingerName(fingerIndex) & " بنجاح"
        studentFingerprintEnrollForm.Refresh()
        EnsureStudentFingerprintEnrollFormVisible()

        Dim dr As DialogResult = AppMsg.Confirm(
            "تم تسجيل " & GetStudentFingerName(fingerIndex) & " بنجاح." & vbCrLf & vbCrLf &
            "هل تريد حفظ البصمة في الجهاز وقاعدة البيانات؟"
        )

        EnsureStudentFingerprintEnrollFormVisible()

        ' Saving also runs the duplicate check, so a template already stored for any other row is
        ' rejected here. In that case SaveStudentFingerprintTemplate leaves its own status text,
        ' and the rollback below removes the capture from the device.
        If dr = DialogResult.Yes Then
            If SaveStudentFingerprintTemplate(studentFingerprintModalContactId,
                                              studentFingerprintModalNationalId,
                                              studentFingerprintModalDeviceId,
                                              fingerIndex,
                                              templateData) Then

                studentFingerprintEnrollStatus.Text = "تم حفظ " & GetStudentFingerName(fingerIndex) & " — اختر إصبعًا آخر"
                ' After a successful save the backup is discarded. The new template is now the
                ' stored one, so no later rollback may restore the old finger.
                studentFingerprintReplacingExisting = False
                studentFingerprintReplacementBackupTemplate = ""
                studentFingerprintReplacementBackupFingerIndex = -1
            Else
                ClearFailedStudentFingerprintEnrollment(fingerIndex)
                UpdateStudentFingerHotspots()
            End If
        Else
            ' Declining the save is handled like a failed capture: the new template is deleted
            ' from the device, and for a re-enrollment the previous template is written back.
            ClearFailedStudentFingerprintEnrollment(fingerIndex)
            UpdateStudentFingerHotspots()
            studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(70, 80, 95)
            studentFingerprintEnrollStatus.Text = "تم إلغاء الحفظ — اختر إصبعًا آخر"
        End If

        ' The counter and selection are synced on every branch, because
        ' ClearFailedStudentFingerprintEnrollment may have added or removed the finger.
        selectedStudentFingerprintCount = studentFingerprintRegisteredFingers.Count
        studentFingerprintSelectedFingerIndex = -1
        UpdateStudentFingerHotspots()

    End Sub

    ''' <summary>
    ''' Shared exit for a template read that ran out of retries or lost the device. The busy flag is
    ''' released first so the user can act again whatever happens below.
    ''' </summary>
    Private Sub FinishStudentFingerprintTemplateFailure(ByVal messageText As String)

        studentFingerprintEnrollmentBusy = False

        Dim failedFingerIndex As Integer = studentFingerprintSelectedFingerIndex
        ' The finger selected in the window is preferred. The index reported by the SDK event is
        ' the fallback, and when both are -1 no device cleanup is attempted.
        If failedFingerIndex < 0 Then failedFingerIndex = studentFingerprintPendingFingerIndex

        If failedFingerIndex >= 0 Then
            ClearFailedStudentFingerprintEnrollment(failedFingerIndex)
        End If
        studentFingerprintSelectedFingerIndex = -1

        ' Unlike most paths, the status label is checked for Nothing here because this can run
        ' from the timer after the window state has changed.
        If studentFingerprintEnrollStatus IsNot Nothing Then
            studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(210, 55, 65)
            studentFingerprintEnrollStatus.Text = messageText
        End If
        UpdateStudentFingerHotspots()

    End Sub

    ''' <summary>
    ''' Rollback for a capture that will not be kept. The device copy is always deleted and its
    ''' result ignored. Then, when a backup exists for this same finger, it is written back and the
    ''' finger stays in the registered set. Otherwise the finger is removed from the set.
    ''' </summary>
    Private Sub ClearFailedStudentFingerprintEnrollment(ByVal fingerIndex As Integer)
        DeleteStudentFingerprintFromDevice(studentFingerprintModalNationalId, fingerIndex, studentFingerprintModalMachineNumber)

        If studentFingerprintReplacingExisting AndAlso
           studentFingerprintReplacementBackupFingerIndex = fingerIndex AndAlso
           studentFingerprintReplacementBackupTemplate.Trim() <> "" Then

            If RestoreStudentFingerprintTemplateToDevice(studentFingerprintModalNationalId,
                                                         fingerIndex,
                                                         studentFingerprintModalMachineNumber,
                                                         studentFingerprintReplacementBackupTemplate) Then
                ' The finger stays in the set whether or not the restore worked, because its
                ' database row was never touched. Only the device is missing the template, which
                ' the warning text below reports.
                studentFingerprintRegisteredFingers.Add(fingerIndex)
            Else
                studentFingerprintRegisteredFingers.Add(fingerIndex)
                If studentFingerprintEnrollStatus IsNot Nothing AndAlso Not studentFingerprintEnrollStatus.IsDisposed Then
                    studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(245, 124, 0)
                    studentFingerprintEnrollStatus.Text = "تم إلغاء إعادة التسجيل، والقالب القديم محفوظ في القاعدة لكن تعذر إعادته للجهاز الآن"
                End If
            End If
        Else
            studentFingerprintRegisteredFingers.Remove(fingerIndex)
        End If

        ' Replacement state is cleared on every call, so a second rollback cannot restore the same
        ' backup twice.
        studentFingerprintReplacingExisting = False
        studentFingerprintReplacementBackupTemplate = ""
        studentFingerprintReplacementBackupFingerIndex = -1
        selectedStudentFingerprintCount = studentFingerprintRegisteredFingers.Count
    End Sub

    ''' <summary>
    ''' Ignored while a capture or another delete is running. With the USB reader only the database
    ''' row is removed; otherwise the device copy is removed first, and the database row only after
    ''' that succeeds.
    ''' </summary>
    Private Sub DeleteStudentRegisteredFingerprint(ByVal fingerIndex As Integer)

        If studentFingerprintEnrollmentBusy Then Exit Sub

        HideStudentFingerprintInlineActionPanel()
        EnsureStudentFingerprintEnrollFormVisible()

        Dim dr As DialogResult
        If studentFingerprintUseUsbReader Then
            dr = AppMsg.Confirm(
                "هل تريد حذف بصمة " & GetStudentFingerName(fingerIndex) & "؟" & vbCrLf & vbCrLf &
                "سيتم حذفها من قاعدة البيانات."
            )
        Else
            dr = AppMsg.Confirm(
                "هل تريد حذف بصمة " & GetStudentFingerName(fingerIndex) & "؟" & vbCrLf & vbCrLf &
                "سيتم حذفها من الجهاز ومن قاعدة البيانات."
            )
        End If

        EnsureStudentFingerprintEnrollFormVisible()

        ' Exit Sub here leaves before the Try, so the Finally below does not run and the busy flag
        ' has not been set yet.
        If dr <> DialogResult.Yes Then Exit Sub

        studentFingerprintEnrollmentBusy = True
        studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(245, 124, 0)
        studentFingerprintEnrollStatus.Text = "جارٍ حذف " & GetStudentFingerName(fingerIndex) & "..."

        Try
            ' A finger already missing from the device counts as deleted, so a row left behind in
            ' the database can still be cleaned up.
            If Not studentFingerprintUseUsbReader AndAlso
               Not TryDeleteStudentFingerprintFromDeviceOrAlreadyMissing(studentFingerprintModalNationalId,
                                                                         fingerIndex,
                                                                         studentFingerprintModalMachineNumber) Then
                studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(210, 55, 65)
                studentFingerprintEnrollStatus.Text = "تعذر حذف البصمة من الجهاز" & GetFingerprintSdkErrorSuffix()
                ' Exit Sub inside the Try still runs the Finally, which clears the busy flag and
                ' refreshes the hotspots.
                Exit Sub
            End If

            If Not DeleteStudentFingerprintRecordFromDatabase(studentFingerprintModalNationalId, studentFingerprintModalDeviceId, fingerIndex, True) Then
                studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(210, 55, 65)
                studentFingerprintEnrollStatus.Text = "تعذر حذف البصمة من قاعدة البيانات"
                Exit Sub
            End If

            studentFingerprintRegisteredFingers.Remove(fingerIndex)

            ' If this finger had a pending replacement backup, it is dropped so a later rollback
            ' cannot write a deleted finger back to the device.
            If studentFingerprintReplacementBackupFingerIndex = fingerIndex Then
                studentFingerprintReplacementBackupTemplate = ""
                studentFingerprintReplacementBackupFingerIndex = -1
            End If

            selectedStudentFingerprintCount = studentFingerprintRegisteredFingers.Count
            studentFingerprintSelectedFingerIndex = -1
            UpdateStudentFingerHotspots()

            studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(46, 125, 50)
            studentFingerprintEnrollStatus.Text = "تم حذف " & GetStudentFingerName(fingerIndex) & " — يمكنك تسجيلها من جديد"

        Catch ex As Exception
            studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(210, 55, 65)
            studentFingerprintEnrollStatus.Text = "تعذر حذف البصمة: " & ex.Message
        Finally
            studentFingerprintEnrollmentBusy = False

            ' The window may have been closed during the confirmation or the SDK calls, so the UI
            ' refresh runs only while it still exists.
            If studentFingerprintEnrollForm IsNot Nothing AndAlso Not studentFingerprintEnrollForm.IsDisposed Then
                UpdateStudentFingerHotspots()
                EnsureStudentFingerprintEnrollFormVisible()
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Hard-deletes the row or rows for this student, device and finger, whatever the IsActive
    ''' value. It returns True even when no row matched, so an already missing record counts as
    ''' deleted.
    ''' </summary>
    Private Function DeleteStudentFingerprintRecordFromDatabase(ByVal nationalId As String,
                                                               ByVal deviceId As Integer,
                                                               ByVal fingerIndex As Integer,
                                                               ByVal showErrorMessage As Boolean) As Boolean
        Try
            Using connection As New SqlConnection(ModuleConnection.ConnectionString)
                connection.Open()

                Dim query As String =
                    "DELETE FROM StudentFingerprints WHERE " &
                    "NationalID = @NationalID AND DeviceID = @DeviceID AND " &
                    "FingerIndex = @FingerIndex"

                Using command As New SqlCommand(query, connection)
                    command.Parameters.AddWithValue("@NationalID", nationalId)
                    command.Parameters.AddWithValue("@DeviceID", deviceId)
                    command.Parameters.AddWithValue("@FingerIndex", fingerIndex)
                    command.ExecuteNonQuery()
                End Using
            End Using
            Return True
        Catch ex As Exception
            If showErrorMessage Then
                AppMsg.Error("تعذر حذف بصمة الطالب من قاعدة البيانات:" & vbCrLf & ex.Message)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the active template for one finger. TemplateData holds the UTF-8 bytes of the template
    ''' text, so decoding gives back the same string the SDK produced. No row, a NULL value or any
    ''' error all give "", and a NULL IsActive counts as active.
    ''' </summary>
    Private Function GetStudentFingerprintTemplateFromDatabase(ByVal nationalId As String,
                                                              ByVal deviceId As Integer,
                                                              ByVal fingerIndex As Integer) As String
        Try
            Using connection As New SqlConnection(ModuleConnection.ConnectionString)
                connection.Open()

                Dim query As String =
                    "SELECT TOP 1 TemplateData FROM StudentFingerprints WHERE " &
                    "NationalID = @NationalID AND DeviceID = @DeviceID AND " &
                    "FingerIndex = @FingerIndex AND ISNULL(IsActive, 1) = 1"

                Using command As New SqlCommand(query, connection)
                    command.Parameters.AddWithValue("@NationalID", nationalId)
                    command.Parameters.AddWithValue("@DeviceID", deviceId)
                    command.Parameters.AddWithValue("@FingerIndex", fingerIndex)

                    Dim result = command.ExecuteScalar()
                    If result Is Nothing OrElse result Is DBNull.Value Then
                        Return ""
                    End If

                    Dim dbData As Byte() = CType(result, Byte())
                    Return System.Text.Encoding.UTF8.GetString(dbData)
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Checks whether the device currently holds a template for this user and finger. A
    ''' disconnected SDK or any exception gives False.
    ''' </summary>
    Private Function StudentFingerprintExistsOnDevice(ByVal nationalId As String, ByVal fingerIndex As Integer, ByVal machineNumber As Integer) As Boolean
        If fingerprintSdk Is Nothing OrElse Not fingerprintSdkConnected Then Return False

        Try
            fingerprintSdk.ReadAllUserID(machineNumber)
            fingerprintSdk.ReadAllTemplate(machineNumber)
            Dim flag As Integer = 0
            Dim templateData As String = ""
            Dim templateLength As Integer = 0
            Return fingerprintSdk.GetUserTmpExStr(machineNumber, nationalId, fingerIndex, flag, templateData, templateLength) AndAlso
                   templateLength > 0 AndAlso
                   templateData.Trim() <> ""
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes a saved template back to the device, re-creating the user entry first. The device is
    ''' disabled during the write and re-enabled in the Finally even when the write fails. The inner
    ''' Try keeps an enable error from replacing the result, and RefreshData runs only after a
    ''' successful write.
    ''' </summary>
    Private Function RestoreStudentFingerprintTemplateToDevice(ByVal nationalId As String,
                                                               ByVal fingerIndex As Integer,
                                                               ByVal machineNumber As Integer,
                                                               ByVal templateData As String) As Boolean
        If fingerprintSdk Is Nothing OrElse Not fingerprintSdkConnected Then Return False
        If String.IsNullOrWhiteSpace(templateData) Then Return False

        Try
            fingerprintSdk.EnableDevice(machineNumber, False)
            fingerprintSdk.SSR_SetUserInfo(machineNumber, nationalId, "", "", 0, True)
            Dim restored As Boolean = fingerprintSdk.SetUserTmpExStr(machineNumber, nationalId, fingerIndex, 1, templateData)
            If restored Then fingerprintSdk.RefreshData(machineNumber)
            Return restored
        Catch
            Return False
        Finally
            Try
                fingerprintSdk.EnableDevice(machineNumber, True)
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the finger is not on the device, so deletion proceeds idempotently. A read
    ''' error inside StudentFingerprintExistsOnDevice also yields False there, and this method
    ''' treats that the same as already missing.
    ''' </summary>
    Private Function TryDeleteStudentFingerprintFromDeviceOrAlreadyMissing(ByVal nationalId As String,
                                                                          ByVal fingerIndex As Integer,
                                                                          ByVal machineNumber As Integer) As Boolean
        If fingerprintSdk Is Nothing OrElse Not fingerprintSdkConnected Then Return False

        If Not StudentFingerprintExistsOnDevice(nationalId, fingerIndex, machineNumber) Then Return True

        Return TryDeleteStudentFingerprintFromDevice(nationalId, fingerIndex, machineNumber)
    End Function

    ''' <summary>
    ''' Removes one finger from the device and refreshes the device data only when the SDK reports
    ''' the delete succeeded. The result is False on no connection or an exception.
    ''' </summary>
    Private Function TryDeleteStudentFingerprintFromDevice(ByVal nationalId As String, ByVal fingerIndex As Integer, ByVal machineNumber As Integer) As Boolean
        If fingerprintSdk Is Nothing OrElse Not fingerprintSdkConnected Then Return False

        Try
            Dim deleted As Boolean = fingerprintSdk.SSR_DeleteEnrollData(machineNumber, nationalId, fingerIndex)
            If deleted Then
                fingerprintSdk.RefreshData(machineNumber)
            End If
            Return deleted
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Compares a new Base64 template with every other stored active template using the match
    ''' engine. It stops at the first score above zero and returns the owner's name, national ID,
    ''' finger and score through the ByRef outputs. The out values are reset first, so a False
    ''' result always leaves them empty or -1 or 0.
    ''' </summary>
    Private Function TryFindDuplicateStudentFingerprint(ByVal newTemplateBase64 As String,
                                                         ByVal currentContactId As Integer,
                                                         ByVal currentDeviceId As Integer,
                                                         ByVal currentFingerIndex As Integer,
                                                         ByRef duplicateStudentName As String,
                                                         ByRef duplicateNationalId As String,
                                                         ByRef duplicateFingerIndex As Integer,
                                                         Optional ByRef duplicateMatchScore As Integer = 0) As Boolean

        duplicateStudentName = ""
        duplicateNationalId = ""
        duplicateFingerIndex = -1
        duplicateMatchScore = 0

        If String.IsNullOrWhiteSpace(newTemplateBase64) Then Return False
        ' A missing match engine or undecodable input throws instead of returning False.
        ' SaveStudentFingerprintTemplate catches the exception and shows it as a save failure, so
        ' an unchecked template is not saved.
        If zk9500DbHandle = IntPtr.Zero Then
            Throw New InvalidOperationException("محرك مقارنة البصمات غير مهيأ.")
        End If

        Dim newTemplateBytes As Byte()
        Try
            newTemplateBytes = Convert.FromBase64String(newTemplateBase64.Trim())
        Catch
            Throw New InvalidOperationException("قالب البصمة الجديد غير صالح للمقارنة.")
        End Try

        Using connection As New SqlConnection(ModuleConnection.ConnectionString)
            connection.Open()

            ' The row being saved (same contact, device and finger) is excluded so re-enrolling a
            ' finger does not match its own old template. The LEFT JOIN keeps fingerprints whose
            ' contact row is gone, with an empty name.
            Dim query As String =
                "SELECT SF.ContactID, SF.DeviceID, SF.FingerIndex, SF.NationalID, " &
                "SF.TemplateData, ISNULL(C.FullName, N'') AS StudentName " &
                "FROM StudentFingerprints SF " &
                "LEFT JOIN WhatsAppContacts C ON C.ContactID = SF.ContactID " &
                "WHERE ISNULL(SF.IsActive, 1) = 1 " &
                "AND SF.TemplateData IS NOT NULL " &
                "AND DATALENGTH(SF.TemplateData) > 0 " &
                "AND NOT (SF.ContactID = @CurrentContactID " &
                "AND SF.DeviceID = @CurrentDeviceID " &
                "AND SF.FingerIndex = @CurrentFingerIndex)"

            Using command As New SqlCommand(query, connection)
                command.Parameters.AddWithValue("@CurrentContactID", currentContactId)
                command.Parameters.AddWithValue("@CurrentDeviceID", currentDeviceId)
                command.Parameters.AddWithValue("@CurrentFingerIndex", currentFingerIndex)

                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        If reader("TemplateData") Is DBNull.Value Then Continue While

                        Dim dbTemplateBytes As Byte() = CType(reader("TemplateData"), Byte())
                        If dbTemplateBytes Is Nothing OrElse dbTemplateBytes.Length = 0 Then Continue While

                        ' Stored rows hold UTF-8 text of Base64, so the bytes are decoded twice:
                        ' first to text, then from Base64 to the raw template that DBMatch
                        ' compares.
                        Dim dbTemplateBase64 As String = System.Text.Encoding.UTF8.GetString(dbTemplateBytes).Trim()
                        If dbTemplateBase64 = "" Then Continue While

                        Dim existingTemplateBytes As Byte()
                        Try
                            existingTemplateBytes = Convert.FromBase64String(dbTemplateBase64)
                        Catch
                            ' A corrupt row or a match error skips only that row instead of
                            ' stopping the whole scan.
                            Continue While
                        End Try

                        Dim matchScore As Integer
                        Try
                            matchScore = Convert.ToInt32(InvokeZk9500Sdk("DBMatch", New Object() {zk9500DbHandle, newTemplateBytes, existingTemplateBytes}))
                        Catch
                            Continue While
                        End Try

                        If matchScore > 0 Then
                            duplicateStudentName = reader("StudentName").ToString()
                            duplicateNationalId = reader("NationalID").ToString()
                            duplicateFingerIndex = Convert.ToInt32(reader("FingerIndex"))
                            duplicateMatchScore = matchScore
                            Return True
                        End If
                    End While
                End Using
            End Using
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Runs the duplicate check, then upserts the row. Any exception, including those thrown by the
    ''' duplicate check, shows one error and returns False, so callers treat every failure the same
    ''' way.
    ''' </summary>
    Private Function SaveStudentFingerprintTemplate(ByVal contactId As Integer, ByVal nationalId As String, ByVal deviceId As Integer, ByVal fingerIndex As Integer, ByVal templateData As String) As Boolean
        Try
            Dim dbHandleOpened As Boolean = False
            Try
                ' The Finally frees the match engine handle only when dbHandleOpened ends up True
                ' and zeroes the field, so a handle this call did not open is left for its owner.
                EnsureZk9500MatchEngine(dbHandleOpened)

                Dim duplicateStudentName As String = ""
                Dim duplicateNationalId As String = ""
                Dim duplicateFingerIndex As Integer = -1
                Dim duplicateMatchScore As Integer = 0

                If TryFindDuplicateStudentFingerprint(templateData,
                                                      contactId,
                                                      deviceId,
                                                      fingerIndex,
                                                      duplicateStudentName,
                                                      duplicateNationalId,
                                                      duplicateFingerIndex,
                                                      duplicateMatchScore) Then

                    Dim duplicateFingerName As String = GetStudentFingerName(duplicateFingerIndex)

                    If studentFingerprintEnrollStatus IsNot Nothing Then
                        studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(198, 40, 40)

                        ' The two rejection messages distinguish the same student having this
                        ' print on another finger from another student owning it.
                        If duplicateNationalId.Trim() = nationalId.Trim() Then
                            studentFingerprintEnrollStatus.Text =
                                "رفض الحفظ: هذه البصمة مسجلة لنفس الطالب على " & duplicateFingerName
                        Else
                            studentFingerprintEnrollStatus.Text =
                                "رفض الحفظ: البصمة مسجلة للطالب " & duplicateStudentName & " — " & duplicateFingerName
                        End If
                    End If

                    EnsureStudentFingerprintEnrollFormVisible()

                    Return False
                End If

            Finally
                If dbHandleOpened AndAlso zk9500DbHandle <> IntPtr.Zero Then
                    Try
                        InvokeZk9500Sdk("DBFree", New Object() {zk9500DbHandle})
                    Catch
                    End Try
                    zk9500DbHandle = IntPtr.Zero
                End If
            End Try

            ' The template text is stored as UTF-8 bytes, which is what
            ' GetStudentFingerprintTemplateFromDatabase and the duplicate scan decode.
            Dim templateBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(templateData)

            Using connection As New SqlConnection(ModuleConnection.ConnectionString)
                connection.Open()

                ' An existing row for the same device, national ID and finger is overwritten and
                ' reactivated. Otherwise a new active row is inserted, so each key has one row
                ' after saving.
                Dim query As String =
                    "IF EXISTS (SELECT 1 FROM StudentFingerprints WHERE " &
                    "DeviceID = @DeviceID AND NationalID = @NationalID AND FingerIndex = @FingerIndex) " &
                    "BEGIN " &
                    "UPDATE StudentFingerprints SET " &
                    "ContactID = @ContactID, TemplateData = @TemplateData, " &
                    "RegisteredAt = GETDATE(), IsActive = 1 " &
                    "WHERE DeviceID = @DeviceID AND NationalID = @NationalID AND FingerIndex = @FingerIndex " &
                    "END " &
                    "ELSE " &
                    "BEGIN " &
                    "INSERT INTO StudentFingerprints " &
                    "(ContactID, NationalID, DeviceID, FingerIndex, TemplateData, RegisteredAt, IsActive) " &
                    "VALUES " &
                    "(@ContactID, @NationalID, @DeviceID, @FingerIndex, @TemplateData, GETDATE(), 1) " &
                    "END"

                Using command As New SqlCommand(query, connection)
                    command.Parameters.AddWithValue("@ContactID", contactId)
                    command.Parameters.AddWithValue("@NationalID", nationalId)
                    command.Parameters.AddWithValue("@DeviceID", deviceId)
                    command.Parameters.AddWithValue("@FingerIndex", fingerIndex)
                    ' The parameter is typed VarBinary with the exact byte length, so the bytes
                    ' are sent as binary instead of a type inferred by AddWithValue.
                    Dim templateParameter As SqlParameter =
                        command.Parameters.Add("@TemplateData",
                                               SqlDbType.VarBinary,
                                               templateBytes.Length)
                    templateParameter.Value = templateBytes
                    command.ExecuteNonQuery()
                End Using
            End Using
            Return True

        Catch ex As Exception
            AppMsg.Error("فشل حفظ بصمة الطالب:" & vbCrLf & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the finger indexes with active templates for one student and device into the set the
    ''' hotspots are drawn from. On a database error a message is shown and the indexes read so far
    ''' are returned, which may be none.
    ''' </summary>
    Private Function GetStudentRegisteredFingerIndexes(ByVal nationalId As String, ByVal deviceId As Integer) As HashSet(Of Integer)
        Dim result As New HashSet(Of Integer)()
        Try
            Using connection As New SqlConnection(ModuleConnection.ConnectionString)
                connection.Open()

                Dim query As String =
                    "SELECT FingerIndex FROM StudentFingerprints WHERE " &
                    "NationalID = @NationalID AND DeviceID = @DeviceID AND ISNULL(IsActive, 1) = 1"

                Using command As New SqlCommand(query, connection)
                    command.Parameters.AddWithValue("@NationalID", nationalId)
                    command.Parameters.AddWithValue("@DeviceID", deviceId)
                    Using reader As SqlDataReader = command.ExecuteReader()
                        While reader.Read()
                            result.Add(Convert.ToInt32(reader("FingerIndex")))
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            AppMsg.Error("تعذر قراءة بصمات الطالب المسجلة:" & vbCrLf & ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Best-effort device delete for the rollback path, where a failed removal is not reported to
    ''' the user.
    ''' </summary>
    Private Sub DeleteStudentFingerprintFromDevice(ByVal nationalId As String, ByVal fingerIndex As Integer, ByVal machineNumber As Integer)
        Call TryDeleteStudentFingerprintFromDevice(nationalId, fingerIndex, machineNumber)
    End Sub


End Class
