' Connects the form to a networked fingerprint terminal through the imported device SDK, pushes
' student national IDs to it as device users, records each push in SQL Server and builds the modal
' hand-picker dialog used to enroll fingers. The connect handler fills shared fields
' (fingerprintSdk, fingerprintSdkConnected, studentFingerprintConnectedDeviceId) that the send and
' add handlers check before they touch the device. The send path writes the ID, then records sent
' markers that the add handler accepts as proof the student exists on the device. The add handler
' opens the hand window, which resets the per-dialog state fields, draws ten finger hotspots and,
' on a click, either starts enrollment or shows a replace/delete panel. The intended order is
' therefore connect, send the ID, then enroll.
Imports System.Device.Location
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net.Mail
Imports System.Drawing.Imaging
Imports zkemkeeper
Imports System.Media

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Connects to the device chosen in the list. If that same device is already connected it keeps
    ''' the link. Otherwise it drops any previous link, opens a new SDK object and, on success,
    ''' stores the device identity in the shared fields the other handlers compare against.
    ''' </summary>
    Private Sub btnStudentFingerprintConnect_Click(sender As Object, e As EventArgs)
        Dim selected As StudentFingerprintDeviceItem = GetSelectedStudentFingerprintDevice()
        If selected Is Nothing Then
            AppMsg.Warning("اختر جهاز البصمة من القائمة أولًا")
            Return
        End If

        ' A second click on the already connected device only refreshes the button, so an open
        ' link is not dropped and reopened.
        If fingerprintSdkConnected AndAlso fingerprintSdk IsNot Nothing AndAlso studentFingerprintConnectedDeviceId = selected.DeviceID Then
            SetStudentFingerprintConnectButtonState(True)
            Return
        End If

        Cursor.Current = Cursors.WaitCursor
        Try
            ' Only one device link is held at a time, so the old one is closed before the shared
            ' fields below are overwritten for the new device.
            DisconnectFingerprintDevice()
            fingerprintSdk = CreateFingerprintSdkObject()
            ' Connect_Net returns a Boolean that is stored directly as the shared connected flag
            ' checked by the send and add handlers.
            fingerprintSdkConnected = fingerprintSdk.Connect_Net(selected.Address, selected.Port)

            If Not fingerprintSdkConnected Then
                ' A connected device ID of 0 never matches a selected DeviceID, so the send and
                ' add handlers refuse to act until a connection succeeds.
                studentFingerprintConnectedDeviceId = 0
                lblStudentFingerprintConnection.Text = "● فشل الاتصال"
                lblStudentFingerprintConnection.ForeColor = Color.FromArgb(210, 55, 65)
                SetStudentFingerprintConnectButtonState(False)
                UpdateFingerprintDeviceConnectionStatus(selected.DeviceID, False)
                AppMsg.Error("فشل الاتصال بجهاز البصمة" & vbCrLf & selected.Address & ":" & selected.Port.ToString() & GetFingerprintSdkErrorSuffix())
                Return
            End If

            ' The connected device ID is what the send and add handlers compare with the current
            ' selection. The machine number is passed to every later SDK call.
            fingerprintSdkAddress = selected.Address
            fingerprintSdkPort = selected.Port
            currentFingerprintDeviceId = selected.DeviceID
            studentFingerprintConnectedDeviceId = selected.DeviceID
            studentFingerprintConnectedMachineNumber = selected.MachineNumber

            ' Registers for the device's events on this machine number before any enrollment event
            ' handler is attached.
            fingerprintSdk.RegEvent(selected.MachineNumber, &HFFFF)
            ' In USB mode the handler is not attached here. ShowStudentFingerprintHandWindow
            ' attaches it when the enrollment dialog opens.
            If Not studentFingerprintUseUsbReader Then AttachStudentFingerprintEnrollmentEvent()

            UpdateFingerprintDeviceConnectionStatus(selected.DeviceID, True)
            lblStudentFingerprintConnection.Text = "● متصل - الجهاز جاهز"
            lblStudentFingerprintConnection.ForeColor = Color.FromArgb(46, 125, 50)
            SetStudentFingerprintConnectButtonState(True)
            PlayFingerprintThankYou()
            AppMsg.Success("تم الاتصال بالجهاز بنجاح" & vbCrLf & "انتظر سماع كلمة شكرًا من الجهاز")

            ' Button states depend on the connection fields just set, so they are re-evaluated
            ' only after those fields are final.
            UpdateStudentFingerprintSendButtonState()
            UpdateStudentFingerprintActionButtonState()
            UpdateStudentFingerprintUsbButtonState()
        Catch ex As Exception
            ' Any exception returns the form to the disconnected state. The inner Try ignores a
            ' failing Disconnect so the rest of the cleanup still runs.
            studentFingerprintConnectedDeviceId = 0
            Try
                If fingerprintSdkConnected AndAlso fingerprintSdk IsNot Nothing Then fingerprintSdk.Disconnect()
            Catch
            End Try
            fingerprintSdkConnected = False
            lblStudentFingerprintConnection.Text = "● غير متصل"
            lblStudentFingerprintConnection.ForeColor = Color.FromArgb(210, 55, 65)
            SetStudentFingerprintConnectButtonState(False)
            UpdateStudentFingerprintSendButtonState()
            UpdateStudentFingerprintActionButtonState()
            UpdateStudentFingerprintUsbButtonState()
            AppMsg.Error("تعذر الاتصال بجهاز البصمة:" & vbCrLf & ex.Message)
        Finally
            ' Runs on every path, including the early Return after a failed connect inside the
            ' Try.
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Upserts the sent status for one national ID on one device. An existing DeviceID+NationalID
    ''' row gets the new ContactID, a fresh server-side SentAt and IsActive = 1; otherwise a row is
    ''' inserted. Returns True on success; on failure it shows an error saying the device write
    ''' already happened and returns False.
    ''' </summary>
    Private Function MarkStudentIdentitySentToDevice(contactId As Integer, nationalId As String, deviceId As Integer) As Boolean
        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()
                ' IF EXISTS/UPDATE/ELSE INSERT runs as one batch, so sending the same ID twice to
                ' a device updates the row instead of adding a duplicate.
                Dim sql As String = "IF EXISTS (SELECT 1 FROM StudentFingerprintDeviceUsers WHERE DeviceID = @DeviceID AND NationalID = @NationalID) " & _
                                    "BEGIN UPDATE StudentFingerprintDeviceUsers SET ContactID = @ContactID, SentAt = GETDATE(), IsActive = 1 WHERE DeviceID = @DeviceID AND NationalID = @NationalID END " & _
                                    "ELSE BEGIN INSERT INTO StudentFingerprintDeviceUsers (ContactID, NationalID, DeviceID, SentAt, IsActive) VALUES (@ContactID, @NationalID, @DeviceID, GETDATE(), 1) END"
                Using cmd As New SqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@ContactID", contactId)
                    cmd.Parameters.AddWithValue("@NationalID", nationalId)
                    cmd.Parameters.AddWithValue("@DeviceID", deviceId)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Return True
        Catch ex As Exception
            AppMsg.Error("تم إرسال الهوية للجهاز، لكن تعذر حفظ حالة الإرسال:" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends national IDs to the connected device. It requires a live link to the same device that
    ''' is selected in the list. When every visible row is checked it sends them in bulk; otherwise
    ''' it sends only the selected student.
    ''' </summary>
    Private Sub btnStudentFingerprintSend_Click(sender As Object, e As EventArgs)
        Dim device As StudentFingerprintDeviceItem = GetSelectedStudentFingerprintDevice()
        If fingerprintSdk Is Nothing OrElse Not fingerprintSdkConnected OrElse device Is Nothing OrElse studentFingerprintConnectedDeviceId <> device.DeviceID Then
            AppMsg.Warning("اتصل بجهاز البصمة أولًا")
            Return
        End If

        ' With all rows checked, the bulk path runs and the single selected student is ignored.
        If AreAllVisibleStudentFingerprintRowsChecked() Then
            SendAllStudentFingerprintIdentities(device)
            Return
        End If

        If selectedStudentFingerprintContactId <= 0 OrElse selectedStudentFingerprintNationalId = "" Then
            AppMsg.Warning("اختر الطالب من الجدول أولًا")
            Return
        End If

        ' The ID must be exactly 10 characters and pass IsNumeric: "1234567890" is sent, while
        ' "12345" or "12345678AB" is rejected.
        If selectedStudentFingerprintNationalId.Length <> 10 OrElse Not IsNumeric(selectedStudentFingerprintNationalId) Then
            AppMsg.Warning("رقم هوية الطالب يجب أن يكون 10 أرقام")
            Return
        End If

        Cursor.Current = Cursors.WaitCursor
        Try
            ' Writes a user record keyed by the national ID, leaving the other user fields empty
            ' or zero. A False return means the device refused, and GetFingerprintSdkErrorSuffix
            ' appends the SDK's error detail.
            If Not fingerprintSdk.SSR_SetUserInfo(device.MachineNumber, selectedStudentFingerprintNationalId, "", "", 0, True) Then
                AppMsg.Error("فشل إرسال رقم هوية الطالب إلى الجهاز" & GetFingerprintSdkErrorSuffix())
                Return
            End If

            ' RefreshData makes the device apply the user record just written.
            fingerprintSdk.RefreshData(device.MachineNumber)
            ' Remembers the last sent ID/device pair. The add handler accepts a matching pair even
            ' when the grid's sent flag is not set.
            studentFingerprintSentNationalId = selectedStudentFingerprintNationalId
            studentFingerprintSentDeviceId = device.DeviceID
            MarkStudentIdentitySentToDevice(selectedStudentFingerprintContactId, selectedStudentFingerprintNationalId, device.DeviceID)
            selectedStudentFingerprintIdentitySent = True

            ' Copied before the grid reloads so the same student can be reselected afterwards.
            Dim selectedContactId As Integer = selectedStudentFingerprintContactId
            LoadStudentFingerprintsGrid(GetStudentFingerprintSearchText())
            RestoreStudentFingerprintGridSelection(selectedContactId)

            UpdateStudentFingerprintActionButtonState()

            AppMsg.Success("تم إرسال رقم هوية الطالب إلى الجهاز بنجاح" & vbCrLf & "ظهرت حالة الإرسال في الجدول" & vbCrLf & "تم تفعيل زر إضافة وإدارة البصمات")
        Catch ex As Exception
            ' Clears the sent markers so the add handler will not treat this ID as present on the
            ' device after a failure.
            studentFingerprintSentNationalId = ""
            studentFingerprintSentDeviceId = 0
            selectedStudentFingerprintIdentitySent = False
            UpdateStudentFingerprintActionButtonState()
            AppMsg.Error("تعذر إرسال رقم الهوية:" & vbCrLf & ex.Message)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Sends every checked row's ID to one device and counts three outcomes: sent, device failure
    ''' and invalid ID. RefreshData is called once after the loop rather than once per row.
    ''' </summary>
    Private Sub SendAllStudentFingerprintIdentities(device As StudentFingerprintDeviceItem)
        Dim selectedRows As List(Of DataGridViewRow) = GetCheckedStudentFingerprintRows()

        If selectedRows.Count = 0 Then
            AppMsg.Warning("لا توجد أسماء محددة للإرسال")
            Return
        End If

        Dim sentCount As Integer = 0
        Dim failedCount As Integer = 0
        Dim invalidCount As Integer = 0

        Cursor.Current = Cursors.WaitCursor
        btnStudentFingerprintSend.Enabled = False

        Try
            For Each row As DataGridViewRow In selectedRows
                ' Convert.ToString on a DBNull cell gives "", which fails the length check below
                ' and is counted as invalid rather than failing the loop.
                Dim contactId As Integer = Convert.ToInt32(row.Cells("ContactID").Value)
                Dim nationalId As String = Convert.ToString(row.Cells("NationalID").Value).Trim()

                If nationalId.Length <> 10 OrElse Not IsNumeric(nationalId) Then
                    invalidCount += 1
                    Continue For
                End If

                ' Each row has its own Try, so one failing device call counts as a failure without
                ' stopping the remaining rows.
                Try
                    If fingerprintSdk.SSR_SetUserInfo(device.MachineNumber, nationalId, "", "", 0, True) Then
                        ' The database record is written only after the device accepts the ID.
                        MarkStudentIdentitySentToDevice(contactId, nationalId, device.DeviceID)
                        sentCount += 1
                    Else
                        failedCount += 1
                    End If
                Catch
                    failedCount += 1
                End Try

                ' DoEvents keeps the window painting during a long loop. The send button was
                ' disabled beforehand, so the pumped messages cannot start a second send.
                Application.DoEvents()
            Next

            fingerprintSdk.RefreshData(device.MachineNumber)
            LoadStudentFingerprintsGrid(GetStudentFingerprintSearchText())

            ' Example: with 5 checked rows, 3 sent, 1 refused and 1 malformed, the message shows 3
            ' successes plus a failed line of 1 and an invalid line of 1. Zero failure or invalid
            ' counts are left out.
            Dim message As String = "تم إرسال أرقام الهويات إلى الجهاز" & vbCrLf & "تم بنجاح: " & sentCount.ToString()
            If failedCount > 0 Then message &= vbCrLf & "فشل الإرسال: " & failedCount.ToString()
            If invalidCount > 0 Then message &= vbCrLf & "هويات غير صحيحة: " & invalidCount.ToString()
            AppMsg.Success(message)
        Catch ex As Exception
            AppMsg.Error("تعذر إرسال جميع أرقام الهويات:" & vbCrLf & ex.Message)
        Finally
            Cursor.Current = Cursors.Default
            ' Re-evaluates the send button from current state instead of simply re-enabling it.
            UpdateStudentFingerprintSendButtonState()
        End Try
    End Sub

    ''' <summary>
    ''' Opens finger enrollment for the selected student. It requires a live link to the selected
    ''' device, a selected student, and evidence that the student's ID is already on that device.
    ''' </summary>
    Private Sub btnStudentFingerprintAdd_Click(sender As Object, e As EventArgs)
        Dim device As StudentFingerprintDeviceItem = GetSelectedStudentFingerprintDevice()
        If device Is Nothing OrElse Not fingerprintSdkConnected OrElse fingerprintSdk Is Nothing OrElse studentFingerprintConnectedDeviceId <> device.DeviceID Then
            AppMsg.Warning("اتصل بجهاز البصمة أولًا")
            Return
        End If

        If selectedStudentFingerprintContactId <= 0 OrElse selectedStudentFingerprintNationalId = "" Then
            AppMsg.Warning("اختر الطالب من الجدول أولًا")
            Return
        End If

        ' Any one of three signals is enough: the grid's sent flag, an existing fingerprint count
        ' above zero, or a last-sent ID/device pair that matches. For example, a student just sent
        ' to device 2 passes through the pair even before the grid flag is read.
        If Not (selectedStudentFingerprintIdentitySent OrElse selectedStudentFingerprintCount > 0 OrElse (studentFingerprintSentNationalId = selectedStudentFingerprintNationalId AndAlso studentFingerprintSentDeviceId = device.DeviceID)) Then
            UpdateStudentFingerprintActionButtonState()
            AppMsg.Warning("أرسل رقم هوية الطالب إلى الجهاز أولًا")
            Return
        End If

        ' The window is shown with ShowDialog, so the lines after it run only once the dialog is
        ' closed; the reload then shows the updated enrollment data.
        ShowStudentFingerprintHandWindow(selectedStudentFingerprintContactId, selectedStudentFingerprintNationalId, selectedStudentFingerprintName, device, False)
        Dim selectedContactIdAfterEnroll As Integer = selectedStudentFingerprintContactId
        LoadStudentFingerprintsGrid(GetStudentFingerprintSearchText())
        RestoreStudentFingerprintGridSelection(selectedContactIdAfterEnroll)
    End Sub

    ''' <summary>
    ''' Reselects the first row whose ContactID matches, after a grid reload. The new-row
    ''' placeholder is skipped because its cells hold no ContactID. Setting CurrentCell makes that
    ''' row current as well as selected.
    ''' </summary>
    Private Sub RestoreStudentFingerprintGridSelection(contactId As Integer)
        If dgvStudentFingerprints IsNot Nothing Then
            For Each row As DataGridViewRow In dgvStudentFingerprints.Rows
                If Not row.IsNewRow AndAlso Convert.ToInt32(row.Cells("ContactID").Value) = contactId Then
                    row.Selected = True
                    dgvStudentFingerprints.CurrentCell = row.Cells("StudentName")
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds and shows the modal enrollment dialog. It resets all per-session fields, loads the
    ''' fingers already registered for this ID on this device, lays out a title bar, an info line,
    ''' the hands picture with ten hotspots and a bottom bar, then shows the dialog and disposes it.
    ''' </summary>
    Private Sub ShowStudentFingerprintHandWindow(contactId As Integer, nationalId As String, studentName As String, device As StudentFingerprintDeviceItem, Optional useUsbReader As Boolean = False)
        studentFingerprintUseUsbReader = useUsbReader
        studentFingerprintModalContactId = contactId
        studentFingerprintModalNationalId = nationalId
        studentFingerprintModalDeviceId = device.DeviceID
        studentFingerprintModalMachineNumber = device.MachineNumber
        ' -1 means no finger is selected. Resetting here stops the previous dialog's selection or
        ' replacement backup from carrying into this one.
        studentFingerprintSelectedFingerIndex = -1
        studentFingerprintEnrollmentBusy = False
        studentFingerprintReplacingExisting = False
        studentFingerprintReplacementBackupTemplate = ""
        studentFingerprintReplacementBackupFingerIndex = -1
        studentFingerprintFingerLabels.Clear()
        ' The set of finger indexes already enrolled. A hotspot click uses it to choose between
        ' starting enrollment and offering replace/delete.
        studentFingerprintRegisteredFingers = GetStudentRegisteredFingerIndexes(nationalId, device.DeviceID)

        studentFingerprintEnrollForm = New Form
        ' A local reference is kept because the shared field can be cleared or replaced while the
        ' dialog is open. The Finally block compares against this reference.
        Dim dlg As Form = studentFingerprintEnrollForm
        Dim frm = studentFingerprintEnrollForm
        frm.Text = ""
        frm.StartPosition = FormStartPosition.CenterParent
        ' Borderless; the visible frame is drawn later by ApplyModernRoundedFrame.
        frm.FormBorderStyle = FormBorderStyle.None
        frm.ControlBox = False
        frm.MaximizeBox = False
        frm.MinimizeBox = False
        frm.ShowInTaskbar = False
        frm.ClientSize = New Size(680, 570)
        frm.BackColor = Color.White
        frm.RightToLeft = RightToLeft.Yes
        frm.RightToLeftLayout = True
        frm.Font = New Font("Cairo", 9)

        Dim topBar As New Panel
        topBar.Left = 3
        topBar.Top = 3
        topBar.Width = studentFingerprintEnrollForm.ClientSize.Width - 6
        topBar.Height = 54
        topBar.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        topBar.BackColor = Color.FromArgb(35, 105, 190)

        Dim lblTitle As New Label
        lblTitle.Dock = DockStyle.Fill
        lblTitle.Text = If(studentFingerprintUseUsbReader, "تسجيل بصمات الطالب بواسطة قارئ بصمة USB", "تسجيل بصمات الطالب بواسطة جهاز الشبكة")
        lblTitle.Font = New Font("Cairo", 13, FontStyle.Bold)
        lblTitle.ForeColor = Color.White
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        topBar.Controls.Add(lblTitle)

        Dim lblNationalId As New Label
        lblNationalId.Left = 3
        lblNationalId.Top = 57
        lblNationalId.Width = studentFingerprintEnrollForm.ClientSize.Width - 6
        lblNationalId.Height = 52
        lblNationalId.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblNationalId.BackColor = Color.White
        lblNationalId.ForeColor = Color.FromArgb(35, 45, 65)
        lblNationalId.Font = New Font("Cairo", 9, FontStyle.Bold)
        lblNationalId.TextAlign = ContentAlignment.MiddleCenter
        lblNationalId.Text = studentName & "   |   الهوية: " & nationalId & "   |   الحفظ للجهاز: " & device.DeviceName & If(studentFingerprintUseUsbReader, "   |   طريقة التسجيل: قارئ بصمة USB", "   |   طريقة التسجيل: جهاز الشبكة")

        Dim picHands As New PictureBox
        picHands.Width = 600
        picHands.Height = 400
        ' Centers the picture horizontally: (680 - 600) \ 2 = 40.
        picHands.Left = (studentFingerprintEnrollForm.ClientSize.Width - picHands.Width) \ 2
        picHands.Top = 115
        picHands.SizeMode = PictureBoxSizeMode.StretchImage
        picHands.BackColor = Color.White
        picHands.BorderStyle = BorderStyle.FixedSingle
        picHands.Image = LoadStudentFingerprintHandsImage()
        studentFingerprintEnrollForm.Controls.Add(picHands)

        ' Indexes 0-4 run from the left little finger to the left thumb and 5-9 from the right
        ' thumb to the right little finger. Each point is a pixel position inside the 600x400
        ' picture box, and the index is both the label text and the Tag read on click.
        CreateStudentFingerHotspot(picHands, 0, "الخنصر الأيسر", New Point(12, 122))
        CreateStudentFingerHotspot(picHands, 1, "البنصر الأيسر", New Point(66, 54))
        CreateStudentFingerHotspot(picHands, 2, "الوسطى اليسرى", New Point(128, 38))
        CreateStudentFingerHotspot(picHands, 3, "السبابة اليسرى", New Point(202, 59))
        CreateStudentFingerHotspot(picHands, 4, "الإبهام الأيسر", New Point(247, 173))
        CreateStudentFingerHotspot(picHands, 5, "الإبهام الأيمن", New Point(311, 171))
        CreateStudentFingerHotspot(picHands, 6, "السبابة اليمنى", New Point(367, 58))
        CreateStudentFingerHotspot(picHands, 7, "الوسطى اليمنى", New Point(432, 38))
        CreateStudentFingerHotspot(picHands, 8, "البنصر اليمنى", New Point(498, 51))
        CreateStudentFingerHotspot(picHands, 9, "الخنصر الأيمن", New Point(551, 121))

        Dim bottomBar As New Panel
        bottomBar.Left = picHands.Left
        bottomBar.Top = picHands.Bottom + 8
        bottomBar.Width = picHands.Width
        bottomBar.Height = 38
        bottomBar.BackColor = Color.Transparent
        ' The bar is laid out left-to-right so the back button stays at x = 0 and the status
        ' label, starting 8 pixels to its right, fills the remaining width.
        bottomBar.RightToLeft = RightToLeft.No

        Dim btnCancel As Button = CreateFingerprintArtButton("رجوع", Color.FromArgb(70, 80, 95), 92)
        btnCancel.Left = 0
        btnCancel.Top = 0
        btnCancel.Height = bottomBar.Height
        btnCancel.Font = New Font("Cairo", 8.5, FontStyle.Bold)
        btnCancel.Cursor = Cursors.Hand
        AddHandler btnCancel.Click, Sub() Fingerprint_btnCloseStudentFingerprints_Click()

        studentFingerprintEnrollStatus = New Label
        studentFingerprintEnrollStatus.Left = btnCancel.Right + 8
        studentFingerprintEnrollStatus.Top = 0
        studentFingerprintEnrollStatus.Width = bottomBar.Width - studentFingerprintEnrollStatus.Left
        studentFingerprintEnrollStatus.Height = bottomBar.Height
        studentFingerprintEnrollStatus.Font = New Font("Cairo", 8.5, FontStyle.Bold)
        studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(35, 105, 190)
        studentFingerprintEnrollStatus.BackColor = Color.White
        studentFingerprintEnrollStatus.BorderStyle = BorderStyle.FixedSingle
        studentFingerprintEnrollStatus.TextAlign = ContentAlignment.MiddleCenter
        studentFingerprintEnrollStatus.RightToLeft = RightToLeft.Yes
        studentFingerprintEnrollStatus.Text = "اختر الإصبع بالضغط عليه"

        bottomBar.Controls.Add(btnCancel)
        bottomBar.Controls.Add(studentFingerprintEnrollStatus)

        studentFingerprintEnrollForm.Controls.Add(topBar)
        studentFingerprintEnrollForm.Controls.Add(lblNationalId)
        studentFingerprintEnrollForm.Controls.Add(bottomBar)
        ' The picture box was added first; bringing the bars to the front keeps them drawn above
        ' it.
        topBar.BringToFront()
        lblNationalId.BringToFront()
        bottomBar.BringToFront()

        ' Rounded regions are computed from the current Width and Height, so they are applied only
        ' after the sizes are final.
        ApplyStudentFingerprintRoundedCorners(btnCancel, 7)
        ApplyStudentFingerprintRoundedCorners(studentFingerprintEnrollStatus, 7)

        UpdateStudentFingerHotspots()
        ' Attached for both reader modes, including USB mode, which the connect handler skips.
        AttachStudentFingerprintEnrollmentEvent()

        AddHandler studentFingerprintEnrollForm.FormClosed, AddressOf StudentFingerprintEnrollForm_FormClosed
        ApplyModernRoundedFrame(studentFingerprintEnrollForm, Color.FromArgb(25, 48, 94), 18, 2.2F)

        ' ShowDialog blocks until the dialog closes, and an ObjectDisposedException from a dialog
        ' already disposed is ignored. The field is cleared only if it still points to this
        ' dialog. The dialog is disposed explicitly because closing a form shown with ShowDialog
        ' does not dispose it.
        Try
            If dlg IsNot Nothing AndAlso Not dlg.IsDisposed Then
                dlg.ShowDialog(Me)
            End If
        Catch ex As ObjectDisposedException
        Finally
            If studentFingerprintEnrollForm Is dlg Then
                studentFingerprintEnrollForm = Nothing
            End If
            If dlg IsNot Nothing AndAlso Not dlg.IsDisposed Then
                dlg.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Clips a control to a rounded rectangle made of four quarter arcs of size 2×radius, going
    ''' clockwise from the top-left corner. Example: a 92x38 control with radius 7 gets 14x14 arcs
    ''' at (0,0), (78,0), (78,24) and (0,24). Zero-sized controls are skipped, and any old Region is
    ''' disposed before it is replaced.
    ''' </summary>
    Private Sub ApplyStudentFingerprintRoundedCorners(targetControl As Control, cornerRadius As Integer)
        If targetControl Is Nothing OrElse targetControl.Width <= 0 OrElse targetControl.Height <= 0 Then Return
        Dim diameter As Integer = cornerRadius * 2
        Using path As New System.Drawing.Drawing2D.GraphicsPath()
            path.StartFigure()
            path.AddArc(0, 0, diameter, diameter, 180, 90)
            path.AddArc(targetControl.Width - diameter, 0, diameter, diameter, 270, 90)
            path.AddArc(targetControl.Width - diameter, targetControl.Height - diameter, diameter, diameter, 0, 90)
            path.AddArc(0, targetControl.Height - diameter, diameter, diameter, 90, 90)
            path.CloseFigure()

            If targetControl.Region IsNot Nothing Then targetControl.Region.Dispose()
            targetControl.Region = New Region(path)
        End Using
    End Sub

    ''' <summary>
    ''' Copies the resource into a new Bitmap so the picture box gets its own image. If the resource
    ''' is missing or fails to load, it shows an error and returns a blank 600x400 bitmap, the
    ''' picture box's size, so the dialog still opens.
    ''' </summary>
    Private Function LoadStudentFingerprintHandsImage() As Image
        Try
            Dim loadedImage = TryCast(My.Resources.ResourceManager.GetObject("Finger"), Image)
            If loadedImage Is Nothing Then Throw New Exception("لم يتم العثور على الصورة Finger داخل Resources")
            Return New Bitmap(loadedImage)
        Catch ex As Exception
            AppMsg.Error("تعذر تحميل صورة اليدين من Resources:" & vbCrLf & ex.Message)
            Return New Bitmap(600, 400)
        End Try
    End Function

    ''' <summary>
    ''' Adds one clickable, circular, numbered label over the hands picture and registers it under
    ''' its finger index. The registry is keyed by index, which is why the window clears it before
    ''' creating the ten hotspots. Each tooltip is disposed along with its label.
    ''' </summary>
    Private Sub CreateStudentFingerHotspot(parentPicture As PictureBox, fingerIndex As Integer, fingerName As String, locationValue As Point)
        Dim lbl As New Label
        lbl.Name = "lblStudentFinger" & fingerIndex.ToString()
        lbl.Tag = fingerIndex
        lbl.Left = locationValue.X
        lbl.Top = locationValue.Y
        ' Each hotspot circle is 30 by 30 pixels, and the action panel is placed relative to
        ' this size.
        lbl.Width = 30
        lbl.Height = 30
        lbl.Text = fingerIndex.ToString()
        lbl.Font = New Font("Arial", 11, FontStyle.Bold)
        lbl.ForeColor = Color.FromArgb(35, 45, 65)
        lbl.BackColor = Color.White
        lbl.TextAlign = ContentAlignment.MiddleCenter
        lbl.Cursor = Cursors.Hand
        lbl.BorderStyle = BorderStyle.None
        ApplyStudentFingerprintCircularRegion(lbl)

        Dim toolTip As New ToolTip()
        toolTip.SetToolTip(lbl, fingerName & " — اضغط للتسجيل أو الإدارة")
        AddHandler lbl.Disposed, Sub() toolTip.Dispose()
        AddHandler lbl.Click, AddressOf StudentFingerHotspot_Click
        parentPicture.Controls.Add(lbl)
        lbl.BringToFront()
        studentFingerprintFingerLabels.Add(fingerIndex, lbl)
    End Sub

    ''' <summary>
    ''' The ellipse is inset by one pixel, so a 30x30 label gets an ellipse at 0,0 with size 29x29.
    ''' The old Region is disposed before being replaced.
    ''' </summary>
    Private Sub ApplyStudentFingerprintCircularRegion(targetLabel As Label)
        If targetLabel Is Nothing Then Return
        If targetLabel.Region IsNot Nothing Then targetLabel.Region.Dispose()
        Using gp As New System.Drawing.Drawing2D.GraphicsPath()
            gp.AddEllipse(0, 0, targetLabel.Width - 1, targetLabel.Height - 1)
            targetLabel.Region = New Region(gp)
        End Using
    End Sub

    ''' <summary>
    ''' While a capture is running, a click in USB mode cancels the current capture and continues
    ''' with the new finger; in network mode the click is refused until the capture ends. A
    ''' registered finger then gets the replace/delete panel, and an unregistered one starts
    ''' enrollment through the current reader.
    ''' </summary>
    Private Sub StudentFingerHotspot_Click(sender As Object, e As EventArgs)
        If studentFingerprintEnrollmentBusy Then
            If studentFingerprintUseUsbReader Then
                StopStudentUsbFingerprintEnrollment()
                studentFingerprintSelectedFingerIndex = -1
                UpdateStudentFingerHotspots()
            Else
                AppMsg.Warning("انتظر حتى تنتهي عملية تسجيل الإصبع الحالي")
                Return
            End If
        End If

        Dim lbl As Label = TryCast(sender, Label)
        If lbl Is Nothing OrElse lbl.Tag Is Nothing Then Return
        ' Tag holds the finger index set in CreateStudentFingerHotspot.
        Dim fingerIndex As Integer = Convert.ToInt32(lbl.Tag)
        studentFingerprintSelectedFingerIndex = fingerIndex
        UpdateStudentFingerHotspots()

        If studentFingerprintRegisteredFingers.Contains(fingerIndex) Then
            studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(46, 125, 50)
            studentFingerprintEnrollStatus.Text = GetStudentFingerName(fingerIndex) & " مسجل — اختر إعادة التسجيل أو الحذف"
            ShowStudentFingerprintInlineActionPanel(lbl, fingerIndex)
        Else
            HideStudentFingerprintInlineActionPanel()
            If studentFingerprintUseUsbReader Then
                StartStudentUsbFingerprintEnrollment(fingerIndex)
            Else
                StartStudentFingerEnrollment(fingerIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the replace/delete panel for a registered finger. The panel is centered under the
    ''' hotspot, clamped 5 pixels inside the picture and flipped above the hotspot when there is no
    ''' room below. Example: the left little finger at x = 12 gives 12 + 15 - 112 = -85, clamped to
    ''' 5, and a top of 122 + 30 + 7 = 159.
    ''' </summary>
    Private Sub ShowStudentFingerprintInlineActionPanel(sourceLabel As Label, fingerIndex As Integer)
        If sourceLabel Is Nothing OrElse sourceLabel.Parent Is Nothing Then Return
        HideStudentFingerprintInlineActionPanel()
        ' Records which finger the panel's buttons act on. Hiding the panel resets this to -1.
        studentFingerprintActionFingerIndex = fingerIndex

        Dim parentPanel As Control = sourceLabel.Parent
        studentFingerprintFingerActionPanel = New Panel
        studentFingerprintFingerActionPanel.Name = "pnlStudentFingerprintFingerActions"
        studentFingerprintFingerActionPanel.Size = New Size(224, 46)
        studentFingerprintFingerActionPanel.BackColor = Color.FromArgb(245, 248, 252)
        studentFingerprintFingerActionPanel.BorderStyle = BorderStyle.FixedSingle

        Dim btnReplace As Button = CreateFingerprintArtButton("إعادة تسجيل", Color.FromArgb(0, 137, 123), 104)
        btnReplace.Left = 112
        btnReplace.Top = 5
        btnReplace.Height = 34

        Dim btnDelete As Button = CreateFingerprintArtButton("حذف", Color.FromArgb(210, 55, 65), 100)
        btnDelete.Left = 6
        btnDelete.Top = 5
        btnDelete.Height = 34
        AddHandler btnReplace.Click, AddressOf btnStudentFingerprintInlineConfirm_Click
        AddHandler btnDelete.Click, AddressOf btnStudentFingerprintInlineDelete_Click

        studentFingerprintFingerActionPanel.Controls.Add(btnReplace)
        studentFingerprintFingerActionPanel.Controls.Add(btnDelete)

        Dim panelLeft As Integer = sourceLabel.Left + (sourceLabel.Width \ 2) - (studentFingerprintFingerActionPanel.Width \ 2)
        Dim panelTop As Integer = sourceLabel.Bottom + 7
        ' Clamps the panel horizontally so it stays at least 5 pixels inside both edges of the
        ' picture box.
        panelLeft = Math.Max(5, Math.Min(panelLeft, parentPanel.ClientSize.Width - studentFingerprintFingerActionPanel.Width - 5))
        If panelTop + studentFingerprintFingerActionPanel.Height > parentPanel.ClientSize.Height - 5 Then
            panelTop = sourceLabel.Top - studentFingerprintFingerActionPanel.Height - 7
        End If
        panelTop = Math.Max(5, panelTop)
        studentFingerprintFingerActionPanel.Left = panelLeft
        studentFingerprintFingerActionPanel.Top = panelTop
        parentPanel.Controls.Add(studentFingerprintFingerActionPanel)
        studentFingerprintFingerActionPanel.BringToFront()
        ApplyStudentFingerprintRoundedCorners(studentFingerprintFingerActionPanel, 8)
        ' The panel is added to a child control, so the dialog is also asked to make sure it is
        ' shown.
        EnsureStudentFingerprintEnrollFormVisible()
    End Sub

    ''' <summary>
    ''' Clears the action finger and removes and disposes the panel. The field is set to Nothing
    ''' before disposal so a repeated call finds nothing to remove, and errors during removal are
    ''' ignored.
    ''' </summary>
    Private Sub HideStudentFingerprintInlineActionPanel()
        studentFingerprintActionFingerIndex = -1

        If studentFingerprintFingerActionPanel IsNot Nothing Then
            Dim pnl As Panel = studentFingerprintFingerActionPanel
            studentFingerprintFingerActionPanel = Nothing
            Try
                If pnl.Parent IsNot Nothing Then pnl.Parent.Controls.Remove(pnl)
                If Not pnl.IsDisposed Then pnl.Dispose()
            Catch
            End Try
        End If
    End Sub

End Class
