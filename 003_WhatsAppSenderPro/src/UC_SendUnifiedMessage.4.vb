' Manages the student-picking and message-setup page of a unified send control. Students are read
' from the local contacts table into `dtStudents` and filtered into `dgvStudents` by grade, class
' and search text. The chosen recipients are kept in `selectedStudents`, which is the single
' record of who is selected. Each rebuild of the left grid re-ticks rows from that list and
' refreshes the selected grid. The summary card and the message preview read the same list, and
' the footer buttons are laid out and drawn with rounded outlines by the shared helpers at the
' end.
Partial Public Class UC_SendUnifiedMessage
    Inherits System.Windows.Forms.UserControl

    Private Sub UpdateMessagePreview()
        ' A preview is built only once the text box exists and has not been disposed, so a call
        ' that arrives during teardown does nothing.
        If txtMessagePreview Is Nothing OrElse txtMessagePreview.IsDisposed Then Exit Sub

        ' With nobody selected there is no student whose values could fill the template, so a hint
        ' is shown instead of the raw body.
        If selectedStudents Is Nothing OrElse selectedStudents.Count = 0 Then
            txtMessagePreview.Text = "اختر طالبًا لمعاينة الرسالة بعد استبدال المتغيرات."
            Exit Sub
        End If

        If txtBody Is Nothing OrElse txtTitle Is Nothing Then Exit Sub

        Try
            ' Only the first selected student is used as the sample, so the preview shows one real
            ' substitution rather than one for every recipient.
            Dim firstStudent As SelectedStudentInfo = selectedStudents(0)
            Dim sampleText As String = If(txtBody.Text, "")

            ' Attendance mode fills the body through its own replacement routine, because its
            ' students carry attendance date, status, punch time and late minutes.
            If attendanceNotificationMode Then
                sampleText = ReplaceAttendanceVariables(sampleText, firstStudent)
            Else
                sampleText = ApplyMessageVariables(sampleText, firstStudent)
            End If

            txtMessagePreview.Text = sampleText.Trim()
        Catch
            txtMessagePreview.Text = "تعذرت المعاينة حاليًا. لا يؤثر ذلك على الإرسال."
        End Try
    End Sub

    Private Sub UpdateSummaryCardValues()
        If lblSummaryStudentsValue IsNot Nothing Then
            ' The count shown is the size of `selectedStudents`, not the number of rows visible in
            ' the filtered grid.
            lblSummaryStudentsValue.Text = selectedStudents.Count.ToString() & " طالب"
            lblSummaryStudentsValue.ForeColor = Green ' أخضر
        End If

        If lblSummaryImportanceValue IsNot Nothing AndAlso cmbImportance IsNot Nothing Then
            lblSummaryImportanceValue.Text = cmbImportance.Text
            ' Only the exact trimmed text "عادي" is shown in green; every other importance level
            ' is shown in red.
            lblSummaryImportanceValue.ForeColor = If(cmbImportance.Text.Trim() = "عادي", Green, Red)
        End If

        If lblSummaryContentValue IsNot Nothing AndAlso cmbContentType IsNot Nothing Then
            lblSummaryContentValue.Text = cmbContentType.Text
            lblSummaryContentValue.ForeColor = Blue ' أزرق
        End If

        If lblSummaryAckValue IsNot Nothing AndAlso chkRequireAck IsNot Nothing Then
            lblSummaryAckValue.Text = If(chkRequireAck.Checked, "نعم", "لا")
            lblSummaryAckValue.ForeColor = If(chkRequireAck.Checked, Green, Red)
        End If

        If lblSummaryMethodValue IsNot Nothing Then
            ' The method label joins the ticked channels in a fixed order: app, then SMS, then
            ' WhatsApp. For example, ticking SMS and WhatsApp gives "SMS + واتساب".
            Dim methods As New List(Of String)
            If chkApp IsNot Nothing AndAlso chkApp.Checked Then methods.Add("إشعار التطبيق")
            If chkSms IsNot Nothing AndAlso chkSms.Checked Then methods.Add("SMS")
            If chkWhatsApp IsNot Nothing AndAlso chkWhatsApp.Checked Then methods.Add("واتساب")

            If methods.Count = 0 Then
                lblSummaryMethodValue.Text = "لم يحدد"
                lblSummaryMethodValue.ForeColor = Red
            Else
                lblSummaryMethodValue.Text = String.Join(" + ", methods.ToArray())
                lblSummaryMethodValue.ForeColor = Green
            End If
        End If
        ' Every summary refresh also refreshes the preview, so callers that change settings or the
        ' selection need only call this method.
        UpdateMessagePreview()
    End Sub

    ''' <summary>
    ''' The footer fonts are created once for each control instance and reused, so running the
    ''' footer layout again does not create new Font objects.
    ''' </summary>
    Private ReadOnly footerCancelFont As New Font("Cairo", 7.0F, FontStyle.Bold)
    Private ReadOnly footerActionFont As New Font("Cairo", 8.0F, FontStyle.Bold)
    Private ReadOnly footerPreviousFont As New Font("Cairo", 7.2F, FontStyle.Bold)
    Private ReadOnly methodCheckFont As New Font("Cairo", 7.5F, FontStyle.Bold)

    Private Sub LayoutFooter()
        If pnlFooter IsNot Nothing Then
            ' The buttons are placed from the panel's current client width, so this layout must
            ' run again whenever the footer is resized.
            Dim rightX As Integer = pnlFooter.ClientSize.Width
            Dim y As Integer = 5
            Dim h As Integer = 30

            ' إلغاء (أقصى اليسار)
            btnCancel.SetBounds(0, y, 100, h)
            btnCancel.Font = footerCancelFont
            btnCancel.BackColor = Color.White
            btnCancel.ForeColor = Blue
            btnCancel.Image = Nothing
            btnCancel.Padding = New Padding(0)
            btnCancel.TextAlign = ContentAlignment.MiddleCenter
            btnCancel.FlatAppearance.BorderColor = Color.FromArgb(185, 205, 240)
            StyleRoundedOutlineButton(btnCancel, Color.FromArgb(185, 205, 240), 8)

            ' التالي (أقصى اليمين)
            btnNext.SetBounds(rightX - 110, y, 110, h)
            btnNext.Font = footerActionFont
            btnNext.BackColor = Blue
            btnNext.ForeColor = Color.White
            btnNext.Image = Nothing
            btnNext.Padding = New Padding(0)
            btnNext.TextAlign = ContentAlignment.MiddleCenter
            btnNext.FlatAppearance.BorderColor = Color.FromArgb(18, 83, 155)
            StyleRoundedOutlineButton(btnNext, Color.FromArgb(18, 83, 155), 8)

            ' إرسال (أقصى اليمين)
            btnSend.SetBounds(rightX - 155, y, 155, h)
            btnSend.Font = footerActionFont
            btnSend.BackColor = Green
            btnSend.ForeColor = Color.White
            btnSend.Image = Nothing
            btnSend.Padding = New Padding(0)
            btnSend.TextAlign = ContentAlignment.MiddleCenter
            btnSend.FlatAppearance.BorderColor = Color.FromArgb(0, 118, 72)
            StyleRoundedOutlineButton(btnSend, Color.FromArgb(0, 118, 72), 8)

            ' السابق (يسار الإرسال)
            btnPrevious.SetBounds(btnSend.Left - 120, y, 110, h)
            btnPrevious.Font = footerPreviousFont
            btnPrevious.BackColor = Color.White
            btnPrevious.ForeColor = Blue
            btnPrevious.Image = Nothing
            btnPrevious.Padding = New Padding(0)
            btnPrevious.TextAlign = ContentAlignment.MiddleCenter
            btnPrevious.FlatAppearance.BorderColor = Color.FromArgb(185, 205, 240)
            StyleRoundedOutlineButton(btnPrevious, Color.FromArgb(185, 205, 240), 8)
        End If
    End Sub

    Private Sub StyleMethodCheck(chk As CheckBox, active As Boolean, iconName As String)
        chk.Appearance = Appearance.Button
        chk.FlatStyle = FlatStyle.Flat
        chk.RightToLeft = RightToLeft.Yes
        chk.TextAlign = ContentAlignment.MiddleCenter
        chk.ImageAlign = ContentAlignment.MiddleRight
        chk.TextImageRelation = TextImageRelation.ImageBeforeText
        chk.Font = methodCheckFont
        chk.Padding = New Padding(2, 0, 2, 0)

        ' A ticked channel gets a blue 2-pixel border on a pale fill. An unticked one gets a
        ' 1-pixel soft border, and its text is greyed when it is disabled.
        If chk.Checked Then
            chk.BackColor = Color.FromArgb(245, 249, 255)
            chk.ForeColor = Blue
            chk.FlatAppearance.BorderSize = 2
            chk.FlatAppearance.BorderColor = Blue
        Else
            chk.BackColor = Color.White
            chk.ForeColor = If(chk.Enabled, Navy, Color.FromArgb(145, 150, 160))
            chk.FlatAppearance.BorderSize = 1
            chk.FlatAppearance.BorderColor = SoftBorder
        End If

        ' The icon is drawn as a fresh 14×14 copy of the resource image, and the earlier image is
        ' disposed only after the new one is assigned. Repeated styling therefore does not keep
        ' piling up bitmaps.
        Dim img As Image = GetResourceImage(iconName)
        If img IsNot Nothing Then
            Dim oldImage As Image = chk.Image
            chk.Image = New Bitmap(img, New Size(14, 14))
            If oldImage IsNot Nothing Then oldImage.Dispose()
        End If
        ' The rounded region clips the check button's corners, and it must be applied after the
        ' size is final because `ApplyRounded` skips controls of 2 pixels or less.
        ApplyRounded(chk, 8)
    End Sub

    Private Sub StyleRoundedOutlineButton(btn As System.Windows.Forms.Button, borderColor As System.Drawing.Color, radius As Integer)
        If btn Is Nothing Then Exit Sub

        btn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        ' The built-in flat border is turned off, but the colour is still stored in
        ' `FlatAppearance.BorderColor`, because the Paint handler reads it from there to draw its
        ' own outline.
        btn.FlatAppearance.BorderSize = 0
        btn.FlatAppearance.BorderColor = borderColor

        ' The handler is removed before it is added so that repeated styling, such as each footer
        ' layout, leaves exactly one Paint handler. Removing a handler that is not attached does
        ' nothing.
        RemoveHandler btn.Paint, AddressOf RoundedOutlineButton_Paint
        AddHandler btn.Paint, AddressOf RoundedOutlineButton_Paint

        ApplyRounded(btn, radius)
        btn.Invalidate()
    End Sub

    Private Sub RoundedOutlineButton_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs)
        Dim btn As System.Windows.Forms.Button = TryCast(sender, System.Windows.Forms.Button)
        ' Buttons of 4 pixels or less in either direction are skipped, because the inset rectangle
        ' below would have no usable size.
        If btn Is Nothing OrElse btn.Width <= 4 OrElse btn.Height <= 4 Then Exit Sub

        e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

        ' The outline rectangle is inset by 1 pixel and shrunk by 3 pixels, so the 1.4-pixel pen
        ' stays inside the clipped region.
        Dim rect As System.Drawing.Rectangle = New System.Drawing.Rectangle(1, 1, btn.Width - 3, btn.Height - 3)
        ' The corner radius comes from the button height and is clamped to the range 3 to 7,
        ' whatever radius was passed to `ApplyRounded`. A 30-pixel button gives (30-4)\2 = 13,
        ' which is clamped to 7. A 10-pixel button gives 3.
        Dim radius As Integer = System.Math.Min(7, System.Math.Max(3, (btn.Height - 4) \ 2))

        Using path As System.Drawing.Drawing2D.GraphicsPath = GetRoundPath(rect, radius),
              pen As New System.Drawing.Pen(btn.FlatAppearance.BorderColor, 1.4F)
            e.Graphics.DrawPath(pen, path)
        End Using
    End Sub

    Private Sub ApplyRounded(ctrl As System.Windows.Forms.Control, radius As Integer)
        Try
            If ctrl Is Nothing Then Exit Sub
            ' Controls of 2 pixels or less are left unclipped. Any error while building the region
            ' is swallowed, so styling never throws.
            If ctrl.Width <= 2 OrElse ctrl.Height <= 2 Then Exit Sub

            Dim r As System.Drawing.Rectangle = New System.Drawing.Rectangle(0, 0, ctrl.Width - 1, ctrl.Height - 1)
            Using path As System.Drawing.Drawing2D.GraphicsPath = GetRoundPath(r, radius)
                ' Setting `Region` clips both the painting and the hit-testing of the control to
                ' the rounded shape. The path is disposed after use because `Region` builds its
                ' own copy from it.
                ctrl.Region = New System.Drawing.Region(path)
            End Using
        Catch
        End Try
    End Sub

    Private Function GetRoundPath(rect As System.Drawing.Rectangle, radius As Integer) As System.Drawing.Drawing2D.GraphicsPath
        Dim path As System.Drawing.Drawing2D.GraphicsPath = New System.Drawing.Drawing2D.GraphicsPath()
        ' A rectangle of 1 pixel or less in either direction cannot hold arcs, so it becomes a
        ' plain rectangle path.
        If rect.Width <= 1 OrElse rect.Height <= 1 Then
            path.AddRectangle(rect)
            Return path
        End If

        ' The arc diameter is twice the radius, with the radius clamped between 1 and half the
        ' shorter side. For a 99×29 rectangle with radius 8, min(8, 14) = 8, so d = 16.
        Dim d As Integer = System.Math.Max(1, System.Math.Min(radius, System.Math.Min(rect.Width, rect.Height) \ 2)) * 2
        ' The four corner arcs run clockwise from the top-left corner, starting at 180 degrees,
        ' and `CloseFigure` joins the last arc back to the first. The caller owns the returned
        ' path and must dispose it.
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        path.CloseFigure()

        Return path
    End Function

    Private Sub LoadStudents()
        Try
            ' A new table replaces the old one before the query runs, so a failed load leaves an
            ' empty table rather than stale rows.
            dtStudents = New DataTable()
            If dgvStudents IsNot Nothing Then dgvStudents.Rows.Clear()

            Using conn As New SqlClient.SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()
                Dim query As String =
                "SELECT ContactID, ISNULL(ServerStudentId, 0) AS ServerStudentId, ISNULL(FullName, N'') AS StudentName, " &
                "ISNULL(NationalID, N'') AS NationalID, ISNULL(PhoneNumber, N'') AS MobileNumber, " &
                "ISNULL(GradeName, N'') AS GradeName, ISNULL(ClassName, N'') AS ClassName " &
                "FROM WhatsAppContacts " &
                "WHERE ISNULL(IsActive, 1) = 1 AND ISNULL(IsSynced, 0) = 1 AND ISNULL(ServerStudentId, 0) > 0 " &
                "ORDER BY FullName"

                Using da As New SqlClient.SqlDataAdapter(query, conn)
                    da.Fill(dtStudents)
                End Using
            End Using

            ' The combos are filled before filtering so that the grade filter already reads "الكل"
            ' and the class combo is cleared when the grid is first built.
            FillFilterCombos()
            ApplyStudentsFilter()
        Catch ex As Exception
            AppMsg.Error("فشل تحميل الطلاب المزامنين:" & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Sub FillFilterCombos()
        If cmbGrade Is Nothing OrElse cmbClass Is Nothing Then Exit Sub

        ' `isLoadingFilters` makes the combo change handlers and `ApplyStudentsFilter` return
        ' early while items are being replaced. Setting `SelectedIndex` here therefore does not
        ' start a filter pass.
        isLoadingFilters = True

        cmbGrade.Items.Clear()
        cmbClass.Items.Clear()
        cmbGrade.Items.Add("الكل")
        cmbGrade.SelectedIndex = 0

        cmbClass.Text = ""
        ' The class combo stays disabled until a specific grade is chosen, because its items
        ' depend on that grade.
        cmbClass.Enabled = False

        If dtStudents IsNot Nothing Then
            ' The grades are the distinct non-blank grade names in the loaded table, sorted, and
            ' they follow the fixed "الكل" entry.
            Dim grades = (From r In dtStudents.AsEnumerable()
                          Select x = r("GradeName").ToString()).
                          Where(Function(x) x.Trim() <> "").
                          Distinct().OrderBy(Function(x) x)

            For Each g In grades
                cmbGrade.Items.Add(g)
            Next
        End If

        isLoadingFilters = False
    End Sub

    Private Sub FillClassComboByGrade(gradeName As String)
        If cmbClass Is Nothing Then Exit Sub

        isLoadingFilters = True

        cmbClass.Items.Clear()
        cmbClass.Text = ""

        ' An empty grade or "الكل" leaves the class combo empty and disabled. The loading flag is
        ' reset before returning early.
        If gradeName = "" OrElse gradeName = "الكل" OrElse dtStudents Is Nothing Then
            cmbClass.Enabled = False
            isLoadingFilters = False
            Exit Sub
        End If

        cmbClass.Enabled = True
        cmbClass.Items.Add("الكل")

        ' The classes are taken only from rows whose grade name exactly equals the chosen grade,
        ' and blanks and duplicates are dropped.
        Dim classes = (From r In dtStudents.AsEnumerable()
                       Where r("GradeName").ToString() = gradeName
                       Select x = r("ClassName").ToString()).
                       Where(Function(x) x.Trim() <> "").
                       Distinct().OrderBy(Function(x) x)

        For Each c In classes
            cmbClass.Items.Add(c)
        Next

        ' Selecting index 0 picks "الكل", so choosing a grade first shows all of its classes.
        cmbClass.SelectedIndex = 0
        isLoadingFilters = False
    End Sub

    Private Sub ApplyStudentsFilter()
        If isLoadingFilters OrElse dtStudents Is Nothing OrElse dgvStudents Is Nothing Then Exit Sub

        dgvStudents.Rows.Clear()

        Dim searchText As String = txtSearch.Text.Trim()
        ' Both placeholder texts count as an empty search, so placeholder text in the box never
        ' filters out every row.
        If searchText = SearchPlaceholder OrElse searchText = "بحث باسم الطالب أو رقم الجوال" Then
            searchText = ""
        End If

        Dim gradeFilter As String = If(cmbGrade Is Nothing, "", cmbGrade.Text.Trim())
        Dim classFilter As String = If(cmbClass Is Nothing, "", cmbClass.Text.Trim())

        For Each row As DataRow In dtStudents.Rows
            Dim studentId As Integer = 0
            ' Rows without a positive server ID are skipped. This repeats the guard in the SQL
            ' query for any row that gets past it.
            Integer.TryParse(row("ServerStudentId").ToString(), studentId)
            If studentId <= 0 Then Continue For

            Dim studentName As String = row("StudentName").ToString()
            ' The search compares against the display-formatted mobile number, so typed digits
            ' must match the formatted text. `Contains` here is case-sensitive.
            Dim mobileDisplay As String = FormatMobileForDisplay(row("MobileNumber").ToString())
            Dim gradeName As String = row("GradeName").ToString()
            Dim className As String = row("ClassName").ToString()

            Dim gradeMatch As Boolean = (gradeFilter = "" OrElse gradeFilter = "الكل" OrElse gradeName = gradeFilter)

            ' The class filter is ignored whenever the grade is empty or "الكل", so a leftover
            ' class name cannot hide students of other grades.
            Dim classMatch As Boolean =
                (gradeFilter = "" OrElse gradeFilter = "الكل" OrElse
                 classFilter = "" OrElse classFilter = "الكل" OrElse
                 className = classFilter)

            Dim textMatch As Boolean =
                (searchText = "" OrElse
                 studentName.Contains(searchText) OrElse
                 mobileDisplay.Contains(searchText))

            If gradeMatch AndAlso classMatch AndAlso textMatch Then
                ' The tick in each rebuilt row comes from `selectedStudents`, so selections
                ' survive any change of search or filter.
                Dim checked As Boolean = selectedStudents.Any(Function(x) x.ServerStudentId = studentId)
                dgvStudents.Rows.Add(checked, studentId, row("NationalID").ToString(), studentName, mobileDisplay, gradeName, className)
            End If
        Next

        If lblStudentsCount IsNot Nothing Then
            lblStudentsCount.Text = dgvStudents.Rows.Count.ToString() & " طالب"
        End If

        ' After the rebuild, the selected grid, the header tick box and its position are refreshed
        ' so they match the new rows.
        RefreshSelectedStudentsGrid()
        UpdateHeaderSelectAllState()
        RepositionHeaderSelectAll(Nothing, Nothing)
        dgvStudents.Invalidate()
    End Sub

    Private Sub txtSearch_TextChanged(sender As System.Object, e As System.EventArgs)
        If isLoadingFilters Then Exit Sub
        If txtSearch Is Nothing Then Exit Sub
        ' The placeholder written by the Leave handler raises `TextChanged`, and this check stops
        ' that from causing an extra filter pass.
        If txtSearch.Text = SearchPlaceholder Then Exit Sub
        ApplyStudentsFilter()
    End Sub

    Private Sub txtSearch_Enter(sender As System.Object, e As System.EventArgs)
        If txtSearch.Text = SearchPlaceholder OrElse txtSearch.Text = "بحث باسم الطالب أو رقم الجوال" Then
            txtSearch.Text = ""
            ' Focus clears the placeholder and switches to normal text colour. Leaving with blank
            ' text restores the muted placeholder.
            txtSearch.ForeColor = System.Drawing.Color.Black
        End If
    End Sub

    Private Sub txtSearch_Leave(sender As System.Object, e As System.EventArgs)
        If txtSearch.Text.Trim() = "" Then
            txtSearch.ForeColor = TextMuted
            txtSearch.Text = SearchPlaceholder
        End If
    End Sub

    Private Sub cmbGrade_SelectedIndexChanged(sender As System.Object, e As System.EventArgs)
        If isLoadingFilters Then Exit Sub
        ' The class combo is rebuilt under the loading flag, so only the call below filters, and
        ' it filters once.
        FillClassComboByGrade(cmbGrade.Text.Trim())
        ApplyStudentsFilter()
    End Sub

    Private Sub cmbClass_SelectedIndexChanged(sender As System.Object, e As System.EventArgs)
        If isLoadingFilters Then Exit Sub
        ApplyStudentsFilter()
    End Sub

    Private Sub dgvStudents_CurrentCellDirtyStateChanged(sender As System.Object, e As System.EventArgs)
        If dgvStudents Is Nothing Then Exit Sub
        ' The checkbox edit is committed at once so `CellValueChanged` fires on the click itself
        ' rather than when the cell loses focus.
        If dgvStudents.IsCurrentCellDirty Then
            dgvStudents.CommitEdit(System.Windows.Forms.DataGridViewDataErrorContexts.Commit)
            dgvStudents.EndEdit()
        End If
    End Sub

    Private Sub dgvStudents_CellValueChanged(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs)
        ' Value changes made during bulk selection are ignored, as are changes to header rows, so
        ' only single user ticks update the selection here.
        If isBulkSelectingStudents OrElse e.RowIndex < 0 OrElse dgvStudents Is Nothing Then Exit Sub

        If dgvStudents.Columns(e.ColumnIndex).Name = "SelectStudent" Then
            dgvStudents.EndEdit()
            UpdateSelectedFromStudentRow(dgvStudents.Rows(e.RowIndex))
            UpdateHeaderSelectAllState()
            dgvStudents.InvalidateRow(e.RowIndex)
        End If
    End Sub

    Private Sub UpdateHeaderSelectAllState()
        If dgvStudents Is Nothing OrElse chkHeaderSelectAll Is Nothing Then Exit Sub
        If Not dgvStudents.Columns.Contains("SelectStudent") Then Exit Sub
        ' The flag blocks re-entry while the header box is being set, and it lets other handlers
        ' tell this programmatic change apart from a user click.
        If isHeaderSelectAllChanging Then Exit Sub

        Dim visibleCount As Integer = 0
        Dim checkedCount As Integer = 0

        For Each row As DataGridViewRow In dgvStudents.Rows
            If row.IsNewRow Then Continue For

            visibleCount += 1

            Dim isChecked As Boolean = False
            If row.Cells("SelectStudent").Value IsNot Nothing Then
                Boolean.TryParse(row.Cells("SelectStudent").Value.ToString(), isChecked)
            End If

            If isChecked Then checkedCount += 1
        Next

        Try
            isHeaderSelectAllChanging = True
            ' The header box is ticked only when at least one row is visible and every visible row
            ' is ticked. An empty grid leaves it unticked.
            chkHeaderSelectAll.Checked = (visibleCount > 0 AndAlso checkedCount = visibleCount)
        Finally
            isHeaderSelectAllChanging = False
        End Try
    End Sub

    Private Sub dgvStudents_CellClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub
        ' Clicks on the checkbox column are handled through the dirty-state commit. A click
        ' anywhere else in the row toggles the tick here.
        If dgvStudents.Columns(e.ColumnIndex).Name = "SelectStudent" Then Exit Sub

        Dim row = dgvStudents.Rows(e.RowIndex)
        Dim isChecked As Boolean = False

        If row.Cells("SelectStudent").Value IsNot Nothing Then
            Boolean.TryParse(row.Cells("SelectStudent").Value.ToString(), isChecked)
        End If

        ' Setting the cell value also raises `CellValueChanged`, which updates the selection as
        ' well. Calling again below does no harm, because adding skips duplicates and removing an
        ' absent ID does nothing.
        row.Cells("SelectStudent").Value = Not isChecked
        dgvStudents.EndEdit()
        UpdateSelectedFromStudentRow(row)
        dgvStudents.ClearSelection()
    End Sub

    Private Sub UpdateSelectedFromStudentRow(row As System.Windows.Forms.DataGridViewRow)
        If row Is Nothing Then Exit Sub

        Dim isChecked As Boolean = False
        If row.Cells("SelectStudent").Value IsNot Nothing Then
            Boolean.TryParse(row.Cells("SelectStudent").Value.ToString(), isChecked)
        End If

        ' The row's tick decides the action: a ticked row adds the student and an unticked row
        ' removes it. Rows without a positive ID are ignored.
        Dim studentId As Integer = GetRowInt(row, "ServerStudentId")
        If studentId <= 0 Then Exit Sub

        If isChecked Then
            AddStudentToSelected(studentId, GetRowString(row, "StudentName"), GetRowString(row, "MobileNumber"), GetRowString(row, "GradeName"), GetRowString(row, "ClassName"), GetRowString(row, "NationalID"))
        Else
            RemoveStudentFromSelected(studentId)
        End If

        RefreshSelectedStudentsGrid()
    End Sub

    Private Sub btnAddSelected_Click(sender As System.Object, e As System.EventArgs)
        If dgvStudents Is Nothing Then Exit Sub

        ' Only highlighted rows are added. Their ticks are set so the left grid agrees with
        ' `selectedStudents`.
        For Each row As System.Windows.Forms.DataGridViewRow In dgvStudents.SelectedRows
            AddStudentToSelected(GetRowInt(row, "ServerStudentId"), GetRowString(row, "StudentName"), GetRowString(row, "MobileNumber"), GetRowString(row, "GradeName"), GetRowString(row, "ClassName"), GetRowString(row, "NationalID"))
            row.Cells("SelectStudent").Value = True
        Next

        RefreshSelectedStudentsGrid()
    End Sub

    Private Sub btnAddAll_Click(sender As System.Object, e As System.EventArgs)
        If dgvStudents Is Nothing Then Exit Sub

        ' This adds every row currently shown in the grid, which means only the students that pass
        ' the active filters, not every loaded student.
        For Each row As System.Windows.Forms.DataGridViewRow In dgvStudents.Rows
            AddStudentToSelected(GetRowInt(row, "ServerStudentId"), GetRowString(row, "StudentName"), GetRowString(row, "MobileNumber"), GetRowString(row, "GradeName"), GetRowString(row, "ClassName"), GetRowString(row, "NationalID"))
            row.Cells("SelectStudent").Value = True
        Next

        RefreshSelectedStudentsGrid()
    End Sub

    Private Sub btnRemoveSelected_Click(sender As System.Object, e As System.EventArgs)
        If dgvSelected Is Nothing Then Exit Sub

        ' Removal works only on the list. The call to `ApplyStudentsFilter` then rebuilds the left
        ' grid so those students become unticked.
        For Each row As System.Windows.Forms.DataGridViewRow In dgvSelected.SelectedRows
            RemoveStudentFromSelected(GetRowInt(row, "ServerStudentId"))
        Next

        ApplyStudentsFilter()
    End Sub

    Private Sub btnRemoveAll_Click(sender As System.Object, e As System.EventArgs)
        selectedStudents.Clear()
        ' Clearing the list and rebuilding the left grid removes every tick. The selected grid is
        ' refreshed again afterwards.
        ApplyStudentsFilter()
        RefreshSelectedStudentsGrid()
    End Sub

    Private Sub dgvSelected_CellDoubleClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Exit Sub
        ' Double-clicking a row in the selected grid removes that student and re-syncs the ticks
        ' in the left grid.
        RemoveStudentFromSelected(GetRowInt(dgvSelected.Rows(e.RowIndex), "ServerStudentId"))
        ApplyStudentsFilter()
    End Sub

    Private Sub AddStudentToSelected(studentId As Integer, studentName As String, mobileNumber As String, gradeName As String, className As String, Optional nationalId As String = "")
        If studentId <= 0 Then Exit Sub

        ' Server IDs are unique in `selectedStudents`, so adding a student who is already selected
        ' does nothing.
        If selectedStudents.Any(Function(x) x.ServerStudentId = studentId) Then Exit Sub

        Dim attendanceInfo As AttendanceRecipient = Nothing
        ' In attendance mode, the student's attendance recipient record is looked up by server ID.
        ' If one is found, its data replaces the values passed in from the grid.
        If attendanceNotificationMode AndAlso attendanceRecipients IsNot Nothing Then
            attendanceInfo = attendanceRecipients.FirstOrDefault(Function(x) x.ServerStudentId = studentId)
        End If

        If attendanceInfo IsNot Nothing Then
            selectedStudents.Add(New SelectedStudentInfo With {
                .ServerStudentId = attendanceInfo.ServerStudentId,
                .StudentName = attendanceInfo.StudentName,
                .MobileNumber = attendanceInfo.MobileNumber,
                .NationalID = attendanceInfo.NationalID,
                .GradeName = attendanceInfo.GradeName,
                .ClassName = attendanceInfo.ClassName,
                .AttendanceDate = attendanceInfo.AttendanceDate.Date,
                .AttendanceStatus = attendanceInfo.AttendanceStatus,
                .FirstPunchTime = attendanceInfo.FirstPunchTime,
                .LateMinutes = Math.Max(0, attendanceInfo.LateMinutes),
                .SchoolName = attendanceInfo.SchoolName
            })
        Else
            ' Students without an attendance record, or any student outside attendance mode, are
            ' stored with grid values only and have no attendance fields.
            selectedStudents.Add(New SelectedStudentInfo With {
                .ServerStudentId = studentId,
                .StudentName = studentName,
                .MobileNumber = mobileNumber,
                .NationalID = nationalId,
                .GradeName = gradeName,
                .ClassName = className
            })
        End If
    End Sub

    Private Sub RemoveStudentFromSelected(studentId As Integer)
        ' `RemoveAll` removes every entry with this ID, and does nothing if none is present.
        selectedStudents.RemoveAll(Function(x) x.ServerStudentId = studentId)
    End Sub

End Class
