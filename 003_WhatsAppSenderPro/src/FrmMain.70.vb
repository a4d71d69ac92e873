' Part of the main form that handles fingerprint-device sync through the zkemkeeper CZKEM SDK. It
' shows comparison results in a modal grid, saves each person's per-device sync outcome to SQL
' Server, and offers a tools dialog that wipes users, fingerprints or passwords on one chosen
' device. A delete runs from a tools-dialog button through GetFpSyncToolsSelectedDevice and
' ExecuteFpSyncDeviceTool, which gets a connection from GetOrConnectFpSyncToolsDevice and then
' refreshes the device's row in dgvFpSyncDevices. Shared form state includes the fpSyncConnections
' cache keyed by DeviceID, the fpSyncOperationBusy flag that stops overlapping device operations,
' and the device grid. Both dialogs are built in code as borderless forms given a rounded painted
' frame by ApplyModernRoundedFrame.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO.Ports
Imports zkemkeeper

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a borderless modal dialog that binds resultTable to a read-only grid; deviceCount is
    ''' used only in the title text. Columns are tuned by name after binding, and status cells are
    ''' coloured by their text. The dialog is disposed once ShowDialog returns.
    ''' </summary>
    Private Sub ShowFpSyncComparisonResults(resultTable As DataTable, deviceCount As Integer)
        Dim dlg As New Form()
        dlg.Text = "نتيجة مراجعة أجهزة البصمة"
        dlg.StartPosition = FormStartPosition.CenterParent
        dlg.Size = New Size(1120, 680)
        dlg.MinimumSize = New Size(900, 560)
        dlg.BackColor = Color.FromArgb(247, 249, 252)
        dlg.Font = New Font("Cairo", 8.5F)
        dlg.RightToLeft = RightToLeft.Yes
        dlg.RightToLeftLayout = True
        dlg.ShowInTaskbar = False
        ' There is no caption bar, so the caption text is cleared below; ApplyModernRoundedFrame
        ' sets the same border style again later.
        dlg.FormBorderStyle = FormBorderStyle.None
        dlg.ControlBox = False
        dlg.MaximizeBox = False
        dlg.MinimizeBox = False
        dlg.Text = ""

        Dim lblTitle As New Label()
        lblTitle.Dock = DockStyle.Top
        lblTitle.Height = 58
        lblTitle.BackColor = Color.White
        lblTitle.ForeColor = Color.FromArgb(25, 48, 94)
        lblTitle.Font = New Font("Cairo", 11.0F, FontStyle.Bold)
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        lblTitle.Text = "نتيجة المقارنة الفعلية مع " & deviceCount.ToString() & " أجهزة"

        Dim dgv As New DataGridView()
        dgv.Dock = DockStyle.Fill
        dgv.BackgroundColor = Color.White
        dgv.BorderStyle = BorderStyle.FixedSingle
        dgv.RightToLeft = RightToLeft.Yes
        ' The grid shows resultTable's columns as they are, and the handlers further down only
        ' adjust the columns they find by name.
        dgv.DataSource = resultTable
        dgv.ReadOnly = True
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.AllowUserToResizeRows = False
        dgv.AllowUserToResizeColumns = False
        dgv.AllowUserToOrderColumns = False
        dgv.RowHeadersVisible = False
        dgv.MultiSelect = False
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' In Fill mode each FillWeight is a relative share of the width. For example, the note
        ' column at 200 gets about 2.35 times the width of a column at 85.
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgv.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        dgv.RowTemplate.Height = 32
        dgv.RowTemplate.Resizable = DataGridViewTriState.False
        dgv.EnableHeadersVisualStyles = False
        dgv.ColumnHeadersHeight = 40
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgv.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single

        dgv.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(35, 45, 65)
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgv.ColumnHeadersDefaultCellStyle.SelectionBackColor = Color.FromArgb(35, 45, 65)
        dgv.ColumnHeadersDefaultCellStyle.SelectionForeColor = Color.White
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
        dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgv.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True

        dgv.DefaultCellStyle.Font = New Font("Cairo", 8.0F, FontStyle.Regular)
        dgv.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgv.DefaultCellStyle.SelectionBackColor = Color.FromArgb(232, 240, 250)
        dgv.DefaultCellStyle.SelectionForeColor = Color.FromArgb(35, 45, 65)
        dgv.RowsDefaultCellStyle.BackColor = Color.White
        dgv.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(247, 249, 252)
        dgv.GridColor = Color.FromArgb(205, 211, 220)

        Dim bottomPanel As New Panel()
        bottomPanel.Dock = DockStyle.Bottom
        bottomPanel.Height = 54
        bottomPanel.BackColor = Color.White

        Dim btnClose As Button = CreateFpSyncButton("إغلاق", Color.FromArgb(35, 45, 65), 115)
        btnClose.Top = 10

        ' Keeps the close button centred whenever the panel resizes. For example, a 1120-pixel
        ' panel and a 115-pixel button give Left = (1120 - 115) \ 2 = 502. The guard skips the
        ' update once either control is disposed.
        AddHandler bottomPanel.Resize,
            Sub()
                If btnClose Is Nothing OrElse bottomPanel.IsDisposed OrElse btnClose.IsDisposed Then Exit Sub
                btnClose.Left = (bottomPanel.ClientSize.Width - btnClose.Width) \ 2
            End Sub

        AddHandler btnClose.Click, Sub() dlg.Close()

        bottomPanel.Controls.Add(btnClose)
        ' The Fill grid is added first and the edge-docked panel and title after it, so the title
        ' and bottom panel take their edges and the grid fills only the space left between them.
        dlg.Controls.Add(dgv)
        dlg.Controls.Add(bottomPanel)
        dlg.Controls.Add(lblTitle)

        ' Each column is adjusted only if the bound table has a column with that name, so tables
        ' without some columns still display. Any error while adjusting is swallowed and leaves
        ' the default layout.
        AddHandler dgv.DataBindingComplete,
            Sub(sender, e)
                Try
                    If dgv.Columns.Contains("الحالة") Then
                        dgv.Columns("الحالة").FillWeight = 135
                        dgv.Columns("الحالة").HeaderText = "الحالة"
                        dgv.Columns("الحالة").SortMode = DataGridViewColumnSortMode.Automatic
                    End If

                    ' Only the header text changes here; the column keeps its original name, and
                    ' that name is what later lookups use.
                    If dgv.Columns.Contains("مطابقة") Then
                        dgv.Columns("مطابقة").FillWeight = 85
                        dgv.Columns("مطابقة").HeaderText = "الأجهزة"
                    End If

                    If dgv.Columns.Contains("الرقم القومي") Then
                        dgv.Columns("الرقم القومي").FillWeight = 135
                    End If

                    If dgv.Columns.Contains("Enroll Number") Then
                        dgv.Columns("Enroll Number").FillWeight = 90
                    End If

                    If dgv.Columns.Contains("الاسم") Then
                        dgv.Columns("الاسم").FillWeight = 135
                    End If

                    If dgv.Columns.Contains("Scan Finger") Then
                        dgv.Columns("Scan Finger").FillWeight = 85
                    End If

                    If dgv.Columns.Contains("Scan Face") Then
                        dgv.Columns("Scan Face").FillWeight = 85
                    End If

                    If dgv.Columns.Contains("ملاحظة") Then
                        dgv.Columns("ملاحظة").FillWeight = 200
                    End If
                Catch
                End Try
            End Sub

        ' Fires for every cell paint, but it acts only on the column whose header text is the
        ' status label. A null value becomes an empty string, and only the two exact trimmed
        ' status words get coloured; any other value keeps the default style.
        AddHandler dgv.CellFormatting,
            Sub(sender, e)
                Try
                    Dim colName As String = dgv.Columns(e.ColumnIndex).HeaderText

                    If Not String.Equals(colName, "الحالة", StringComparison.Ordinal) Then Exit Sub

                    Dim cellText As String = If(e.Value, "").ToString().Trim()
                    If cellText = "مختلف" Then
                        e.CellStyle.BackColor = Color.FromArgb(255, 235, 238)
                        e.CellStyle.ForeColor = Color.FromArgb(210, 55, 65)
                        e.CellStyle.SelectionBackColor = Color.FromArgb(255, 235, 238)
                        e.CellStyle.SelectionForeColor = Color.FromArgb(210, 55, 65)
                        ' A new Font is created on each formatting call for a matching cell.
                        e.CellStyle.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
                    ElseIf cellText = "مطابق" Then
                        e.CellStyle.BackColor = Color.FromArgb(232, 245, 233)
                        e.CellStyle.ForeColor = Color.FromArgb(46, 125, 50)
                        e.CellStyle.SelectionBackColor = Color.FromArgb(232, 245, 233)
                        e.CellStyle.SelectionForeColor = Color.FromArgb(46, 125, 50)
                        e.CellStyle.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
                    End If
                Catch
                End Try
            End Sub

        ' After a sort, each row's default style is recoloured from its status value, so the whole
        ' row is tinted and not only the status cell. If the status column does not exist, r.Cells
        ' throws and the empty Catch ends the loop.
        AddHandler dgv.Sorted,
            Sub(sender, e)
                Try
                    For Each r As DataGridViewRow In dgv.Rows
                        Dim cellText As String = If(r.Cells("الحالة").Value, "").ToString().Trim()
                        If cellText = "مختلف" Then
                            r.DefaultCellStyle.BackColor = Color.FromArgb(255, 235, 238)
                            r.DefaultCellStyle.ForeColor = Color.FromArgb(210, 55, 65)
                            r.DefaultCellStyle.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
                        ElseIf cellText = "مطابق" Then
                            r.DefaultCellStyle.BackColor = Color.FromArgb(232, 245, 233)
                            r.DefaultCellStyle.ForeColor = Color.FromArgb(46, 125, 50)
                            r.DefaultCellStyle.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
                        End If
                    Next
                Catch
                End Try
            End Sub

        ' The frame is applied before ShowDialog so that its Shown, SizeChanged and Paint handlers
        ' are in place for the first display.
        ApplyModernRoundedFrame(dlg, Color.FromArgb(25, 48, 94))
        dlg.ShowDialog(Me)
        dlg.Dispose()
    End Sub
    ''' <summary>
    ''' Upserts one sync-result row for a person on a device. The row is keyed by DeviceID plus
    ''' trimmed national ID, and the national ID also fills DeviceEnrollNumber.
    ''' </summary>
    Private Sub SaveFpSyncResult(contactId As Integer?, nationalId As String, deviceId As Integer,
                                 serverFingerprintCount As Integer, deviceFingerprintCount As Integer,
                                 statusCode As String, errorText As String)
        ' A null, empty or whitespace-only national ID writes nothing.
        If nationalId Is Nothing OrElse nationalId.Trim() = "" Then Exit Sub

        Try
            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()
                ' A single batch either updates the existing DeviceID/NationalID row or inserts a
                ' new one. In both cases LastSyncAt takes the database server's clock from
                ' GETDATE().
                Dim q As String = "IF EXISTS (SELECT 1 FROM FingerprintDeviceSync WHERE DeviceID = @DeviceID AND NationalID = @NationalID) " &
                                   "BEGIN UPDATE FingerprintDeviceSync SET ContactID = @ContactID, DeviceEnrollNumber = @NationalID, " &
                                   "ServerFingerprintCount = @ServerCount, DeviceFingerprintCount = @DeviceCount, " &
                                   "LastSyncStatus = @StatusCode, LastSyncError = @ErrorText, LastSyncAt = GETDATE() " &
                                   "WHERE DeviceID = @DeviceID AND NationalID = @NationalID END " &
                                   "ELSE BEGIN INSERT INTO FingerprintDeviceSync (ContactID, NationalID, DeviceID, DeviceEnrollNumber, " &
                                   "ServerFingerprintCount, DeviceFingerprintCount, LastSyncStatus, LastSyncError, LastSyncAt) " &
                                   "VALUES (@ContactID, @NationalID, @DeviceID, @NationalID, @ServerCount, @DeviceCount, " &
                                   "@StatusCode, @ErrorText, GETDATE()) END"
                Using cmd As New SqlCommand(q, conn)
                    ' A missing contact ID is stored as SQL NULL.
                    If contactId.HasValue Then
                        cmd.Parameters.AddWithValue("@ContactID", contactId.Value)
                    Else
                        cmd.Parameters.AddWithValue("@ContactID", DBNull.Value)
                    End If
                    cmd.Parameters.AddWithValue("@NationalID", nationalId.Trim())
                    cmd.Parameters.AddWithValue("@DeviceID", deviceId)
                    cmd.Parameters.AddWithValue("@ServerCount", serverFingerprintCount)
                    cmd.Parameters.AddWithValue("@DeviceCount", deviceFingerprintCount)
                    cmd.Parameters.AddWithValue("@StatusCode", statusCode)
                    ' A null error text is stored as an empty string.
                    cmd.Parameters.AddWithValue("@ErrorText", If(errorText, ""))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Returns text holding the SDK's last error code, read through GetLastError's ByRef argument.
    ''' If that call throws, a generic failure text is returned instead. Callers append the result
    ''' directly to their own message.
    ''' </summary>
    Private Function GetFpSyncSdkError(sdk As CZKEM) As String
        Try
            Dim errCode As Integer = 0
            sdk.GetLastError(errCode)
            Return "خطأ الجهاز رقم " & errCode.ToString()
        Catch
            Return "فشل تنفيذ العملية على الجهاز"
        End Try
    End Function

    ''' <summary>
    ''' Opens a fixed-size modal dialog listing the devices currently in dgvFpSyncDevices. Each of
    ''' its three delete buttons asks for two confirmations before calling ExecuteFpSyncDeviceTool,
    ''' which writes its progress and outcome to the status label here.
    ''' </summary>
    Private Sub ShowFpSyncDeviceToolsDialog()
        ' The dialog needs the device grid to fill its combo box, so without it the method only
        ' warns.
        If dgvFpSyncDevices Is Nothing OrElse dgvFpSyncDevices.IsDisposed Then
            AppMsg.Warning("قائمة أجهزة البصمة غير متاحة")
            Exit Sub
        End If

        Dim dlg As New Form()
        With dlg
            .StartPosition = FormStartPosition.CenterParent
            .Size = New Size(680, 410)
            ' Setting the minimum and maximum to the same size makes the dialog non-resizable,
            ' which the fixed pixel positions below depend on.
            .MinimumSize = .Size
            .MaximumSize = .Size
            .FormBorderStyle = FormBorderStyle.None
            .ControlBox = False
            .MaximizeBox = False
            .MinimizeBox = False
            .ShowInTaskbar = False
            .KeyPreview = True
            .BackColor = Color.White
            .Padding = New Padding(0)
            .RightToLeft = RightToLeft.Yes
            .RightToLeftLayout = True
            .Font = New Font("Cairo", 8.5F, FontStyle.Regular)
        End With

        ' The background panel is inset 3 pixels on every side, so the frame painted on the form
        ' stays visible around it. For example, a 680x410 client gives a 674x404 panel.
        Dim bg As New Panel()
        bg.Dock = DockStyle.None
        bg.Left = 3
        bg.Top = 3
        bg.Width = dlg.ClientSize.Width - 6
        bg.Height = dlg.ClientSize.Height - 6
        bg.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        bg.Margin = New Padding(0)
        bg.Padding = New Padding(22)
        bg.BackColor = Color.FromArgb(247, 249, 252)

        Dim lblTitle As New Label()
        lblTitle.Left = 22
        lblTitle.Top = 16
        lblTitle.Width = 634
        lblTitle.Height = 45
        lblTitle.Text = "أدوات إدارة جهاز البصمة"
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        lblTitle.ForeColor = Color.FromArgb(35, 45, 65)
        lblTitle.Font = New Font("Cairo", 12.0F, FontStyle.Bold)

        Dim selectionPanel As New Panel()
        selectionPanel.Left = 22
        selectionPanel.Top = 72
        selectionPanel.Width = 634
        selectionPanel.Height = 82
        selectionPanel.BackColor = Color.White

        Dim lblDevice As New Label()
        lblDevice.Left = 470
        lblDevice.Top = 8
        lblDevice.Width = 135
        lblDevice.Height = 25
        lblDevice.Text = "اختر الجهاز"
        lblDevice.TextAlign = ContentAlignment.MiddleRight
        lblDevice.ForeColor = Color.FromArgb(35, 45, 65)
        lblDevice.Font = New Font("Cairo", 8.5F, FontStyle.Bold)

        Dim combo As New ComboBox()
        combo.Left = 24
        combo.Top = 38
        combo.Width = 586
        combo.Height = 31
        combo.DropDownStyle = ComboBoxStyle.DropDownList
        combo.FlatStyle = FlatStyle.Flat
        combo.RightToLeft = RightToLeft.Yes
        combo.Font = New Font("Cairo", 8.5F, FontStyle.Regular)

        selectionPanel.Controls.Add(lblDevice)
        selectionPanel.Controls.Add(combo)

        Dim warningPanel As New Panel()
        warningPanel.Left = 22
        warningPanel.Top = 166
        warningPanel.Width = 634
        warningPanel.Height = 48
        warningPanel.BackColor = Color.FromArgb(255, 248, 235)

        Dim lblWarning As New Label()
        lblWarning.Dock = DockStyle.Fill
        lblWarning.Padding = New Padding(12, 0, 12, 0)
        lblWarning.Text = "عمليات الحذف تتم من الجهاز المحدد فقط، ولا يتم حذف أي بيانات من قاعدة البرنامج."
        lblWarning.TextAlign = ContentAlignment.MiddleCenter
        lblWarning.ForeColor = Color.FromArgb(200, 80, 45)
        lblWarning.Font = New Font("Cairo", 8.0F, FontStyle.Bold)

        warningPanel.Controls.Add(lblWarning)

        ' The three buttons share a width and a row. For example, the first spans 22 to 216, and
        ' the next starts at 242, leaving a 26-pixel gap.
        Dim buttonWidth As Integer = 194
        Dim buttonHeight As Integer = 46
        Dim buttonTop As Integer = 230

        Dim btnDeleteAllFingerprints As Button = CreateFpSyncButton("حذف جميع البصمات", Color.FromArgb(123, 31, 162), buttonWidth)
        btnDeleteAllFingerprints.Left = 22
        btnDeleteAllFingerprints.Top = buttonTop
        btnDeleteAllFingerprints.Height = buttonHeight
        btnDeleteAllFingerprints.Cursor = Cursors.Hand

        Dim btnDeleteAllPasswords As Button = CreateFpSyncButton("حذف كلمات المرور", Color.FromArgb(245, 124, 0), buttonWidth)
        btnDeleteAllPasswords.Left = 242
        btnDeleteAllPasswords.Top = buttonTop
        btnDeleteAllPasswords.Height = buttonHeight
        btnDeleteAllPasswords.Cursor = Cursors.Hand

        Dim btnDeleteAllUsers As Button = CreateFpSyncButton("حذف جميع المستخدمين", Color.FromArgb(218, 55, 65), buttonWidth)
        btnDeleteAllUsers.Left = 462
        btnDeleteAllUsers.Top = buttonTop
        btnDeleteAllUsers.Height = buttonHeight
        btnDeleteAllUsers.Cursor = Cursors.Hand

        Dim statusPanel As New Panel()
        statusPanel.Left = 22
        statusPanel.Top = 290
        statusPanel.Width = 634
        statusPanel.Height = 42
        statusPanel.BackColor = Color.White

        Dim lblStatus As New Label()
        lblStatus.Dock = DockStyle.Fill
        lblStatus.Text = "اختر الجهاز ثم اختر العملية المطلوبة"
        lblStatus.TextAlign = ContentAlignment.MiddleCenter
        lblStatus.ForeColor = Color.FromArgb(90, 100, 115)
        lblStatus.Font = New Font("Cairo", 8.5F, FontStyle.Bold)

        statusPanel.Controls.Add(lblStatus)

        Dim btnClose As Button = CreateFpSyncButton("إغلاق", Color.FromArgb(35, 45, 65), 130)
        ' Centred on the dialog width: (680 - 130) \ 2 = 275.
        btnClose.Left = (dlg.ClientSize.Width - 130) \ 2
        btnClose.Top = 346
        btnClose.Height = 38
        btnClose.Cursor = Cursors.Hand

        ' Builds one combo item per device row and skips the grid's new-row placeholder. Cell
        ' values are converted directly, so each named column must exist and hold a convertible
        ' value.
        For Each dr As DataGridViewRow In dgvFpSyncDevices.Rows
            If dr.IsNewRow Then Continue For

            Dim item As New StudentFingerprintDeviceItem()
            item.DeviceID = Convert.ToInt32(dr.Cells("DeviceID").Value)
            item.DeviceName = Convert.ToString(dr.Cells("DeviceName").Value)
            item.Address = Convert.ToString(dr.Cells("IPAddress").Value)
            item.Port = Convert.ToInt32(dr.Cells("PortNumber").Value)
            item.MachineNumber = Convert.ToInt32(dr.Cells("MachineNumber").Value)

            combo.Items.Add(item)
        Next

        ' The first device is preselected. With no rows nothing is selected, and the buttons then
        ' only warn.
        If combo.Items.Count > 0 Then
            combo.SelectedIndex = 0
        End If

        ' Each delete button follows the same order: it requires a selected device, asks twice
        ' (any answer other than Yes stops), and only then runs the operation code on that device.
        AddHandler btnDeleteAllUsers.Click,
            Sub()
                Dim item As StudentFingerprintDeviceItem = GetFpSyncToolsSelectedDevice(combo)
                If item Is Nothing Then
                    AppMsg.Warning("اختر جهاز")
                    Exit Sub
                End If

                Dim result As DialogResult = AppMsg.Confirm("سيتم حذف جميع المستخدمين من الجهاز  ", "تحذير خطير")
                If result = DialogResult.Yes Then
                    Dim result2 As DialogResult = AppMsg.Confirm("سيتم حذف جميع المستخدمين من الجهاز  ", "تحذير خطير")
                    If result2 = DialogResult.Yes Then
                        ExecuteFpSyncDeviceTool(item, "DELETE_USERS", lblStatus)
                    End If
                End If
            End Sub

        AddHandler btnDeleteAllPasswords.Click,
            Sub()
                Dim item As StudentFingerprintDeviceItem = GetFpSyncToolsSelectedDevice(combo)
                If item Is Nothing Then
                    AppMsg.Warning("اختر جهاز")
                    Exit Sub
                End If

                Dim result As DialogResult = AppMsg.Confirm("سيتم حذف كلمات المرور من جميع المستخدمين المسجلين في الجهاز   ")
                If result = DialogResult.Yes Then
                    Dim result2 As DialogResult = AppMsg.Confirm("سيتم حذف كلمات المرور من جميع المستخدمين المسجلين في الجهاز   ")
                    If result2 = DialogResult.Yes Then
                        ExecuteFpSyncDeviceTool(item, "DELETE_PASSWORDS", lblStatus)
                    End If
                End If
            End Sub

        AddHandler btnDeleteAllFingerprints.Click,
            Sub()
                Dim item As StudentFingerprintDeviceItem = GetFpSyncToolsSelectedDevice(combo)
                If item Is Nothing Then
                    AppMsg.Warning("اختر جهاز")
                    Exit Sub
                End If

                Dim result As DialogResult = AppMsg.Confirm("سيتم حذف جميع البصمات من الجهاز ")
                If result = DialogResult.Yes Then
                    Dim result2 As DialogResult = AppMsg.Confirm("سيتم حذف جميع البصمات من الجهاز ")
                    If result2 = DialogResult.Yes Then
                        ExecuteFpSyncDeviceTool(item, "DELETE_FINGERPRINTS", lblStatus)
                    End If

                End If
            End Sub

        AddHandler btnClose.Click, Sub() dlg.Close()
        ' KeyPreview is set on the dialog, so Escape reaches the form's KeyDown even while a child
        ' control has focus.
        AddHandler dlg.KeyDown,
            Sub(sender, e)
                If e.KeyCode = Keys.Escape Then
                    dlg.Close()
                End If
            End Sub

        bg.Controls.Add(lblTitle)
        bg.Controls.Add(selectionPanel)
        bg.Controls.Add(warningPanel)
        bg.Controls.Add(btnDeleteAllFingerprints)
        bg.Controls.Add(btnDeleteAllPasswords)
        bg.Controls.Add(btnDeleteAllUsers)
        bg.Controls.Add(statusPanel)
        bg.Controls.Add(btnClose)
        dlg.Controls.Add(bg)
        ' The panel is rounded on Shown, once its final size is known.
        AddHandler dlg.Shown,
            Sub(sender, e)
                ApplyRoundedControlRegion(bg, 18)
            End Sub
        ' This dialog gets a wider orange frame with an explicit radius of 18.
        ApplyModernRoundedFrame(dlg, Color.FromArgb(239, 108, 0), 18, 2.4F)
        dlg.ShowDialog(Me)
        dlg.Dispose()
    End Sub

    ''' <summary>
    ''' Turns a form into a borderless window with rounded corners and a painted outline. The region
    ''' is rebuilt on Shown and on every SizeChanged, and the outline is drawn on each Paint. The
    ''' handlers are added on every call, so calling this twice on one form stacks duplicate
    ''' handlers.
    ''' </summary>
    Private Sub ApplyModernRoundedFrame(frm As Form, borderColor As Color, Optional radius As Integer = 18, Optional borderWidth As Single = 2.2F)
        If frm Is Nothing Then Exit Sub

        frm.FormBorderStyle = FormBorderStyle.None
        frm.ControlBox = False
        frm.BackColor = Color.White
        frm.Padding = New Padding(0)

        AddHandler frm.Shown,
            Sub(sender, e)
                ApplyRoundedControlRegion(frm, radius)
                frm.Invalidate()
            End Sub

        AddHandler frm.SizeChanged,
            Sub(sender, e)
                ApplyRoundedControlRegion(frm, radius)
                frm.Invalidate()
            End Sub

        AddHandler frm.Paint,
            Sub(sender, e)
                Try
                    e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                    ' The outline rectangle is inset from the client edge so the pen stays inside
                    ' the clipped region. For example, a 680x410 client gives a rectangle of (1,
                    ' 1, 677, 407).
                    Dim rect As New Rectangle(1, 1, frm.ClientSize.Width - 3, frm.ClientSize.Height - 3)
                    ' Very small forms get no outline, and drawing errors are swallowed so
                    ' painting cannot throw.
                    If rect.Width <= 4 OrElse rect.Height <= 4 Then Exit Sub

                    Using borderPath As GraphicsPath = CreateRoundedRectanglePath(rect, radius)
                        Using pen As New Pen(borderColor, borderWidth)
                            pen.LineJoin = LineJoin.Round
                            pen.Alignment = PenAlignment.Center
                            e.Graphics.DrawPath(pen, borderPath)
                        End Using
                    End Using
                Catch
                End Try
            End Sub
    End Sub

    ''' <summary>
    ''' Clips a control to a rounded rectangle that covers its client area. Controls that are
    ''' disposed or 2 pixels or smaller in either dimension are left unchanged.
    ''' </summary>
    Private Sub ApplyRoundedControlRegion(targetControl As Control, radius As Integer)
        If targetControl Is Nothing OrElse targetControl.IsDisposed Then Exit Sub
        If targetControl.ClientSize.Width <= 2 OrElse targetControl.ClientSize.Height <= 2 Then Exit Sub

        ' The radius is clamped between 1 and half the smaller side. For example, a 40x30 control
        ' asked for 18 gets min(18, 15) = 15.
        Dim safeRadius As Integer = Math.Max(1, Math.Min(radius, Math.Min(targetControl.ClientSize.Width, targetControl.ClientSize.Height) \ 2))
        Using path As GraphicsPath = CreateRoundedRectanglePath(New Rectangle(0, 0, targetControl.ClientSize.Width - 1, targetControl.ClientSize.Height - 1), safeRadius)
            ' The new region is assigned before the old one is disposed, so the control always has
            ' a valid region.
            Dim oldRegion As Region = targetControl.Region
            targetControl.Region = New Region(path)
            If oldRegion IsNot Nothing Then oldRegion.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no selection or the selected item is not a device item, and
    ''' every caller treats Nothing as "no device chosen".
    ''' </summary>
    Private Function GetFpSyncToolsSelectedDevice(combo As ComboBox) As StudentFingerprintDeviceItem
        If combo Is Nothing OrElse combo.SelectedItem Is Nothing Then Return Nothing
        Return TryCast(combo.SelectedItem, StudentFingerprintDeviceItem)
    End Function

    ''' <summary>
    ''' Runs one destructive operation, selected by operationCode, on a device. fpSyncOperationBusy
    ''' keeps operations from overlapping, the device is disabled for the duration, and the outcome
    ''' is reported in the label and in a message box. The connection is left open in the cache
    ''' afterwards.
    ''' </summary>
    Private Sub ExecuteFpSyncDeviceTool(device As StudentFingerprintDeviceItem, operationCode As String, statusLabel As Label)
        If device Is Nothing Then Exit Sub
        ' The busy flag matters because DoEvents below lets further clicks be processed while an
        ' operation is still running.
        If fpSyncOperationBusy Then
            AppMsg.Warning("توجد عملية أخرى قيد التنفيذ")
            Exit Sub
        End If

        fpSyncOperationBusy = True
        Cursor.Current = Cursors.WaitCursor

        If statusLabel IsNot Nothing Then
            statusLabel.ForeColor = Color.FromArgb(35, 105, 190)
            statusLabel.Text = "جاري الاتصال بالجهاز وتنفيذ العملية..."
            ' The label is repainted and pending messages are pumped so the "working" text shows
            ' before the blocking SDK calls start.
            statusLabel.Refresh()
        End If

        Application.DoEvents()

        Dim sdk As CZKEM = Nothing

        Try
            ' Reuses a cached connection or opens a new one. A failed connection is raised as an
            ' exception so it ends up in the shared Catch path.
            sdk = GetOrConnectFpSyncToolsDevice(device)
            If sdk Is Nothing Then
                Throw New Exception("تعذر الاتصال بجهاز البصمة")
            End If

            ' The device is disabled for the operation on a best-effort basis; the Finally block
            ' enables it again.
            Try
                sdk.EnableDevice(device.MachineNumber, False)
            Catch
            End Try

            Dim ok As Boolean = False
            Dim successCount As Integer = 0
            Dim errorCount As Integer = 0
            Dim message As String = ""

            ' Only the three known codes are handled; any other code throws into the Catch.
            Select Case operationCode
                Case "DELETE_USERS"
                    ' ClearData gets the machine number and a data-kind code that differs between
                    ' this branch and the fingerprint branch. The returned Boolean chooses between
                    ' the success text and the failure text with the SDK error appended.
                    ok = sdk.ClearData(device.MachineNumber, 5)
                    If ok Then
                        message = "تم حذف جميع المستخدمين من الجهاز بنجاح"
                    Else
                        message = "تعذر حذف المستخدمين" & GetFpSyncSdkError(sdk)
                    End If

                Case "DELETE_FINGERPRINTS"
                    ok = sdk.ClearData(device.MachineNumber, 2)
                    If ok Then
                        message = "تم حذف جميع البصمات من الجهاز بنجاح"
                    Else
                        message = "تعذر حذف البصمات" & GetFpSyncSdkError(sdk)
                    End If

                Case "DELETE_PASSWORDS"
                    ' Passwords are removed user by user: every user is read from the device, then
                    ' written back with an empty password.
                    Dim deviceUsers As List(Of FpSyncDeviceUser) = ReadFpSyncBasicDeviceUsers(sdk, device.MachineNumber)

                    For Each u As FpSyncDeviceUser In deviceUsers
                        Dim updateOk As Boolean = False

                        Try
                            ' Name, privilege and enabled state are passed back unchanged, so only
                            ' the password is cleared. An exception counts the same as a False
                            ' result.
                            updateOk = sdk.SSR_SetUserInfo(device.MachineNumber, u.EnrollNumber, u.UserName, "", u.Privilege, u.Enabled)
                        Catch
                            updateOk = False
                        End Try

                        If updateOk Then
                            successCount += 1
                        Else
                            errorCount += 1
                        End If

                        ' Pumping messages after each user keeps the window responsive on devices
                        ' with many users.
                        Application.DoEvents()
                    Next

                    ' The operation succeeds only if no write failed. For example, with 10 users
                    ' where 8 writes succeed, ok is False and the message reports 8 updated and 2
                    ' failed. A device with no users gives ok True and a count of 0.
                    ok = errorCount = 0
                    message = "تم حذف كلمات المرور من " & successCount.ToString() & " مستخدم"
                    If errorCount > 0 Then
                        message &= vbCrLf & "تعذر تحديث: " & errorCount.ToString() & " مستخدم"
                    End If

                Case Else
                    Throw New Exception("نوع العملية غير معروف")
            End Select

            Try
                ' Asks the device to reload its data after the change; failures are ignored.
                sdk.RefreshData(device.MachineNumber)
            Catch
            End Try

            ' This point is reached for both successful and failed results, so the grid row is
            ' recounted either way.
            UpdateFpSyncDeviceRowAfterTool(device, sdk)

            ResetFpSyncReviewResults()

            If ok Then
                If statusLabel IsNot Nothing Then
                    statusLabel.ForeColor = Color.FromArgb(46, 125, 50)
                    statusLabel.Text = message
                End If
                AppMsg.Success(message)
            Else
                If statusLabel IsNot Nothing Then
                    statusLabel.ForeColor = Color.FromArgb(210, 55, 65)
                    statusLabel.Text = message
                End If
                AppMsg.Error(message)
            End If

        Catch ex As Exception
            If statusLabel IsNot Nothing Then
                statusLabel.ForeColor = Color.FromArgb(210, 55, 65)
                statusLabel.Text = "فشلت العملية"
            End If
            AppMsg.Error("تعذر تنفيذ العملية على الجهاز:" & vbCrLf & ex.Message)
        Finally
            ' Runs on every path: the device is enabled again, but the connection is not closed,
            ' because it stays in fpSyncConnections for reuse.
            If sdk IsNot Nothing Then
                Try
                    sdk.EnableDevice(device.MachineNumber, True)
                Catch
                End Try
            End If

            ' Clearing the flag here guarantees a failed operation cannot block later ones.
            fpSyncOperationBusy = False
            Cursor.Current = Cursors.Default
            UpdateFpSyncSummary()
        End Try
    End Sub
    ''' <summary>
    ''' Returns a connected SDK instance for the device, reusing one cached by DeviceID when
    ''' present. A new connection is cached and marked as connected in the device grid. Returns
    ''' Nothing if the device is Nothing or the connection fails.
    ''' </summary>
    Private Function GetOrConnectFpSyncToolsDevice(device As StudentFingerprintDeviceItem) As CZKEM
        If device Is Nothing Then Return Nothing

        ' A cached connection is returned as is, without checking that it is still alive.
        If fpSyncConnections.ContainsKey(device.DeviceID) Then
            Return fpSyncConnections(device.DeviceID)
        End If

        Dim sdk As New CZKEM()
        Dim connected As Boolean = False

        Try
            ' An exception from Connect_Net is treated the same as a False return.
            connected = sdk.Connect_Net(device.Address, device.Port)
        Catch
            connected = False
        End Try

        If Not connected Then
            Try
                ' A failed attempt is disconnected, ignoring errors, before Nothing is returned;
                ' failed instances are never cached.
                sdk.Disconnect()
            Catch
            End Try
            Return Nothing
        End If

        ' Later calls for the same DeviceID reuse this instance.
        fpSyncConnections.Add(device.DeviceID, sdk)

        Dim row As DataGridViewRow = FindFpSyncDeviceRow(device.DeviceID)
        If row IsNot Nothing Then
            row.Cells("ConnectionStatus").Value = "متصل"
            row.Cells("ConnectionStatus").Style.ForeColor = Color.FromArgb(46, 125, 50)
        End If

        UpdateFpSyncSummary()
        Return sdk
    End Function
    ''' <summary>
    ''' Reads every user on the device into a list of enroll number, name, privilege and enabled
    ''' flag; the password is read but not kept. A Nothing SDK yields an empty list.
    ''' </summary>
    Private Function ReadFpSyncBasicDeviceUsers(sdk As CZKEM, machineNumber As Integer) As List(Of FpSyncDeviceUser)
        Dim result As New List(Of FpSyncDeviceUser)()
        If sdk Is Nothing Then Return result

        ' Loads the device's user data so the enumeration below can walk through it.
        sdk.ReadAllUserID(machineNumber)

        Dim enrollNumber As String = ""
        Dim userName As String = ""
        Dim password As String = ""
        Dim privilege As Integer = 0
        Dim enabledFlag As Boolean = True

        ' Each call fills the ByRef variables with the next user and returns False once no users
        ' remain.
        Do While sdk.SSR_GetAllUserInfo(machineNumber, enrollNumber, userName, password, privilege, enabledFlag)
            Dim user As New FpSyncDeviceUser()
            user.EnrollNumber = enrollNumber.Trim()
            user.UserName = userName.Trim()
            user.Privilege = privilege
            user.Enabled = enabledFlag

            ' Entries whose enroll number is blank after trimming are dropped.
            If user.EnrollNumber <> "" Then
                result.Add(user)
            End If

            ' The ByRef variables are reset before each call so that a field the SDK leaves
            ' unwritten does not carry over the previous user's value.
            enrollNumber = ""
            userName = ""
            password = ""
            privilege = 0
            enabledFlag = True
        Loop

        Return result
    End Function
    ''' <summary>
    ''' Refreshes a device's grid row after a tool operation: it recounts users over the same open
    ''' connection and marks the row as connected. Nothing happens if the device, SDK or matching
    ''' row is missing.
    ''' </summary>
    Private Sub UpdateFpSyncDeviceRowAfterTool(device As StudentFingerprintDeviceItem, sdk As CZKEM)
        If device Is Nothing OrElse sdk Is Nothing Then Exit Sub

        Dim row As DataGridViewRow = FindFpSyncDeviceRow(device.DeviceID)
        If row Is Nothing Then Exit Sub

        Dim deviceUserCount As Integer = CountFpSyncDeviceUsers(sdk, device.MachineNumber)

        row.Cells("DeviceUserCount").Value = deviceUserCount
        row.Cells("ConnectionStatus").Value = "متصل"
        row.Cells("ConnectionStatus").Style.ForeColor = Color.FromArgb(46, 125, 50)
    End Sub
End Class
