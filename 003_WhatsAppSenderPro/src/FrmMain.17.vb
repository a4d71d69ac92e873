' Routes clicks on the main window's section tiles to the screen each tile opens, and holds the
' openers for several of those screens. SectionTile_Click reads a text key from the Tag of the
' clicked panel, label or picture box and dispatches on it. Fingerprint-related keys first check
' IsFingerprintEnabled, and the USB reader tool also requires the current user's role to be
' SYSTEM_ADMIN. Some screens open as modal dialogs that are disposed when they close. The periods
' screen and the late-students report are instead hosted as borderless child forms filling
' pnlMainContent, and they return to the dashboard when closed.
Imports ClosedXML.Excel
Imports System.Data.OleDb
Imports WhatsAppSenderPro.WhatsAppMetaService
Imports WhatsAppSenderPro.MultiProviderMessageSender

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared Click handler for the tiles. The routing key comes only from the sender's Tag, so
    ''' every control wired to it needs a Tag whose text is one of the keys below. A sender that is
    ''' not a Panel, Label or PictureBox matches no case, and the click does nothing.
    ''' </summary>
    Private Sub SectionTile_Click(sender As Object, e As EventArgs)
        Dim sectionTag As String = ""

        If TypeOf sender Is Panel Then
            sectionTag = CType(sender, Panel).Tag.ToString()
        ElseIf TypeOf sender Is Label Then
            sectionTag = CType(sender, Label).Tag.ToString()
        ElseIf TypeOf sender Is PictureBox Then
            sectionTag = CType(sender, PictureBox).Tag.ToString()
        End If

        ' There is no Case Else, so a Tag that matches none of these keys is ignored silently. A
        ' new tile needs its key added here.
        Select Case sectionTag
            Case "MANUAL_ATTENDANCE"
                ShowManualAttendance()
            Case "STUDENT_PERMISSION"
                OpenStudentPermitsScreen()
            Case "EXIT_GATE_VERIFICATION"
                OpenExitGateVerificationScreen()
            Case "SCHOOL_PERIODS"
                OpenSchoolPeriodsScreen()
            Case "PULL_LOGS"
                ' When fingerprinting is disabled, the user sees ShowFingerprintDisabledMessage
                ' instead of the requested screen. The same guard repeats for the other
                ' fingerprint keys.
                If Not IsFingerprintEnabled() Then
                    ShowFingerprintDisabledMessage()
                Else
                    ShowAttendancePullLogs()
                End If
            Case "SHIFT_SETTINGS"
                ShowShiftSettings()
            Case "REPORT"
                AppMsg.Info("تقرير الحضور والغياب والتأخر سيتم بناؤه لاحقًا")
            Case "REPORT_LATE_STUDENTS"
                OpenLateStudentsReportScreen()
            Case "FINGERPRINT_DEVICES"
                If Not IsFingerprintEnabled() Then
                    ShowFingerprintDisabledMessage()
                Else
                    ShowFingerprintDevices()
                End If
            Case "STUDENT_FINGERPRINTS"
                If Not IsFingerprintEnabled() Then
                    ShowFingerprintDisabledMessage()
                Else
                    ' This screen is not called directly. OpenScreenWithWait receives the wait
                    ' text and a delegate to ShowStudentFingerprints.
                    OpenScreenWithWait("جاري تحميل شاشة بصمات الطلاب...",
                               AddressOf ShowStudentFingerprints)
                End If
            Case "FINGERPRINT_SYNC"
                If Not IsFingerprintEnabled() Then
                    ShowFingerprintDisabledMessage()
                Else
                    ShowFingerprintDeviceSync()
                End If
            Case "PARENT_DRAVOVO_SYNC"
                ShowParentZenletra7Sync()
            Case "FINGERPRINT_LOGS"
                If Not IsFingerprintEnabled() Then
                    ShowFingerprintDisabledMessage()
                Else
                    AppMsg.Info("سجل عمليات البصمة سيتم بناؤه لاحقًا")
                End If
            Case "ZK9500_USB"
                ' OrElse short-circuits, so with no signed-in user the role is never read. The
                ' comparison ignores case, so "system_admin" also passes.
                If SecurityManager.CurrentUser Is Nothing OrElse Not String.Equals(SecurityManager.CurrentUser.RoleCode, "SYSTEM_ADMIN", StringComparison.OrdinalIgnoreCase) Then
                    AppMsg.Warning("هذه الأداة متاحة لمدير النظام فقط.")
                Else
                    ShowZK9500UsbReaderTest(False, 0, "", "", 0, -1)
                End If
            Case "FINGERPRINT_DUPLICATE_SCAN"
                ShowDuplicateFingerprintScan()
            Case "SETTINGS_WHATSAPP"
                ShowWhatsAppSettingsHub()
            Case "SETTINGS_SYSTEM"
                ShowSystemSettings()
            Case "USERS_MANAGEMENT"
                OpenUsersManagementInsideMain()
            Case "BACKUP"
                ShowBackupPage()
            Case "MSG_TEMPLATES"
                ShowTemplates()
            Case "MSG_UNIFIED_SEND"
                ShowUnifiedMessageInsideMain()
            Case "MSG_LOGS"
                ShowMessageStatistics()
            Case "MSG_GROUPS"
                ShowGroups()
            Case "IMPORT_SCHOOL"
                ShowImportTiles()
            Case "IMPORT_STUDENTS"
                ' The dashboard button handlers are reused with Nothing as sender, so they must
                ' not depend on the sender argument.
                btnImportStudentsDashboard_Click(Nothing, EventArgs.Empty)
            Case "IMPORT_TEACHERS"
                btnImportTeachersDashboard_Click(Nothing, EventArgs.Empty)
            Case "IMPORT_SYNC"
                ShowStudentsSync()
            Case "SCHOOL_INFO"
                ShowDashboard()
            Case "REPORT_STUDENTS"
                ShowStudentsReport()
            Case "REPORT_TEACHERS"
                ShowTeachersReport()
            Case "REPORT_ATTENDANCE"
                ShowAttendanceReport()
            Case "REPORT_MESSAGES"
                ShowMessageLogsPage()
            Case "STUDENT_ACTIONS"
                OpenStudentActionsInsideMain()
            Case "REPORT_EXIT_GATE"
                Try
                    ' Using disposes the report once the modal dialog closes, because a form shown
                    ' with ShowDialog is only hidden on close. Any exception while creating or
                    ' showing it becomes an error message instead of propagating.
                    Using frm As New FrmExitGateReport()
                        frm.ShowDialog(Me)
                    End Using
                Catch ex As Exception
                    AppMsg.Error("تعذر فتح تقرير بوابة خروج الطلاب:" & vbCrLf & ex.Message)
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Builds a fixed-size, right-to-left dialog entirely in code, offering two ways to connect
    ''' WhatsApp, and shows it modally over the main form. The Using block disposes the dialog and
    ''' the controls it owns when it closes.
    ''' </summary>
    Private Sub ShowWhatsAppSettingsHub()
        Using frm As New Form()
            frm.Text = "إعداد واتساب المدرسة"
            frm.StartPosition = FormStartPosition.CenterParent
            frm.FormBorderStyle = FormBorderStyle.FixedDialog
            frm.MaximizeBox = False
            frm.MinimizeBox = False
            frm.ShowInTaskbar = False
            frm.ClientSize = New Size(720, 360)
            frm.BackColor = Color.White
            frm.RightToLeft = RightToLeft.Yes
            ' RightToLeftLayout mirrors child coordinates across the 720-wide client area, so the
            ' X positions below are measured from the right edge.
            frm.RightToLeftLayout = True
            frm.Font = New Font("Cairo", 9)

            Dim lblTitle As New Label()
            lblTitle.Text = "إعداد واتساب المدرسة"
            lblTitle.Location = New Point(35, 25)
            lblTitle.Size = New Size(650, 40)
            lblTitle.Font = New Font("Cairo", 15, FontStyle.Bold)
            lblTitle.ForeColor = Color.FromArgb(8, 37, 88)
            lblTitle.TextAlign = ContentAlignment.MiddleRight

            Dim lblSubTitle As New Label()
            lblSubTitle.Text = "اختر طريقة ربط واتساب التي تريد استخدامها مع منصة DRAVOVO"
            lblSubTitle.Location = New Point(35, 65)
            lblSubTitle.Size = New Size(650, 30)
            lblSubTitle.ForeColor = Color.FromArgb(105, 116, 135)
            lblSubTitle.TextAlign = ContentAlignment.MiddleRight

            Dim btnOfficial As New Button()
            btnOfficial.Text = "واتساب الرسمي عبر Meta" & vbCrLf & "ربط حساب واتساب أعمال الخاص بالمدرسة"
            ' Traced through the mirroring: this button at X=370 with width 300 ends up spanning
            ' 50 to 350 from the left. The WhatsApp Web button at X=50 lands at 370 to 670, on the
            ' right, which comes first in right-to-left reading order.
            btnOfficial.Location = New Point(370, 125)
            btnOfficial.Size = New Size(300, 135)
            btnOfficial.BackColor = Color.FromArgb(0, 153, 102)
            btnOfficial.ForeColor = Color.White
            btnOfficial.FlatStyle = FlatStyle.Flat
            btnOfficial.FlatAppearance.BorderSize = 0
            btnOfficial.Font = New Font("Cairo", 10, FontStyle.Bold)
            btnOfficial.Cursor = Cursors.Hand

            Dim btnWhatsAppWeb As New Button()
            btnWhatsAppWeb.Text = "WhatsApp Web" & vbCrLf & "إدارة وربط أجهزة واتساب ويب"
            btnWhatsAppWeb.Location = New Point(50, 125)
            btnWhatsAppWeb.Size = New Size(300, 135)
            btnWhatsAppWeb.BackColor = Color.FromArgb(35, 50, 75)
            btnWhatsAppWeb.ForeColor = Color.White
            btnWhatsAppWeb.FlatStyle = FlatStyle.Flat
            btnWhatsAppWeb.FlatAppearance.BorderSize = 0
            btnWhatsAppWeb.Font = New Font("Cairo", 10, FontStyle.Bold)
            btnWhatsAppWeb.Cursor = Cursors.Hand

            ' AddressOf on a freshly created WhatsAppWebButtonClosure binds the handler to that
            ' instance. The instance carries this dialog (hostForm) and the main form (mainForm)
            ' into OpenWhatsAppDeviceDialog.
            AddHandler btnWhatsAppWeb.Click, AddressOf New WhatsAppWebButtonClosure With {.hostForm = frm, .mainForm = Me}.OpenWhatsAppDeviceDialog

            AddHandler btnOfficial.Click, Sub()
                                              MessageBox.Show(
                                                  "سيتم إضافة واتساب الرسمي عبر Meta قريبًا.",
                                                  "قريبًا",
                                                  MessageBoxButtons.OK,
                                                  MessageBoxIcon.Information
                                              )
                                          End Sub

            frm.Controls.Add(lblTitle)
            frm.Controls.Add(lblSubTitle)
            frm.Controls.Add(btnOfficial)
            frm.Controls.Add(btnWhatsAppWeb)

            ' ShowDialog(Me) blocks until the dialog closes and keeps it modal to the main window.
            frm.ShowDialog(Me)
        End Using
    End Sub

    '========================================================
    ' Exit Gate Verification Screen
    '========================================================
    Private Sub OpenExitGateVerificationScreen()
        ' Opened modally, with the dialog disposed on return. A failure to construct or show it is
        ' reported with the exception text rather than escaping the tile click.
        Try
            Using frm As New FrmExitGateVerification()
                frm.ShowDialog(Me)
            End Using
        Catch ex As Exception
            AppMsg.Error("تعذر فتح شاشة بوابة الأمن:" & vbCrLf & ex.Message)
        End Try
    End Sub

    '========================================================
    ' FrmStudentPermits Screen
    '========================================================
    Private Sub OpenStudentPermitsScreen()
        Try
            Dim frmStudentPermits As New FrmStudentPermits() With {
            .StartPosition = FormStartPosition.CenterScreen,
            .WindowState = FormWindowState.Maximized
        }

            ' Dispose is called after ShowDialog returns, because a form shown modally is not
            ' disposed when the user closes it.
            frmStudentPermits.ShowDialog(Me)
            frmStudentPermits.Dispose()

        Catch ex As Exception
            AppMsg.Error("تعذر فتح شاشة استئذان الطلاب:" & vbCrLf & ex.Message)
        End Try
    End Sub

    '========================================================
    ' Periods Screen inside FrmMain
    '========================================================
    Private Sub OpenSchoolPeriodsScreen()
        Try
            ' SuspendLayout batches the clear, padding change and add, so the panel lays out once
            ' at ResumeLayout instead of after each change.
            pnlMainContent.SuspendLayout()
            ClearMainContent()
            ' Zero padding lets the docked child form fill the panel edge to edge.
            pnlMainContent.Padding = New Padding(0)

            Dim frm As New FrmSchoolPeriods()

            ' A Form can only be added to another control's Controls collection once TopLevel is
            ' False. Otherwise WinForms throws an ArgumentException at the Add call below.
            frm.TopLevel = False
            frm.FormBorderStyle = FormBorderStyle.None
            frm.ControlBox = False
            frm.ShowIcon = False
            frm.ShowInTaskbar = False
            frm.Dock = DockStyle.Fill
            frm.Margin = New Padding(0)
            frm.Padding = New Padding(0)

            ' When the embedded screen closes itself, the panel switches back to the dashboard, so
            ' the content area is never left empty.
            AddHandler frm.FormClosed,
            Sub(s, ev)
                ShowDashboard()
            End Sub

            pnlMainContent.Controls.Add(frm)

            ' An embedded form stays invisible until Show is called. BringToFront places it above
            ' any other control still in the panel.
            frm.Show()
            frm.BringToFront()

            pnlMainContent.ResumeLayout(True)
            ' PerformLayout forces one more layout pass, so the docked form is sized to the panel
            ' immediately.
            pnlMainContent.PerformLayout()

        Catch ex As Exception
            ' If the failure came after SuspendLayout, the panel would stay suspended. Layout is
            ' resumed here, and any error from that is swallowed so the message below still
            ' appears.
            Try
                pnlMainContent.ResumeLayout(True)
            Catch
            End Try

            AppMsg.Error("تعذر فتح شاشة أوقات الحصص:" & vbCrLf & ex.Message)
        End Try
    End Sub

    '========================================================
    ' Late Students Report Screen inside FrmMain
    '========================================================
    Private Sub OpenLateStudentsReportScreen()
        ' Follows the same embedding sequence as OpenSchoolPeriodsScreen: suspended layout,
        ' borderless non-top-level form docked to fill, and a return to the dashboard on close.
        Try
            pnlMainContent.SuspendLayout()
            ClearMainContent()
            pnlMainContent.Padding = New Padding(0)

            Dim frm As New FrmLateStudentsReport()

            frm.TopLevel = False
            frm.FormBorderStyle = FormBorderStyle.None
            frm.ControlBox = False
            frm.ShowIcon = False
            frm.ShowInTaskbar = False
            frm.Dock = DockStyle.Fill
            frm.Margin = New Padding(0)
            frm.Padding = New Padding(0)

            AddHandler frm.FormClosed,
            Sub(s, ev)
                ShowDashboard()
            End Sub

            pnlMainContent.Controls.Add(frm)

            frm.Show()
            frm.BringToFront()

            pnlMainContent.ResumeLayout(True)
            pnlMainContent.PerformLayout()

        Catch ex As Exception
            ' Same recovery as in OpenSchoolPeriodsScreen. The panel's layout is resumed, with any
            ' error ignored, before the failure is reported.
            Try
                pnlMainContent.ResumeLayout(True)
            Catch
            End Try

            AppMsg.Error("تعذر فتح تقرير تأخر الطلاب:" & vbCrLf & ex.Message)
        End Try
    End Sub

End Class
