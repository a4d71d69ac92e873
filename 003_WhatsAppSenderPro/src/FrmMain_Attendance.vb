' Manages the fingerprint and face attendance devices for the main form. It keeps a list of
' devices in the SQL Server table FingerprintDevices: it creates or checks the table, lists rows
' in a searchable grid, edits them in a dialog built in code, and inserts, updates or deletes
' them. It also checks whether a device answers on its TCP port and stores the result, which the
' grid then shows in colour. It sends clock and restart commands through the shared fingerprintSdk
' object, but only after EnsureFingerprintDeviceConnected succeeds. Device-type codes are
' converted to Arabic labels and back so that the dialog, the grid and the database stay in step.
Imports System.Data.SqlClient
Imports System.Data
Imports ClosedXML.Excel
Imports System.Drawing.Printing
Imports System.Net.Mail
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports zkemkeeper

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sets the device clock with the SDK's SetDeviceTime call, which gets only the value 1 and no
    ''' time. On success it sets the picker to the computer's current time. The device is disabled
    ''' before the call and re-enabled in Finally, so re-enabling is tried on success, on refusal
    ''' and on an exception.
    ''' </summary>
    Private Sub SetFingerprintDeviceTimeFromComputer()
        ' Returns before the Try block when no session is available, so the Finally block never
        ' tries to re-enable a device that was never disabled.
        If Not EnsureFingerprintDeviceConnected() Then Exit Sub

        Cursor.Current = Cursors.WaitCursor

        Try
            TrySetFingerprintDeviceEnabled(False)

            ' The result counts as success only when it is not Nothing and converts to True. A
            ' Nothing result goes to the error branch, which adds the SDK error suffix.
            Dim result = InvokeFingerprintSdkMethod(fingerprintSdk, "SetDeviceTime", 1)

            If result IsNot Nothing AndAlso Convert.ToBoolean(result) Then
                ' A refresh is asked for only after a successful write, and its outcome is not
                ' used.
                TryRefreshFingerprintDevice()

                If dtpFpDeviceTime IsNot Nothing Then
                    ' DateTime.Now is read again here and in the message, so both show the
                    ' computer time at this point, a moment after the SDK call returned.
                    dtpFpDeviceTime.Value = DateTime.Now
                End If

                AppMsg.Success("تم ضبط وقت الجهاز حسب وقت الكمبيوتر" & vbCrLf & DateTime.Now.ToString("yyyy/MM/dd  hh:mm:ss tt"))
            Else
                AppMsg.Error("لم يتمكن الجهاز من ضبط الوقت" & GetFingerprintSdkErrorSuffix())
            End If

        Catch ex As Exception
            AppMsg.Error("فشل ضبط وقت الجهاز:" & vbCrLf & ex.Message)
        Finally
            TrySetFingerprintDeviceEnabled(True)
            Cursor.Current = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' Sends a time chosen by the user through SetDeviceTime2. It passes 1 and then the picker's
    ''' six date and time parts as separate integers; for example, a picker set to 14:05:09 sends
    ''' Hour 14, Minute 5 and Second 9 in those positions.
    ''' </summary>
    Private Sub SetFingerprintDeviceTimeFromField()
        ' Checked before connecting, so no device session is opened when the picker control is
        ' missing.
        If dtpFpDeviceTime Is Nothing Then Exit Sub

        If Not EnsureFingerprintDeviceConnected() Then Exit Sub

        ' Read once and used both for the SDK arguments and for the success message, so the two
        ' always agree.
        Dim selectedTime As DateTime = dtpFpDeviceTime.Value

        Cursor.Current = Cursors.WaitCursor

        Try
            ' Uses the same disable-then-re-enable pattern as
            ' SetFingerprintDeviceTimeFromComputer, so the Finally block below is needed on every
            ' path.
            TrySetFingerprintDeviceEnabled(False)

            Dim result = InvokeFingerprintSdkMethod(fingerprintSdk, "SetDeviceTime2",
                1,
                selectedTime.Year,
                selectedTime.Month,
                selectedTime.Day,
                selectedTime.Hour,
                selectedTime.Minute,
                selectedTime.Second)

            If result IsNot Nothing AndAlso Convert.ToBoolean(result) Then
                TryRefreshFingerprintDevice()

                AppMsg.Success("تم ضبط وقت الجهاز بنجاح" & vbCrLf & selectedTime.ToString("yyyy/MM/dd  hh:mm:ss tt"))
            Else
                AppMsg.Error("لم يتمكن الجهاز من ضبط الوقت المحدد" & GetFingerprintSdkErrorSuffix())
            End If

        Catch ex As Exception
            AppMsg.Error("فشل ضبط وقت الجهاز:" & vbCrLf & ex.Message)
        Finally
            TrySetFingerprintDeviceEnabled(True)
            Cursor.Current = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' Asks for confirmation and then sends RestartDevice. When the device accepts, the stored row
    ''' is marked as failed and the local session is dropped. Unlike the clock setters, it does not
    ''' disable the device first.
    ''' </summary>
    Private Sub RestartFingerprintDevice()
        If Not EnsureFingerprintDeviceConnected() Then Exit Sub

        Dim answer As DialogResult = AppMsg.Confirm(
        "هل تريد إعادة تشغيل جهاز البصمة؟" & vbCrLf &
        "سيتوقف الجهاز لعدة ثوانٍ ثم يعمل من جديد."
    )

        ' Any answer other than Yes, including closing the prompt, stops here before the SDK is
        ' used.
        If answer <> DialogResult.Yes Then Exit Sub

        Cursor.Current = Cursors.WaitCursor

        Try
            Dim result = InvokeFingerprintSdkMethod(fingerprintSdk, "RestartDevice", 1)

            If result IsNot Nothing AndAlso Convert.ToBoolean(result) Then
                AppMsg.Success("تم إرسال أمر إعادة التشغيل إلى الجهاز")

                ' Only a positive id points to a stored row. Passing False writes the failure
                ' status text and the current time to that row.
                If currentFingerprintDeviceId > 0 Then
                    ' Database errors are swallowed here so that a failed status write can neither
                    ' skip the disconnect below nor turn the reported success into an error.
                    Try
                        UpdateFingerprintDeviceConnectionStatus(currentFingerprintDeviceId, False)
                    Catch
                    End Try
                End If

                ' The local session is closed because the device is going down; any later command
                ' must reconnect through EnsureFingerprintDeviceConnected.
                DisconnectFingerprintDevice()
            Else
                AppMsg.Error("لم يقبل الجهاز أمر إعادة التشغيل" & GetFingerprintSdkErrorSuffix())
            End If

        Catch ex As Exception
            AppMsg.Error("فشل إرسال أمر إعادة التشغيل:" & vbCrLf & ex.Message)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' Makes sure the FingerprintDevices table is ready before the editor uses it. A secondary
    ''' installation only checks the table and never creates it. The main installation runs a CREATE
    ''' batch guarded by OBJECT_ID, so running it again does nothing.
    ''' </summary>
    Private Sub EnsureFingerprintDevicesTable()
        Using con As New SqlClient.SqlConnection(ConnectionString)
            con.Open()

            If IsSecondaryDevice Then
                ' The CASE returns 1 only when the table, each column listed here and the IP/port
                ' unique index all exist; if any of them is missing it returns 0.
                Dim checkSql As String =
                "SELECT CASE WHEN OBJECT_ID(N'dbo.FingerprintDevices', N'U') IS NOT NULL " &
                "AND COL_LENGTH(N'dbo.FingerprintDevices', N'DeviceID') IS NOT NULL " &
                "AND COL_LENGTH(N'dbo.FingerprintDevices', N'DeviceName') IS NOT NULL " &
                "AND COL_LENGTH(N'dbo.FingerprintDevices', N'DeviceType') IS NOT NULL " &
                "AND COL_LENGTH(N'dbo.FingerprintDevices', N'IPAddress') IS NOT NULL " &
                "AND COL_LENGTH(N'dbo.FingerprintDevices', N'PortNumber') IS NOT NULL " &
                "AND COL_LENGTH(N'dbo.FingerprintDevices', N'MachineNumber') IS NOT NULL " &
                "AND COL_LENGTH(N'dbo.FingerprintDevices', N'CommPassword') IS NOT NULL " &
                "AND COL_LENGTH(N'dbo.FingerprintDevices', N'IsActive') IS NOT NULL " &
                "AND COL_LENGTH(N'dbo.FingerprintDevices', N'LastConnectionStatus') IS NOT NULL " &
                "AND COL_LENGTH(N'dbo.FingerprintDevices', N'LastConnectionAt') IS NOT NULL " &
                "AND COL_LENGTH(N'dbo.FingerprintDevices', N'LastPullAt') IS NOT NULL " &
                "AND EXISTS (SELECT 1 FROM sys.indexes WHERE object_id = OBJECT_ID(N'dbo.FingerprintDevices') AND name = N'UX_FingerprintDevices_IP_Port') THEN 1 ELSE 0 END"

                Using checkCmd As New SqlClient.SqlCommand(checkSql, con)
                    Dim exists As Integer = Convert.ToInt32(checkCmd.ExecuteScalar())
                    If exists <> 1 Then
                        ' The exception is not caught here. It reaches
                        ' ShowFingerprintDeviceEditor, which also does not catch it, so the editor
                        ' never opens over an incomplete schema.
                        Throw New ApplicationException("FingerprintDevices schema is incomplete. Update it on the MAIN device first.")
                    End If
                    ' Exit Sub inside the Using blocks still disposes the command and the
                    ' connection.
                    Exit Sub
                End Using
            End If

            ' The whole batch is skipped when the table already exists, so an existing table keeps
            ' its columns as they are. The new table gets these defaults: port 4370, machine 1,
            ' active, and CreatedAt set by GETDATE. The unique index on IPAddress and PortNumber
            ' makes a second row with the same address and port fail.
            Dim sql As String =
            "IF OBJECT_ID(N'dbo.FingerprintDevices', N'U') IS NULL BEGIN " &
            "CREATE TABLE dbo.FingerprintDevices (" &
            "DeviceID INT IDENTITY(1,1) NOT NULL PRIMARY KEY, " &
            "DeviceName NVARCHAR(150) NOT NULL, " &
            "DeviceModel NVARCHAR(100) NULL, " &
            "DeviceType NVARCHAR(50) NOT NULL, " &
            "IPAddress NVARCHAR(50) NOT NULL, " &
            "PortNumber INT NOT NULL CONSTRAINT DF_FingerprintDevices_Port DEFAULT(4370), " &
            "MachineNumber INT NOT NULL CONSTRAINT DF_FingerprintDevices_Machine DEFAULT(1), " &
            "CommPassword NVARCHAR(100) NULL, " &
            "IsActive BIT NOT NULL CONSTRAINT DF_FingerprintDevices_Active DEFAULT(1), " &
            "LastConnectionStatus NVARCHAR(30) NULL, " &
            "LastConnectionAt DATETIME NULL, " &
            "LastPullAt DATETIME NULL, " &
            "CreatedAt DATETIME NOT NULL CONSTRAINT DF_FingerprintDevices_Created DEFAULT(GETDATE()), " &
            "UpdatedAt DATETIME NULL); " &
            "CREATE UNIQUE INDEX UX_FingerprintDevices_IP_Port ON dbo.FingerprintDevices(IPAddress, PortNumber); " &
            "END;"

            Using cmd As New SqlClient.SqlCommand(sql, con)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Rebuilds the device grid from the database, optionally filtered by name, model or IP
    ''' address. Each row's status cell is coloured by the stored status text.
    ''' </summary>
    Private Sub LoadFingerprintDevicesGrid(Optional searchText As String = "")
        ' Does nothing when the grid control does not exist.
        If dgvFingerprintDevices Is Nothing Then Exit Sub

        ' The rows are cleared before the query runs, so if the query throws, the grid is left
        ' empty.
        dgvFingerprintDevices.Rows.Clear()

        Dim q As String = searchText.Trim()

        ' The search box's placeholder prompt counts as no filter, so the prompt text itself never
        ' narrows the list.
        If q = "بحث باسم الجهاز أو الموديل أو عنوان IP" Then
            q = ""
        End If

        Using con As New SqlClient.SqlConnection(ConnectionString)
            con.Open()

            ' ISNULL supplies the same defaults as the schema. A status that was never written is
            ' shown as the "not tested" text instead of being blank.
            Dim sql As String =
            "SELECT DeviceID, ISNULL(DeviceName, N'') AS DeviceName," & " ISNULL(DeviceModel, N'') AS DeviceModel," &
            " ISNULL(DeviceType, N'') AS DeviceType," & " ISNULL(IPAddress, N'') AS IPAddress," &
            " ISNULL(PortNumber, 4370) AS PortNumber, ISNULL(MachineNumber, 1) AS MachineNumber," &
            " ISNULL(IsActive, 1) AS IsActive, ISNULL(LastConnectionStatus, N'لم يختبر') AS LastConnectionStatus, LastConnectionAt, LastPullAt" & " FROM FingerprintDevices" &
            " WHERE (@q = N''" &
            " OR ISNULL(DeviceName, N'') LIKE @search" &
            " OR ISNULL(DeviceModel, N'') LIKE @search" &
            " OR ISNULL(IPAddress, N'') LIKE @search)" &
            " ORDER BY DeviceName"

            Using cmd As New SqlClient.SqlCommand(sql, con)
                ' When @q is empty, the first condition returns every row. Otherwise @search wraps
                ' the text in wildcards; for example, "192.168" becomes "%192.168%" and matches
                ' any IP address containing it.
                cmd.Parameters.AddWithValue("@q", q)
                cmd.Parameters.AddWithValue("@search", "%" & q & "%")

                Using dr = cmd.ExecuteReader()
                    Do While dr.Read()
                        Dim lastConnectionText As String = "-"
                        Dim lastPullText As String = "-"

                        ' A null timestamp is shown as "-"; a real value is formatted with the
                        ' date and a 12-hour time.
                        If dr("LastConnectionAt") IsNot DBNull.Value Then
                            lastConnectionText = Convert.ToDateTime(dr("LastConnectionAt")).ToString("yyyy/MM/dd hh:mm tt")
                        End If

                        If dr("LastPullAt") IsNot DBNull.Value Then
                            lastPullText = Convert.ToDateTime(dr("LastPullAt")).ToString("yyyy/MM/dd hh:mm tt")
                        End If

                        ' The values are added by position, so their order must match the grid's
                        ' column order. The id must land in the column named DeviceID, which
                        ' GetSelectedFingerprintDeviceId reads.
                        Dim rowIndex As Integer = dgvFingerprintDevices.Rows.Add(
                            Convert.ToInt32(dr("DeviceID")),
                            dr("DeviceName").ToString(),
                            dr("DeviceModel").ToString(),
                            GetFingerprintDeviceTypeArabic(dr("DeviceType").ToString()),
                            dr("IPAddress").ToString(),
                            Convert.ToInt32(dr("PortNumber")),
                            Convert.ToInt32(dr("MachineNumber")),
                            If(Convert.ToBoolean(dr("IsActive")), "مفعل", "موقف"),
                            dr("LastConnectionStatus").ToString(),
                            lastConnectionText,
                            lastPullText)

                        ' The colour depends on the exact text written by
                        ' UpdateFingerprintDeviceConnectionStatus: connected is green, failed is
                        ' red, and anything else, including the "not tested" text, is grey.
                        Select Case dr("LastConnectionStatus").ToString()
                            Case "متصل"
                                dgvFingerprintDevices.Rows(rowIndex).Cells("ConnectionStatus").Style.ForeColor =
                                Color.FromArgb(0, 150, 90)
                            Case "فشل"
                                dgvFingerprintDevices.Rows(rowIndex).Cells("ConnectionStatus").Style.ForeColor =
                                Color.FromArgb(210, 55, 65)
                            Case Else
                                dgvFingerprintDevices.Rows(rowIndex).Cells("ConnectionStatus").Style.ForeColor =
                                Color.FromArgb(110, 118, 130)
                        End Select
                    Loop
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Returns the DeviceID of the current grid row. It returns 0 when there is no grid or current
    ''' row, when the cell is empty, or when the value does not parse; callers treat 0 or less as no
    ''' selection.
    ''' </summary>
    Private Function GetSelectedFingerprintDeviceId() As Integer
        If dgvFingerprintDevices Is Nothing OrElse dgvFingerprintDevices.CurrentRow Is Nothing Then Return 0

        Dim value As Object = dgvFingerprintDevices.CurrentRow.Cells("DeviceID").Value

        If value Is Nothing Then Return 0

        Dim id As Integer = 0
        ' The TryParse result is ignored; a failed parse leaves id at 0.
        Integer.TryParse(value.ToString(), id)

        Return id
    End Function
    ''' <summary>
    ''' Builds and shows a modal dialog for adding a device (id 0) or editing a stored one (positive
    ''' id). The Save handler checks the input, calls SaveFingerprintDevice and closes with OK. Any
    ''' check or save failure leaves the dialog open.
    ''' </summary>
    Private Sub ShowFingerprintDeviceEditor(deviceId As Integer)
        ' Runs first so that the SELECT below and the later save use a checked schema. On a
        ' secondary installation with an incomplete table it throws before the dialog appears.
        EnsureFingerprintDevicesTable()

        Dim currentName As String = ""
        Dim currentModel As String = ""
        ' The defaults for a new device match the schema defaults. The type FingerprintAndFace
        ' selects the third combo entry.
        Dim currentType As String = "FingerprintAndFace"
        Dim currentIP As String = ""
        Dim currentPort As Integer = 4370
        Dim currentMachine As Integer = 1
        Dim currentCommPassword As String = ""
        Dim currentIsActive As Boolean = True

        If deviceId > 0 Then
            Using con As New SqlClient.SqlConnection(ConnectionString)
                con.Open()

                Dim sql As String =
                "SELECT TOP 1 * FROM FingerprintDevices WHERE DeviceID = @DeviceID"

                Using cmd As New SqlClient.SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@DeviceID", deviceId)

                    Using dr = cmd.ExecuteReader()
                        ' When no row matches the id, the default values above stay in place.
                        If dr.Read() Then
                            currentName = dr("DeviceName").ToString()
                            currentModel = dr("DeviceModel").ToString()
                            currentType = dr("DeviceType").ToString()
                            currentIP = dr("IPAddress").ToString()
                            currentPort = Convert.ToInt32(dr("PortNumber"))
                            currentMachine = Convert.ToInt32(dr("MachineNumber"))
                            ' CommPassword and DeviceModel may be NULL; calling ToString on DBNull
                            ' gives an empty string, so the text boxes show blank.
                            currentCommPassword = dr("CommPassword").ToString()
                            currentIsActive = Convert.ToBoolean(dr("IsActive"))
                        End If
                    End Using
                End Using
            End Using
        End If

        Dim frm As New Form()
        ' The title depends on whether an id was given, and lblTitle reuses it as its heading.
        frm.Text = If(deviceId > 0, "تعديل جهاز البصمة", "إضافة جهاز بصمة")
        frm.StartPosition = FormStartPosition.CenterParent
        frm.Size = New Size(560, 610)
        frm.FormBorderStyle = FormBorderStyle.FixedDialog
        frm.MaximizeBox = False
        frm.MinimizeBox = False
        frm.ShowInTaskbar = False
        frm.RightToLeft = RightToLeft.Yes
        frm.RightToLeftLayout = True
        frm.BackColor = Color.White
        frm.Font = New Font("Cairo", 9.0!, FontStyle.Regular)

        Dim lblTitle As New Label()
        lblTitle.Text = frm.Text
        lblTitle.Font = New Font("Cairo", 15.0!, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(35, 45, 65)
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        lblTitle.Location = New Point(25, 18)
        lblTitle.Size = New Size(500, 42)

        ' Each call adds its own label and text box to frm. The rows are 60 pixels apart, from 75
        ' down to 435, and the type combo sits at 198 between the model and IP rows.
        Dim txtName As TextBox = CreateFingerprintEditorTextBox(frm, "اسم الجهاز", currentName, 75)
        Dim txtModel As TextBox = CreateFingerprintEditorTextBox(frm, "الموديل", currentModel, 135)

        Dim lblType As New Label()
        lblType.Text = "نوع الجهاز"
        lblType.Font = New Font("Cairo", 9.0!, FontStyle.Bold)
        lblType.ForeColor = Color.FromArgb(70, 80, 95)
        lblType.TextAlign = ContentAlignment.MiddleRight
        lblType.Location = New Point(400, 198)
        lblType.Size = New Size(110, 30)

        Dim cmbType As New ComboBox()
        cmbType.DropDownStyle = ComboBoxStyle.DropDownList
        cmbType.Font = New Font("Cairo", 10.0!, FontStyle.Regular)
        cmbType.Location = New Point(60, 198)
        cmbType.Size = New Size(330, 34)
        cmbType.Items.Add("بصمة إصبع")
        cmbType.Items.Add("تعرف على الوجه")
        cmbType.Items.Add("بصمة إصبع + وجه")

        ' Turns the stored code into a combo index. An unknown or empty code selects index 2, the
        ' same fallback that GetFingerprintDeviceTypeCode uses in the other direction.
        Select Case currentType
            Case "Fingerprint"
                cmbType.SelectedIndex = 0
            Case "Face"
                cmbType.SelectedIndex = 1
            Case Else
                cmbType.SelectedIndex = 2
        End Select

        Dim txtIP As TextBox = CreateFingerprintEditorTextBox(frm, "عنوان IP", currentIP, 255)
        ' The helper makes right-to-left, right-aligned boxes. The IP, port, machine and password
        ' boxes are changed to left-to-right and centred because they hold Latin digits and
        ' symbols.
        txtIP.TextAlign = HorizontalAlignment.Center
        txtIP.RightToLeft = RightToLeft.No

        Dim txtPort As TextBox = CreateFingerprintEditorTextBox(frm, "المنفذ", currentPort.ToString(), 315)
        txtPort.TextAlign = HorizontalAlignment.Center
        txtPort.RightToLeft = RightToLeft.No

        Dim txtMachine As TextBox = CreateFingerprintEditorTextBox(frm, "رقم الجهاز", currentMachine.ToString(), 375)
        txtMachine.TextAlign = HorizontalAlignment.Center
        txtMachine.RightToLeft = RightToLeft.No

        Dim txtCommPassword As TextBox = CreateFingerprintEditorTextBox(frm, "كلمة مرور الاتصال", currentCommPassword, 435)
        txtCommPassword.TextAlign = HorizontalAlignment.Center
        txtCommPassword.RightToLeft = RightToLeft.No

        Dim chkActive As New CheckBox()
        chkActive.Text = "الجهاز مفعل"
        chkActive.Font = New Font("Cairo", 10.0!, FontStyle.Bold)
        chkActive.ForeColor = Color.FromArgb(35, 45, 65)
        chkActive.AutoSize = True
        chkActive.Checked = currentIsActive
        chkActive.Location = New Point(380, 493)

        ' زر الحفظ
        Dim btnSave As New Button()
        btnSave.Text = "حفظ"
        btnSave.Font = New Font("Cairo", 10.0!, FontStyle.Bold)
        btnSave.Size = New Size(145, 40)
        btnSave.Location = New Point(280, 525)
        btnSave.BackColor = Color.FromArgb(24, 119, 242)
        btnSave.ForeColor = Color.White
        btnSave.FlatStyle = FlatStyle.Flat
        btnSave.FlatAppearance.BorderSize = 0

        ' زر الغاء
        Dim btnCancel As New Button()
        btnCancel.Text = "إلغاء"
        btnCancel.Font = New Font("Cairo", 10.0!, FontStyle.Bold)
        btnCancel.Size = New Size(145, 40)
        btnCancel.Location = New Point(125, 525)
        btnCancel.BackColor = Color.FromArgb(110, 118, 130)
        btnCancel.ForeColor = Color.White
        btnCancel.FlatStyle = FlatStyle.Flat
        btnCancel.FlatAppearance.BorderSize = 0

        ' The handler uses deviceId and the controls from the enclosing method. It checks, in
        ' order, the name, that an IP is present, that it is IPv4, the port and the machine
        ' number; each failure shows a warning and returns with the dialog still open.
        AddHandler btnSave.Click,
        Sub()
            Dim deviceName As String = txtName.Text.Trim()
            Dim deviceModel As String = txtModel.Text.Trim()
            Dim ipAddress As String = txtIP.Text.Trim()
            Dim machineNumber As Integer = 0
            Dim portNumber As Integer = 0
            ' SelectedItem is never Nothing here, because the drop-down-list combo always gets an
            ' index above. Its Arabic text is turned back into the stored code.
            Dim deviceType As String = GetFingerprintDeviceTypeCode(cmbType.SelectedItem.ToString())

            If deviceName = "" Then
                AppMsg.Warning("فضلاً اكتب اسم الجهاز")
                Exit Sub
            End If

            If ipAddress = "" Then
                AppMsg.Warning("فضلاً اكتب عنوان IP الخاص بالجهاز")
                Exit Sub
            End If

            ' Only IPv4 is accepted; an IPv6 literal parses but is rejected by the address-family
            ' check.
            If Not IsValidIPv4Address(ipAddress) Then
                AppMsg.Warning("عنوان IP غير صحيح")
                Exit Sub
            End If

            ' The port must parse and be greater than zero, so both "abc" and "0" show a warning.
            ' The model and password may be empty.
            If Not Integer.TryParse(txtPort.Text.Trim(), portNumber) OrElse portNumber <= 0 Then
                AppMsg.Warning("فضلاً اكتب منفذ اتصال صحيح")
                Exit Sub
            End If

            If Not Integer.TryParse(txtMachine.Text.Trim(), machineNumber) OrElse machineNumber <= 0 Then
                AppMsg.Warning("فضلاً اكتب رقم جهاز صحيح")
                Exit Sub
            End If

            ' A save that breaks the IP/port unique index throws a SqlException. It is shown here
            ' and the dialog stays open so the user can correct it.
            Try
                SaveFingerprintDevice(
                deviceId,
                deviceName,
                deviceModel,
                deviceType,
                ipAddress,
                portNumber,
                machineNumber,
                txtCommPassword.Text.Trim(),
                chkActive.Checked)

                ' Setting DialogResult and then closing ends the ShowDialog call below with OK.
                frm.DialogResult = DialogResult.OK
                frm.Close()
            Catch ex As Exception
                AppMsg.Error("خطأ أثناء حفظ الجهاز:" & vbCrLf & ex.Message)
            End Try
        End Sub

        AddHandler btnCancel.Click,
        Sub()
            frm.DialogResult = DialogResult.Cancel
            frm.Close()
        End Sub

        ' Only these six controls are added here; the text boxes and their labels were already
        ' added by CreateFingerprintEditorTextBox.
        frm.Controls.Add(lblTitle)
        frm.Controls.Add(lblType)
        frm.Controls.Add(cmbType)
        frm.Controls.Add(chkActive)
        frm.Controls.Add(btnSave)
        frm.Controls.Add(btnCancel)

        ' The dialog is modal and owned by this form. It is disposed afterwards because a form
        ' shown with ShowDialog is not disposed when it closes.
        frm.ShowDialog(Me)
        frm.Dispose()
    End Sub
    ''' <summary>
    ''' Adds one row of the editor to frm at height topValue: a bold label in the right column at X
    ''' 400 and a 330-pixel text box at X 60. It returns the box so the caller can read its text
    ''' later. New boxes are right-to-left and right-aligned for Arabic text.
    ''' </summary>
    Private Function CreateFingerprintEditorTextBox(frm As Form, labelText As String, valueText As String, topValue As Integer) As TextBox
        Dim lbl As New Label()
        lbl.Text = labelText
        lbl.Font = New Font("Cairo", 9.0!, FontStyle.Bold)
        lbl.ForeColor = Color.FromArgb(70, 80, 95)
        lbl.TextAlign = ContentAlignment.MiddleRight
        lbl.Location = New Point(400, topValue)
        lbl.Size = New Size(110, 30)

        Dim txt As New TextBox()
        txt.Font = New Font("Cairo", 10.0!, FontStyle.Regular)
        txt.Text = valueText
        txt.Location = New Point(60, topValue)
        txt.Size = New Size(330, 34)
        txt.RightToLeft = RightToLeft.Yes
        txt.TextAlign = HorizontalAlignment.Right

        frm.Controls.Add(lbl)
        frm.Controls.Add(txt)

        Return txt
    End Function
    ''' <summary>
    ''' Saves one device row. A positive id runs an UPDATE that also stamps UpdatedAt; any other id
    ''' runs an INSERT, which leaves CreatedAt to its default and the status and timestamp columns
    ''' NULL. An empty model or password is stored as an empty string, not NULL.
    ''' </summary>
    Private Sub SaveFingerprintDevice(
    deviceId As Integer,
    deviceName As String,
    deviceModel As String,
    deviceType As String,
    ipAddress As String,
    portNumber As Integer,
    machineNumber As Integer,
    commPassword As String,
    isActive As Boolean)

        Using con As New SqlClient.SqlConnection(ConnectionString)
            con.Open()

            Dim sql As String

            ' Uses the same rule as the editor: a positive id means an existing row, and anything
            ' else means a new one.
            If deviceId > 0 Then
                sql =
                "UPDATE FingerprintDevices SET " &
                "DeviceName = @DeviceName," &
                " DeviceModel = @DeviceModel," &
                " DeviceType = @DeviceType," &
                " IPAddress = @IPAddress," &
                " PortNumber = @PortNumber," &
                " MachineNumber = @MachineNumber," &
                " CommPassword = @CommPassword, " &
                "IsActive = @IsActive, " &
                "UpdatedAt = GETDATE() WHERE DeviceID = @DeviceID"
            Else
                sql =
                "INSERT INTO FingerprintDevices" &
                " (DeviceName, DeviceModel," &
                " DeviceType, IPAddress," &
                " PortNumber, MachineNumber," &
                " CommPassword, IsActive)" &
                " VALUES" &
                " (@DeviceName, @DeviceModel," &
                " @DeviceType, @IPAddress," &
                " @PortNumber, @MachineNumber," &
                " @CommPassword, @IsActive)"
            End If

            Using cmd As New SqlClient.SqlCommand(sql, con)
                cmd.Parameters.AddWithValue("@DeviceName", deviceName)
                cmd.Parameters.AddWithValue("@DeviceModel", deviceModel)
                cmd.Parameters.AddWithValue("@DeviceType", deviceType)
                cmd.Parameters.AddWithValue("@IPAddress", ipAddress)
                cmd.Parameters.AddWithValue("@PortNumber", portNumber)
                cmd.Parameters.AddWithValue("@MachineNumber", machineNumber)
                cmd.Parameters.AddWithValue("@CommPassword", commPassword)
                cmd.Parameters.AddWithValue("@IsActive", isActive)
                cmd.Parameters.AddWithValue("@DeviceID", deviceId)

                ' Throws on a unique-index violation or a connection failure; the exception
                ' reaches the editor's Save handler.
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Deletes the selected device after a Yes answer, then reloads the grid and reports success.
    ''' </summary>
    Private Sub DeleteSelectedFingerprintDevice()
        Dim deviceId As Integer = GetSelectedFingerprintDeviceId()

        ' A value of 0 or less from GetSelectedFingerprintDeviceId means no usable row is
        ' selected, so no prompt is shown.
        If deviceId <= 0 Then
            AppMsg.Warning("فضلاً اختر جهازًا للحذف")
            Exit Sub
        End If

        Dim answer As DialogResult = AppMsg.Confirm("هل تريد حذف جهاز البصمة المحدد؟")
        If answer <> DialogResult.Yes Then Exit Sub

        Using con As New SqlClient.SqlConnection(ConnectionString)
            con.Open()

            Dim sql As String =
                "DELETE FROM FingerprintDevices WHERE DeviceID = @DeviceID"

            Using cmd As New SqlClient.SqlCommand(sql, con)
                cmd.Parameters.AddWithValue("@DeviceID", deviceId)
                cmd.ExecuteNonQuery()
            End Using
        End Using

        ' Called without search text, so the reloaded list ignores any filter typed in the search
        ' box.
        LoadFingerprintDevicesGrid()
        AppMsg.Success("تم حذف الجهاز")
    End Sub
    ''' <summary>
    ''' Reads the device's address and port from the database rather than the grid, tries a plain
    ''' TCP connection with a 4000 ms limit, stores the result, reloads the grid and shows the
    ''' outcome.
    ''' </summary>
    Private Sub TestSelectedFingerprintDeviceConnection()
        Dim deviceId As Integer = GetSelectedFingerprintDeviceId()

        If deviceId <= 0 Then
            AppMsg.Warning("فضلاً اختر جهازًا لاختبار الاتصال")
            Exit Sub
        End If

        Dim ipAddress As String = ""
        Dim portNumber As Integer = 4370
        Dim deviceName As String = ""

        Using con As New SqlClient.SqlConnection(ConnectionString)
            con.Open()

            Dim sql As String =
            "SELECT TOP 1 DeviceName, IPAddress, PortNumber FROM FingerprintDevices WHERE DeviceID = @DeviceID"

            Using cmd As New SqlClient.SqlCommand(sql, con)
                cmd.Parameters.AddWithValue("@DeviceID", deviceId)

                Using dr = cmd.ExecuteReader()
                    ' When no row matches, the address stays empty and the port stays 4370. The
                    ' probe then returns False, and the status update matches no row.
                    If dr.Read() Then
                        deviceName = dr("DeviceName").ToString()
                        ipAddress = dr("IPAddress").ToString()
                        portNumber = Convert.ToInt32(dr("PortNumber"))
                    End If
                End Using
            End Using
        End Using

        ' The wait cursor covers only the blocking probe, which can hold the UI thread for up to
        ' four seconds.
        Cursor.Current = Cursors.WaitCursor

        ' This opens only a TCP socket, not an SDK session. Success means the port accepted a
        ' connection, not that the device accepted SDK commands.
        Dim connected As Boolean = TestTcpConnection(ipAddress, portNumber, 4000)

        Cursor.Current = Cursors.Default

        ' The status is written before the reload, so the refreshed grid shows the new colour and
        ' time straight away.
        UpdateFingerprintDeviceConnectionStatus(deviceId, connected)
        LoadFingerprintDevicesGrid()

        If connected Then
            AppMsg.Success("تم الاتصال بالجهاز بنجاح" &
                              vbCrLf & "الجهاز: " & deviceName &
                              vbCrLf & "العنوان: " & ipAddress & ":" & portNumber.ToString())
        Else
            AppMsg.Error("فشل الاتصال بالجهاز" &
                            vbCrLf & "تأكد من تشغيل الجهاز واتصاله بالشبكة" &
                            vbCrLf & "العنوان: " & ipAddress & ":" & portNumber.ToString())
        End If
    End Sub
    ''' <summary>
    ''' Starts an asynchronous connect and waits for it up to timeoutMilliseconds. It returns False
    ''' on a timeout or on any exception, and the Finally block closes the client on every path.
    ''' </summary>
    Private Function TestTcpConnection(ipAddress As String, portNumber As Integer, timeoutMilliseconds As Integer) As Boolean
        Dim tcp As New TcpClient()

        Try
            Dim ar As IAsyncResult = tcp.BeginConnect(ipAddress, portNumber, Nothing, Nothing)
            Dim waitHandle = ar.AsyncWaitHandle

            ' WaitOne returns False when the time runs out. Returning from inside Try still runs
            ' Finally, which closes the pending socket.
            If Not waitHandle.WaitOne(timeoutMilliseconds, False) Then Return False

            ' EndConnect rethrows connection errors such as a refused connection; the Catch block
            ' below turns them into False.
            tcp.EndConnect(ar)

            Return tcp.Connected
        Catch
            Return False
        Finally
            Try
                tcp.Close()
            Catch
            End Try
        End Try
    End Function
    ''' <summary>
    ''' Writes the connected or failed text and stamps both LastConnectionAt and UpdatedAt. It is
    ''' called by the connection test and after a restart.
    ''' </summary>
    Private Sub UpdateFingerprintDeviceConnectionStatus(deviceId As Integer, isConnected As Boolean)
        Using con As New SqlClient.SqlConnection(ConnectionString)
            con.Open()

            Dim sql As String =
            "UPDATE FingerprintDevices SET LastConnectionStatus = @StatusText," &
            " LastConnectionAt = GETDATE(), UpdatedAt = GETDATE()" &
            " WHERE DeviceID = @DeviceID"

            Using cmd As New SqlClient.SqlCommand(sql, con)
                ' These two texts must match the Case values in LoadFingerprintDevicesGrid
                ' exactly; otherwise the status cell falls back to grey.
                cmd.Parameters.AddWithValue("@StatusText", If(isConnected, "متصل", "فشل"))
                cmd.Parameters.AddWithValue("@DeviceID", deviceId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' IPAddress.TryParse also accepts IPv6 text, so the address-family check limits the result to
    ''' IPv4.
    ''' </summary>
    Private Function IsValidIPv4Address(ipAddress As String) As Boolean
        Dim parsedIp As System.Net.IPAddress = Nothing

        If Not System.Net.IPAddress.TryParse(ipAddress, parsedIp) Then
            Return False
        End If

        Return parsedIp.AddressFamily = Sockets.AddressFamily.InterNetwork
    End Function
    ''' <summary>
    ''' Turns a type-combo label into the stored code. The labels must match the combo items
    ''' exactly, and any other text falls back to FingerprintAndFace.
    ''' </summary>
    Private Function GetFingerprintDeviceTypeCode(arabicText As String) As String
        Select Case arabicText
            Case "بصمة إصبع"
                Return "Fingerprint"
            Case "تعرف على الوجه"
                Return "Face"
            Case Else
                Return "FingerprintAndFace"
        End Select
    End Function
    ''' <summary>
    ''' Turns a stored code into the grid label. An unknown or empty code is shown as the combined
    ''' type; that label is shorter than the matching combo item.
    ''' </summary>
    Private Function GetFingerprintDeviceTypeArabic(typeCode As String) As String
        Select Case typeCode
            Case "Fingerprint"
                Return "بصمة إصبع"
            Case "Face"
                Return "تعرف على الوجه"
            Case Else
                Return "بصمة + وجه"
        End Select
    End Function
End Class
