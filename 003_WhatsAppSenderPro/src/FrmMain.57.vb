' Builds the main form's daily-attendance notification screens. These are a dialog for choosing
' which notification type goes out first, the unified send page that hosts UC_SendUnifiedMessage,
' the wizard's finish page with day totals read from the StudentAttendance table, and the manual
' attendance summary labels. The send page reads and updates the shared wizard fields
' attendanceWizardActive, attendanceWizardFirstSendType, attendanceWizardFirstSendStageCompleted
' and attendanceWizardStep, which decide whether the late or the absent list goes out now and
' which one is queued as the follow-up. When the send control raises its step-changed event in
' wizard mode, the wizard is marked as past its first send and moved to step 5, so the next call
' of the send page picks the second list. Status values are compared as exact Arabic strings, so
' the dialog, the wizard, the grid summary and the SQL counts all depend on the same spellings.
Imports System.Drawing.Drawing2D
Imports System.Data.SqlClient
Imports System.Security.AccessControl
Imports System.Windows.Forms.DataVisualization.Charting
Imports ClosedXML.Excel
Imports System.Math
Imports System.IO.Ports


Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Picks the first notification type without asking when only one count is positive, and
    ''' returns an empty string when neither is. For example, counts 3 and 0 give the late value at
    ''' once, while 3 and 2 open the modal dialog. Closing the dialog any way other than the two
    ''' send buttons leaves the result empty, which the caller treats as no choice.
    ''' </summary>
    Private Function ChooseAttendanceWizardFirstSendType(lateCount As Integer, absentCount As Integer) As String
        If lateCount <= 0 AndAlso absentCount <= 0 Then Return ""
        If lateCount > 0 AndAlso absentCount <= 0 Then Return "متأخر"
        If absentCount > 0 AndAlso lateCount <= 0 Then Return "غائب"

        ' The button handlers below capture this variable and write to it before closing the
        ' dialog, so its value after ShowDialog returns tells which button was pressed.
        Dim selectedType As String = ""

        Using dlg As New Form()
            dlg.Text = "ترتيب الإرسال"
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.MaximizeBox = False
            dlg.MinimizeBox = False
            dlg.ShowInTaskbar = False
            dlg.ClientSize = New Size(500, 260)
            dlg.BackColor = Color.White
            dlg.RightToLeft = RightToLeft.Yes
            dlg.RightToLeftLayout = True
            dlg.Font = New Font("Cairo", 9.0F)

            Dim lblTitle As New Label()
            lblTitle.Text = "اختر الإشعار الذي تريد إرساله أولًا"
            lblTitle.Left = 30
            lblTitle.Top = 24
            lblTitle.Width = 440
            lblTitle.Height = 38
            lblTitle.TextAlign = ContentAlignment.MiddleCenter
            lblTitle.Font = New Font("Cairo", 13.0F, FontStyle.Bold)
            lblTitle.ForeColor = Color.FromArgb(8, 31, 78)

            Dim lblNote As New Label()
            lblNote.Text = "يمكن للمدرسة إرسال التأخر قبل الغياب أو العكس." & vbCrLf &
                           "بعد نجاح الإرسال الأول ينتقل المعالج تلقائيًا إلى النوع الآخر."
            lblNote.Left = 35
            lblNote.Top = 72
            lblNote.Width = 430
            lblNote.Height = 56
            lblNote.TextAlign = ContentAlignment.MiddleCenter
            lblNote.Font = New Font("Cairo", 8.5F, FontStyle.Regular)
            lblNote.ForeColor = Color.FromArgb(90, 100, 115)

            ' Reset before the handlers are attached, so closing with Esc, the cancel button or
            ' the title bar still returns an empty string.
            selectedType = ""

            ' Each send button shows its count in its caption, for example "(3)", and both share
            ' the same 190-pixel width and top position so they sit side by side.
            Dim btnLate As Button = CreateManualAttendanceActionButton("إرسال التأخر أولًا  (" & lateCount.ToString() & ")", Color.FromArgb(245, 124, 0), 190)
            btnLate.Left = 270
            btnLate.Top = 150
            btnLate.Height = 44

            Dim btnAbsent As Button = CreateManualAttendanceActionButton("إرسال الغياب أولًا  (" & absentCount.ToString() & ")", Color.FromArgb(210, 65, 65), 190)
            btnAbsent.Left = 40
            btnAbsent.Top = 150
            btnAbsent.Height = 44

            ' At 150 pixels wide in a 500-pixel client area, a Left of 175 centres the cancel
            ' button: (500 - 150) / 2 = 175.
            Dim btnCancel As Button = CreateManualAttendanceActionButton("رجوع للمراجعة", Color.FromArgb(118, 128, 143), 150)
            btnCancel.Left = 175
            btnCancel.Top = 205
            btnCancel.Height = 36

            AddHandler btnLate.Click, Sub(sender As Object, e As EventArgs)
                                          selectedType = "متأخر"
                                          dlg.DialogResult = DialogResult.OK
                                          dlg.Close()
                                      End Sub
            AddHandler btnAbsent.Click, Sub(sender As Object, e As EventArgs)
                                            selectedType = "غائب"
                                            dlg.DialogResult = DialogResult.OK
                                            dlg.Close()
                                        End Sub
            AddHandler btnCancel.Click, Sub(sender As Object, e As EventArgs)
                                            dlg.DialogResult = DialogResult.Cancel
                                            dlg.Close()
                                        End Sub

            dlg.Controls.Add(lblTitle)
            dlg.Controls.Add(lblNote)
            dlg.Controls.Add(btnLate)
            dlg.Controls.Add(btnAbsent)
            dlg.Controls.Add(btnCancel)
            ' Setting CancelButton makes the Esc key run btnCancel's handler, so selectedType
            ' stays empty.
            dlg.CancelButton = btnCancel
            ' ShowDialog blocks until one of the handlers closes the dialog, and the Using block
            ' then disposes the dialog together with its child controls.
            dlg.ShowDialog(Me)
        End Using

        Return selectedType
    End Function

    ''' <summary>
    ''' Builds the send page for one attendance day. In wizard mode, the shared wizard fields pick
    ''' the current list and the follow-up. Otherwise the user is asked which type goes first. The
    ''' chosen type, list and follow-up are handed to a UC_SendUnifiedMessage that fills the page's
    ''' last row.
    ''' </summary>
    Private Sub ShowAttendanceUnifiedNotifications(attendanceDate As Date,
                                                   lateRecipients As List(Of UC_SendUnifiedMessage.AttendanceRecipient),
                                                   absentRecipients As List(Of UC_SendUnifiedMessage.AttendanceRecipient))
        ' Nothing is built for a day on which manual attendance cannot be recorded.
        If Not CanRecordManualAttendanceOnDay(attendanceDate) Then Return

        Dim selectedDate As Date = attendanceDate
        ' Null inputs become empty lists, so the Count checks below never meet Nothing, and
        ' reviewBackAction passes non-null lists when it calls this method again.
        Dim lateList As List(Of UC_SendUnifiedMessage.AttendanceRecipient) =
            If(lateRecipients, New List(Of UC_SendUnifiedMessage.AttendanceRecipient))
        Dim absentList As List(Of UC_SendUnifiedMessage.AttendanceRecipient) =
            If(absentRecipients, New List(Of UC_SendUnifiedMessage.AttendanceRecipient))

        Dim attendanceType As String = ""
        Dim selectedRecipients As List(Of UC_SendUnifiedMessage.AttendanceRecipient) = Nothing
        Dim followupType As String = ""
        Dim followupRecipients As List(Of UC_SendUnifiedMessage.AttendanceRecipient) = Nothing

        ' In wizard mode, the order is fixed only once. With both lists non-empty,
        ' ShowAttendanceSendOrderWizard takes over and this call ends. With one non-empty list,
        ' that type is chosen without asking. With both empty, the finish page is shown.
        If attendanceWizardActive Then
            If String.IsNullOrWhiteSpace(attendanceWizardFirstSendType) Then
                If lateList.Count > 0 AndAlso absentList.Count > 0 Then
                    ShowAttendanceSendOrderWizard(selectedDate, lateList, absentList)
                    Return
                ElseIf lateList.Count > 0 Then
                    attendanceWizardFirstSendType = "متأخر"
                ElseIf absentList.Count > 0 Then
                    attendanceWizardFirstSendType = "غائب"
                Else
                    ShowAttendanceWizardFinish(selectedDate)
                    Return
                End If
            End If

            ' The second type is always the opposite of the first. Any first type other than the
            ' late value makes the late value the second type.
            Dim secondSendType As String = If(attendanceWizardFirstSendType = "متأخر", "غائب", "متأخر")
            Dim firstSendRecipients As List(Of UC_SendUnifiedMessage.AttendanceRecipient) =
                If(attendanceWizardFirstSendType = "متأخر", lateList, absentList)
            Dim secondSendRecipients As List(Of UC_SendUnifiedMessage.AttendanceRecipient) =
                If(secondSendType = "متأخر", lateList, absentList)

            ' Once the first send is done, only the second list is shown and no follow-up is
            ' configured.
            If attendanceWizardFirstSendStageCompleted Then
                attendanceType = secondSendType
                selectedRecipients = secondSendRecipients
            Else
                attendanceType = attendanceWizardFirstSendType
                selectedRecipients = firstSendRecipients
                followupType = secondSendType
                followupRecipients = secondSendRecipients

                ' When the chosen first list is empty but the other one is not, the first stage
                ' counts as done and the page skips straight to the second list. For example,
                ' choosing absent first with 0 absent and 4 late sends the 4 late notices with no
                ' follow-up.
                If selectedRecipients.Count = 0 AndAlso followupRecipients.Count > 0 Then
                    attendanceWizardFirstSendStageCompleted = True
                    attendanceType = secondSendType
                    selectedRecipients = secondSendRecipients
                    followupType = ""
                    followupRecipients = Nothing
                End If
            End If
        Else
            ' Outside the wizard, the dialog decides the order. An empty result, from no cases or
            ' a cancel, returns to the manual attendance screen with its date picker set back to
            ' this day.
            Dim choice As String = ChooseAttendanceWizardFirstSendType(lateList.Count, absentList.Count)
            If String.IsNullOrWhiteSpace(choice) Then
                ShowManualAttendance()
                If dtpManualAttendanceDate IsNot Nothing Then
                    dtpManualAttendanceDate.Value = selectedDate.Date
                End If
                Return
            ElseIf choice = "متأخر" Then
                attendanceType = "متأخر"
                selectedRecipients = lateList
                ' A follow-up is configured only when the other list has entries. Otherwise
                ' followupType stays empty and followupRecipients stays Nothing.
                If absentList.Count > 0 Then
                    followupType = "غائب"
                    followupRecipients = absentList
                End If
            Else
                attendanceType = "غائب"
                selectedRecipients = absentList
                If lateList.Count > 0 Then
                    followupType = "متأخر"
                    followupRecipients = lateList
                End If
            End If
        End If

        ' Past the first wizard send, an empty list does not stop the page from being built.
        Dim hasPendingFollowup As Boolean = attendanceWizardActive AndAlso attendanceWizardFirstSendStageCompleted
        ' An empty selection ends here otherwise. The wizard moves to its finish page, while the
        ' non-wizard path shows a warning that nothing is ready to send.
        If selectedRecipients Is Nothing OrElse selectedRecipients.Count = 0 Then
            If Not hasPendingFollowup Then
                If attendanceWizardActive Then
                    ShowAttendanceWizardFinish(selectedDate)
                Else
                    AppMsg.Warning("لا توجد حالات جاهزة للإرسال")
                End If
                Return
            End If
        End If

        ' The subtitle names the wizard stage. Before the first send it announces steps 4 and 5
        ' with the chosen order, and afterwards it announces step 5 for the remaining type.
        Dim reviewSubtitle As String = "مراجعة وإرسال إشعارات التأخر والغياب باستخدام شاشة الإرسال الموحد"
        If attendanceWizardActive Then
            If attendanceWizardFirstSendStageCompleted Then
                Dim remainingType As String = If(attendanceWizardFirstSendType = "متأخر", "الغياب", "التأخر")
                reviewSubtitle = "تم الإرسال الأول بنجاح؛ الخطوة 5 من 5 لإرسال " & remainingType
            Else
                Dim firstType As String = If(attendanceWizardFirstSendType = "متأخر", "التأخر", "الغياب")
                Dim secondType As String = If(attendanceWizardFirstSendType = "متأخر", "الغياب", "التأخر")
                reviewSubtitle = "الخطوتان 4 و5: إرسال " & firstType & " أولًا ثم " & secondType
            End If
        End If

        ' The page container's own header panel, found by the name pnlPageHeader, is moved into
        ' the first row of the table below.
        Dim contentHost As Panel = CreatePageContainer(
            If(attendanceWizardActive, "معالج الحضور اليومي", "إشعارات الحضور اليومية"),
            reviewSubtitle
        )
        ' Layout stays suspended until ResumeLayout further down, so the table and its rows are
        ' added without repeated intermediate layouts.
        contentHost.SuspendLayout()
        contentHost.BackColor = Color.FromArgb(247, 249, 252)
        contentHost.AutoScroll = False

        Dim unifiedSendRoot As New TableLayoutPanel()
        unifiedSendRoot.Name = "tblAttendanceUnifiedSendRoot"
        unifiedSendRoot.Dock = DockStyle.Fill
        unifiedSendRoot.Margin = New Padding(0)
        unifiedSendRoot.Padding = New Padding(0)
        unifiedSendRoot.BackColor = Color.FromArgb(247, 249, 252)
        unifiedSendRoot.RightToLeft = RightToLeft.No
        unifiedSendRoot.ColumnCount = 1
        ' The rows are a 78-pixel header, a 46-pixel steps bar in wizard mode only, and a
        ' percentage row that takes the remaining height for the send host. That makes the send
        ' host's row index 2 in wizard mode and 1 otherwise.
        unifiedSendRoot.RowCount = If(attendanceWizardActive, 3, 2)
        unifiedSendRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        unifiedSendRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 78.0F))
        If attendanceWizardActive Then
            unifiedSendRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))
        End If
        unifiedSendRoot.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim reviewBackAction As Action = Nothing

        ' When the container has no header panel, row 0 stays empty and the header styling below
        ' is skipped.
        Dim headerPanel As Control = contentHost.Controls("pnlPageHeader")
        If headerPanel IsNot Nothing Then
            contentHost.Controls.Remove(headerPanel)
            headerPanel.Dock = DockStyle.Fill
            headerPanel.Margin = New Padding(0)
            headerPanel.Padding = New Padding(25, 8, 25, 4)

            Dim lblHeaderTitle As Label = TryCast(headerPanel.Controls("lblPageTitle"), Label)
            Dim lblHeaderSub As Label = TryCast(headerPanel.Controls("lblPageSubTitle"), Label)
            Dim pnlHeaderAccent0 As Panel = TryCast(headerPanel.Controls("pnlHeaderAccent"), Panel)
            If lblHeaderTitle IsNot Nothing Then
                lblHeaderTitle.Height = 32
                lblHeaderTitle.Font = New Font("Cairo", 12.0F, FontStyle.Bold)
                lblHeaderTitle.Padding = New Padding(0, 0, 22, 0)
            End If
            If lblHeaderSub IsNot Nothing Then
                lblHeaderSub.Height = 23
                lblHeaderSub.Font = New Font("Cairo", 8.0F, FontStyle.Regular)
                lblHeaderSub.Padding = New Padding(0, 0, 22, 0)
            End If

            ' Places the accent bar so it is centred on the subtitle, but never less than 4 pixels
            ' below the title. For example, with the title's Bottom at 32 and the subtitle at Top
            ' 32 and Height 23, the centre is 43.5 and 43.5 - 10 = 33.5, so the minimum of 36
            ' wins.
            Dim updateHeaderLayout As Action =
                Sub()
                    If pnlHeaderAccent0 Is Nothing OrElse lblHeaderSub Is Nothing Then Return
                    Dim textCenterY As Single = lblHeaderSub.Top + CSng(lblHeaderSub.Height / 2.0)
                    Dim accentHeight As Integer = 20
                    Dim minAccentTop As Single = lblHeaderTitle.Bottom + 4
                    Dim accentTop As Single = Max(minAccentTop, textCenterY - CSng(accentHeight / 2.0))
                    pnlHeaderAccent0.Top = CInt(Round(accentTop))
                    pnlHeaderAccent0.Left = 2
                    pnlHeaderAccent0.Width = 5
                    pnlHeaderAccent0.Height = accentHeight
                End Sub
            ' Docking moves the labels when the header resizes, so the accent bar is repositioned
            ' on every Resize and also once right away.
            AddHandler headerPanel.Resize, Sub(s, ev) updateHeaderLayout()
            unifiedSendRoot.Controls.Add(headerPanel, 0, 0)
            updateHeaderLayout()
        End If

        Dim sendHost As New Panel()
        sendHost.Name = "pnlAttendanceUnifiedSendHost"
        sendHost.Dock = DockStyle.Fill
        sendHost.Margin = New Padding(12, 4, 12, 8)
        sendHost.BackColor = Color.White
        sendHost.Padding = New Padding(0)
        sendHost.RightToLeft = RightToLeft.Yes
        sendHost.AutoScroll = False

        If attendanceWizardActive Then
            ' The steps bar highlights step 4 before the first send and step 5 after it.
            Dim headerStep As Integer = If(attendanceWizardFirstSendStageCompleted, 5, 4)
            Dim stepsBar As TableLayoutPanel = CreateAttendanceWizardStepsBar(headerStep)
            stepsBar.Dock = DockStyle.Fill
            stepsBar.Margin = New Padding(12, 2, 12, 2)
            unifiedSendRoot.Controls.Add(stepsBar, 0, 1)
        End If

        Dim ucSend As New UC_SendUnifiedMessage()
        ucSend.AutoSize = False
        ucSend.MinimumSize = Size.Empty
        ucSend.MaximumSize = Size.Empty
        ucSend.Dock = DockStyle.Fill
        ucSend.Margin = New Padding(0)
        ucSend.BackColor = Color.White
        ucSend.RightToLeft = RightToLeft.Yes

        ' Going back from review calls this method again with the same date and lists. The shared
        ' wizard fields then decide which stage the rebuilt page shows.
        reviewBackAction = Sub()
                               ShowAttendanceUnifiedNotifications(selectedDate, lateList, absentList)
                           End Sub

        ' Passes the control the current type and list plus the optional follow-up. The follow-up
        ' is Nothing with an empty type when there is no second stage.
        ucSend.ConfigureAttendanceNotifications(
            attendanceType,
            selectedDate,
            GetAttendanceNotificationSchoolName(),
            selectedRecipients,
            followupType,
            followupRecipients
        )
        ucSend.ConfigureAttendanceReviewBackAction(reviewBackAction)

        AddHandler ucSend.AttendanceWorkflowClosed,
               Sub(sender As Object, e As EventArgs)
               End Sub

        ' In wizard mode, a step change from the send control marks the first send as done and
        ' moves the wizard to step 5. Outside the wizard, the event changes nothing here.
        AddHandler ucSend.AttendanceNotificationStepChanged,
               Sub(sender As Object, e As EventArgs)
                   If attendanceWizardActive Then
                       attendanceWizardFirstSendStageCompleted = True
                       attendanceWizardStep = 5
                       SetAttendanceWizardStep(5)
                   End If
               End Sub
        AddHandler ucSend.BackRequested,
               Sub(sender As Object, e As EventArgs)
               End Sub

        Dim fitUnifiedSend As Action = Nothing
        fitUnifiedSend =
            Sub()
            End Sub

        AddHandler ucSend.Load,
               Sub(sender As Object, e As EventArgs)
               End Sub

        AddHandler sendHost.Resize,
               Sub(sender As Object, e As EventArgs)
               End Sub

        unifiedSendRoot.Controls.Add(sendHost, 0, If(attendanceWizardActive, 2, 1))
        contentHost.Controls.Add(unifiedSendRoot)
        unifiedSendRoot.BringToFront()
        contentHost.ResumeLayout(True)
        contentHost.PerformLayout()
        unifiedSendRoot.PerformLayout()
        sendHost.PerformLayout()
        ' The layout passes above settle the docked size of sendHost first, so ucSend starts at
        ' the host's real client size when it is added.
        ucSend.Size = sendHost.ClientSize
        sendHost.Controls.Add(ucSend)
        fitUnifiedSend()
        ucSend.BringToFront()
    End Sub

    ''' <summary>
    ''' Shows the wizard's closing page. It records the wizard as active at step 5 for this date,
    ''' reads the day's totals from the database, and lays out a steps bar above a rounded summary
    ''' card.
    ''' </summary>
    Private Sub ShowAttendanceWizardFinish(attendanceDate As Date)
        attendanceWizardActive = True
        attendanceWizardDate = attendanceDate.Date
        attendanceWizardStep = 5

        Dim presentCount As Integer = 0
        Dim lateCount As Integer = 0
        Dim absentCount As Integer = 0
        Dim excusedCount As Integer = 0
        Dim excusedAbsenceCount As Integer = 0
        LoadAttendanceWizardFinalCounts(attendanceDate, presentCount, lateCount, absentCount, excusedCount, excusedAbsenceCount)

        Dim contentHost As Panel = CreatePageContainer(
            "اكتمل معالج الحضور اليومي",
            "تمت مراجعة التحضير والانتقال عبر مرحلتي إرسال الغياب والتأخر"
        )
        contentHost.SuspendLayout()
        contentHost.BackColor = Color.FromArgb(247, 249, 252)

        ' The steps bar is placed by hand under the page header. Its width of client width minus
        ' 50 leaves a 25-pixel margin on both sides, and the anchors keep those margins when the
        ' page resizes.
        Dim stepsBar As TableLayoutPanel = CreateAttendanceWizardStepsBar(5)
        stepsBar.Dock = DockStyle.None
        stepsBar.Left = 25
        stepsBar.Top = 124
        stepsBar.Width = contentHost.ClientSize.Width - 50
        stepsBar.Height = 48
        stepsBar.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        SetAttendanceWizardStep(5)

        ' The card keeps a 110-pixel margin on each side. For example, a 1000-pixel-wide page
        ' gives a card width of 780.
        Dim finishSurface As New AttendanceSurfacePanel()
        finishSurface.Left = 110
        finishSurface.Top = 195
        finishSurface.Width = contentHost.ClientSize.Width - 220
        finishSurface.Height = 330
        finishSurface.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        finishSurface.BackColor = Color.White
        finishSurface.BorderColor = Color.FromArgb(0, 150, 90)
        finishSurface.BorderWidth = 1.0F
        finishSurface.CornerRadius = 16

        Dim lblTitle As New Label()
        lblTitle.Dock = DockStyle.Top
        lblTitle.Height = 78
        lblTitle.Text = "✓  اكتملت خطوات الحضور اليومية بنجاح"
        lblTitle.Font = New Font("Cairo", 15.0F, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(0, 130, 78)
        lblTitle.TextAlign = ContentAlignment.MiddleCenter

        Dim lblDate As New Label()
        lblDate.Dock = DockStyle.Top
        lblDate.Height = 42
        ' Hours use the floored TotalHours, so long pull times do not wrap at a day. For example,
        ' 1 day, 2 hours, 5 minutes and 9 seconds show as 26:05:09.
        lblDate.Text = "تاريخ التحضير: " & attendanceDate.ToString("yyyy/MM/dd") _
             & "   |   زمن سحب الأجهزة: " & CInt(Floor(attendanceWizardPullElapsed.TotalHours)).ToString("00") _
             & ":" & attendanceWizardPullElapsed.Minutes.ToString("00") _
             & ":" & attendanceWizardPullElapsed.Seconds.ToString("00")
        lblDate.Font = New Font("Cairo", 9.0F, FontStyle.Bold)
        lblDate.ForeColor = Color.FromArgb(70, 80, 95)
        lblDate.TextAlign = ContentAlignment.MiddleCenter

        Dim lblSummary As New Label()
        lblSummary.Dock = DockStyle.Top
        lblSummary.Height = 105
        lblSummary.Text = "الحاضرون: " & presentCount.ToString() & "     |     المتأخرون: " & lateCount.ToString() _
                          & vbCrLf &
                          "الغائبون: " & absentCount.ToString() & "     |     المستأذنون: " & excusedCount.ToString() _
                          & "     |     الغياب بعذر: " & excusedAbsenceCount.ToString()
        lblSummary.Font = New Font("Cairo", 10.0F, FontStyle.Bold)
        lblSummary.ForeColor = Color.FromArgb(8, 31, 78)
        lblSummary.TextAlign = ContentAlignment.MiddleCenter

        Dim buttonsHost As New Panel()
        buttonsHost.Dock = DockStyle.Fill
        buttonsHost.BackColor = Color.White

        Dim btnBackToMainClose As Button

        btnBackToMainClose = CreateManualAttendanceActionButton("إنهاء والعودة للحضور والانصراف", Color.FromArgb(8, 31, 78), 275)
        btnBackToMainClose.Height = 44
        btnBackToMainClose.Top = 20
        ' Centres the button with integer division, for example (600 - 275) \ 2 = 162. Max keeps
        ' Left at 0 when the host is narrower than the button. The Resize handler repeats this
        ' once the host gets its docked width.
        btnBackToMainClose.Left = Math.Max(0, (buttonsHost.ClientSize.Width - btnBackToMainClose.Width) \ 2)
        btnBackToMainClose.Anchor = AnchorStyles.Top

        AddHandler buttonsHost.Resize,
           Sub(s, e)
               btnBackToMainClose.Left = Math.Max(0, (buttonsHost.ClientSize.Width - btnBackToMainClose.Width) \ 2)
           End Sub

        AddHandler btnBackToMainClose.Click,
           Sub(s, e)
               btnAttendanceWizardBack_Click()
           End Sub

        buttonsHost.Controls.Add(btnBackToMainClose)

        ' The row heights of 78, 42 and 105 match the label heights set above. The labels are then
        ' switched to Fill so the table rows control their size, and the last row holds the button
        ' host.
        Dim finishRoot As New TableLayoutPanel()
        finishRoot.Dock = DockStyle.Fill
        finishRoot.Margin = New Padding(0)
        finishRoot.Padding = New Padding(12)
        finishRoot.BackColor = Color.White
        finishRoot.ColumnCount = 1
        finishRoot.RowCount = 4
        finishRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        finishRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 78.0F))
        finishRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        finishRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 105.0F))
        finishRoot.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        lblTitle.Dock = DockStyle.Fill
        lblDate.Dock = DockStyle.Fill
        lblSummary.Dock = DockStyle.Fill

        finishRoot.Controls.Add(lblTitle, 0, 0)
        finishRoot.Controls.Add(lblDate, 0, 1)
        finishRoot.Controls.Add(lblSummary, 0, 2)
        finishRoot.Controls.Add(buttonsHost, 0, 3)

        finishSurface.Controls.Add(finishRoot)
        contentHost.Controls.Add(finishSurface)
        contentHost.Controls.Add(stepsBar)
        contentHost.ResumeLayout(True)
        contentHost.PerformLayout()
    End Sub

    ''' <summary>
    ''' Fills five totals for one day from StudentAttendance, one per status string. All outputs are
    ''' zeroed first, so the caller gets zeros if the reader returns no row.
    ''' </summary>
    Private Sub LoadAttendanceWizardFinalCounts(attendanceDate As Date, ByRef presentCount As Integer, ByRef lateCount As Integer, ByRef absentCount As Integer, ByRef excusedCount As Integer, ByRef excusedAbsenceCount As Integer)
        presentCount = 0
        lateCount = 0
        absentCount = 0
        excusedCount = 0
        excusedAbsenceCount = 0

        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()
            ' An aggregate query without GROUP BY yields one row even for a day with no records.
            ' In that case every SUM is NULL, and the values are read through
            ' GetAttendancePullReaderInteger.
            Dim query As String =
                "SELECT SUM(CASE WHEN AttendanceStatus = N'حاضر' THEN 1 ELSE 0 END) AS PresentCount, " &
                "SUM(CASE WHEN AttendanceStatus = N'متأخر' THEN 1 ELSE 0 END) AS LateCount, " &
                "SUM(CASE WHEN AttendanceStatus = N'غائب' THEN 1 ELSE 0 END) AS AbsentCount, " &
                "SUM(CASE WHEN AttendanceStatus = N'مستأذن' THEN 1 ELSE 0 END) AS ExcusedCount, " &
                "SUM(CASE WHEN AttendanceStatus = N'غياب بعذر' THEN 1 ELSE 0 END) AS ExcusedAbsenceCount " &
                "FROM StudentAttendance WHERE AttendanceDate = @AttendanceDate"
            Using cmd As New SqlCommand(query, con)
                ' The parameter is typed as Date and given only the date part, so any time of day
                ' in attendanceDate does not affect the match.
                cmd.Parameters.Add("@AttendanceDate", SqlDbType.Date).Value = attendanceDate.Date
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    If reader.Read() Then
                        presentCount = GetAttendancePullReaderInteger(reader, "PresentCount")
                        lateCount = GetAttendancePullReaderInteger(reader, "LateCount")
                        absentCount = GetAttendancePullReaderInteger(reader, "AbsentCount")
                        excusedCount = GetAttendancePullReaderInteger(reader, "ExcusedCount")
                        excusedAbsenceCount = GetAttendancePullReaderInteger(reader, "ExcusedAbsenceCount")
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Recounts the manual attendance grid by status and writes the totals to whichever summary
    ''' labels exist. The attendance percentage counts late students as attending.
    ''' </summary>
    Private Sub UpdateManualAttendanceSummary()
        If dgvManualAttendance IsNot Nothing Then
            Dim total As Integer = dgvManualAttendance.Rows.Count
            Dim present As Integer = 0
            Dim absent As Integer = 0
            Dim late As Integer = 0
            Dim excused As Integer = 0
            Dim excusedAbsence As Integer = 0

            For Each row As DataGridViewRow In dgvManualAttendance.Rows
                ' The grid's placeholder new row is skipped when counting statuses.
                If row.IsNewRow Then Continue For

                ' Convert.ToString turns an empty cell into an empty string, and Trim removes
                ' stray spaces. Any blank or unrecognised status falls to Case Else and is counted
                ' as present.
                Select Case Convert.ToString(row.Cells("AttendanceStatus").Value).Trim()
                    Case "غائب"
                        absent += 1
                    Case "متأخر"
                        late += 1
                    Case "مستأذن"
                        excused += 1
                    Case "غياب بعذر"
                        excusedAbsence += 1
                    Case Else
                        present += 1
                End Select
            Next

            ' Each label is checked for Nothing separately, so the summary still updates when only
            ' some of the labels exist.
            If lblManualAttendanceTotalValue IsNot Nothing Then lblManualAttendanceTotalValue.Text = total.ToString()
            If lblManualAttendancePresentValue IsNot Nothing Then lblManualAttendancePresentValue.Text = present.ToString()
            If lblManualAttendanceAbsentValue IsNot Nothing Then lblManualAttendanceAbsentValue.Text = absent.ToString()
            If lblManualAttendanceLateValue IsNot Nothing Then lblManualAttendanceLateValue.Text = late.ToString()
            If lblManualAttendanceExcusedValue IsNot Nothing Then lblManualAttendanceExcusedValue.Text = excused.ToString()
            If lblManualAttendanceExcusedAbsenceValue IsNot Nothing Then lblManualAttendanceExcusedAbsenceValue.Text = excusedAbsence.ToString()
            If lblManualAttendanceSummary IsNot Nothing Then
                lblManualAttendanceSummary.Text = "الإجمالي: " & total.ToString() & "   |   حاضر: " & present.ToString() &
                                                  "   |   غائب: " & absent.ToString() &
                                                  "   |   متأخر: " & late.ToString() &
                                                  "   |   مستأذن: " & excused.ToString() &
                                                  "   |   بعذر: " & excusedAbsence.ToString()
            End If

            If lblManualAttendanceDayState IsNot Nothing Then
                Dim attendancePercent As Decimal = 0
                ' With zero rows the percentage stays 0 instead of dividing by zero. For example,
                ' 40 rows with 30 present and 4 late give (30 + 4) / 40 * 100 = 85.0%.
                If total > 0 Then
                    attendancePercent = CDec(present + late) / CDec(total) * 100D
                End If
                lblManualAttendanceDayState.Text = "جاهز للمراجعة   •   نسبة الحضور " & attendancePercent.ToString("0.0") & "%"
                lblManualAttendanceDayState.ForeColor = Color.FromArgb(105, 115, 130)
            End If

            ' The grid is invalidated so it repaints after the counts are refreshed.
            dgvManualAttendance.Invalidate()
        End If
    End Sub

End Class
