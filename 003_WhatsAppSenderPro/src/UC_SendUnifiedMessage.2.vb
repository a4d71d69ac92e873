' Builds the controls for the recipient-selection and message-composition steps of a unified
' messaging control. The pieces are a students grid with a floating select-all checkbox in its
' header, a read-only grid of selected students, add/remove transfer buttons, and a message card
' with template, title, body, variable, importance, content-type, attachment and send-method
' inputs. Each Build routine clears its card's Controls, recreates the children and wires handlers
' from the rest of the partial class. The select-all handler first writes every row's checkbox and
' then syncs the selected-student set, guarded by two flags shared with other handlers.
' BuildMessageCard ends by running the availability, visibility and summary routines once
' everything exists.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Partial Public Class UC_SendUnifiedMessage
    Inherits UserControl

    ''' <summary>
    ''' Declared WithEvents so handlers in the class may use Handles clauses on these cards. Both
    ''' are created in BuildStepMessage, and the builders that fill them run only after that.
    ''' </summary>
    Private WithEvents pnlMessageCard As RoundedPanel
    Private WithEvents pnlSummaryCard As RoundedPanel
    Private btnDeleteTemplate As Button
    Private WithEvents txtAttachment As TextBox

    Private cmbSummaryGrade As ComboBox
    Private cmbSummaryClass As ComboBox
    Private lblTotalStudentsValue As Label
    Private lblSelectedStudentsValue As Label
    Private lblStudentsWithPhoneValue As Label
    Private cmbSummaryMethods As ComboBox
    Private lblMessageTypeValue As Label
    Private lblImportanceValue As Label
    Private lblFilesValue As Label
    Private chkSelectAllSelectedStudents As CheckBox
    Private lblResultStudents As Label
    Private lblResultNumbers As Label
    Private lblResultWhatsApp As Label
    Private lblResultSMS As Label
    Private btnPreviewMessage As Button
    Private btnSendMessage As Button
    Private lblClassesHeader As Label
    Private cmbClasses As CheckedComboBox

    Private pnlRecipientsPickerCard As RoundedPanel
    Private lblAttendancePickGrade As Label
    Private lblAttendancePickClass As Label
    Private pnlAttendanceAttendChecksHost As RoundedPanel
    Private attendancePickerAbsentCheck As CheckBox
    Private attendancePickerLateCheck As CheckBox
    Private lblAcademicSubjectsHeader As Label
    Private cmbAcademicSubjects As CheckedComboBox

    ''' <summary>
    ''' Rebuilds the students card from scratch. The column Names added here (SelectStudent,
    ''' ServerStudentId, NationalID, StudentName, MobileNumber, GradeName, ClassName) are the keys
    ''' that the header checkbox routines and the GetRowInt/GetRowString lookups use. Renaming one
    ''' breaks those lookups.
    ''' </summary>
    Private Sub BuildStudentsCard()
        pnlStudentsCard.Controls.Clear()

        Dim picStudentsTitle As New PictureBox()
        picStudentsTitle.Name = "picStudentsTitle"
        picStudentsTitle.SizeMode = PictureBoxSizeMode.Zoom
        picStudentsTitle.Image = GetResourceImage("ic_users_blue")

        Dim lblStudentsTitle As Label = CreateBigTitle("lblStudentsTitle", "قائمة الطلاب")
        Dim lblStudentsHint As Label = CreateSmallText("lblStudentsHint", "اختر الطلاب المطلوب إرسال الرسالة لهم")

        ' Created with SearchPlaceholder in the muted colour and right-to-left alignment. Enter
        ' and Leave are wired alongside TextChanged, so all three handlers see the placeholder
        ' text.
        txtSearch = CreateTextBox(SearchPlaceholder)
        txtSearch.Name = "txtSearch"
        txtSearch.ForeColor = TextMuted
        txtSearch.TextAlign = HorizontalAlignment.Right
        txtSearch.RightToLeft = RightToLeft.Yes
        AddHandler txtSearch.TextChanged, AddressOf txtSearch_TextChanged
        AddHandler txtSearch.Enter, AddressOf txtSearch_Enter
        AddHandler txtSearch.Leave, AddressOf txtSearch_Leave

        Dim picSearch As New PictureBox()
        picSearch.Name = "picSearch"
        picSearch.SizeMode = PictureBoxSizeMode.Zoom
        picSearch.Image = GetResourceImage("ic_search")
        picSearch.BackColor = Color.White

        cmbGrade = CreateCombo()
        cmbGrade.Name = "cmbGrade"
        AddHandler cmbGrade.SelectedIndexChanged, AddressOf cmbGrade_SelectedIndexChanged

        cmbClass = CreateCombo()
        cmbClass.Name = "cmbClass"
        AddHandler cmbClass.SelectedIndexChanged, AddressOf cmbClass_SelectedIndexChanged

        lblStudentsCount = CreateSmallText("lblStudentsCount", "0 طالب")
        lblStudentsCount.TextAlign = ContentAlignment.MiddleLeft

        dgvStudents = New DataGridView()
        dgvStudents.Name = "dgvStudents"
        StyleGrid(dgvStudents)
        ' The grid must stay editable so the checkbox column can be toggled. The name and mobile
        ' columns are locked one by one with their own ReadOnly settings.
        dgvStudents.ReadOnly = False
        dgvStudents.MultiSelect = False
        dgvStudents.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' The grid is brand new, so this only guarantees an empty column set before the fixed
        ' column order below is added.
        dgvStudents.Columns.Clear()

        Dim selectColumn As New DataGridViewCheckBoxColumn()
        selectColumn.Name = "SelectStudent"
        selectColumn.HeaderText = ""
        ' Fixed at 36 px with AutoSizeMode None so fill sizing never shrinks it. The 14×14 header
        ' checkbox is centred inside this width.
        selectColumn.Width = 36
        selectColumn.MinimumWidth = 36
        selectColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        selectColumn.ReadOnly = False
        dgvStudents.Columns.Add(selectColumn)

        Dim idColumn As New DataGridViewTextBoxColumn()
        ' Hidden key column. The select-all loop reads it with GetRowInt to add or remove each
        ' student by ID.
        idColumn.Name = "ServerStudentId"
        idColumn.HeaderText = "#"
        idColumn.Visible = False
        dgvStudents.Columns.Add(idColumn)

        Dim nationalIdColumn As New DataGridViewTextBoxColumn()
        nationalIdColumn.Name = "NationalID"
        nationalIdColumn.HeaderText = "رقم الهوية"
        nationalIdColumn.Visible = False
        dgvStudents.Columns.Add(nationalIdColumn)

        Dim nameColumn As New DataGridViewTextBoxColumn()
        nameColumn.Name = "StudentName"
        nameColumn.HeaderText = "اسم الطالب"
        ' When columns fill the grid, weights 260 and 100 split the shared width about 72% to the
        ' name and 28% to the mobile number (260/360 and 100/360).
        nameColumn.FillWeight = 260.0F
        nameColumn.ReadOnly = True
        dgvStudents.Columns.Add(nameColumn)

        Dim mobileColumn As New DataGridViewTextBoxColumn()
        mobileColumn.Name = "MobileNumber"
        mobileColumn.HeaderText = "رقم الجوال"
        mobileColumn.FillWeight = 100.0F
        mobileColumn.ReadOnly = True
        dgvStudents.Columns.Add(mobileColumn)

        ' Hidden columns that carry grade and class with each row, so AddStudentToSelected
        ' receives them without another lookup.
        For Each hiddenName In {"GradeName", "ClassName"}
            dgvStudents.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = hiddenName, .Visible = False})
        Next

        ' A real CheckBox floated over the header cell, because DataGridView column headers do not
        ' draw a checkbox themselves. TabStop is off so keyboard focus skips it.
        chkHeaderSelectAll = New CheckBox()
        With chkHeaderSelectAll
            .Name = "chkHeaderSelectAll"
            .Text = ""
            .Size = New Size(14, 14)
            .BackColor = Color.Transparent
            .CheckAlign = ContentAlignment.MiddleCenter
            .Cursor = Cursors.Hand
            .TabStop = False
        End With
        AddHandler chkHeaderSelectAll.CheckedChanged, AddressOf chkHeaderSelectAll_CheckedChanged

        AddHandler dgvStudents.CurrentCellDirtyStateChanged, AddressOf dgvStudents_CurrentCellDirtyStateChanged
        AddHandler dgvStudents.CellValueChanged, AddressOf dgvStudents_CellValueChanged
        AddHandler dgvStudents.CellClick, AddressOf dgvStudents_CellClick
        ' Resize, Scroll and ColumnWidthChanged all change where the header cell sits on screen,
        ' so each one re-centres the floating checkbox.
        AddHandler dgvStudents.Resize, AddressOf RepositionHeaderSelectAll
        AddHandler dgvStudents.Scroll, AddressOf RepositionHeaderSelectAll
        AddHandler dgvStudents.ColumnWidthChanged, AddressOf RepositionHeaderSelectAll

        pnlStudentsCard.Controls.Add(picStudentsTitle)
        pnlStudentsCard.Controls.Add(lblStudentsTitle)
        pnlStudentsCard.Controls.Add(lblStudentsHint)
        pnlStudentsCard.Controls.Add(txtSearch)
        pnlStudentsCard.Controls.Add(picSearch)
        pnlStudentsCard.Controls.Add(cmbGrade)
        pnlStudentsCard.Controls.Add(cmbClass)
        pnlStudentsCard.Controls.Add(lblStudentsCount)
        pnlStudentsCard.Controls.Add(dgvStudents)

        ' The checkbox is parented to the grid, not the card, so its Location is in grid
        ' coordinates, the same space GetCellDisplayRectangle returns.
        dgvStudents.Controls.Add(chkHeaderSelectAll)
        ' Initial placement. If the header rectangle is still empty at this point, X and Y each
        ' come out as 0 + CInt((0 − 14) / 2) = −7, and the next Resize corrects it.
        RepositionHeaderSelectAll(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Centres chkHeaderSelectAll on the SelectStudent header cell. Row index −1 asks for the
    ''' header cell, and cutOverflow True clips it to its visible part. Example: a header at X 500,
    ''' Y 0, width 36, height 30 gives (500 + 11, 0 + 8) = (511, 8). With width 37, (37 − 14) / 2 =
    ''' 11.5, which CInt rounds to the even 12. Sender and e are ignored, so callers pass Nothing.
    ''' </summary>
    Private Sub RepositionHeaderSelectAll(sender As Object, e As EventArgs)
        If dgvStudents IsNot Nothing AndAlso chkHeaderSelectAll IsNot Nothing AndAlso dgvStudents.Columns.Contains("SelectStudent") Then
            Try
                Dim columnIndex As Integer = dgvStudents.Columns("SelectStudent").Index
                Dim headerRect As Rectangle = dgvStudents.GetCellDisplayRectangle(columnIndex, -1, True)
                chkHeaderSelectAll.Location = New Point(headerRect.X + CInt((headerRect.Width - chkHeaderSelectAll.Width) / 2), headerRect.Y + CInt((headerRect.Height - chkHeaderSelectAll.Height) / 2))
                ' BringToFront keeps the checkbox above the grid's own painting after it moves.
                ' Any exception from the layout lookup is swallowed so resize or scroll events
                ' never raise.
                chkHeaderSelectAll.BringToFront()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs in two passes: first it writes every row's checkbox value, then it adds or removes each
    ''' student from the selected set by ID. isHeaderSelectAllChanging blocks re-entry while the
    ''' grid is repainted, and isBulkSelectingStudents stays True throughout for other handlers to
    ''' read. The Finally block clears both flags even if a pass throws.
    ''' </summary>
    Private Sub chkHeaderSelectAll_CheckedChanged(sender As Object, e As EventArgs)
        If dgvStudents IsNot Nothing AndAlso chkHeaderSelectAll IsNot Nothing AndAlso dgvStudents.Columns.Contains("SelectStudent") AndAlso Not isHeaderSelectAllChanging Then
            Try
                isHeaderSelectAllChanging = True
                isBulkSelectingStudents = True

                Dim selectAll As Boolean = chkHeaderSelectAll.Checked

                ' Commits any in-progress cell edit first so a pending checkbox edit cannot land
                ' after the bulk values are written.
                dgvStudents.EndEdit()
                dgvStudents.SuspendLayout()

                For Each row As DataGridViewRow In dgvStudents.Rows
                    If Not row.IsNewRow Then
                        ' Setting Value raises CellValueChanged for each row while
                        ' isBulkSelectingStudents is already True. The new row placeholder is
                        ' skipped because it holds no student.
                        row.Cells("SelectStudent").Value = selectAll
                    End If
                Next

                dgvStudents.EndEdit()
                dgvStudents.ClearSelection()
                dgvStudents.Invalidate()
                dgvStudents.Refresh()
                ' DoEvents pumps pending window messages so the checkmarks paint before the slower
                ' second pass. Other queued events also run here while both flags are still set.
                Application.DoEvents()

                ' Second pass, over every row currently in the grid. Selecting calls
                ' AddStudentToSelected with the hidden grade, class and ID values; clearing calls
                ' RemoveStudentFromSelected by ID only.
                For Each row As DataGridViewRow In dgvStudents.Rows
                    If Not row.IsNewRow Then
                        Dim studentId As Integer = GetRowInt(row, "ServerStudentId")
                        If selectAll Then
                            AddStudentToSelected(studentId, GetRowString(row, "StudentName"), GetRowString(row, "MobileNumber"), GetRowString(row, "GradeName"), GetRowString(row, "ClassName"), GetRowString(row, "NationalID"))
                        Else
                            RemoveStudentFromSelected(studentId)
                        End If
                    End If
                Next

                ' The selected grid is redrawn once after all rows are processed, not once per
                ' student.
                RefreshSelectedStudentsGrid()
            Finally
                ' Layout resumes and both flags are cleared before the final refresh and
                ' reposition, so later user clicks are handled as single-row changes.
                dgvStudents.ResumeLayout()
                isBulkSelectingStudents = False
                isHeaderSelectAllChanging = False
                dgvStudents.Invalidate()
                dgvStudents.Refresh()
                RepositionHeaderSelectAll(Nothing, Nothing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the read-only list of chosen recipients. Its columns are the hidden ServerStudentId
    ''' plus name and mobile, with weights 230:100 giving roughly 70% and 30% of the fill width.
    ''' Double-clicking a row goes to dgvSelected_CellDoubleClick.
    ''' </summary>
    Private Sub BuildSelectedCard()
        pnlSelectedCard.Controls.Clear()

        Dim picSelectedTitle As New PictureBox()
        picSelectedTitle.Name = "picSelectedTitle"
        picSelectedTitle.SizeMode = PictureBoxSizeMode.Zoom
        picSelectedTitle.Image = GetResourceImage("ic_users_green")

        Dim lblSelectedTitle As Label = CreateBigTitle("lblSelectedTitle", "الطلاب المختارون")
        Dim lblSelectedHint As Label = CreateSmallText("lblSelectedHint", "القائمة النهائية للمستلمين")

        ' The badge starts at a zero count, and lblSelectedCount below starts the same way. Both
        ' are created here so later count updates have a target.
        lblSelectedBadge = New Label()
        lblSelectedBadge.Name = "lblSelectedBadge"
        lblSelectedBadge.Text = "0 طالب"
        lblSelectedBadge.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        lblSelectedBadge.ForeColor = Green
        lblSelectedBadge.TextAlign = ContentAlignment.MiddleCenter
        lblSelectedBadge.BackColor = Color.FromArgb(225, 248, 238)

        dgvSelected = New DataGridView()
        dgvSelected.Name = "dgvSelected"
        StyleGrid(dgvSelected)
        dgvSelected.ReadOnly = True
        dgvSelected.MultiSelect = False
        dgvSelected.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvSelected.Columns.Clear()

        Dim idColumn As New DataGridViewTextBoxColumn()
        idColumn.Name = "ServerStudentId"
        idColumn.HeaderText = "#"
        idColumn.Visible = False
        dgvSelected.Columns.Add(idColumn)

        dgvSelected.Columns.Add("StudentName", "اسم الطالب")
        dgvSelected.Columns.Add("MobileNumber", "رقم الجوال")
        dgvSelected.Columns("StudentName").FillWeight = 230.0F
        dgvSelected.Columns("MobileNumber").FillWeight = 100.0F
        AddHandler dgvSelected.CellDoubleClick, AddressOf dgvSelected_CellDoubleClick

        lblSelectedCount = CreateSmallText("lblSelectedCount", "عدد الطلاب المختارين: 0 طالب")
        lblSelectedCount.TextAlign = ContentAlignment.MiddleCenter
        lblSelectedCount.ForeColor = Green
        lblSelectedCount.Font = New Font("Cairo", 8.0F, FontStyle.Bold)

        pnlSelectedCard.Controls.Add(picSelectedTitle)
        pnlSelectedCard.Controls.Add(lblSelectedTitle)
        pnlSelectedCard.Controls.Add(lblSelectedHint)
        pnlSelectedCard.Controls.Add(lblSelectedBadge)
        pnlSelectedCard.Controls.Add(dgvSelected)
        pnlSelectedCard.Controls.Add(lblSelectedCount)
    End Sub

    ''' <summary>
    ''' Recreates the four transfer buttons between the two grids. The add buttons are styled green
    ''' and the remove buttons red, and each button gets its own click handler.
    ''' </summary>
    Private Sub BuildTransferButtons()
        pnlTransferCard.Controls.Clear()

        btnAddSelected = New Button()
        btnAddSelected.Name = "btnAddSelected"
        btnAddSelected.Text = "إضافة"

        btnAddAll = New Button()
        btnAddAll.Name = "btnAddAll"
        btnAddAll.Text = "إضافة الكل"

        btnRemoveSelected = New Button()
        btnRemoveSelected.Name = "btnRemoveSelected"
        btnRemoveSelected.Text = "إزالة"

        btnRemoveAll = New Button()
        btnRemoveAll.Name = "btnRemoveAll"
        btnRemoveAll.Text = "إزالة الكل"

        StyleTransferButton(btnAddSelected, Green)
        StyleTransferButton(btnAddAll, Green)
        StyleTransferButton(btnRemoveSelected, Red)
        StyleTransferButton(btnRemoveAll, Red)

        AddHandler btnAddSelected.Click, AddressOf btnAddSelected_Click
        AddHandler btnAddAll.Click, AddressOf btnAddAll_Click
        AddHandler btnRemoveSelected.Click, AddressOf btnRemoveSelected_Click
        AddHandler btnRemoveAll.Click, AddressOf btnRemoveAll_Click

        pnlTransferCard.Controls.Add(btnAddSelected)
        pnlTransferCard.Controls.Add(btnAddAll)
        pnlTransferCard.Controls.Add(btnRemoveSelected)
        pnlTransferCard.Controls.Add(btnRemoveAll)
    End Sub

    ''' <summary>
    ''' Creates both step cards and adds them to pnlContent before building their contents.
    ''' BuildMessageCard and BuildSummaryCard start from these panels, so their creation must come
    ''' first.
    ''' </summary>
    Private Sub BuildStepMessage()
        pnlMessageCard = New RoundedPanel(14, Color.White, SoftBorder)
        pnlMessageCard.Name = "pnlMessageCard"

        pnlSummaryCard = New RoundedPanel(14, Color.White, SoftBorder)
        pnlSummaryCard.Name = "pnlSummaryCard"

        pnlContent.Controls.Add(pnlMessageCard)
        pnlContent.Controls.Add(pnlSummaryCard)

        BuildMessageCard()
        BuildSummaryCard()
    End Sub

    ''' <summary>
    ''' Rebuilds every message input, then applies availability, content-type, banner, visibility,
    ''' styling and summary state in a fixed sequence at the end. Fields are created before their
    ''' handlers are attached, so the default selections set here raise no change events.
    ''' </summary>
    Private Sub BuildMessageCard()
        pnlMessageCard.Controls.Clear()

        Dim lblMessageTitle As Label = CreateBigTitle("lblMessageTitle", "إعداد الرسالة")
        Dim lblMessageHint As Label = CreateSmallText("lblMessageHint", "اكتب الرسالة وحدد المرفق وطريقة الإرسال")

        ' The banner is hidden by default. UpdateAttendanceModeBanner, called at the end of this
        ' routine, sets its state.
        pnlAttendanceModeBanner = New RoundedPanel(12, Color.FromArgb(236, 245, 255), Color.FromArgb(185, 205, 240))
        pnlAttendanceModeBanner.Name = "pnlAttendanceModeBanner"
        pnlAttendanceModeBanner.Visible = False

        lblAttendanceModeBannerTitle = New Label()
        lblAttendanceModeBannerTitle.Name = "lblAttendanceModeBannerTitle"
        lblAttendanceModeBannerTitle.Font = New Font("Cairo", 8.8F, FontStyle.Bold)
        lblAttendanceModeBannerTitle.TextAlign = ContentAlignment.MiddleRight
        lblAttendanceModeBannerTitle.BackColor = Color.Transparent
        lblAttendanceModeBannerTitle.RightToLeft = RightToLeft.Yes

        lblAttendanceModeBannerHint = New Label()
        lblAttendanceModeBannerHint.Name = "lblAttendanceModeBannerHint"
        lblAttendanceModeBannerHint.Font = New Font("Cairo", 7.4F, FontStyle.Regular)
        lblAttendanceModeBannerHint.TextAlign = ContentAlignment.MiddleRight
        lblAttendanceModeBannerHint.BackColor = Color.Transparent
        lblAttendanceModeBannerHint.RightToLeft = RightToLeft.Yes

        pnlAttendanceModeBanner.Controls.Add(lblAttendanceModeBannerTitle)
        pnlAttendanceModeBanner.Controls.Add(lblAttendanceModeBannerHint)

        Dim lblTemplate As Label = CreateFieldLabel("lblTemplate", "القالب (اختياري)")
        cmbTemplate = CreateCombo()
        ' Index 0 is a placeholder entry and is selected before any handler is attached, so it
        ' raises no cmbTemplate_SelectedIndexChanged. LoadMessageTemplates then runs with both
        ' handlers already attached.
        cmbTemplate.Items.Clear()
        cmbTemplate.Items.Add("اختر قالب")
        cmbTemplate.SelectedIndex = 0
        ' With OwnerDrawFixed the combo paints nothing itself, so cmbTemplate_DrawItem must draw
        ' every item.
        cmbTemplate.DrawMode = DrawMode.OwnerDrawFixed
        AddHandler cmbTemplate.DrawItem, AddressOf cmbTemplate_DrawItem
        AddHandler cmbTemplate.SelectedIndexChanged, AddressOf cmbTemplate_SelectedIndexChanged
        LoadMessageTemplates()

        btnSaveTemplate = CreateIconButton("btnSaveTemplate", "حفظ", Color.White, Blue, "ic_save_blue")
        btnSaveTemplate.FlatAppearance.BorderSize = 1
        btnSaveTemplate.FlatAppearance.BorderColor = Color.FromArgb(185, 205, 240)
        btnSaveTemplate.Font = New Font("Cairo", 7.0F, FontStyle.Bold)
        btnSaveTemplate.Visible = True
        btnSaveTemplate.TabStop = False
        AddHandler btnSaveTemplate.Click, AddressOf btnSaveTemplate_Click

        Dim lblTitle As Label = CreateFieldLabel("lblTitle", "العنوان *")
        txtTitle = CreateTextBox("")
        txtTitle.ForeColor = Color.Black
        txtTitle.BackColor = Color.White
        txtTitle.TextAlign = HorizontalAlignment.Right
        txtTitle.RightToLeft = RightToLeft.Yes
        txtTitle.Font = New Font("Cairo", 9.0F, FontStyle.Regular)

        Dim lblBody As Label = CreateFieldLabel("lblBody", "نص الرسالة *")
        txtBody = New TextBox()
        txtBody.Multiline = True
        txtBody.ScrollBars = ScrollBars.Vertical
        txtBody.Font = New Font("Cairo", 9.0F, FontStyle.Regular)
        txtBody.TextAlign = HorizontalAlignment.Right
        txtBody.RightToLeft = RightToLeft.Yes
        txtBody.BorderStyle = BorderStyle.FixedSingle
        txtBody.ForeColor = Color.Black
        txtBody.BackColor = Color.White
        txtBody.Text = ""

        ' Title and body edits both go to the same MessagePreviewInputChanged handler.
        AddHandler txtBody.TextChanged, AddressOf MessagePreviewInputChanged
        AddHandler txtTitle.TextChanged, AddressOf MessagePreviewInputChanged
        AddHandler txtTitle.Enter, AddressOf OnTitleEnter
        AddHandler txtBody.Enter, AddressOf OnBodyEnter

        Dim lblVariables As Label = CreateFieldLabel("lblVariables", "المتغيرات")
        cmbMessageVariable = CreateCombo()
        cmbMessageVariable.Name = "cmbMessageVariable"
        cmbMessageVariable.Items.Clear()
        ' The variable tokens are brace-wrapped literals placed into the text by
        ' btnInsertVariable_Click. Selecting index 0 ensures a token is always chosen.
        cmbMessageVariable.Items.AddRange(New Object() {"{اسم_الطالب}", "{الاسم_الأول}", "{الاسم_الأول_والثاني}", "{الاسم_الأول_والعائلة}", "{رقم_الهوية}", "{الصف}", "{الفصل}", "{جوال_ولي_الأمر}", "{اسم_المدرسة}", "{اليوم}", "{التاريخ}", "{الوقت}"})
        cmbMessageVariable.SelectedIndex = 0

        btnInsertVariable = CreateIconButton("btnInsertVariable", "إدراج", Color.White, Blue, "ic_tag_gray")
        btnInsertVariable.FlatAppearance.BorderSize = 1
        btnInsertVariable.FlatAppearance.BorderColor = Color.FromArgb(185, 205, 240)
        btnInsertVariable.Font = New Font("Cairo", 7.0F, FontStyle.Bold)
        AddHandler btnInsertVariable.Click, AddressOf btnInsertVariable_Click

        Dim lblImportance As Label = CreateFieldLabel("lblImportance", "الأهمية")
        cmbImportance = CreateCombo()
        cmbImportance.Items.Clear()
        cmbImportance.Items.Add("عادي")
        cmbImportance.Items.Add("مهم")
        cmbImportance.Items.Add("مهم جدًا")
        ' The default importance is chosen before AnySummaryValueChanged is attached, so it does
        ' not trigger a summary update here.
        cmbImportance.SelectedIndex = 0
        AddHandler cmbImportance.SelectedIndexChanged, AddressOf AnySummaryValueChanged

        Dim lblContentType As Label = CreateFieldLabel("lblContentType", "نوع المحتوى")
        cmbContentType = CreateCombo()
        cmbContentType.Items.Clear()
        cmbContentType.Items.Add("بدون مرفق")
        cmbContentType.Items.Add("صورة")
        cmbContentType.Items.Add("PDF")
        cmbContentType.Items.Add("فيديو")
        cmbContentType.Items.Add("صوت")
        cmbContentType.Items.Add("رابط")
        ' Index 0 means no attachment. ApplyAttendanceFieldVisibility forces this index back to 0,
        ' and because the handler is attached afterwards, the end of this routine calls the
        ' handler directly.
        cmbContentType.SelectedIndex = 0
        AddHandler cmbContentType.SelectedIndexChanged, AddressOf cmbContentType_SelectedIndexChanged

        Dim lblAttachment As Label = CreateFieldLabel("lblAttachment", "المرفق / الرابط (اختياري)")
        pnlAttachmentBox = New RoundedPanel(12, Color.FromArgb(250, 252, 255), Color.FromArgb(205, 215, 230))
        pnlAttachmentBox.Name = "pnlAttachmentBox"

        ' Read-only, so the attachment name can change only through btnAttachment_Click or the
        ' reset in ApplyAttendanceFieldVisibility, which restores this same text.
        txtAttachment = CreateTextBox("لا يوجد مرفق")
        txtAttachment.ReadOnly = True
        txtAttachment.TextAlign = HorizontalAlignment.Center
        txtAttachment.RightToLeft = RightToLeft.No
        txtAttachment.ForeColor = TextMuted
        txtAttachment.BackColor = Color.White

        btnAttachment = CreateIconButton("btnAttachment", "اختيار ملف", Color.FromArgb(245, 249, 255), Blue, "ic_attachment_blue")
        btnAttachment.FlatAppearance.BorderSize = 1
        btnAttachment.FlatAppearance.BorderColor = Color.FromArgb(185, 205, 240)
        AddHandler btnAttachment.Click, AddressOf btnAttachment_Click

        Dim lblAttachHint As Label = CreateSmallText("lblAttachHint", "الملفات المدعومة: PDF, JPG, PNG, MP4, MP3, OGG, M4A, AAC")
        Dim lblAttachHint2 As Label = CreateSmallText("lblAttachHint2", "الحد الأقصى حسب نوع الملف")

        pnlAttachmentBox.Controls.Add(txtAttachment)
        pnlAttachmentBox.Controls.Add(btnAttachment)
        pnlAttachmentBox.Controls.Add(lblAttachHint)
        pnlAttachmentBox.Controls.Add(lblAttachHint2)

        Dim lblSendVia As Label = CreateFieldLabel("lblSendVia", "طريقة الإرسال")

        chkApp = CreateCheck("إشعار التطبيق", False)
        chkApp.Checked = False
        chkApp.Enabled = True
        chkApp.ForeColor = Navy

        chkWhatsApp = CreateCheck("واتساب", False)
        chkWhatsApp.Checked = False
        chkWhatsApp.Enabled = True
        chkWhatsApp.ForeColor = Navy

        chkSms = CreateCheck("SMS", False)

        chkWhatsAppCloud = CreateCheck("واتساب رسمي", False)
        chkWhatsAppCloud.Checked = False
        chkWhatsAppCloud.Enabled = False
        chkWhatsAppCloud.Visible = False

        ' RightToLeft flow with wrapping off keeps the three method checks on one line, starting
        ' from the right edge with chkApp first.
        pnlSendMethods = New FlowLayoutPanel()
        pnlSendMethods.Name = "pnlSendMethods"
        pnlSendMethods.FlowDirection = FlowDirection.RightToLeft
        pnlSendMethods.WrapContents = False
        pnlSendMethods.RightToLeft = RightToLeft.Yes
        pnlSendMethods.BackColor = Color.White
        pnlSendMethods.Padding = New Padding(0)
        pnlSendMethods.Margin = New Padding(0)
        pnlSendMethods.Controls.Add(chkApp)
        pnlSendMethods.Controls.Add(chkWhatsApp)
        pnlSendMethods.Controls.Add(chkSms)

        ' Attached after the initial Checked values are set, so building the card fires no
        ' SendingMethod_CheckedChanged.
        AddHandler chkApp.CheckedChanged, AddressOf SendingMethod_CheckedChanged
        AddHandler chkWhatsApp.CheckedChanged, AddressOf SendingMethod_CheckedChanged
        AddHandler chkSms.CheckedChanged, AddressOf SendingMethod_CheckedChanged

        chkRequireAck = CreateCheck("يتطلب تأكيد الاطلاع", False)
        chkRequireReply = CreateCheck("هل يحتاج رد", False)
        chkRequireReply.Name = "chkRequireReply"
        ' The acknowledgement and reply flags feed the summary card through
        ' AnySummaryValueChanged.
        AddHandler chkRequireAck.CheckedChanged, AddressOf AnySummaryValueChanged
        AddHandler chkRequireReply.CheckedChanged, AddressOf AnySummaryValueChanged

        lblResult = New Label()
        lblResult.Name = "lblResult"
        lblResult.Text = ""
        lblResult.Font = New Font("Cairo", 8.0F, FontStyle.Regular)
        lblResult.ForeColor = Navy
        lblResult.TextAlign = ContentAlignment.MiddleCenter
        lblResult.RightToLeft = RightToLeft.Yes

        pnlMessageCard.Controls.Add(lblMessageTitle)
        pnlMessageCard.Controls.Add(lblMessageHint)
        pnlMessageCard.Controls.Add(pnlAttendanceModeBanner)
        pnlMessageCard.Controls.Add(lblTemplate)
        pnlMessageCard.Controls.Add(cmbTemplate)
        pnlMessageCard.Controls.Add(lblTitle)
        pnlMessageCard.Controls.Add(txtTitle)
        pnlMessageCard.Controls.Add(lblBody)
        pnlMessageCard.Controls.Add(txtBody)
        pnlMessageCard.Controls.Add(lblVariables)
        pnlMessageCard.Controls.Add(cmbMessageVariable)
        pnlMessageCard.Controls.Add(btnInsertVariable)
        pnlMessageCard.Controls.Add(lblImportance)
        pnlMessageCard.Controls.Add(cmbImportance)
        pnlMessageCard.Controls.Add(lblContentType)
        pnlMessageCard.Controls.Add(cmbContentType)
        pnlMessageCard.Controls.Add(lblAttachment)
        pnlMessageCard.Controls.Add(pnlAttachmentBox)
        pnlMessageCard.Controls.Add(lblSendVia)
        pnlMessageCard.Controls.Add(pnlSendMethods)
        pnlMessageCard.Controls.Add(chkRequireAck)
        pnlMessageCard.Controls.Add(chkRequireReply)
        pnlMessageCard.Controls.Add(lblResult)
        ' Added last, so it has the highest index in the Controls collection and is drawn beneath
        ' any sibling it overlaps.
        pnlMessageCard.Controls.Add(btnSaveTemplate)

        ' The routines run here with every control in place. UpdateSummaryCardValues comes last,
        ' after the other routines have set their controls.
        ApplySendingMethodsAvailability()
        ' Called directly with Nothing arguments because the handler was attached after index 0
        ' was selected, so its effect for the no-attachment choice would otherwise never run.
        cmbContentType_SelectedIndexChanged(Nothing, Nothing)
        UpdateAttendanceModeBanner()
        ApplyAttendanceFieldVisibility()
        StyleSendingMethodChecks()
        UpdateSummaryCardValues()
    End Sub

    ''' <summary>
    ''' Hides importance, content type and attachment inputs while attendanceNotificationMode is on,
    ''' and shows them otherwise. The labels are found by Name in pnlMessageCard.Controls, which
    ''' returns Nothing for an unknown key, so each lookup is null-checked.
    ''' </summary>
    Private Sub ApplyAttendanceFieldVisibility()
        ' Does nothing before BuildStepMessage has created the message card.
        If pnlMessageCard IsNot Nothing Then
            Dim showFields As Boolean = Not attendanceNotificationMode

            ' These keys are the strings passed to CreateFieldLabel in BuildMessageCard, and
            ' changing either side means the label stays visible.
            Dim lblImportanceCtrl As Control = pnlMessageCard.Controls("lblImportance")
            Dim lblContentTypeCtrl As Control = pnlMessageCard.Controls("lblContentType")
            Dim lblAttachmentCtrl As Control = pnlMessageCard.Controls("lblAttachment")

            If lblImportanceCtrl IsNot Nothing Then
                lblImportanceCtrl.Visible = showFields
            End If
            If cmbImportance IsNot Nothing Then
                cmbImportance.Visible = showFields
            End If
            If lblContentTypeCtrl IsNot Nothing Then
                lblContentTypeCtrl.Visible = showFields
            End If
            If cmbContentType IsNot Nothing Then
                cmbContentType.Visible = showFields
            End If
            If lblAttachmentCtrl IsNot Nothing Then
                lblAttachmentCtrl.Visible = showFields
            End If
            If pnlAttachmentBox IsNot Nothing Then
                pnlAttachmentBox.Visible = showFields
            End If

            ' Entering attendance mode resets the hidden attachment state. Leaving the mode shows
            ' the fields again but does not restore a previously chosen attachment.
            If attendanceNotificationMode Then
                ' Items.Count is checked because setting SelectedIndex 0 on an empty combo throws.
                ' The index is changed only when it differs, so
                ' cmbContentType_SelectedIndexChanged fires only on a real change.
                If cmbContentType IsNot Nothing AndAlso cmbContentType.Items.Count > 0 AndAlso cmbContentType.SelectedIndex <> 0 Then
                    cmbContentType.SelectedIndex = 0
                End If
                ' The local path and the uploaded URL are both cleared, so no attachment chosen
                ' earlier stays attached while these fields are hidden.
                selectedAttachmentLocalPath = ""
                uploadedAttachmentUrl = ""
                If txtAttachment IsNot Nothing Then
                    txtAttachment.Text = "لا يوجد مرفق"
                End If
            End If
        End If
    End Sub

End Class
