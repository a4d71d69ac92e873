' Builds the daily attendance review page in FrmMain and wires its behaviour. The page has a
' header, a wizard steps bar when the wizard is active, six status summary cards, a filter strip,
' the student grid and a footer with action buttons and status labels. The wizard flags
' (attendanceWizardActive, attendanceWizardFirstSendStageCompleted, attendanceWizardFirstSendType)
' change the captions, lock the date picker and reshape the footer. The grid, filters and labels
' are stored in form fields that the loader, filter and summary methods read. The grade loader,
' grid loader and status filter run before the filter, search and button handlers are attached, so
' those first loads do not trigger them.
Imports System.Data.OleDb
Imports System.Windows.Forms.DataVisualization.Charting
Imports ClosedXML.Excel

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Builds every control from scratch on each call and rebinds the form fields to the new
    ''' instances. It creates controls and calls BeginInvoke, so it has to run on the UI thread.
    ''' </summary>
    Private Sub ShowManualAttendance()
        ' Runs before any control is built, so it comes ahead of the loaders called near the end
        ' of this method.
        EnsureManualAttendanceTable()

        Dim manualAttendancePageTitle As String = "التحضير اليومي"
        Dim manualAttendancePageSubtitle As String = "متابعة حضور وغياب وتأخر الطلاب ومراجعة الحالات قبل الاعتماد"
        ' Wizard mode keeps the base subtitle only until one of the two branches below replaces
        ' it.
        If attendanceWizardActive Then
            manualAttendancePageTitle = "معالج الحضور اليومي"
            If attendanceWizardFirstSendStageCompleted Then
                ' When the first send was late (متأخر), this gives "the lateness" and the
                ' remaining kind is "the absence". When it was absent (غائب), the two swap. Any
                ' other value gives a generic "first send" wording here, while remainingKind still
                ' falls back to lateness.
                Dim firstSentKind = If(attendanceWizardFirstSendType = "متأخر", "التأخر", If(attendanceWizardFirstSendType = "غائب", "الغياب", "الإرسال الأول"))
                Dim remainingKind = If(attendanceWizardFirstSendType = "متأخر", "الغياب", "التأخر")
                manualAttendancePageSubtitle = "✓ تم إرسال " & firstSentKind & " بنجاح؛ لن يظهر للإرسال مرة أخرى. راجع التحضير ثم تابع إلى إرسال " & remainingKind
            Else
                ' "Step 3 of 5" matches the step number passed to CreateAttendanceWizardStepsBar
                ' further down.
                manualAttendancePageSubtitle = "الخطوة 3 من 5: راجع التحضير ثم اختر هل تريد إرسال التأخر أو الغياب أولًا"
            End If
        End If

        ' SuspendLayout pairs with the ResumeLayout(True) near the end, so the many docking and
        ' row-style changes below cause a single layout pass.
        Dim pnlContainer = CreatePageContainer(manualAttendancePageTitle, manualAttendancePageSubtitle)
        pnlContainer.SuspendLayout()
        pnlContainer.BackColor = Color.FromArgb(247, 249, 252)
        ' Scrolling is turned off on the container. The root table fills it and divides the height
        ' by the row styles below.
        pnlContainer.AutoScroll = False

        ' Looks up the header that CreatePageContainer added, by name. If it is missing, row 0
        ' stays an empty 78-pixel band.
        Dim pageHeader As Control = pnlContainer.Controls("pnlPageHeader")

        ' Three rows in wizard mode (header, steps bar, content) and two otherwise (header,
        ' content).
        Dim tblRoot As New TableLayoutPanel() With {
            .Name = "tblManualAttendanceRoot",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .BackColor = Color.FromArgb(247, 249, 252),
            .RightToLeft = RightToLeft.No,
            .ColumnCount = 1,
            .RowCount = If(attendanceWizardActive, 3, 2)
        }
        tblRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' The RowStyles must be added in the same order as the row indices used later: header at
        ' row 0, steps bar at row 1, content at row 2 in the wizard and row 1 otherwise.
        tblRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 78.0F))
        If attendanceWizardActive Then
            tblRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0F))
        End If
        tblRoot.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' The header is taken out of the container and re-parented into the table's first cell.
        ' Docking it Fill lets the 78-pixel row set its size.
        If pageHeader IsNot Nothing Then
            pnlContainer.Controls.Remove(pageHeader)
            pageHeader.Dock = DockStyle.Fill
            pageHeader.Margin = New Padding(0)
            pageHeader.Padding = New Padding(25, 8, 25, 4)

            ' TryCast turns a missing or differently typed child into Nothing, and each adjustment
            ' below is skipped for such a child.
            Dim lblTitle = TryCast(pageHeader.Controls("lblPageTitle"), Label)
            Dim lblSub = TryCast(pageHeader.Controls("lblPageSubTitle"), Label)
            Dim pnlAccent = TryCast(pageHeader.Controls("pnlHeaderAccent"), Panel)
            If lblTitle IsNot Nothing Then
                lblTitle.Height = 32
                lblTitle.Font = New Drawing.Font("Cairo", 12, FontStyle.Bold)
                lblTitle.Padding = New Padding(0, 0, 22, 0)
            End If
            If lblSub IsNot Nothing Then
                lblSub.Height = 23
                lblSub.Font = New Drawing.Font("Cairo", 8, FontStyle.Regular)
                lblSub.Padding = New Padding(0, 0, 22, 0)
            End If

            ' Widths leave 24 pixels on each side plus a reserved strip, with a floor of 360. For
            ' example, a 1000-pixel header gives the title 1000-48-320=632 and the subtitle
            ' 1000-48-430=522. A 700-pixel header gives 332 and 222, which both clamp up to 360.
            Dim repositionManualAttendanceHeader As Action =
                Sub()
                    If lblTitle IsNot Nothing Then
                        lblTitle.Left = 24
                        lblTitle.Width = Math.Max(360, pageHeader.Width - 48 - 320)
                    End If

                    If lblSub IsNot Nothing Then
                        lblSub.Left = 24
                        lblSub.Width = Math.Max(360, pageHeader.Width - 48 - 430)
                    End If

                    If pnlAccent IsNot Nothing Then
                        pnlAccent.Visible = False
                    End If
                End Sub

            ' Re-runs the placement on every header resize. The direct call after AddHandler
            ' applies it once immediately, without waiting for the first resize.
            AddHandler pageHeader.Resize, Sub(sender, e) repositionManualAttendanceHeader()
            tblRoot.Controls.Add(pageHeader, 0, 0)
            repositionManualAttendanceHeader()
        End If

        If attendanceWizardActive Then
            ' In wizard mode the steps bar goes into row 1, the 54-pixel row.
            tblRoot.Controls.Add(CreateAttendanceWizardStepsBar(3), 0, 1)
        End If

        ' Seven rows: summary cards (58), a 4-pixel gap, filters (56), a gap, the grid (fills the
        ' rest), a gap, and the footer (108). Only the even rows receive controls.
        Dim tblContent As New TableLayoutPanel() With {
            .Name = "tblManualAttendanceContent",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(12, 4, 12, 8),
            .BackColor = Color.FromArgb(247, 249, 252),
            .RightToLeft = RightToLeft.No,
            .ColumnCount = 1,
            .RowCount = 7
        }
        tblContent.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        tblContent.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
        tblContent.RowStyles.Add(New RowStyle(SizeType.Absolute, 4.0F))
        tblContent.RowStyles.Add(New RowStyle(SizeType.Absolute, 56.0F))
        tblContent.RowStyles.Add(New RowStyle(SizeType.Absolute, 4.0F))
        tblContent.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        tblContent.RowStyles.Add(New RowStyle(SizeType.Absolute, 4.0F))
        tblContent.RowStyles.Add(New RowStyle(SizeType.Absolute, 108.0F))

        Dim tblSummary As New TableLayoutPanel() With {
            .Name = "tblManualAttendanceSummaryCards",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .BackColor = Color.Transparent,
            .RightToLeft = RightToLeft.No,
            .ColumnCount = 6,
            .RowCount = 1
        }
        ' Six equal columns, one per summary card.
        For i = 0 To 5
            tblSummary.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 16.6667F))
        Next
        tblSummary.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' Each card gets its title, its accent colour and the form field for its value label.
        Dim pnlTotalCard = CreateManualAttendanceSummaryCard("إجمالي الطلاب", Color.FromArgb(8, 31, 78), lblManualAttendanceTotalValue)
        Dim pnlPresentCard = CreateManualAttendanceSummaryCard("الحاضرون", Color.FromArgb(0, 150, 90), lblManualAttendancePresentValue)
        Dim pnlLateCard = CreateManualAttendanceSummaryCard("المتأخرون", Color.FromArgb(245, 124, 0), lblManualAttendanceLateValue)
        Dim pnlAbsentCard = CreateManualAttendanceSummaryCard("الغائبون", Color.FromArgb(210, 65, 65), lblManualAttendanceAbsentValue)
        Dim pnlExcusedCard = CreateManualAttendanceSummaryCard("المستأذنون", Color.FromArgb(123, 31, 162), lblManualAttendanceExcusedValue)
        Dim pnlExcusedAbsenceCard = CreateManualAttendanceSummaryCard("غياب بعذر", Color.FromArgb(84, 110, 122), lblManualAttendanceExcusedAbsenceValue)
        ' RightToLeft is No, so column 0 is the far left. Placing the total in column 5 and
        ' excused absence in column 0 makes the cards read right to left, starting with the total.
        tblSummary.Controls.Add(pnlExcusedAbsenceCard, 0, 0)
        tblSummary.Controls.Add(pnlExcusedCard, 1, 0)
        tblSummary.Controls.Add(pnlAbsentCard, 2, 0)
        tblSummary.Controls.Add(pnlLateCard, 3, 0)
        tblSummary.Controls.Add(pnlPresentCard, 4, 0)
        tblSummary.Controls.Add(pnlTotalCard, 5, 0)

        Dim pnlFiltersCard As New AttendanceSurfacePanel() With {
            .Name = "pnlManualAttendanceFiltersCard",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(8, 4, 8, 4),
            .BackColor = Color.White,
            .BorderColor = Color.FromArgb(8, 31, 78),
            .BorderWidth = 0.75F,
            .CornerRadius = 13
        }

        Dim tblFilters As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .BackColor = Color.Transparent,
            .RightToLeft = RightToLeft.No,
            .ColumnCount = 6,
            .RowCount = 1
        }
        ' The widths add up to 100% (11+25+16+14+16+18). The refresh button sits at the far left
        ' and the date picker at the far right, matching the column indices used below.
        tblFilters.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 11.0F))
        tblFilters.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        tblFilters.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 16.0F))
        tblFilters.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 14.0F))
        tblFilters.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 16.0F))
        tblFilters.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 18.0F))
        tblFilters.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' In wizard mode the picker shows the wizard date and is disabled, so the grid cannot be
        ' reloaded for a different day during the wizard.
        dtpManualAttendanceDate = New DateTimePicker() With {
            .Format = DateTimePickerFormat.Custom,
            .CustomFormat = "yyyy/MM/dd",
            .Font = New Drawing.Font("Cairo", 9, FontStyle.Regular),
            .Value = If(attendanceWizardActive, attendanceWizardDate, Date.Today),
            .Enabled = Not attendanceWizardActive,
            .RightToLeft = RightToLeft.No,
            .RightToLeftLayout = False
        }
        cmbManualAttendanceGrade = CreateManualAttendanceComboBox()
        cmbManualAttendanceClass = CreateManualAttendanceComboBox()
        cmbManualAttendanceStatus = CreateManualAttendanceComboBox()
        ' The status filter lists "All" (الكل) first and then the same five status strings as the
        ' grid's combo column. Index 0 is selected, so no status filter applies at first.
        cmbManualAttendanceStatus.Items.Clear()
        cmbManualAttendanceStatus.Items.Add("الكل")
        cmbManualAttendanceStatus.Items.Add("حاضر")
        cmbManualAttendanceStatus.Items.Add("غائب")
        cmbManualAttendanceStatus.Items.Add("متأخر")
        cmbManualAttendanceStatus.Items.Add("مستأذن")
        cmbManualAttendanceStatus.Items.Add("غياب بعذر")
        cmbManualAttendanceStatus.SelectedIndex = 0
        ' Each card is wired with a filter value that matches one of the status filter's item
        ' strings, including "All" for the total card.
        WireManualAttendanceStatusCard(pnlTotalCard, "الكل")
        WireManualAttendanceStatusCard(pnlPresentCard, "حاضر")
        WireManualAttendanceStatusCard(pnlAbsentCard, "غائب")
        WireManualAttendanceStatusCard(pnlLateCard, "متأخر")
        WireManualAttendanceStatusCard(pnlExcusedCard, "مستأذن")
        WireManualAttendanceStatusCard(pnlExcusedAbsenceCard, "غياب بعذر")

        ' The placeholder text is shown in gray. The GotFocus and LostFocus handlers below swap it
        ' in and out, and each swap raises TextChanged, which re-runs the filter.
        txtManualAttendanceSearch = New TextBox() With {
            .Font = New Drawing.Font("Cairo", 9, FontStyle.Regular),
            .BorderStyle = BorderStyle.FixedSingle,
            .Text = AttendanceReportSearchPlaceholder,
            .ForeColor = Color.Gray,
            .TextAlign = HorizontalAlignment.Right,
            .RightToLeft = RightToLeft.Yes
        }

        ' The top margin lowers the button inside its 56-pixel row so it sits beside the captioned
        ' fields.
        Dim btnRefresh = CreateManualAttendanceActionButton("تحديث الطلاب", Color.FromArgb(24, 119, 242), 104)
        btnRefresh.Dock = DockStyle.Fill
        btnRefresh.Margin = New Padding(4, 17, 4, 3)
        tblFilters.Controls.Add(btnRefresh, 0, 0)
        tblFilters.Controls.Add(CreateManualAttendanceFilterField("البحث السريع", txtManualAttendanceSearch), 1, 0)
        tblFilters.Controls.Add(CreateManualAttendanceFilterField("فرز الحالة", cmbManualAttendanceStatus), 2, 0)
        tblFilters.Controls.Add(CreateManualAttendanceFilterField("الفصل", cmbManualAttendanceClass), 3, 0)
        tblFilters.Controls.Add(CreateManualAttendanceFilterField("الصف", cmbManualAttendanceGrade), 4, 0)
        tblFilters.Controls.Add(CreateManualAttendanceFilterField("التاريخ", dtpManualAttendanceDate), 5, 0)
        pnlFiltersCard.Controls.Add(tblFilters)

        Dim pnlGridCard As New AttendanceSurfacePanel() With {
            .Name = "pnlManualAttendanceGridCard",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(1),
            .BackColor = Color.White,
            .BorderColor = Color.FromArgb(8, 31, 78),
            .BorderWidth = 0.9F,
            .CornerRadius = 13
        }

        Dim tblGridLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .BackColor = Color.Transparent,
            .RightToLeft = RightToLeft.No,
            .ColumnCount = 1,
            .RowCount = 2
        }
        tblGridLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        tblGridLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32.0F))
        tblGridLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim pnlGridHeader As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .BackColor = Color.FromArgb(251, 252, 254),
            .RightToLeft = RightToLeft.No
        }
        Dim lblGridTitle As New Label() With {
            .Text = "قائمة الطلاب",
            .Dock = DockStyle.Right,
            .Width = 155,
            .Font = New Drawing.Font("Cairo", 9, FontStyle.Bold),
            .ForeColor = Color.FromArgb(35, 45, 65),
            .TextAlign = ContentAlignment.MiddleRight,
            .Padding = New Padding(0, 0, 14, 0)
        }
        ' The hint follows IsFingerprintEnabled(). With fingerprints, times come from the device.
        ' Without them, choosing late stamps the time, and a double-click edits it.
        Dim lblGridHint As New Label() With {
            .Text = If(IsFingerprintEnabled(), "وقت البصمة يأتي من الجهاز ولا يمكن تعديله", "اختر متأخر لتسجيل الوقت تلقائياً؛ انقر مرتين على الوقت لتعديله"),
            .Dock = DockStyle.Fill,
            .Font = New Drawing.Font("Cairo", 7.3F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(115, 125, 140),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(14, 0, 0, 0)
        }
        ' The Fill label is added first and the Right-docked title last. WinForms docks the
        ' last-added control first, so the title takes its 155 pixels on the right and the hint
        ' fills what is left.
        pnlGridHeader.Controls.Add(lblGridHint)
        pnlGridHeader.Controls.Add(lblGridTitle)

        ' Columns are cleared after the grid is configured, so the columns added below make up the
        ' whole schema.
        dgvManualAttendance = New DataGridView()
        ConfigureManualAttendanceProfessionalGrid(dgvManualAttendance)
        dgvManualAttendance.Columns.Clear()
        ' Hidden key column. The visible columns start with the national ID.
        Dim colId As New DataGridViewTextBoxColumn() With {.Name = "ContactID", .HeaderText = "الرقم", .Visible = False}
        dgvManualAttendance.Columns.Add(colId)
        dgvManualAttendance.Columns.Add("NationalID", "رقم الهوية")
        dgvManualAttendance.Columns.Add("StudentName", "اسم الطالب")
        dgvManualAttendance.Columns.Add("GradeName", "الصف")
        dgvManualAttendance.Columns.Add("ClassName", "الفصل")
        ' The header text depends on fingerprint mode. The ReadOnly value set here is overridden
        ' further down, where the column is made read-only in every case, so a time is changed
        ' only through the double-click editor.
        Dim colFirstPunchTime As New DataGridViewTextBoxColumn() With {.Name = "FirstPunchTime", .HeaderText = If(IsFingerprintEnabled(), "وقت التبصيم", "وقت الحضور"), .ReadOnly = IsFingerprintEnabled()}
        dgvManualAttendance.Columns.Add(colFirstPunchTime)
        Dim colLastPunchTime As New DataGridViewTextBoxColumn() With {.Name = "LastPunchTime", .HeaderText = "آخر بصمة", .ReadOnly = True}
        dgvManualAttendance.Columns.Add(colLastPunchTime)
        ' The status combo holds the five status strings. The CellValueChanged, CellDoubleClick
        ' and CellBeginEdit handlers compare cell values against the exact late text (متأخر).
        Dim colStatusCombo As New DataGridViewComboBoxColumn() With {.Name = "AttendanceStatus", .HeaderText = "تعديل الحالة"}
        colStatusCombo.Items.AddRange("حاضر", "غائب", "متأخر", "مستأذن", "غياب بعذر")
        colStatusCombo.FlatStyle = FlatStyle.Flat
        colStatusCombo.DisplayStyle = DataGridViewComboBoxDisplayStyle.ComboBox
        ' Setting DisplayStyleForCurrentCellOnly to False draws the dropdown arrow in every row,
        ' not just the current cell.
        colStatusCombo.DisplayStyleForCurrentCellOnly = False
        dgvManualAttendance.Columns.Add(colStatusCombo)
        Dim colLateMinutes As New DataGridViewTextBoxColumn() With {.Name = "LateMinutes", .HeaderText = "مدة التأخر"}
        dgvManualAttendance.Columns.Add(colLateMinutes)
        Dim colNotes As New DataGridViewTextBoxColumn() With {.Name = "Notes", .HeaderText = "ملاحظات"}
        dgvManualAttendance.Columns.Add(colNotes)

        ' FillWeight values are relative and take effect only for columns in Fill auto-size mode.
        ' The visible weights add up to 833, so the student name gets about 180/833, roughly 22%
        ' of the fill width.
        dgvManualAttendance.Columns("NationalID").FillWeight = 92
        dgvManualAttendance.Columns("StudentName").FillWeight = 180
        dgvManualAttendance.Columns("GradeName").FillWeight = 90
        dgvManualAttendance.Columns("ClassName").FillWeight = 58
        dgvManualAttendance.Columns("FirstPunchTime").FillWeight = 72
        dgvManualAttendance.Columns("LastPunchTime").FillWeight = 72
        dgvManualAttendance.Columns("AttendanceStatus").FillWeight = 82
        dgvManualAttendance.Columns("LateMinutes").FillWeight = 112
        dgvManualAttendance.Columns("Notes").FillWeight = 75
        ' Only the status, late-minutes and notes columns stay editable at the column level. Late
        ' minutes are restricted further in the CellBeginEdit handler.
        dgvManualAttendance.Columns("NationalID").ReadOnly = True
        dgvManualAttendance.Columns("StudentName").ReadOnly = True
        dgvManualAttendance.Columns("GradeName").ReadOnly = True
        dgvManualAttendance.Columns("ClassName").ReadOnly = True
        dgvManualAttendance.Columns("FirstPunchTime").ReadOnly = True
        dgvManualAttendance.Columns("LastPunchTime").ReadOnly = True
        ' The wizard hides the last-punch column and shows only the first time.
        If attendanceWizardActive Then
            dgvManualAttendance.Columns("LastPunchTime").Visible = False
        End If

        tblGridLayout.Controls.Add(pnlGridHeader, 0, 0)
        tblGridLayout.Controls.Add(dgvManualAttendance, 0, 1)
        pnlGridCard.Controls.Add(tblGridLayout)

        Dim pnlFooterCard As New AttendanceSurfacePanel() With {
            .Name = "pnlManualAttendanceFooter",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(8, 8, 8, 8),
            .BackColor = Color.White,
            .BorderColor = Color.FromArgb(8, 31, 78),
            .BorderWidth = 0.9F,
            .CornerRadius = 13
        }

        Dim tblFooterLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .BackColor = Color.Transparent,
            .RightToLeft = RightToLeft.No,
            .ColumnCount = 2,
            .RowCount = 1
        }
        ' The button column is 425 pixels in wizard mode and 545 otherwise. The rest of the footer
        ' goes to the summary labels.
        tblFooterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, If(attendanceWizardActive, 425.0F, 545.0F)))
        tblFooterLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        tblFooterLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        ' Kept in a form field so code outside this method can reach the footer layout after the
        ' page is built.
        tblManualAttendanceFooterLayout = tblFooterLayout

        ' The buttons flow left to right without wrapping. A button that does not fit the column's
        ' width is clipped rather than moved to a new line.
        Dim pnlButtons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0, 12, 0, 0),
            .BackColor = Color.Transparent,
            .RightToLeft = RightToLeft.No,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False
        }

        Dim btnBack = CreateStandardScreenBackButton("btnBackManualAttendance")
        btnBack.Margin = New Padding(0, 10, 10, 0)

        Dim btnAllPresent = CreateManualAttendanceActionButton("اعتبار الكل حاضر", Color.FromArgb(0, 150, 90), 132)
        btnAllPresent.Height = 40
        btnAllPresent.Margin = New Padding(0, 10, 10, 0)

        ' Outside the wizard the caption is "approve and save". In the wizard, before any send, it
        ' is "save and choose sending". After the first send it is "save and continue to absence"
        ' when late went first, and "continue to lateness" otherwise.
        Dim btnSave = CreateManualAttendanceActionButton(If(attendanceWizardActive, If(attendanceWizardFirstSendStageCompleted, If(attendanceWizardFirstSendType = "متأخر", "حفظ والمتابعة للغياب", "حفظ والمتابعة للتأخر"), "حفظ واختيار الإرسال"), "اعتماد وحفظ التحضير"), Color.FromArgb(8, 31, 78), If(attendanceWizardActive, 210, 168))
        btnSave.Height = 40
        btnSave.Margin = New Padding(0, 10, 0, 0)

        Dim btnDayMode = CreateManualAttendanceActionButton("حالة اليوم الدراسي", Color.FromArgb(33, 104, 154), 154)
        btnDayMode.Name = "btnAttendanceDayMode"
        btnDayMode.Height = 40
        btnDayMode.Margin = New Padding(10, 10, 0, 0)
        ' The school-day mode button is hidden in wizard mode. Its click is routed to
        ' btnManualAttendanceDayMode_Click.
        btnDayMode.Visible = Not attendanceWizardActive
        AddHandler btnDayMode.Click, Sub(sender, e) btnManualAttendanceDayMode_Click()

        ' The deferred send button starts hidden, and no code in this method shows it. It is
        ' stored in a field so other code can toggle it.
        btnManualAttendanceDeferredSend = CreateManualAttendanceActionButton("إرسال الغياب والتأخر", Color.FromArgb(245, 124, 0), 174)
        btnManualAttendanceDeferredSend.Name = "btnManualAttendanceDeferredSend"
        btnManualAttendanceDeferredSend.Height = 40
        btnManualAttendanceDeferredSend.Margin = New Padding(10, 10, 0, 0)
        btnManualAttendanceDeferredSend.Visible = False

        pnlButtons.Controls.Add(btnBack)
        pnlButtons.Controls.Add(btnAllPresent)
        pnlButtons.Controls.Add(btnSave)
        pnlButtons.Controls.Add(btnDayMode)
        pnlButtons.Controls.Add(btnManualAttendanceDeferredSend)

        Dim pnlSummary As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .BackColor = Color.Transparent,
            .RightToLeft = RightToLeft.No
        }

        ' The starting text shows all six counts as zero, until UpdateManualAttendanceSummary runs
        ' after a status edit.
        lblManualAttendanceSummary = New Label() With {
            .Dock = DockStyle.Top,
            .Height = 21,
            .Text = "الإجمالي: 0   |   حاضر: 0   |   غائب: 0   |   متأخر: 0   |   مستأذن: 0   |   بعذر: 0",
            .Font = New Drawing.Font("Cairo", 7.8F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(35, 45, 65),
            .TextAlign = ContentAlignment.BottomRight,
            .Padding = New Padding(0, 0, 14, 0)
        }
        lblManualAttendanceDayState = New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "جاهز للمراجعة",
            .Font = New Drawing.Font("Cairo", 7.0F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(105, 115, 130),
            .TextAlign = ContentAlignment.TopRight,
            .Padding = New Padding(0, 0, 14, 0)
        }

        ' The send-state label is visible only in wizard mode. Its text and colour show which send
        ' order was chosen and whether the first send is done.
        lblManualAttendanceSendState = New Label() With {
            .Dock = DockStyle.Bottom,
            .Height = 28,
            .Font = New Drawing.Font("Cairo", 7.8F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleRight,
            .Padding = New Padding(0, 0, 14, 0),
            .BackColor = Color.Transparent
        }
        If attendanceWizardActive Then
            lblManualAttendanceSendState.Visible = True
            ' Unlike the subtitle, this branch treats any first-send type other than late as
            ' absence. So with a completed first send it shows either "lateness sent, absence
            ' remaining" or "absence sent, lateness remaining".
            If attendanceWizardFirstSendStageCompleted Then
                Dim firstSentKind = If(attendanceWizardFirstSendType = "متأخر", "التأخر", "الغياب")
                Dim remainingKind = If(attendanceWizardFirstSendType = "متأخر", "الغياب", "التأخر")
                lblManualAttendanceSendState.Text = "✓ تم إرسال " & firstSentKind & " بنجاح   •   المتبقي: إرسال " & remainingKind
                lblManualAttendanceSendState.ForeColor = Color.FromArgb(0, 130, 78)
            ElseIf attendanceWizardFirstSendType = "متأخر" Then
                lblManualAttendanceSendState.Text = "ترتيب الإرسال المحدد: التأخر أولًا ثم الغياب   •   لم يتم الإرسال بعد"
                lblManualAttendanceSendState.ForeColor = Color.FromArgb(245, 124, 0)
            ElseIf attendanceWizardFirstSendType = "غائب" Then
                lblManualAttendanceSendState.Text = "ترتيب الإرسال المحدد: الغياب أولًا ثم التأخر   •   لم يتم الإرسال بعد"
                lblManualAttendanceSendState.ForeColor = Color.FromArgb(210, 65, 65)
            Else
                lblManualAttendanceSendState.Text = "لم يتم إرسال الغياب أو التأخر بعد"
                lblManualAttendanceSendState.ForeColor = Color.FromArgb(105, 115, 130)
            End If
        Else
            lblManualAttendanceSendState.Visible = False
        End If

        ' The last-added control docks first, so the Bottom send-state label and then the Top
        ' summary label take their heights, and the day-state label fills the middle.
        pnlSummary.Controls.Add(lblManualAttendanceDayState)
        pnlSummary.Controls.Add(lblManualAttendanceSummary)
        pnlSummary.Controls.Add(lblManualAttendanceSendState)

        tblFooterLayout.Controls.Add(pnlButtons, 0, 0)
        tblFooterLayout.Controls.Add(pnlSummary, 1, 0)
        pnlFooterCard.Controls.Add(tblFooterLayout)

        ' Controls go into the even rows 0, 2, 4 and 6. The odd rows are the 4-pixel gaps.
        tblContent.Controls.Add(tblSummary, 0, 0)
        tblContent.Controls.Add(pnlFiltersCard, 0, 2)
        tblContent.Controls.Add(pnlGridCard, 0, 4)
        tblContent.Controls.Add(pnlFooterCard, 0, 6)

        ' The content table goes below the steps bar in the wizard (row 2) or directly below the
        ' header (row 1).
        tblRoot.Controls.Add(tblContent, 0, If(attendanceWizardActive, 2, 1))
        pnlContainer.Controls.Add(tblRoot)
        ' BringToFront puts the root table first in the container's z-order, so as a Fill control
        ' it is docked last and takes whatever space other docked controls leave.
        tblRoot.BringToFront()

        AddHandler dgvManualAttendance.CellFormatting, AddressOf ManualAttendanceGrid_CellFormatting
        AddHandler dgvManualAttendance.CellPainting, AddressOf ManualAttendanceGrid_CellPaintingLateMinutes
        ' A mouse-down on a status cell ends any pending edit, selects only that row, makes the
        ' cell current and starts editing. The dropdown is opened through BeginInvoke, so it runs
        ' after the grid finishes handling the mouse-down.
        AddHandler dgvManualAttendance.CellMouseDown, Sub(sender, e)
                                                          If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso dgvManualAttendance.Columns(e.ColumnIndex).Name = "AttendanceStatus" Then
                                                              dgvManualAttendance.EndEdit()
                                                              dgvManualAttendance.ClearSelection()
                                                              dgvManualAttendance.CurrentCell = dgvManualAttendance.Rows(e.RowIndex).Cells(e.ColumnIndex)
                                                              dgvManualAttendance.Rows(e.RowIndex).Selected = True
                                                              dgvManualAttendance.BeginEdit(True)
                                                              Me.BeginInvoke(New MethodInvoker(Sub() PopupManualAttendanceStatusCombo(dgvManualAttendance)))
                                                          End If
                                                      End Sub
        ' DropDownList stops the user from typing a status that is not one of the combo items.
        AddHandler dgvManualAttendance.EditingControlShowing, Sub(sender, e)
                                                                  Dim combo = TryCast(e.Control, ComboBox)
                                                                  If combo IsNot Nothing Then
                                                                      combo.DropDownStyle = ComboBoxStyle.DropDownList
                                                                  End If
                                                              End Sub
        AddHandler dgvManualAttendance.CurrentCellDirtyStateChanged, AddressOf dgvManualAttendance_CurrentCellDirtyStateChanged
        ' Suppresses the grid's DataError exception. A cell value that is not among the combo
        ' items, for example, does not raise an exception out of the grid.
        AddHandler dgvManualAttendance.DataError, Sub(sender, e) e.ThrowException = False
        ' Skipped while manualAttendanceGridLoading is true, so only user edits of the status cell
        ' reach this logic.
        AddHandler dgvManualAttendance.CellValueChanged, Sub(sender, e)
                                                             If Not manualAttendanceGridLoading AndAlso e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso dgvManualAttendance.Columns(e.ColumnIndex).Name = "AttendanceStatus" Then
                                                                 Dim selectedManualStatus As String = Convert.ToString(dgvManualAttendance.Rows(e.RowIndex).Cells("AttendanceStatus").Value).Trim()
                                                                 ' Any status other than late resets late minutes to
                                                                 ' 0. For example, changing a late row to present
                                                                 ' leaves 0 minutes, and the manual time is cleared
                                                                 ' next.
                                                                 If selectedManualStatus <> "متأخر" Then
                                                                     dgvManualAttendance.Rows(e.RowIndex).Cells("LateMinutes").Value = 0
                                                                 End If
                                                                 ' Without fingerprints, choosing late stamps the
                                                                 ' current clock time (HH:mm:ss) and then recomputes
                                                                 ' the row's late minutes from it. Any other status
                                                                 ' clears the time. With fingerprints, the device
                                                                 ' time is left untouched.
                                                                 If Not IsFingerprintEnabled() Then
                                                                     Dim manualTimeCell = dgvManualAttendance.Rows(e.RowIndex).Cells("FirstPunchTime")
                                                                     If selectedManualStatus = "متأخر" Then
                                                                         manualTimeCell.Value = DateTime.Now.ToString("HH:mm:ss")
                                                                         UpdateManualLateMinutesForRow(e.RowIndex)
                                                                     Else
                                                                         manualTimeCell.Value = ""
                                                                     End If
                                                                 End If
                                                                 ' Repaints the row and refreshes the counts at once.
                                                                 ' The filter is posted with BeginInvoke, so row
                                                                 ' visibility changes after this event returns rather
                                                                 ' than inside it.
                                                                 dgvManualAttendance.InvalidateRow(e.RowIndex)
                                                                 UpdateManualAttendanceSummary()
                                                                 Me.BeginInvoke(New MethodInvoker(Sub() ApplyManualAttendanceStatusFilter()))
                                                             End If
                                                         End Sub
        ' A double-click opens the time editor only when fingerprints are off and the row is late.
        ' Otherwise it returns without doing anything.
        AddHandler dgvManualAttendance.CellDoubleClick, Sub(sender, e)
                                                            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso dgvManualAttendance.Columns(e.ColumnIndex).Name = "FirstPunchTime" Then
                                                                If IsFingerprintEnabled() OrElse Convert.ToString(dgvManualAttendance.Rows(e.RowIndex).Cells("AttendanceStatus").Value).Trim() <> "متأخر" Then Return
                                                                ShowManualLateTimeEditor(e.RowIndex)
                                                            End If
                                                        End Sub
        ' In-grid editing of the first-time cell is always cancelled. Late minutes can be edited
        ' in place only when fingerprints are on and the row is late. For example, with
        ' fingerprints on, a present row is cancelled and a late row is allowed.
        AddHandler dgvManualAttendance.CellBeginEdit, Sub(sender, e)
                                                          If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
                                                              Dim columnName = dgvManualAttendance.Columns(e.ColumnIndex).Name
                                                              If columnName = "LateMinutes" OrElse columnName = "FirstPunchTime" Then
                                                                  If columnName = "FirstPunchTime" Then
                                                                      e.Cancel = True
                                                                      Return
                                                                  End If
                                                                  If columnName = "LateMinutes" AndAlso Not IsFingerprintEnabled() Then
                                                                      e.Cancel = True
                                                                      Return
                                                                  End If
                                                                  If Convert.ToString(dgvManualAttendance.Rows(e.RowIndex).Cells("AttendanceStatus").Value).Trim() <> "متأخر" Then
                                                                      e.Cancel = True
                                                                      Return
                                                                  End If
                                                              End If
                                                          End If
                                                      End Sub

        ' Ends the suspension started above and forces the layout before the loaders fill the
        ' controls.
        pnlContainer.ResumeLayout(True)
        pnlContainer.PerformLayout()

        ' Grades load first, then the grid, then the status filter is applied to the loaded rows.
        ' The change handlers are not attached yet, so these calls do not cascade into repeated
        ' grid reloads.
        LoadManualAttendanceGrades()
        LoadManualAttendanceGrid()
        ApplyManualAttendanceStatusFilter()
        RefreshManualAttendanceDayModeUi()

        ' Each handler goes through RunManualAttendanceControlSafely with the name of the routine
        ' it runs.
        AddHandler btnRefresh.Click, Sub(sender, e) RunManualAttendanceControlSafely("LoadManualAttendanceGrid", Sub() LoadManualAttendanceGrid())
        AddHandler btnAllPresent.Click, Sub(sender, e) btnManualAttendanceMarkAllPresent_Click()
        AddHandler btnSave.Click, Sub(sender, e) SaveManualAttendance()
        AddHandler btnManualAttendanceDeferredSend.Click, Sub(sender, e) btnManualAttendanceSendNow_Click()
        AddHandler btnBack.Click, Sub(sender, e) btnBackFromAttendanceSub_Click()
        ' Changing the date, grade or class reloads the grid. Changing the status or the search
        ' text only re-applies the filter to the rows already loaded.
        AddHandler dtpManualAttendanceDate.ValueChanged, Sub(sender, e) RunManualAttendanceControlSafely("LoadManualAttendanceGrid", Sub() LoadManualAttendanceGrid())
        AddHandler cmbManualAttendanceGrade.SelectedIndexChanged, Sub(sender, e) RunManualAttendanceControlSafely("LoadManualAttendanceGrid", Sub() LoadManualAttendanceGrid())
        AddHandler cmbManualAttendanceClass.SelectedIndexChanged, Sub(sender, e) RunManualAttendanceControlSafely("LoadManualAttendanceGrid", Sub() LoadManualAttendanceGrid())
        AddHandler cmbManualAttendanceStatus.SelectedIndexChanged, Sub(sender, e) RunManualAttendanceControlSafely("ApplyManualAttendanceStatusFilter", Sub() ApplyManualAttendanceStatusFilter())
        ' Focusing the box clears the placeholder and switches to black text. Leaving it empty
        ' brings the gray placeholder back.
        AddHandler txtManualAttendanceSearch.GotFocus, Sub(sender, e)
                                                           If txtManualAttendanceSearch.Text.Trim() = AttendanceReportSearchPlaceholder Then
                                                               txtManualAttendanceSearch.Text = ""
                                                               txtManualAttendanceSearch.ForeColor = Color.Black
                                                           End If
                                                       End Sub
        AddHandler txtManualAttendanceSearch.LostFocus, Sub(sender, e)
                                                            If txtManualAttendanceSearch.Text.Trim() = "" Then
                                                                txtManualAttendanceSearch.Text = AttendanceReportSearchPlaceholder
                                                                txtManualAttendanceSearch.ForeColor = Color.Gray
                                                            End If
                                                        End Sub
        ' Every text change re-runs the status filter, including the changes made by the
        ' placeholder swaps above.
        AddHandler txtManualAttendanceSearch.TextChanged, Sub(sender, e) RunManualAttendanceControlSafely("ApplyManualAttendanceStatusFilter", Sub() ApplyManualAttendanceStatusFilter())
    End Sub

End Class
