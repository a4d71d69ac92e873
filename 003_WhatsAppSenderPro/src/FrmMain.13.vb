' Builds the form's navigation screens: a reusable page frame with a title header, clickable
' coloured tiles that each carry an action name, and two tile-grid screens for settings and
' reports. CreatePageContainer empties pnlMainContent and returns a freshly laid-out white panel.
' The two Show methods then size tiles with GetResponsiveSectionTileWidth, build each tile with
' CreateSectionTile (which looks up its icon through GetSectionTileImage) and place the tiles in
' columns counted from the right edge. Every font and icon created here is disposed through a
' Disposed handler, so disposing the previous page container also releases them.
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Replaces whatever page is showing with a new container panel holding only the header. The
    ''' panel is docked to fill, so callers can add their own body controls and read its Width and
    ''' Height straight away.
    ''' </summary>
    Private Function CreatePageContainer(pageTitle As String, pageSubTitle As String) As Panel
        pnlMainContent.SuspendLayout()
        ' The lookup has to run before Clear, because Clear empties the collection. The search is
        ' limited to direct children by passing False. Disposing the found containers also
        ' disposes their child controls, which fires the Disposed handlers that free the fonts and
        ' images.
        Dim oldPageContainers As Control() = pnlMainContent.Controls.Find("pnlPageContainer", False)
        pnlMainContent.Controls.Clear()
        For Each oldPageContainer As Control In oldPageContainers
            oldPageContainer.Dispose()
        Next

        ' The grey background and the 25/20 padding show around the white container, because the
        ' container fills only the padded client area.
        pnlMainContent.AutoScroll = False
        pnlMainContent.BackColor = Color.FromArgb(245, 247, 250)
        pnlMainContent.Padding = New Padding(25, 20, 25, 20)
        pnlMainContent.RightToLeft = RightToLeft.Yes

        Dim pnlPageContainer As New Panel()
        pnlPageContainer.Name = "pnlPageContainer"
        pnlPageContainer.Dock = DockStyle.Fill
        pnlPageContainer.BackColor = Color.White
        pnlPageContainer.RightToLeft = RightToLeft.Yes
        pnlPageContainer.Padding = New Padding(0)
        pnlPageContainer.AutoScroll = False
        pnlMainContent.Controls.Add(pnlPageContainer)

        Dim pnlPageHeader As New Panel()
        pnlPageHeader.Name = "pnlPageHeader"
        pnlPageHeader.Dock = DockStyle.Top
        pnlPageHeader.Height = 125
        pnlPageHeader.BackColor = Color.White
        pnlPageHeader.Padding = New Padding(35, 28, 35, 10)
        ' The header is left-to-right while the container is right-to-left, so the labels
        ' right-align their text through TextAlign instead of through mirroring.
        pnlPageHeader.RightToLeft = RightToLeft.No

        Dim pnlHeaderAccent As New Panel()
        pnlHeaderAccent.Name = "pnlHeaderAccent"
        pnlHeaderAccent.Dock = DockStyle.None
        pnlHeaderAccent.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlHeaderAccent.BackColor = Color.FromArgb(0, 150, 90)
        ' Draws a 6×72 accent strip 56 px in from the header's right edge. At this point the
        ' header has no parent, so ClientSize is the default panel size and the strip lands at x =
        ' 144. The Resize handler below moves it once docking gives the header its real width; for
        ' example, a width of 1000 puts the strip at x = 944.
        pnlHeaderAccent.SetBounds(pnlPageHeader.ClientSize.Width - 56, 28, 6, 72)

        Dim lblPageTitle As New Label()
        lblPageTitle.Name = "lblPageTitle"
        lblPageTitle.Dock = DockStyle.Top
        lblPageTitle.Height = 42
        lblPageTitle.Text = pageTitle
        lblPageTitle.AutoSize = False
        lblPageTitle.RightToLeft = RightToLeft.No
        lblPageTitle.TextAlign = ContentAlignment.MiddleRight
        lblPageTitle.Font = New Font("Cairo", 14, FontStyle.Bold)
        ' The label does not dispose a font assigned to it, so this font is released when the
        ' label itself is disposed.
        AddHandler lblPageTitle.Disposed, Sub(s, e) lblPageTitle.Font.Dispose()
        lblPageTitle.ForeColor = Color.FromArgb(35, 45, 65)
        lblPageTitle.BackColor = Color.Transparent
        ' The 28 px right padding plus the header's 35 px padding puts the text edge 63 px from
        ' the right. That keeps the text clear of the accent strip, which spans 56 to 50 px from
        ' the right.
        lblPageTitle.Padding = New Padding(0, 0, 28, 0)

        Dim lblPageSubTitle As New Label()
        lblPageSubTitle.Name = "lblPageSubTitle"
        lblPageSubTitle.Dock = DockStyle.Top
        lblPageSubTitle.Height = 30
        lblPageSubTitle.Text = pageSubTitle
        lblPageSubTitle.AutoSize = False
        lblPageSubTitle.RightToLeft = RightToLeft.No
        lblPageSubTitle.TextAlign = ContentAlignment.MiddleRight
        lblPageSubTitle.Font = New Font("Cairo", 9, FontStyle.Regular)
        AddHandler lblPageSubTitle.Disposed, Sub(s, e) lblPageSubTitle.Font.Dispose()
        lblPageSubTitle.ForeColor = Color.FromArgb(120, 130, 145)
        lblPageSubTitle.BackColor = Color.Transparent
        lblPageSubTitle.Padding = New Padding(0, 0, 28, 0)

        ' Top-docked controls added later are docked first, so the title is added after the
        ' subtitle in order to sit above it.
        pnlPageHeader.Controls.Add(lblPageSubTitle)
        pnlPageHeader.Controls.Add(lblPageTitle)
        pnlPageHeader.Controls.Add(pnlHeaderAccent)
        ' Raised in the z-order so the strip paints over the full-width labels that overlap it.
        pnlHeaderAccent.BringToFront()

        AddHandler pnlPageHeader.Resize,
            Sub(s, e)
                pnlHeaderAccent.SetBounds(pnlPageHeader.ClientSize.Width - 56, 28, 6, 72)
            End Sub

        pnlPageContainer.Controls.Add(pnlPageHeader)

        ' Forcing the layout here makes the docked container report its real size before return,
        ' and the Show methods compute positions from that size.
        pnlMainContent.ResumeLayout(True)
        pnlMainContent.PerformLayout()

        Return pnlPageContainer
    End Function

    ''' <summary>
    ''' Splits the host's width into three tiles with 22 px gaps and 35 px side margins, then clamps
    ''' the result to 190–285. For example, a width of 900 gives (900 − 70 − 44) \ 3 = 262. A width
    ''' of 1200 gives 362, clamped to 285, and 600 gives 162, raised to 190. A missing host, or one
    ''' too narrow to leave any width, gets 285.
    ''' </summary>
    Private Function GetResponsiveSectionTileWidth(host As Control) As Integer
        If host Is Nothing Then Return 285

        Const horizontalPadding As Integer = 70
        Const gap As Integer = 22
        Const tilesPerRow As Integer = 3
        Dim availableWidth As Integer = host.ClientSize.Width - horizontalPadding - ((tilesPerRow - 1) * gap)

        If availableWidth <= 0 Then Return 285

        Dim tileWidth As Integer = availableWidth \ tilesPerRow
        Return Math.Max(190, Math.Min(285, tileWidth))
    End Function


    ''' <summary>
    ''' Builds a tile panel with an icon at the top right, a subtitle and a bold title below it. The
    ''' tile, icon and both labels all carry the action name in Tag and share the same click and
    ''' hover handlers, so the same action name reaches those handlers whichever part raised the
    ''' event. The caller is expected to set the size afterwards, and the Resize handler then
    ''' re-runs the layout.
    ''' </summary>
    Private Function CreateSectionTile(iconText As String, title As String, subTitle As String, tileColor As Color, actionName As String) As Panel
        Dim tile As New Panel()
        Dim tileTitle As String = title

        tile.BackColor = tileColor
        tile.Cursor = Cursors.Hand
        tile.Tag = actionName


        Dim iconBox As New PictureBox()
        iconBox.Name = "picIcon"
        iconBox.SizeMode = PictureBoxSizeMode.Zoom
        iconBox.BackColor = Color.Transparent
        iconBox.Cursor = Cursors.Hand
        iconBox.Tag = actionName
        iconBox.Image = GetSectionTileImage(actionName)
        ' GetSectionTileImage returns Nothing for unknown actions, so the image is disposed only
        ' when one was assigned.
        AddHandler iconBox.Disposed, Sub(s, e) If iconBox.Image IsNot Nothing Then iconBox.Image.Dispose()



        Dim titleLabel As New Label()
        titleLabel.Text = tileTitle
        titleLabel.AutoSize = False
        titleLabel.Font = New Font("Cairo", 14, FontStyle.Bold)
        AddHandler titleLabel.Disposed, Sub(s, e) titleLabel.Font.Dispose()
        titleLabel.ForeColor = Color.White
        titleLabel.TextAlign = ContentAlignment.MiddleRight
        titleLabel.RightToLeft = RightToLeft.Yes
        titleLabel.BackColor = Color.Transparent
        titleLabel.Cursor = Cursors.Hand
        titleLabel.Tag = actionName


        Dim subLabel As New Label()
        subLabel.Text = subTitle
        subLabel.AutoSize = False
        subLabel.Font = New Font("Cairo", 9, FontStyle.Regular)
        AddHandler subLabel.Disposed, Sub(s, e) subLabel.Font.Dispose()
        subLabel.ForeColor = Color.FromArgb(235, 235, 235)
        subLabel.TextAlign = ContentAlignment.TopRight
        subLabel.RightToLeft = RightToLeft.No
        subLabel.BackColor = Color.Transparent
        subLabel.Cursor = Cursors.Hand
        subLabel.Tag = actionName

        ' Positions the children from the tile's current size. For a 262×145 tile the icon goes at
        ' (210, 18) and the content width is 210 − 18 − 12 = 180. The group of subtitle, gap and
        ' title is 44 + 2 + 28 = 74 px tall, so groupTop = CInt(71 / 2) = CInt(35.5) = 36, which
        ' rounds half to even. That places the subtitle at y 36–80 and the title at y 82–110.
        Dim layoutTile As Action =
        Sub()
            Dim leftPadding As Integer = 18
            Dim rightPadding As Integer = 18
            Dim iconSize As Integer = 34

            Dim iconX As Integer = tile.Width - rightPadding - iconSize
            Dim iconY As Integer = 18

            iconBox.Bounds = New Rectangle(iconX, iconY, iconSize, iconSize)

            Dim contentWidth As Integer = iconX - leftPadding - 12
            Dim subHeight As Integer = 44
            Dim subY As Integer = 20

            ' The y of 20 is provisional; the line setting subLabel.Top below replaces it with the
            ' vertically centred group top.
            subLabel.Bounds = New Rectangle(leftPadding, subY, contentWidth, subHeight)

            Dim titleHeight As Integer = 28
            Dim titleGap As Integer = 2
            Dim groupHeight As Integer = subHeight + titleGap + titleHeight
            Dim groupTop As Integer = CInt((tile.Height - groupHeight) / 2)

            subLabel.Top = groupTop
            titleLabel.Bounds = New Rectangle(leftPadding, groupTop + subHeight + titleGap, contentWidth, titleHeight)
            ' Fixes the paint order so the subtitle draws above the title wherever the two could
            ' meet.
            titleLabel.SendToBack()
            subLabel.BringToFront()
        End Sub

        ' Setting Size in the caller raises Resize, which lays the children out again at the final
        ' size.
        AddHandler tile.Resize, Sub() layoutTile()

        tile.Controls.Add(iconBox)
        tile.Controls.Add(subLabel)
        tile.Controls.Add(titleLabel)

        ' The child controls cover most of the tile, so they need the same handlers as the tile;
        ' otherwise clicks and hover on the text or icon would not reach the tile's behaviour.
        AddHandler tile.Click, AddressOf SectionTile_Click
        AddHandler iconBox.Click, AddressOf SectionTile_Click
        AddHandler titleLabel.Click, AddressOf SectionTile_Click
        AddHandler subLabel.Click, AddressOf SectionTile_Click

        AddHandler tile.MouseEnter, AddressOf SectionTile_MouseEnter
        AddHandler tile.MouseLeave, AddressOf SectionTile_MouseLeave

        AddHandler iconBox.MouseEnter, AddressOf SectionTile_MouseEnter
        AddHandler iconBox.MouseLeave, AddressOf SectionTile_MouseLeave

        AddHandler titleLabel.MouseEnter, AddressOf SectionTile_MouseEnter
        AddHandler titleLabel.MouseLeave, AddressOf SectionTile_MouseLeave

        AddHandler subLabel.MouseEnter, AddressOf SectionTile_MouseEnter
        AddHandler subLabel.MouseLeave, AddressOf SectionTile_MouseLeave

        ' Runs an initial layout at the panel's default size so the children have bounds even
        ' before the caller resizes the tile.
        layoutTile.Invoke()

        Return tile
    End Function


    ''' <summary>
    ''' Maps an action name to an image resource name. Several actions share one icon, for example
    ''' PULL_LOGS and FINGERPRINT_SYNC both use ic_download. An unmatched action leaves the name
    ''' empty and returns Nothing.
    ''' </summary>
    Private Function GetSectionTileImage(actionName As String) As Image
        Dim imageName As String = ""

        Select Case actionName
            Case "MANUAL_ATTENDANCE"
                imageName = "ic_import_students"

            Case "STUDENT_PERMISSION"
                imageName = "ic_student_permission"

            Case "PULL_LOGS"
                imageName = "ic_download"
            Case "REPORT", "REPORT_LATE_STUDENTS"
                imageName = "ic_report"

            Case "SHIFT_SETTINGS"
                imageName = "ic_shift"

            Case "SCHOOL_PERIODS"
                imageName = "ic_clock"


            Case "EXIT_GATE_VERIFICATION"
                imageName = "ic_exit_gate"

            Case "FINGERPRINT_DEVICES"
                imageName = "ic_devices"

            Case "STUDENT_FINGERPRINTS"
                imageName = "ic_fingerprint"

            Case "FINGERPRINT_SYNC"
                imageName = "ic_download"

            Case "PARENT_DRAVOVO_SYNC"
                imageName = "ic_groups"

            Case "FINGERPRINT_LOGS"
                imageName = "ic_logs"

            Case "MSG_TEMPLATES"
                imageName = "ic_templates"

            Case "MSG_UNIFIED_SEND"
                imageName = "ic_send"

            Case "MSG_LOGS"
                imageName = "ic_logs"

            Case "MSG_GROUPS"
                imageName = "ic_groups"

            Case "IMPORT_SCHOOL"
                imageName = "ic_import_school"

            Case "IMPORT_STUDENTS"
                imageName = "ic_import_students"

            Case "IMPORT_TEACHERS"
                imageName = "ic_import_teachers"

            Case "REPORT_STUDENTS"
                imageName = "ic_report_students"

            Case "REPORT_TEACHERS"
                imageName = "ic_report_teachers"

            Case "REPORT_ATTENDANCE"
                imageName = "ic_report_attendance"

            Case "REPORT_MESSAGES"
                imageName = "ic_report_messages"

            Case "REPORT_EXIT_GATE"
                imageName = "ic_report_attendance"

            Case "SCHOOL_INFO"
                imageName = "ic_import_school"

            Case "SETTINGS_WHATSAPP"
                imageName = "ic_settings_whatsapp"

            Case "SETTINGS_SYSTEM"
                imageName = "ic_settings_system"

            Case "USERS_MANAGEMENT"
                imageName = "ic_settings_system"

            Case "BACKUP"
                imageName = "ic_backup"

            Case "MSG_SYNC", "IMPORT_SYNC"
                imageName = "ic_sync"
        End Select

        If imageName = "" Then
            Return Nothing
        End If

        ' A failed lookup, or a resource that is not an Image (the cast throws in that case), is
        ' swallowed, and the tile is shown without an icon.
        Try
            Dim obj = My.Resources.ResourceManager.GetObject(imageName)
            If obj IsNot Nothing Then
                Return CType(obj, Image)
            End If
        Catch
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Shows the settings page as a white body panel below the header holding four tiles: three in
    ''' the first row and one beneath the right column. The body needs the container's final size,
    ''' which CreatePageContainer guarantees.
    ''' </summary>
    Private Sub ShowSettingsTiles()
        Dim pnlPageContainer As Panel = CreatePageContainer("إعداد المنصة", "إعدادات الربط والنظام والنسخ الاحتياطي وإدارة المستخدمين")
        pnlPageContainer.SuspendLayout()
        pnlPageContainer.BackColor = Color.FromArgb(245, 247, 250)

        Dim pnlSettingsTilesBody As New Panel()
        pnlSettingsTilesBody.Name = "pnlSettingsTilesBody"
        ' Top 145 leaves 20 px below the 125 px header. The width leaves 35 px margins on each
        ' side, and the height reserves 220 px for the header and the back button. For example, a
        ' 1000×600 container gives a 930×380 body.
        pnlSettingsTilesBody.Left = 35
        pnlSettingsTilesBody.Top = 145
        pnlSettingsTilesBody.Width = pnlPageContainer.Width - 70
        pnlSettingsTilesBody.Height = pnlPageContainer.Height - 220
        pnlSettingsTilesBody.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pnlSettingsTilesBody.BackColor = Color.White
        pnlSettingsTilesBody.BorderStyle = BorderStyle.None
        pnlSettingsTilesBody.RightToLeft = RightToLeft.Yes


        pnlPageContainer.Controls.Add(pnlSettingsTilesBody)


        pnlSettingsTilesBody.SuspendLayout()
        ' Tile width is measured on the body, not the container. With a 930 px body: (930 − 114) \
        ' 3 = 272.
        Dim tileWidth As Integer = GetResponsiveSectionTileWidth(pnlSettingsTilesBody)
        Dim tileHeight As Integer = 145
        Dim gapX As Integer = 22
        Dim firstRowY As Integer = 20
        ' The horizontal gap is reused as the vertical gap, so the second row starts at 20 + 145 +
        ' 22 = 187.
        Dim secondRowY As Integer = firstRowY + tileHeight + gapX

        Dim startX As Integer = 35
        ' Columns are counted leftwards from the right edge to suit right-to-left reading. With a
        ' 930 px body and 272 px tiles: right = 623, middle = 329, left = 35. When the width is
        ' not clamped, the left column therefore lands close to the 35 px margin.
        Dim rightCol As Integer = pnlSettingsTilesBody.Width - startX - tileWidth
        Dim middleCol As Integer = rightCol - tileWidth - gapX
        Dim leftCol As Integer = middleCol - tileWidth - gapX

        Dim pnlWhatsAppTile As Panel = CreateSectionTile("", "إعداد واتساب المدرسة", "واتساب الرسمي عبر Meta و WhatsApp Web", Color.FromArgb(0, 150, 136), "SETTINGS_WHATSAPP")
        Dim pnlSystemSettingsTile As Panel = CreateSectionTile("", "إعدادات النظام", "خيارات النظام العامة", Color.FromArgb(35, 45, 65), "SETTINGS_SYSTEM")
        Dim pnlBackupTile As Panel = CreateSectionTile("", "النسخ الاحتياطي", "حفظ نسخة احتياطية من البيانات", Color.FromArgb(123, 31, 162), "BACKUP")
        Dim pnlUsersTile As Panel = CreateSectionTile("", "المستخدمون", "إدارة حسابات المدرسة", Color.FromArgb(20, 78, 145), "USERS_MANAGEMENT")


        pnlWhatsAppTile.Size = New Size(tileWidth, tileHeight)
        pnlSystemSettingsTile.Size = New Size(tileWidth, tileHeight)
        pnlBackupTile.Size = New Size(tileWidth, tileHeight)
        pnlUsersTile.Size = New Size(tileWidth, tileHeight)

        pnlWhatsAppTile.Location = New Point(rightCol, firstRowY)
        pnlSystemSettingsTile.Location = New Point(middleCol, firstRowY)
        pnlBackupTile.Location = New Point(leftCol, firstRowY)
        pnlUsersTile.Location = New Point(rightCol, secondRowY)

        ' Anchoring Top and Right keeps each tile's distance from the right edge when the body
        ' resizes. Sizes and columns are computed only once, here.
        pnlWhatsAppTile.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlSystemSettingsTile.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlBackupTile.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlUsersTile.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        pnlSettingsTilesBody.Controls.Add(pnlWhatsAppTile)
        pnlSettingsTilesBody.Controls.Add(pnlSystemSettingsTile)
        pnlSettingsTilesBody.Controls.Add(pnlBackupTile)
        pnlSettingsTilesBody.Controls.Add(pnlUsersTile)
        pnlSettingsTilesBody.ResumeLayout()

        Dim btnBackSettingsTiles As Button = CreateStandardScreenBackButton("btnBackSettingsTiles")
        btnBackSettingsTiles.Left = 35
        ' Anchored bottom-left, the back button stays 60 px above the container's bottom edge as
        ' the window resizes.
        btnBackSettingsTiles.Top = pnlPageContainer.Height - 60
        btnBackSettingsTiles.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left

        AddHandler btnBackSettingsTiles.Click, Sub() btnBackToDashboard_Click()

        pnlPageContainer.Controls.Add(btnBackSettingsTiles)
        ' Brings the body and then the button to the front so that neither is hidden by the header
        ' or by each other.
        pnlSettingsTilesBody.BringToFront()
        btnBackSettingsTiles.BringToFront()
        pnlPageContainer.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Shows the reports page as a 3×2 grid of tiles placed directly on the container, without a
    ''' separate body panel. The tile width is therefore based on the full container width.
    ''' </summary>
    Private Sub ShowReportsTiles()
        Dim pnlPageContainer As Panel = CreatePageContainer("التقارير", "تقارير الطلاب والمعلمين والحضور والانصراف والرسائل وبوابة الخروج")
        pnlPageContainer.SuspendLayout()


        Dim tileWidth As Integer = GetResponsiveSectionTileWidth(pnlPageContainer)
        Dim tileHeight As Integer = 145
        Dim gapX As Integer = 22
        ' Row one starts at 155, leaving 30 px below the 125 px header; row two starts at 155 +
        ' 145 + 22 = 322.
        Dim firstRowY As Integer = 155
        Dim secondRowY As Integer = firstRowY + tileHeight + gapX


        Dim startX As Integer = 35
        ' For a 1000 px container the tile width clamps to 285, giving columns at x = 680, 373 and
        ' 66 from right to left.
        Dim rightCol As Integer = pnlPageContainer.Width - startX - tileWidth
        Dim midCol As Integer = rightCol - tileWidth - gapX
        Dim leftCol As Integer = midCol - tileWidth - gapX

        Dim pnlStudentsReportTile As Panel = CreateSectionTile("", "تقارير الطلاب", "تقارير بيانات الطلاب وأولياء الأمور", Color.FromArgb(52, 152, 219), "REPORT_STUDENTS")
        Dim pnlTeachersReportTile As Panel = CreateSectionTile("", "تقارير المعلمين", "تقارير بيانات المعلمين", Color.FromArgb(0, 130, 170), "REPORT_TEACHERS")
        Dim pnlAttendanceReportTile As Panel = CreateSectionTile("", "تقارير الحضور والانصراف", "الحضور والغياب والتأخير", Color.FromArgb(0, 150, 90), "REPORT_ATTENDANCE")
        Dim pnlMessagesReportTile As Panel = CreateSectionTile("", "تقارير الرسائل", "تقارير الإرسال وسجل الرسائل", Color.FromArgb(123, 31, 162), "REPORT_MESSAGES")
        Dim pnlExitGateReportTile As Panel = CreateSectionTile("", "تقارير بوابة الخروج", "خرج اليوم والمرفوضون والأذونات المستخدمة وغير المستخدمة", Color.FromArgb(230, 126, 34), "REPORT_EXIT_GATE")
        Dim pnlLateStudentsReportTile As Panel = CreateSectionTile("", "تقرير تأخر الطلاب", "تحليل التأخر حسب التاريخ والحصة والطالب", Color.FromArgb(198, 40, 40), "REPORT_LATE_STUDENTS")

        pnlStudentsReportTile.Size = New Size(tileWidth, tileHeight)
        pnlTeachersReportTile.Size = New Size(tileWidth, tileHeight)
        pnlAttendanceReportTile.Size = New Size(tileWidth, tileHeight)
        pnlMessagesReportTile.Size = New Size(tileWidth, tileHeight)
        pnlExitGateReportTile.Size = New Size(tileWidth, tileHeight)
        pnlLateStudentsReportTile.Size = New Size(tileWidth, tileHeight)


        pnlStudentsReportTile.Location = New Point(rightCol, firstRowY)
        pnlTeachersReportTile.Location = New Point(midCol, firstRowY)
        pnlAttendanceReportTile.Location = New Point(leftCol, firstRowY)
        pnlMessagesReportTile.Location = New Point(rightCol, secondRowY)
        pnlExitGateReportTile.Location = New Point(midCol, secondRowY)
        pnlLateStudentsReportTile.Location = New Point(leftCol, secondRowY)

        pnlStudentsReportTile.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlTeachersReportTile.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlAttendanceReportTile.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlMessagesReportTile.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlExitGateReportTile.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlLateStudentsReportTile.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        pnlPageContainer.Controls.Add(pnlStudentsReportTile)
        pnlPageContainer.Controls.Add(pnlTeachersReportTile)
        pnlPageContainer.Controls.Add(pnlAttendanceReportTile)
        pnlPageContainer.Controls.Add(pnlMessagesReportTile)
        pnlPageContainer.Controls.Add(pnlExitGateReportTile)
        pnlPageContainer.Controls.Add(pnlLateStudentsReportTile)

        Dim btnBackReportsTiles As Button = CreateStandardScreenBackButton("btnBackReportsTiles")
        btnBackReportsTiles.Left = 35
        ' Placed like the settings back button, 60 px above the container's bottom edge, and kept
        ' bottom-left by its anchor.
        btnBackReportsTiles.Top = pnlPageContainer.Height - 60
        btnBackReportsTiles.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left

        AddHandler btnBackReportsTiles.Click, Sub() btnBackToDashboard_Click()

        pnlPageContainer.Controls.Add(btnBackReportsTiles)
        btnBackReportsTiles.BringToFront()
        pnlPageContainer.ResumeLayout()
    End Sub
End Class
