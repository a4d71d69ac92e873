Option Strict On
Option Explicit On
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.IO.Compression
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Windows.Forms.DataVisualization.Charting
Imports ClosedXML.Excel
Imports ClosedXML
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports zkemkeeper

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    Private Sub tileImportFromDevices_Click()
        ShowImportTiles()
    End Sub

    Private Sub tileMsgStudentParents_Click()
        ShowMessagesTiles()
    End Sub

    Private Sub tileMsgCustomers_Click()
        ShowMessagesTiles()
    End Sub

    Private Sub btnSms_Click()
        ' Errors while opening settings are ignored, so the main form stays usable.
        Try
            ShowSettingsTiles()
        Catch
        End Try
    End Sub

    Private Sub btnDashboard_Click()
        ShowDashboard()
    End Sub

    Private Sub btnBackToDashboard_Click()
        ShowDashboard()
    End Sub

    Private Sub btnBackToDashboardFromMessages_Click()
        ShowDashboard()
    End Sub

    Private Sub btnPlatformPlans_Click()
        ShowPlatformPlansDialog()
    End Sub

    Private Sub ManageSmsProviders()
        Using dlg As New FrmSmsProviders()
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ManageSmsProvidersLegacy()
        Using dlg As New FrmSmsProviders()
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub tileImportData_Click()
        ShowWelcomeScreen()
    End Sub

    Private Sub btnDevice_Click()
        ShowImportTiles()
    End Sub

    Private Sub btnHome_Click()
        ' The subscription sidebar is refreshed before the tiles are shown, so plan state is
        ' current on return home.
        RefreshSubscriptionSidebar()
        ShowImportTiles()
    End Sub

    Private Sub btnContacts_Click()
        ShowContacts()
    End Sub

    Private Sub btnSettings_Click()
        Try
            ShowWelcomeScreen()
        Catch
        End Try
    End Sub

    Private Sub btnBackFromReports_Click()
        ' Back works in two levels. From a single student's details it returns to the class
        ' summary with search and filters reset. Only from the summary does it leave the reports
        ' screen.
        If attendanceReportShowingStudentDetails Then
            attendanceReportShowingStudentDetails = False
            txtAttendanceReportSearch.Text = AttendanceReportSearchPlaceholder
            txtAttendanceReportSearch.ForeColor = Color.Gray
            If cmbAttendanceReportView IsNot Nothing Then cmbAttendanceReportView.SelectedItem = "ملخص الطلاب"
            If cmbAttendanceReportStatus IsNot Nothing Then cmbAttendanceReportStatus.SelectedItem = "الكل"
            ' Resetting the combos may already reload through their change handlers. This call
            ' makes sure the summary reloads even when the selections were unchanged.
            LoadAttendanceReportData()
            Return
        End If

        ShowReportsTiles()
    End Sub

    Private Sub cmbAttendanceReportClass_SelectedIndexChanged()
        LoadAttendanceReportData()
    End Sub

    Private Sub btnExportAttendanceExcel_Click()
        ExportAttendanceReportToExcel()
    End Sub

    Private Sub btnExportAttendancePdf_Click()
        ExportAttendanceReportToPdf()
    End Sub

    Private Sub btnPrintAttendance_Click()
        PrintAttendanceReport()
    End Sub

    Private Sub cmbAttendanceReportClass_DropDown()
        LoadAttendanceReportClasses()
    End Sub

    Private Sub cmbAttendanceReportView_SelectedIndexChanged()
        LoadAttendanceReportData()
    End Sub

    Private Sub cmbAttendanceReportStatus_SelectedIndexChanged()
        LoadAttendanceReportData()
    End Sub

    Private Sub dtpAttendanceReportFrom_ValueChanged()
        ValidateAttendanceReportDates()
    End Sub

    Private Sub dtpAttendanceReportTo_ValueChanged()
        ValidateAttendanceReportDates()
    End Sub

    Private Sub txtAttendanceReportSearch_Enter()
        If txtAttendanceReportSearch.Text = AttendanceReportSearchPlaceholder Then
            txtAttendanceReportSearch.Text = ""
            txtAttendanceReportSearch.ForeColor = Color.FromArgb(35, 45, 65)
        End If
    End Sub

    Private Sub txtAttendanceReportSearch_Leave()
        If txtAttendanceReportSearch.Text.Trim() = "" Then
            txtAttendanceReportSearch.Text = AttendanceReportSearchPlaceholder
            txtAttendanceReportSearch.ForeColor = Color.Gray
        End If
    End Sub

    Private Sub btnSettingsMenu_Click()
        Try
            RefreshSubscriptionSidebar()
            ShowSettingsTiles()
        Catch
        End Try
    End Sub

#Region "Manual Attendance"
#End Region

    Private Sub CloseZk9500ReaderWindow()
        zk9500ReaderForm.Close()
    End Sub

    Private Sub btnManualAttendanceDayMode_Click()
        ' The day mode cannot be changed while the fingerprint wizard is running.
        If attendanceWizardActive Then
            AppMsg.Warning("يمكن تحديد حالة اليوم من التحضير اليدوي خارج معالج البصمة.")
            Return
        End If

        ShowManualAttendanceDayModeDialog()
    End Sub

    Private Sub dgvManualAttendance_CurrentCellDirtyStateChanged()
        ' Commits a checkbox edit at once, so the new value is visible without leaving the cell.
        If dgvManualAttendance.IsCurrentCellDirty Then
            dgvManualAttendance.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    Private Sub dtpManualAttendanceDate_ValueChanged()
        LoadManualAttendanceGrid()
    End Sub

    Private Sub btnManualAttendanceMarkAllPresent_Click()
        ' Both mark-all and save are refused for days on which manual attendance may not be
        ' recorded.
        If Not CanRecordManualAttendanceOnDay(dtpManualAttendanceDate.Value.Date) Then Return

        If dgvManualAttendance.Rows.Count = 0 Then
            AppMsg.Warning("لا توجد بيانات طلاب")
            Return
        End If

        If AppMsg.Confirm("هل تريد اعتبار جميع الطلاب الظاهرين حاضرين؟") = System.Windows.Forms.DialogResult.Yes Then
            SetAllManualAttendanceStatus("حاضر")
        End If
    End Sub

    Private Sub btnManualAttendanceSave_Click()
        If Not CanRecordManualAttendanceOnDay(dtpManualAttendanceDate.Value.Date) Then Return

        If dgvManualAttendance.Rows.Count = 0 Then
            AppMsg.Warning("لا توجد بيانات طلاب للحفظ")
            Return
        End If

        Dim confirmQuestion = "هل تريد اعتماد وحفظ تحضير يوم " & dtpManualAttendanceDate.Value.ToString("yyyy/MM/dd") & "؟"
        ' Inside the wizard, one notification type has already gone out. That type is not resent,
        ' and saving moves on to the other type: late then absent, or absent then late.
        If attendanceWizardActive AndAlso attendanceWizardFirstSendStageCompleted Then
            Dim sentAlreadyType = If(attendanceWizardFirstSendType = "متأخر", "التأخر", "الغياب")
            Dim nextType = If(attendanceWizardFirstSendType = "متأخر", "الغياب", "التأخر")
            confirmQuestion = "تم إرسال " & sentAlreadyType & " مسبقًا ولن تتم إعادة إرساله." & vbCrLf &
                "سيتم حفظ التعديلات والانتقال إلى إرسال " & nextType & ". هل تريد المتابعة؟"
        End If

        If AppMsg.Confirm(confirmQuestion) <> System.Windows.Forms.DialogResult.Yes Then Return

        SaveManualAttendance()
        ' The label may not exist or may already be disposed when this screen was not built.
        If lblManualAttendanceDayState IsNot Nothing AndAlso Not lblManualAttendanceDayState.IsDisposed Then
            lblManualAttendanceDayState.Text = "تم اعتماد التحضير   •   " & Date.Now.ToString("hh:mm tt")
            lblManualAttendanceDayState.ForeColor = Color.FromArgb(0, 130, 78)
        End If
    End Sub

    Private Sub btnManualAttendanceSendNow_Click()
        If dtpManualAttendanceDate Is Nothing Then
            AppMsg.Warning("تعذر تحديد تاريخ التحضير")
            Return
        End If

        Dim attendanceDate = dtpManualAttendanceDate.Value.Date
        Dim lateRecipients = LoadAttendanceNotificationRecipients(attendanceDate, "متأخر")
        Dim absentRecipients = LoadAttendanceNotificationRecipients(attendanceDate, "غائب")

        ' Both lists are loaded for the chosen date. The send screen opens only when at least one
        ' list has recipients. Either way the deferred-send prompt is hidden.
        If lateRecipients.Count = 0 AndAlso absentRecipients.Count = 0 Then
            AppMsg.Warning("لا توجد حالات غياب أو تأخر جاهزة للإرسال لهذا اليوم")
            SetManualAttendanceDeferredSendVisible(False)
            Return
        End If

        SetManualAttendanceDeferredSendVisible(False)
        ShowAttendanceUnifiedNotifications(attendanceDate, lateRecipients, absentRecipients)
    End Sub

    Private Sub btnBackFromAttendanceSub_Click()
        ' If the day-wizard is active, confirm before returning to the attendance menu
        If attendanceWizardActive Then
            Dim res = AppMsg.Confirm("هل تريد إلغاء معالج الحضور اليومي والعودة؟" & vbCrLf & "السجلات التي تم حفظها في السيرفر لن تُفقد.")
            If res <> System.Windows.Forms.DialogResult.Yes Then
                Return
            End If
            attendanceWizardActive = False
            attendanceWizardFirstSendStageCompleted = False
            attendanceWizardFirstSendType = ""
            StopAttendanceWizardPullTimer()
        End If

        ShowAttendanceTiles()
    End Sub


#Region "ãÓÇÚÏÇÊ"

    Private Sub btnManualAttendanceReset_Click()
        SetManualAttendanceDeferredSendVisible(False)
        ResetManualAttendanceDayState()
        LoadManualAttendanceGrid()
        RefreshManualAttendanceDayModeUi()
    End Sub

    Private Sub cmbManualAttendanceClass_SelectedIndexChanged()
        ' The day state is reset before the grid reloads, so the grid does not show state left
        ' over from the previous class.
        LoadManualAttendanceClasses()
        ResetManualAttendanceDayState()
        LoadManualAttendanceGrid()
    End Sub
    Private Sub btnManualAttendanceLoad_Click()
        ResetManualAttendanceDayState()
        LoadManualAttendanceGrid()
    End Sub

    Private Sub cmbManualAttendanceStatusFilter_SelectedIndexChanged()
        ApplyManualAttendanceStatusFilter()
    End Sub

    Private Sub txtManualAttendanceSearch_Enter()
        ' The text is cleared while the colour is still gray, so TextChanged skips the grid reload
        ' for this change.
        If txtManualAttendanceSearch.Text = AttendanceReportSearchPlaceholder Then
            txtManualAttendanceSearch.Text = ""
            txtManualAttendanceSearch.ForeColor = Color.FromArgb(35, 45, 65)
        End If
    End Sub

    Private Sub txtManualAttendanceSearch_Leave()
        If txtManualAttendanceSearch.Text.Trim() = "" Then
            txtManualAttendanceSearch.Text = AttendanceReportSearchPlaceholder
            txtManualAttendanceSearch.ForeColor = Color.Gray
        End If
    End Sub

    Private Sub txtManualAttendanceSearch_TextChanged()
        ' Gray text is the placeholder, which must not be used as a search term.
        If txtManualAttendanceSearch.ForeColor = Color.Gray Then Return
        LoadManualAttendanceGrid()
    End Sub
#End Region

#Region "Attendance Pull Screen"

    Private Sub btnPullAttendanceSelectAll_Click()
        SetAttendancePullDeviceSelection(True)
    End Sub

    Private Sub btnPullAttendanceClearAll_Click()
        SetAttendancePullDeviceSelection(False)
    End Sub

    Private Sub btnPullAttendanceConnect_Click()
        ConnectSelectedAttendancePullDevices()
    End Sub

    Private Sub btnPullAttendanceStart_Click()
        StartAttendancePullFromScreen()
    End Sub

    Private Sub btnPullAttendanceBack_Click()
        ' Devices must not be disconnected while a pull or connect is still running.
        If attendancePullScreenBusy Then
            AppMsg.Warning("انتظر حتى انتهاء العملية الحالية")
            Return
        End If
        DisconnectAttendancePullDevices()
        ShowAttendanceTiles()
    End Sub

    Private Sub dgvAttendancePullDevices_CurrentCellDirtyStateChanged()
        If dgvAttendancePullDevices.IsCurrentCellDirty Then
            dgvAttendancePullDevices.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

#End Region
    Private Sub btnAttendanceWizardBack_Click()
        ' This exits without confirmation. It also resets the step to 0 so the next wizard run
        ' starts from the beginning.
        attendanceWizardActive = False
        attendanceWizardStep = 0
        attendanceWizardFirstSendStageCompleted = False
        attendanceWizardFirstSendType = ""
        StopAttendanceWizardPullTimer()
        ShowAttendanceTiles()
    End Sub

    Private Sub btnBackFromFingerprint_Click()
        ShowAttendanceTiles()
    End Sub

#Region "Fingerprint"
    Private Sub btnFingerprint_Click()
        ShowFingerprintTiles()
    End Sub

    Private Sub rbFpIp_CheckedChanged()
        If rbFpIp.Checked Then
            ' IP and DNS addresses are Latin text, so the box stays left-to-right even though the
            ' form is right-to-left.
            txtFpAddress.RightToLeft = RightToLeft.No
            txtFpAddress.TextAlign = HorizontalAlignment.Center
        End If
    End Sub

    Private Sub rbFpDns_CheckedChanged()
        If rbFpDns.Checked Then
            txtFpAddress.RightToLeft = RightToLeft.No
            txtFpAddress.TextAlign = HorizontalAlignment.Center
        End If
    End Sub


    Private Sub Fingerprint_btnSave_Click()
        ' A device must be selected from the list before it can be saved.
        If currentFingerprintDeviceId <= 0 Then
            AppMsg.Warning("اختر جهازًا من القائمة أولًا")
            Return
        End If

        SaveFingerprintDeviceFromArtForm(True)
    End Sub

    Private Sub Fingerprint_btnDelete_Click()
        DeleteFingerprintDeviceFromArtForm()
    End Sub

    Private Sub Fingerprint_btnTestPing_Click()
        PingFingerprintDevice()
    End Sub

    Private Sub Fingerprint_btnConnect_Click()
        ConnectFingerprintDevice(True)
    End Sub

    Private Sub Fingerprint_btnReadTime_Click()
        ReadFingerprintDeviceTime()
    End Sub

    Private Sub Fingerprint_btnSetTimeComputer_Click()
        SetFingerprintDeviceTimeFromComputer()
    End Sub

    Private Sub Fingerprint_btnSetDeviceTime_Click()
        SetFingerprintDeviceTimeFromField()
    End Sub

    Private Sub Fingerprint_btnRestartDevice_Click()
        RestartFingerprintDevice()
    End Sub


    Private Sub txtStudentFingerprintSearch_Enter()
        ' This placeholder text must match the one set in Leave, or the hint would not clear on
        ' entry.
        If txtStudentFingerprintSearch.Text = "اكتب الاسم أو رقم الهوية" Then
            txtStudentFingerprintSearch.Text = ""
            txtStudentFingerprintSearch.ForeColor = Color.FromArgb(35, 45, 65)
        End If
    End Sub

    Private Sub txtStudentFingerprintSearch_Leave()
        If txtStudentFingerprintSearch.Text.Trim() = "" Then
            txtStudentFingerprintSearch.Text = "اكتب الاسم أو رقم الهوية"
            txtStudentFingerprintSearch.ForeColor = Color.FromArgb(135, 142, 155)
        End If
    End Sub

#Region "ãÓÇÚÏÇÊ"
#End Region

    Private Sub BtnRefreshPResent_Click()
        Dim studentNameorID As String = GetStudentFingerprintSearchText()
        LoadStudentFingerprintsGrid(studentNameorID)
    End Sub


    Private Sub btnBackFromFingerprint_Click_1()
        ShowFingerprintTiles()
    End Sub

    Private Sub Fingerprint_btnCloseStudentFingerprints_Click()
        studentFingerprintEnrollForm.Close()
    End Sub

    Private Sub btnStudentFingerprintInlineConfirm_Click()
        ' The index is copied into a local before the panel is hidden, and the deferred call
        ' captures that copy rather than the field.
        Dim fingerIndex = studentFingerprintActionFingerIndex
        HideStudentFingerprintInlineActionPanel()

        ' A negative index means no finger is chosen. BeginInvoke needs a live form, so a closed
        ' enrolment form skips the capture. The call is queued to run after this click handler
        ' returns.
        If fingerIndex >= 0 AndAlso studentFingerprintEnrollForm IsNot Nothing AndAlso Not studentFingerprintEnrollForm.IsDisposed Then
            studentFingerprintEnrollForm.BeginInvoke(New MethodInvoker(Sub() StartCaptureStudentFingerprintOnDevice(fingerIndex)))
        End If
    End Sub

    Private Sub btnStudentFingerprintInlineDelete_Click()
        Dim fingerIndex = studentFingerprintActionFingerIndex
        HideStudentFingerprintInlineActionPanel()

        ' Same rule as the capture button: a finger must be chosen and the enrolment form must
        ' still be open.
        If fingerIndex >= 0 AndAlso studentFingerprintEnrollForm IsNot Nothing AndAlso Not studentFingerprintEnrollForm.IsDisposed Then
            studentFingerprintEnrollForm.BeginInvoke(New MethodInvoker(Sub() DeleteStudentRegisteredFingerprint(fingerIndex)))
        End If
    End Sub

    Private Sub btnBackFromStudentFingerprint_Click()
        ShowFingerprintTiles()
    End Sub
#End Region

#Region "Fingerprint Sync Tab"

    Private Class FpSyncStudent
        Public ContactID As Integer
        Public NationalID As String
        Public StudentName As String
        Public Templates As New Dictionary(Of Integer, String)
    End Class

    Private Class FpSyncDeviceUser
        Public EnrollNumber As String
        Public UserName As String
        Public Privilege As Integer
        Public Enabled As Boolean
        Public Templates As New Dictionary(Of Integer, String)
    End Class

    Private Sub btnFpSyncSelectAllDevices_Click()
        SetFpSyncChecks(dgvFpSyncDevices, "SelectDevice", True)
    End Sub

    Private Sub btnFpSyncClearDevices_Click()
        SetFpSyncChecks(dgvFpSyncDevices, "SelectDevice", False)
    End Sub

    Private Sub btnFpSyncSelectAllStudents_Click()
        SetAllFpSyncStudentChecks(True)
    End Sub

    Private Sub btnFpSyncClearStudents_Click()
        SetAllFpSyncStudentChecks(False)
    End Sub

    Private Sub btnFpSyncConnect_Click()
        ConnectSelectedFpSyncDevices(True, True)
    End Sub

    Private Sub btnFpSyncDisconnect_Click()
        DisconnectAllFpSyncDevices(True)
    End Sub

    Private Sub btnFpSyncDeviceTools_Click()
        ShowFpSyncDeviceToolsDialog()
    End Sub

    Private Sub btnFpSyncSend_Click()
        SendSelectedFpSyncStudents()
    End Sub

    Private Sub btnFpSyncCompare_Click()
        CompareSelectedFpSyncDevices()
    End Sub

    Private Sub btnFpSyncPull_Click()
        PullFingerprintsFromSelectedFpSyncDevices()
    End Sub

    Private Sub dgvFpSyncDevices_CurrentCellDirtyStateChanged()
        If dgvFpSyncDevices.IsCurrentCellDirty Then
            ' The selection is committed first so the summary counts the new check state.
            dgvFpSyncDevices.CommitEdit(DataGridViewDataErrorContexts.Commit)
            UpdateFpSyncSummary()
        End If
    End Sub

    Private Sub dgvFpSyncStudents_CurrentCellDirtyStateChanged()
        If dgvFpSyncStudents.IsCurrentCellDirty Then
            dgvFpSyncStudents.CommitEdit(DataGridViewDataErrorContexts.Commit)
            UpdateFpSyncSummary()
        End If
    End Sub

    Private Sub txtFpSyncSearch_Enter()
        If txtFpSyncSearch.ForeColor = Color.Gray Then
            ' The flag keeps TextChanged from filtering while the placeholder is swapped out.
            ' Finally resets it even if setting the text throws, so later typing is not ignored.
            fpSyncSearchInternalChange = True
            Try
                txtFpSyncSearch.ForeColor = Color.FromArgb(35, 45, 65)
                txtFpSyncSearch.Text = ""
            Finally
                fpSyncSearchInternalChange = False
            End Try
        End If
    End Sub

    Private Sub txtFpSyncSearch_Leave()
        If txtFpSyncSearch.Text.Trim() = "" Then
            ' TextChanged is suppressed while the placeholder goes back in, so the filter is
            ' cleared explicitly below. Otherwise the grid would stay filtered by the last typed
            ' text.
            fpSyncSearchInternalChange = True
            Try
                txtFpSyncSearch.ForeColor = Color.Gray
                txtFpSyncSearch.Text = "بحث بالاسم أو رقم الهوية"
            Finally
                fpSyncSearchInternalChange = False
            End Try
            ApplyFpSyncStudentSearchFilter("")
        End If
    End Sub

    Private Sub txtFpSyncSearch_TextChanged()
        ' A gray colour marks placeholder text. Only real user input, and only while the box still
        ' exists, reaches the filter.
        If Not fpSyncSearchInternalChange AndAlso txtFpSyncSearch IsNot Nothing AndAlso Not txtFpSyncSearch.IsDisposed AndAlso Not (txtFpSyncSearch.ForeColor = Color.Gray) Then
            ApplyFpSyncStudentSearchFilter(txtFpSyncSearch.Text.Trim())
        End If
    End Sub

    Private Sub btnFpSyncBack_Click()
        ShowFingerprintTiles()
    End Sub

#End Region

#Region "Attendance Report"

#End Region


    ''' <summary>
    ''' State for one collapsible sidebar section. The timer animates the content height between the
    ''' header height and the expanded height.
    ''' </summary>
    Private Class SidebarAccordionSectionInfo
        Public HeaderButton As Button
        Public ArrowLabel As Label
        Public AccentPanel As Panel
        Public ContentPanel As Panel
        Public AnimationTimer As Timer
        Public HeaderHeight As Integer
        Public ExpandedHeight As Integer
        Public TargetHeight As Integer
        Public IsExpanded As Boolean
    End Class

    ''' <summary>
    ''' Application-wide message filter. It watches input before any control sees it, to track idle
    ''' time and handle the statistics overlay hotkeys.
    ''' </summary>
    Private Class PlatformIdleMessageFilter
        Implements IMessageFilter

        Private ReadOnly owner As FrmMain

        Public Sub New(formOwner As FrmMain)
            owner = formOwner
        End Sub

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            If owner Is Nothing Then Return False

            ' Escape (0x100 is WM_KEYDOWN, 27 is the Escape key code) only closes the statistics
            ' overlay when it is showing. Returning True swallows the key so no control receives
            ' it. When the overlay is hidden, Escape falls through and counts as activity like any
            ' other key.
            If m.Msg = &H100 AndAlso m.WParam.ToInt32() = 27 AndAlso owner.systemStatisticsOverlayVisible Then
                owner.HideSystemStatisticsOverlay()
                Return True
            End If

            ' F12 (key code 123) toggles the overlay and is swallowed before the activity check
            ' below, so pressing F12 never registers as user activity.
            If m.Msg = &H100 AndAlso m.WParam.ToInt32() = 123 Then
                owner.ToggleSystemStatisticsOverlay()
                Return True
            End If

            ' Keyboard messages (key down/up, char, system key down/up) and mouse messages (move,
            ' left/right/middle/X buttons, vertical and horizontal wheel) count as activity.
            ' Returning False still lets them reach their controls.
            Select Case m.Msg
                Case &H100,
                     &H101,
                     &H102,
                     &H104,
                     &H105,
                     &H200,
                     &H201,
                     &H202,
                     &H204,
                     &H205,
                     &H207,
                     &H208,
                     &H20A,
                     &H20B,
                     &H20E
                    owner.RegisterSystemActivity()
            End Select

            Return False
        End Function
    End Class

    ''' <summary>
    ''' One school entry in a multi-school complex. It shows as "StageName - SchoolName", or the
    ''' stage name alone when the school name is blank.
    ''' </summary>
    Private Class ComplexSchoolEntry
        Public Property StageCode As String = ""
        Public Property StageName As String = ""
        Public Property SchoolName As String = ""
        Public Property MinistryNumber As String = ""
        Public Property DatabaseName As String = ""
        Public Overrides Function ToString() As String
            If String.IsNullOrWhiteSpace(SchoolName) Then Return StageName
            Return StageName & " - " & SchoolName
        End Function
    End Class
    Private Class StudentFingerprintDeviceItem
        Public DeviceID As Integer
        Public DeviceName As String
        Public Address As String
        Public Port As Integer
        Public MachineNumber As Integer

        ''' <summary>
        ''' The device name is used as the display text in lists.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return DeviceName
        End Function
    End Class

#Region "Attendance Report"


#End Region

End Class
