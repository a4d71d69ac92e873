' Saves the manual attendance grid for one day into StudentAttendance, then decides whether to
' send late and absent notifications and how. SaveManualAttendance checks the rows, writes them
' all inside one transaction, refreshes the summary and passes the date and saved count to
' OfferAttendanceNotificationsAfterSave. That method reads the late and absent recipients back
' from the database. Depending on the attendanceWizardActive flag, it either goes straight to the
' unified notification screen or first asks through a custom confirmation dialog. The footer's
' deferred-send button and its column width follow the same flag. ShowAttendanceSendOrderWizard
' builds wizard step 4, where the user picks which notification type to send first, and moves the
' shared wizard step to 5.
Imports System.Data.SqlClient
Imports ClosedXML.Excel
Imports System.Media
Imports System.Globalization

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

#Region "Manual Attendance"

    ''' <summary>
    ''' Checks the rows first, then writes every row or none. A database error is rethrown after
    ''' rollback, so the summary refresh and the notification offer run only after a successful
    ''' commit.
    ''' </summary>
    Private Sub SaveManualAttendance()
        ' Stops before reading the grid or touching the database when
        ' CanRecordManualAttendanceOnDay refuses the chosen day.
        If Not CanRecordManualAttendanceOnDay(dtpManualAttendanceDate.Value.Date) Then
            Return
        End If

        If dgvManualAttendance Is Nothing OrElse dgvManualAttendance.Rows.Count = 0 Then
            AppMsg.Warning("لا توجد بيانات طلاب للحفظ")
            Return
        End If

        EnsureManualAttendanceTable()

        Dim attendanceDate As Date = dtpManualAttendanceDate.Value.Date
        ' Used below to fill any row whose status cell is blank.
        Dim defaultStatus As String = GetManualAttendanceDefaultStatus()

        Dim savedCount As Integer = 0
        ' Holds the negation of IsFingerprintEnabled(). When it is True, late punch times are
        ' checked, late minutes are refreshed per row and FirstPunchTime is written. When it is
        ' False, the SQL leaves the FirstPunchTime column out entirely.
        Dim fingerprintMode = Not IsFingerprintEnabled()

        If fingerprintMode Then
            ' Commits the cell being edited so that the loops below read its final value.
            dgvManualAttendance.EndEdit()
            For Each row As DataGridViewRow In dgvManualAttendance.Rows
                If Not row.IsNewRow Then
                    Dim status = Convert.ToString(row.Cells("AttendanceStatus").Value).Trim()
                    Dim punchTimeText = Convert.ToString(row.Cells("FirstPunchTime").Value).Trim()
                    Dim parsedPunchTime As Date

                    ' Only rows with the late status need a time. The format must match HH:mm:ss
                    ' exactly under the invariant culture, so "08:11:00" passes and "08:11" fails.
                    ' The first bad row ends the save with a warning, before anything is written.
                    If status = "متأخر" AndAlso Not Date.TryParseExact(punchTimeText, "HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, parsedPunchTime) Then
                        AppMsg.Warning("وقت حضور المتأخر يجب أن يكون بصيغة HH:mm:ss، مثال 08:11:00")
                        Return
                    End If
                End If
            Next
        End If

        If fingerprintMode Then
            ' The shift start for the attendance date is read once and shared by every row.
            Dim attendanceReferenceStart = GetAttendanceShiftRuleForDate(attendanceDate).StartTime
            For Each row As DataGridViewRow In dgvManualAttendance.Rows
                If Not row.IsNewRow Then
                    ' Runs for every row before the transaction opens. The save loop later reads
                    ' each row's LateMinutes cell.
                    UpdateManualLateMinutesForRow(row.Index, attendanceReferenceStart)
                End If
            Next
        End If

        ' One connection and one transaction cover the whole grid, so a failure on any row leaves
        ' none of them stored.
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()

            Using tran = conn.BeginTransaction()
                Try
                    For Each row As DataGridViewRow In dgvManualAttendance.Rows
                        ' The grid's placeholder new row is not student data.
                        If row.IsNewRow Then Continue For

                        Dim contactId As Integer = 0
                        Integer.TryParse(Convert.ToString(row.Cells("ContactID").Value), contactId)
                        ' A blank or non-numeric ContactID parses to 0, so the row is skipped and
                        ' not counted.
                        If contactId <= 0 Then Continue For

                        Dim statusText As String = Convert.ToString(row.Cells("AttendanceStatus").Value).Trim()
                        ' A blank status is stored as the default status, not as an empty string.
                        If statusText = "" Then statusText = defaultStatus

                        Dim lateMinutes As Integer = 0
                        Integer.TryParse(Convert.ToString(row.Cells("LateMinutes").Value), lateMinutes)
                        ' A late count is kept only for late rows. For example, a row marked
                        ' present with LateMinutes 15 is saved with 0, a late row with -5 is saved
                        ' with 0, and non-numeric text becomes 0 because TryParse fails.
                        If statusText <> "متأخر" Then lateMinutes = 0
                        If lateMinutes < 0 Then lateMinutes = 0

                        ' In fingerprint mode, non-late rows pass DBNull, so an update clears any
                        ' FirstPunchTime stored earlier for that day.
                        Dim firstPunchValue As Object = DBNull.Value
                        If fingerprintMode AndAlso statusText = "متأخر" Then
                            Dim firstPunchTimeOfDay As Date
                            If Not Date.TryParseExact(Convert.ToString(row.Cells("FirstPunchTime").Value).Trim(), "HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, firstPunchTimeOfDay) Then
                                ' Rows were already checked above. If this throw is reached, it
                                ' goes through the Catch below and rolls back every row written so
                                ' far.
                                Throw New InvalidOperationException("وقت حضور غير صالح")
                            End If
                            ' Only the time of day is taken from the parse. For example, 08:11:00
                            ' becomes the chosen attendance date at 08:11:00.
                            firstPunchValue = attendanceDate.Add(firstPunchTimeOfDay.TimeOfDay)
                        End If

                        Dim notesText As String = Convert.ToString(row.Cells("Notes").Value).Trim()

                        ' Upsert keyed on ContactID plus AttendanceDate, so saving the same day
                        ' again overwrites rows instead of duplicating them. Both paths mark
                        ' SourceName as Manual, and only the update path sets UpdatedAt. The
                        ' FirstPunchTime fragments appear in all three places only in fingerprint
                        ' mode, which must match the parameter added below.
                        Dim sqlText As String =
                            "IF EXISTS (SELECT 1 FROM StudentAttendance WHERE ContactID = @ContactID AND AttendanceDate = @AttendanceDate) BEGIN " &
                            "UPDATE StudentAttendance SET AttendanceStatus = @AttendanceStatus, LateMinutes = @LateMinutes, " &
                            If(fingerprintMode, "FirstPunchTime = @FirstPunchTime, ", "") &
                            "Notes = @Notes, SourceName = N'Manual', UpdatedAt = GETDATE() " &
                            "WHERE ContactID = @ContactID AND AttendanceDate = @AttendanceDate; END ELSE BEGIN " &
                            "INSERT INTO StudentAttendance (ContactID, AttendanceDate, AttendanceStatus, LateMinutes, " &
                            If(fingerprintMode, "FirstPunchTime, ", "") &
                            "Notes, SourceName) VALUES (@ContactID, @AttendanceDate, @AttendanceStatus, @LateMinutes, " &
                            If(fingerprintMode, "@FirstPunchTime, ", "") &
                            "@Notes, N'Manual'); END;"

                        Using cmd As New SqlCommand(sqlText, conn, tran)
                            cmd.Parameters.Add("@ContactID", SqlDbType.Int).Value = contactId
                            ' SqlDbType.Date stores only the date part, which matches the key used
                            ' in the EXISTS and WHERE checks.
                            cmd.Parameters.Add("@AttendanceDate", SqlDbType.Date).Value = attendanceDate
                            cmd.Parameters.Add("@AttendanceStatus", SqlDbType.NVarChar, 20).Value = statusText
                            cmd.Parameters.Add("@LateMinutes", SqlDbType.Int).Value = lateMinutes
                            If fingerprintMode Then
                                cmd.Parameters.Add("@FirstPunchTime", SqlDbType.DateTime).Value = firstPunchValue
                            End If
                            cmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 500).Value = notesText
                            cmd.ExecuteNonQuery()
                        End Using

                        ' Counts each executed row, whether it was updated or inserted.
                        savedCount += 1
                    Next

                    tran.Commit()

                Catch
                    ' Rollback sits in its own Try so that a failing rollback cannot replace the
                    ' original exception, which Throw re-raises unchanged.
                    Try
                        tran.Rollback()
                    Catch
                    End Try

                    Throw
                End Try
            End Using
        End Using

        ' Reached only after Commit succeeded.
        UpdateManualAttendanceSummary()
        OfferAttendanceNotificationsAfterSave(attendanceDate, savedCount)
    End Sub

    ''' <summary>
    ''' Recipients are read from the database rather than from the grid, so they contain only rows
    ''' that were committed and that pass the filters in LoadAttendanceNotificationRecipients. The
    ''' reading is done twice, once for each status.
    ''' </summary>
    Private Sub OfferAttendanceNotificationsAfterSave(ByVal attendanceDate As Date, ByVal savedCount As Integer)
        Dim lateRecipients = LoadAttendanceNotificationRecipients(attendanceDate, "متأخر")
        Dim absentRecipients = LoadAttendanceNotificationRecipients(attendanceDate, "غائب")

        ' In the wizard the save is confirmed without a question. The flow then either finishes
        ' the wizard when there is nothing to send, or opens the notification screen directly.
        If attendanceWizardActive Then
            AppMsg.Success("تم حفظ التحضير في السيرفر بنجاح" & vbCrLf &
                           "التاريخ: " & attendanceDate.ToString("yyyy/MM/dd") & vbCrLf &
                           "عدد الطلاب المحفوظين: " & savedCount.ToString())
            SetManualAttendanceDeferredSendVisible(False)
            If absentRecipients.Count = 0 AndAlso lateRecipients.Count = 0 Then
                ShowAttendanceWizardFinish(attendanceDate)
                Return
            End If

            ShowAttendanceUnifiedNotifications(attendanceDate, lateRecipients, absentRecipients)
            Return
        End If

        ' Outside the wizard, with nothing to send, only a success message is shown and the
        ' deferred-send button stays hidden.
        If lateRecipients.Count = 0 AndAlso absentRecipients.Count = 0 Then
            SetManualAttendanceDeferredSendVisible(False)
            AppMsg.Success("تم حفظ التحضير بنجاح" & vbCrLf &
                           "لهذا اليوم: " & attendanceDate.ToString("yyyy/MM/dd") & vbCrLf &
                           "عدد الطلاب المحفوظين: " & savedCount.ToString() & vbCrLf &
                           vbCrLf &
                           "لا توجد حالات غياب أو تأخر جاهزة للإرسال.")
            Return
        End If

        Dim confirmResult = ShowAttendanceSavedConfirmDialog(attendanceDate, savedCount)

        ' Answering No keeps the deferred-send button visible so notifications can still be sent
        ' later.
        If confirmResult = Windows.Forms.DialogResult.No Then
            SetManualAttendanceDeferredSendVisible(True)
            Return
        End If

        ' Any result other than Yes or No hides the button and stops here.
        If confirmResult <> Windows.Forms.DialogResult.Yes Then
            SetManualAttendanceDeferredSendVisible(False)
            Return
        End If

        SetManualAttendanceDeferredSendVisible(False)
        ShowAttendanceUnifiedNotifications(attendanceDate, lateRecipients, absentRecipients)
    End Sub

    ''' <summary>
    ''' Builds a borderless modal dialog with Yes and No buttons and returns whichever result closed
    ''' it.
    ''' </summary>
    Private Function ShowAttendanceSavedConfirmDialog(ByVal attendanceDate As Date,
                                                      ByVal savedCount As Integer) As Windows.Forms.DialogResult
        Using frm As New Form
            frm.Text = ""
            frm.StartPosition = FormStartPosition.CenterParent
            frm.AutoScaleMode = AutoScaleMode.None
            frm.ClientSize = New Size(420, 235)
            frm.FormBorderStyle = FormBorderStyle.None
            frm.MaximizeBox = False
            frm.MinimizeBox = False
            frm.ControlBox = False
            frm.ShowInTaskbar = False
            frm.BackColor = Color.White
            frm.RightToLeft = RightToLeft.No
            frm.RightToLeftLayout = False

            ' With no border or title bar, DrawManualAttendanceDialogBackground does the painting
            ' of the frame.
            AddHandler frm.Paint, AddressOf DrawManualAttendanceDialogBackground

            ' A 7-pixel strip along the right edge. Its anchors keep it full height and pinned to
            ' the right.
            Dim accentStrip As New Panel With {
                .BackColor = Color.FromArgb(8, 31, 78),
                .Bounds = New Rectangle(frm.ClientSize.Width - 7, 0, 7, frm.ClientSize.Height),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
            }

            Dim lblTitle As New Label With {
                .Text = "تأكيد",
                .Bounds = New Rectangle(20, 12, 373, 34),
                .Font = New Font("Cairo", 11.5F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(8, 31, 78),
                .BackColor = Color.Transparent,
                .RightToLeft = RightToLeft.No,
                .TextAlign = ContentAlignment.MiddleRight,
                .AutoSize = False,
                .UseMnemonic = False
            }

            Dim lblMessage As New Label With {
                .Text = "تم حفظ التحضير بنجاح" & vbCrLf &
                        "لهذا اليوم: " & attendanceDate.ToString("yyyy/MM/dd") & vbCrLf &
                        "عدد الطلاب المحفوظين: " & savedCount.ToString(),
                .Bounds = New Rectangle(20, 48, 373, 72),
                .Font = New Font("Cairo", 8.4F, FontStyle.Regular),
                .ForeColor = Color.FromArgb(90, 100, 115),
                .BackColor = Color.Transparent,
                .RightToLeft = RightToLeft.No,
                .TextAlign = ContentAlignment.MiddleRight,
                .AutoSize = False,
                .AutoEllipsis = False,
                .UseMnemonic = False
            }

            Dim lblQuestion As New Label With {
                .Text = "هل تريد الانتقال الآن إلى شاشة إرسال إشعارات الغياب والتأخر؟",
                .Bounds = New Rectangle(20, 123, 373, 50),
                .Font = New Font("Cairo", 8.5F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(55, 70, 95),
                .BackColor = Color.Transparent,
                .RightToLeft = RightToLeft.No,
                .TextAlign = ContentAlignment.MiddleRight,
                .AutoSize = False,
                .AutoEllipsis = False,
                .UseMnemonic = False
            }

            Dim btnYes = CreateManualAttendanceActionButton("نعم", Color.FromArgb(8, 31, 78), 112)
            btnYes.Height = 36
            btnYes.DialogResult = Windows.Forms.DialogResult.Yes

            Dim btnNo = CreateManualAttendanceActionButton("لا", Color.FromArgb(135, 135, 135), 112)
            btnNo.Height = 36
            btnNo.DialogResult = Windows.Forms.DialogResult.No

            ' Centres both buttons within the width left of the strip. For example, with two
            ' 112-pixel buttons the total is 112+12+112=236, so (413-236)\2=88. No sits at 88 and
            ' Yes at 88+112+12=212.
            Dim spacing = 12
            Dim totalButtonsWidth = btnNo.Width + spacing + btnYes.Width
            Dim frmContentWidth = frm.ClientSize.Width - 7
            Dim firstButtonLeft = (frmContentWidth - totalButtonsWidth) \ 2
            Dim buttonsTop = 184

            btnNo.Location = New Point(firstButtonLeft, buttonsTop)
            btnYes.Location = New Point(firstButtonLeft + btnNo.Width + spacing, buttonsTop)

            frm.Controls.Add(lblTitle)
            frm.Controls.Add(lblMessage)
            frm.Controls.Add(lblQuestion)
            frm.Controls.Add(btnNo)
            frm.Controls.Add(btnYes)
            frm.Controls.Add(accentStrip)
            ' Added last and brought to the front so that the strip draws above any overlapping
            ' control.
            accentStrip.BringToFront()

            ' Enter answers Yes and Esc answers No, so closing by keyboard never yields a third
            ' result.
            frm.AcceptButton = btnYes
            frm.CancelButton = btnNo

            ' The Using block disposes the dialog after ShowDialog returns its result.
            Return frm.ShowDialog(Me)
        End Using
    End Function

    ''' <summary>
    ''' Shows or hides the deferred-send button and widens or narrows footer column 0 to match.
    ''' </summary>
    Private Sub SetManualAttendanceDeferredSendVisible(ByVal showButton As Boolean)
        ' Does nothing if the button was never created or has been disposed.
        If btnManualAttendanceDeferredSend Is Nothing OrElse btnManualAttendanceDeferredSend.IsDisposed Then
            Return
        End If

        btnManualAttendanceDeferredSend.Visible = showButton

        ' The visibility change still applies when the footer layout is missing or has no column
        ' styles; only the resize is skipped.
        If tblManualAttendanceFooterLayout Is Nothing OrElse
           tblManualAttendanceFooterLayout.IsDisposed OrElse
           tblManualAttendanceFooterLayout.ColumnStyles.Count = 0 Then
            Return
        End If

        tblManualAttendanceFooterLayout.SuspendLayout()

        ' Column 0 becomes a fixed width: 720 when the button is shown, and otherwise 425 inside
        ' the wizard or 545 outside it.
        tblManualAttendanceFooterLayout.ColumnStyles(0).SizeType = SizeType.Absolute
        If showButton Then
            tblManualAttendanceFooterLayout.ColumnStyles(0).Width = 720
        Else
            tblManualAttendanceFooterLayout.ColumnStyles(0).Width = If(attendanceWizardActive, 425, 545)
        End If

        ' Resumes with a forced layout so that the new width takes effect at once.
        tblManualAttendanceFooterLayout.ResumeLayout(True)
        tblManualAttendanceFooterLayout.PerformLayout()
    End Sub

    ''' <summary>
    ''' Returns the students with the given status on the given date, ready for the unified message
    ''' control.
    ''' </summary>
    Private Function LoadAttendanceNotificationRecipients(ByVal attendanceDate As Date,
                                                          ByVal attendanceStatus As String) As List(Of UC_SendUnifiedMessage.AttendanceRecipient)
        Dim recipients As New List(Of UC_SendUnifiedMessage.AttendanceRecipient)
        ' A day whose mode is not NORMAL yields an empty list without any query.
        If ReadManualAttendanceDayMode(attendanceDate) <> "NORMAL" Then
            Return recipients
        End If

        ' The school name is read once per call and copied into every recipient.
        Dim schoolName As String = GetAttendanceNotificationSchoolName()

        Using conn As New SqlConnection(ConnectionString)
            conn.Open()

            ' Keeps only contacts that are active (NULL counts as active), synced (NULL counts as
            ' not synced) and that have a positive ServerStudentId. Results are ordered by grade,
            ' class and name.
            Dim sqlText As String =
            "SELECT ISNULL(C.ServerStudentId, 0) AS ServerStudentId, " &
            "ISNULL(C.FullName, N'') AS StudentName, " &
            "ISNULL(C.PhoneNumber, N'') AS MobileNumber, " &
            "ISNULL(C.NationalID, N'') AS NationalID, " &
            "ISNULL(C.GradeName, N'') AS GradeName, " &
            "ISNULL(C.ClassName, N'') AS ClassName, " &
            "A.FirstPunchTime, ISNULL(A.LateMinutes, 0) AS LateMinutes, " &
            "ISNULL(A.AttendanceStatus, N'') AS AttendanceStatus " &
            "FROM StudentAttendance A " &
            "INNER JOIN WhatsAppContacts C ON C.ContactID = A.ContactID " &
            "WHERE A.AttendanceDate = @AttendanceDate " &
            "AND A.AttendanceStatus = @AttendanceStatus " &
            "AND ISNULL(C.IsActive, 1) = 1 " &
            "AND ISNULL(C.IsSynced, 0) = 1 " &
            "AND ISNULL(C.ServerStudentId, 0) > 0 " &
            "ORDER BY C.GradeName, C.ClassName, C.FullName"

            Using cmd As New SqlCommand(sqlText, conn)
                ' Only the date part is passed, matching how the save stored AttendanceDate.
                cmd.Parameters.AddWithValue("@AttendanceDate", attendanceDate.Date)
                cmd.Parameters.AddWithValue("@AttendanceStatus", attendanceStatus)

                Using r = cmd.ExecuteReader()
                    While r.Read()
                        ' A NULL punch time stays Nothing, which is the case for absent rows and
                        ' for saves outside fingerprint mode.
                        Dim firstPunchTime As Date? = Nothing
                        If r("FirstPunchTime") IsNot DBNull.Value Then
                            firstPunchTime = Convert.ToDateTime(r("FirstPunchTime"))
                        End If

                        recipients.Add(New UC_SendUnifiedMessage.AttendanceRecipient With {
                            .ServerStudentId = Convert.ToInt32(r("ServerStudentId")),
                            .StudentName = r("StudentName").ToString(),
                            .MobileNumber = r("MobileNumber").ToString(),
                            .NationalID = r("NationalID").ToString(),
                            .GradeName = r("GradeName").ToString(),
                            .ClassName = r("ClassName").ToString(),
                            .AttendanceDate = attendanceDate.Date,
                            .AttendanceStatus = r("AttendanceStatus").ToString(),
                            .FirstPunchTime = firstPunchTime,
                            .LateMinutes = Convert.ToInt32(r("LateMinutes")),
                            .SchoolName = schoolName
                        })
                    End While
                End Using
            End Using
        End Using

        Return recipients
    End Function

    ''' <summary>
    ''' Reads the SchoolInfo row with the highest SchoolID and returns its trimmed name.
    ''' </summary>
    Private Function GetAttendanceNotificationSchoolName() As String
        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()

                Using cmd As New SqlCommand(
                    "SELECT TOP 1 ISNULL(SchoolName, N'') FROM SchoolInfo ORDER BY SchoolID DESC",
                    conn)

                    Dim value = cmd.ExecuteScalar()
                    ' A missing row, a NULL value or a name that is blank after trimming all fall
                    ' through to the default.
                    If value IsNot Nothing AndAlso value IsNot DBNull.Value AndAlso value.ToString().Trim() <> "" Then
                        Return value.ToString().Trim()
                    End If
                End Using
            End Using
        Catch
        End Try

        ' This default is returned after any connection or query error too, because the empty
        ' Catch swallows it.
        Return "المدرسة"
    End Function

    ''' <summary>
    ''' Builds wizard step 4, where the user chooses whether late or absent notifications go first.
    ''' </summary>
    Private Sub ShowAttendanceSendOrderWizard(ByVal attendanceDate As Date,
                                             ByVal lateRecipients As List(Of UC_SendUnifiedMessage.AttendanceRecipient),
                                             ByVal absentRecipients As List(Of UC_SendUnifiedMessage.AttendanceRecipient))
        ' Shared wizard fields that other wizard screens read.
        attendanceWizardActive = True
        attendanceWizardDate = attendanceDate.Date
        attendanceWizardStep = 4

        ' Null lists are replaced with empty ones so the counts, Enabled checks and click handlers
        ' below always have a list.
        Dim lateList = If(lateRecipients, New List(Of UC_SendUnifiedMessage.AttendanceRecipient))
        Dim absentList = If(absentRecipients, New List(Of UC_SendUnifiedMessage.AttendanceRecipient))

        Dim page = CreatePageContainer("معالج الحضور اليومي",
                                       "الخطوة 4 من 5: اختر ترتيب إرسال إشعارات التأخر والغياب")

        ' ✅ نوقف الترسيم مؤقتًا أثناء إعادة تركيب الصفحة حتى لا يظهر ارتداد مرئي عند تحميل الزر
        page.SuspendLayout()
        page.BackColor = Color.FromArgb(247, 249, 252)
        page.AutoScroll = False

        ' Three rows: a 78-pixel header, a 54-pixel steps bar, and the remaining height for the
        ' canvas.
        Dim layout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .BackColor = Color.FromArgb(247, 249, 252),
            .RightToLeft = RightToLeft.No,
            .ColumnCount = 1,
            .RowCount = 3
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 78))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 54))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' Moves the page's own header into row 0 of the new layout. If no header is found, row 0
        ' stays empty.
        Dim pageHeader = page.Controls("pnlPageHeader")
        If pageHeader IsNot Nothing Then
            page.Controls.Remove(pageHeader)
            pageHeader.Dock = DockStyle.Fill
            pageHeader.Margin = New Padding(0)
            pageHeader.Padding = New Padding(25, 8, 25, 4)
            layout.Controls.Add(pageHeader, 0, 0)
        End If

        ' Step 4 is passed to the steps bar.
        Dim stepsBar As TableLayoutPanel = CreateAttendanceWizardStepsBar(4)
        stepsBar.Dock = DockStyle.Fill
        stepsBar.Margin = New Padding(14, 4, 14, 4)
        layout.Controls.Add(stepsBar, 0, 1)

        Dim canvasHost As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(20, 12, 20, 20),
            .Padding = New Padding(0),
            .BackColor = Color.Transparent
        }

        ' The canvas has a fixed size and is positioned by hand instead of docking.
        Dim wizCanvas As New AttendanceSurfacePanel With {
            .Width = 700,
            .Height = 310,
            .BackColor = Color.White,
            .BorderColor = Color.FromArgb(8, 31, 78),
            .BorderWidth = 0.9F,
            .CornerRadius = 16,
            .Anchor = AnchorStyles.None
        }

        ' Centres the canvas horizontally and clamps its left edge at 0. For example, a 900-pixel
        ' host gives Left=100, while a 600-pixel host gives 0 and the right side is clipped.
        Dim recenterWizCanvas As System.Action = Sub()
                                                     wizCanvas.Left = Math.Max(0, (canvasHost.ClientSize.Width - wizCanvas.Width) \ 2)
                                                     wizCanvas.Top = 0
                                                 End Sub

        ' Recentres whenever the host is resized.
        AddHandler canvasHost.Resize, Sub()
                                          recenterWizCanvas()
                                      End Sub

        Dim lblTitle As New Label With {
            .Text = "أي إشعار تريد إرساله أولًا؟",
            .Left = 30,
            .Top = 28,
            .Width = 640,
            .Height = 42,
            .Font = New Font("Cairo", 14.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(8, 31, 78),
            .TextAlign = ContentAlignment.MiddleCenter
        }

        Dim lblInfo As New Label With {
            .Text = "يمكن إرسال التأخر قبل الغياب أو العكس." & vbCrLf &
                    "بعد نجاح الإرسال الأول سينتقل المعالج تلقائيًا إلى النوع الآخر.",
            .Left = 45,
            .Top = 80,
            .Width = 610,
            .Height = 60,
            .Font = New Font("Cairo", 8.8F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(90, 100, 115),
            .TextAlign = ContentAlignment.MiddleCenter
        }

        Dim btnLateFirst As Button = CreateManualAttendanceActionButton(
            "إرسال التأخر أولًا  (" & lateList.Count.ToString() & ")",
            Color.FromArgb(245, 124, 0),
            230)
        btnLateFirst.Left = 370
        btnLateFirst.Top = 166
        btnLateFirst.Height = 46
        ' Each order button is disabled when its list is empty, so a click always comes with at
        ' least one recipient of that button's type.
        btnLateFirst.Enabled = lateList.Count > 0

        Dim btnAbsentFirst As Button = CreateManualAttendanceActionButton(
            "إرسال الغياب أولًا  (" & absentList.Count.ToString() & ")",
            Color.FromArgb(210, 65, 65),
            230)
        btnAbsentFirst.Left = 100
        btnAbsentFirst.Top = 166
        btnAbsentFirst.Height = 46
        btnAbsentFirst.Enabled = absentList.Count > 0

        Dim btnBack As Button = CreateManualAttendanceActionButton(
            "رجوع للمراجعة",
            Color.FromArgb(118, 128, 143),
            170)
        btnBack.Left = 265
        btnBack.Top = 238
        btnBack.Height = 38

        ' Both order handlers set step 5 before opening the single-notification screen. The last
        ' argument is True only when the other list also has recipients.
        AddHandler btnLateFirst.Click, Sub()
                                           attendanceWizardStep = 5
                                           If absentList.Count > 0 Then
                                               ShowAttendanceWizardSingleNotification("ABSENT", attendanceDate, absentList, True)
                                           Else
                                               ShowAttendanceWizardSingleNotification("LATE", attendanceDate, lateList, False)
                                           End If
                                       End Sub

        AddHandler btnAbsentFirst.Click, Sub()
                                             attendanceWizardStep = 5
                                             If lateList.Count > 0 Then
                                                 ShowAttendanceWizardSingleNotification("LATE", attendanceDate, lateList, True)
                                             Else
                                                 ShowAttendanceWizardSingleNotification("ABSENT", attendanceDate, absentList, False)
                                             End If
                                         End Sub

        ' Going back leaves step 4 and returns to the review screen for the same date.
        AddHandler btnBack.Click, Sub()
                                      ShowAttendanceWizardReview(attendanceDate)
                                  End Sub

        wizCanvas.Controls.Add(lblTitle)
        wizCanvas.Controls.Add(lblInfo)
        wizCanvas.Controls.Add(btnLateFirst)
        wizCanvas.Controls.Add(btnAbsentFirst)
        wizCanvas.Controls.Add(btnBack)

        canvasHost.Controls.Add(wizCanvas)
        layout.Controls.Add(canvasHost, 0, 2)
        page.Controls.Add(layout)
        ' Keeps the new layout above anything else already in the page.
        layout.BringToFront()
        page.ResumeLayout(True)
        page.PerformLayout()
        ' Called once more after layout resumes, because the host's final width is known only then
        ' and a Resize event may not follow.
        recenterWizCanvas()
    End Sub
#End Region

End Class
