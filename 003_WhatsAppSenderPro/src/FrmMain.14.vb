' Builds two report screens, one for teachers and one for students, inside the page container and
' lays them out right to left: a row of five stat cards, a filter row, a grid, and bottom buttons
' for export and back. Each screen loads its table once and binds the grid to that table's default
' view. Local lambdas share that table, a loading flag and the stat counters, so any filter change
' builds a filter expression, rebinds the grid to a filtered view and refreshes the cards. The
' export buttons read the table again, apply the same expression, and pass a column-mapped copy to
' shared spreadsheet and PDF helpers. Helpers at the end format the teachers grid, pick its export
' columns and compose the caption for the printed filter.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Globalization

Imports ClosedXML.Excel

Partial Public Class FrmMain
    Inherits Form

#Region "تقرير المعلمين"
    ''' <summary>
    ''' Builds the teachers report page from scratch on each call. All live behaviour is in lambdas
    ''' declared below, which close over the controls, the loaded table and the counters. The setup
    ''' order is fixed: controls first, then binding, then lambda assignment, then list loading and
    ''' a first filter pass, and only then event handlers, so the setup itself never triggers a
    ''' handler.
    ''' </summary>
    Private Sub ShowTeachersReport()
        Dim page = CreatePageContainer(
            "تقرير المعلمين",
            "عرض بيانات المعلمين مع البحث والتصفية"
        )

        ' Layout is suspended on the page and on the body panel while dozens of bounds and anchors
        ' are set, so each assignment does not force its own layout pass. Both are resumed near
        ' the end of the method.
        page.SuspendLayout()
        page.BackColor = Color.FromArgb(245, 247, 250)

        Dim layoutPanel As New Panel()
        layoutPanel.Name = "pnlTeachersReportBody"
        layoutPanel.Left = 35
        layoutPanel.Top = 145
        ' The body keeps a 35 px margin on the left and right. Its height leaves 145 px above for
        ' the header and ends 50 px above the page bottom (145 + page.Height - 195 = page.Height -
        ' 50), which is exactly where the bottom button row starts.
        layoutPanel.Width = page.Width - 70
        layoutPanel.Height = page.Height - 195
        layoutPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        layoutPanel.BackColor = Color.White
        layoutPanel.BorderStyle = BorderStyle.None
        layoutPanel.RightToLeft = RightToLeft.Yes
        page.Controls.Add(layoutPanel)

        layoutPanel.SuspendLayout()

        ' The table is read once here. The grid, the specialization list and the stat cards all
        ' work from this instance for the life of the page, while each export reads a fresh copy
        ' at click time.
        Dim reportTable As DataTable = GetTeachersReportTable()

        ' These counters are passed to GetTeachersReportStatsData on every stats refresh, and
        ' their values are then copied into the card labels. They start at 0, so the cards show
        ' zero until the first refresh runs.
        Dim totalTeachers As Integer = 0
        Dim visibleTeachers As Integer = 0
        Dim teachersWithMobile As Integer = 0
        Dim teachersWithoutMobile As Integer = 0

        ' ترتيب الكروت من اليمين إلى اليسار وتوسيطها
        Dim statsSpacing As Integer = 10
        Dim statsLeftMargin As Integer = 16
        ' Each of the five cards gets an equal share of the panel's client width after two 16 px
        ' outer margins and four 10 px gaps are removed, with a floor of 125 px. Example: a client
        ' width of 900 gives (900 - 32 - 40) \ 5 = 165.
        Dim statWidth As Integer = Math.Max(
            125,
            (layoutPanel.ClientSize.Width - (statsLeftMargin * 2) - (statsSpacing * 4)) \ 5
        )
        Dim statHeight As Integer = 54

        Dim statsTotalWidth As Integer = (statWidth * 5) + (statsSpacing * 4)
        ' Centres the card row. With width 900 and 165 px cards, the total is 165*5 + 40 = 865, so
        ' statsLeft = max(16, (900 - 865) \ 2 = 17) = 17. When the 125 px floor makes the row
        ' wider than the panel, the row starts at 16 and runs past the right edge.
        Dim statsLeft As Integer = Math.Max(
            statsLeftMargin,
            (layoutPanel.ClientSize.Width - statsTotalWidth) \ 2
        )

        ' Slot positions are counted from the left, so slot 5 is the rightmost. With statsLeft 17
        ' and a step of 165 + 10 = 175, stat5Left = 17 + 700 = 717 and stat1Left = 17.
        Dim stat5Left As Integer = statsLeft + (statWidth + statsSpacing) * 4
        Dim stat4Left As Integer = statsLeft + (statWidth + statsSpacing) * 3
        Dim stat3Left As Integer = statsLeft + (statWidth + statsSpacing) * 2
        Dim stat2Left As Integer = statsLeft + (statWidth + statsSpacing)
        Dim stat1Left As Integer = statsLeft

        Dim lblStatTotal = CreateReportStatLabel(
            "lblTeachersReportTotal",
            "إجمالي المعلمين",
            "0",
            Color.FromArgb(52, 152, 219)
        )

        Dim lblStatVisible = CreateReportStatLabel(
            "lblTeachersReportVisible",
            "النتائج الظاهرة",
            "0",
            Color.FromArgb(35, 45, 65)
        )

        Dim lblStatWithMobile = CreateReportStatLabel(
            "lblTeachersReportWithMobile",
            "لديهم رقم جوال",
            "0",
            Color.FromArgb(0, 150, 90)
        )

        Dim lblStatWithoutMobile = CreateReportStatLabel(
            "lblTeachersReportWithoutMobile",
            "بدون رقم جوال",
            "0",
            Color.FromArgb(123, 31, 162)
        )

        Dim lblStatSpecializationsCount = CreateReportStatLabel(
            "lblTeachersReportSpecializations",
            "عدد التخصصات",
            "0",
            Color.FromArgb(243, 156, 18)
        )

        ' The total goes in the rightmost slot and the specializations count in the leftmost one,
        ' so in right-to-left reading order the row runs from the total to the breakdowns.
        lblStatTotal.SetBounds(stat5Left, 14, statWidth, statHeight)
        lblStatVisible.SetBounds(stat4Left, 14, statWidth, statHeight)
        lblStatWithMobile.SetBounds(stat3Left, 14, statWidth, statHeight)
        lblStatWithoutMobile.SetBounds(stat2Left, 14, statWidth, statHeight)
        lblStatSpecializationsCount.SetBounds(stat1Left, 14, statWidth, statHeight)

        ' With neither Left nor Right anchored, each card moves by half of any change in the
        ' panel's width and keeps its own width. The whole row therefore stays centred when the
        ' page is resized.
        lblStatTotal.Anchor = AnchorStyles.Top
        lblStatVisible.Anchor = AnchorStyles.Top
        lblStatWithMobile.Anchor = AnchorStyles.Top
        lblStatWithoutMobile.Anchor = AnchorStyles.Top
        lblStatSpecializationsCount.Anchor = AnchorStyles.Top

        layoutPanel.Controls.Add(lblStatTotal)
        layoutPanel.Controls.Add(lblStatVisible)
        layoutPanel.Controls.Add(lblStatWithMobile)
        layoutPanel.Controls.Add(lblStatWithoutMobile)
        layoutPanel.Controls.Add(lblStatSpecializationsCount)

        ' Geometry of the filter row: captions sit 21 px above the inputs, and inputs are 34 px
        ' high. The inputs are chained from the right edge (search, then specialization, then
        ' mobile status), each 10 px to the left of the one before it.
        Dim filterLabelTop As Integer = 75
        Dim filterInputsTop As Integer = 96
        Dim filterHeight As Integer = 34
        Dim filterGap As Integer = 10
        Dim filterRightMargin As Integer = 20

        Dim searchWidth As Integer = 280
        Dim filterWidth As Integer = 150
        Dim refreshWidth As Integer = 110

        Dim txtTeachersReportSearch = New TextBox()
        txtTeachersReportSearch.Name = "txtTeachersReportSearch"
        txtTeachersReportSearch.Width = searchWidth
        txtTeachersReportSearch.Height = filterHeight
        ' Right-aligned: the search box ends 20 px from the panel's right edge, so with a panel
        ' width of 1000 it starts at 1000 - 20 - 280 = 700. The Top|Right anchor keeps that gap
        ' when the panel resizes.
        txtTeachersReportSearch.Left = layoutPanel.Width - filterRightMargin - txtTeachersReportSearch.Width
        txtTeachersReportSearch.Top = filterInputsTop
        txtTeachersReportSearch.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        txtTeachersReportSearch.Font = New Font("Cairo", 9.0F, FontStyle.Regular)
        txtTeachersReportSearch.RightToLeft = RightToLeft.Yes
        txtTeachersReportSearch.TextAlign = HorizontalAlignment.Center

        Dim lblTeachersReportSearch As New Label()
        lblTeachersReportSearch.Text = "البحث باسم المعلم أو رقم الهوية أو الجوال"
        ' Each caption label copies the X position and width of its input. Both are anchored
        ' Top|Right, so caption and input move together.
        lblTeachersReportSearch.SetBounds(txtTeachersReportSearch.Left, filterLabelTop, txtTeachersReportSearch.Width, 20)
        lblTeachersReportSearch.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblTeachersReportSearch.Font = New Font("Cairo", 7.5F, FontStyle.Bold)
        lblTeachersReportSearch.ForeColor = Color.FromArgb(90, 100, 115)
        lblTeachersReportSearch.TextAlign = ContentAlignment.MiddleRight

        Dim cmbTeachersReportSpecialization = New ComboBox()
        cmbTeachersReportSpecialization.Name = "cmbTeachersReportSpecialization"
        cmbTeachersReportSpecialization.Width = filterWidth
        cmbTeachersReportSpecialization.Height = filterHeight
        ' Continuing the example, the specialization combo starts at 700 - 10 - 150 = 540, and the
        ' mobile-status combo starts at 540 - 10 - 150 = 380.
        cmbTeachersReportSpecialization.Left = txtTeachersReportSearch.Left - filterGap - cmbTeachersReportSpecialization.Width
        cmbTeachersReportSpecialization.Top = filterInputsTop
        cmbTeachersReportSpecialization.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        cmbTeachersReportSpecialization.Font = New Font("Cairo", 9.0F, FontStyle.Regular)
        ' DropDownList accepts only listed items. Its Text is therefore always one of the loaded
        ' entries, and that Text is what the filter builder and the export caption read.
        cmbTeachersReportSpecialization.DropDownStyle = ComboBoxStyle.DropDownList
        cmbTeachersReportSpecialization.RightToLeft = RightToLeft.Yes

        Dim lblTeachersReportSpecialization As New Label()
        lblTeachersReportSpecialization.Text = "التخصص"
        lblTeachersReportSpecialization.SetBounds(cmbTeachersReportSpecialization.Left, filterLabelTop, cmbTeachersReportSpecialization.Width, 20)
        lblTeachersReportSpecialization.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblTeachersReportSpecialization.Font = New Font("Cairo", 7.5F, FontStyle.Bold)
        lblTeachersReportSpecialization.ForeColor = Color.FromArgb(90, 100, 115)
        lblTeachersReportSpecialization.TextAlign = ContentAlignment.MiddleRight

        Dim cmbTeachersReportMobileStatus = New ComboBox()
        cmbTeachersReportMobileStatus.Name = "cmbTeachersReportMobileStatus"
        cmbTeachersReportMobileStatus.Width = filterWidth
        cmbTeachersReportMobileStatus.Height = filterHeight
        cmbTeachersReportMobileStatus.Left = cmbTeachersReportSpecialization.Left - filterGap - cmbTeachersReportMobileStatus.Width
        cmbTeachersReportMobileStatus.Top = filterInputsTop
        cmbTeachersReportMobileStatus.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        cmbTeachersReportMobileStatus.Font = New Font("Cairo", 9.0F, FontStyle.Regular)
        cmbTeachersReportMobileStatus.DropDownStyle = ComboBoxStyle.DropDownList
        cmbTeachersReportMobileStatus.RightToLeft = RightToLeft.Yes

        Dim lblTeachersReportMobileStatus As New Label()
        lblTeachersReportMobileStatus.Text = "حالة الجوال"
        lblTeachersReportMobileStatus.SetBounds(cmbTeachersReportMobileStatus.Left, filterLabelTop, cmbTeachersReportMobileStatus.Width, 20)
        lblTeachersReportMobileStatus.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblTeachersReportMobileStatus.Font = New Font("Cairo", 7.5F, FontStyle.Bold)
        lblTeachersReportMobileStatus.ForeColor = Color.FromArgb(90, 100, 115)
        lblTeachersReportMobileStatus.TextAlign = ContentAlignment.MiddleRight

        Dim btnRefreshTeachersReport = New Button()
        btnRefreshTeachersReport.Name = "btnRefreshTeachersReport"
        btnRefreshTeachersReport.Text = "تحديث"
        btnRefreshTeachersReport.Width = refreshWidth
        btnRefreshTeachersReport.Height = filterHeight
        ' The refresh button sits at the opposite end of the filter row. It is anchored Left, so
        ' it stays 20 px from the panel's left edge while the filters follow the right edge.
        btnRefreshTeachersReport.Left = 20
        btnRefreshTeachersReport.Top = filterInputsTop
        btnRefreshTeachersReport.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        StyleActionButton(btnRefreshTeachersReport, Color.FromArgb(52, 152, 219))
        btnRefreshTeachersReport.Font = New Font("Cairo", 8.0F, FontStyle.Bold)

        Dim btnTeachersReportExcel As New Button()
        btnTeachersReportExcel.Name = "btnTeachersReportExcel"
        btnTeachersReportExcel.Text = "تصدير إلى Excel"
        btnTeachersReportExcel.Width = 145
        btnTeachersReportExcel.Height = 40
        btnTeachersReportExcel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        ' Width, height and font are set again after StyleActionButton. Because these later
        ' assignments run last, they override whatever the shared styler applies.
        StyleActionButton(btnTeachersReportExcel, Color.FromArgb(0, 150, 90))
        btnTeachersReportExcel.Height = 40
        btnTeachersReportExcel.Font = New Font("Cairo", 7.8F, FontStyle.Bold)

        Dim btnTeachersReportPdf As New Button()
        btnTeachersReportPdf.Name = "btnTeachersReportPdf"
        btnTeachersReportPdf.Text = "تصدير إلى PDF"
        btnTeachersReportPdf.Width = 145
        btnTeachersReportPdf.Height = 40
        ' The export buttons are anchored Bottom|Right and are added to the page, not the panel.
        ' They follow the page's bottom-right corner in the strip below the body panel.
        btnTeachersReportPdf.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        StyleActionButton(btnTeachersReportPdf, Color.FromArgb(192, 57, 43))
        btnTeachersReportPdf.Height = 40
        btnTeachersReportPdf.Font = New Font("Cairo", 7.8F, FontStyle.Bold)

        layoutPanel.Controls.Add(lblTeachersReportSearch)
        layoutPanel.Controls.Add(txtTeachersReportSearch)
        layoutPanel.Controls.Add(lblTeachersReportSpecialization)
        layoutPanel.Controls.Add(cmbTeachersReportSpecialization)
        layoutPanel.Controls.Add(lblTeachersReportMobileStatus)
        layoutPanel.Controls.Add(cmbTeachersReportMobileStatus)
        layoutPanel.Controls.Add(btnRefreshTeachersReport)

        ' On every layout pass of the panel, the refresh button is pinned to x = 20 and given a
        ' width of 110, with the top and height of the mobile-status combo. A combo's height is
        ' set by its font rather than by the 34 assigned above, so the button matches the combo's
        ' real height.
        AddHandler layoutPanel.Layout,
        Sub(sender As Object, e As LayoutEventArgs)
            btnRefreshTeachersReport.SetBounds(
                20,
                cmbTeachersReportMobileStatus.Top,
                110,
                cmbTeachersReportMobileStatus.Height
            )
        End Sub

        ' The same bounds are applied once right away, because layout is suspended and the Layout
        ' handler will not run until layout resumes.
        btnRefreshTeachersReport.SetBounds(20, cmbTeachersReportMobileStatus.Top, 110, cmbTeachersReportMobileStatus.Height)

        Dim dgvTeachersReport As New DataGridView()
        dgvTeachersReport.Name = "dgvTeachersReport"

        ' The grid starts at 145, below the filter inputs, which end at 96 + 34 = 130. It stops 25
        ' px above the panel bottom and stretches on all four sides.
        Dim teachersReportGridTop As Integer = 145

        dgvTeachersReport.Left = 20
        dgvTeachersReport.Top = teachersReportGridTop
        dgvTeachersReport.Width = layoutPanel.Width - 40
        dgvTeachersReport.Height = layoutPanel.Height - teachersReportGridTop - 25
        dgvTeachersReport.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        StyleModernGrid(dgvTeachersReport)

        AddHandler dgvTeachersReport.DataBindingComplete,
        Sub(sender As Object, e As DataGridViewBindingCompleteEventArgs)
            FormatTeachersReportGrid(dgvTeachersReport)
        End Sub

        layoutPanel.Controls.Add(dgvTeachersReport)

        dgvTeachersReport.AutoGenerateColumns = True
        dgvTeachersReport.DataSource = reportTable.DefaultView

        ' This format call is made directly as well as from the binding event. The formatter only
        ' assigns properties, so running it twice gives the same result.
        FormatTeachersReportGrid(dgvTeachersReport)

        ' The flag suppresses filter passes while the refresh button resets the three controls.
        ' Without it, each reset would run its own pass against a half-reset set of filters.
        Dim isLoadingTeachersReportFilters As Boolean = False

        ' The lambda variables are declared as Nothing before any is assigned.
        ' applyTeachersReportFilter can then call updateTeachersReportStats, because a closure
        ' reads the variable's current value when it runs, not the value at declaration.
        Dim loadTeachersSpecializations As Action = Nothing
        Dim loadTeachersMobileStatuses As Action(Of String) = Nothing
        Dim updateTeachersReportStats As Action(Of String) = Nothing
        Dim applyTeachersReportFilter As Action = Nothing

        loadTeachersSpecializations =
        Sub()
            ' BeginUpdate/EndUpdate stop repainting while the items are replaced. Finally ensures
            ' EndUpdate runs even if the list query throws.
            cmbTeachersReportSpecialization.BeginUpdate()

            Try
                cmbTeachersReportSpecialization.Items.Clear()

                ' The entries come entirely from GetTeachersReportSpecializationList over the
                ' table loaded once above. The list is not rebuilt later unless this lambda is
                ' called again.
                Dim specializations As List(Of String) = GetTeachersReportSpecializationList(reportTable)

                For Each spec As String In specializations
                    cmbTeachersReportSpecialization.Items.Add(spec)
                Next

                ' Selecting index 0 raises SelectedIndexChanged, but no handler is attached yet at
                ' this point in the setup, so no filter pass runs.
                If cmbTeachersReportSpecialization.Items.Count > 0 Then
                    cmbTeachersReportSpecialization.SelectedIndex = 0
                End If
            Finally
                cmbTeachersReportSpecialization.EndUpdate()
            End Try
        End Sub

        loadTeachersMobileStatuses =
        Sub(selectedStatus As String)
            cmbTeachersReportMobileStatus.BeginUpdate()

            Try
                cmbTeachersReportMobileStatus.Items.Clear()
                cmbTeachersReportMobileStatus.Items.Add("الكل")
                cmbTeachersReportMobileStatus.Items.Add("لديهم رقم جوال")
                cmbTeachersReportMobileStatus.Items.Add("بدون رقم جوال")

                ' Items.Contains compares the argument against the three strings. Any other value,
                ' including Nothing or an empty string, leads to selecting index 0.
                If cmbTeachersReportMobileStatus.Items.Contains(selectedStatus) Then
                    cmbTeachersReportMobileStatus.SelectedItem = selectedStatus
                ElseIf cmbTeachersReportMobileStatus.Items.Count > 0 Then
                    cmbTeachersReportMobileStatus.SelectedIndex = 0
                End If
            Finally
                cmbTeachersReportMobileStatus.EndUpdate()
            End Try
        End Sub

        updateTeachersReportStats =
        Sub(filterExpression As String)
            GetTeachersReportStatsData(
                reportTable,
                filterExpression,
                totalTeachers,
                visibleTeachers,
                teachersWithMobile,
                teachersWithoutMobile
            )

            lblStatTotal.Text = totalTeachers.ToString()
            lblStatVisible.Text = visibleTeachers.ToString()
            lblStatWithMobile.Text = teachersWithMobile.ToString()
            lblStatWithoutMobile.Text = teachersWithoutMobile.ToString()
            lblStatSpecializationsCount.Text = cmbTeachersReportSpecialization.Items.Count.ToString()
        End Sub

        applyTeachersReportFilter =
        Sub()
            ' The lambda returns without touching the grid or the cards in three cases: while the
            ' refresh reset is running, when no table was loaded, or when the bound grid lacks any
            ' of the four columns the filter depends on.
            If isLoadingTeachersReportFilters Then Return
            If reportTable Is Nothing Then Return
            If Not dgvTeachersReport.Columns.Contains("NationalID") OrElse
               Not dgvTeachersReport.Columns.Contains("TeacherName") OrElse
               Not dgvTeachersReport.Columns.Contains("MobileNumber") OrElse
               Not dgvTeachersReport.Columns.Contains("Specialization") Then Return

            ' These fallbacks apply when a control reference is Nothing: an empty search and
            ' "الكل" for both lists.
            Dim safeSearchText As String = ""
            Dim safeSpecializationText As String = "الكل"
            Dim safeMobileStatusText As String = "الكل"

            If Not txtTeachersReportSearch Is Nothing Then
                safeSearchText = txtTeachersReportSearch.Text
            End If

            If Not cmbTeachersReportSpecialization Is Nothing Then
                safeSpecializationText = cmbTeachersReportSpecialization.Text
            End If

            If Not cmbTeachersReportMobileStatus Is Nothing Then
                safeMobileStatusText = cmbTeachersReportMobileStatus.Text
            End If

            ' The three control texts become one row-filter string. The export handlers use the
            ' same builder, so the grid and the exported files are filtered the same way.
            Dim filterExpression As String = GetTeachersReportFilterExpression(
                safeSearchText,
                safeSpecializationText,
                safeMobileStatusText
            )

            ' When no view is returned, the grid stays bound to its previous data source and only
            ' the cards are refreshed with the new expression.
            Dim dv As DataView = BuildTeachersReportFilteredView(reportTable, filterExpression)

            If dv Is Nothing Then
                updateTeachersReportStats(filterExpression)
                Return
            End If

            ' The new DataSource regenerates the columns and fires DataBindingComplete. The direct
            ' format call that follows repeats that formatting.
            dgvTeachersReport.DataSource = dv
            FormatTeachersReportGrid(dgvTeachersReport)
            updateTeachersReportStats(filterExpression)
        End Sub

        ' تحميل التخصصات وحالات الجوال والإحصائيات ثم تطبيق التصفية
        loadTeachersSpecializations()
        ' The specialization list is filled first, then the mobile list is set to "الكل", the
        ' cards are primed, and the first filter pass runs on real selections. Handlers are
        ' attached only after this, so none of these steps trigger an extra pass.
        loadTeachersMobileStatuses("الكل")
        updateTeachersReportStats("الكل")
        applyTeachersReportFilter()

        ' ربط عناصر التصفية مع التنفيذ المباشر ومباشرة لتحديث النتائج
        AddHandler txtTeachersReportSearch.TextChanged,
        Sub(sender As Object, e As EventArgs)
            ' The search box and both combos send every change to the same filter pass. Filtering
            ' is live on each keystroke or selection, with no apply step.
            If isLoadingTeachersReportFilters Then Return
            applyTeachersReportFilter()
        End Sub

        AddHandler cmbTeachersReportSpecialization.SelectedIndexChanged,
        Sub(sender As Object, e As EventArgs)
            If isLoadingTeachersReportFilters Then Return
            applyTeachersReportFilter()
        End Sub

        AddHandler cmbTeachersReportMobileStatus.SelectedIndexChanged,
        Sub(sender As Object, e As EventArgs)
            If isLoadingTeachersReportFilters Then Return
            applyTeachersReportFilter()
        End Sub

        AddHandler btnRefreshTeachersReport.Click,
        Sub(sender As Object, e As EventArgs)
            ' The flag is raised so the three resets below do not each trigger a pass. The single
            ' call after Finally applies them together. The mobile status is reset through Text,
            ' which in a DropDownList selects the matching item.
            isLoadingTeachersReportFilters = True

            Try
                cmbTeachersReportSpecialization.SelectedIndex = 0
                cmbTeachersReportMobileStatus.Text = "الكل"
                txtTeachersReportSearch.Clear()
            Finally
                ' Lowering the flag in Finally keeps it from being left set if a reset throws. A
                ' flag stuck at True would make every later change return early.
                isLoadingTeachersReportFilters = False
            End Try

            applyTeachersReportFilter()
        End Sub

        AddHandler btnTeachersReportExcel.Click,
        Sub(sender As Object, e As EventArgs)
            ' The export reloads the table instead of reusing the grid's view, so the file
            ' reflects the stored data at click time. The filter comes from the same builder and
            ' the current control texts.
            Dim dtForPrint As DataTable = GetTeachersReportTable()

            Dim dv As DataView = BuildTeachersReportFilteredView(
                dtForPrint,
                GetTeachersReportFilterExpression(
                    txtTeachersReportSearch.Text,
                    cmbTeachersReportSpecialization.Text,
                    cmbTeachersReportMobileStatus.Text
                )
            )

            ' A Nothing or empty view stops with a message before the export helper is called.
            If dv Is Nothing OrElse dv.Count = 0 Then
                MessageBox.Show("لا توجد بيانات للتصدير")
                Return
            End If

            ' ToTable copies only the rows that pass the filter, in the view's order, into a new
            ' table owned by this export.
            Dim dtExcel As DataTable = dv.ToTable()

            ' Pairs source column names with Arabic headers for the exported file. TeacherID,
            ' which is hidden in the grid, is not among them.
            Dim columnsExcel As New Dictionary(Of String, String) From {
            {"NationalID", "رقم الهوية"},
            {"TeacherName", "اسم المعلم"},
            {"MobileNumber", "رقم الجوال"},
            {"Specialization", "التخصص"}
        }

            ' The caption records the two list selections and the time the report was made. The
            ' search text is not part of it.
            Dim filterTextExcel As String = GetTeachersReportFilterText(
                cmbTeachersReportSpecialization.Text,
                cmbTeachersReportMobileStatus.Text
            )

            ExportModernSimpleExcelSafe(
                data:=dtExcel,
                columnsMapping:=columnsExcel,
                sheetName:="تقرير المعلمين",
                reportTitle:="تقرير المعلمين",
                filterText:=filterTextExcel,
                footerText:="برنامج توصيل الحافلات المدرسية الذكية"
            )
        End Sub

        AddHandler btnTeachersReportPdf.Click,
        Sub(sender As Object, e As EventArgs)
            ' The PDF path mirrors the spreadsheet path: it reloads, filters and maps the same
            ' four columns, then prints landscape on A4.
            Dim dtForPrint As DataTable = GetTeachersReportTable()

            Dim dv As DataView = BuildTeachersReportFilteredView(
                dtForPrint,
                GetTeachersReportFilterExpression(
                    txtTeachersReportSearch.Text,
                    cmbTeachersReportSpecialization.Text,
                    cmbTeachersReportMobileStatus.Text
                )
            )

            If dv Is Nothing OrElse dv.Count = 0 Then
                MessageBox.Show("لا توجد بيانات للطباعة")
                Return
            End If

            Dim dtPrint As DataTable = dv.ToTable()

            Dim columns As New Dictionary(Of String, String) From {
            {"NationalID", "رقم الهوية"},
            {"TeacherName", "اسم المعلم"},
            {"MobileNumber", "رقم الجوال"},
            {"Specialization", "التخصص"}
        }

            Dim filterText As String = GetTeachersReportFilterText(
                cmbTeachersReportSpecialization.Text,
                cmbTeachersReportMobileStatus.Text
            )

            PrintModernPdfReportSafe(
                data:=dtPrint,
                columnsMapping:=columns,
                paperSize:=PaperKind.A4,
                reportTitle:="تقرير المعلمين",
                filterText:=filterText,
                landscape:=True,
                footerText:="برنامج توصيل الحافلات المدرسية الذكية"
            )
        End Sub

        ' The back button sits 35 px from the left, in line with the body panel's left edge. It
        ' returns to the reports tiles screen.
        Dim btnBackTeachersReport As Button = CreateStandardScreenBackButton("btnBackTeachersReport")
        btnBackTeachersReport.Left = 35
        btnBackTeachersReport.Top = page.Height - 50
        btnBackTeachersReport.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnBackTeachersReport.Click,
        Sub(sender As Object, e As EventArgs)
            ShowReportsTiles()
        End Sub

        page.Controls.Add(btnBackTeachersReport)
        ' The export buttons are placed from the right. The spreadsheet button ends 35 px from the
        ' page edge, and the PDF button ends 10 px to its left. With a page width of 1200, they
        ' start at 1200 - 145 - 35 = 1020 and 1020 - 145 - 10 = 865.
        btnTeachersReportExcel.Left = page.Width - btnTeachersReportExcel.Width - 35
        btnTeachersReportExcel.Top = page.Height - 50
        btnTeachersReportPdf.Left = btnTeachersReportExcel.Left - btnTeachersReportPdf.Width - 10
        btnTeachersReportPdf.Top = page.Height - 50

        page.Controls.Add(btnTeachersReportExcel)
        page.Controls.Add(btnTeachersReportPdf)

        ' Layout resumes in the reverse order of suspension: the panel first, then the page. The
        ' resumed pass applies all the bounds and anchors set above.
        layoutPanel.ResumeLayout()
        page.ResumeLayout()

        ' These calls move the panel and the three bottom buttons to the top of the page's
        ' z-order, so they draw above any other page control they overlap.
        layoutPanel.BringToFront()
        btnBackTeachersReport.BringToFront()
        btnTeachersReportExcel.BringToFront()
        btnTeachersReportPdf.BringToFront()
    End Sub
#End Region

#Region "تقرير الطلاب"

    ''' <summary>
    ''' Builds the students report page on the same plan as the teachers page. Grade and class
    ''' filters replace specialization and mobile status, and the last two cards count grades and
    ''' classes. The setup order is the same, with handlers attached last.
    ''' </summary>
    Private Sub ShowStudentsReport()
        Dim page = CreatePageContainer(
            "تقرير الطلاب",
            "عرض بيانات الطلاب وأولياء الأمور مع البحث والتصفية"
        )

        page.SuspendLayout()
        page.BackColor = Color.FromArgb(245, 247, 250)

        Dim layoutPanel As New Panel()
        layoutPanel.Name = "pnlStudentsReportBody"
        layoutPanel.Left = 35
        layoutPanel.Top = 145
        layoutPanel.Width = page.Width - 70
        layoutPanel.Height = page.Height - 195
        layoutPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        layoutPanel.BackColor = Color.White
        layoutPanel.BorderStyle = BorderStyle.None
        layoutPanel.RightToLeft = RightToLeft.Yes
        page.Controls.Add(layoutPanel)

        layoutPanel.SuspendLayout()

        ' The table is loaded once. The grid, the grade and class lists and the cards all read
        ' this instance, while each export reloads its own copy.
        Dim reportTable As DataTable = GetStudentsReportTable()

        Dim totalStudents As Integer = 0
        Dim visibleStudents As Integer = 0
        Dim studentsWithMobile As Integer = 0
        Dim gradesCount As Integer = 0
        ' classesCount has no initializer, but a Visual Basic Integer local starts at 0, like the
        ' four counters above it.
        Dim classesCount As Integer

        ' ترتيب الكروت من اليمين إلى اليسار وتوسيطها
        Dim statsSpacing As Integer = 10
        Dim statsLeftMargin As Integer = 16
        ' This is the same equal-share rule as on the teachers page. A client width of 700 gives
        ' (700 - 72) \ 5 = 125, right at the floor. A width of 650 would give 115, which is raised
        ' to 125.
        Dim statWidth As Integer = Math.Max(
            125,
            (layoutPanel.ClientSize.Width - (statsLeftMargin * 2) - (statsSpacing * 4)) \ 5
        )
        Dim statHeight As Integer = 54

        Dim statsTotalWidth As Integer = (statWidth * 5) + (statsSpacing * 4)
        ' Continuing with width 650: the row needs 125*5 + 40 = 665 px, so (650 - 665) \ 2 is
        ' negative and the row starts at the 16 px margin instead.
        Dim statsLeft As Integer = Math.Max(
            statsLeftMargin,
            (layoutPanel.ClientSize.Width - statsTotalWidth) \ 2
        )

        Dim stat5Left As Integer = statsLeft + (statWidth + statsSpacing) * 4
        Dim stat4Left As Integer = statsLeft + (statWidth + statsSpacing) * 3
        Dim stat3Left As Integer = statsLeft + (statWidth + statsSpacing) * 2
        Dim stat2Left As Integer = statsLeft + (statWidth + statsSpacing)
        Dim stat1Left As Integer = statsLeft

        Dim lblStatTotal = CreateReportStatLabel(
            "lblStudentsReportTotal",
            "إجمالي الطلاب",
            "0",
            Color.FromArgb(52, 152, 219)
        )

        Dim lblStatVisible = CreateReportStatLabel(
            "lblStudentsReportVisible",
            "النتائج الظاهرة",
            "0",
            Color.FromArgb(35, 45, 65)
        )

        Dim lblStatWithMobile = CreateReportStatLabel(
            "lblStudentsReportWithMobile",
            "لديهم رقم جوال",
            "0",
            Color.FromArgb(0, 150, 90)
        )

        Dim lblStatGradesCount = CreateReportStatLabel(
            "lblStudentsReportGradesCount",
            "عدد الصفوف",
            "0",
            Color.FromArgb(123, 31, 162)
        )

        Dim lblStatClassesCount = CreateReportStatLabel(
            "lblStudentsReportClassesCount",
            "عدد الفصول",
            "0",
            Color.FromArgb(243, 156, 18)
        )

        ' The total goes rightmost and the classes count leftmost, so the reading order matches
        ' the teachers page.
        lblStatTotal.SetBounds(stat5Left, 14, statWidth, statHeight)
        lblStatVisible.SetBounds(stat4Left, 14, statWidth, statHeight)
        lblStatWithMobile.SetBounds(stat3Left, 14, statWidth, statHeight)
        lblStatGradesCount.SetBounds(stat2Left, 14, statWidth, statHeight)
        lblStatClassesCount.SetBounds(stat1Left, 14, statWidth, statHeight)

        lblStatTotal.Anchor = AnchorStyles.Top
        lblStatVisible.Anchor = AnchorStyles.Top
        lblStatWithMobile.Anchor = AnchorStyles.Top
        lblStatGradesCount.Anchor = AnchorStyles.Top
        lblStatClassesCount.Anchor = AnchorStyles.Top

        layoutPanel.Controls.Add(lblStatTotal)
        layoutPanel.Controls.Add(lblStatVisible)
        layoutPanel.Controls.Add(lblStatWithMobile)
        layoutPanel.Controls.Add(lblStatGradesCount)
        layoutPanel.Controls.Add(lblStatClassesCount)

        Dim filterLabelTop As Integer = 75
        Dim filterInputsTop As Integer = 96
        Dim filterHeight As Integer = 34
        Dim filterGap As Integer = 10
        Dim filterRightMargin As Integer = 20

        Dim searchWidth As Integer = 280
        Dim filterWidth As Integer = 150
        Dim refreshWidth As Integer = 110

        Dim txtStudentsReportSearch = New TextBox()
        txtStudentsReportSearch.Name = "txtStudentsReportSearch"
        txtStudentsReportSearch.Width = searchWidth
        txtStudentsReportSearch.Height = filterHeight
        ' The search box ends 20 px from the panel's right edge. The grade combo sits 10 px to its
        ' left and the class combo 10 px further left.
        txtStudentsReportSearch.Left = layoutPanel.Width - filterRightMargin - txtStudentsReportSearch.Width
        txtStudentsReportSearch.Top = filterInputsTop
        txtStudentsReportSearch.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        txtStudentsReportSearch.Font = New Font("Cairo", 9.0F, FontStyle.Regular)
        txtStudentsReportSearch.RightToLeft = RightToLeft.Yes
        txtStudentsReportSearch.TextAlign = HorizontalAlignment.Center

        Dim lblStudentsReportSearch As New Label()
        lblStudentsReportSearch.Text = "البحث باسم الطالب أو رقم الهوية أو الجوال"
        lblStudentsReportSearch.SetBounds(txtStudentsReportSearch.Left, filterLabelTop, txtStudentsReportSearch.Width, 20)
        lblStudentsReportSearch.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblStudentsReportSearch.Font = New Font("Cairo", 7.5F, FontStyle.Bold)
        lblStudentsReportSearch.ForeColor = Color.FromArgb(90, 100, 115)
        lblStudentsReportSearch.TextAlign = ContentAlignment.MiddleRight

        Dim cmbStudentsReportGrade = New ComboBox()
        cmbStudentsReportGrade.Name = "cmbStudentsReportGrade"
        cmbStudentsReportGrade.Width = filterWidth
        cmbStudentsReportGrade.Height = filterHeight
        cmbStudentsReportGrade.Left = txtStudentsReportSearch.Left - filterGap - cmbStudentsReportGrade.Width
        cmbStudentsReportGrade.Top = filterInputsTop
        cmbStudentsReportGrade.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        cmbStudentsReportGrade.Font = New Font("Cairo", 9.0F, FontStyle.Regular)
        cmbStudentsReportGrade.DropDownStyle = ComboBoxStyle.DropDownList
        cmbStudentsReportGrade.RightToLeft = RightToLeft.Yes

        Dim lblStudentsReportGrade As New Label()
        lblStudentsReportGrade.Text = "الصف"
        lblStudentsReportGrade.SetBounds(cmbStudentsReportGrade.Left, filterLabelTop, cmbStudentsReportGrade.Width, 20)
        lblStudentsReportGrade.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblStudentsReportGrade.Font = New Font("Cairo", 7.5F, FontStyle.Bold)
        lblStudentsReportGrade.ForeColor = Color.FromArgb(90, 100, 115)
        lblStudentsReportGrade.TextAlign = ContentAlignment.MiddleRight

        Dim cmbStudentsReportClass = New ComboBox()
        cmbStudentsReportClass.Name = "cmbStudentsReportClass"
        cmbStudentsReportClass.Width = filterWidth
        cmbStudentsReportClass.Height = filterHeight
        cmbStudentsReportClass.Left = cmbStudentsReportGrade.Left - filterGap - cmbStudentsReportClass.Width
        cmbStudentsReportClass.Top = filterInputsTop
        cmbStudentsReportClass.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        cmbStudentsReportClass.Font = New Font("Cairo", 9.0F, FontStyle.Regular)
        cmbStudentsReportClass.DropDownStyle = ComboBoxStyle.DropDownList
        cmbStudentsReportClass.RightToLeft = RightToLeft.Yes

        Dim lblStudentsReportClass As New Label()
        lblStudentsReportClass.Text = "الفصل"
        lblStudentsReportClass.SetBounds(cmbStudentsReportClass.Left, filterLabelTop, cmbStudentsReportClass.Width, 20)
        lblStudentsReportClass.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblStudentsReportClass.Font = New Font("Cairo", 7.5F, FontStyle.Bold)
        lblStudentsReportClass.ForeColor = Color.FromArgb(90, 100, 115)
        lblStudentsReportClass.TextAlign = ContentAlignment.MiddleRight

        Dim btnRefreshStudentsReport = New Button()
        btnRefreshStudentsReport.Name = "btnRefreshStudentsReport"
        btnRefreshStudentsReport.Text = "تحديث"
        btnRefreshStudentsReport.Width = refreshWidth
        btnRefreshStudentsReport.Height = filterHeight
        btnRefreshStudentsReport.Left = 20
        btnRefreshStudentsReport.Top = filterInputsTop
        ' The button is anchored Left and stays 20 px from the panel's left edge, at the opposite
        ' end from the filters.
        btnRefreshStudentsReport.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        StyleActionButton(btnRefreshStudentsReport, Color.FromArgb(52, 152, 219))
        btnRefreshStudentsReport.Font = New Font("Cairo", 8.0F, FontStyle.Bold)

        Dim btnStudentsReportExcel As New Button()
        btnStudentsReportExcel.Name = "btnStudentsReportExcel"
        btnStudentsReportExcel.Text = "تصدير إلى Excel"
        btnStudentsReportExcel.Width = 145
        btnStudentsReportExcel.Height = 40
        btnStudentsReportExcel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        StyleActionButton(btnStudentsReportExcel, Color.FromArgb(0, 150, 90))
        btnStudentsReportExcel.Height = 40
        btnStudentsReportExcel.Font = New Font("Cairo", 7.8F, FontStyle.Bold)

        Dim btnStudentsReportPdf As New Button()
        btnStudentsReportPdf.Name = "btnStudentsReportPdf"
        btnStudentsReportPdf.Text = "تصدير إلى PDF"
        btnStudentsReportPdf.Width = 145
        btnStudentsReportPdf.Height = 40
        btnStudentsReportPdf.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        StyleActionButton(btnStudentsReportPdf, Color.FromArgb(192, 57, 43))
        btnStudentsReportPdf.Height = 40
        btnStudentsReportPdf.Font = New Font("Cairo", 7.8F, FontStyle.Bold)


        layoutPanel.Controls.Add(lblStudentsReportSearch)
        layoutPanel.Controls.Add(txtStudentsReportSearch)
        layoutPanel.Controls.Add(lblStudentsReportGrade)
        layoutPanel.Controls.Add(cmbStudentsReportGrade)
        layoutPanel.Controls.Add(lblStudentsReportClass)
        layoutPanel.Controls.Add(cmbStudentsReportClass)
        layoutPanel.Controls.Add(btnRefreshStudentsReport)

        AddHandler layoutPanel.Layout,
        Sub(sender As Object, e As LayoutEventArgs)
            ' On every panel layout the refresh button is pinned to the class combo's top and
            ' actual height, keeping it level with the row.
            btnRefreshStudentsReport.SetBounds(
                20,
                cmbStudentsReportClass.Top,
                110,
                cmbStudentsReportClass.Height
            )
        End Sub

        ' The same bounds are applied at once, because layout is suspended until the end of the
        ' method.
        btnRefreshStudentsReport.SetBounds(20, cmbStudentsReportClass.Top, 110, cmbStudentsReportClass.Height)

        Dim dgvStudentsReport As New DataGridView()
        dgvStudentsReport.Name = "dgvStudentsReport"

        Dim studentsReportGridTop As Integer = 145
        dgvStudentsReport.Left = 20
        dgvStudentsReport.Top = studentsReportGridTop
        dgvStudentsReport.Width = layoutPanel.Width - 40
        ' The grid starts below the filter row at 145 and ends 25 px above the panel bottom,
        ' stretching on all four sides.
        dgvStudentsReport.Height = layoutPanel.Height - studentsReportGridTop - 25
        dgvStudentsReport.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        StyleModernGrid(dgvStudentsReport)

        AddHandler dgvStudentsReport.DataBindingComplete,
        Sub(sender As Object, e As DataGridViewBindingCompleteEventArgs)
            ' The grid is reformatted after every rebind, so the regenerated columns get their
            ' headers and layout again.
            FormatStudentsReportGrid(dgvStudentsReport)
        End Sub

        layoutPanel.Controls.Add(dgvStudentsReport)

        dgvStudentsReport.AutoGenerateColumns = True
        dgvStudentsReport.DataSource = reportTable.DefaultView

        FormatStudentsReportGrid(dgvStudentsReport)

        ' The flag suppresses filter passes while the refresh button resets the grade, class and
        ' search controls.
        Dim isLoadingStudentsReportFilters As Boolean = False

        Dim loadStudentsReportGrades As Action = Nothing
        Dim loadStudentsReportClasses As Action(Of String) = Nothing
        ' loadTeaStudentsReportStatsching is the card-refresh lambda for this page. The filter
        ' pass calls it after each rebind, and also when no view is returned.
        Dim loadTeaStudentsReportStatsching As Action(Of String) = Nothing
        Dim applyStudentsReportFilter As Action = Nothing

        loadStudentsReportGrades =
        Sub()
            cmbStudentsReportGrade.BeginUpdate()

            Try
                cmbStudentsReportGrade.Items.Clear()

                ' The grade list comes from GetStudentsReportGradeList over the loaded table, and
                ' the first entry is selected.
                Dim grades As List(Of String) = GetStudentsReportGradeList(reportTable)

                For Each grade As String In grades
                    cmbStudentsReportGrade.Items.Add(grade)
                Next

                If cmbStudentsReportGrade.Items.Count > 0 Then
                    cmbStudentsReportGrade.SelectedIndex = 0
                End If
            Finally
                cmbStudentsReportGrade.EndUpdate()
            End Try
        End Sub

        loadStudentsReportClasses =
        Sub(gradeText As String)
            cmbStudentsReportClass.BeginUpdate()

            Try
                cmbStudentsReportClass.Items.Clear()

                ' The class list is built once with "الكل" as the grade. Choosing a grade later
                ' only reruns the filter through its handler and does not rebuild this list.
                Dim classes As List(Of String) = GetStudentsReportClassList(reportTable, gradeText)

                For Each className As String In classes
                    cmbStudentsReportClass.Items.Add(className)
                Next

                If cmbStudentsReportClass.Items.Count > 0 Then
                    cmbStudentsReportClass.SelectedIndex = 0
                End If
            Finally
                cmbStudentsReportClass.EndUpdate()
            End Try
        End Sub

        loadTeaStudentsReportStatsching =
        Sub(filterExpression As String)
            ' Five counters are refreshed for the given expression and then copied into the five
            ' cards. Unlike the teachers page, the last two cards come from the stats helper
            ' rather than from a combo's item count.
            GetStudentsReportStatsData(
                reportTable,
                filterExpression,
                totalStudents,
                visibleStudents,
                studentsWithMobile,
                gradesCount,
                classesCount
            )

            lblStatTotal.Text = totalStudents.ToString()
            lblStatVisible.Text = visibleStudents.ToString()
            lblStatWithMobile.Text = studentsWithMobile.ToString()
            lblStatGradesCount.Text = gradesCount.ToString()
            lblStatClassesCount.Text = classesCount.ToString()
        End Sub

        applyStudentsReportFilter =
        Sub()
            If isLoadingStudentsReportFilters Then Return
            If reportTable Is Nothing Then Return
            ' Filtering runs only once the bound grid has GradeName, ClassName, StudentName,
            ' NationalID and MobileNumber. Until then the grid is left as bound and the cards
            ' keep their values.
            If Not dgvStudentsReport.Columns.Contains("GradeName") OrElse
               Not dgvStudentsReport.Columns.Contains("ClassName") OrElse
               Not dgvStudentsReport.Columns.Contains("StudentName") OrElse
               Not dgvStudentsReport.Columns.Contains("NationalID") OrElse
               Not dgvStudentsReport.Columns.Contains("MobileNumber") Then Return

            ' These fallbacks apply when a control reference is Nothing: an empty search and
            ' "الكل" for both grade and class.
            Dim safeSearchText As String = ""
            Dim safeGradeText As String = "الكل"
            Dim safeClassText As String = "الكل"

            If Not txtStudentsReportSearch Is Nothing Then
                safeSearchText = txtStudentsReportSearch.Text
            End If

            If Not cmbStudentsReportGrade Is Nothing Then
                safeGradeText = cmbStudentsReportGrade.Text
            End If

            If Not cmbStudentsReportClass Is Nothing Then
                safeClassText = cmbStudentsReportClass.Text
            End If

            ' The search, grade and class texts become one row-filter string. The export handlers
            ' use the same builder, so the files match the grid.
            Dim filterExpression As String = GetStudentsReportFilterExpression(
                safeSearchText,
                safeGradeText,
                safeClassText
            )

            ' When no view is returned, the grid keeps its current source and only the cards take
            ' the new expression.
            Dim dv As DataView = BuildStudentsReportFilteredView(reportTable, filterExpression)

            If dv Is Nothing Then
                loadTeaStudentsReportStatsching(filterExpression)
                Return
            End If

            dgvStudentsReport.DataSource = dv
            FormatStudentsReportGrid(dgvStudentsReport)
            loadTeaStudentsReportStatsching(filterExpression)
        End Sub

        ' تحميل الصفوف والفصول والإحصائيات ثم تطبيق التصفية
        loadStudentsReportGrades()
        ' The grade list is loaded first, then classes for "الكل", then the cards are primed and
        ' the first pass runs. Handlers are attached afterwards, so this setup triggers no extra
        ' passes.
        loadStudentsReportClasses("الكل")
        loadTeaStudentsReportStatsching("الكل")
        applyStudentsReportFilter()

        ' ربط عناصر التصفية مع التنفيذ المباشر ومباشرة لتحديث النتائج
        AddHandler txtStudentsReportSearch.TextChanged,
        Sub(sender As Object, e As EventArgs)
            ' Every keystroke in the search box and every grade or class selection reruns the same
            ' filter pass.
            If isLoadingStudentsReportFilters Then Return
            applyStudentsReportFilter()
        End Sub

        AddHandler cmbStudentsReportGrade.SelectedIndexChanged,
        Sub(sender As Object, e As EventArgs)
            If isLoadingStudentsReportFilters Then Return
            applyStudentsReportFilter()
        End Sub

        AddHandler cmbStudentsReportClass.SelectedIndexChanged,
        Sub(sender As Object, e As EventArgs)
            If isLoadingStudentsReportFilters Then Return
            applyStudentsReportFilter()
        End Sub

        AddHandler btnRefreshStudentsReport.Click,
        Sub(sender As Object, e As EventArgs)
            ' The flag is raised so resetting both combos to index 0 and clearing the search runs
            ' one filter pass, not three. Finally always lowers it again.
            isLoadingStudentsReportFilters = True

            Try
                cmbStudentsReportGrade.SelectedIndex = 0
                cmbStudentsReportClass.SelectedIndex = 0
                txtStudentsReportSearch.Clear()
            Finally
                isLoadingStudentsReportFilters = False
            End Try

            applyStudentsReportFilter()
        End Sub

        AddHandler btnStudentsReportExcel.Click,
        Sub(sender As Object, e As EventArgs)
            ' The export reloads the students table and applies the current control texts through
            ' the same filter builder, so the file reflects the stored data at click time.
            Dim dtForPrint As DataTable = GetStudentsReportTable()

            Dim dv As DataView = BuildStudentsReportFilteredView(
                dtForPrint,
                GetStudentsReportFilterExpression(
                    txtStudentsReportSearch.Text,
                    cmbStudentsReportGrade.Text,
                    cmbStudentsReportClass.Text
                )
            )

            ' A Nothing or empty view stops with a message before any output is produced.
            If dv Is Nothing OrElse dv.Count = 0 Then
                MessageBox.Show("لا توجد بيانات للطباعة")
                Return
            End If

            Dim dtExcel As DataTable = dv.ToTable()

            ' The export maps four columns to Arabic headers: identity number, name, mobile and
            ' class. GradeName is not among them, even though it is used for filtering.
            Dim columnsExcel As New Dictionary(Of String, String) From {
            {"NationalID", "رقم الهوية"},
            {"StudentName", "اسم الطالب"},
            {"MobileNumber", "رقم الجوال"},
            {"ClassName", "الفصل"}
        }

            ' The caption carries the grade and class selections plus the report time. The search
            ' text is not included.
            Dim filterTextExcel As String = GetStudentsReportFilterText(
                cmbStudentsReportGrade.Text,
                cmbStudentsReportClass.Text
            )

            ExportModernSimpleExcelSafe(
                data:=dtExcel,
                columnsMapping:=columnsExcel,
                sheetName:="تقرير الطلاب",
                reportTitle:="تقرير الطلاب",
                filterText:=filterTextExcel,
                footerText:="برنامج توصيل الحافلات المدرسية الذكية"
            )
        End Sub

        AddHandler btnStudentsReportPdf.Click,
        Sub(sender As Object, e As EventArgs)
            ' The PDF path mirrors the spreadsheet export: it reloads, filters and maps the same
            ' four columns, printed landscape on A4.
            Dim dtForPrint As DataTable = GetStudentsReportTable()

            Dim dv As DataView = BuildStudentsReportFilteredView(
                dtForPrint,
                GetStudentsReportFilterExpression(
                    txtStudentsReportSearch.Text,
                    cmbStudentsReportGrade.Text,
                    cmbStudentsReportClass.Text
                )
            )

            If dv Is Nothing OrElse dv.Count = 0 Then
                MessageBox.Show("لا توجد بيانات للطباعة")
                Return
            End If

            Dim dtPrint As DataTable = dv.ToTable()

            Dim columns As New Dictionary(Of String, String) From {
            {"NationalID", "رقم الهوية"},
            {"StudentName", "اسم الطالب"},
            {"MobileNumber", "رقم الجوال"},
            {"ClassName", "الفصل"}
        }

            Dim filterText As String = GetStudentsReportFilterText(
                cmbStudentsReportGrade.Text,
                cmbStudentsReportClass.Text
            )

            PrintModernPdfReportSafe(
                data:=dtPrint,
                columnsMapping:=columns,
                paperSize:=PaperKind.A4,
                reportTitle:="تقرير الطلاب",
                filterText:=filterText,
                landscape:=True,
                footerText:="برنامج توصيل الحافلات المدرسية الذكية"
            )
        End Sub

        ' The back button sits at the bottom-left, 35 px in, in line with the body panel. It
        ' returns to the reports tiles screen.
        Dim btnBackStudentsReport As Button = CreateStandardScreenBackButton("btnBackStudentsReport")
        btnBackStudentsReport.Left = 35
        btnBackStudentsReport.Top = page.Height - 50
        btnBackStudentsReport.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnBackStudentsReport.Click,
        Sub(sender As Object, e As EventArgs)
            ShowReportsTiles()
        End Sub

        page.Controls.Add(btnBackStudentsReport)
        ' The export buttons are placed from the right edge in the same way as on the teachers
        ' page, with the PDF button 10 px left of the spreadsheet button.
        btnStudentsReportExcel.Left = page.Width - btnStudentsReportExcel.Width - 35
        btnStudentsReportExcel.Top = page.Height - 50
        btnStudentsReportPdf.Left = btnStudentsReportExcel.Left - btnStudentsReportPdf.Width - 10
        btnStudentsReportPdf.Top = page.Height - 50

        page.Controls.Add(btnStudentsReportExcel)
        page.Controls.Add(btnStudentsReportPdf)

        ' Layout resumes panel first, then page, and the panel and bottom buttons are then brought
        ' to the front of the page's z-order.
        layoutPanel.ResumeLayout()
        page.ResumeLayout()

        layoutPanel.BringToFront()
        btnBackStudentsReport.BringToFront()
        btnStudentsReportExcel.BringToFront()
        btnStudentsReportPdf.BringToFront()
    End Sub

#End Region

#Region "تقرير المعلمين - دوال مساعدة"

    ''' <summary>
    ''' Formats the teachers grid in place: fonts, 26 px rows and a fixed 29 px header, then Arabic
    ''' headers, display order, fill weights and minimum widths per column. Each column step checks
    ''' Contains first, so a column missing from the bound table is skipped without error.
    ''' </summary>
    Private Sub FormatTeachersReportGrid(dgv As DataGridView)
        If dgv Is Nothing Then Return

        dgv.RightToLeft = RightToLeft.Yes
        ' In Fill mode, the width is shared by FillWeight. Of the total 560, the name column gets
        ' 220/560 ≈ 39% and the identity column 100/560 ≈ 18%. MinimumWidth stops columns from
        ' shrinking below 125/250/140/155 px.
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        dgv.ColumnHeadersHeight = 29
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 8.25F, FontStyle.Bold)
        dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        dgv.DefaultCellStyle.Font = New Font("Cairo", 8.25F, FontStyle.Regular)
        dgv.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        ' RowTemplate.Height only affects rows created later, so the loop also resizes the rows
        ' that already exist. The new-row placeholder is skipped.
        dgv.RowTemplate.Height = 26

        For Each row As DataGridViewRow In dgv.Rows
            If row.IsNewRow Then Continue For
            row.Height = 26
        Next

        If dgv.Columns.Contains("TeacherID") Then
            ' TeacherID is hidden, not removed, so it stays in the bound data and in any view
            ' built from it.
            dgv.Columns("TeacherID").Visible = False
        End If

        If dgv.Columns.Contains("NationalID") Then
            With dgv.Columns("NationalID")
                .HeaderText = "رقم الهوية"
                ' DisplayIndex sets the on-screen order regardless of the table's column order.
                ' Because the grid is right to left, index 0 (the identity number) shows at the
                ' right edge.
                .DisplayIndex = 0
                .FillWeight = 100
                .MinimumWidth = 125
                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            End With
        End If

        If dgv.Columns.Contains("TeacherName") Then
            With dgv.Columns("TeacherName")
                .HeaderText = "اسم المعلم"
                .DisplayIndex = 1
                .FillWeight = 220
                .MinimumWidth = 250
                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            End With
        End If

        If dgv.Columns.Contains("MobileNumber") Then
            With dgv.Columns("MobileNumber")
                .HeaderText = "رقم الجوال"
                .DisplayIndex = 2
                .FillWeight = 110
                .MinimumWidth = 140
                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            End With
        End If

        If dgv.Columns.Contains("Specialization") Then
            With dgv.Columns("Specialization")
                .HeaderText = "التخصص"
                .DisplayIndex = 3
                .FillWeight = 130
                .MinimumWidth = 155
                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            End With
        End If
    End Sub

    ''' <summary>
    ''' Returns the visible grid columns among the four report columns, in the fixed order identity,
    ''' name, mobile, specialization. A Nothing grid gives an empty list, and a missing or hidden
    ''' column is simply left out.
    ''' </summary>
    Private Function GetTeachersReportExportColumns(dgv As DataGridView) As List(Of DataGridViewColumn)
        Dim columns As New List(Of DataGridViewColumn)()

        If dgv Is Nothing Then Return columns

        Dim neededColumns() As String = {
        "NationalID",
        "TeacherName",
        "MobileNumber",
        "Specialization"
    }

        For Each colName As String In neededColumns
            If dgv.Columns.Contains(colName) Then
                Dim col As DataGridViewColumn = dgv.Columns(colName)
                If col.Visible Then
                    columns.Add(col)
                End If
            End If
        Next

        Return columns
    End Function

    ''' <summary>
    ''' Builds the printed caption in the form "التخصص: X | حالة الجوال: Y | وقت التقرير: T". A
    ''' blank or whitespace-only input becomes "الكل", and other inputs are trimmed, so " Math "
    ''' becomes "Math".
    ''' </summary>
    Private Function GetTeachersReportFilterText(
    specializationText As String,
    mobileStatusText As String
) As String
        Dim safeSpecializationText As String = If(String.IsNullOrWhiteSpace(specializationText), "الكل", specializationText.Trim())
        Dim safeMobileStatusText As String = If(String.IsNullOrWhiteSpace(mobileStatusText), "الكل", mobileStatusText.Trim())
        ' The time is formatted with the ar-SA culture, whose default calendar is Um Al-Qura, so
        ' the year and month are Hijri. hh with tt gives 12-hour time with that culture's AM/PM
        ' designators.
        Dim printTime As String = DateTime.Now.ToString("yyyy/MM/dd  hh:mm tt", New CultureInfo("ar-SA"))

        Return "التخصص: " & safeSpecializationText &
           "    |    " &
           "حالة الجوال: " & safeMobileStatusText &
           "    |    " &
           "وقت التقرير: " & printTime
    End Function

#End Region

End Class
