' Drives the attendance pull wizard's visible state: a five-step progress bar, the switch between
' the device stage and the work stage, and a stopwatch for the pull. BeginAttendanceDailyWizard
' resets the shared wizard fields. StartAttendanceWizardPullTimer and
' StopAttendanceWizardPullTimer bracket a pull, and a 500 ms tick refreshes the elapsed label
' between them. CreateAttendanceWizardStepsBar builds the bar and stores it in
' attendanceWizardStepsBar, which SetAttendanceWizardStep then recolors. Until that bar exists,
' setting a step only stores the clamped number.
Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' A stage number of 1 or less shows the device stage, and any higher number shows the work
    ''' stage, so the step becomes 1 or 2. The step is set before the layout check, so it still
    ''' updates when the layout is missing or disposed.
    ''' </summary>
    Private Sub ShowAttendancePullWizardStage(stageNumber As Integer)
        Dim showDevicesStage As Boolean = stageNumber <= 1
        SetAttendanceWizardStep(If(showDevicesStage, 1, 2))

        If attendancePullMainLayout Is Nothing OrElse attendancePullMainLayout.IsDisposed Then
            Return
        End If

        attendancePullMainLayout.SuspendLayout()

        If attendancePullDevicesStage IsNot Nothing AndAlso Not attendancePullDevicesStage.IsDisposed Then
            attendancePullDevicesStage.Visible = showDevicesStage
        End If

        If attendancePullWorkStage IsNot Nothing AndAlso Not attendancePullWorkStage.IsDisposed Then
            attendancePullWorkStage.Visible = Not showDevicesStage
        End If

        If showDevicesStage Then
            ' Row 1 takes all remaining height while rows 2 and 3 collapse to zero. The Start
            ' button is both hidden and disabled here.
            attendancePullMainLayout.RowStyles(1).SizeType = SizeType.Percent
            attendancePullMainLayout.RowStyles(1).Height = 100.0F
            attendancePullMainLayout.RowStyles(2).SizeType = SizeType.Absolute
            attendancePullMainLayout.RowStyles(2).Height = 0.0F
            attendancePullMainLayout.RowStyles(3).SizeType = SizeType.Absolute
            attendancePullMainLayout.RowStyles(3).Height = 0.0F
            If btnAttendancePullStart IsNot Nothing AndAlso Not btnAttendancePullStart.IsDisposed Then
                btnAttendancePullStart.Enabled = False
                btnAttendancePullStart.Visible = False
            End If
        Else
            ' This mirrors the device branch: row 3 takes full height. Row 2 is collapsed in both
            ' branches. The Start button becomes visible, but its Enabled state is left unchanged.
            attendancePullMainLayout.RowStyles(1).SizeType = SizeType.Absolute
            attendancePullMainLayout.RowStyles(1).Height = 0.0F
            attendancePullMainLayout.RowStyles(2).SizeType = SizeType.Absolute
            attendancePullMainLayout.RowStyles(2).Height = 0.0F
            attendancePullMainLayout.RowStyles(3).SizeType = SizeType.Percent
            attendancePullMainLayout.RowStyles(3).Height = 100.0F
            If btnAttendancePullStart IsNot Nothing AndAlso Not btnAttendancePullStart.IsDisposed Then
                btnAttendancePullStart.Visible = True
            End If
        End If

        ' PerformLayout after ResumeLayout(True) makes the new row sizes take effect at once.
        attendancePullMainLayout.ResumeLayout(True)
        attendancePullMainLayout.PerformLayout()
    End Sub

    Private Sub BeginAttendanceDailyWizard()
        ' Any running stopwatch is stopped first so it cannot keep ticking into the new run. The
        ' elapsed time that this stop records is then reset to zero below.
        StopAttendanceWizardPullTimer()
        attendanceWizardActive = True
        attendanceWizardStep = 1
        attendanceWizardDate = Date.Today
        ' For a Date, Nothing is the minimum value. The tick and stop handlers treat it as the
        ' marker for "not running".
        attendanceWizardStartedAt = Nothing
        attendanceWizardPullElapsed = TimeSpan.Zero
        attendanceWizardFirstSendStageCompleted = False
        attendanceWizardFirstSendType = ""
    End Sub

    Private Sub StartAttendanceWizardPullTimer()
        ' The previous timer is disposed first, so only one Timer with one Tick handler is kept in
        ' the field.
        StopAttendanceWizardPullTimer()
        attendanceWizardStartedAt = Date.Now
        attendanceWizardPullElapsed = TimeSpan.Zero
        attendanceWizardPullTimer = New Timer()
        attendanceWizardPullTimer.Interval = 500
        AddHandler attendanceWizardPullTimer.Tick, AddressOf AttendanceWizardPullTimer_Tick
        attendanceWizardPullTimer.Start()
        UpdateAttendanceWizardElapsedLabel()
    End Sub

    Private Sub AttendanceWizardPullTimer_Tick(sender As Object, e As EventArgs)
        ' Elapsed time is recomputed from the start time, not added up per tick, so late or missed
        ' ticks cause no drift.
        If attendanceWizardStartedAt <> Nothing Then
            attendanceWizardPullElapsed = Date.Now.Subtract(attendanceWizardStartedAt)
        End If
        UpdateAttendanceWizardElapsedLabel()
    End Sub

    Private Sub StopAttendanceWizardPullTimer()
        If attendanceWizardPullTimer IsNot Nothing Then
            ' Teardown errors are ignored, and the field is cleared either way.
            Try
                attendanceWizardPullTimer.Stop()
                RemoveHandler attendanceWizardPullTimer.Tick, AddressOf AttendanceWizardPullTimer_Tick
                attendanceWizardPullTimer.Dispose()
            Catch
            End Try
            attendanceWizardPullTimer = Nothing
        End If
        ' The final elapsed time is captured before the start marker is cleared, so the label
        ' keeps the total after stopping. A repeated call leaves it unchanged.
        If attendanceWizardStartedAt <> Nothing Then
            attendanceWizardPullElapsed = Date.Now.Subtract(attendanceWizardStartedAt)
            attendanceWizardStartedAt = Nothing
        End If
        UpdateAttendanceWizardElapsedLabel()
    End Sub

    Private Sub UpdateAttendanceWizardElapsedLabel()
        If lblAttendancePullElapsed IsNot Nothing AndAlso Not lblAttendancePullElapsed.IsDisposed Then
            ' Floored TotalHours is used instead of Hours, so runs longer than a day keep
            ' counting: 1 day 2 h 5 min 9 s shows 26:05:09.
            Dim totalHours = CInt(Math.Floor(attendanceWizardPullElapsed.TotalHours))
            lblAttendancePullElapsed.Text = "الوقت المنصرم  " _
                & totalHours.ToString("00") & ":" _
                & attendanceWizardPullElapsed.Minutes.ToString("00") & ":" _
                & attendanceWizardPullElapsed.Seconds.ToString("00")
        End If
    End Sub

    Private Function CreateAttendanceWizardStepsBar(currentStep As Integer) As TableLayoutPanel

        Dim layout As New TableLayoutPanel()
        layout.Name = "tblAttendanceWizardSteps"
        layout.Dock = DockStyle.Fill
        layout.Margin = New Padding(14, 4, 14, 4)
        layout.Padding = New Padding(4)
        layout.BackColor = Color.White
        ' Right-to-left is off, and each chip goes into column 5 - step. Step 1 therefore lands in
        ' the rightmost column 4 and step 5 in column 0.
        layout.RightToLeft = RightToLeft.No
        layout.ColumnCount = 5
        layout.RowCount = 1

        For i = 0 To 4
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20.0F))
        Next
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim firstSendText = "الإرسال الأول"
        Dim secondSendText = "الإرسال الثاني"
        ' The first-send type picks the titles for steps 4 and 5, and step 5 always names the
        ' other kind. A completed first send gains a check mark. Any other value keeps the generic
        ' titles.
        If attendanceWizardFirstSendType = "متأخر" Then
            firstSendText = If(attendanceWizardFirstSendStageCompleted, "✓ تم إرسال التأخر", "إرسال التأخر")
            secondSendText = "إرسال الغياب"
        ElseIf attendanceWizardFirstSendType = "غائب" Then
            firstSendText = If(attendanceWizardFirstSendStageCompleted, "✓ تم إرسال الغياب", "إرسال الغياب")
            secondSendText = "إرسال التأخر"
        End If
        Dim titles = {"الأجهزة", "السحب والحفظ", "مراجعة التحضير", firstSendText, secondSendText}

        For i = 1 To 5
            Dim step_num = i
            Dim chip As New Panel()
            chip.Dock = DockStyle.Fill
            chip.Margin = New Padding(3, 0, 3, 0)
            chip.Padding = New Padding(3)
            ' SetAttendanceWizardStep reads the step number back from this chip Tag.
            chip.Tag = step_num

            Dim number As New Label()
            number.Name = "lblAttendanceWizardStep" & step_num.ToString()
            number.Dock = DockStyle.Fill
            number.Font = New Font("Cairo", 7.7F, FontStyle.Bold)
            number.TextAlign = ContentAlignment.MiddleCenter
            number.Text = step_num.ToString() & ". " & titles(i - 1)
            number.Tag = step_num

            chip.Controls.Add(number)
            layout.Controls.Add(chip, 5 - step_num, 0)
        Next

        ' The bar is stored before the call below so that call colors this new bar.
        attendanceWizardStepsBar = layout
        SetAttendanceWizardStep(currentStep)
        Return layout
    End Function

    Private Sub SetAttendanceWizardStep(stepNumber As Integer)

        ' The step is clamped to 1..5, so 0 becomes 1 and 7 becomes 5.
        attendanceWizardStep = Math.Max(1, Math.Min(5, stepNumber))

        If attendanceWizardStepsBar Is Nothing OrElse attendanceWizardStepsBar.IsDisposed Then
            Exit Sub
        End If

        For Each ctrl As Control In attendanceWizardStepsBar.Controls
            Dim ctrlStep As Integer = 0
            ' A chip whose Tag does not parse stays at 0, which is below any clamped step, so it
            ' is always drawn as done.
            Integer.TryParse(Convert.ToString(ctrl.Tag), ctrlStep)

            Dim lbl As Label = Nothing
            If ctrl.Controls.Count > 0 Then
                lbl = TryCast(ctrl.Controls(0), Label)
            End If

            ' When the first send is done and the wizard is back at review (step 3), step 4 is
            ' drawn as done even though it lies ahead. Step 5 still shows as upcoming.
            Dim completedFirstSend = attendanceWizardFirstSendStageCompleted _
                AndAlso attendanceWizardStep = 3 _
                AndAlso ctrlStep = 4

            ' Earlier steps get a light green fill, the current step a dark blue fill with white
            ' text, and later steps grey.
            If ctrlStep < attendanceWizardStep OrElse completedFirstSend Then
                ctrl.BackColor = Color.FromArgb(230, 247, 238)
                If lbl IsNot Nothing Then lbl.ForeColor = Color.FromArgb(0, 125, 73)
            ElseIf ctrlStep = attendanceWizardStep Then
                ctrl.BackColor = Color.FromArgb(8, 31, 78)
                If lbl IsNot Nothing Then lbl.ForeColor = Color.White
            Else
                ctrl.BackColor = Color.FromArgb(239, 243, 249)
                If lbl IsNot Nothing Then lbl.ForeColor = Color.FromArgb(105, 115, 130)
            End If
        Next
    End Sub

End Class
