Imports System.Drawing.Drawing2D

Partial Public Class FrmMain
    Inherits Form

#Region "Manual attendance"

    ''' <summary>
    ''' Runs a grid or filter refresh started by a control of the manual attendance page. A failure
    ''' is shown to the user with the name of the step instead of escaping the event handler.
    ''' </summary>
    Private Sub RunManualAttendanceControlSafely(operationName As String, operation As Action)
        Try
            operation()
        Catch ex As Exception
            AppMsg.Error("تعذر تحديث شاشة التحضير (" & operationName & "):" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the status list of the cell being edited, so one click on a status cell shows the
    ''' choices.
    ''' </summary>
    Private Sub PopupManualAttendanceStatusCombo(grid As DataGridView)
        If grid Is Nothing OrElse grid.IsDisposed Then Exit Sub
        Dim combo = TryCast(grid.EditingControl, ComboBox)
        If combo IsNot Nothing Then combo.DroppedDown = True
    End Sub

    ''' <summary>
    ''' A click on a summary card selects the same status in the status filter, whose change
    ''' handler then filters the grid. The total card selects "الكل".
    ''' </summary>
    Private Sub ChangeSelectedManualAttendanceStatus(statusText As String)
        If cmbManualAttendanceStatus Is Nothing OrElse cmbManualAttendanceStatus.IsDisposed Then Exit Sub
        cmbManualAttendanceStatus.SelectedItem = statusText
    End Sub

    ''' <summary>
    ''' Draws the outline of a borderless rounded dialog, matching the 18 px corners its window
    ''' region is cut to.
    ''' </summary>
    Private Sub DrawManualAttendanceFormBorder(frm As Form)
        If frm Is Nothing OrElse frm.IsDisposed OrElse frm.Width <= 2 OrElse frm.Height <= 2 Then Exit Sub
        Using g As Graphics = frm.CreateGraphics(),
              borderPath As GraphicsPath = CreateManualAttendanceRoundedPath(New Rectangle(0, 0, frm.Width - 1, frm.Height - 1), 18),
              borderPen As New Pen(Color.FromArgb(8, 31, 78), 1.5F)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.DrawPath(borderPen, borderPath)
        End Using
    End Sub

    ''' <summary>
    ''' Paints the background and a thin frame of a dialog that has no border of its own.
    ''' </summary>
    Private Sub DrawManualAttendanceDialogBackground(sender As Object, e As PaintEventArgs)
        Dim frm = TryCast(sender, Form)
        If frm Is Nothing Then Exit Sub
        e.Graphics.Clear(frm.BackColor)
        Using framePen As New Pen(Color.FromArgb(210, 220, 231))
            e.Graphics.DrawRectangle(framePen, 0, 0, frm.ClientSize.Width - 1, frm.ClientSize.Height - 1)
        End Using
    End Sub

    ''' <summary>
    ''' The signed-in user's full name, or "" when nobody is signed in.
    ''' </summary>
    Private ReadOnly Property CurrentUserFullName As String
        Get
            If SecurityManager.CurrentUser Is Nothing Then Return ""
            Return If(SecurityManager.CurrentUser.FullName, "")
        End Get
    End Property

    ''' <summary>
    ''' Step 5 of the daily wizard for one notice type ("LATE" or "ABSENT"). With afterOtherType the
    ''' other type goes out first and these recipients follow it; without it only these are sent.
    ''' </summary>
    Private Sub ShowAttendanceWizardSingleNotification(notificationType As String,
                                                       attendanceDate As Date,
                                                       recipients As List(Of UC_SendUnifiedMessage.AttendanceRecipient),
                                                       afterOtherType As Boolean)
        Dim status As String = If(notificationType = "LATE", "متأخر", "غائب")
        Dim otherStatus As String = If(status = "متأخر", "غائب", "متأخر")
        attendanceWizardFirstSendType = If(afterOtherType, otherStatus, status)

        Dim otherRecipients As New List(Of UC_SendUnifiedMessage.AttendanceRecipient)
        If afterOtherType Then otherRecipients = LoadAttendanceNotificationRecipients(attendanceDate, otherStatus)

        If status = "متأخر" Then
            ShowAttendanceUnifiedNotifications(attendanceDate, recipients, otherRecipients)
        Else
            ShowAttendanceUnifiedNotifications(attendanceDate, otherRecipients, recipients)
        End If
    End Sub

    ''' <summary>
    ''' Back from the send-order step to step 3, the review of the day's attendance.
    ''' </summary>
    Private Sub ShowAttendanceWizardReview(attendanceDate As Date)
        attendanceWizardDate = attendanceDate.Date
        attendanceWizardStep = 3
        ShowManualAttendance()
    End Sub

#End Region

#Region "Fingerprint terminals"

    ''' <summary>
    ''' Routes the terminal's enrollment event of the current SDK object to the hand window. It is
    ''' attached once, however often the window opens.
    ''' </summary>
    Private Sub AttachStudentFingerprintEnrollmentEvent()
        If fingerprintSdk Is Nothing OrElse studentFingerprintEventAttached Then Exit Sub
        AddHandler fingerprintSdk.OnEnrollFingerEx, AddressOf StudentFingerprint_OnEnrollFingerEx
        studentFingerprintEventAttached = True
    End Sub

    ''' <summary>
    ''' Must run while fingerprintSdk still holds the object the event was attached to.
    ''' </summary>
    Private Sub DetachStudentFingerprintEnrollmentEvent()
        If studentFingerprintEventAttached AndAlso fingerprintSdk IsNot Nothing Then
            RemoveHandler fingerprintSdk.OnEnrollFingerEx, AddressOf StudentFingerprint_OnEnrollFingerEx
        End If
        studentFingerprintEventAttached = False
    End Sub

    ''' <summary>
    ''' Re-registers a finger with the capture device of the open hand window: the USB reader in USB
    ''' mode, the network terminal otherwise.
    ''' </summary>
    Private Sub StartCaptureStudentFingerprintOnDevice(fingerIndex As Integer)
        If studentFingerprintUseUsbReader Then
            StartStudentUsbFingerprintEnrollment(fingerIndex)
        Else
            StartStudentFingerEnrollment(fingerIndex)
        End If
    End Sub

    Private Sub ApplyFingerprintLogsDataGridCSS(grid As DataGridView, e As DataGridViewCellFormattingEventArgs, cellFont As Font, cellForeColor As Color)
        If grid Is Nothing OrElse e Is Nothing OrElse e.CellStyle Is Nothing Then Exit Sub
        e.CellStyle.Font = cellFont
        e.CellStyle.ForeColor = cellForeColor
        e.CellStyle.SelectionForeColor = cellForeColor
    End Sub

    ''' <summary>
    ''' The parents who activated the app, or Nothing when the local students or the server's list
    ''' cannot be read; the page then shows zero counts.
    ''' </summary>
    Private Function LoadParentZenletra7SyncRecords() As DataTable
        Try
            Return GetParentZenletra7ActivatedDevicesTable()
        Catch ex As Exception
            AppMsg.Error("تعذر قراءة بيانات تفعيل تطبيق ولي الأمر:" & vbCrLf & ex.Message)
            Return Nothing
        End Try
    End Function

#End Region

End Class
