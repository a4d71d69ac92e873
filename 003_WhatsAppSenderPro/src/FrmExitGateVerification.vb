' Runs a security-gate screen that looks up a scanned permit code in SQL Server, checks it, and
' records the student's exit. The constructor builds the whole layout in code. Pressing Enter in
' the code box, or F5, calls VerifyPermit, which fills the details panel and then either arms the
' confirm button through the three _current fields or shows a rejection. btnConfirmExit_Click
' checks the same rules again inside a serializable UPDATE, so a permit is marked exited only
' once, and each outcome is added to a gate log table through WriteGateLog. A reset timer returns
' the screen to the waiting state a few seconds after a confirmation attempt, and SetWaitingState
' clears all shared state.
Imports System.Data.SqlClient

Public Class FrmExitGateVerification

    ''' <summary>
    ''' Created in Load and ticks once a second to refresh the header clock. FormClosed stops and
    ''' disposes it.
    ''' </summary>
    Private clockTimer As Timer
    ''' <summary>
    ''' StartResetTimer creates a new instance each time and StopResetTimer disposes it, so at most
    ''' one reset is pending. It is Nothing when no reset is pending.
    ''' </summary>
    Private resetTimer As Timer

    ''' <summary>
    ''' Values stored in PermitStatus. The lookup query substitutes Issued for a null status,
    ''' confirmation writes Exited, and Cancelled blocks both verification and the update.
    ''' </summary>
    Private Const STATUS_ISSUED As String = "Issued"
    Private Const STATUS_EXITED As String = "Exited"
    Private Const STATUS_CANCELLED As String = "Cancelled"

    ''' <summary>
    ''' The permit that confirmation acts on. Only a fully successful VerifyPermit sets it. Zero
    ''' means no permit, and btnConfirmExit_Click refuses that.
    ''' </summary>
    Private _currentPermitId As Integer = 0
    Private _currentPermitNumber As String = ""
    ''' <summary>
    ''' Gates confirmation together with _currentPermitId &gt; 0. It is cleared by
    ''' ShowInvalidResult, ShowUsedResult, SetWaitingState and a successful confirmation.
    ''' </summary>
    Private _isPermitValidForConfirmation As Boolean = False

    ''' <summary>
    ''' KeyPreview lets the form's KeyDown handler see F5 and Escape even while the text box has
    ''' focus.
    ''' </summary>
    Public Sub New()
        Text = "DRAVOVO - التحقق من أذونات الخروج"
        StartPosition = FormStartPosition.CenterScreen
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(1100, 700)
        BackColor = Color.FromArgb(248, 252, 255)
        Font = New Font("Cairo", 9, FontStyle.Regular)
        RightToLeft = RightToLeft.Yes
        RightToLeftLayout = True
        KeyPreview = True

        ' Must run before the handlers are attached, because Load, KeyDown and SetWaitingState all
        ' use controls that BuildScreen creates.
        BuildScreen()

        AddHandler Load, AddressOf FrmExitGateVerification_Load
        AddHandler KeyDown, AddressOf FrmExitGateVerification_KeyDown
        AddHandler FormClosed, AddressOf FrmExitGateVerification_FormClosed
    End Sub

    ''' <summary>
    ''' Stacks five rows: a fixed header, scan area, result banner, a stretching details area and
    ''' fixed action buttons. It ends with SetWaitingState, which needs every label and button to
    ''' exist already.
    ''' </summary>
    Private Sub BuildScreen()
        rootLayout = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(18),
            .BackColor = Color.FromArgb(248, 252, 255),
            .ColumnCount = 1,
            .RowCount = 5
        }
        rootLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 76))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 92))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 96))
        ' Only the details row is percent-sized, so it takes all extra height when the window is
        ' maximized.
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 66))

        pnlHeader = BuildHeader()
        pnlScan = BuildScanPanel()
        pnlResult = BuildResultPanel()
        pnlDetails = BuildDetailsPanel()
        ' BuildActionsPanel reads rootLayout.BackColor, so rootLayout must be assigned before this
        ' call.
        pnlActions = BuildActionsPanel()

        rootLayout.Controls.Add(pnlHeader, 0, 0)
        rootLayout.Controls.Add(pnlScan, 0, 1)
        rootLayout.Controls.Add(pnlResult, 0, 2)
        rootLayout.Controls.Add(pnlDetails, 0, 3)
        rootLayout.Controls.Add(pnlActions, 0, 4)

        Controls.Add(rootLayout)
        SetWaitingState()
    End Sub

    Private Function BuildHeader() As Panel
        Dim headerPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 0, 5),
            .Padding = New Padding(22, 8, 22, 8),
            .BackColor = Color.FromArgb(30, 136, 229)
        }

        ' Turning RightToLeft off here fixes the column order despite the form's right-to-left
        ' setting. The clock stays in column 0 on the left and the device label on the right.
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .RightToLeft = RightToLeft.No
        }

        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 210))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 72))

        Dim lblDeviceInfo As New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "الجهاز: بوابة الأمن",
            .Font = New Font("Cairo", 9, FontStyle.Regular),
            .ForeColor = Color.FromArgb(220, 232, 245),
            .TextAlign = ContentAlignment.MiddleLeft
        }

        lblTitle = New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "التحقق من أذونات الخروج - بوابة الأمن",
            .Font = New Font("Cairo", 16, FontStyle.Bold),
            .ForeColor = Color.White,
            .TextAlign = ContentAlignment.MiddleRight
        }

        lblClock = New Label() With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Cairo", 10, FontStyle.Bold),
            .ForeColor = Color.FromArgb(220, 232, 245),
            .TextAlign = ContentAlignment.MiddleLeft
        }

        layout.Controls.Add(lblClock, 0, 0)
        layout.Controls.Add(lblTitle, 1, 0)
        layout.Controls.Add(lblDeviceInfo, 2, 0)

        headerPanel.Controls.Add(layout)
        Return headerPanel
    End Function

    Private Function BuildScanPanel() As Panel
        Dim scanPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(70, 0, 70, 6),
            .Padding = New Padding(18, 10, 18, 10),
            .BackColor = Color.White
        }

        ' Draws a 2-pixel border inset by one pixel. Subtracting 3 from the width and height keeps
        ' the right and bottom strokes of the 2-pixel pen inside the client area.
        AddHandler scanPanel.Paint, Sub(s, ev)
                                        Using borderPen As New Pen(Color.FromArgb(0, 167, 111), 2)
                                            ev.Graphics.DrawRectangle(borderPen, 1, 1, scanPanel.ClientSize.Width - 3, scanPanel.ClientSize.Height - 3)
                                        End Using
                                    End Sub

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .RightToLeft = RightToLeft.No
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 250))

        ' The outer panel's 2-pixel padding shows its grey back colour around the inner panel,
        ' which gives the borderless text box a visible frame.
        Dim inputBorder As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 1, 18, 7),
            .Padding = New Padding(2),
            .BackColor = Color.FromArgb(218, 228, 240)
        }

        Dim inputInner As New Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(12, 9, 12, 5),
            .BackColor = Color.FromArgb(252, 253, 255)
        }

        ' Upper casing changes typed or scanned characters to uppercase as they enter the box, so
        ' the lookup receives uppercase text.
        txtPermitCode = New TextBox() With {
            .Dock = DockStyle.Fill,
            .BorderStyle = BorderStyle.None,
            .Font = New Font("Cairo", 14, FontStyle.Bold),
            .TextAlign = HorizontalAlignment.Center,
            .RightToLeft = RightToLeft.No,
            .BackColor = Color.FromArgb(252, 253, 255),
            .ForeColor = Color.FromArgb(30, 136, 229),
            .CharacterCasing = CharacterCasing.Upper
        }
        ' Enter is treated as the end of a scanned code.
        AddHandler txtPermitCode.KeyDown, AddressOf txtPermitCode_KeyDown
        inputInner.Controls.Add(txtPermitCode)
        inputBorder.Controls.Add(inputInner)

        Dim statusPanel As New Panel() With {.Dock = DockStyle.Fill, .BackColor = Color.White}
        lblScanTitle = New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "في انتظار مسح رمز الإذن (QR)",
            .Font = New Font("Cairo", 10.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(30, 136, 229),
            .TextAlign = ContentAlignment.MiddleRight,
            .Padding = New Padding(0, 0, 0, 10)
        }
        statusPanel.Controls.Add(lblScanTitle)

        layout.Controls.Add(inputBorder, 0, 0)
        layout.Controls.Add(statusPanel, 1, 0)

        scanPanel.Controls.Add(layout)
        Return scanPanel
    End Function

    Private Function BuildResultPanel() As Panel
        Dim resultPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(70, 0, 70, 10),
            .Padding = New Padding(18, 8, 18, 8),
            .BackColor = Color.FromArgb(0, 172, 193)
        }

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 58))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 42))

        lblResultTitle = New Label() With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Cairo", 18, FontStyle.Bold),
            .ForeColor = Color.White,
            .TextAlign = ContentAlignment.BottomCenter
        }

        lblResultMessage = New Label() With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Cairo", 9, FontStyle.Regular),
            .ForeColor = Color.White,
            .TextAlign = ContentAlignment.TopCenter
        }

        layout.Controls.Add(lblResultTitle, 0, 0)
        layout.Controls.Add(lblResultMessage, 0, 1)

        resultPanel.Controls.Add(layout)
        Return resultPanel
    End Function

    Private Function BuildDetailsPanel() As Panel
        Dim detailsPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(70, 0, 70, 10),
            .Padding = New Padding(16),
            .BackColor = Color.White
        }

        AddHandler detailsPanel.Paint, Sub(s, ev)
                                           Using borderPen As New Pen(Color.FromArgb(205, 217, 232), 1)
                                               ' With a 1-pixel pen, subtracting 1 puts the right
                                               ' and bottom edges on the last visible pixel.
                                               ev.Graphics.DrawRectangle(borderPen, 0, 0, detailsPanel.ClientSize.Width - 1, detailsPanel.ClientSize.Height - 1)
                                           End Using
                                       End Sub

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .RightToLeft = RightToLeft.No
        }
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 62))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        lblStudentName = New Label() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 0, 12),
            .Text = "في انتظار مسح الإذن...",
            .Font = New Font("Cairo", 16, FontStyle.Bold),
            .ForeColor = Color.FromArgb(30, 136, 229),
            .BackColor = Color.FromArgb(239, 250, 252),
            .TextAlign = ContentAlignment.MiddleCenter
        }

        ' FixedSize stops the 4x4 grid from growing, so every AddProfessionalDetailPair call must
        ' stay within rows 0-3 starting at column 0.
        Dim infoLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 4,
            .RightToLeft = RightToLeft.No,
            .GrowStyle = TableLayoutPanelGrowStyle.FixedSize
        }

        infoLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        infoLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        infoLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        infoLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))

        For rowIndex As Integer = 0 To 3
            infoLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 25))
        Next

        ' Each call fills one row as value, caption, value, caption. The ByRef arguments assign
        ' the form's fields; in row 0 these are lblGradeClass and lblGuardianName.
        AddProfessionalDetailPair(infoLayout, 0, 0, "الصف والفصل", lblGradeClass, "اسم المستلم", lblGuardianName)
        AddProfessionalDetailPair(infoLayout, 1, 0, "صلة القرابة", lblGuardianRelation, "جوال المستلم", lblGuardianMobile)
        AddProfessionalDetailPair(infoLayout, 2, 0, "سبب الخروج", lblReason, "رقم الإذن", lblPermitNumber)
        AddProfessionalDetailPair(infoLayout, 3, 0, "وقت إصدار الإذن", lblPermitTime, "حالة الخروج", lblExitStatus)

        layout.Controls.Add(lblStudentName, 0, 0)
        layout.Controls.Add(infoLayout, 0, 1)
        detailsPanel.Controls.Add(layout)
        Return detailsPanel
    End Function

    Private Function BuildActionsPanel() As Panel
        Dim actionsPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(70, 0, 70, 0),
            .Padding = New Padding(0, 6, 0, 0),
            .BackColor = rootLayout.BackColor
        }

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 5,
            .RowCount = 1,
            .RightToLeft = RightToLeft.No
        }
        ' The two 50% side columns stay empty and centre the three fixed-width buttons between
        ' them.
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 118))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 300))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 118))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))

        btnClose = CreateButton("إغلاق", Color.FromArgb(30, 136, 229))
        btnConfirmExit = CreateButton("تأكيد خروج الطالب", Color.FromArgb(0, 167, 111))
        btnConfirmExit.Font = New Font("Cairo", 11, FontStyle.Bold)
        btnClear = CreateButton("مسح الشاشة", Color.FromArgb(0, 172, 193))

        ' Clear goes straight to SetWaitingState, which also cancels any pending reset timer.
        AddHandler btnClose.Click, Sub(s, ev) Close()
        AddHandler btnClear.Click, Sub(s, ev) SetWaitingState()
        AddHandler btnConfirmExit.Click, AddressOf btnConfirmExit_Click

        layout.Controls.Add(btnClose, 1, 0)
        layout.Controls.Add(btnConfirmExit, 2, 0)
        layout.Controls.Add(btnClear, 3, 0)

        actionsPanel.Controls.Add(layout)
        Return actionsPanel
    End Function

    ''' <summary>
    ''' The ByRef parameters let one call create both value labels and store them back into the
    ''' caller's fields. Because the grid's RightToLeft is off, each value sits to the left of its
    ''' caption.
    ''' </summary>
    Private Sub AddProfessionalDetailPair(layout As TableLayoutPanel, rowIndex As Integer, startColumn As Integer, firstCaption As String, ByRef firstValue As Label, secondCaption As String, ByRef secondValue As Label)
        firstValue = CreateProfessionalValueLabel("-")
        secondValue = CreateProfessionalValueLabel("-")

        Dim firstCaptionLabel As Label = CreateProfessionalCaptionLabel(firstCaption)
        Dim secondCaptionLabel As Label = CreateProfessionalCaptionLabel(secondCaption)

        layout.Controls.Add(firstValue, startColumn, rowIndex)
        layout.Controls.Add(firstCaptionLabel, startColumn + 1, rowIndex)
        layout.Controls.Add(secondValue, startColumn + 2, rowIndex)
        layout.Controls.Add(secondCaptionLabel, startColumn + 3, rowIndex)
    End Sub

    Private Function CreateProfessionalCaptionLabel(captionText As String) As Label
        Return New Label() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(5),
            .Text = captionText,
            .Font = New Font("Cairo", 8.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(30, 136, 229),
            .BackColor = Color.FromArgb(226, 246, 250),
            .TextAlign = ContentAlignment.MiddleRight,
            .BorderStyle = BorderStyle.None,
            .Padding = New Padding(8, 0, 8, 0),
            .AutoEllipsis = True
        }
    End Function

    Private Function CreateProfessionalValueLabel(valueText As String) As Label
        Return New Label() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(5),
            .Text = valueText,
            .Font = New Font("Cairo", 9.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(36, 66, 84),
            .BackColor = Color.FromArgb(252, 253, 255),
            .TextAlign = ContentAlignment.MiddleCenter,
            .BorderStyle = BorderStyle.FixedSingle,
            .AutoEllipsis = True
        }
    End Function

    ''' <summary>
    ''' Puts a bordered value label in column 0 and its caption in column 1 of the given row, and
    ''' returns the value label so the caller can update its text later.
    ''' </summary>
    Private Function AddDetailRow(layout As TableLayoutPanel, rowIndex As Integer, captionText As String, valueText As String) As Label
        Dim valueLabel As Label = CreateValueLabel(valueText, 8.5F, FontStyle.Bold, Color.FromArgb(36, 66, 84))
        valueLabel.BorderStyle = BorderStyle.FixedSingle

        Dim captionLabel As New Label() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(3, 2, 3, 2),
            .Text = captionText,
            .Font = New Font("Cairo", 7.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(30, 136, 229),
            .TextAlign = ContentAlignment.MiddleRight,
            .BackColor = Color.FromArgb(230, 247, 250),
            .BorderStyle = BorderStyle.FixedSingle
        }

        layout.Controls.Add(valueLabel, 0, rowIndex)
        layout.Controls.Add(captionLabel, 1, rowIndex)
        Return valueLabel
    End Function

    Private Function CreateValueLabel(textValue As String, fontSize As Single, fontStyleValue As FontStyle, foreColorValue As Color) As Label
        Return New Label() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(3, 2, 3, 2),
            .Text = textValue,
            .Font = New Font("Cairo", fontSize, fontStyleValue),
            .ForeColor = foreColorValue,
            .TextAlign = ContentAlignment.MiddleCenter,
            .BackColor = Color.White
        }
    End Function

    ''' <summary>
    ''' Builds a borderless flat button whose hover and pressed colours are 8% lighter and 8% darker
    ''' than its base colour.
    ''' </summary>
    Private Function CreateButton(textValue As String, backColorValue As Color) As Button
        Dim newButton As New Button() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(5, 2, 5, 2),
            .Text = textValue,
            .Font = New Font("Cairo", 9, FontStyle.Bold),
            .BackColor = backColorValue,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand,
            .UseCompatibleTextRendering = True
        }
        newButton.FlatAppearance.BorderSize = 0
        newButton.FlatAppearance.MouseOverBackColor = ControlPaint.Light(backColorValue, 0.08F)
        newButton.FlatAppearance.MouseDownBackColor = ControlPaint.Dark(backColorValue, 0.08F)
        Return newButton
    End Function

    ''' <summary>
    ''' The clock starts here rather than in the constructor. The direct UpdateClock call shows the
    ''' time at once instead of after the first one-second tick.
    ''' </summary>
    Private Sub FrmExitGateVerification_Load(sender As Object, e As EventArgs)
        clockTimer = New Timer() With {.Interval = 1000}
        AddHandler clockTimer.Tick, AddressOf clockTimer_Tick
        clockTimer.Start()
        UpdateClock()
        txtPermitCode.Focus()
    End Sub

    Private Sub clockTimer_Tick(sender As Object, e As EventArgs)
        UpdateClock()
    End Sub

    Private Sub UpdateClock()
        If lblClock IsNot Nothing Then
            ' The hh and tt format gives a 12-hour clock with a designator. For example, 14:05:09
            ' shows as 02:05:09 plus the current culture's PM text.
            lblClock.Text = DateTime.Now.ToString("yyyy/MM/dd   hh:mm:ss tt")
        End If
    End Sub

    ''' <summary>
    ''' Keys other than Enter pass through to the text box. Enter is suppressed, so it neither beeps
    ''' nor reaches the box, and it starts verification instead.
    ''' </summary>
    Private Sub txtPermitCode_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then
            Return
        End If

        e.Handled = True
        e.SuppressKeyPress = True
        VerifyPermit(txtPermitCode.Text.Trim())
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order: empty input, not found, wrong permit type, not today's date,
    ''' cancelled, already used. The first failure shows a result, logs Rejected and returns. Only a
    ''' permit that passes every check sets the _current fields and enables confirmation.
    ''' </summary>
    Private Sub VerifyPermit(permitNumber As String)
        ' A new scan cancels any pending auto-reset so the reset cannot wipe the fresh result.
        StopResetTimer()

        ' This early return comes before the state is cleared below. ShowInvalidResult still
        ' clears the flag and disables the button, so confirmation stays blocked.
        If String.IsNullOrWhiteSpace(permitNumber) Then
            ShowInvalidResult("لم يتم قراءة رقم الإذن", "أعد مسح رمز QR مرة أخرى.")
            WriteGateLog(0, "", "", "Rejected", "لم يتم قراءة رقم الإذن", False)
            Return
        End If

        ' Clears the previous permit before querying, so any failure below leaves confirmation
        ' disabled.
        _currentPermitId = 0
        _currentPermitNumber = ""
        _isPermitValidForConfirmation = False
        btnConfirmExit.Enabled = False

        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()
                ' The LEFT JOIN still finds a permit that has no matching contact, and its student
                ' fields come back empty. Both sides are trimmed before comparing. TOP 1 with
                ' PermitID DESC picks the newest row when several share a number. The ISNULL
                ' defaults mean only ContactID, the dates and ExitConfirmedAt can come back as
                ' DBNull.
                Dim sql As String =
                    "SELECT TOP 1 P.PermitID, P.ContactID, ISNULL(P.PermitNumber,N'') AS PermitNumber, ISNULL(C.FullName,N'') AS StudentName, ISNULL(C.GradeName,N'') AS GradeName, ISNULL(C.ClassName,N'') AS ClassName, ISNULL(P.PermitType,N'') AS PermitType, P.PermitDate, P.PermitTime, ISNULL(P.GuardianName,N'') AS GuardianName, ISNULL(P.GuardianRelation,N'') AS GuardianRelation, ISNULL(P.GuardianMobile,N'') AS GuardianMobile, ISNULL(P.Reason,N'') AS Reason, ISNULL(P.PermitStatus,N'Issued') AS PermitStatus, ISNULL(P.ExitConfirmed,0) AS ExitConfirmed, P.ExitConfirmedAt, ISNULL(P.ExitConfirmedBy,N'') AS ExitConfirmedBy, ISNULL(P.ExitGateDevice,N'') AS ExitGateDevice FROM dbo.StudentPermits P LEFT JOIN dbo.WhatsAppContacts C ON C.ContactID=P.ContactID WHERE LTRIM(RTRIM(P.PermitNumber))=LTRIM(RTRIM(@PermitNumber)) ORDER BY P.PermitID DESC"
                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.Add("@PermitNumber", SqlDbType.NVarChar, 100).Value = permitNumber
                    Using rd As SqlDataReader = cmd.ExecuteReader()
                        If Not rd.Read() Then
                            ShowInvalidResult("إذن غير موجود", "رقم الإذن غير مسجل في النظام.")
                            WriteGateLog(0, permitNumber, "", "Rejected", "إذن غير موجود", False)
                            Return
                        End If

                        Dim permitId As Integer = Convert.ToInt32(rd("PermitID"))
                        Dim contactId As Integer = Convert.ToInt32(rd("ContactID"))
                        Dim permitNo As String = Convert.ToString(rd("PermitNumber"))
                        Dim studentName As String = Convert.ToString(rd("StudentName"))
                        Dim gradeName As String = Convert.ToString(rd("GradeName"))
                        Dim className As String = Convert.ToString(rd("ClassName"))
                        Dim permitType As String = Convert.ToString(rd("PermitType"))
                        Dim permitDate As DateTime = Convert.ToDateTime(rd("PermitDate"))
                        Dim permitTime As DateTime = Convert.ToDateTime(rd("PermitTime"))
                        Dim guardianName As String = Convert.ToString(rd("GuardianName"))
                        Dim guardianRelation As String = Convert.ToString(rd("GuardianRelation"))
                        Dim guardianMobile As String = Convert.ToString(rd("GuardianMobile"))
                        Dim reason As String = Convert.ToString(rd("Reason"))
                        Dim permitStatus As String = Convert.ToString(rd("PermitStatus"))
                        ' A null ExitConfirmed reads as 0, which converts to False.
                        Dim previousExitConfirmed As Boolean = Convert.ToBoolean(rd("ExitConfirmed"))
                        Dim previousExitAt As DateTime? = Nothing

                        ' ExitConfirmedAt stays Nothing when the column is null, and the
                        ' used-permit message then leaves out the time.
                        If rd("ExitConfirmedAt") IsNot DBNull.Value Then
                            previousExitAt = Convert.ToDateTime(rd("ExitConfirmedAt"))
                        End If

                        Dim previousExitBy As String = Convert.ToString(rd("ExitConfirmedBy"))
                        Dim previousExitDevice As String = Convert.ToString(rd("ExitGateDevice"))

                        ' Details are shown before the rule checks, so the guard can see whose
                        ' permit it is even when it is rejected.
                        DisplayPermitDetails(studentName, gradeName, className, guardianName, guardianRelation, guardianMobile, reason, permitNo, permitTime)

                        ' Uses an exact ordinal match against the Arabic exit-type literal. The
                        ' UPDATE in btnConfirmExit_Click filters on the same literal.
                        If Not String.Equals(permitType, "خروج", StringComparison.Ordinal) Then
                            ShowInvalidResult("هذا ليس إذن خروج", "الإذن المقروء من نوع: " & If(String.IsNullOrWhiteSpace(permitType), "غير محدد", permitType))
                            lblExitStatus.Text = "مرفوض - ليس إذن خروج"
                            WriteGateLog(permitId, permitNo, studentName, "Rejected", "ليس إذن خروج", False, contactId)
                            Return
                        End If

                        ' Compares against the local machine's date. The confirmation UPDATE
                        ' compares against the server's date instead, so both clocks affect
                        ' whether a permit passes.
                        If permitDate.Date <> Date.Today Then
                            ShowInvalidResult("الإذن ليس لليوم", "تاريخ الإذن: " & permitDate.ToString("yyyy/MM/dd"))
                            lblExitStatus.Text = "مرفوض - إذن قديم"
                            WriteGateLog(permitId, permitNo, studentName, "Rejected", "الإذن ليس لليوم", False, contactId)
                            Return
                        End If

                        ' The match ignores case, so "cancelled" or "CANCELLED" also blocks the
                        ' exit.
                        If String.Equals(permitStatus, STATUS_CANCELLED, StringComparison.OrdinalIgnoreCase) Then
                            ShowInvalidResult("الإذن ملغي", "لا يسمح بخروج الطالب بهذا الإذن.")
                            lblExitStatus.Text = "ملغي"
                            WriteGateLog(permitId, permitNo, studentName, "Rejected", "الإذن ملغي", False, contactId)
                            Return
                        End If

                        ' Either the confirmed flag or the Exited status counts as already used.
                        ' This shows the orange used result rather than the red invalid one. The
                        ' message gains the time, user and device only when each is present; with
                        ' a time and user but no device, it ends after the user.
                        If previousExitConfirmed OrElse String.Equals(permitStatus, STATUS_EXITED, StringComparison.OrdinalIgnoreCase) Then
                            Dim usedMessage As String = "تم استخدام هذا الإذن سابقاً"
                            If previousExitAt.HasValue Then
                                usedMessage &= " في " & previousExitAt.Value.ToString("yyyy/MM/dd hh:mm tt")
                            End If
                            If Not String.IsNullOrWhiteSpace(previousExitBy) Then
                                usedMessage &= " بواسطة " & previousExitBy
                            End If
                            If Not String.IsNullOrWhiteSpace(previousExitDevice) Then
                                usedMessage &= " - الجهاز: " & previousExitDevice
                            End If

                            ShowUsedResult("تم تأكيد الخروج سابقاً", usedMessage)
                            lblExitStatus.Text = "تم الخروج مسبقاً"
                            WriteGateLog(permitId, permitNo, studentName, "Rejected", "تم استخدام الإذن سابقاً", False, contactId)
                            Return
                        End If

                        ' The only place that arms confirmation.
                        _currentPermitId = permitId
                        _currentPermitNumber = permitNo
                        _isPermitValidForConfirmation = True

                        lblExitStatus.Text = "صالح للخروج - لم يستخدم"
                        ShowValidResult("إذن خروج صالح", "تحقق من هوية المستلم ثم اضغط تأكيد خروج الطالب.")
                        ' Logs Scanned with IsConfirmed False. Confirmation writes its own
                        ' separate log row later.
                        WriteGateLog(permitId, permitNo, studentName, "Scanned", "تم التحقق والإذن صالح للخروج", False, contactId)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Any database or conversion error is shown and logged. No contactId is passed, so
            ' ContactID is logged as NULL.
            ShowInvalidResult("تعذر التحقق من الإذن", ex.Message)
            WriteGateLog(0, permitNumber, "", "Rejected", "خطأ أثناء التحقق: " & ex.Message, False)
        Finally
            ' The Finally block also runs after the early Returns inside the Using blocks.
            ' Selecting the text means the next scan replaces the old code instead of being
            ' appended to it.
            txtPermitCode.SelectAll()
            txtPermitCode.Focus()
        End Try
    End Sub

    ''' <summary>
    ''' Missing values get the fallbacks from SafeText. permitTime is formatted directly, including
    ''' its date part.
    ''' </summary>
    Private Sub DisplayPermitDetails(studentName As String, gradeName As String, className As String, guardianName As String, guardianRelation As String, guardianMobile As String, reason As String, permitNumber As String, permitTime As DateTime)
        lblStudentName.Text = SafeText(studentName, "اسم الطالب غير مسجل")
        ' For example, an empty grade and class "3" display as "-   |   3".
        lblGradeClass.Text = SafeText(gradeName, "-") & "   |   " & SafeText(className, "-")
        lblGuardianName.Text = SafeText(guardianName, "غير مسجل")
        lblGuardianRelation.Text = SafeText(guardianRelation, "غير مسجلة")
        lblGuardianMobile.Text = SafeText(guardianMobile, "غير مسجل")
        lblReason.Text = SafeText(reason, "غير محدد")
        lblPermitNumber.Text = SafeText(permitNumber, "-")
        lblPermitTime.Text = permitTime.ToString("yyyy/MM/dd   hh:mm tt")
    End Sub

    ''' <summary>
    ''' Runs three steps in order: a client-side guard on the armed state, a yes/no prompt, and then
    ''' a transactional UPDATE that repeats the server-side rules.
    ''' </summary>
    Private Sub btnConfirmExit_Click(sender As Object, e As EventArgs)
        If Not _isPermitValidForConfirmation OrElse _currentPermitId <= 0 Then
            AppMsg.Warning("امسح إذن خروج صالح أولاً.")
            txtPermitCode.Focus()
            Return
        End If

        ' Any answer other than Yes cancels and leaves the permit armed for another try.
        If AppMsg.Confirm("هل تم التحقق من المستلم وتأكيد خروج الطالب؟") <> DialogResult.Yes Then
            txtPermitCode.Focus()
            Return
        End If

        ' Disabled before the database work so a second click cannot start another update. Every
        ' later path leaves it disabled through the Show* methods.
        btnConfirmExit.Enabled = False

        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()
                ' The WHERE clause itself requires the exit type, today's server date, not yet
                ' confirmed and not cancelled. If two gates confirm the same permit, only one
                ' UPDATE changes a row.
                Using tx As SqlTransaction = con.BeginTransaction(IsolationLevel.Serializable)
                    Try
                        Dim sql As String =
                        "UPDATE dbo.StudentPermits SET ExitConfirmed=1, ExitConfirmedAt=GETDATE(), ExitConfirmedBy=@ExitConfirmedBy, ExitGateDevice=@ExitGateDevice, PermitStatus=@PermitStatus WHERE PermitID=@PermitID AND PermitType=N'خروج' AND PermitDate=CONVERT(date,GETDATE()) AND ISNULL(ExitConfirmed,0)=0 AND ISNULL(PermitStatus,N'Issued')<>N'Cancelled'"
                        Using cmd As New SqlCommand(sql, con, tx)
                            cmd.Parameters.Add("@ExitConfirmedBy", SqlDbType.NVarChar, 100).Value = Environment.UserName
                            cmd.Parameters.Add("@ExitGateDevice", SqlDbType.NVarChar, 100).Value = Environment.MachineName
                            cmd.Parameters.Add("@PermitStatus", SqlDbType.NVarChar, 20).Value = STATUS_EXITED
                            cmd.Parameters.Add("@PermitID", SqlDbType.Int).Value = _currentPermitId

                            ' Any count other than one means the permit no longer qualifies, for
                            ' example because another gate confirmed it, it was cancelled, or the
                            ' day changed. The transaction is rolled back, ShowUsedResult clears
                            ' the flag, and the screen resets after 4.5 s.
                            If cmd.ExecuteNonQuery() <> 1 Then
                                tx.Rollback()
                                ShowUsedResult("تعذر تأكيد الخروج", "قد يكون الإذن مستخدماً أو ملغياً أو غير صالح.")
                                ' Logs lblStudentName.Text, which holds the displayed name or its
                                ' fallback text.
                                WriteGateLog(_currentPermitId, _currentPermitNumber, lblStudentName.Text, "Rejected", "فشل تأكيد الخروج؛ الإذن مستخدم أو ملغي أو غير صالح", False)
                                StartResetTimer(4500)
                                Return
                            End If
                        End Using
                        tx.Commit()
                    Catch
                        Try
                            tx.Rollback()
                        Catch
                        End Try
                        Throw
                    End Try
                End Using
            End Using

            ' Reached only after a successful commit.
            _isPermitValidForConfirmation = False
            lblExitStatus.Text = "تم تأكيد خروج الطالب الآن"
            ShowConfirmedResult("تم تأكيد خروج الطالب", "رقم الإذن: " & _currentPermitNumber & " — تم منع استخدامه مرة أخرى.")
            WriteGateLog(_currentPermitId, _currentPermitNumber, lblStudentName.Text, "Confirmed", "تم تأكيد خروج الطالب فعلياً", True)
            ' Success resets after 3.5 s, a rejected update after 4.5 s and an error after 5 s.
            StartResetTimer(3500)
        Catch ex As Exception
            ShowInvalidResult("تعذر تسجيل خروج الطالب", ex.Message)
            WriteGateLog(_currentPermitId, _currentPermitNumber, lblStudentName.Text, "Rejected", "خطأ أثناء تسجيل الخروج: " & ex.Message, False)
            StartResetTimer(5000)
        End Try
    End Sub

    ''' <summary>
    ''' On a secondary device it only counts the expected columns and throws if any are missing.
    ''' Otherwise it creates the table and its two indexes when the table is absent, and leaves an
    ''' existing table untouched. Every error is swallowed, so callers always continue.
    ''' </summary>
    Private Sub EnsureGateLogTable()
        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()

                If ModuleConnection.IsSecondaryDevice Then
                    ' A secondary device only checks the table; it never creates it on the main server.
                    Using checkCmd As New SqlCommand("SELECT COUNT(*) FROM sys.columns WHERE object_id = OBJECT_ID(N'dbo.StudentPermitGateLog', N'U') AND name IN (N'GateLogID',N'PermitID',N'ContactID',N'PermitNumber',N'StudentName',N'ScannedAt',N'ConfirmedAt',N'OperationResult',N'IsConfirmed',N'RejectReason',N'GateUser',N'GateDevice',N'IPAddress')", con)
                        Dim existingColumnsCount As Integer = Convert.ToInt32(checkCmd.ExecuteScalar())
                        ' Thirteen names are listed and each can appear at most once in a table,
                        ' so the count is 13 only when all of them exist.
                        If existingColumnsCount <> 13 Then
                            Throw New InvalidOperationException("StudentPermitGateLog schema is not ready on the main server.")
                        End If
                    End Using
                Else
                    Dim sqlCreate As String =
                    "IF OBJECT_ID(N'dbo.StudentPermitGateLog',N'U') IS NULL BEGIN CREATE TABLE dbo.StudentPermitGateLog(GateLogID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,PermitID INT NULL,ContactID INT NULL,PermitNumber NVARCHAR(100) NOT NULL DEFAULT(N''),StudentName NVARCHAR(250) NOT NULL DEFAULT(N''),ScannedAt DATETIME NOT NULL DEFAULT(GETDATE()),ConfirmedAt DATETIME NULL,OperationResult NVARCHAR(30) NOT NULL,IsConfirmed BIT NOT NULL DEFAULT(0),RejectReason NVARCHAR(500) NOT NULL DEFAULT(N''),GateUser NVARCHAR(150) NOT NULL DEFAULT(N''),GateDevice NVARCHAR(150) NOT NULL DEFAULT(N''),IPAddress NVARCHAR(60) NOT NULL DEFAULT(N'')); CREATE INDEX IX_StudentPermitGateLog_ScannedAt ON dbo.StudentPermitGateLog(ScannedAt); CREATE INDEX IX_StudentPermitGateLog_PermitNumber ON dbo.StudentPermitGateLog(PermitNumber); END"

                    Using cmdLog As New SqlCommand(sqlCreate, con)
                        ' Allows up to 60 seconds for table and index creation.
                        cmdLog.CommandTimeout = 60
                        cmdLog.ExecuteNonQuery()
                    End Using
                End If
            End Using
        Catch
            ' Regular scan logging must not affect the gate workflow.
        End Try
    End Sub

    ''' <summary>
    ''' Makes sure the table exists, then inserts one row on its own connection, separate from any
    ''' confirmation transaction. Zero ids become NULL, and null strings become empty and trimmed.
    ''' ConfirmedAt gets the server time only when isConfirmed is True. Any failure is swallowed.
    ''' </summary>
    Private Sub WriteGateLog(permitId As Integer, permitNumber As String, studentName As String, operationResult As String, details As String, isConfirmed As Boolean, Optional contactId As Integer = 0)
        Try
            EnsureGateLogTable()

            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()
                Dim sql As String =
                    "INSERT INTO dbo.StudentPermitGateLog(PermitID,ContactID,PermitNumber,StudentName,ScannedAt,ConfirmedAt,OperationResult,IsConfirmed,RejectReason,GateUser,GateDevice,IPAddress) VALUES(@PermitID,@ContactID,@PermitNumber,@StudentName,GETDATE(),CASE WHEN @IsConfirmed=1 THEN GETDATE() ELSE NULL END,@OperationResult,@IsConfirmed,@RejectReason,@GateUser,@GateDevice,@IPAddress)"
                Using cmd As New SqlCommand(sql, con)
                    ' CType to Object gives both branches of If a common type, so the result can
                    ' be DBNull.
                    cmd.Parameters.Add("@PermitID", SqlDbType.Int).Value = If(permitId > 0, CType(permitId, Object), DBNull.Value)
                    cmd.Parameters.Add("@ContactID", SqlDbType.Int).Value = If(contactId > 0, CType(contactId, Object), DBNull.Value)
                    cmd.Parameters.Add("@PermitNumber", SqlDbType.NVarChar, 100).Value = If(permitNumber, "").Trim()
                    cmd.Parameters.Add("@StudentName", SqlDbType.NVarChar, 250).Value = If(studentName, "").Trim()
                    cmd.Parameters.Add("@OperationResult", SqlDbType.NVarChar, 30).Value = If(operationResult, "").Trim()
                    cmd.Parameters.Add("@IsConfirmed", SqlDbType.Bit).Value = isConfirmed
                    cmd.Parameters.Add("@RejectReason", SqlDbType.NVarChar, 500).Value = If(details, "").Trim()
                    cmd.Parameters.Add("@GateUser", SqlDbType.NVarChar, 150).Value = Environment.UserName
                    cmd.Parameters.Add("@GateDevice", SqlDbType.NVarChar, 150).Value = Environment.MachineName
                    cmd.Parameters.Add("@IPAddress", SqlDbType.NVarChar, 60).Value = GetLocalIPAddress()
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
            ' Regular scan logging must never interrupt the permit flow.
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first IPv4 address of the local host entry, or an empty string when there is
    ''' none or the lookup fails.
    ''' </summary>
    Private Function GetLocalIPAddress() As String
        Try
            For Each address As System.Net.IPAddress In System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList
                If address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                    Return address.ToString()
                End If
            Next
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Full reset, used at startup, by the Clear button, by Escape and by the reset timer. It
    ''' cancels any pending reset and disarms the permit before resetting the display.
    ''' </summary>
    Private Sub SetWaitingState()
        StopResetTimer()
        _currentPermitId = 0
        _currentPermitNumber = ""
        _isPermitValidForConfirmation = False

        pnlResult.BackColor = Color.FromArgb(220, 72, 72)
        lblResultTitle.Text = "في انتظار مسح الإذن"
        lblResultMessage.Text = "وجّه قارئ QR إلى الرمز الموجود في إذن خروج الطالب."
        lblStudentName.Text = "في انتظار مسح الإذن..."
        lblGradeClass.Text = "-"
        lblGuardianName.Text = "-"
        lblGuardianRelation.Text = "-"
        lblGuardianMobile.Text = "-"
        lblReason.Text = "-"
        lblPermitNumber.Text = "-"
        lblPermitTime.Text = "-"
        lblExitStatus.Text = "-"

        btnConfirmExit.Enabled = False
        btnConfirmExit.BackColor = Color.FromArgb(200, 230, 231)
        ' Clearing and focusing the box sends the next scanner input into it.
        txtPermitCode.Clear()
        txtPermitCode.Focus()
    End Sub

    ''' <summary>
    ''' The only result method that enables the confirm button. It does not set the flag;
    ''' VerifyPermit sets it just before calling this method.
    ''' </summary>
    Private Sub ShowValidResult(titleText As String, messageText As String)
        pnlResult.BackColor = Color.FromArgb(0, 150, 100)
        lblResultTitle.Text = titleText
        lblResultMessage.Text = messageText
        btnConfirmExit.Enabled = True
        btnConfirmExit.BackColor = Color.FromArgb(0, 167, 111)
        PlayGateSuccessSound()
    End Sub

    ''' <summary>
    ''' Clears the flag itself, so any used-permit result blocks confirmation whoever calls it.
    ''' </summary>
    Private Sub ShowUsedResult(titleText As String, messageText As String)
        _isPermitValidForConfirmation = False
        pnlResult.BackColor = Color.FromArgb(255, 152, 0)
        lblResultTitle.Text = titleText
        lblResultMessage.Text = messageText
        btnConfirmExit.Enabled = False
        btnConfirmExit.BackColor = Color.FromArgb(200, 230, 231)
        PlayGateWarningSound()
    End Sub

    Private Sub ShowInvalidResult(titleText As String, messageText As String)
        ' Clears the flag for the same reason as ShowUsedResult, so every invalid result blocks
        ' confirmation.
        _isPermitValidForConfirmation = False
        pnlResult.BackColor = Color.FromArgb(229, 57, 53)
        lblResultTitle.Text = titleText
        lblResultMessage.Text = messageText
        btnConfirmExit.Enabled = False
        btnConfirmExit.BackColor = Color.FromArgb(200, 230, 231)
        PlayGateErrorSound()
    End Sub

    ''' <summary>
    ''' Leaves the flag alone; the caller has already cleared it after the commit.
    ''' </summary>
    Private Sub ShowConfirmedResult(titleText As String, messageText As String)
        pnlResult.BackColor = Color.FromArgb(0, 121, 107)
        lblResultTitle.Text = titleText
        lblResultMessage.Text = messageText
        btnConfirmExit.Enabled = False
        btnConfirmExit.BackColor = Color.FromArgb(200, 230, 231)
        PlayGateConfirmedSound()
    End Sub

    ''' <summary>
    ''' Each sound call is wrapped so that a sound failure cannot interrupt showing the result. The
    ''' four result types use four different system sounds.
    ''' </summary>
    Private Sub PlayGateSuccessSound()
        Try
            System.Media.SystemSounds.Asterisk.Play()
        Catch
        End Try
    End Sub

    Private Sub PlayGateWarningSound()
        Try
            System.Media.SystemSounds.Exclamation.Play()
        Catch
        End Try
    End Sub

    Private Sub PlayGateErrorSound()
        Try
            System.Media.SystemSounds.Hand.Play()
        Catch
        End Try
    End Sub

    Private Sub PlayGateConfirmedSound()
        Try
            System.Media.SystemSounds.Beep.Play()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Replaces any pending reset and enforces a 1500 ms minimum. For example, 1000 becomes 1500
    ''' and 4500 stays 4500.
    ''' </summary>
    Private Sub StartResetTimer(intervalMilliseconds As Integer)
        StopResetTimer()
        resetTimer = New Timer() With {.Interval = Math.Max(1500, intervalMilliseconds)}
        AddHandler resetTimer.Tick, AddressOf resetTimer_Tick
        resetTimer.Start()
    End Sub

    ''' <summary>
    ''' SetWaitingState calls StopResetTimer, which disposes this timer, so each reset fires only
    ''' once.
    ''' </summary>
    Private Sub resetTimer_Tick(sender As Object, e As EventArgs)
        EnsureGateLogTable()
        SetWaitingState()
    End Sub

    Private Sub StopResetTimer()
        If resetTimer Is Nothing Then
            Return
        End If

        resetTimer.Stop()
        ' The handler is detached before Dispose so the old timer keeps no reference to the form.
        RemoveHandler resetTimer.Tick, AddressOf resetTimer_Tick
        resetTimer.Dispose()
        resetTimer = Nothing
    End Sub

    ''' <summary>
    ''' F5 re-verifies the current text without clearing it, and does nothing when the box is empty.
    ''' Escape works like the Clear button.
    ''' </summary>
    Private Sub FrmExitGateVerification_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.F5 Then
            If Not String.IsNullOrWhiteSpace(txtPermitCode.Text) Then
                VerifyPermit(txtPermitCode.Text.Trim())
            End If
            e.Handled = True
            e.SuppressKeyPress = True
        ElseIf e.KeyCode = Keys.Escape Then
            SetWaitingState()
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Whitespace-only text counts as missing; any other value is returned trimmed.
    ''' </summary>
    Private Function SafeText(value As String, fallbackValue As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return fallbackValue
        End If
        Return value.Trim()
    End Function

    ''' <summary>
    ''' Stops both timers so that no Tick runs against a closed form.
    ''' </summary>
    Private Sub FrmExitGateVerification_FormClosed(sender As Object, e As FormClosedEventArgs)
        StopResetTimer()
        If clockTimer IsNot Nothing Then
            clockTimer.Stop()
            RemoveHandler clockTimer.Tick, AddressOf clockTimer_Tick
            clockTimer.Dispose()
            clockTimer = Nothing
        End If
    End Sub
End Class
