' Holds the per-screen state objects that FrmMain's event handlers are bound to. Each class keeps
' the controls and values a handler needs, and each On... method forwards to a worker method. The
' column filter objects write the grade, class or opt-in filter fields on the main form and then
' refresh the contacts grid. The students page and tile objects keep the search placeholder and
' control bounds in step with focus and resize events. The two report objects refill a DataTable,
' recount the statistics labels, rebuild the filter combos under an isLoadingFilters guard and
' turn the search box and combo choices into a DataView RowFilter. Several copy constructors copy
' only some fields, so the caller must set the others, mainForm above all, before any handler
' runs.
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    Partial Friend NotInheritable Class ColumnFilterMenuClosure
        ''' <summary>
        ''' Selects which of the main form's three filter fields ClearColumnFilter and
        ''' ApplyColumnFilter write. Only "GradeName", "ClassName" and "HasOptIn" are matched.
        ''' </summary>
        Public columnName As String
        ''' <summary>
        ''' This is the form whose filter fields change and whose contacts grid is refreshed.
        ''' ColumnFilterItemClosure reaches it through its menuClosure field.
        ''' </summary>
        Public mainForm As FrmMain

        ''' <summary>
        ''' Only columnName is copied; mainForm must be assigned before ClearColumnFilter runs.
        ''' </summary>
        Sub New(ByVal arg0 As ColumnFilterMenuClosure)
            ' With Nothing, the new object starts with both columnName and mainForm unset.
            If arg0 IsNot Nothing Then
                Me.columnName = arg0.columnName
            End If
        End Sub

        ''' <summary>
        ''' Bound to the menu entry that removes this column's filter. The work sits in
        ''' ClearColumnFilter, so it can also be called without event arguments.
        ''' </summary>
        Friend Sub OnAllItemClick(ByVal sender As Object, ByVal e As EventArgs)
            Me.ClearColumnFilter()
        End Sub

        ''' <summary>
        ''' Only the filter named by columnName is cleared. Any other value clears nothing but still
        ''' refreshes the grid.
        ''' </summary>
        Friend Sub ClearColumnFilter()
            If Me.columnName = "GradeName" Then
                Me.mainForm.currentGradeFilter = ""
            ElseIf Me.columnName = "ClassName" Then
                Me.mainForm.currentClassFilter = ""
            ElseIf Me.columnName = "HasOptIn" Then
                Me.mainForm.currentOptInFilter = ""
            End If
            ' The refresh comes after the field write, so anything it reads already sees the
            ' cleared value.
            Me.mainForm.RefreshContactsGridOnly()
        End Sub
    End Class

    ''' <summary>
    ''' One instance serves each value entry of a column's filter menu. It pairs that value with the
    ''' shared menu object that holds the column name and the form.
    ''' </summary>
    Friend NotInheritable Class ColumnFilterItemClosure
        Public filterValue As String
        ''' <summary>
        ''' The copy constructor does not copy this field. It must be set before ApplyColumnFilter
        ''' runs, because every branch there reads through it.
        ''' </summary>
        Public menuClosure As ColumnFilterMenuClosure

        ''' <summary>
        ''' Copies filterValue only.
        ''' </summary>
        Sub New(ByVal arg0 As ColumnFilterItemClosure)
            If arg0 IsNot Nothing Then
                Me.filterValue = arg0.filterValue
            End If
        End Sub

        Friend Sub OnValueItemClick(ByVal sender As Object, ByVal e As EventArgs)
            Me.ApplyColumnFilter()
        End Sub

        Friend Sub ApplyColumnFilter()
            ' Matches the same three column names as ClearColumnFilter. Any other name leaves all
            ' three filters unchanged but still refreshes the grid.
            If Me.menuClosure.columnName = "GradeName" Then
                Me.menuClosure.mainForm.currentGradeFilter = Me.filterValue
            ElseIf Me.menuClosure.columnName = "ClassName" Then
                Me.menuClosure.mainForm.currentClassFilter = Me.filterValue
            ElseIf Me.menuClosure.columnName = "HasOptIn" Then
                ' For HasOptIn the shown value becomes a flag. This one literal gives "1", and
                ' every other value, including Nothing or an empty string, gives "0".
                If Me.filterValue = "مفعل" Then
                    Me.menuClosure.mainForm.currentOptInFilter = "1"
                Else
                    Me.menuClosure.mainForm.currentOptInFilter = "0"
                End If
            End If
            Me.menuClosure.mainForm.RefreshContactsGridOnly()
        End Sub
    End Class

    ''' <summary>
    ''' Holds the students page controls so that its handlers can run the search placeholder, live
    ''' filtering and the layout of the bottom bar and body.
    ''' </summary>
    Friend NotInheritable Class StudentsPageClosure
        Sub New(ByVal arg0 As StudentsPageClosure)
            If arg0 IsNot Nothing Then
                ' The eight control fields are copied but mainForm is not, and ApplySearch needs
                ' mainForm.
                Me.searchBox = arg0.searchBox
                Me.studentsGrid = arg0.studentsGrid
                Me.actionsPanel = arg0.actionsPanel
                Me.bottomBar = arg0.bottomBar
                Me.searchPanel = arg0.searchPanel
                Me.backButton = arg0.backButton
                Me.studentsBody = arg0.studentsBody
                Me.page = arg0.page
            End If
        End Sub

        Friend Sub OnSearchBoxEnter(ByVal sender As Object, ByVal e As EventArgs)
            Me.ClearSearchPlaceholder()
        End Sub

        Friend Sub ClearSearchPlaceholder()
            ' This literal must match the placeholder set in ShowSearchPlaceholder exactly, or focusing the box
            ' would leave the hint text in place.
            If Me.searchBox.Text = "البحث بالاسم أو الهوية أو رقم الجوال" Then
                Me.searchBox.Text = ""
                ' The dark colour marks real input. ShowSearchPlaceholder sets a lighter grey with
                ' the hint, so the two states differ in colour as well as text.
                Me.searchBox.ForeColor = Color.FromArgb(35, 45, 65)
            End If
        End Sub

        Friend Sub OnSearchBoxLeave(ByVal sender As Object, ByVal e As EventArgs)
            Me.ShowSearchPlaceholder()
        End Sub

        Friend Sub ShowSearchPlaceholder()
            ' Whitespace-only text counts as empty, so leaving a box that holds only spaces puts
            ' the hint back.
            If Me.searchBox.Text.Trim() = "" Then
                Me.searchBox.Text = "البحث بالاسم أو الهوية أو رقم الجوال"
                Me.searchBox.ForeColor = Color.FromArgb(135, 145, 160)
            End If
        End Sub

        Friend Sub OnSearchTextChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.ApplySearch()
        End Sub

        Friend Sub ApplySearch()
            ' Setting the hint text in ShowSearchPlaceholder raises TextChanged as well, so this
            ' method also runs with the hint. Mapping the hint to "" filters with no search term
            ' instead of searching for the hint.
            Dim text As String = Me.searchBox.Text
            If text = "البحث بالاسم أو الهوية أو رقم الجوال" Then
                text = ""
            End If
            ' These five column names are what the filter is asked to match. How the matching is
            ' done is up to FilterPremiumPeopleGrid.
            Me.mainForm.FilterPremiumPeopleGrid(Me.studentsGrid, text, {
                "FullName",
                "NationalID",
                "PhoneNumber",
                "GradeName",
                "ClassName"
            })
        End Sub

        Friend Sub OnBottomBarResize(ByVal sender As Object, ByVal e As EventArgs)
            Me.LayoutBottomBar()
        End Sub

        ''' <summary>
        ''' Take a 1000 px bottomBar, a 400 px actionsPanel, a 300 px searchPanel and
        ''' backButton.Right = 120. Then actionsPanel.Left = 1000 - 400 - 18 = 582 and
        ''' searchPanel.Left = max(136, 280) = 280.
        ''' </summary>
        Friend Sub LayoutBottomBar()
            ' actionsPanel sits 18 px from the right edge and is centred vertically; integer division
            ' rounds down.
            Me.actionsPanel.Left = Me.bottomBar.ClientSize.Width - Me.actionsPanel.Width - 18
            Me.actionsPanel.Top = (Me.bottomBar.Height - Me.actionsPanel.Height) \ 2
            ' searchPanel goes 2 px left of actionsPanel but never closer than 16 px to the right of backButton. Where the
            ' two conflict, searchPanel may overlap actionsPanel.
            Me.searchPanel.Left = Math.Max(Me.backButton.Right + 16, Me.actionsPanel.Left - Me.searchPanel.Width - 2)
            Me.searchPanel.Top = Me.actionsPanel.Top
            ' backButton is only centred vertically. Its horizontal position is left as it is.
            Me.backButton.Top = (Me.bottomBar.Height - Me.backButton.Height) \ 2
        End Sub

        Friend Sub OnPageResize(ByVal sender As Object, ByVal e As EventArgs)
            Me.ResizeStudentsBody()
        End Sub

        ''' <summary>
        ''' For a 600 px high page with a 70 px bottomBar, the body gets 600 - 125 - 70 = 405 px. At
        ''' a client height of 250 the result 55 is raised to 100.
        ''' </summary>
        Friend Sub ResizeStudentsBody()
            Me.studentsBody.Width = Me.page.ClientSize.Width
            ' Height never drops below 100. The rest is the client height minus a fixed 125 px and
            ' bottomBar's height.
            Me.studentsBody.Height = Math.Max(100, Me.page.ClientSize.Height - 125 - Me.bottomBar.Height)
        End Sub

        Public searchBox As TextBox
        Public studentsGrid As DataGridView
        Public actionsPanel As FlowLayoutPanel
        Public bottomBar As Panel
        Public searchPanel As Panel
        Public backButton As Button
        Public studentsBody As Panel
        Public page As Panel
        Public mainForm As FrmMain
    End Class

    ''' <summary>
    ''' Keeps a narrow accent strip in place near the right edge of a header panel whenever the
    ''' header resizes.
    ''' </summary>
    Friend NotInheritable Class HeaderAccentClosure
        Public headerAccent As Panel
        Public pageHeader As Panel

        Friend Sub OnPageHeaderResize(ByVal sender As Object, ByVal e As EventArgs)
            Me.PlaceHeaderAccent()
        End Sub

        Friend Sub PlaceHeaderAccent()
            ' For a 900 px wide header the strip is 6 x 72 at x = 844, y = 28, so its right edge
            ' sits 50 px inside the header.
            Me.headerAccent.SetBounds(Me.pageHeader.ClientSize.Width - 56, 28, 6, 72)
            ' Raising the strip in the z-order makes it draw over any sibling that overlaps these
            ' bounds.
            Me.headerAccent.BringToFront()
        End Sub
    End Class

    ''' <summary>
    ''' Places the icon, title and subtitle inside one tile. It switches to smaller metrics when the
    ''' tile is narrower than 235 px.
    ''' </summary>
    Friend NotInheritable Class SectionTileClosure
        Public tile As Panel
        Public iconBox As PictureBox
        Public titleLabel As Label
        Public subLabel As Label
        Public tileTitle As String
        ''' <summary>
        ''' The resize handler calls whatever this delegate holds. Nothing in this class calls
        ''' ArrangeTile directly.
        ''' </summary>
        Public layoutTile As System.Action

        Friend Sub ArrangeTile()
            ' Both sizes are clamped to 1, so a tile with zero client size still gives positive
            ' metrics.
            Dim tileWidth As Integer = Math.Max(1, Me.tile.ClientSize.Width)
            Dim tileHeight As Integer = Math.Max(1, Me.tile.ClientSize.Height)
            Dim compact As Boolean = tileWidth < 235
            Dim iconSize As Integer = If(compact, 48, 58)
            Dim iconLeft As Integer = If(compact, 12, 18)
            ' The icon is centred vertically but never sits higher than 14 px. A 120 px tile gives
            ' (120 - 58) \ 2 = 31, while a 60 px tile gives 1, which is raised to 14.
            Dim iconTop As Integer = Math.Max(14, (tileHeight - iconSize) \ 2)
            Me.iconBox.SetBounds(iconLeft, iconTop, iconSize, iconSize)
            ' In compact mode textLeft = 12 + 48 + 8 = 68. titleLeft then becomes max(64, 60) =
            ' 64, so the title starts 4 px left of the subtitle rather than 8.
            Dim textLeft As Integer = iconLeft + iconSize + If(compact, 8, 12)
            Dim rightMargin As Integer = If(compact, 18, 24)
            ' For a 300 px wide panel (not compact): textLeft = 18 + 58 + 12 = 88, titleLeft = 80, titleWidth =
            ' 300 - 80 - 24 = 196 and subWidth = 188. Both widths are held at 90 or more.
            Dim titleLeft As Integer = Math.Max(iconLeft + iconSize + 4, textLeft - 8)
            Dim titleWidth As Integer = Math.Max(90, tileWidth - titleLeft - rightMargin)
            Dim subWidth As Integer = Math.Max(90, tileWidth - textLeft - rightMargin)
            Me.titleLabel.SetBounds(titleLeft, 24, titleWidth, 54)
            ' The title is laid out right-to-left and right-aligned. The subtitle is set
            ' left-to-right and centred.
            Me.titleLabel.TextAlign = ContentAlignment.MiddleRight
            Me.titleLabel.RightToLeft = RightToLeft.Yes
            ' The subtitle height follows the tile: a 140 px tile gives 140 - 86 = 54, and
            ' anything under 124 px is held at 38.
            Me.subLabel.SetBounds(textLeft, 76, subWidth, Math.Max(38, tileHeight - 86))
            Me.subLabel.TextAlign = ContentAlignment.MiddleCenter
            Me.subLabel.RightToLeft = RightToLeft.No
            If compact Then
                ' The titleLabel font depends only on the length of tileTitle. At 12 or more characters it
                ' drops one step.
                If Me.tileTitle.Length >= 12 Then
                    Me.titleLabel.Font = New Font("Cairo", 10.0!, FontStyle.Bold)
                    Return
                End If
                Me.titleLabel.Font = New Font("Cairo", 11.0!, FontStyle.Bold)
                Return
            Else
                If Me.tileTitle.Length >= 12 Then
                    Me.titleLabel.Font = New Font("Cairo", 12.0!, FontStyle.Bold)
                    Return
                End If
                Me.titleLabel.Font = New Font("Cairo", 13.5!, FontStyle.Bold)
            End If
        End Sub

        Friend Sub OnTileResize(ByVal sender As Object, ByVal e As EventArgs)
            Me.RunLayoutTile()
        End Sub

        Friend Sub RunLayoutTile()
            Me.layoutTile.Invoke()
        End Sub
    End Class

    ''' <summary>
    ''' Holds the teachers report state that its handlers share: the source table, the statistics
    ''' counts and labels, the filter controls, and delegates for the stats, combo refill and filter
    ''' steps that ReloadReport runs in order.
    ''' </summary>
    Friend NotInheritable Class TeachersReportClosure
        ''' <summary>
        ''' Every field is copied except mainForm and formatGridInvoker. The integer counts and
        ''' isLoadingFilters are copied as values.
        ''' </summary>
        Sub New(ByVal arg0 As TeachersReportClosure)
            If arg0 IsNot Nothing Then
                Me.refreshButton = arg0.refreshButton
                Me.mobileStatusCombo = arg0.mobileStatusCombo
                Me.reportGrid = arg0.reportGrid
                Me.totalTeachers = arg0.totalTeachers
                Me.reportTable = arg0.reportTable
                Me.teachersWithMobile = arg0.teachersWithMobile
                Me.teachersWithoutMobile = arg0.teachersWithoutMobile
                Me.specializationCount = arg0.specializationCount
                Me.totalLabel = arg0.totalLabel
                Me.withMobileLabel = arg0.withMobileLabel
                Me.withoutMobileLabel = arg0.withoutMobileLabel
                Me.specializationsLabel = arg0.specializationsLabel
                Me.isLoadingFilters = arg0.isLoadingFilters
                Me.specializationCombo = arg0.specializationCombo
                Me.searchBox = arg0.searchBox
                Me.visibleCountLabel = arg0.visibleCountLabel
                Me.applyFilter = arg0.applyFilter
                Me.gridPanel = arg0.gridPanel
                Me.updateStats = arg0.updateStats
                Me.loadSpecializations = arg0.loadSpecializations
                Me.loadMobileStatuses = arg0.loadMobileStatuses
            End If
        End Sub

        Friend Sub OnPanelLayout(ByVal sender As Object, ByVal e As LayoutEventArgs)
            ' On each layout pass the refresh button is put at x = 20 with a width of 110, taking
            ' its top and height from the mobile status combo so the two stay in line.
            Me.refreshButton.SetBounds(20, Me.mobileStatusCombo.Top, 110, Me.mobileStatusCombo.Height)
        End Sub

        Friend Sub OnGridBindingComplete(ByVal sender As Object, ByVal e As DataGridViewBindingCompleteEventArgs)
            Me.mainForm.FormatTeachersReportGrid(Me.reportGrid)
        End Sub

        Friend Sub RefreshStatsCards()
            ' The counts are taken from the table's rows, not from DefaultView, so the active
            ' filters never change the statistics cards.
            Me.totalTeachers = Me.reportTable.Rows.Count
            ' Blank or whitespace-only numbers count as missing, so teachersWithoutMobile is everything else.
            Me.teachersWithMobile = (From r As DataRow In Me.reportTable.AsEnumerable()
                      Where r("MobileNumber").ToString().Trim() <> ""
                      Select r).Count()
            ' With 40 rows, 31 of them holding a non-blank number, this gives 9.
            Me.teachersWithoutMobile = Me.totalTeachers - Me.teachersWithMobile
            ' Values are trimmed and blanks are dropped before Distinct, which compares strings
            ' case-sensitively. " Math" and "Math" count once, while "math" counts separately.
            Me.specializationCount = (From value As String In (From r As DataRow In Me.reportTable.AsEnumerable()
                                               Select r("Specialization").ToString().Trim())
                      Where value <> "").Distinct().Count()
            ' Each card shows its caption and its count on two lines, split by CR LF.
            Me.totalLabel.Text = "إجمالي المعلمين" & ChrW(13) & ChrW(10) & Me.totalTeachers.ToString()
            Me.withMobileLabel.Text = "لديهم رقم جوال" & ChrW(13) & ChrW(10) & Me.teachersWithMobile.ToString()
            Me.withoutMobileLabel.Text = "بدون رقم جوال" & ChrW(13) & ChrW(10) & Me.teachersWithoutMobile.ToString()
            Me.specializationsLabel.Text = "عدد التخصصات" & ChrW(13) & ChrW(10) & Me.specializationCount.ToString()
        End Sub

        Friend Sub FillSpecializationCombo(ByVal preferredSpecialization As String)
            ' isLoadingFilters stays set while the items are rebuilt. The selection changes raised by Clear and
            ' SelectedItem must not reapply the filter against a half-filled list, and HandleSpecializationChanged, HandleMobileStatusChanged
            ' and ApplyRowFilter all check it.
            Me.isLoadingFilters = True
            Me.specializationCombo.Items.Clear()
            Me.specializationCombo.Items.Add("الكل")
            ' The same trimmed, non-blank, distinct values are sorted here with the default string
            ' comparer and listed after the first entry.
            Dim enumerable As IEnumerable(Of String) = (From value As String In (From r As DataRow In Me.reportTable.AsEnumerable()
                                                                                 Select r("Specialization").ToString().Trim())
                                                        Where value <> "").Distinct().OrderBy(Function(value As String) value)
            For Each text As String In enumerable
                Me.specializationCombo.Items.Add(text)
            Next
            ' The earlier choice is restored only if it still exists after the reload. Otherwise
            ' index 0 is selected.
            If preferredSpecialization <> "" AndAlso Me.specializationCombo.Items.Contains(preferredSpecialization) Then
                Me.specializationCombo.SelectedItem = preferredSpecialization
            Else
                Me.specializationCombo.SelectedIndex = 0
            End If
            Me.isLoadingFilters = False
        End Sub

        ''' <summary>
        ''' The three entries are fixed, and ApplyRowFilter compares against the same two literals
        ''' to build its mobile clause.
        ''' </summary>
        Friend Sub FillMobileStatusCombo(ByVal preferredStatus As String)
            Me.isLoadingFilters = True
            Me.mobileStatusCombo.Items.Clear()
            Me.mobileStatusCombo.Items.Add("الكل")
            Me.mobileStatusCombo.Items.Add("لديهم رقم جوال")
            Me.mobileStatusCombo.Items.Add("بدون رقم جوال")
            If preferredStatus <> "" AndAlso Me.mobileStatusCombo.Items.Contains(preferredStatus) Then
                Me.mobileStatusCombo.SelectedItem = preferredStatus
            Else
                Me.mobileStatusCombo.SelectedIndex = 0
            End If
            Me.isLoadingFilters = False
        End Sub

        Friend Sub ApplyRowFilter()
            If Not Me.isLoadingFilters Then
                Dim list As List(Of String) = New List(Of String)()
                ' Quotes are doubled for the expression's string literal. [, * and % are wrapped
                ' in brackets so LIKE treats them as plain characters, so O'Neil becomes O''Neil
                ' and 50% becomes 50[%].
                Dim searchText As String = Me.searchBox.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]")
                ' Only quotes are escaped here, because the specialization is compared with = and
                ' not LIKE.
                Dim specialization As String = Me.specializationCombo.Text.Trim().Replace("'", "''")
                Dim mobileStatus As String = Me.mobileStatusCombo.Text.Trim()
                If searchText <> "" Then
                    ' The three LIKE tests are grouped in parentheses so that the OR stays inside
                    ' this clause when the clauses are joined with AND.
                    list.Add("(TeacherName LIKE '%" & searchText & "%' OR NationalID LIKE '%" & searchText & "%' OR MobileNumber LIKE '%" & searchText & "%')")
                End If
                ' A blank text or the first entry adds no specialization clause.
                If specialization <> "" AndAlso specialization <> "الكل" Then
                    list.Add("Specialization = '" & specialization & "'")
                End If
                If mobileStatus = "لديهم رقم جوال" Then
                    ' These clauses compare the raw column with an empty string, without the trim
                    ' that RefreshStatsCards applies.
                    list.Add("MobileNumber <> ''")
                ElseIf mobileStatus = "بدون رقم جوال" Then
                    list.Add("MobileNumber = ''")
                End If
                ' With no clauses the join gives "", which clears the filter and shows every row.
                ' A search plus the first status gives "(…) AND MobileNumber <> ''".
                Me.reportTable.DefaultView.RowFilter = String.Join(" AND ", list.ToArray())
                ' The visible count is read from DefaultView after the new filter is in place.
                Me.visibleCountLabel.Text = "النتائج الظاهرة" & ChrW(13) & ChrW(10) & Me.reportTable.DefaultView.Count.ToString()
            End If
        End Sub

        Friend Sub OnSearchTextChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.HandleSearchTextChanged()
        End Sub

        ''' <summary>
        ''' This runs applyFilter unconditionally, unlike HandleSpecializationChanged and HandleMobileStatusChanged, which skip it while isLoadingFilters is set.
        ''' </summary>
        Friend Sub HandleSearchTextChanged()
            Me.applyFilter.Invoke()
        End Sub

        Friend Sub OnSpecializationChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.HandleSpecializationChanged()
        End Sub

        Friend Sub HandleSpecializationChanged()
            If Not Me.isLoadingFilters Then
                Me.applyFilter.Invoke()
            End If
        End Sub

        Friend Sub OnMobileStatusChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.HandleMobileStatusChanged()
        End Sub

        Friend Sub HandleMobileStatusChanged()
            If Not Me.isLoadingFilters Then
                Me.applyFilter.Invoke()
            End If
        End Sub

        Friend Sub OnRefreshClick(ByVal sender As Object, ByVal e As EventArgs)
            Me.ReloadReport()
        End Sub

        Friend Sub ReloadReport()
            Try
                ' The button stays disabled for the whole reload, which blocks a second click.
                ' Finally enables it again, even when the reload fails.
                Me.refreshButton.Enabled = False
                Me.gridPanel.SuspendLayout()
                Me.reportGrid.SuspendLayout()
                ' Both texts are read before the combos are refilled, because refilling resets the
                ' selection.
                Dim selectedSpecialization As String = Me.specializationCombo.Text
                Dim selectedStatus As String = Me.mobileStatusCombo.Text
                Dim teachersReportTable As DataTable = Me.mainForm.GetTeachersReportTable()
                ' Clear followed by Merge refills the same DataTable object instead of replacing
                ' it. Every reference to reportTable, and its DefaultView, then points at the new
                ' rows.
                Me.reportTable.Clear()
                Me.reportTable.Merge(teachersReportTable)
                ' The stats are recounted from the full table before the filters are rebuilt.
                Me.updateStats.Invoke()
                ' loadSpecializations and loadMobileStatuses receive the selections captured above. applyFilter then runs after them, so
                ' it sees the restored choices.
                Me.loadSpecializations.Invoke(selectedSpecialization)
                Me.loadMobileStatuses.Invoke(selectedStatus)
                Me.applyFilter.Invoke()
                ' Clearing DataSource first forces a full rebind, so the columns are generated
                ' again from the refilled table.
                Me.reportGrid.DataSource = Nothing
                Me.reportGrid.AutoGenerateColumns = True
                Me.reportGrid.DataSource = Me.reportTable.DefaultView
                Me.mainForm.StyleModernGrid(Me.reportGrid)
                Me.mainForm.FormatTeachersReportGrid(Me.reportGrid)
                ' The invoker is created once and reused on later reloads.
                If Me.formatGridInvoker Is Nothing Then
                    Me.formatGridInvoker = New MethodInvoker(AddressOf Me.FormatReportGrid)
                End If
                ' BeginInvoke queues one more formatting pass. It runs after this handler returns,
                ' so it comes after the binding and after layout resumes.
                Me.reportGrid.BeginInvoke(Me.formatGridInvoker)
                Me.reportGrid.ClearSelection()
                Me.reportGrid.Refresh()
            Catch ex As Exception
                ' On any failure the exception's message is shown, and Finally still resumes
                ' layout.
                AppMsg.Error("تعذر تحديث تقرير المعلمين:" & ChrW(13) & ChrW(10) & ex.Message)
            Finally
                ' Layout resumes in the reverse order of the two suspend calls.
                Me.reportGrid.ResumeLayout()
                Me.gridPanel.ResumeLayout()
                Me.refreshButton.Enabled = True
            End Try
        End Sub

        Friend Sub FormatReportGrid()
            Me.mainForm.FormatTeachersReportGrid(Me.reportGrid)
        End Sub

        Friend Sub OnExcelClick(ByVal sender As Object, ByVal e As EventArgs)
            Me.ExportToExcel()
        End Sub

        Friend Sub ExportToExcel()
            ' Passes the combo texts exactly as shown, including the first entry when no filter is
            ' chosen.
            Me.mainForm.ExportTeachersReportToExcel(Me.reportGrid, Me.specializationCombo.Text, Me.mobileStatusCombo.Text)
        End Sub

        Friend Sub OnPdfClick(ByVal sender As Object, ByVal e As EventArgs)
            Me.ExportToPdf()
        End Sub

        Friend Sub ExportToPdf()
            Me.mainForm.ExportTeachersReportToPdf(Me.reportGrid, Me.specializationCombo.Text, Me.mobileStatusCombo.Text)
        End Sub

        Public refreshButton As Button
        Public mobileStatusCombo As ComboBox
        Public reportGrid As DataGridView
        ''' <summary>
        ''' The count fields are overwritten by RefreshStatsCards on each refresh.
        ''' </summary>
        Public totalTeachers As Integer
        Public reportTable As DataTable
        Public teachersWithMobile As Integer
        Public teachersWithoutMobile As Integer
        Public specializationCount As Integer
        Public totalLabel As Label
        Public withMobileLabel As Label
        Public withoutMobileLabel As Label
        Public specializationsLabel As Label
        ''' <summary>
        ''' True only while a combo is being refilled. The combo handlers and ApplyRowFilter do
        ''' nothing while it is set.
        ''' </summary>
        Public isLoadingFilters As Boolean
        Public specializationCombo As ComboBox
        Public searchBox As TextBox
        Public visibleCountLabel As Label
        ''' <summary>
        ''' These delegates are called by ReloadReport in a fixed order: updateStats, both combo
        ''' loaders with the saved selections, then applyFilter.
        ''' </summary>
        Public applyFilter As System.Action
        Public gridPanel As Panel
        Public updateStats As System.Action
        Public loadSpecializations As System.Action(Of String)
        Public loadMobileStatuses As System.Action(Of String)
        Public mainForm As FrmMain
        Public formatGridInvoker As MethodInvoker
    End Class

    Partial Friend NotInheritable Class StudentsReportClosure
        ''' <summary>
        ''' As with the teachers report, mainForm and formatGridInvoker are not copied.
        ''' </summary>
        Sub New(ByVal arg0 As StudentsReportClosure)
            If arg0 IsNot Nothing Then
                Me.refreshButton = arg0.refreshButton
                Me.classCombo = arg0.classCombo
                Me.reportGrid = arg0.reportGrid
                Me.totalStudents = arg0.totalStudents
                Me.reportTable = arg0.reportTable
                Me.studentsWithMobile = arg0.studentsWithMobile
                Me.gradeCount = arg0.gradeCount
                Me.classCount = arg0.classCount
                Me.totalLabel = arg0.totalLabel
                Me.withMobileLabel = arg0.withMobileLabel
                Me.gradesLabel = arg0.gradesLabel
                Me.classesLabel = arg0.classesLabel
                Me.isLoadingFilters = arg0.isLoadingFilters
                Me.gradeCombo = arg0.gradeCombo
                Me.searchBox = arg0.searchBox
                Me.visibleCountLabel = arg0.visibleCountLabel
                Me.applyFilter = arg0.applyFilter
                Me.loadClasses = arg0.loadClasses
                Me.gridPanel = arg0.gridPanel
                Me.updateStats = arg0.updateStats
                Me.loadGrades = arg0.loadGrades
            End If
        End Sub

        Friend Sub OnPanelLayout(ByVal sender As Object, ByVal e As LayoutEventArgs)
            ' Same layout rule as the teachers report, with classCombo as the reference control.
            Me.refreshButton.SetBounds(20, Me.classCombo.Top, 110, Me.classCombo.Height)
        End Sub

        Friend Sub OnGridBindingComplete(ByVal sender As Object, ByVal e As DataGridViewBindingCompleteEventArgs)
            Me.mainForm.FormatStudentsReportGrid(Me.reportGrid)
        End Sub

        Friend Sub RefreshStatsCards()
            Me.totalStudents = Me.reportTable.Rows.Count
            Me.studentsWithMobile = (From r As DataRow In Me.reportTable.AsEnumerable()
                      Where r("MobileNumber").ToString().Trim() <> ""
                      Select r).Count()
            Me.gradeCount = (From value As String In (From r As DataRow In Me.reportTable.AsEnumerable()
                                               Select r("GradeName").ToString().Trim())
                      Where value <> "").Distinct().Count()
            ' Classes are keyed as grade|class, so "1|A" and "2|A" count as two. Rows with a blank
            ' class are skipped, but a blank grade still forms a key.
            Me.classCount = (From r As DataRow In Me.reportTable.AsEnumerable()
                      Where r("ClassName").ToString().Trim() <> ""
                      Select r("GradeName").ToString().Trim() & "|" & r("ClassName").ToString().Trim()).Distinct().Count()
            Me.totalLabel.Text = "إجمالي الطلاب" & ChrW(13) & ChrW(10) & Me.totalStudents.ToString()
            Me.withMobileLabel.Text = "لديهم رقم جوال" & ChrW(13) & ChrW(10) & Me.studentsWithMobile.ToString()
            Me.gradesLabel.Text = "عدد الصفوف" & ChrW(13) & ChrW(10) & Me.gradeCount.ToString()
            Me.classesLabel.Text = "عدد الفصول" & ChrW(13) & ChrW(10) & Me.classCount.ToString()
        End Sub

        Friend Sub FillGradeCombo(ByVal preferredGrade As String)
            ' The guard is set for the same reason as in FillSpecializationCombo: the Clear and
            ' selection changes below must not trigger filtering.
            Me.isLoadingFilters = True
            Me.gradeCombo.Items.Clear()
            Me.gradeCombo.Items.Add("الكل")
            Dim enumerable As IEnumerable(Of String) = (From value As String In (From r As DataRow In Me.reportTable.AsEnumerable()
                                                                                 Select r("GradeName").ToString().Trim())
                                                        Where value <> "").Distinct().OrderBy(Function(value As String) value)
            For Each text As String In enumerable
                Me.gradeCombo.Items.Add(text)
            Next
            ' As in FillSpecializationCombo, the grade is kept only if it survives the reload; otherwise the catch-all
            ' entry at index 0 is selected.
            If preferredGrade <> "" AndAlso Me.gradeCombo.Items.Contains(preferredGrade) Then
                Me.gradeCombo.SelectedItem = preferredGrade
            Else
                Me.gradeCombo.SelectedIndex = 0
            End If
            Me.isLoadingFilters = False
        End Sub

        Public refreshButton As Button
        Public classCombo As ComboBox
        Public reportGrid As DataGridView
        Public totalStudents As Integer
        Public reportTable As DataTable
        Public studentsWithMobile As Integer
        Public gradeCount As Integer
        Public classCount As Integer
        Public totalLabel As Label
        Public withMobileLabel As Label
        Public gradesLabel As Label
        Public classesLabel As Label
        Public isLoadingFilters As Boolean
        Public gradeCombo As ComboBox
        Public searchBox As TextBox
        Public visibleCountLabel As Label
        Public applyFilter As System.Action
        ''' <summary>
        ''' Like the teacher report's loaders, loadClasses and loadGrades each take a String
        ''' argument.
        ''' </summary>
        Public loadClasses As System.Action(Of String)
        Public gridPanel As Panel
        Public updateStats As System.Action
        Public loadGrades As System.Action(Of String)
        Public mainForm As FrmMain
        Public formatGridInvoker As MethodInvoker
    End Class
End Class
