' Provides the school-switch menu for multi-school activations, sidebar button styling,
' duplicate-phone handling for a grid, and the subscriptions page. The switch menu loads the
' available schools and keeps only those the device and the signed-in user may open. A click on an
' entry repeats those checks, prepares the school's database, makes it the active school, and then
' calls RefreshAfterComplexSchoolSwitch. That refresh collapses the sidebar, clears the cached
' subscription fields and reloads the dashboard for the new school. The subscriptions page draws
' three tabs into one shared panel; its platform tab reads the dashboardSubscription fields, which
' are reloaded before the page is built.
Imports System.Collections.Generic
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

#Region "Dashboard Subscription Info"

    ''' <summary>
    ''' Runs only for a multi-school activation. It builds a context menu of permitted schools and
    ''' opens it above the sidebar switch button; choosing a school is handled by
    ''' ComplexSchoolMenuItem_Click.
    ''' </summary>
    Private Sub SidebarSchoolSwitch_Click(sender As Object, e As EventArgs)
        If Not IsComplexActivation() Then Return

        Dim complexSchools As List(Of ComplexSchoolEntry) = Nothing

        Try
            ' A load failure shows the exception text and stops, so no menu opens with a partial
            ' list.
            complexSchools = LoadComplexSchools()
        Catch ex As Exception
            AppMsg.Error("تعذر تحميل مدارس المجمع من الجهاز الرئيسي:" & vbCrLf & ex.Message)
            Return
        End Try

        If ModuleConnection.IsSecondaryDevice Then
            ' A secondary device keeps only the schools it may access. The error text from the
            ' check is thrown away here, so blocked schools simply drop out of the list without a
            ' message.
            complexSchools = complexSchools.Where(
            Function(school)
                Dim err As String = ""
                Return ModuleConnection.CheckSecondaryDeviceSchoolAccess(
                    school.MinistryNumber, err)
            End Function).ToList()
        End If

        ' Checked before the user filter below, because that filter reads CurrentUser's UserID and
        ' RoleCode for each school.
        If SecurityManager.CurrentUser Is Nothing Then
            AppMsg.Warning("انتهت جلسة المستخدم. أعد تسجيل الدخول.")
            Return
        End If

        complexSchools = complexSchools.Where(
            Function(school)
                Dim userErr As String = ""
                Return FrmLogin.CheckComplexUserSchoolAccess(
                    SecurityManager.CurrentUser.UserID,
                    SecurityManager.CurrentUser.RoleCode,
                    school.MinistryNumber,
                    userErr)
            End Function).ToList()

        ' After both filters the list can be empty even when schools loaded; the menu is never
        ' shown with no school entries.
        If complexSchools.Count = 0 Then
            AppMsg.Warning("لا توجد مدارس مسموحة لهذا المستخدم على هذا الجهاز.")
            Return
        End If

        Dim selectMenu As New ContextMenuStrip()
        selectMenu.RightToLeft = RightToLeft.Yes
        selectMenu.Font = New Font("Cairo", 9.0F, FontStyle.Regular)
        selectMenu.ShowImageMargin = True
        selectMenu.BackColor = Color.White

        ' The active database name is trimmed and compared case-insensitively below, so " School1"
        ' and "school1" mark the same entry as current.
        Dim currentDbName As String = ModuleConnection.ActiveSchoolDatabase.Trim()

        ' The disabled header shows the current school as a caption that cannot be clicked.
        Dim headerItem As New ToolStripMenuItem()
        headerItem.Text = "المدرسة الحالية: " & GetActiveComplexStageDisplayName()
        headerItem.Enabled = False
        headerItem.Font = New Font("Cairo", 8.2F, FontStyle.Bold)
        headerItem.ForeColor = Color.FromArgb(90, 100, 115)
        selectMenu.Items.Add(headerItem)
        selectMenu.Items.Add(New ToolStripSeparator())

        For Each school In complexSchools
            Dim menuItem As New ToolStripMenuItem()
            menuItem.Text = school.StageName & "  —  " & school.SchoolName
            ' The Tag carries the whole ComplexSchoolEntry so the click handler can read its
            ' stage, name, ministry number and database without another lookup.
            menuItem.Tag = school
            menuItem.AutoSize = False
            menuItem.Width = 335
            menuItem.Height = 38
            menuItem.Font = New Font("Cairo", 9.0F, FontStyle.Regular)

            ' School.DatabaseName is not trimmed on this side, while the click handler trims both
            ' names before it compares them.
            If String.Equals(currentDbName, school.DatabaseName,
                             StringComparison.OrdinalIgnoreCase) Then
                menuItem.Checked = True
                menuItem.Font = New Font("Cairo", 9.0F, FontStyle.Bold)
                menuItem.ForeColor = Color.FromArgb(0, 130, 82)
            End If

            AddHandler menuItem.Click, AddressOf ComplexSchoolMenuItem_Click
            selectMenu.Items.Add(menuItem)
        Next

        selectMenu.Items.Add(New ToolStripSeparator())

        Dim addStageItem As New ToolStripMenuItem()
        addStageItem.Text = "+ إضافة مرحلة"
        selectMenu.Items.Add(addStageItem)
        ' This item does not go through ComplexSchoolMenuItem_Click. The refresh runs only when
        ' EnsureComplexSchoolSelected returns True.
        AddHandler addStageItem.Click,
            Sub(s, ev)
                If EnsureComplexSchoolSelected() Then RefreshAfterComplexSchoolSwitch()
            End Sub

        Dim closeItem As New ToolStripMenuItem()
        closeItem.Text = "إغلاق القائمة"
        closeItem.ForeColor = Color.FromArgb(100, 110, 125)
        selectMenu.Items.Add(closeItem)
        AddHandler closeItem.Click,
            Sub(s, ev)
                selectMenu.Close()
            End Sub

        ' The negative Y offset of the menu's preferred height places the menu's bottom edge at
        ' the button's top, so the menu opens upward. For example, a 300-pixel menu is shown at Y
        ' = -300 relative to the button.
        selectMenu.Show(btnSidebarSchoolSwitch, New Point(0, -selectMenu.PreferredSize.Height))
    End Sub

    ''' <summary>
    ''' The device and user checks are repeated here so the switch itself is gated, not only the
    ''' list that was built when the menu opened. Unlike the list filter, a failed check shows its
    ''' error text.
    ''' </summary>
    Private Sub ComplexSchoolMenuItem_Click(sender As Object, e As EventArgs)

        Dim selectedItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If selectedItem Is Nothing Then Return

        Dim selectedSchool As ComplexSchoolEntry =
            TryCast(selectedItem.Tag, ComplexSchoolEntry)
        If selectedSchool Is Nothing Then Return

        If ModuleConnection.IsSecondaryDevice Then
            Dim secondaryAccessError As String = ""
            If Not ModuleConnection.CheckSecondaryDeviceSchoolAccess(
                selectedSchool.MinistryNumber,
                secondaryAccessError) Then

                AppMsg.Warning(secondaryAccessError)
                Return
            End If
        End If

        If SecurityManager.CurrentUser Is Nothing Then
            AppMsg.Warning("يرجى تسجيل الدخول مجددًا.")
            Return
        End If

        Dim userAccessError As String = ""
        If Not FrmLogin.CheckComplexUserSchoolAccess(
            SecurityManager.CurrentUser.UserID,
            SecurityManager.CurrentUser.RoleCode,
            selectedSchool.MinistryNumber,
            userAccessError) Then

            AppMsg.Warning(userAccessError)
            Return
        End If

        Dim currentDbName As String = ModuleConnection.ActiveSchoolDatabase.Trim()

        ' Choosing the school that is already active does nothing: no database work, no refresh
        ' and no message.
        If Not String.Equals(currentDbName, selectedSchool.DatabaseName.Trim(),
                             StringComparison.OrdinalIgnoreCase) Then
            Try
                Me.Cursor = Cursors.WaitCursor

                ' The database is prepared before SetActiveSchool. If this call throws, the catch
                ' reports it and the active school stays unchanged.
                EnsureComplexSchoolDatabase(
                    selectedSchool.DatabaseName,
                    selectedSchool.SchoolName,
                    selectedSchool.MinistryNumber)

                ModuleConnection.SetActiveSchool(
                    selectedSchool.StageCode,
                    selectedSchool.SchoolName,
                    selectedSchool.MinistryNumber,
                    selectedSchool.DatabaseName)

                ' The success message appears only after the refresh has finished without an
                ' exception. The Finally restores the cursor on both paths.
                RefreshAfterComplexSchoolSwitch()
                AppMsg.Success(
                    "تم الانتقال إلى " & selectedSchool.StageName &
                    " - " & selectedSchool.SchoolName)

            Catch ex As Exception
                AppMsg.Error(
                    "تعذر تبديل المدرسة:" & vbCrLf & ex.Message)

            Finally
                Me.Cursor = Cursors.Default
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Snaps every accordion section to its collapsed state at once, without animation, so the new
    ''' school starts with a closed sidebar.
    ''' </summary>
    Private Sub CollapseSidebarAfterSchoolSwitch()
        If sidebarAccordionSections Is Nothing Then
            Return
        End If

        For Each panel In sidebarAccordionSections
            If panel IsNot Nothing AndAlso Not panel.IsDisposed Then

                Dim info =
                    TryCast(panel.Tag,
                            SidebarAccordionSectionInfo)

                If info IsNot Nothing Then

                    ' The timer is stopped first; otherwise a running expand animation could keep
                    ' changing the height after it is set below.
                    If info.AnimationTimer IsNot Nothing Then
                        info.AnimationTimer.Stop()
                    End If

                    info.IsExpanded = False
                    ' TargetHeight is set to the header height as well, so later animation logic
                    ' sees the section as already collapsed.
                    info.TargetHeight =
                        info.HeaderHeight

                    panel.Height = info.HeaderHeight

                    If info.ArrowLabel IsNot Nothing Then
                        info.ArrowLabel.Text = "◀"
                    End If

                    If info.AccentPanel IsNot Nothing Then
                        info.AccentPanel.Visible = False
                    End If

                    If info.HeaderButton IsNot Nothing Then
                        ' This is the same background colour StyleSidebarMenuButton gives to
                        ' normal buttons, so collapsed headers look like idle menu buttons.
                        info.HeaderButton.BackColor =
                            Color.FromArgb(20, 31, 56)
                    End If

                End If

            End If
        Next

        If sidebarAccordionHost IsNot Nothing AndAlso
           Not sidebarAccordionHost.IsDisposed Then

            ' Panel heights were changed directly, so the host lays out again to restack the
            ' sections.
            sidebarAccordionHost.PerformLayout()
        End If
    End Sub

    ''' <summary>
    ''' The order matters. The cache is reset before any reload so LoadSidebarSubscriptionInfo
    ''' cannot reuse the previous school's plan or limits.
    ''' </summary>
    Private Sub RefreshAfterComplexSchoolSwitch()

        CollapseSidebarAfterSchoolSwitch()

        platformSubscriptionCacheLoaded = False
        platformSubscriptionCachePlan = ""
        platformSubscriptionCacheStatusCode = ""
        platformSubscriptionCacheEndDate = Nothing
        platformSubscriptionCacheMaxStudents = 0
        platformSubscriptionCacheMaxUsers = 0
        dashboardSubscriptionAvailable = False

        ' Layout is suspended while the old page's controls are removed so they are not laid out
        ' one by one; the Finally resumes layout even if clearing throws.
        If pnlMainContent IsNot Nothing Then
            pnlMainContent.SuspendLayout()
            Try
                ClearMainContent()
            Finally
                pnlMainContent.ResumeLayout(True)
            End Try
        End If

        ' Device registration, session setup and subscription loading need a working connection to
        ' the new school. If the test fails, the sidebar shows an unavailable message instead.
        If DbHelper.TestConnection() Then
            RegisterCurrentSchoolDevice()

            If Not ModuleConnection.IsSecondaryDevice Then
                ' Only the primary device starts the messaging session for the school.
                InitializeWhatsAppSchoolSession()
            End If

            LoadSidebarSubscriptionInfo()
        Else
            ShowSidebarSubscriptionUnavailable(
                "تعذر الاتصال بقاعدة المدرسة المختارة")
        End If

        ' These calls run whether or not the connection test passed, so the header, status bar and
        ' switch button text always reflect the newly selected school.
        LoadTotalStudents()
        UpdateStatusBar()
        SetupHeaderSchoolInfo()
        UpdateSidebarSchoolSwitchButtonText()
        ShowWelcomeScreen()
    End Sub

    ''' <summary>
    ''' Moves the close button to the sidebar's bottom edge, 6 pixels in from each side, and keeps
    ''' it there through resizes.
    ''' </summary>
    Private Sub StyleSidebarCloseButton()
        If btnCloseApp IsNot Nothing Then
            StyleSidebarMenuButton(btnCloseApp, 36)
            btnCloseApp.Parent = pnlSidebar
            btnCloseApp.Left = 6
            btnCloseApp.Width = pnlSidebar.ClientSize.Width - 12
            ' The button sits 12 pixels above the bottom but never above Y 110. With a 600-pixel
            ' sidebar and a 36-pixel button, Top = 552; with a 140-pixel sidebar it stays at 110.
            btnCloseApp.Top = Math.Max(110,
                pnlSidebar.ClientSize.Height - btnCloseApp.Height - 12)
            btnCloseApp.Anchor =
                AnchorStyles.Bottom Or
                AnchorStyles.Left Or
                AnchorStyles.Right
            btnCloseApp.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Gives a button the flat dark sidebar look with a fixed height; the caller still sets
    ''' position and width.
    ''' </summary>
    Private Sub StyleSidebarMenuButton(btn As Button, btnHeight As Integer)
        If btn IsNot Nothing Then

            btn.AutoSize = False
            btn.Dock = DockStyle.None
            btn.Height = btnHeight
            btn.FlatStyle = FlatStyle.Flat
            btn.FlatAppearance.BorderSize = 0

            btn.FlatAppearance.MouseDownBackColor =
                Color.FromArgb(33, 49, 82)

            btn.FlatAppearance.MouseOverBackColor =
                Color.FromArgb(28, 42, 72)

            btn.BackColor = Color.FromArgb(20, 31, 56)
            btn.ForeColor = Color.White
            btn.Font = New Font("Cairo", 9.0F, FontStyle.Bold)
            ' Right-to-left is turned off, so right alignment plus the 18-pixel right padding
            ' produce right-aligned text without mirroring the button.
            btn.RightToLeft = RightToLeft.No
            btn.TextAlign = ContentAlignment.MiddleRight
            btn.Padding = New Padding(0, 0, 18, 0)
            btn.Cursor = Cursors.Hand
            btn.UseVisualStyleBackColor = False

        End If
    End Sub

    ''' <summary>
    ''' Two passes over the grid: the first counts each trimmed, non-empty phone value, and the
    ''' second restyles cells by those counts. Grids without a PhoneNumber column are left alone.
    ''' </summary>
    Private Sub HighlightDuplicatePhoneNumbers(dgv As DataGridView)

        If dgv Is Nothing Then

            Return

        End If

        If Not dgv.Columns.Contains("PhoneNumber") Then

            Return

        End If

        ' Keys use the dictionary's default exact, case-sensitive comparison after trimming, so "
        ' 0501 " and "0501" count as one value, while differently formatted numbers count as
        ' separate values.
        Dim phoneCounts As New Dictionary(Of String, Integer)

        For Each r As DataGridViewRow In dgv.Rows

            ' The grid's new-row placeholder is skipped in both passes so it never adds to or
            ' reads from the counts.
            If Not r.IsNewRow Then

                Dim phone As String = ""

                If r.Cells("PhoneNumber").Value IsNot Nothing Then

                    phone =
                        r.Cells("PhoneNumber").Value.ToString().Trim()

                End If

                If phone <> "" Then

                    If phoneCounts.ContainsKey(phone) Then

                        phoneCounts(phone) += 1

                    Else

                        phoneCounts.Add(phone, 1)

                    End If

                End If

            End If

        Next

        For Each r As DataGridViewRow In dgv.Rows

            If Not r.IsNewRow Then

                Dim phone As String = ""

                If r.Cells("PhoneNumber").Value IsNot Nothing Then

                    phone =
                        r.Cells("PhoneNumber").Value.ToString().Trim()

                End If

                ' Only empty or unique values get the plain small style. For values "0501",
                ' "0501", "0502", the two "0501" cells keep whatever style they had, and the
                ' "0502" cell is reset.
                If phone = "" OrElse
                   Not phoneCounts.ContainsKey(phone) OrElse
                   phoneCounts(phone) <= 1 Then

                    r.Cells("PhoneNumber").Style.ForeColor =
                        Color.FromArgb(35, 45, 65)

                    r.Cells("PhoneNumber").Style.Font =
                        New Font(
                            "Cairo",
                            7.0F,
                            FontStyle.Regular)

                End If

            End If

        Next

    End Sub

#End Region

#Region "Subscriptions & Services"

    ''' <summary>
    ''' Builds the subscriptions page as a tabbed panel with a back button at the bottom.
    ''' </summary>
    Private Sub ShowSubscriptionsPage()

        ' This runs first so the dashboardSubscription fields read by BuildPlatformSubscriptionTab
        ' are current for the active school.
        LoadSidebarSubscriptionInfo()

        Dim page As Panel =
            CreatePageContainer(
                "الاشتراكات والخدمات",
                "إدارة اشتراك المنصة وخدمات الرسائل النصية وواتساب")

        page.SuspendLayout()

        ' Leaves 28 pixels on each side and starts at Y 118. The bottom 64 pixels (182 - 118) stay
        ' free for the back button, which is placed at page.Height - 58.
        Dim contentHost As New Panel With {
            .Left = 28,
            .Top = 118,
            .Width = page.Width - 56,
            .Height = page.Height - 182,
            .Anchor = AnchorStyles.Top Or
                      AnchorStyles.Bottom Or
                      AnchorStyles.Left Or
                      AnchorStyles.Right,
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.None,
            .RightToLeft = RightToLeft.No
        }

        page.Controls.Add(contentHost)

        Dim tabsPanel As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 50,
            .BackColor = Color.White,
            .Padding = New Padding(14, 6, 14, 6)
        }

        Dim tabsTable As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .RightToLeft = RightToLeft.Yes
        }

        ' The three percentages add up to 100. Because the table is right-to-left, column 0 (the
        ' platform tab) is drawn rightmost.
        tabsTable.ColumnStyles.Add(
            New ColumnStyle(SizeType.Percent, 33.333F))
        tabsTable.ColumnStyles.Add(
            New ColumnStyle(SizeType.Percent, 33.333F))
        tabsTable.ColumnStyles.Add(
            New ColumnStyle(SizeType.Percent, 33.334F))

        Dim btnPlatformTab As Button =
            CreateSubscriptionTabButton("اشتراك المنصة")

        Dim btnSmsTab As Button =
            CreateSubscriptionTabButton("الرسائل النصية SMS")

        Dim btnWhatsAppTab As Button =
            CreateSubscriptionTabButton("واتساب")

        tabsTable.Controls.Add(btnPlatformTab, 0, 0)
        tabsTable.Controls.Add(btnSmsTab, 1, 0)
        tabsTable.Controls.Add(btnWhatsAppTab, 2, 0)

        tabsPanel.Controls.Add(tabsTable)

        Dim contentPanel As New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(250, 251, 253),
            .Padding = New Padding(10, 8, 10, 8)
        }

        ' One closure shared by the three tab buttons and the first render. The tab keys must
        ' match exactly; any key other than PLATFORM or SMS falls into the last pending-service
        ' branch.
        Dim renderTab As Action(Of String) =
            Sub(tabName As String)

                contentPanel.SuspendLayout()

                Try
                    ' The previous tab's controls are removed before the new ones are added, so
                    ' only one tab's content is ever in the panel.
                    contentPanel.Controls.Clear()

                    ' All three buttons are updated on each render, so exactly one button looks
                    ' selected whichever tab was chosen.
                    ApplySubscriptionTabState(
                        btnPlatformTab,
                        tabName = "PLATFORM")

                    ApplySubscriptionTabState(
                        btnSmsTab,
                        tabName = "SMS")

                    ApplySubscriptionTabState(
                        btnWhatsAppTab,
                        tabName = "WHATSAPP")

                    If tabName = "PLATFORM" Then

                        BuildPlatformSubscriptionTab(
                            contentPanel)

                    Else

                        Dim pendingTextValue As String

                        If tabName = "SMS" Then

                            pendingTextValue =
                                "خدمة الرسائل النصية SMS غير متاحة في الإصدارات السابقة۔ سيُعلن عنها في المنتج."

                        Else

                            pendingTextValue =
                                "خدمة واتساب غير متاحة في الإصدارات الملحة. سيُعلن عنها في المنتج."

                        End If

                        contentPanel.Controls.Add(
                            CreatePendingServiceTab(
                                pendingTextValue))

                    End If

                Finally
                    contentPanel.ResumeLayout(True)
                End Try

            End Sub

        AddHandler btnPlatformTab.Click,
            Sub() renderTab.Invoke("PLATFORM")

        AddHandler btnSmsTab.Click,
            Sub() renderTab.Invoke("SMS")

        AddHandler btnWhatsAppTab.Click,
            Sub() renderTab.Invoke("WHATSAPP")

        ' The Fill panel is added before the Top panel. Docking handles the last-added control
        ' first, so the tab strip takes its 50-pixel band and the content panel fills what
        ' remains.
        contentHost.Controls.Add(contentPanel)
        contentHost.Controls.Add(tabsPanel)

        Dim btnBack As Button =
            CreateStandardScreenBackButton("btnBackSubscriptions")

        btnBack.Left = 35
        btnBack.Top = page.Height - 58
        btnBack.Anchor =
            AnchorStyles.Bottom Or
            AnchorStyles.Left

        AddHandler btnBack.Click,
            Sub()
                btnBackToDashboard_Click()
            End Sub

        page.Controls.Add(btnBack)

        ' Both controls are raised in the page's z-order so they draw above the page's other
        ' controls.
        contentHost.BringToFront()
        btnBack.BringToFront()

        ' Shows the platform tab at first and sets the initial button colours before layout
        ' resumes.
        renderTab.Invoke("PLATFORM")

        page.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Tab buttons fill their table cell with a 5-pixel gap on each side; colours are left to
    ''' ApplySubscriptionTabState.
    ''' </summary>
    Private Function CreateSubscriptionTabButton(
            textValue As String) As Button

        Dim tabButton As New Button With {
            .Text = textValue,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(5, 0, 5, 0),
            .Font = New Font("Cairo", 9.0F, FontStyle.Bold),
            .FlatStyle = FlatStyle.Flat
        }

        tabButton.FlatAppearance.BorderSize = 0
        tabButton.Cursor = Cursors.Hand
        tabButton.RightToLeft = RightToLeft.Yes

        Return tabButton
    End Function

    ''' <summary>
    ''' The selected tab gets a dark fill with white text; the others get a light fill with grey
    ''' text.
    ''' </summary>
    Private Sub ApplySubscriptionTabState(
            btn As Button,
            selected As Boolean)

        If btn Is Nothing Then Return

        If selected Then

            btn.BackColor =
                Color.FromArgb(8, 31, 78)

            btn.ForeColor =
                Color.White

        Else

            btn.BackColor =
                Color.FromArgb(241, 245, 250)

            btn.ForeColor =
                Color.FromArgb(55, 70, 95)

        End If

    End Sub

    ''' <summary>
    ''' Builds the platform subscription card, the payment card and a note from the cached dashboard
    ''' fields, then lays them out responsively.
    ''' </summary>
    Private Sub BuildPlatformSubscriptionTab(
            host As Panel)

        If host Is Nothing Then Return

        ' When the subscription could not be read, fixed placeholder texts replace the plan and
        ' the status.
        Dim planTextValue As String =
            If(dashboardSubscriptionAvailable,
               dashboardSubscriptionPlan,
               "غير متوفر").Trim()

        Dim statusTextValue As String =
            If(dashboardSubscriptionAvailable,
               dashboardSubscriptionStatus,
               "تعذر قراءة حالة الاشتراك").Trim()

        Dim studentsUsed As Integer = 0
        Dim studentsMax As Integer = 0
        Dim usersUsed As Integer = 0
        Dim usersMax As Integer = 0

        ' The four counters start at 0, and whatever values the parser leaves in them are passed
        ' to the usage boxes below.
        ParseSubscriptionLimits(
            dashboardSubscriptionLimits,
            studentsUsed,
            studentsMax,
            usersUsed,
            usersMax)

        ' The bullet character and any trailing remaining-days phrase are removed, so a status
        ' shaped like "● X — <word> 12 <unit>" shows only "X" in the status metric.
        Dim statusShortText As String =
            statusTextValue.Replace("●", "").Trim()

        statusShortText =
            System.Text.RegularExpressions.Regex.Replace(
                statusShortText,
                "\s*[—-]\s*متبقي.*$",
                "").Trim()

        If statusShortText = "" Then
            statusShortText = "-"
        End If

        Dim remainingDaysText As String = "-"
        ' This match is made on the original status text. In the example above, the captured
        ' digits "12" become the remaining-days metric together with the unit word; without a
        ' match the metric shows "-".
        Dim remainingMatch =
            System.Text.RegularExpressions.Regex.Match(
                statusTextValue,
                "متبقي\s+(\d+)\s+يوم")

        If remainingMatch.Success Then
            remainingDaysText =
                remainingMatch.Groups(1).Value & " يوم"
        End If

        Dim tabHostPanel As New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.Transparent,
            .RightToLeft = RightToLeft.No,
            .AutoScroll = False
        }

        Dim tabHeader As Panel =
            CreateCompactSubscriptionHeader(
                "اشتراك المنصة",
                "ملخص الباقة الحالية والحالة وحدود الاستخدام",
                Color.FromArgb(0, 150, 90))

        Dim currentCard As New Panel With {
            .BackColor = Color.White,
            .RightToLeft = RightToLeft.No
        }

        ApplySubscriptionRoundedPanel(
            currentCard,
            11,
            Color.FromArgb(195, 202, 212))

        Dim headerLabel As New Label With {
            .Text = "الاشتراك الحالي"
        }
        headerLabel.SetBounds(14, 6, 300, 25)
        headerLabel.Anchor =
            AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        headerLabel.Font = New Font("Cairo", 9.4F, FontStyle.Bold)
        headerLabel.ForeColor = Color.FromArgb(8, 31, 78)
        headerLabel.TextAlign = ContentAlignment.MiddleRight
        headerLabel.RightToLeft = RightToLeft.No

        Dim metricPlan As Panel =
            CreateCompactPlatformMetric(
                "الباقة",
                planTextValue,
                Color.FromArgb(0, 145, 100))

        Dim metricStatus As Panel =
            CreateCompactPlatformMetric(
                "الحالة",
                statusShortText,
                dashboardSubscriptionStatusColor)

        Dim metricRemaining As Panel =
            CreateCompactPlatformMetric(
                "المدة المتبقية",
                remainingDaysText,
                Color.FromArgb(8, 31, 78))

        Dim usageHeader As New Label With {
            .Text = "الاستخدام"
        }
        usageHeader.SetBounds(14, 91, 300, 20)
        usageHeader.Anchor =
            AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        usageHeader.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        usageHeader.ForeColor = Color.FromArgb(8, 31, 78)
        usageHeader.TextAlign = ContentAlignment.MiddleRight
        usageHeader.RightToLeft = RightToLeft.No

        Dim usageStudents As Panel =
            CreateCompactPlatformUsage(
                "الطلاب",
                studentsUsed,
                studentsMax,
                Color.FromArgb(97, 57, 190))

        Dim usageUsers As Panel =
            CreateCompactPlatformUsage(
                "المستخدمون",
                usersUsed,
                usersMax,
                Color.FromArgb(245, 124, 0))

        currentCard.Controls.Add(headerLabel)
        currentCard.Controls.Add(metricPlan)
        currentCard.Controls.Add(metricStatus)
        currentCard.Controls.Add(metricRemaining)
        currentCard.Controls.Add(usageHeader)
        currentCard.Controls.Add(usageStudents)
        currentCard.Controls.Add(usageUsers)

        Dim paymentCard As New Panel With {
            .BackColor = Color.White,
            .RightToLeft = RightToLeft.No
        }

        ApplySubscriptionRoundedPanel(
            paymentCard,
            11,
            Color.FromArgb(190, 205, 225))

        ' The 4-pixel strip is docked to the card's right edge; BringToFront below places it ahead
        ' of the other children in the docking order.
        Dim accentStrip As New Panel With {
            .Dock = DockStyle.Right,
            .Width = 4,
            .BackColor = Color.FromArgb(35, 120, 235)
        }

        Dim paymentHeader As New Label With {
            .Text = "طرق الدفع"
        }
        paymentHeader.SetBounds(14, 8, 240, 27)
        paymentHeader.Anchor =
            AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        paymentHeader.Font = New Font("Cairo", 9.4F, FontStyle.Bold)
        paymentHeader.ForeColor = Color.FromArgb(8, 31, 78)
        paymentHeader.TextAlign = ContentAlignment.MiddleRight
        paymentHeader.RightToLeft = RightToLeft.No

        Dim paymentBox As New Panel
        paymentBox.SetBounds(14, 42, 240, 90)
        paymentBox.Anchor =
            AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ApplySubscriptionRoundedPanel(
            paymentBox,
            9,
            Color.FromArgb(205, 220, 240))
        paymentBox.BackColor = Color.FromArgb(245, 249, 255)

        Dim paymentTitle As New Label With {
            .Text = "الدفع غير متوفر حاليًا",
            .Dock = DockStyle.Top,
            .Height = 38,
            .Font = New Font("Cairo", 8.7F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(8, 31, 78),
            .TextAlign = ContentAlignment.BottomCenter,
            .RightToLeft = RightToLeft.No
        }

        Dim paymentNote As New Label With {
            .Text = "سيتم ربط الدفع الإلكتروني بعد اعتماد المتجر.",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(12, 3, 12, 8),
            .Font = New Font("Cairo", 7.3F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(90, 105, 125),
            .TextAlign = ContentAlignment.TopCenter,
            .RightToLeft = RightToLeft.No
        }

        ' Fill is added before Top again, so the title takes the top 38 pixels of the box and the
        ' note fills the rest.
        paymentBox.Controls.Add(paymentNote)
        paymentBox.Controls.Add(paymentTitle)

        paymentCard.Controls.Add(paymentHeader)
        paymentCard.Controls.Add(paymentBox)
        paymentCard.Controls.Add(accentStrip)

        accentStrip.BringToFront()

        Dim noteLabel As Panel =
            CreateCompactSubscriptionNote(
                "تتحدث بيانات الاشتراك تلقائيًا، وتبقى بيانات المدرسة محفوظة عند انتهاء الاشتراك.",
                Color.FromArgb(247, 249, 252),
                Color.FromArgb(80, 95, 115),
                Color.FromArgb(215, 220, 228))

        Dim btnFeatures As New Button With {
            .Text = "عرض الباقات والاشتراك",
            .Height = 33,
            .Font = New Font("Cairo", 8.5F, FontStyle.Bold),
            .BackColor = Color.FromArgb(18, 102, 227),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand
        }

        btnFeatures.FlatAppearance.BorderSize = 0

        AddHandler btnFeatures.Click,
            Sub()
                ShowPlatformPlansDialog()
            End Sub

        paymentCard.Controls.Add(btnFeatures)

        tabHostPanel.Controls.Add(tabHeader)
        tabHostPanel.Controls.Add(currentCard)
        tabHostPanel.Controls.Add(paymentCard)
        tabHostPanel.Controls.Add(noteLabel)

        ' Every child position is derived from the host's current width. The action runs on every
        ' resize and once after the panel is added to its host.
        Dim layoutAction As Action =
            Sub()

                Dim w As Integer =
                    tabHostPanel.ClientSize.Width

                ' Stacked layout is used below about 775 pixels. For example, w = 700 gives 686 <
                ' 760 (stacked), and w = 800 gives 784 (two columns).
                Dim compactWidth As Boolean =
                    w * 0.98 < 760

                ' The header spans the full width above the cards that start at y 74.
                tabHeader.SetBounds(0, 0, w, 62)

                If compactWidth Then

                    ' In stacked layout the cards follow each other with no gap: 74 + 180 = 254
                    ' for the payment card and 254 + 150 = 404 for the note.
                    currentCard.Location =
                        New Point(0, 74)

                    currentCard.Size =
                        New Size(w, 180)

                    paymentCard.Location =
                        New Point(0, 254)

                    paymentCard.Size =
                        New Size(w, 150)

                    noteLabel.Location =
                        New Point(0, 404)

                    noteLabel.Size =
                        New Size(w, 54)

                Else

                    Dim gap As Integer = 12

                    ' For w = 1000, cardWidth = CInt(988 / 2) = 494, so the current card starts at
                    ' X 506. CInt rounds halves to even, so w = 1001 also gives 494.
                    Dim cardWidth As Integer =
                        CInt((w - gap) / 2)

                    currentCard.Location =
                        New Point(cardWidth + gap, 74)

                    currentCard.Size =
                        New Size(cardWidth, 180)

                    paymentCard.Location =
                        New Point(0, 186)

                    paymentCard.Size =
                        New Size(cardWidth, 150)

                    noteLabel.Location =
                        New Point(0, 346)

                    noteLabel.Size =
                        New Size(w, 46)

                End If

                ' Inside the current card: the three metrics in one row, the two usage boxes
                ' under the usage caption. Inside the payment card: the plans button on the
                ' left of the title row.
                Dim cw As Integer = currentCard.ClientSize.Width
                ' Three metrics share the width with 8-pixel gaps and 14-pixel edges. For cw =
                ' 500, mw = 152, giving X = 14, 174 and 334, with the plan metric rightmost.
                Dim mw As Integer = (cw - 44) \ 3
                ' Two usage boxes with the same margins. For cw = 500, uw = 232, so users sit at X
                ' 14 and students at X 254.
                Dim uw As Integer = (cw - 36) \ 2

                headerLabel.Width = cw - 28
                metricPlan.SetBounds(30 + mw * 2, 34, mw, 54)
                metricStatus.SetBounds(22 + mw, 34, mw, 54)
                metricRemaining.SetBounds(14, 34, mw, 54)
                usageHeader.SetBounds(14, 92, cw - 28, 20)
                usageStudents.SetBounds(22 + uw, 114, uw, 56)
                usageUsers.SetBounds(14, 114, uw, 56)

                Dim pw As Integer = paymentCard.ClientSize.Width

                ' The header starts at X 200, right of the 180-pixel button that spans X 14 to
                ' 194. For pw = 494, the header is 276 pixels wide.
                paymentHeader.SetBounds(200, 8, pw - 218, 27)
                paymentBox.Width = pw - 32
                btnFeatures.SetBounds(14, 6, 180, 33)

            End Sub

        AddHandler tabHostPanel.Resize,
            Sub(snd, arg) layoutAction.Invoke()

        host.Controls.Add(tabHostPanel)

        ' The first layout runs after the panel is added to the host, so its width already
        ' reflects the host's docked size.
        layoutAction.Invoke()

    End Sub

#End Region

End Class
