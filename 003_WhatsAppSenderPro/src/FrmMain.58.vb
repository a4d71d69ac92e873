' Builds and drives the attendance shift-settings screen and stores its schedule in a SQL Server
' table of per-day rules. The display routine first makes sure the table exists, then loads the
' stored rules. It builds a common row seeded from day 0, a five-row grid for days 0 to 4, and an
' action bar. Event lambdas keep the common fields, the day rows and their enabled state in step.
' Saving builds one rule per grid row, checks each with the validator and stops at the first
' invalid row. A valid set goes to SaveAttendanceShiftRules before returning to the attendance
' tiles. The table routine either checks for the table on a secondary device or creates and seeds
' it with seven day rows.
Imports System.Data.SqlClient

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ' =========================================================================
    ' 🧠 Shift Settings UI
    ' =========================================================================
    Private Sub ShowShiftSettings()
        ' This runs before loading so that LoadAttendanceShiftRules reads a table that exists. On
        ' a secondary device it throws if the table is absent, and then no page is built.
        EnsureAttendanceShiftSettingsTable()
        ' The list is kept for the whole method. The save handler looks in it again to carry over
        ' each day's checkout and shift-end times, which this screen does not edit.
        Dim rules As List(Of FrmMain.AttendanceShiftRule) = LoadAttendanceShiftRules()
        ' CreatePageContainer returns the page panel, and it may already hold a header control
        ' named pnlPageHeader. Layout is suspended until every child has been added and is resumed
        ' at the end of the method.
        Dim page As System.Windows.Forms.Panel = CreatePageContainer("إعدادات الدوام", "تحديد أوقات الحضور والتأخر واعتماد الغياب لكل يوم دراسي")
        page.SuspendLayout()
        page.BackColor = System.Drawing.Color.FromArgb(247, 249, 252)
        page.AutoScroll = False

        ' If the container added a header, it is taken out of the page and moved into row 0 of the
        ' root table. That way one TableLayoutPanel owns the whole page area rather than two
        ' docked siblings.
        Dim sharedHeader As System.Windows.Forms.Control = page.Controls("pnlPageHeader")

        Dim shellLayout As New System.Windows.Forms.TableLayoutPanel()
        shellLayout.Name = "tblShiftSettingsRoot"
        shellLayout.Dock = System.Windows.Forms.DockStyle.Fill
        shellLayout.Margin = New System.Windows.Forms.Padding(0)
        shellLayout.Padding = New System.Windows.Forms.Padding(0)
        shellLayout.BackColor = System.Drawing.Color.FromArgb(247, 249, 252)
        shellLayout.RightToLeft = System.Windows.Forms.RightToLeft.No
        shellLayout.ColumnCount = 1
        shellLayout.RowCount = 2
        shellLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0F))
        ' Row 0 is a fixed 125 pixels for the moved header. Row 1 takes all the remaining height
        ' for the content.
        shellLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 125.0F))
        shellLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0F))

        ' When no header exists, row 0 of the shell still takes its 125 pixels but is left empty.
        If Not sharedHeader Is Nothing Then
            page.Controls.Remove(sharedHeader)
            sharedHeader.Dock = System.Windows.Forms.DockStyle.Fill
            sharedHeader.Margin = New System.Windows.Forms.Padding(0)
            shellLayout.Controls.Add(sharedHeader, 0, 0)
        End If

        Dim contentLayout As New System.Windows.Forms.TableLayoutPanel()
        contentLayout.Dock = System.Windows.Forms.DockStyle.Fill
        contentLayout.Margin = New System.Windows.Forms.Padding(0)
        contentLayout.Padding = New System.Windows.Forms.Padding(18, 6, 18, 10)
        contentLayout.BackColor = System.Drawing.Color.FromArgb(247, 249, 252)
        contentLayout.RightToLeft = System.Windows.Forms.RightToLeft.No
        contentLayout.ColumnCount = 1
        contentLayout.RowCount = 5
        contentLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0F))
        ' The three cards get fixed heights of 118 and 62 pixels, with 8-pixel gaps between them.
        ' The day grid in row 2 absorbs any extra or missing height when the window is resized.
        contentLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 118.0F))
        contentLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 8.0F))
        contentLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0F))
        contentLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 8.0F))
        contentLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 62.0F))

        ' The common card, the days card and the action card are all AttendanceSurfacePanel
        ' instances with the same white fill, border colour, 0.8 border width and 13 radius.
        Dim commonPanel As New FrmMain.AttendanceSurfacePanel()
        commonPanel.Dock = System.Windows.Forms.DockStyle.Fill
        commonPanel.Margin = New System.Windows.Forms.Padding(0)
        commonPanel.Padding = New System.Windows.Forms.Padding(12, 8, 12, 8)
        commonPanel.BackColor = System.Drawing.Color.White
        commonPanel.BorderColor = System.Drawing.Color.FromArgb(8, 31, 78)
        commonPanel.BorderWidth = 0.8F
        commonPanel.CornerRadius = 13

        Dim commonLayout As New System.Windows.Forms.TableLayoutPanel()
        commonLayout.Dock = System.Windows.Forms.DockStyle.Fill
        commonLayout.Margin = New System.Windows.Forms.Padding(0)
        commonLayout.Padding = New System.Windows.Forms.Padding(0)
        commonLayout.BackColor = System.Drawing.Color.Transparent
        commonLayout.RightToLeft = System.Windows.Forms.RightToLeft.No
        commonLayout.ColumnCount = 1
        commonLayout.RowCount = 2
        commonLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0F))
        commonLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0F))
        commonLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0F))

        Dim commonHeaderShell As New System.Windows.Forms.Panel()
        commonHeaderShell.Dock = System.Windows.Forms.DockStyle.Fill
        commonHeaderShell.Margin = New System.Windows.Forms.Padding(0)
        commonHeaderShell.BackColor = System.Drawing.Color.Transparent
        commonHeaderShell.RightToLeft = System.Windows.Forms.RightToLeft.No

        Dim commonTitle As New System.Windows.Forms.Label()
        commonTitle.Dock = System.Windows.Forms.DockStyle.Right
        commonTitle.Width = 250
        commonTitle.Text = "الإعداد الموحد للأيام الدراسية"
        commonTitle.Font = New System.Drawing.Font("Cairo", 9.2F, System.Drawing.FontStyle.Bold)
        commonTitle.ForeColor = System.Drawing.Color.FromArgb(8, 31, 78)
        commonTitle.TextAlign = System.Drawing.ContentAlignment.MiddleRight

        Dim unifyShiftChk As New System.Windows.Forms.CheckBox()
        unifyShiftChk.Dock = System.Windows.Forms.DockStyle.Left
        unifyShiftChk.Width = 270
        unifyShiftChk.Text = "تطبيق نفس الوقت على جميع الأيام"
        unifyShiftChk.Font = New System.Drawing.Font("Cairo", 8.0F, System.Drawing.FontStyle.Bold)
        unifyShiftChk.ForeColor = System.Drawing.Color.FromArgb(55, 65, 80)
        unifyShiftChk.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        unifyShiftChk.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        ' The checkbox starts unchecked, so the day rows begin in per-day mode. This matches the
        ' False passed to UpdateShiftDayEditorEnabled when each row is built.
        unifyShiftChk.Checked = False
        commonHeaderShell.Controls.Add(commonTitle)

        Dim commonStack As New System.Windows.Forms.FlowLayoutPanel()
        commonStack.Dock = System.Windows.Forms.DockStyle.Fill
        commonStack.Margin = New System.Windows.Forms.Padding(0)
        commonStack.Padding = New System.Windows.Forms.Padding(0)
        ' With right-to-left flow, the first control added sits at the far right. The fields
        ' therefore read from the right as start time, late grace, absence cutoff, and then the
        ' checkbox block. WrapContents is off, so they stay on one line.
        commonStack.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        commonStack.WrapContents = False
        commonStack.AutoScroll = False
        commonStack.BackColor = System.Drawing.Color.Transparent
        commonStack.RightToLeft = System.Windows.Forms.RightToLeft.No

        ' The common fields are seeded from the stored rule for day 0, the first matching entry in
        ' the list. Day 0 is also the first grid row, so both start with the same values.
        Dim commonRule As FrmMain.AttendanceShiftRule = Nothing
        For Each candidateRule As FrmMain.AttendanceShiftRule In rules
            If candidateRule.DayOfWeekNumber = 0 Then
                commonRule = candidateRule
                Exit For
            End If
        Next

        ' If day 0 has no stored row, the default rule for day 0 supplies the initial common
        ' values.
        If commonRule Is Nothing Then commonRule = CreateDefaultAttendanceShiftRule(0)

        ' These three controls are the sources for unified mode. The sync lambda copies them into
        ' the rows, and the save handler reads them directly when the checkbox is checked.
        Dim nTime As System.Windows.Forms.DateTimePicker = CreateShiftTimePicker(commonRule.StartTime)
        Dim nGrace As System.Windows.Forms.NumericUpDown = CreateShiftMinutesBox(commonRule.LateGraceMinutes)
        Dim nCutoff As System.Windows.Forms.DateTimePicker = CreateShiftTimePicker(commonRule.AbsenceCutoffTime)
        commonStack.Controls.Add(CreateShiftFieldPanel("بداية الحضور", nTime, 130))
        commonStack.Controls.Add(CreateShiftFieldPanel("مهلة التأخر", nGrace, 112))
        commonStack.Controls.Add(CreateShiftFieldPanel("اعتماد الغياب", nCutoff, 130))

        Dim commonActionShell As New System.Windows.Forms.Panel()
        commonActionShell.Width = 255
        commonActionShell.Height = 62
        commonActionShell.Margin = New System.Windows.Forms.Padding(8, 0, 4, 0)
        commonActionShell.BackColor = System.Drawing.Color.Transparent
        commonActionShell.RightToLeft = System.Windows.Forms.RightToLeft.No

        ' The common checkbox occupies the left block of the common settings row.
        unifyShiftChk.Dock = System.Windows.Forms.DockStyle.Fill
        ' The Dock and TextAlign values set here replace the earlier Left dock and MiddleLeft
        ' alignment. The 20-pixel top padding lines the checkbox up roughly with the editors below
        ' the field titles.
        unifyShiftChk.Margin = New System.Windows.Forms.Padding(0)
        unifyShiftChk.Padding = New System.Windows.Forms.Padding(0, 20, 0, 0)
        unifyShiftChk.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        unifyShiftChk.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        commonActionShell.Controls.Add(unifyShiftChk)

        commonStack.Controls.Add(commonActionShell)

        commonLayout.Controls.Add(commonHeaderShell, 0, 0)
        commonLayout.Controls.Add(commonStack, 0, 1)
        commonPanel.Controls.Add(commonLayout)

        Dim days As New FrmMain.AttendanceSurfacePanel()

        days.Dock = System.Windows.Forms.DockStyle.Fill
        days.Margin = New System.Windows.Forms.Padding(0)
        days.Padding = New System.Windows.Forms.Padding(1)
        days.BackColor = System.Drawing.Color.White
        days.BorderColor = System.Drawing.Color.FromArgb(8, 31, 78)
        days.BorderWidth = 0.8F
        days.CornerRadius = 13

        Dim dg As New System.Windows.Forms.TableLayoutPanel()
        dg.Dock = System.Windows.Forms.DockStyle.Fill
        dg.Margin = New System.Windows.Forms.Padding(0)
        dg.Padding = New System.Windows.Forms.Padding(0)
        dg.BackColor = System.Drawing.Color.White
        dg.RightToLeft = System.Windows.Forms.RightToLeft.No
        ' The columns run from left to right as cutoff, grace, start, working flag and day name.
        ' The day name therefore sits at the right edge without mirroring the table. The
        ' percentages add up to 100.
        dg.ColumnCount = 5
        dg.RowCount = 6
        dg.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 24.0F))
        dg.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 18.0F))
        dg.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 24.0F))
        dg.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.0F))
        dg.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0F))
        dg.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 38.0F))

        ' The 38-pixel header row comes first, then five equal 20 percent rows, one for each of
        ' days 0 to 4.
        For i As Integer = 1 To 5
            dg.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0F))
        Next

        ' The header texts are placed in the same column order as the editors in each day row
        ' below.
        dg.Controls.Add(CreateShiftHeaderLabel("اعتماد الغياب"), 0, 0)
        dg.Controls.Add(CreateShiftHeaderLabel("مهلة التأخر"), 1, 0)
        dg.Controls.Add(CreateShiftHeaderLabel("بداية الحضور"), 2, 0)
        dg.Controls.Add(CreateShiftHeaderLabel("يوم دراسي"), 3, 0)
        dg.Controls.Add(CreateShiftHeaderLabel("اليوم"), 4, 0)

        Dim dayEditors As New List(Of FrmMain.AttendanceShiftDayEditor)
        ' Only days 0 to 4 get editors. Days 5 and 6 exist in the table but are neither shown nor
        ' included in the list this screen saves.
        For dayNumber As Integer = 0 To 4
            ' Each pass gets its own dNum and editor variable, so every lambda created in this
            ' pass captures the row it belongs to.
            Dim dNum As Integer = dayNumber
            Dim existingRule As FrmMain.AttendanceShiftRule = Nothing
            For Each existingDayRule As FrmMain.AttendanceShiftRule In rules
                If existingDayRule.DayOfWeekNumber = dNum Then
                    existingRule = existingDayRule
                    Exit For
                End If
            Next

            ' A day with no stored row still gets a grid row, built from the default rule. The
            ' save handler looks it up the same way to take its checkout and end times.
            If existingRule Is Nothing Then existingRule = CreateDefaultAttendanceShiftRule(dNum)

            Dim editor As New FrmMain.AttendanceShiftDayEditor()

            editor.DayOfWeekNumber = dNum
            editor.DayName = existingRule.DayName
            ' The working-day checkbox has no text. The day name appears in a separate label in
            ' column 4.
            editor.WorkingCheck = New System.Windows.Forms.CheckBox()
            editor.WorkingCheck.Checked = existingRule.IsWorkingDay
            editor.WorkingCheck.Dock = System.Windows.Forms.DockStyle.Fill
            editor.WorkingCheck.Margin = New System.Windows.Forms.Padding(0)
            editor.WorkingCheck.Text = ""
            editor.WorkingCheck.CheckAlign = System.Drawing.ContentAlignment.MiddleCenter
            editor.WorkingCheck.RightToLeft = System.Windows.Forms.RightToLeft.No
            editor.StartPicker = CreateShiftTimePicker(existingRule.StartTime)
            editor.GraceBox = CreateShiftMinutesBox(existingRule.LateGraceMinutes)
            editor.AbsencePicker = CreateShiftTimePicker(existingRule.AbsenceCutoffTime)

            ' Grid row 0 holds the headers, so day n goes into row n + 1. For example, day 3 is
            ' placed in row 4.
            Dim rowInGrid As Integer = dayNumber + 1
            dg.Controls.Add(editor.AbsencePicker, 0, rowInGrid)
            dg.Controls.Add(editor.GraceBox, 1, rowInGrid)
            dg.Controls.Add(editor.StartPicker, 2, rowInGrid)
            dg.Controls.Add(editor.WorkingCheck, 3, rowInGrid)
            dg.Controls.Add(CreateShiftDayLabel(existingRule.DayName), 4, rowInGrid)

            dayEditors.Add(editor)
            ' Toggling a row's working flag re-evaluates only that row. It uses the current
            ' unified state, so a checked unified option keeps the row's fields disabled.
            AddHandler editor.WorkingCheck.CheckedChanged, Sub(sender, e) UpdateShiftDayEditorEnabled(editor, unifyShiftChk.Checked)
            ' The initial state uses False because unified mode starts unchecked. A row's fields
            ' are editable exactly when the row is marked as a working day.
            UpdateShiftDayEditorEnabled(editor, False)
        Next

        days.Controls.Add(dg)

        Dim actionPanel As New FrmMain.AttendanceSurfacePanel()

        actionPanel.Dock = System.Windows.Forms.DockStyle.Fill
        actionPanel.Margin = New System.Windows.Forms.Padding(0)
        actionPanel.Padding = New System.Windows.Forms.Padding(8)
        actionPanel.BackColor = System.Drawing.Color.White
        actionPanel.BorderColor = System.Drawing.Color.FromArgb(8, 31, 78)
        actionPanel.BorderWidth = 0.8F
        actionPanel.CornerRadius = 13

        Dim actionGrid As New System.Windows.Forms.TableLayoutPanel()
        actionGrid.Dock = System.Windows.Forms.DockStyle.Fill
        actionGrid.Margin = New System.Windows.Forms.Padding(0)
        actionGrid.Padding = New System.Windows.Forms.Padding(0)
        actionGrid.BackColor = System.Drawing.Color.Transparent
        actionGrid.RightToLeft = System.Windows.Forms.RightToLeft.No
        actionGrid.ColumnCount = 3
        actionGrid.RowCount = 1
        ' The back button gets a fixed 70-pixel column and the save button a fixed 205-pixel
        ' column. The hint text fills whatever width is left between them.
        actionGrid.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 70.0F))
        actionGrid.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0F))
        actionGrid.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 205.0F))
        actionGrid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0F))

        Dim actionBackShell As New System.Windows.Forms.Panel()
        actionBackShell.Dock = System.Windows.Forms.DockStyle.Fill
        actionBackShell.Margin = New System.Windows.Forms.Padding(0)
        actionBackShell.Padding = New System.Windows.Forms.Padding(0)
        actionBackShell.BackColor = System.Drawing.Color.Transparent
        actionBackShell.RightToLeft = System.Windows.Forms.RightToLeft.No

        Dim backBtn As System.Windows.Forms.Button = CreateStandardScreenBackButton("btnBackShiftSettings")
        backBtn.Left = 0
        backBtn.Top = 3
        backBtn.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left
        backBtn.Margin = New System.Windows.Forms.Padding(0)
        actionBackShell.Controls.Add(backBtn)

        Dim siSavePanel As New System.Windows.Forms.Panel()
        siSavePanel.Dock = System.Windows.Forms.DockStyle.Fill
        siSavePanel.Margin = New System.Windows.Forms.Padding(0)
        siSavePanel.Padding = New System.Windows.Forms.Padding(0)
        siSavePanel.BackColor = System.Drawing.Color.Transparent
        siSavePanel.RightToLeft = System.Windows.Forms.RightToLeft.No

        ' The third argument is passed to CreateManualAttendanceActionButton. The fit lambda below
        ' reads the button's actual Width rather than assuming that value.
        Dim siSaveBtn As System.Windows.Forms.Button = CreateManualAttendanceActionButton("حفظ إعدادات الدوام", System.Drawing.Color.FromArgb(8, 31, 78), 185)
        siSaveBtn.Height = 40
        siSaveBtn.Top = 3
        siSaveBtn.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        siSaveBtn.Margin = New System.Windows.Forms.Padding(0)

        ' Keep the save button inside the visible bounds of its panel at every
        ' size and scaling, right-aligned and vertically centered.
        Dim fitSaveButtonBySavePanel As System.Action =
            Sub()
                ' The lambda is also called from Resize events, so it exits quietly once either
                ' control has been disposed.
                If siSavePanel Is Nothing OrElse siSaveBtn Is Nothing OrElse siSavePanel.IsDisposed OrElse siSaveBtn.IsDisposed Then Return

                Dim panelWidth As Integer = siSavePanel.ClientSize.Width
                Dim panelHeight As Integer = siSavePanel.ClientSize.Height
                ' During early layout the panel can report a zero size. Positioning is skipped
                ' until a real size arrives.
                If panelWidth <= 0 OrElse panelHeight <= 0 Then Return

                ' The button is narrowed only when the panel is narrower than the button. For
                ' example, a 205x46 panel and a 185x40 button give left 20 and top 3. A 150-wide
                ' panel gives width 150 and left 0. A panel 30 high gives top Max(0, -5), which is
                ' 0.
                Dim btnWidth As Integer = Math.Min(siSaveBtn.Width, panelWidth)
                Dim leftPos As Integer = panelWidth - btnWidth
                Dim topPos As Integer = Math.Max(0, (panelHeight - siSaveBtn.Height) \ 2)

                siSaveBtn.Bounds = New System.Drawing.Rectangle(leftPos, topPos, btnWidth, siSaveBtn.Height)
            End Sub
        ' The handler is attached before the first call, so every later resize of the panel places
        ' the button again.
        AddHandler siSavePanel.Resize, Sub(sender, e) fitSaveButtonBySavePanel()
        siSavePanel.Controls.Add(siSaveBtn)
        ' This first call places the button at the panel's current size. It simply returns if the
        ' panel has not been sized yet.
        fitSaveButtonBySavePanel()

        Dim nTitl As New System.Windows.Forms.Label()
        nTitl.Dock = System.Windows.Forms.DockStyle.Fill
        nTitl.Text = "يمكن تخصيص الخميس أو أي يوم بإلغاء خيار التطبيق الموحد. الجمعة والسبت غير مفعّلين افتراضيًا."
        nTitl.Font = New System.Drawing.Font("Cairo", 7.8F, System.Drawing.FontStyle.Regular)
        nTitl.ForeColor = System.Drawing.Color.FromArgb(95, 105, 120)
        nTitl.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        nTitl.Padding = New System.Windows.Forms.Padding(8, 0, 8, 0)

        actionGrid.Controls.Add(actionBackShell, 0, 0)
        actionGrid.Controls.Add(nTitl, 1, 0)
        actionGrid.Controls.Add(siSavePanel, 2, 0)
        actionPanel.Controls.Add(actionGrid)

        ' Rows:
        ' 0 = common shift card (118px)
        ' 1 = spacing
        ' 2 = days card expands
        ' 3 = spacing
        ' 4 = action card
        contentLayout.Controls.Add(commonPanel, 0, 0)
        contentLayout.Controls.Add(days, 0, 2)
        contentLayout.Controls.Add(actionPanel, 0, 4)
        ' The content table goes into shell row 1, under the header that was moved into row 0.
        shellLayout.Controls.Add(contentLayout, 0, 1)
        page.Controls.Add(shellLayout)
        ' Bringing the shell to the front puts it above any other control still left in the page's
        ' z-order.
        shellLayout.BringToFront()

        Dim syncCommonShiftToRows As System.Action =
            Sub()
                ' The common fields drive every day row while the unified option is on.
                For Each editor As FrmMain.AttendanceShiftDayEditor In dayEditors
                    ' Values are copied only in unified mode. TimeOfDay is added to today's date
                    ' so the row pickers hold just the time, as they do when first created. The
                    ' enabled update below runs in both modes.
                    If unifyShiftChk.Checked Then
                        editor.StartPicker.Value = System.DateTime.Today.Add(nTime.Value.TimeOfDay)
                        editor.GraceBox.Value = nGrace.Value
                        editor.AbsencePicker.Value = System.DateTime.Today.Add(nCutoff.Value.TimeOfDay)
                    End If

                    ' In unified mode every row's fields end up disabled, whatever its working
                    ' flag, so the rows show the common values read-only.
                    UpdateShiftDayEditorEnabled(editor, unifyShiftChk.Checked)
                Next
            End Sub

        ' Checking the option copies the common values into the rows and locks them. Unchecking
        ' leaves the copied values in the rows and only re-enables the rows marked as working.
        AddHandler unifyShiftChk.CheckedChanged, Sub(sender, e)

                                                     If unifyShiftChk.Checked Then
                                                         syncCommonShiftToRows()
                                                     Else

                                                         ' The loop passes the checkbox state, which is False
                                                         ' in this branch. Each row's enabled state then
                                                         ' follows its own working checkbox alone.
                                                         For Each editor As FrmMain.AttendanceShiftDayEditor In dayEditors
                                                             UpdateShiftDayEditorEnabled(editor, unifyShiftChk.Checked)
                                                         Next

                                                     End If

                                                 End Sub
        ' Each of the three common editors triggers a full sync, but only while unified mode is
        ' on. In per-day mode, changing them does not touch the rows.
        AddHandler nTime.ValueChanged, Sub(sender, e)

                                           If unifyShiftChk.Checked Then syncCommonShiftToRows()

                                       End Sub
        AddHandler nGrace.ValueChanged, Sub(sender, e)

                                            If unifyShiftChk.Checked Then syncCommonShiftToRows()

                                        End Sub
        AddHandler nCutoff.ValueChanged, Sub(sender, e)

                                             If unifyShiftChk.Checked Then syncCommonShiftToRows()

                                         End Sub
        ' Going back discards unsaved edits. Nothing is written, and the tiles screen is shown.
        AddHandler backBtn.Click, Sub(sender, e) ShowAttendanceTiles()
        AddHandler siSaveBtn.Click, Sub(sender, e)

                                        Dim newRules As New List(Of FrmMain.AttendanceShiftRule)
                                        ' The common values are read once, before the loop. In
                                        ' unified mode every day gets the same start, grace and
                                        ' cutoff, including rows whose working flag is off.
                                        Dim samStart As System.TimeSpan = nTime.Value.TimeOfDay
                                        Dim samGrace As Integer = CInt(nGrace.Value)
                                        Dim samCutoff As System.TimeSpan = nCutoff.Value.TimeOfDay

                                        For Each editor As FrmMain.AttendanceShiftDayEditor In dayEditors
                                            ' The row pickers keep a date part. Only TimeOfDay is
                                            ' used, so the date part has no effect on the saved
                                            ' time.
                                            Dim startTime As System.TimeSpan = If(unifyShiftChk.Checked, samStart, editor.StartPicker.Value.TimeOfDay)
                                            Dim graceMinutes As Integer = If(unifyShiftChk.Checked, samGrace, CInt(editor.GraceBox.Value))
                                            Dim cutoffTime As System.TimeSpan = If(unifyShiftChk.Checked, samCutoff, editor.AbsencePicker.Value.TimeOfDay)

                                            ' CheckoutStartTime and ShiftEndTime keep the values
                                            ' loaded for the day, or the default rule's values
                                            ' when the day had no stored row.
                                            Dim loadedRule As FrmMain.AttendanceShiftRule = rules.Find(Function(r) r.DayOfWeekNumber = editor.DayOfWeekNumber)
                                            ' A day with no stored row takes its checkout and end
                                            ' times from the default rule for that day, the same
                                            ' fallback used when the grid was built.
                                            If loadedRule Is Nothing Then loadedRule = CreateDefaultAttendanceShiftRule(editor.DayOfWeekNumber)
                                            Dim newRule As New FrmMain.AttendanceShiftRule With {
                                                .DayOfWeekNumber = editor.DayOfWeekNumber,
                                                .DayName = editor.DayName,
                                                .IsWorkingDay = editor.WorkingCheck.Checked,
                                                .StartTime = startTime,
                                                .LateGraceMinutes = graceMinutes,
                                                .AbsenceCutoffTime = cutoffTime,
                                                .CheckoutStartTime = loadedRule.CheckoutStartTime,
                                                .ShiftEndTime = loadedRule.ShiftEndTime
                                            }
                                            ' Each day is validated as soon as it is built. The
                                            ' first non-empty message stops the handler.
                                            Dim validationMessage As String = ValidateAttendanceShiftRule(newRule)

                                            If validationMessage <> "" Then

                                                ' The warning names the failing day. Return leaves
                                                ' the handler before SaveAttendanceShiftRules, so no
                                                ' day in the batch is saved, not even the ones that
                                                ' already passed.
                                                AppMsg.Warning("إعدادات الدوام غير صحيحة" & vbCrLf & editor.DayName & ": " & validationMessage)
                                                Return

                                            End If

                                            newRules.Add(newRule)
                                        Next

                                        ' The call is reached only when all five rules passed
                                        ' validation. The list holds days 0 to 4 in grid order.
                                        SaveAttendanceShiftRules(newRules)
                                        ShowAttendanceTiles()
                                    End Sub

        ' Layout was suspended at the start of the method. Resuming with True and then forcing a
        ' layout pass sizes all the nested tables at once.
        page.ResumeLayout(True)
        page.PerformLayout()

    End Sub

    ''' <summary>
    ''' Wraps an editor in a fixed-size shell: a 62-pixel-high panel whose width is fieldWidth. It
    ''' is used for the three common fields in the right-to-left flow panel.
    ''' </summary>
    Private Function CreateShiftFieldPanel(ByVal titleText As String, ByVal editorControl As System.Windows.Forms.Control, ByVal fieldWidth As Integer) As System.Windows.Forms.Panel
        Dim shell As New System.Windows.Forms.Panel()
        shell.Width = fieldWidth
        shell.Height = 62
        shell.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        shell.BackColor = System.Drawing.Color.Transparent
        shell.RightToLeft = System.Windows.Forms.RightToLeft.No

        Dim titleLabel As New System.Windows.Forms.Label()
        titleLabel.Text = titleText
        titleLabel.Left = 0
        titleLabel.Top = 0
        titleLabel.Width = fieldWidth
        titleLabel.Height = 21
        titleLabel.Font = New System.Drawing.Font("Cairo", 7.4F, System.Drawing.FontStyle.Bold)
        titleLabel.ForeColor = System.Drawing.Color.FromArgb(75, 85, 100)
        titleLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight

        ' The editor's bounds are set to start at y = 23, under the 21-pixel title. Its width
        ' equals fieldWidth, and it is anchored left, right and top.
        editorControl.Left = 0
        editorControl.Top = 23
        editorControl.Width = fieldWidth
        editorControl.Height = 34
        editorControl.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right

        ' The editor is added before the title label. Both are children of the returned shell,
        ' which the caller adds to its own container.
        shell.Controls.Add(editorControl)
        shell.Controls.Add(titleLabel)
        Return shell
    End Function

    ''' <summary>
    ''' Header cells fill their grid cell with a dark background and white bold text. The colour is
    ''' the same one used for the card borders.
    ''' </summary>
    Private Function CreateShiftHeaderLabel(ByVal labelText As String) As System.Windows.Forms.Label
        Dim label As New System.Windows.Forms.Label()
        label.Dock = System.Windows.Forms.DockStyle.Fill
        label.Margin = New System.Windows.Forms.Padding(0)
        label.Text = labelText
        label.Font = New System.Drawing.Font("Cairo", 8.0F, System.Drawing.FontStyle.Bold)
        label.ForeColor = System.Drawing.Color.White
        label.BackColor = System.Drawing.Color.FromArgb(8, 31, 78)
        label.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        label.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Return label
    End Function

    ''' <summary>
    ''' Day-name cells fill column 4 with a light background and show the DayName taken from the
    ''' loaded or default rule.
    ''' </summary>
    Private Function CreateShiftDayLabel(ByVal dayName As String) As System.Windows.Forms.Label
        Dim label As New System.Windows.Forms.Label()
        label.Dock = System.Windows.Forms.DockStyle.Fill
        label.Margin = New System.Windows.Forms.Padding(0)
        label.Text = dayName
        label.Font = New System.Drawing.Font("Cairo", 8.4F, System.Drawing.FontStyle.Bold)
        label.ForeColor = System.Drawing.Color.FromArgb(35, 45, 65)
        label.BackColor = System.Drawing.Color.FromArgb(249, 251, 254)
        label.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Return label
    End Function

    ''' <summary>
    ''' Builds a time-only picker. ShowUpDown gives a spin control instead of a calendar drop-down.
    ''' The picker is docked to fill its grid cell.
    ''' </summary>
    Private Function CreateShiftTimePicker(ByVal timeValue As System.TimeSpan) As System.Windows.Forms.DateTimePicker
        Dim picker As New System.Windows.Forms.DateTimePicker()
        picker.Dock = System.Windows.Forms.DockStyle.Fill
        picker.Margin = New System.Windows.Forms.Padding(5, 5, 5, 5)
        picker.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        ' The custom format shows minutes, a literal colon and then the 24-hour value, after
        ' leading spaces. The date part is never displayed.
        picker.CustomFormat = "      mm':'HH"
        picker.ShowUpDown = True
        picker.Font = New System.Drawing.Font("Cairo", 8.3F, System.Drawing.FontStyle.Regular)
        picker.RightToLeft = System.Windows.Forms.RightToLeft.No
        picker.RightToLeftLayout = False
        ' The TimeSpan is added to today's date, because DateTimePicker holds a full DateTime. For
        ' example, 07:30 becomes today at 07:30.
        picker.Value = System.DateTime.Today.Add(timeValue)
        Return picker
    End Function

    ''' <summary>
    ''' Builds the late-grace minutes editor. The limits of 0 and 180 match the range that
    ''' ValidateAttendanceShiftRule accepts.
    ''' </summary>
    Private Function CreateShiftMinutesBox(ByVal minutesValue As Integer) As System.Windows.Forms.NumericUpDown
        Dim box As New System.Windows.Forms.NumericUpDown()
        box.Dock = System.Windows.Forms.DockStyle.Fill
        box.Margin = New System.Windows.Forms.Padding(5, 5, 5, 5)
        box.Minimum = 0
        box.Maximum = 180
        ' The stored value is clamped before assignment, because NumericUpDown throws for values
        ' outside Minimum and Maximum. For example, 200 becomes 180 and -5 becomes 0.
        box.Value = Math.Max(CDec(0), Math.Min(CDec(180), CDec(minutesValue)))
        box.Font = New System.Drawing.Font("Cairo", 8.3F, System.Drawing.FontStyle.Regular)
        box.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        box.RightToLeft = System.Windows.Forms.RightToLeft.No
        box.UpDownAlign = System.Windows.Forms.LeftRightAlignment.Right
        Return box
    End Function

    ''' <summary>
    ''' This is the one place where a row's three editors are enabled or disabled. The working
    ''' checkbox itself is never disabled.
    ''' </summary>
    Private Sub UpdateShiftDayEditorEnabled(ByVal editor As FrmMain.AttendanceShiftDayEditor, ByVal unifiedMode As Boolean)
        If editor Is Nothing Then Return
        ' A row is editable only when it is a working day and unified mode is off. For example,
        ' working and unified gives disabled, working and per-day gives enabled, and non-working
        ' gives disabled in both modes.
        Dim live As Boolean = editor.WorkingCheck.Checked AndAlso Not unifiedMode
        editor.StartPicker.Enabled = live
        editor.GraceBox.Enabled = live
        editor.AbsencePicker.Enabled = live
    End Sub

    ''' <summary>
    ''' Returns an empty string when the rule is acceptable. Otherwise it returns the first problem
    ''' found, as a message the save handler appends to its warning.
    ''' </summary>
    Private Function ValidateAttendanceShiftRule(ByVal rule As FrmMain.AttendanceShiftRule) As String
        If rule Is Nothing Then Return "بيانات اليوم غير مكتملة"
        ' Non-working days skip the time checks, so hidden or leftover values on those rows never
        ' block a save.
        If Not rule.IsWorkingDay Then Return ""
        If rule.LateGraceMinutes < 0 OrElse rule.LateGraceMinutes > 180 Then Return "مهلة التأخر يجب أن تكون بين 0 و180 دقيقة"
        ' The cutoff must be strictly later than the start. For example, start 07:00 with cutoff
        ' 07:30 passes, and cutoff 07:00 fails. Grace minutes are not added to the start for this
        ' check.
        If rule.AbsenceCutoffTime <= rule.StartTime Then Return "وقت اعتماد الغياب يجب أن يكون بعد بداية الحضور"
        Return ""
    End Function

    ''' <summary>
    ''' Keeps the shift table's schema ready before the screen reads it. A secondary device only
    ''' verifies the table. Any other device creates and seeds the table itself.
    ''' </summary>
    Private Sub EnsureAttendanceShiftSettingsTable()
        ' A secondary device does not change the schema. It checks with OBJECT_ID for a user table
        ' of this name and stops the screen with an exception when the table is missing.
        If IsSecondaryDevice Then
            Using con As New SqlClient.SqlConnection(ConnectionString)
                con.Open()

                ' The CASE expression always returns a single 1 or 0, so ExecuteScalar gives a
                ' value that Convert.ToInt32 can handle.
                Using cmd As New SqlClient.SqlCommand("SELECT CASE WHEN " & vbCrLf & "OBJECT_ID(N'dbo.AttendanceShiftSettings',N'U') IS NOT NULL" & vbCrLf & " THEN 1 ELSE 0 END", con)
                    If Convert.ToInt32(cmd.ExecuteScalar()) <> 1 Then
                        ' This exception propagates out of ShowShiftSettings before any controls
                        ' are built.
                        Throw New InvalidOperationException("Secondary school database schema is not ready. Run the main-device database update first.")
                    End If
                End Using
            End Using

            Return
        End If

        ' On the main device the batch below is sent on every call. Each part is guarded, so
        ' running it again leaves the existing table and rows unchanged.
        Using con As New SqlClient.SqlConnection(ConnectionString)
            con.Open()
            ' The table is created only if it is missing. Then each day 0 to 6 is inserted only if
            ' its key is absent. The inserts list values without column names, so they depend on
            ' the column order in the CREATE TABLE, with UpdatedAt last. Days 5 and 6 are seeded
            ' as non-working. All days start at 07:00, with 10 grace minutes, a 07:30 cutoff,
            ' 12:00 checkout and 13:00 end.
            Dim sql As String =
            "IF OBJECT_ID(N'dbo.AttendanceShiftSettings', N'U') IS NULL " &
            "BEGIN " &
            "CREATE TABLE dbo.AttendanceShiftSettings (" &
            "DayOfWeekNumber INT NOT NULL PRIMARY KEY, " &
            "DayName NVARCHAR(20) NOT NULL, " &
            "IsWorkingDay BIT NOT NULL CONSTRAINT DF_AttendanceShift_IsWorking DEFAULT(1), " &
            "StartTime TIME(0) NOT NULL, " &
            "LateGraceMinutes INT NOT NULL CONSTRAINT DF_AttendanceShift_Grace DEFAULT(10), " &
            "AbsenceCutoffTime TIME(0) NOT NULL, " &
            "CheckoutStartTime TIME(0) NOT NULL, " &
            "ShiftEndTime TIME(0) NOT NULL, " &
            "UpdatedAt DATETIME NOT NULL CONSTRAINT DF_AttendanceShift_Updated DEFAULT(GETDATE())" &
            "); " &
            "END; " &
            "IF NOT EXISTS (SELECT 1 FROM dbo.AttendanceShiftSettings WHERE DayOfWeekNumber = 0) INSERT INTO dbo.AttendanceShiftSettings VALUES (0,N'الأحد',1,'07:00',10,'07:30','12:00','13:00',GETDATE()); " &
            "IF NOT EXISTS (SELECT 1 FROM dbo.AttendanceShiftSettings WHERE DayOfWeekNumber = 1) INSERT INTO dbo.AttendanceShiftSettings VALUES (1,N'الاثنين',1,'07:00',10,'07:30','12:00','13:00',GETDATE()); " &
            "IF NOT EXISTS (SELECT 1 FROM dbo.AttendanceShiftSettings WHERE DayOfWeekNumber = 2) INSERT INTO dbo.AttendanceShiftSettings VALUES (2,N'الثلاثاء',1,'07:00',10,'07:30','12:00','13:00',GETDATE()); " &
            "IF NOT EXISTS (SELECT 1 FROM dbo.AttendanceShiftSettings WHERE DayOfWeekNumber = 3) INSERT INTO dbo.AttendanceShiftSettings VALUES (3,N'الأربعاء',1,'07:00',10,'07:30','12:00','13:00',GETDATE()); " &
            "IF NOT EXISTS (SELECT 1 FROM dbo.AttendanceShiftSettings WHERE DayOfWeekNumber = 4) INSERT INTO dbo.AttendanceShiftSettings VALUES (4,N'الخميس',1,'07:00',10,'07:30','12:00','13:00',GETDATE()); " &
            "IF NOT EXISTS (SELECT 1 FROM dbo.AttendanceShiftSettings WHERE DayOfWeekNumber = 5) INSERT INTO dbo.AttendanceShiftSettings VALUES (5,N'الجمعة',0,'07:00',10,'07:30','12:00','13:00',GETDATE()); " &
            "IF NOT EXISTS (SELECT 1 FROM dbo.AttendanceShiftSettings WHERE DayOfWeekNumber = 6) INSERT INTO dbo.AttendanceShiftSettings VALUES (6,N'السبت',0,'07:00',10,'07:30','12:00','13:00',GETDATE());"
            ' The whole batch runs in a single command on this connection, with no explicit
            ' transaction.
            Using cmd As New SqlClient.SqlCommand(sql, con)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
