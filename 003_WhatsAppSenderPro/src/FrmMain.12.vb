' Builds two management pages of the main form (message templates and students/contacts) and adds
' a column-header filter menu for the contacts grid, plus helpers that lock, style and commit grid
' edits and count active contacts. ShowContacts loads the contacts table once, binds it to a grid
' with a leading SelectStudent checkbox column, and stores the grid in dgvContactsMain. A header
' click goes through dgvContacts_ColumnHeaderMouseClick to ShowColumnFilterMenu, whose items
' change row visibility on dgvContactsMain and then call UpdateStudentsCount. Every
' DataBindingComplete on that grid re-runs styling, locking and duplicate highlighting, so these
' settings survive a rebind. ShowTemplates likewise stores its grid in dgvTemplatesMain.
Imports System.Data.SqlClient

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Builds a new one-shot context menu for each header click, listing the distinct non-empty
    ''' values of columnName in dgv. Choosing a value hides every row of dgvContactsMain whose value
    ''' differs, and the first item makes rows visible again. Values are collected from dgv but
    ''' applied to dgvContactsMain, and within this file the header handler is attached only to the
    ''' contacts grid.
    ''' </summary>
    Private Sub ShowColumnFilterMenu(dgv As DataGridView, columnName As String, screenX As Integer, screenY As Integer)

        Dim menu As New ContextMenuStrip()

        menu.Font = New Font("Cairo", 9, FontStyle.Regular)
        menu.RightToLeft = RightToLeft.Yes
        ' Disposal runs through BeginInvoke so the menu and its font are released on a later
        ' message-loop turn, after the events the menu is still raising have finished. The font is
        ' read before the menu is disposed and freed only after it.
        AddHandler menu.Closed, Sub()
                                    BeginInvoke(New MethodInvoker(Sub()
                                                                      Dim menuFont As Font = menu.Font
                                                                      menu.Dispose()
                                                                      menuFont.Dispose()
                                                                  End Sub))
                                End Sub

        ' Shows every row again except new and read-only rows. It acts only when the SelectStudent
        ' column exists, i.e. on the grid built by ShowContacts.
        Dim allItem As New ToolStripMenuItem("الكل")
        AddHandler allItem.Click, Sub()
                                      If dgvContactsMain.Columns.Contains("SelectStudent") Then

                                          For Each row As DataGridViewRow In dgvContactsMain.Rows

                                              ' Rows marked ReadOnly are left out, so they keep
                                              ' whatever visibility they already had.
                                              If row.IsNewRow OrElse row.ReadOnly Then Continue For

                                              row.Visible = True

                                          Next

                                          ' The count is refreshed after visibility changes so the
                                          ' displayed total matches the rows now shown.
                                          UpdateStudentsCount(dgvContactsMain)

                                      End If

                                  End Sub
        menu.Items.Add(allItem)

        menu.Items.Add(New ToolStripSeparator())

        Dim uniqueValues As New List(Of String)

        For Each row As DataGridViewRow In dgv.Rows

            If row.IsNewRow Then Continue For

            Dim value As String = ""

            ' HasOptIn is read as a boolean and mapped to one of two labels; null or DBNull falls
            ' into the second label, so every row yields a non-empty value for this column. For
            ' other columns, null or DBNull stays empty and is dropped below, so such rows get no
            ' menu entry.
            If columnName = "HasOptIn" Then
                If row.Cells(columnName).Value IsNot Nothing AndAlso
                   Not IsDBNull(row.Cells(columnName).Value) AndAlso
                   Convert.ToBoolean(row.Cells(columnName).Value) = True Then

                    value = "مفعل"
                Else
                    value = "غير مفعل"
                End If
            Else
                If row.Cells(columnName).Value IsNot Nothing AndAlso Not IsDBNull(row.Cells(columnName).Value) Then
                    value = row.Cells(columnName).Value.ToString().Trim()
                End If
            End If

            If value <> "" AndAlso Not uniqueValues.Contains(value) Then
                uniqueValues.Add(value)
            End If

        Next

        ' Values are sorted as strings, not numbers, so a grade of "10" is listed before "9".
        uniqueValues.Sort()

        For Each val As String In uniqueValues
            ' Each click handler closes over its own copy of the value, so every menu item filters
            ' by the text it shows.
            Dim x = val
            Dim item As New ToolStripMenuItem(x)
            AddHandler item.Click, Sub()
                                       If dgvContactsMain.Columns.Contains("SelectStudent") Then

                                           ' Binding is suspended while rows are hidden because a
                                           ' bound DataGridView throws when the row at the
                                           ' currency manager's current position is made
                                           ' invisible. Resuming afterwards restores normal
                                           ' binding.
                                           Dim cm As CurrencyManager = Nothing
                                           If dgvContactsMain.DataSource IsNot Nothing Then
                                               cm = TryCast(dgvContactsMain.BindingContext(dgvContactsMain.DataSource, dgvContactsMain.DataMember), CurrencyManager)
                                           End If
                                           If cm IsNot Nothing Then cm.SuspendBinding()

                                           For Each row As DataGridViewRow In dgvContactsMain.Rows

                                               If row.IsNewRow OrElse row.ReadOnly Then Continue For

                                               ' The value is recomputed with the same rules used
                                               ' to build the menu, so the comparison below matches
                                               ' the item text exactly.
                                               Dim value As String = ""

                                               If columnName = "HasOptIn" Then
                                                   If row.Cells(columnName).Value IsNot Nothing AndAlso
                                                      Not IsDBNull(row.Cells(columnName).Value) AndAlso
                                                      Convert.ToBoolean(row.Cells(columnName).Value) Then

                                                       value = "مفعل"

                                                   Else
                                                       value = "غير مفعل"
                                                   End If
                                               Else
                                                   If row.Cells(columnName).Value IsNot Nothing AndAlso
                                                      Not IsDBNull(row.Cells(columnName).Value) Then

                                                       value = row.Cells(columnName).Value.ToString().Trim()
                                                   End If
                                               End If

                                               ' Only an exact match stays visible. Rows whose
                                               ' value is empty never match, so any value filter
                                               ' hides them.
                                               row.Visible = (value = x)

                                           Next

                                           If cm IsNot Nothing Then cm.ResumeBinding()

                                           UpdateStudentsCount(dgvContactsMain)

                                       End If

                                   End Sub
            menu.Items.Add(item)
        Next

        menu.Show(screenX, screenY)

    End Sub
    ''' <summary>
    ''' Routes header clicks on the contacts grid. The checkbox header calls the select-all handler
    ''' with the grid as sender, the three categorical columns open the filter menu, and other
    ''' columns are ignored here.
    ''' </summary>
    Private Sub dgvContacts_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs)

        Dim dgv As DataGridView = TryCast(sender, DataGridView)

        ' A negative ColumnIndex means the row-header corner was clicked, which has no column name
        ' to look up.
        If dgv Is Nothing OrElse e.ColumnIndex < 0 Then Exit Sub

        Dim colName As String = dgv.Columns(e.ColumnIndex).Name

        If colName = "SelectStudent" Then
            btnSelectAllContacts_Click(dgv, EventArgs.Empty)
            Exit Sub
        End If

        If colName = "GradeName" OrElse
       colName = "ClassName" OrElse
       colName = "HasOptIn" Then

            ' Row index -1 returns the header cell's rectangle. Its bottom-left corner is
            ' converted to screen coordinates so the menu opens just under the clicked header.
            Dim headerRect As Rectangle = dgv.GetCellDisplayRectangle(e.ColumnIndex, -1, True)
            Dim clickPoint As Point = dgv.PointToScreen(New Point(headerRect.Left, headerRect.Bottom))

            ShowColumnFilterMenu(dgv, colName, clickPoint.X, clickPoint.Y)

        End If

    End Sub
    ''' <summary>
    ''' Builds the templates page: a grid bound to DbHelper.GetTemplatesTable, with known columns
    ''' renamed and ordered, and a row of action buttons along the bottom. A column absent from the
    ''' table is skipped rather than raising an error.
    ''' </summary>
    Private Sub ShowTemplates()
        Dim page As Panel = CreatePageContainer(
            "قوالب الرسائل",
            "إدارة قوالب واتساب المعتمدة والمستخدمة في الإرسال"
        )

        ' Left 35 and width page.Width - 70 give equal side margins. Height page.Height - 260 puts
        ' the grid's bottom at page.Height - 115, leaving 30 px above the buttons at page.Height -
        ' 85.
        Dim templatesGrid As New DataGridView() With {
            .Name = "dgvTemplates",
            .Left = 35,
            .Top = 145,
            .Width = page.Width - 70,
            .Height = page.Height - 260,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .DataSource = DbHelper.GetTemplatesTable()
        }
        StyleModernGrid(templatesGrid)
        page.Controls.Add(templatesGrid)

        ' Keeps a form-level reference so code outside this method can reach the templates grid.
        dgvTemplatesMain = templatesGrid

        If templatesGrid.Columns.Contains("TemplateID") Then templatesGrid.Columns("TemplateID").Visible = False

        If templatesGrid.Columns.Contains("TemplateName") Then
            With templatesGrid.Columns("TemplateName")
                .DisplayIndex = 0
                .HeaderText = "اسم القالب الرسمي"
                ' StyleModernGrid sets Fill mode, so FillWeight is relative. The visible weights
                ' are 22+22+34+10+10 = 98, so MessageBody gets about 34/98 ≈ 35% of the width,
                ' subject to each MinimumWidth.
                .FillWeight = 22
                .MinimumWidth = 160
            End With
        End If

        If templatesGrid.Columns.Contains("DisplayName") Then
            With templatesGrid.Columns("DisplayName")
                .DisplayIndex = 1
                .HeaderText = "اسم العرض"
                .FillWeight = 22
                .MinimumWidth = 160
            End With
        End If

        If templatesGrid.Columns.Contains("MessageBody") Then
            With templatesGrid.Columns("MessageBody")
                .DisplayIndex = 2
                .HeaderText = "نص الرسالة"
                .FillWeight = 34
                .MinimumWidth = 260
            End With
        End If

        If templatesGrid.Columns.Contains("LanguageCode") Then
            With templatesGrid.Columns("LanguageCode")
                .DisplayIndex = 3
                .HeaderText = "اللغة"
                .FillWeight = 10
                .MinimumWidth = 80
            End With
        End If

        If templatesGrid.Columns.Contains("IsApproved") Then
            With templatesGrid.Columns("IsApproved")
                .DisplayIndex = 4
                .HeaderText = "معتمد"
                .FillWeight = 10
                .MinimumWidth = 80
            End With
        End If


        If templatesGrid.Columns.Contains("IsActive") Then
            templatesGrid.Columns("IsActive").Visible = False
        End If

        ' =========================
        ' أزرار الإدارة أسفل الشاشة
        ' =========================
        Dim actionButtonY As Integer = page.Height - 85
        Dim actionButtonHeight As Integer = 40
        ' Buttons are placed from the right edge leftwards, each Left being the previous Left
        ' minus its width and an 18 px gap. For a 1000 px page: add at 785, edit at 612, delete at
        ' 439, refresh (120 wide) at 301. The Bottom|Right anchor keeps these offsets when the
        ' page resizes.
        Dim actionButtonWidth As Integer = 155
        Dim buttonGap As Integer = 18

        Dim btnAddTemplate As New Button() With {
            .Name = "btnAddTemplate",
            .Text = "إضافة قالب",
            .Width = actionButtonWidth,
            .Height = actionButtonHeight,
            .Left = page.Width - actionButtonWidth - 60,
            .Top = actionButtonY,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        }
        StyleActionButton(btnAddTemplate, Color.FromArgb(52, 152, 219))
        AddHandler btnAddTemplate.Click, AddressOf btnAddTemplate_Click
        page.Controls.Add(btnAddTemplate)

        Dim btnEditTemplate As New Button() With {
            .Name = "btnEditTemplate",
            .Text = "تعديل قالب",
            .Width = actionButtonWidth,
            .Height = actionButtonHeight,
            .Left = btnAddTemplate.Left - actionButtonWidth - buttonGap,
            .Top = actionButtonY,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        }
        StyleActionButton(btnEditTemplate, Color.FromArgb(243, 156, 18))
        AddHandler btnEditTemplate.Click, AddressOf btnEditTemplate_Click
        page.Controls.Add(btnEditTemplate)

        Dim btnDeleteTemplate As New Button() With {
            .Name = "btnDeleteTemplate",
            .Text = "حذف قالب",
            .Width = actionButtonWidth,
            .Height = actionButtonHeight,
            .Left = btnEditTemplate.Left - actionButtonWidth - buttonGap,
            .Top = actionButtonY,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        }
        StyleActionButton(btnDeleteTemplate, Color.FromArgb(192, 57, 43))
        AddHandler btnDeleteTemplate.Click, AddressOf btnDeleteTemplate_Click
        page.Controls.Add(btnDeleteTemplate)

        Dim btnRefreshTemplates As New Button() With {
        .Name = "btnRefreshTemplates",
        .Text = "تحديث",
        .Width = 120,
        .Height = actionButtonHeight,
        .Left = btnDeleteTemplate.Left - 120 - buttonGap,
        .Top = actionButtonY,
        .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
    }

        StyleActionButton(btnRefreshTemplates, Color.FromArgb(80, 120, 180))
        AddHandler btnRefreshTemplates.Click, AddressOf btnRefreshTemplates_Click
        page.Controls.Add(btnRefreshTemplates)

        Dim btnBackTemplates As New Button With {
            .Name = "btnBackTemplates",
            .Text = "↩",
            .Width = 52,
            .Height = 40,
            .Left = 35,
            .Top = actionButtonY,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }

        ApplyStandardBackButtonStyle(btnBackTemplates)
        ' The back button returns to the messages tile screen, not the dashboard.
        AddHandler btnBackTemplates.Click, Sub() ShowMessagesTiles()

        page.Controls.Add(btnBackTemplates)
        ' Brought to the top of the z-order so no other page control draws over it.
        btnBackTemplates.BringToFront()
    End Sub


    ''' <summary>
    ''' Builds the students page. The table is loaded once and feeds both the summary cards and the
    ''' grid, so the card figures reflect load time and do not follow later filtering or searching.
    ''' The bottom bar is docked, while the body panel is placed by hand between the 125 px header
    ''' area and the bar.
    ''' </summary>
    Private Sub ShowContacts()
        Dim page As Panel = CreatePageContainer(
     "الطلاب وأولياء الأمور",
     "إدارة بيانات الطلاب والتواصل مع أولياء الأمور من شاشة واحدة"
 )
        ' Layout is suspended while controls are added. ResumeLayout(True) at the end forces one
        ' layout pass with the final sizes.
        page.SuspendLayout()
        Dim studentsTable As DataTable = DbHelper.GetContactsTable()
        Const studentsBottomBarHeight As Integer = 58
        Const studentsGridTop As Integer = 125

        ' شريط سفلي للأزرار مثل شاشة الحضور
        Dim bottomBar As New Panel() With {
        .Name = "pnlStudentsBottomBar",
        .Dock = DockStyle.Bottom,
        .Height = studentsBottomBarHeight,
        .BackColor = Color.White,
        .Padding = New Padding(18, 6, 18, 6),
        .RightToLeft = RightToLeft.No
    }
        ' Body height is client height minus 125 minus the bar, with a floor of 100. A 700 px page
        ' gives 700 - 125 - 58 = 517. A 250 px page would give 67, raised to 100, so the body runs
        ' under the bar, which is brought to the front at the end.
        page.Controls.Add(bottomBar)

        ' مساحة جدول الطلاب
        Dim studentsBody As New Panel() With {
        .Name = "pnlStudentsFinalBody",
        .Left = 0,
        .Top = studentsGridTop,
        .Width = page.ClientSize.Width,
        .Height = Math.Max(100, page.ClientSize.Height - studentsGridTop - bottomBar.Height),
        .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
        .BackColor = Color.White,
        .Padding = New Padding(28, 4, 28, 4)
    }
        page.Controls.Add(studentsBody)

        ' =========================================================
        ' Summary via TableLayoutPanel = عدد المراجعين لا يغطي العنوان
        ' =========================================================
        Dim studentsRoot As New TableLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(0),
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.No,
        .ColumnCount = 1,
        .RowCount = 2
    }
        studentsRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' The fixed 72 px first row holds the cards and the second row takes the rest for the
        ' grid, so the cards keep a constant height and never grow over the page title.
        studentsRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 72))
        studentsRoot.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        studentsBody.Controls.Add(studentsRoot)

        Dim summaryLayout As New TableLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(0),
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.No,
        .ColumnCount = 4,
        .RowCount = 1
    }
        ' Four equal 25% columns. The cards are placed in columns 3 down to 0, so with
        ' RightToLeft.No the total appears at the far right, where right-to-left reading begins.
        For i As Integer = 0 To 3
            summaryLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        Next
        summaryLayout.Controls.Add(CreatePremiumPeopleCard("إجمالي الطلاب", studentsTable.Rows.Count.ToString(), Color.FromArgb(20, 78, 145)), 3, 0)
        summaryLayout.Controls.Add(CreatePremiumPeopleCard("الصفوف", CountDistinctPeopleValues(studentsTable, "GradeName").ToString(), Color.FromArgb(22, 190, 178)), 2, 0)
        summaryLayout.Controls.Add(CreatePremiumPeopleCard("الفصول", CountDistinctPeopleValues(studentsTable, "ClassName").ToString(), Color.FromArgb(110, 90, 170)), 1, 0)
        summaryLayout.Controls.Add(CreatePremiumPeopleCard("الأرقام المكررة", CountDuplicatePeopleValues(studentsTable, "PhoneNumber").ToString(), Color.FromArgb(230, 143, 25)), 0, 0)
        studentsRoot.Controls.Add(summaryLayout, 0, 0)

        ' =========================================================
        ' جدول الطلاب
        ' =========================================================
        Dim contactsGrid As New DataGridView() With {
        .Name = "dgvContacts",
        .Dock = DockStyle.Fill,
        .Margin = New Padding(6, 0, 6, 0),
        .DataSource = studentsTable
    }
        ' Removing before adding keeps exactly one subscription. The handler re-applies styling
        ' and locking each time binding completes, including the first bind to studentsTable.
        RemoveHandler contactsGrid.DataBindingComplete, AddressOf dgvContacts_DataBindingComplete
        AddHandler contactsGrid.DataBindingComplete, AddressOf dgvContacts_DataBindingComplete

        ' An unbound checkbox column inserted at index 0, ahead of the data columns. Its values
        ' live only in the grid, not in studentsTable.
        Dim chkCol As New DataGridViewCheckBoxColumn()
        chkCol.Name = "SelectStudent"
        chkCol.HeaderText = "☐"
        chkCol.Width = 52
        chkCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        chkCol.TrueValue = True
        chkCol.FalseValue = False
        chkCol.ValueType = GetType(Boolean)
        chkCol.ReadOnly = False
        contactsGrid.Columns.Insert(0, chkCol)

        StylePremiumPeopleGrid(contactsGrid)
        FormatPremiumStudentsColumns(contactsGrid)

        ' Runs after the checkbox column is inserted so SelectStudent exists and is left as the
        ' only editable column.
        LockContactsGridEditing(contactsGrid)

        AddHandler contactsGrid.CurrentCellDirtyStateChanged, AddressOf dgvContacts_CurrentCellDirtyStateChanged
        AddHandler contactsGrid.ColumnHeaderMouseClick, AddressOf dgvContacts_ColumnHeaderMouseClick
        ' Stored before use so the filter menu, the select-all path and CommitContactsGridChanges
        ' all work on this grid.
        dgvContactsMain = contactsGrid
        studentsRoot.Controls.Add(contactsGrid, 0, 1)
        HighlightDuplicatePhoneNumbers(contactsGrid)

        ' =========================================================
        ' شريط سفلي واحد فقط: زر رجوع + أزرار + بحث
        ' =========================================================
        Dim btnBack As Button = CreateStandardScreenBackButton("btnBackContacts")
        btnBack.Left = 18
        ' Integer division centres the button vertically in the 58 px bar, e.g. a 40 px button
        ' gets Top 9.
        btnBack.Top = (bottomBar.Height - btnBack.Height) \ 2
        btnBack.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        AddHandler btnBack.Click, Sub() btnBackToDashboard_Click()
        bottomBar.Controls.Add(btnBack)

        ' A 575 px strip right-aligned 18 px from the bar's edge. FlowDirection.RightToLeft puts
        ' the first button added (add) at the far right, and WrapContents False keeps all five
        ' buttons on one line; their widths sum to 535.
        Dim actionsPanel As New FlowLayoutPanel() With {
        .Height = 38,
        .Width = 575,
        .Left = bottomBar.ClientSize.Width - 575 - 18,
        .Top = (bottomBar.Height - 38) \ 2,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
        .Margin = New Padding(0),
        .Padding = New Padding(0),
        .FlowDirection = FlowDirection.RightToLeft,
        .WrapContents = False,
        .AutoScroll = False,
        .RightToLeft = RightToLeft.No
    }

        Dim btnAdd As Button = CreatePremiumPeopleButton("btnAddContact", "إضافة طالب",
            Color.FromArgb(22, 190, 178), 115)
        Dim btnEdit As Button = CreatePremiumPeopleButton("btnEditContact", "تعديل",
            Color.FromArgb(20, 78, 145), 100)
        Dim btnDelete As Button = CreatePremiumPeopleButton("btnDeleteContact", "حذف",
            Color.FromArgb(190, 55, 55), 95)
        Dim btnArchive As Button = CreatePremiumPeopleButton("btnStudentsArchive", "الأرشيف",
                                                             Color.FromArgb(95, 105, 120), 105)
        Dim btnReports As Button = CreatePremiumPeopleButton("btnStudentsReports", "تقارير الطلاب",
                                                             Color.FromArgb(95, 105, 120), 120)


        AddHandler btnAdd.Click, AddressOf btnAddContact_Click
        AddHandler btnEdit.Click, AddressOf btnEditContact_Click
        AddHandler btnDelete.Click, AddressOf btnDeleteContact_Click
        AddHandler btnArchive.Click, AddressOf btnStudentsArchive_Click
        AddHandler btnReports.Click, AddressOf ShowStudentsReport

        actionsPanel.Controls.Add(btnAdd)
        actionsPanel.Controls.Add(btnEdit)
        actionsPanel.Controls.Add(btnDelete)
        actionsPanel.Controls.Add(btnArchive)
        actionsPanel.Controls.Add(btnReports)
        bottomBar.Controls.Add(actionsPanel)

        ' The search box sits 2 px left of the actions strip but never closer than 16 px to the
        ' back button. With a 1200 px bar, actions Left = 607 and search Left = max(back.Right +
        ' 16, 275). On a narrow bar the clamp wins and the box can overlap the strip.
        Dim searchPanel As New Panel() With {
        .Width = 330,
        .Height = 34,
        .Left = Math.Max(btnBack.Right + 16, actionsPanel.Left - 330 - 2),
        .Top = actionsPanel.Top,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
        .Margin = New Padding(0),
        .Padding = New Padding(0),
        .BackColor = Color.White
    }

        ' Multiline lets the box take the 34 px panel height instead of the font-based single-line
        ' height. The placeholder is handled by hand: Enter clears it and Leave restores it when
        ' the text is blank, with grey versus dark colour marking which state is shown.
        Dim txtSearch As New TextBox() With {
            .Name = "txtPremiumStudentsSearch",
            .Left = 0,
            .Top = 0,
            .Width = searchPanel.Width,
            .Height = searchPanel.Height,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .Multiline = True,
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White,
            .Font = New Font("Cairo", 7.8F),
            .RightToLeft = RightToLeft.Yes,
            .TextAlign = HorizontalAlignment.Right,
            .Text = "البحث بالاسم أو الهوية أو رقم الجوال",
            .ForeColor = Color.FromArgb(135, 145, 160)
        }
        AddHandler txtSearch.Enter, Sub()
                                        If txtSearch.Text = "البحث بالاسم أو الهوية أو رقم الجوال" Then
                                            txtSearch.Text = ""
                                            txtSearch.ForeColor = Color.FromArgb(40, 50, 70)
                                        End If
                                    End Sub
        AddHandler txtSearch.Leave, Sub()
                                        If String.IsNullOrWhiteSpace(txtSearch.Text) Then
                                            txtSearch.Text = "البحث بالاسم أو الهوية أو رقم الجوال"
                                            txtSearch.ForeColor = Color.FromArgb(135, 145, 160)
                                        End If
                                    End Sub
        searchPanel.Controls.Add(txtSearch)
        bottomBar.Controls.Add(searchPanel)

        ' Attached after the initial placeholder is set, so construction does not trigger a
        ' search. Later Enter/Leave swaps do change Text, so ApplyPremiumStudentsSearch also runs
        ' with the placeholder string or an empty string.
        AddHandler txtSearch.TextChanged, Sub()
                                              ApplyPremiumStudentsSearch()
                                          End Sub

        ' Recomputes the same formulas as the initial placement. Anchoring alone would not
        ' re-apply the Math.Max clamp that keeps the search box clear of the back button.
        AddHandler bottomBar.Resize, Sub()
                                         actionsPanel.Left = bottomBar.ClientSize.Width - actionsPanel.Width - 18
                                         searchPanel.Left = Math.Max(btnBack.Right + 16, actionsPanel.Left - searchPanel.Width - 2)
                                         actionsPanel.Top = (bottomBar.Height - actionsPanel.Height) \ 2
                                         searchPanel.Top = actionsPanel.Top
                                     End Sub

        ' The body is resized explicitly so the 100 px minimum height is kept on every resize.
        AddHandler page.Resize, Sub()
                                    studentsBody.Width = page.ClientSize.Width
                                    studentsBody.Height = Math.Max(100, page.ClientSize.Height - studentsGridTop - bottomBar.Height)
                                End Sub
        page.ResumeLayout(True)

        ' The z-order is set last so the bar and its controls draw above the body where they
        ' overlap.
        studentsBody.BringToFront()
        bottomBar.BringToFront()
        btnBack.BringToFront()
        actionsPanel.BringToFront()
        searchPanel.BringToFront()

        ' Applied to the whole page after every child exists, so the read-only treatment reaches
        ' all controls created above.
        If platformSubscriptionReadOnly Then
            ApplyPlatformReadOnlyToControl(page)
        End If
    End Sub

    ''' <summary>
    ''' The grid itself stays editable while every column is made read-only, then the selection
    ''' checkbox is re-enabled, so only that column accepts input. A grid-level ReadOnly of True
    ''' would override the per-column setting. EditOnEnter lets a single click toggle the checkbox.
    ''' </summary>
    Private Sub LockTeachersGridEditing(dgv As DataGridView)
        If dgv Is Nothing Then Exit Sub

        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.ReadOnly = False
        dgv.EditMode = DataGridViewEditMode.EditOnEnter
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = False

        For Each col As DataGridViewColumn In dgv.Columns
            col.ReadOnly = True
        Next

        If dgv.Columns.Contains("SelectTeacher") Then
            dgv.Columns("SelectTeacher").ReadOnly = False
        End If
    End Sub
    ''' <summary>
    ''' Counts contacts treated as active, where ISNULL maps a NULL IsActive to 1 so unset rows
    ''' count. Any exception returns 0, so callers cannot tell a failure from an empty table.
    ''' </summary>
    Private Function GetActiveStudentsCount() As Integer
        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()

                Dim sql As String =
                "SELECT COUNT(*) " &
                "FROM WhatsAppContacts " &
                "WHERE ISNULL(IsActive, 1) = 1"

                Using cmd As New SqlCommand(sql, conn)
                    Return Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
        Catch
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Same locking pattern as the teachers grid, keyed on SelectStudent. Because it is re-run
    ''' after each binding, columns generated by a rebind are locked again.
    ''' </summary>
    Private Sub LockContactsGridEditing(dgv As DataGridView)
        If dgv Is Nothing Then Exit Sub

        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.ReadOnly = False
        dgv.EditMode = DataGridViewEditMode.EditOnEnter
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = False

        ' تعطيل الكتابة في كل الأعمدة
        For Each col As DataGridViewColumn In dgv.Columns
            col.ReadOnly = True
        Next

        ' تفعيل عمود التحديد فقط
        If dgv.Columns.Contains("SelectStudent") Then
            dgv.Columns("SelectStudent").ReadOnly = False
        End If
    End Sub
    ''' <summary>
    ''' Re-applies everything the contacts grid depends on after each binding: style, column
    ''' formatting, edit locking, duplicate-phone highlighting and the checkbox header state.
    ''' Locking comes after formatting so its read-only settings are the last applied.
    ''' </summary>
    Private Sub dgvContacts_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        Dim dgv = DirectCast(sender, DataGridView)

        StylePremiumPeopleGrid(dgv)
        FormatPremiumStudentsColumns(dgv)
        LockContactsGridEditing(dgv)
        HighlightDuplicatePhoneNumbers(dgv)
        UpdateContactsSelectHeader(dgv)

    End Sub
    ''' <summary>
    ''' Pushes a pending checkbox change all the way down. CommitEdit writes a dirty cell's value,
    ''' EndEdit leaves edit mode, and EndCurrentEdit on the binding manager commits the current row
    ''' to the data source. All exceptions are swallowed, so a failed commit leaves the grid
    ''' unchanged without notice.
    ''' </summary>
    Private Sub CommitContactsGridChanges()
        If dgvContactsMain Is Nothing Then Exit Sub

        Try
            If dgvContactsMain.IsCurrentCellDirty Then
                dgvContactsMain.CommitEdit(DataGridViewDataErrorContexts.Commit)
            End If

            dgvContactsMain.EndEdit()

            If dgvContactsMain.BindingContext IsNot Nothing AndAlso
           dgvContactsMain.DataSource IsNot Nothing Then
                dgvContactsMain.BindingContext(dgvContactsMain.DataSource).EndCurrentEdit()
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Shared look for read-only list grids: right-to-left, no row headers, user resizing and
    ''' reordering off, single full-row selection, and Fill column sizing, which makes the callers'
    ''' FillWeight values proportional.
    ''' </summary>
    Private Sub StyleModernGrid(dgv As DataGridView)
        dgv.RightToLeft = RightToLeft.Yes
        dgv.BackgroundColor = Color.White
        dgv.BorderStyle = BorderStyle.None
        dgv.RowHeadersVisible = False
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToResizeRows = False
        dgv.AllowUserToResizeColumns = False
        dgv.AllowUserToOrderColumns = False
        dgv.ReadOnly = True
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = False
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        dgv.EnableHeadersVisualStyles = False
        dgv.ColumnHeadersHeight = 46

        dgv.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(88, 139, 203)
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 11, FontStyle.Bold)
        dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' RowTemplate height applies to rows the grid creates after this point.
        dgv.RowTemplate.Height = 31
        dgv.DefaultCellStyle.Font = New Font("Cairo", 10, FontStyle.Regular)
        dgv.DefaultCellStyle.ForeColor = Color.FromArgb(35, 45, 65)
        dgv.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgv.DefaultCellStyle.SelectionBackColor = Color.FromArgb(210, 225, 245)
        dgv.DefaultCellStyle.SelectionForeColor = Color.FromArgb(35, 45, 65)

        dgv.RowsDefaultCellStyle.BackColor = Color.FromArgb(238, 244, 252)
        dgv.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 251, 255)

        dgv.GridColor = Color.FromArgb(210, 225, 240)
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
    End Sub

    ''' <summary>
    ''' Flat, borderless button with bold white text on the given background colour. A new Font is
    ''' allocated on every call.
    ''' </summary>
    Private Sub StyleActionButton(btn As Button, backColorValue As Color)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderSize = 0
        btn.BackColor = backColorValue
        btn.ForeColor = Color.White
        btn.Font = New Font("Cairo", 11, FontStyle.Bold)
        btn.Cursor = Cursors.Hand
        btn.TextAlign = ContentAlignment.MiddleCenter
    End Sub

End Class
