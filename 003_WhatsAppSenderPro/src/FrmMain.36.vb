' Builds the main form's header and side menu styling, and runs an idle watcher that brings up a
' system statistics overlay. ApplyMainHeaderStyle clears the header and adds the title labels,
' then SetupHeaderSchoolInfo adds centred school-name and Hijri-year labels on top.
' ApplyStyleToMenuControls walks the menu tree, styles every button and wires hover and click
' handlers, and SetActiveMenuButton keeps exactly one highlighted button in ActiveMenuButton.
' InitializeSystemStatisticsIdleMode starts a one-second idle timer that checks the last-activity
' timestamp and shows the overlay after three idle minutes. A sixty-second timer reloads the
' statistics while the overlay is shown.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Drawing.Drawing2D
Imports System.Data.SqlClient

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

#Region "واجهة المستخدم الجديدة - القائمة الجانبية"

    ''' <summary>
    ''' Creates the two labels only on the first call, then on every call resets their fonts, text,
    ''' position and z-order. ApplyMainHeaderStyle clears all header controls, so this must run
    ''' after it; a later clear would detach labels that already exist, because they are only added
    ''' when the fields are Nothing. The name label spans y 6 to 34 and the year label starts at 32.
    ''' </summary>
    Private Sub SetupHeaderSchoolInfo()

        If pnlHeader Is Nothing Then Exit Sub

        If lblHeaderSchoolName Is Nothing Then
            lblHeaderSchoolName = New Label()
            lblHeaderSchoolName.Name = "lblHeaderSchoolName"
            lblHeaderSchoolName.AutoSize = False
            lblHeaderSchoolName.Width = 500
            lblHeaderSchoolName.Height = 28
            lblHeaderSchoolName.Top = 6
            lblHeaderSchoolName.TextAlign = ContentAlignment.MiddleCenter
            lblHeaderSchoolName.Font = New Font("Cairo", 13, FontStyle.Bold)
            lblHeaderSchoolName.ForeColor = Color.FromArgb(35, 45, 65)
            lblHeaderSchoolName.BackColor = Color.Transparent
            pnlHeader.Controls.Add(lblHeaderSchoolName)
        End If

        If lblHeaderAcademicYear Is Nothing Then
            lblHeaderAcademicYear = New Label()
            lblHeaderAcademicYear.Name = "lblHeaderAcademicYear"
            lblHeaderAcademicYear.AutoSize = False
            lblHeaderAcademicYear.Width = 500
            lblHeaderAcademicYear.Height = 20
            lblHeaderAcademicYear.Top = 32
            lblHeaderAcademicYear.TextAlign = ContentAlignment.MiddleCenter
            lblHeaderAcademicYear.Font = New Font("Cairo", 9, FontStyle.Regular)
            lblHeaderAcademicYear.ForeColor = Color.FromArgb(120, 130, 145)
            lblHeaderAcademicYear.BackColor = Color.Transparent
            pnlHeader.Controls.Add(lblHeaderAcademicYear)
        End If

        ' Fonts are set again even when the labels already existed, so a font changed elsewhere is
        ' restored on each call.
        lblHeaderSchoolName.Font = New Font("Cairo", 13, FontStyle.Bold)
        lblHeaderAcademicYear.Font = New Font("Cairo", 9, FontStyle.Regular)

        ' The school name is read from the database on every call, not cached.
        lblHeaderSchoolName.Text = GetSchoolNameForHeader()
        lblHeaderAcademicYear.Text = GetAcademicYearForHeader()

        CenterHeaderSchoolInfo()

        ' Keeps the school labels drawn above the title labels that share the header panel.
        lblHeaderSchoolName.BringToFront()
        lblHeaderAcademicYear.BringToFront()

    End Sub

    ''' <summary>
    ''' Both labels are 500 wide, so with a 1201-pixel header Left is CInt(350.5), which VB rounds
    ''' half-to-even to 350. A header narrower than 500 gives a negative Left.
    ''' </summary>
    Private Sub CenterHeaderSchoolInfo()

        If pnlHeader Is Nothing Then Exit Sub

        If lblHeaderSchoolName IsNot Nothing Then
            lblHeaderSchoolName.Left = CInt((pnlHeader.Width - lblHeaderSchoolName.Width) / 2)
        End If

        If lblHeaderAcademicYear IsNot Nothing Then
            lblHeaderAcademicYear.Left = CInt((pnlHeader.Width - lblHeaderAcademicYear.Width) / 2)
        End If

    End Sub

    ''' <summary>
    ''' Returns the trimmed first SchoolName. TOP 1 has no ORDER BY, so with several rows any one
    ''' may be used. Null, DBNull, blank text or any exception (connection, missing table) all fall
    ''' through to the fixed placeholder.
    ''' </summary>
    Private Function GetSchoolNameForHeader() As String

        Try

            Using connection As New SqlConnection(ConnectionString)

                connection.Open()

                Dim sqlQuery As String = "SELECT TOP 1 SchoolName FROM SchoolInfo"

                Using command As New SqlCommand(sqlQuery, connection)

                    Dim result As Object = command.ExecuteScalar()

                    If result IsNot Nothing AndAlso Not IsDBNull(result) Then

                        If result.ToString().Trim() <> "" Then
                            Return result.ToString().Trim()
                        End If

                    End If

                End Using

            End Using

        Catch

        End Try

        Return "اسم المدرسة"

    End Function

    ''' <summary>
    ''' Takes the year of today in the Umm al-Qura calendar. If the calendar throws, for example for
    ''' a date outside its supported range, the prefix text is returned without a year.
    ''' </summary>
    Private Function GetAcademicYearForHeader() As String

        Try

            Dim hijriCalendar As New UmAlQuraCalendar()
            Dim hijriYear As Integer = hijriCalendar.GetYear(DateTime.Today)

            Return "العام الدراسي " & hijriYear.ToString() & " هـ"

        Catch
            Return "العام الدراسي"
        End Try

    End Function

    ''' <summary>
    ''' Only direct children of pnlSidebar are styled, not buttons nested in child containers. The
    ''' panel is right-to-left, but each button is set left-to-right with right-aligned text and an
    ''' 18-pixel right padding, so the text sits near the right edge.
    ''' </summary>
    Private Sub ApplySideMenuStyle()

        pnlSidebar.BackColor = Color.FromArgb(20, 31, 56)
        pnlSidebar.Padding = New Padding(0, 12, 0, 12)
        pnlSidebar.RightToLeft = RightToLeft.Yes

        For Each ctrl As Control In pnlSidebar.Controls

            If TypeOf ctrl Is Button Then

                Dim btn As Button = CType(ctrl, Button)
                btn.FlatStyle = FlatStyle.Flat
                btn.FlatAppearance.BorderSize = 0
                btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(33, 49, 82)
                btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(28, 42, 72)
                btn.BackColor = Color.FromArgb(20, 31, 56)
                btn.ForeColor = Color.White
                btn.Font = New Font("Cairo", 10, FontStyle.Bold)
                btn.Height = 46
                btn.TextAlign = ContentAlignment.MiddleRight
                btn.RightToLeft = RightToLeft.No
                btn.Padding = New Padding(0, 0, 18, 0)
                btn.Cursor = Cursors.Hand
                btn.UseVisualStyleBackColor = False

            End If

        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the header from scratch. Every existing header control is removed before the
    ''' 62-pixel title block and its 1-pixel bottom border are added.
    ''' </summary>
    Private Sub ApplyMainHeaderStyle()

        If pnlHeader IsNot Nothing Then

            pnlHeader.Controls.Clear()

            pnlHeader.BackColor = Color.White
            pnlHeader.Dock = DockStyle.Top
            pnlHeader.Height = 62

            Dim lblTitle As New Label()
            lblTitle.Name = "lblMainHeaderTitle"
            ' The left-to-right mark keeps the Latin word displayed after the Arabic word in a
            ' right-to-left context.
            lblTitle.Text = "منصة " & ChrW(&H200E) & "DRAVOVO"
            lblTitle.AutoSize = False
            lblTitle.Font = New Font("Cairo", 14, FontStyle.Bold)
            lblTitle.ForeColor = Color.FromArgb(35, 45, 65)
            lblTitle.TextAlign = ContentAlignment.MiddleRight
            lblTitle.RightToLeft = RightToLeft.No
            lblTitle.BackColor = Color.Transparent
            lblTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Right

            Dim lblSubTitle As New Label()
            lblSubTitle.Name = "lblMainHeaderSubTitle"
            lblSubTitle.Text = "الرائدة في مجال التواصل المدرسي"
            lblSubTitle.AutoSize = False
            lblSubTitle.Font = New Font("Cairo", 9, FontStyle.Regular)
            lblSubTitle.ForeColor = Color.FromArgb(120, 130, 145)
            lblSubTitle.TextAlign = ContentAlignment.MiddleRight
            lblSubTitle.RightToLeft = RightToLeft.No
            lblSubTitle.BackColor = Color.Transparent
            lblSubTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Right

            Dim headerBorder As New Panel()
            headerBorder.Dock = DockStyle.Bottom
            headerBorder.Height = 1
            headerBorder.BackColor = Color.FromArgb(225, 230, 236)

            pnlHeader.Controls.Add(lblTitle)
            pnlHeader.Controls.Add(lblSubTitle)
            pnlHeader.Controls.Add(headerBorder)

            ' Positions both 420-wide labels with a 55-pixel right margin. For a 1000-pixel
            ' header, Left = 1000 - 420 - 55 = 525, with the title at y 8 and the subtitle at y
            ' 31.
            Dim adjustTitles As Action =
            Sub()
                lblSubTitle.Width = 420
                lblSubTitle.Left = pnlHeader.Width - lblSubTitle.Width - 55
                lblSubTitle.Top = 31
                lblTitle.Width = 420
                lblTitle.Left = pnlHeader.Width - lblTitle.Width - 55
                lblTitle.Top = 8
            End Sub

            ' The closure keeps the labels right-aligned when the header width changes. Each call
            ' to this method adds another Resize handler.
            AddHandler pnlHeader.Resize,
            Sub()
                adjustTitles.Invoke()
            End Sub

            adjustTitles.Invoke()

            ' Moving the docked header to the front and relaying out the form and pnlBody makes
            ' the new 62-pixel height take effect in the docking order.
            pnlHeader.BringToFront()

            Me.PerformLayout()

            pnlBody.PerformLayout()

        End If

    End Sub

    ''' <summary>
    ''' Paints a vertical gradient from a darker top to a lighter bottom over whatever panel raised
    ''' the event. The brush is disposed by Using.
    ''' </summary>
    Private Sub pnlSidebar_Paint(sender As Object, e As PaintEventArgs)

        Dim panel As Panel = CType(sender, Panel)

        Using brush As New LinearGradientBrush(
                panel.ClientRectangle,
                Color.FromArgb(17, 27, 48),
                Color.FromArgb(25, 38, 66),
                LinearGradientMode.Vertical)

            e.Graphics.FillRectangle(brush, panel.ClientRectangle)

        End Using

    End Sub

    ''' <summary>
    ''' Uses the same gradient as pnlSidebar_Paint, so both panels look alike when the handlers are
    ''' attached.
    ''' </summary>
    Private Sub pnlSideMenu_Paint(sender As Object, e As PaintEventArgs)

        Dim panel As Panel = CType(sender, Panel)

        Using brush As New LinearGradientBrush(
                panel.ClientRectangle,
                Color.FromArgb(17, 27, 48),
                Color.FromArgb(25, 38, 66),
                LinearGradientMode.Vertical)

            e.Graphics.FillRectangle(brush, panel.ClientRectangle)

        End Using

    End Sub

    ''' <summary>
    ''' Applies the normal menu colours only. Unlike ApplyStyleToMenuControls, it sets no height,
    ''' tag or event handlers and uses a different font.
    ''' </summary>
    Private Sub StyleMainMenuButton(btn As Button)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderSize = 0
        btn.BackColor = Color.FromArgb(24, 34, 54)
        btn.ForeColor = Color.FromArgb(230, 235, 245)
        btn.Font = New Font("Tahoma", 11.0!, FontStyle.Bold)
        btn.TextAlign = ContentAlignment.MiddleRight
        btn.Padding = New Padding(0, 0, 18, 0)
        btn.Cursor = Cursors.Hand
        btn.UseVisualStyleBackColor = False
    End Sub

    ''' <summary>
    ''' Recurses through the whole subtree, so buttons inside nested containers are also styled,
    ''' tagged and hooked. The colours match those that MouseLeave and SetActiveMenuButton restore,
    ''' so the normal look is identical everywhere.
    ''' </summary>
    Private Sub ApplyStyleToMenuControls(ctrl As Control)
        If TypeOf ctrl Is Button Then
            Dim btn As Button = CType(ctrl, Button)
            btn.FlatStyle = FlatStyle.Flat
            btn.FlatAppearance.BorderSize = 0
            btn.BackColor = Color.FromArgb(24, 34, 54)
            btn.ForeColor = Color.FromArgb(230, 235, 245)
            btn.Font = New Font("cairo", 11.0!, FontStyle.Bold)
            btn.TextAlign = ContentAlignment.MiddleRight
            btn.ImageAlign = ContentAlignment.MiddleRight
            btn.Padding = New Padding(0, 0, 18, 0)
            btn.Height = 48
            btn.Cursor = Cursors.Hand
            btn.UseVisualStyleBackColor = False
            btn.Tag = "menu"
            AddHandler btn.MouseEnter, AddressOf MenuButton_MouseEnter
            AddHandler btn.MouseLeave, AddressOf MenuButton_MouseLeave
            AddHandler btn.Click, AddressOf MenuButton_Click
        End If
        If ctrl.HasChildren Then
            For Each child As Control In ctrl.Controls
                ApplyStyleToMenuControls(child)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Skips the active button so hovering never overwrites its teal highlight.
    ''' </summary>
    Private Sub MenuButton_MouseEnter(sender As Object, e As EventArgs)
        Dim btn As Button = CType(sender, Button)
        If ActiveMenuButton IsNot Nothing AndAlso btn Is ActiveMenuButton Then Return
        btn.BackColor = Color.FromArgb(35, 48, 75)
        btn.ForeColor = Color.White
    End Sub

    ''' <summary>
    ''' Restores the same normal colours that ApplyStyleToMenuControls sets.
    ''' </summary>
    Private Sub MenuButton_MouseLeave(sender As Object, e As EventArgs)
        Dim btn As Button = CType(sender, Button)
        If ActiveMenuButton IsNot Nothing AndAlso btn Is ActiveMenuButton Then Return
        btn.BackColor = Color.FromArgb(24, 34, 54)
        btn.ForeColor = Color.FromArgb(230, 235, 245)
    End Sub

    Private Sub MenuButton_Click(sender As Object, e As EventArgs)
        SetActiveMenuButton(CType(sender, Button))
    End Sub

    ''' <summary>
    ''' Resets the previous button to the normal look before highlighting the new one. The extra 10
    ''' pixels of right padding (28 against 18) indent the active button's text. Clicking the active
    ''' button again resets it and highlights it once more, so it stays active.
    ''' </summary>
    Private Sub SetActiveMenuButton(btn As Button)
        If ActiveMenuButton IsNot Nothing Then
            ActiveMenuButton.BackColor = Color.FromArgb(24, 34, 54)
            ActiveMenuButton.ForeColor = Color.FromArgb(230, 235, 245)
            ActiveMenuButton.Padding = New Padding(0, 0, 18, 0)
        End If

        ActiveMenuButton = btn
        ActiveMenuButton.BackColor = Color.FromArgb(0, 150, 136)
        ActiveMenuButton.ForeColor = Color.White
        ActiveMenuButton.Padding = New Padding(0, 0, 28, 0)
    End Sub

    ''' <summary>
    ''' Each navigation button hands off to its own screen builder.
    ''' </summary>
    Private Sub btnAttendance_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAttendance.Click
        ShowAttendanceTiles()
    End Sub

    Private Sub btnImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImport.Click
        ShowImportTiles()
    End Sub

    Private Sub btnTeachers_Click(sender As Object, e As EventArgs) Handles btnTeachers.Click
        ShowTeachers()
    End Sub

    Private Sub btnReports_Click(sender As Object, e As EventArgs) Handles btnReports.Click
        ShowReportsTiles()
    End Sub

    ''' <summary>
    ''' Safe to call repeatedly, because the filter and timers are created only once. The refresh
    ''' timer is created but not started here; ShowSystemStatisticsOverlay starts it. Each call
    ''' resets the idle clock and starts the one-second timer.
    ''' </summary>
    Private Sub InitializeSystemStatisticsIdleMode()

        If systemIdleMessageFilter Is Nothing Then
            systemIdleMessageFilter = New PlatformIdleMessageFilter(Me)
            Application.AddMessageFilter(systemIdleMessageFilter)
        End If

        If systemIdleTimer Is Nothing Then
            systemIdleTimer = New Timer()
            systemIdleTimer.Interval = 1000
            AddHandler systemIdleTimer.Tick, AddressOf SystemIdleTimer_Tick
        End If

        If systemStatsRefreshTimer Is Nothing Then
            systemStatsRefreshTimer = New Timer()
            systemStatsRefreshTimer.Interval = 60000
            AddHandler systemStatsRefreshTimer.Tick, AddressOf SystemStatsRefreshTimer_Tick
        End If

        systemLastActivityAt = DateTime.Now
        systemIdleTimer.Start()

    End Sub

    ''' <summary>
    ''' Resets the idle clock. It hides the overlay only if idleness opened it, so an overlay opened
    ''' by the user stays up on input.
    ''' </summary>
    Private Sub RegisterSystemActivity()

        systemLastActivityAt = DateTime.Now

        If systemStatisticsOverlayVisible AndAlso systemStatisticsShownByIdle Then
            HideSystemStatisticsOverlay()
        End If

    End Sub

    ''' <summary>
    ''' Runs every second, and the clock is updated even while the overlay is hidden. Example: 180
    ''' seconds after the last activity, TotalMinutes is 3.0 and the overlay opens as an idle
    ''' display.
    ''' </summary>
    Private Sub SystemIdleTimer_Tick(sender As Object, e As EventArgs)

        UpdateSystemStatisticsClock()

        If systemStatisticsOverlayVisible OrElse Not CanShowSystemStatisticsIdle() Then
            Return
        End If

        Dim idleTime As TimeSpan = DateTime.Now.Subtract(systemLastActivityAt)

        If idleTime.TotalMinutes >= 3 Then
            ShowSystemStatisticsOverlay(True)
        End If

    End Sub

    ''' <summary>
    ''' Ticks while the overlay is hidden do nothing.
    ''' </summary>
    Private Sub SystemStatsRefreshTimer_Tick(sender As Object, e As EventArgs)

        If systemStatisticsOverlayVisible Then
            LoadSystemLiveStatistics()
        End If

    End Sub

    ''' <summary>
    ''' Every condition must pass. The form must be visible, not minimised and the active form, no
    ''' loading, attendance, fingerprint or manual pull work may be running, and no other open form
    ''' may be visible, including dialogs.
    ''' </summary>
    Private Function CanShowSystemStatisticsIdle() As Boolean

        If Not Visible Then Return False
        If WindowState = FormWindowState.Minimized Then Return False
        If ActiveForm IsNot Me Then Return False
        If isScreenLoading Then Return False
        If attendancePullScreenBusy Then Return False
        If fpSyncOperationBusy Then Return False
        If studentFingerprintEnrollmentBusy Then Return False
        If manualAttendancePullInProgress Then Return False

        For Each childForm As Form In Application.OpenForms

            If childForm IsNot Me AndAlso childForm.Visible Then
                Return False
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' Manual opening passes False, so later user activity does not close the overlay.
    ''' </summary>
    Private Sub ToggleSystemStatisticsOverlay()

        If systemStatisticsOverlayVisible Then
            HideSystemStatisticsOverlay()
        Else
            ShowSystemStatisticsOverlay(False)
        End If

    End Sub

    ''' <summary>
    ''' Records how the overlay was opened before building it, so RegisterSystemActivity can later
    ''' decide whether to hide it. If the build yields no overlay, the visible flag stays False. The
    ''' refresh timer starts last, so the first automatic reload comes 60 seconds after the initial
    ''' load.
    ''' </summary>
    Private Sub ShowSystemStatisticsOverlay(shownByIdle As Boolean)

        If pnlMainContent Is Nothing OrElse systemStatisticsOverlayVisible Then

            Return

        End If

        systemStatisticsShownByIdle = shownByIdle

        BuildSystemStatisticsOverlay()

        If systemStatisticsOverlay Is Nothing Then

            Return

        End If

        systemStatisticsOverlayVisible = True
        systemStatisticsOverlay.BringToFront()

        UpdateSystemStatisticsClock()
        LoadSystemLiveStatistics()

        If systemStatsRefreshTimer IsNot Nothing Then

            systemStatsRefreshTimer.Start()

        End If

    End Sub

#End Region

End Class
