' Runs the teachers section of the main form: counting helpers for people tables, the checkbox
' selection column on the teachers grid, multi-row delete, and an archive page that restores
' inactive teachers. The archive lists Teachers rows with IsActive = 0, and restoring sets
' IsActive back to 1, one row at a time. Selection exists only in the grid's SelectTeacher cells.
' Every reader uses the same test: a non-null, non-DBNull value whose text parses as True counts
' as selected. After an add, edit, delete or restore, the page is rebuilt through ShowTeachers or
' ShowDeletedTeachersArchive instead of changing rows in place.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml
Imports WhatsAppSenderPro.Modules

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Counts rows whose cell parses as an integer strictly greater than minimumValue, and returns
    ''' 0 for a null table or a missing column. A cell that fails to parse counts as 0. So with
    ''' minimumValue 0 a cell holding "abc" is not counted, but with minimumValue -1 it is.
    ''' </summary>
    Private Function CountPeopleRowsGreaterThan(table As DataTable, columnName As String, minimumValue As Integer) As Integer
        If table Is Nothing OrElse Not table.Columns.Contains(columnName) Then Return 0

        Dim count As Integer = 0
        For Each row As DataRow In table.Rows
            Dim value As Integer = 0
            ' Convert.ToString turns DBNull into an empty string, which fails TryParse and leaves
            ' value at 0.
            Integer.TryParse(Convert.ToString(row(columnName)), value)
            If value > minimumValue Then
                count += 1
            End If
        Next
        Return count
    End Function

    ''' <summary>
    ''' Counts rows whose cell text is not blank after trimming, so whitespace-only and DBNull cells
    ''' are left out; returns 0 for a null table or a missing column.
    ''' </summary>
    Private Function CountNonEmptyPeopleValues(table As DataTable, columnName As String) As Integer
        If table Is Nothing OrElse Not table.Columns.Contains(columnName) Then Return 0

        Dim count As Integer = 0
        For Each row As DataRow In table.Rows
            If Convert.ToString(row(columnName)).Trim() <> "" Then
                count += 1
            End If
        Next
        Return count
    End Function

    ''' <summary>
    ''' Clicking the checkbox column's header toggles every row by reusing the select-all handler,
    ''' which always acts on dgvTeachersMain whatever grid raised the click. The ColumnIndex &gt;= 0
    ''' test skips the row-header corner, which reports -1.
    ''' </summary>
    Private Sub dgvTeachers_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs)
        Dim dgv As DataGridView = TryCast(sender, DataGridView)
        If dgv IsNot Nothing AndAlso e.ColumnIndex >= 0 AndAlso dgv.Columns(e.ColumnIndex).Name = "SelectTeacher" Then
            btnSelectAllTeachers_Click(dgv, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Shows a checked box in the header only when there is at least one data row and every row is
    ''' selected, so an empty grid shows an unchecked box; the scan stops at the first unselected
    ''' row.
    ''' </summary>
    Private Sub UpdateTeachersSelectHeader(dgv As DataGridView)
        If dgv Is Nothing OrElse Not dgv.Columns.Contains("SelectTeacher") Then Return

        Dim hasRows As Boolean = False
        Dim allSelected As Boolean = True
        For Each r As DataGridViewRow In dgv.Rows
            If r.IsNewRow Then Continue For
            hasRows = True
            Dim isSel As Boolean = False
            If r.Cells("SelectTeacher").Value IsNot Nothing AndAlso
               r.Cells("SelectTeacher").Value IsNot DBNull.Value Then
                Boolean.TryParse(r.Cells("SelectTeacher").Value.ToString(), isSel)
            End If
            If Not isSel Then
                allSelected = False
                Exit For
            End If
        Next

        dgv.Columns("SelectTeacher").HeaderText = If(hasRows AndAlso allSelected, "☑", "☐")
        ' Changing HeaderText alone may not repaint the header cell, so the column is invalidated
        ' to force a redraw.
        dgv.InvalidateColumn(dgv.Columns("SelectTeacher").Index)
    End Sub

    Private Sub dgvTeachers_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        Dim dgv As DataGridView = CType(sender, DataGridView)
        StylePremiumPeopleGrid(dgv)
        FormatPremiumTeachersColumns(dgv)
        LockTeachersGridEditing(dgv)
        ' The header is synced last, after styling and locking, so it reflects the checkbox values
        ' present once binding has finished.
        UpdateTeachersSelectHeader(dgv)
    End Sub

    ''' <summary>
    ''' Builds the archive page from scratch each time: a count label, a grid with hand-built
    ''' columns bound to GetDeletedTeachersTable, and Restore and Back buttons along the bottom
    ''' right. Restore rebuilds this same page, so the grid, the count and all checkboxes are
    ''' refreshed together.
    ''' </summary>
    Private Sub ShowDeletedTeachersArchive()
        Dim pnlPage As Panel = CreatePageContainer("أرشيف المعلمين المحذوفين", "عرض المعلمين المحذوفين مع إمكانية الاسترجاع")

        Dim lblCount As New Label()
        lblCount.Name = "lblDeletedTeachersCount"
        ' The count comes from its own COUNT query, not from the grid's rows, and shows 0 if that
        ' query fails even when the grid loaded.
        lblCount.Text = "عدد المحذوفين: " & GetDeletedTeachersCount().ToString()
        lblCount.AutoSize = False
        lblCount.Left = 35
        lblCount.Top = 110
        lblCount.Width = 260
        lblCount.Height = 30
        lblCount.TextAlign = ContentAlignment.MiddleLeft
        lblCount.Font = New Font("Cairo", 11.0F, FontStyle.Bold)
        lblCount.ForeColor = Color.FromArgb(35, 45, 65)
        lblCount.BackColor = Color.White
        pnlPage.Controls.Add(lblCount)

        Dim dgvArchive As New DataGridView()
        dgvArchive.Name = "dgvDeletedTeachersArchive"
        dgvArchive.Left = 35
        dgvArchive.Top = 150
        dgvArchive.Width = pnlPage.Width - 70
        dgvArchive.Height = pnlPage.Height - 260
        dgvArchive.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' With auto-generation off, only the columns defined here appear, and each data column
        ' binds through its DataPropertyName to the query's column aliases.
        dgvArchive.AutoGenerateColumns = False
        dgvArchive.Columns.Clear()

        Dim colSelect As New DataGridViewCheckBoxColumn()
        ' The selection column has no DataPropertyName, so it is unbound; its values live only in
        ' the grid and are lost whenever the page is rebuilt.
        colSelect.Name = "SelectTeacher"
        colSelect.HeaderText = "تحديد"
        colSelect.Width = 70
        colSelect.TrueValue = True
        colSelect.FalseValue = False
        colSelect.ValueType = GetType(Boolean)
        dgvArchive.Columns.Add(colSelect)

        Dim colID As New DataGridViewTextBoxColumn()
        colID.Name = "TeacherID"
        colID.DataPropertyName = "TeacherID"
        colID.HeaderText = "TeacherID"
        ' Hidden but required, because RestoreSelectedDeletedTeachers reads each checked row's
        ' TeacherID from this cell.
        colID.Visible = False
        dgvArchive.Columns.Add(colID)

        Dim colNationalID As New DataGridViewTextBoxColumn()
        colNationalID.Name = "NationalID"
        colNationalID.DataPropertyName = "NationalID"
        colNationalID.HeaderText = "رقم الهوية"
        colNationalID.Width = 150
        dgvArchive.Columns.Add(colNationalID)

        Dim colName As New DataGridViewTextBoxColumn()
        colName.Name = "FullName"
        colName.DataPropertyName = "FullName"
        colName.HeaderText = "اسم المعلم"
        colName.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        dgvArchive.Columns.Add(colName)

        Dim colPhone As New DataGridViewTextBoxColumn()
        colPhone.Name = "PhoneNumber"
        colPhone.DataPropertyName = "PhoneNumber"
        colPhone.HeaderText = "رقم الجوال"
        colPhone.Width = 160
        dgvArchive.Columns.Add(colPhone)

        Dim colSpec As New DataGridViewTextBoxColumn()
        colSpec.Name = "Specialization"
        colSpec.DataPropertyName = "Specialization"
        colSpec.HeaderText = "التخصص"
        colSpec.Width = 180
        dgvArchive.Columns.Add(colSpec)

        ' The data source is set after all columns exist, so the bound columns attach to the query
        ' fields by name rather than generating duplicates.
        dgvArchive.DataSource = GetDeletedTeachersTable()
        StyleModernGrid(dgvArchive)

        dgvArchive.RightToLeft = RightToLeft.Yes
        dgvArchive.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvArchive.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvArchive.AllowUserToAddRows = False
        dgvArchive.AllowUserToDeleteRows = False
        ' The grid as a whole is editable, but the loop below makes every column read-only except
        ' the checkbox, so only selection can change. EditOnEnter lets a single click toggle the
        ' box.
        dgvArchive.ReadOnly = False
        dgvArchive.EditMode = DataGridViewEditMode.EditOnEnter
        dgvArchive.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvArchive.MultiSelect = False

        For Each col As DataGridViewColumn In dgvArchive.Columns
            col.ReadOnly = True
        Next
        dgvArchive.Columns("SelectTeacher").ReadOnly = False

        pnlPage.Controls.Add(dgvArchive)
        dgvArchive.BringToFront()

        Dim btnWidth As Integer = 105
        Dim btnHeight As Integer = 40
        Dim btnGap As Integer = 5
        ' Buttons sit 80 px above the panel's bottom. Restore is flush right with a 35 px margin,
        ' and Back sits to its left with a 5 px gap. With a 1000 px wide panel, Restore.Left =
        ' 1000 - 105 - 35 = 860 and Back.Left = 860 - 105 - 5 = 750.
        Dim btnTop As Integer = pnlPage.Height - 80

        Dim btnRestore As New Button()
        btnRestore.Name = "btnRestoreDeletedTeachers"
        btnRestore.Text = "استرجاع"
        btnRestore.Width = btnWidth
        btnRestore.Height = btnHeight
        btnRestore.Left = pnlPage.Width - btnWidth - 35
        btnRestore.Top = btnTop
        btnRestore.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        StyleActionButton(btnRestore, Color.FromArgb(0, 150, 90))
        AddHandler btnRestore.Click, Sub(s, ev)
                                         RestoreSelectedDeletedTeachers(dgvArchive)
                                         ' Rebuilding the whole page reloads both the list and the
                                         ' count after a restore and clears all checkboxes.
                                         ShowDeletedTeachersArchive()
                                     End Sub
        pnlPage.Controls.Add(btnRestore)

        Dim btnBack As New Button()
        btnBack.Name = "btnBackFromDeletedTeachers"
        btnBack.Text = "رجوع"
        btnBack.Width = btnWidth
        btnBack.Height = btnHeight
        btnBack.Left = btnRestore.Left - btnWidth - btnGap
        btnBack.Top = btnTop
        btnBack.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        StyleActionButton(btnBack, Color.FromArgb(120, 120, 120))
        AddHandler btnBack.Click, Sub(s, ev)
                                      ShowTeachers()
                                  End Sub
        pnlPage.Controls.Add(btnBack)

        btnRestore.BringToFront()
        btnBack.BringToFront()
    End Sub

    ''' <summary>
    ''' Returns the inactive teachers, IsActive = 0, ordered by name, with null text fields replaced
    ''' by empty strings so the grid shows blanks. Rows whose IsActive is NULL never appear here. On
    ''' a failure it shows the error and still returns the table, which may be empty.
    ''' </summary>
    Private Function GetDeletedTeachersTable() As DataTable
        Dim dt As New DataTable()
        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()
                Dim sql As String = "SELECT TeacherID, ISNULL(NationalID, '') AS NationalID, ISNULL(FullName, '') AS FullName, ISNULL(PhoneNumber, '') AS PhoneNumber, ISNULL(Specialization, '') AS Specialization FROM Teachers WHERE IsActive = 0 ORDER BY FullName"
                Using cmd As New SqlCommand(sql, con)
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            AppMsg.Error("حدث خطأ أثناء تحميل أرشيف المعلمين:" & vbCrLf & ex.Message)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns 0 silently on any failure, so a connection problem looks the same as an empty
    ''' archive.
    ''' </summary>
    Private Function GetDeletedTeachersCount() As Integer
        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()
                Dim sql As String = "SELECT COUNT(*) FROM Teachers WHERE IsActive = 0"
                Using cmd As New SqlCommand(sql, con)
                    Return Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Applies archive headers, a fixed display order (checkbox 0, ID card number 1, name 2, phone
    ''' 3, specialization 4), fixed widths, and a filling name column. Any column the grid lacks is
    ''' skipped, so it also works on partly generated grids.
    ''' </summary>
    Private Sub FormatDeletedTeachersArchiveGrid(dgv As DataGridView)
        If dgv Is Nothing Then Return

        dgv.RightToLeft = RightToLeft.Yes
        dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgv.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        If dgv.Columns.Contains("SelectTeacher") Then
            dgv.Columns("SelectTeacher").HeaderText = "تحديد"
            dgv.Columns("SelectTeacher").DisplayIndex = 0
            dgv.Columns("SelectTeacher").Width = 70
            dgv.Columns("SelectTeacher").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        If dgv.Columns.Contains("TeacherID") Then
            dgv.Columns("TeacherID").Visible = False
        End If

        If dgv.Columns.Contains("NationalID") Then
            dgv.Columns("NationalID").HeaderText = "رقم الهوية"
            dgv.Columns("NationalID").DisplayIndex = 1
            dgv.Columns("NationalID").Width = 140
            dgv.Columns("NationalID").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        If dgv.Columns.Contains("FullName") Then
            dgv.Columns("FullName").HeaderText = "اسم المعلم"
            dgv.Columns("FullName").DisplayIndex = 2
            dgv.Columns("FullName").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        End If

        If dgv.Columns.Contains("PhoneNumber") Then
            dgv.Columns("PhoneNumber").HeaderText = "رقم الجوال"
            dgv.Columns("PhoneNumber").DisplayIndex = 3
            dgv.Columns("PhoneNumber").Width = 150
            dgv.Columns("PhoneNumber").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        If dgv.Columns.Contains("Specialization") Then
            dgv.Columns("Specialization").HeaderText = "التخصص"
            dgv.Columns("Specialization").DisplayIndex = 4
            dgv.Columns("Specialization").Width = 180
            dgv.Columns("Specialization").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If
    End Sub

    ''' <summary>
    ''' Restores each checked row through its own RestoreTeacher call and counts only the successes.
    ''' There is no shared transaction, so an exception partway through leaves earlier rows
    ''' restored. The zero-count warning covers both "nothing checked" and "every restore failed".
    ''' </summary>
    Private Sub RestoreSelectedDeletedTeachers(dgv As DataGridView)
        Try
            If dgv Is Nothing Then Return
            If Not dgv.Columns.Contains("SelectTeacher") Then
                AppMsg.Warning("عمود التحديد غير موجود")
                Return
            End If

            Dim restoredCount As Integer = 0
            For Each row As DataGridViewRow In dgv.Rows
                If row.IsNewRow Then Continue For
                Dim isSel As Boolean = False
                If row.Cells("SelectTeacher").Value IsNot Nothing AndAlso
                   row.Cells("SelectTeacher").Value IsNot DBNull.Value Then
                    Boolean.TryParse(row.Cells("SelectTeacher").Value.ToString(), isSel)
                End If
                If isSel Then
                    Dim teacherID As Integer = Convert.ToInt32(row.Cells("TeacherID").Value)
                    If RestoreTeacher(teacherID) Then
                        restoredCount += 1
                    End If
                End If
            Next

            If restoredCount = 0 Then
                AppMsg.Warning("فضلاً اختر معلماً واحداً على الأقل للاسترجاع")
                Return
            End If

            AppMsg.Success("تم استرجاع عدد " & restoredCount.ToString() & " معلم")
        Catch ex As Exception
            AppMsg.Error("حدث خطأ أثناء استرجاع المعلمين:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sets IsActive back to 1 and stamps UpdatedAt with the server's GETDATE(), using a
    ''' parameterized id. Returns True only when a row was actually updated, so an id that no longer
    ''' exists gives False with no message. A database error shows a message and gives False.
    ''' </summary>
    Private Function RestoreTeacher(teacherID As Integer) As Boolean
        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()
                Dim sql As String = "UPDATE Teachers SET IsActive = 1, UpdatedAt = GETDATE() WHERE TeacherID = @TeacherID"
                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@TeacherID", teacherID)
                    Return cmd.ExecuteNonQuery() > 0
                End Using
            End Using
        Catch ex As Exception
            AppMsg.Error("حدث خطأ أثناء استرجاع المعلم:" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    Private Sub btnTeachersArchive_Click(sender As Object, e As EventArgs)
        ShowDeletedTeachersArchive()
    End Sub

    ''' <summary>
    ''' Unlike the archive queries, ISNULL(IsActive, 1) counts rows with a NULL IsActive as active.
    ''' Returns 0 on any failure.
    ''' </summary>
    Private Function GetActiveTeachersCount() As Integer
        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()
                Dim sql As String = "SELECT COUNT(*) FROM Teachers WHERE ISNULL(IsActive, 1) = 1"
                Using cmd As New SqlCommand(sql, con)
                    Return Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The teachers page is rebuilt only when the editor closes with OK; cancelling leaves the grid
    ''' as it was.
    ''' </summary>
    Private Sub btnAddTeacher_Click(sender As Object, e As EventArgs)
        Using frm As New FrmTeacherEditor()
            If frm.ShowDialog(Me) = DialogResult.OK Then
                ShowTeachers()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Editing works on the grid's current row, not on the checkboxes. Each optional column is
    ''' copied into a string, with DBNull becoming "", and passed to the editor before the dialog
    ''' opens.
    ''' </summary>
    Private Sub btnEditTeacher_Click(sender As Object, e As EventArgs)
        If dgvTeachersMain Is Nothing Then
            AppMsg.Warning("جدول المعلمين غير جاهز")
            Return
        End If

        If dgvTeachersMain.CurrentRow Is Nothing Then
            AppMsg.Warning("فضلاً اختر المعلم المراد تعديله")
            Return
        End If

        ' The placeholder new row has no TeacherID, so the handler returns without a message.
        If dgvTeachersMain.CurrentRow.IsNewRow Then Return

        Try
            Dim teacherID As Integer = Convert.ToInt32(dgvTeachersMain.CurrentRow.Cells("TeacherID").Value)
            Dim nationalID As String = ""
            Dim fullName As String = ""
            Dim phoneNumber As String = ""
            Dim specialization As String = ""

            If dgvTeachersMain.Columns.Contains("NationalID") AndAlso Not IsDBNull(dgvTeachersMain.CurrentRow.Cells("NationalID").Value) Then
                nationalID = dgvTeachersMain.CurrentRow.Cells("NationalID").Value.ToString()
            End If

            If dgvTeachersMain.Columns.Contains("FullName") AndAlso Not IsDBNull(dgvTeachersMain.CurrentRow.Cells("FullName").Value) Then
                fullName = dgvTeachersMain.CurrentRow.Cells("FullName").Value.ToString()
            End If

            If dgvTeachersMain.Columns.Contains("PhoneNumber") AndAlso Not IsDBNull(dgvTeachersMain.CurrentRow.Cells("PhoneNumber").Value) Then
                phoneNumber = dgvTeachersMain.CurrentRow.Cells("PhoneNumber").Value.ToString()
            End If

            If dgvTeachersMain.Columns.Contains("Specialization") AndAlso Not IsDBNull(dgvTeachersMain.CurrentRow.Cells("Specialization").Value) Then
                specialization = dgvTeachersMain.CurrentRow.Cells("Specialization").Value.ToString()
            End If

            Using frm As New FrmTeacherEditor()
                frm.LoadTeacherForEdit(teacherID, nationalID, fullName, phoneNumber, specialization)
                If frm.ShowDialog(Me) = DialogResult.OK Then
                    ShowTeachers()
                End If
            End Using
        Catch ex As Exception
            AppMsg.Error("حدث خطأ أثناء فتح تعديل المعلم:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Works in two passes. The first counts checked rows so it can warn when there are none, or
    ''' ask once for confirmation. The second calls DeleteTeacher for each checked row and counts
    ''' only the calls that return True. The success message therefore reports deletions done, which
    ''' can be fewer than the rows selected.
    ''' </summary>
    Private Sub btnDeleteTeacher_Click(sender As Object, e As EventArgs)
        If dgvTeachersMain Is Nothing Then
            AppMsg.Warning("جدول المعلمين غير جاهز")
            Return
        End If

        Dim selectedCount As Integer = 0
        Dim deletedCount As Integer
        For Each row As DataGridViewRow In dgvTeachersMain.Rows
            If Not row.IsNewRow AndAlso dgvTeachersMain.Columns.Contains("SelectTeacher") Then
                Dim isSel As Boolean = False
                If row.Cells("SelectTeacher").Value IsNot Nothing AndAlso
                   row.Cells("SelectTeacher").Value IsNot DBNull.Value Then
                    Boolean.TryParse(row.Cells("SelectTeacher").Value.ToString(), isSel)
                End If
                If isSel Then
                    selectedCount += 1
                End If
            End If
        Next

        If selectedCount = 0 Then
            AppMsg.Warning("فضلاً اختر معلماً واحداً على الأقل للحذف")
            Return
        End If

        ' Any result other than DialogResult.No goes on to delete.
        If AppMsg.Confirm("هل تريد حذف المعلمين المحددين؟") = DialogResult.No Then Return

        deletedCount = 0
        For Each row As DataGridViewRow In dgvTeachersMain.Rows
            If row.IsNewRow Then Continue For
            Dim isSel As Boolean = False
            If row.Cells("SelectTeacher").Value IsNot Nothing AndAlso
               row.Cells("SelectTeacher").Value IsNot DBNull.Value Then
                Boolean.TryParse(row.Cells("SelectTeacher").Value.ToString(), isSel)
            End If
            If isSel Then
                Dim teacherID As Integer = Convert.ToInt32(row.Cells("TeacherID").Value)
                If DeleteTeacher(teacherID) Then
                    deletedCount += 1
                End If
            End If
        Next

        AppMsg.Success("تم حذف عدد " & deletedCount.ToString() & " معلم بنجاح")
        ' Rebuilding the page reloads the list and resets all checkboxes.
        ShowTeachers()
    End Sub

    ' ========================================================================
    ' تحديد الكل → تحديث شامل الجدول + العمود
    ' ========================================================================
    Private Sub btnSelectAllTeachers_Click(sender As Object, e As EventArgs)
        Try
            If dgvTeachersMain Is Nothing Then Return
            If Not dgvTeachersMain.Columns.Contains("SelectTeacher") Then
                AppMsg.Warning("عمود التحديد غير موجود")
                Return
            End If

            ' إنهاء أي جلسة تعديل قبل المسح، وإلا يتجاهل Refresh بعض التغييرات
            dgvTeachersMain.EndEdit()
            ' CommitEdit pushes the checkbox value still pending in the editor into the cell, so
            ' the scan below sees the click the user just made.
            dgvTeachersMain.CommitEdit(DataGridViewDataErrorContexts.Commit)

            ' تحديد القيمة المطلوبة: إذا كان الكل محدداً نلغي وإلا نحدد الكل
            Dim allSelected As Boolean = True
            ' Toggle rule: if every data row is already checked, newValue becomes False and all
            ' rows are cleared; otherwise all rows are checked. In an empty grid allSelected stays
            ' True, newValue is False, and the header shows the empty box.
            For Each r As DataGridViewRow In dgvTeachersMain.Rows
                If r.IsNewRow Then Continue For
                Dim isSel As Boolean = False
                If r.Cells("SelectTeacher").Value IsNot Nothing AndAlso
                   r.Cells("SelectTeacher").Value IsNot DBNull.Value Then
                    Boolean.TryParse(r.Cells("SelectTeacher").Value.ToString(), isSel)
                End If
                If Not isSel Then
                    allSelected = False
                    Exit For
                End If
            Next

            Dim newValue As Boolean = Not allSelected

            ' تغيير القيمة بشكل حقيقي داخل الخلايا (وليس فقط header او DataSource)
            For Each row As DataGridViewRow In dgvTeachersMain.Rows
                If row.IsNewRow Then Continue For
                ' Writes a real Boolean into each cell, matching what the shared parse test reads
                ' back as selected.
                row.Cells("SelectTeacher").Value = newValue
            Next

            ' إنهاء التعديل ثانية بعد التغيير الفعلي
            dgvTeachersMain.EndEdit()

            ' تحديث شكل العمود
            dgvTeachersMain.Columns("SelectTeacher").HeaderText = If(newValue, "☑", "☐")

            dgvTeachersMain.Refresh()
            dgvTeachersMain.ClearSelection()
            ' Clearing the current cell moves focus off any checkbox, so no open edit can later
            ' overwrite the values just written.
            dgvTeachersMain.CurrentCell = Nothing

        Catch ex As Exception
            AppMsg.Error("حدث خطأ أثناء تحديد المعلمين:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebinds the existing grid in place, or builds the whole page if the grid does not exist yet.
    ''' Rebinding recreates the rows, so checkbox selections are reset.
    ''' </summary>
    Private Sub btnRefreshTeachers_Click(sender As Object, e As EventArgs)
        Try
            If dgvTeachersMain Is Nothing Then
                ShowTeachers()
                Return
            End If

            ' Layout is suspended during the rebind. The Catch block also resumes it, so a failure
            ' does not leave the grid frozen.
            dgvTeachersMain.SuspendLayout()
            dgvTeachersMain.DataSource = Nothing
            dgvTeachersMain.DataSource = GetTeachersTable()
            FormatTeachersGridColumns(dgvTeachersMain)
            LockTeachersGridEditing(dgvTeachersMain)
            dgvTeachersMain.ClearSelection()
            dgvTeachersMain.CurrentCell = Nothing

            ' The count label is found by name anywhere under pnlMainContent; if it is not there,
            ' the count is left unchanged without error.
            If pnlMainContent.Controls.Find("lblTeachersCount", True).Length > 0 Then
                CType(pnlMainContent.Controls.Find("lblTeachersCount", True)(0), Label).Text = "عدد المعلمين: " & GetActiveTeachersCount().ToString()
            End If

            dgvTeachersMain.ResumeLayout()
        Catch ex As Exception
            If dgvTeachersMain IsNot Nothing Then
                dgvTeachersMain.ResumeLayout()
            End If
            AppMsg.Error("حدث خطأ أثناء تحديث بيانات المعلمين:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same header, width and fill settings as the archive formatter, but only the checkbox is
    ''' moved to display position 0; the data columns keep the order in which they were bound.
    ''' </summary>
    Private Sub FormatTeachersGridColumns(dgv As DataGridView)
        If dgv Is Nothing Then Return

        dgv.RightToLeft = RightToLeft.Yes
        dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgv.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        If dgv.Columns.Contains("SelectTeacher") Then
            dgv.Columns("SelectTeacher").HeaderText = "تحديد"
            dgv.Columns("SelectTeacher").DisplayIndex = 0
            dgv.Columns("SelectTeacher").Width = 70
            dgv.Columns("SelectTeacher").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        If dgv.Columns.Contains("TeacherID") Then
            dgv.Columns("TeacherID").Visible = False
        End If

        If dgv.Columns.Contains("NationalID") Then
            dgv.Columns("NationalID").HeaderText = "رقم الهوية"
            dgv.Columns("NationalID").Width = 140
            dgv.Columns("NationalID").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        If dgv.Columns.Contains("FullName") Then
            dgv.Columns("FullName").HeaderText = "اسم المعلم"
            dgv.Columns("FullName").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        End If

        If dgv.Columns.Contains("PhoneNumber") Then
            dgv.Columns("PhoneNumber").HeaderText = "رقم الجوال"
            dgv.Columns("PhoneNumber").Width = 150
            dgv.Columns("PhoneNumber").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        If dgv.Columns.Contains("Specialization") Then
            dgv.Columns("Specialization").HeaderText = "التخصص"
            dgv.Columns("Specialization").Width = 180
            dgv.Columns("Specialization").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If
    End Sub

End Class
