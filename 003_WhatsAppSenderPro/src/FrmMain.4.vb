' Validates the absence and lateness rows the user has ticked in the Noor upload grid, and records
' them as a queued upload batch in SQL Server. PrepareNoorUploadBatch collects the ticked rows
' that are not yet saved and checks each one for a missing student number, name, grade or class,
' and for a student number repeated within the selection. If any check fails, it marks those rows,
' shows the problems in a modal dialog from ShowNoorDataReview and stops. Otherwise, in one
' transaction, it supersedes any pending batch for the same date and inserts the new batch with
' its items. It then writes the queue file, reloads the grid and opens Noor in Chrome.
' GetNoorStudentNumberKey supplies the normalized key that the duplicate check compares.
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Runs only when the reviewed checkbox is ticked. The dgvNoorUpload grid must have the
    ''' Selected, NationalID, StudentName, GradeName, ClassName, AttendanceID, ContactID,
    ''' AttendanceStatus, NoorStatus, UploadState and ResultMessage columns, or the cell lookups
    ''' throw.
    ''' </summary>
    Private Sub PrepareNoorUploadBatch()
        If dgvNoorUpload Is Nothing OrElse chkNoorReviewed Is Nothing OrElse Not chkNoorReviewed.Checked Then Return
        ' Commits any pending cell edit, so a checkbox the user just clicked is already in
        ' Cell.Value when the Selected column is read below.
        dgvNoorUpload.EndEdit()

        Dim selectedRows As New List(Of DataGridViewRow)()
        For Each row As DataGridViewRow In dgvNoorUpload.Rows
            Dim selected As Boolean = False
            ' The Selected value is parsed from its text, so only values whose text is "True" or
            ' "False" (any case) count. An empty or unparsable cell leaves selected as False.
            If row.Cells("Selected").Value IsNot Nothing Then Boolean.TryParse(row.Cells("Selected").Value.ToString(), selected)
            ' Convert.ToString turns a Nothing tag into an empty string, so untagged rows qualify.
            ' Rows tagged "Saved" in any letter case are skipped even when they are ticked.
            Dim rowState As String = Convert.ToString(row.Tag)
            If selected AndAlso Not rowState.Equals("Saved", StringComparison.OrdinalIgnoreCase) Then selectedRows.Add(row)
        Next

        ' Nothing is written to the database when the selection is empty; the user only gets an
        ' informational message.
        If selectedRows.Count = 0 Then
            MessageBox.Show("حدد حالة غياب أو تأخر واحدة على الأقل لم يسبق تأكيد حفظها.", "الرفع إلى نور", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' نور لا يتحقق من مطابقة الطالب إلا بعد الضغط على إضافة؛ لذلك نعرض المشكلات ولا نفتح الصفحة أو ننشئ الدفعة إذا كان لدينا ما يمكن معالجته داخل البرنامج.
        Dim dataReview As New DataTable()
        ' Each row of this table is one problem for one student, so a student with three problems
        ' contributes three rows. The column names must match the DataPropertyName values bound in
        ' ShowNoorDataReview.
        dataReview.Columns.Add("StudentName", GetType(String))
        dataReview.Columns.Add("FieldName", GetType(String))
        dataReview.Columns.Add("Reason", GetType(String))
        dataReview.Columns.Add("CurrentValue", GetType(String))

        ' Counts selected rows per normalized student number in a first pass, so the second pass
        ' can flag every member of a duplicate group, not just the later ones. Empty keys are left
        ' out, so blank IDs are never reported as duplicates of each other.
        Dim studentNumberCounts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        For Each selectedRow As DataGridViewRow In selectedRows
            ' Because the key maps Arabic-Indic digits to ASCII and uppercases letters, "١٢٣" and
            ' "123" count as the same student here.
            Dim noorStudentNumber As String = GetNoorStudentNumberKey(Convert.ToString(selectedRow.Cells("NationalID").Value))
            If noorStudentNumber <> "" Then
                If Not studentNumberCounts.ContainsKey(noorStudentNumber) Then studentNumberCounts.Add(noorStudentNumber, 0)
                studentNumberCounts(noorStudentNumber) += 1
            End If
        Next

        ' Rows with at least one problem collect here; their count is the student figure shown in
        ' the review dialog.
        Dim problemRows As New List(Of DataGridViewRow)()
        For Each selectedRow As DataGridViewRow In selectedRows
            Dim studentName As String = Convert.ToString(selectedRow.Cells("StudentName").Value).Trim()
            Dim nationalId As String = Convert.ToString(selectedRow.Cells("NationalID").Value).Trim()
            Dim problems As New List(Of String)()
            ' Fallback label used in the review table when the name cell is blank.
            Dim displayStudent As String = If(studentName = "", "طالب دون اسم مسجل", studentName)

            Dim studentNumberProblem As String = ""
            ' The student number is required. A blank or whitespace-only NationalID produces a
            ' problem, and the current value is shown as not registered.
            If nationalId = "" Then
                studentNumberProblem = "رقم الطالب المسجل في نور غير موجود. أدخل رقم الهوية أو الجواز أو الرقم الذي اعتمده نور من شاشة الطلاب."
            End If
            If studentNumberProblem <> "" Then
                dataReview.Rows.Add(displayStudent, "رقم الطالب", studentNumberProblem,
                                    If(nationalId = "", "غير مسجل", nationalId))
                problems.Add(studentNumberProblem)
            End If

            ' nationalId is non-empty here, so its key was counted in the first pass and the
            ' dictionary lookup cannot miss. Example: if two ticked rows both hold "١٢٣", the
            ' count is 2 and each of the two rows gets this duplicate note.
            If nationalId <> "" AndAlso studentNumberCounts(GetNoorStudentNumberKey(nationalId)) > 1 Then
                Dim duplicateProblem As String = "نفس رقم الطالب في نور مكرر في " & studentNumberCounts(GetNoorStudentNumberKey(nationalId)).ToString() & " سجلات محددة. راجع السجلات وحدد السجل الصحيح فقط."
                dataReview.Rows.Add(displayStudent, "تكرار رقم الطالب", duplicateProblem, nationalId)
                problems.Add(duplicateProblem)
            End If

            If studentName = "" Then
                Dim studentNameProblem As String = "اسم الطالب غير مسجل. أكمل اسمه من شاشة الطلاب."
                dataReview.Rows.Add(displayStudent, "اسم الطالب", studentNameProblem, "غير مسجل")
                problems.Add(studentNameProblem)
            End If

            ' Grade and class are checked on the raw cell text with IsNullOrWhiteSpace, so
            ' Nothing, DBNull and blank strings all count as missing.
            If String.IsNullOrWhiteSpace(Convert.ToString(selectedRow.Cells("GradeName").Value)) Then
                Dim gradeProblem As String = "الصف غير مسجل للطالب. اختر الصف الصحيح من شاشة الطلاب."
                dataReview.Rows.Add(displayStudent, "الصف", gradeProblem, "غير مسجل")
                problems.Add(gradeProblem)
            End If

            If String.IsNullOrWhiteSpace(Convert.ToString(selectedRow.Cells("ClassName").Value)) Then
                Dim classProblem As String = "الفصل غير مسجل للطالب. اختر الفصل الصحيح من شاشة الطلاب."
                dataReview.Rows.Add(displayStudent, "الفصل", classProblem, "غير مسجل")
                problems.Add(classProblem)
            End If

            ' A problem row is tagged "NeedsReview". That is not "Saved", so it stays eligible the
            ' next time the method runs. Its result cell holds every problem joined with " | ".
            If problems.Count > 0 Then
                problemRows.Add(selectedRow)
                selectedRow.Tag = "NeedsReview"
                selectedRow.Cells("UploadState").Value = "يحتاج تصحيح"
                selectedRow.Cells("ResultMessage").Value = String.Join(" | ", problems.ToArray())
            End If
        Next

        ' Any problem stops the whole batch; no rows are saved, including rows that passed every
        ' check.
        If dataReview.Rows.Count > 0 Then
            ShowNoorDataReview(dataReview, problemRows.Count)
            ' Resets the grade and class filters to their first entry after the dialog closes. The
            ' reset may refire filter handlers and change which rows are visible.
            If cboNoorGrade IsNot Nothing AndAlso cboNoorGrade.Items.Count > 0 Then cboNoorGrade.SelectedIndex = 0
            If cboNoorClass IsNot Nothing AndAlso cboNoorClass.Items.Count > 0 Then cboNoorClass.SelectedIndex = 0
            ' The scroll only runs when the first problem row is still visible, because
            ' CurrentCell and FirstDisplayedScrollingRowIndex need a displayed row.
            If problemRows.Count > 0 AndAlso problemRows(0).Visible Then
                dgvNoorUpload.CurrentCell = problemRows(0).Cells("StudentName")
                dgvNoorUpload.FirstDisplayedScrollingRowIndex = problemRows(0).Index
            End If
            lblNoorStatus.Text = "لم يبدأ الرفع؛ صحح الملاحظات الموضحة ثم اضغط تحديث البيانات."
            lblNoorStatus.ForeColor = Color.FromArgb(153, 102, 24)
            Return
        End If

        ' The batch ID is created before the Try, so the outer Catch can pass the same ID to
        ' MarkNoorBatchAsError.
        Dim batchId As Guid = Guid.NewGuid()
        ' Only the date part of the picker is used, so a batch compares equal with others of the
        ' same day in the supersede query.
        Dim uploadDate As Date = dtpNoorUploadDate.Value.Date

        Try
            ' The supersede, the batch insert and every item insert share one transaction. Either
            ' the new batch replaces the old pending ones completely, or nothing changes.
            Using cn As New SqlConnection(ConnectionString)
                cn.Open()
                Using tx As SqlTransaction = cn.BeginTransaction()
                    Try
                        ' Any Queued or Prepared batch for the same attendance date becomes
                        ' Superseded, so at most one pending batch per date remains after commit.
                        ' Batches in other states are not touched.
                        Dim q As String =
                    "UPDATE dbo.NoorUploadBatches SET BatchState = N'Superseded', UpdatedAt = GETDATE() " &
                    "WHERE AttendanceDate = @AttendanceDate AND BatchState IN (N'Queued', N'Prepared')"
                        Using cmd As New SqlCommand(q, cn, tx)
                            cmd.Parameters.Add("@AttendanceDate", SqlDbType.Date).Value = uploadDate
                            cmd.ExecuteNonQuery()
                        End Using

                        Dim insertBatch As String =
                    "INSERT INTO dbo.NoorUploadBatches (BatchID, AttendanceDate, BatchState, TotalItems) " &
                    "VALUES (@BatchID, @AttendanceDate, N'Queued', @TotalItems)"
                        Using cmd As New SqlCommand(insertBatch, cn, tx)
                            cmd.Parameters.Add("@BatchID", SqlDbType.UniqueIdentifier).Value = batchId
                            cmd.Parameters.Add("@AttendanceDate", SqlDbType.Date).Value = uploadDate
                            ' TotalItems equals the number of ticked rows, which is also the
                            ' number of item rows inserted below.
                            cmd.Parameters.Add("@TotalItems", SqlDbType.Int).Value = selectedRows.Count
                            cmd.ExecuteNonQuery()
                        End Using

                        ' Every item starts as Queued with a fixed preparation message, whatever
                        ' its on-screen state was.
                        Dim insertItem As String =
                    "INSERT INTO dbo.NoorUploadItems (BatchID, AttendanceID, ContactID, NationalID, StudentName, GradeName, ClassName, AttendanceStatus, NoorStatus, UploadState, ResultMessage) " &
                    "VALUES (@BatchID, @AttendanceID, @ContactID, @NationalID, @StudentName, @GradeName, @ClassName, @AttendanceStatus, @NoorStatus, N'Queued', N'تم تجهيز الحالة للإضافة')"
                        For Each selectedRow As DataGridViewRow In selectedRows
                            Using cmd As New SqlCommand(insertItem, cn, tx)
                                cmd.Parameters.Add("@BatchID", SqlDbType.UniqueIdentifier).Value = batchId
                                ' Convert.ToInt32 yields 0 for a Nothing cell and throws for
                                ' DBNull or non-numeric text. A throw here rolls back the whole
                                ' transaction.
                                cmd.Parameters.Add("@AttendanceID", SqlDbType.Int).Value = Convert.ToInt32(selectedRow.Cells("AttendanceID").Value)
                                cmd.Parameters.Add("@ContactID", SqlDbType.Int).Value = Convert.ToInt32(selectedRow.Cells("ContactID").Value)
                                ' NationalID is stored as the text in the cell, not the normalized
                                ' key used for the duplicate check.
                                cmd.Parameters.Add("@NationalID", SqlDbType.NVarChar, -1).Value = Convert.ToString(selectedRow.Cells("NationalID").Value)
                                cmd.Parameters.Add("@StudentName", SqlDbType.NVarChar, 250).Value = Convert.ToString(selectedRow.Cells("StudentName").Value)
                                cmd.Parameters.Add("@GradeName", SqlDbType.NVarChar, 100).Value = Convert.ToString(selectedRow.Cells("GradeName").Value)
                                cmd.Parameters.Add("@ClassName", SqlDbType.NVarChar, 100).Value = Convert.ToString(selectedRow.Cells("ClassName").Value)
                                cmd.Parameters.Add("@AttendanceStatus", SqlDbType.NVarChar, 30).Value = Convert.ToString(selectedRow.Cells("AttendanceStatus").Value)
                                cmd.Parameters.Add("@NoorStatus", SqlDbType.NVarChar, 60).Value = Convert.ToString(selectedRow.Cells("NoorStatus").Value)
                                cmd.ExecuteNonQuery()
                            End Using
                        Next

                        tx.Commit()
                    Catch
                        ' A Rollback failure is swallowed, so the original exception is the one
                        ' rethrown to the outer handler.
                        Try : tx.Rollback() : Catch : End Try
                        Throw
                    End Try
                End Using
            End Using
            ' The queue file is written after the commit and outside the transaction, so a failure
            ' here leaves the batch rows in the database.
            WriteNoorQueueFile(batchId, uploadDate, selectedRows)

            ' The batch becomes current only after both the database write and the file write
            ' succeed.
            currentNoorBatchId = batchId
            If lblNoorStatus IsNot Nothing Then
                lblNoorStatus.Text = "تم تجهيز " & selectedRows.Count.ToString() & " حالة غياب وتأخر. تابع من لوحة DRAVOVO داخل نور؛ الصف والفصل يتزامنان هناك."
                lblNoorStatus.ForeColor = Color.FromArgb(0, 153, 102)
            End If
            ' Errors from reloading the grid or opening Chrome get their own handler. The batch
            ' stays prepared and the user sees a warning, not the error path below.
            Try
                LoadNoorUploadGrid()
                OpenNoorInChrome()
            Catch postEx As Exception
                MessageBox.Show("تم تجهيز دفعة نور، لكن تعذر تحديث القائمة أو فتح نور:" & Environment.NewLine & postEx.Message, "الرفع إلى نور", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        Catch ex As Exception
            ' This is reached for failures before the commit, when the transaction has rolled back
            ' and no batch row remains. It is also reached when the queue file step throws after
            ' the batch has been committed.
            MarkNoorBatchAsError(batchId, ex.Message)
            MessageBox.Show("تعذر تجهيز دفعة نور:" & Environment.NewLine & ex.Message, "الرفع إلى نور", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a comparison key from a student number. It maps Arabic-Indic digits (U+0660–U+0669)
    ''' and extended Arabic-Indic digits (U+06F0–U+06F9) to ASCII 0–9, keeps every other character,
    ''' and uppercases the result. For example, " ab٤۵ " becomes "AB45".
    ''' </summary>
    Private Function GetNoorStudentNumberKey(ByVal value As String) As String
        Dim cleaned As New StringBuilder()
        Dim text As String = Convert.ToString(value).Trim()
        For Each ch As Char In text
            Dim code As Integer = AscW(ch)
            ' Each digit is offset from the first code point of its range; for U+0663, AscW("0") +
            ' 3 gives "3".
            If code >= &H660 AndAlso code <= &H669 Then
                cleaned.Append(ChrW(AscW("0"c) + code - &H660))
            ElseIf code >= &H6F0 AndAlso code <= &H6F9 Then
                cleaned.Append(ChrW(AscW("0"c) + code - &H6F0))
            Else
                cleaned.Append(ch)
            End If
        Next
        ' ToUpperInvariant makes letters in passport-style numbers match whatever case was
        ' entered; the key is not culture-sensitive.
        Return cleaned.ToString().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Shows a modal list of the validation problems with the full text of the selected reason, a
    ''' copy button and a close button. The review table is bound as is; its rows are not changed.
    ''' The form is disposed when the Using block ends.
    ''' </summary>
    Private Sub ShowNoorDataReview(ByVal review As DataTable, ByVal studentCount As Integer)
        Using frm As New Form()
            frm.Text = "مراجعة بيانات الرفع إلى نور"
            frm.StartPosition = FormStartPosition.CenterParent
            frm.ClientSize = New Size(840, 470)
            frm.FormBorderStyle = FormBorderStyle.FixedDialog
            frm.MaximizeBox = False
            frm.MinimizeBox = False
            frm.ShowInTaskbar = False
            frm.RightToLeft = RightToLeft.Yes
            frm.RightToLeftLayout = True
            frm.Font = New Font("Cairo", 8.5F)
            frm.BackColor = Color.FromArgb(244, 248, 247)

            ' A five-row vertical layout: a fixed header (66), a summary strip (34), the grid area
            ' filling the rest (100%), instructions (64) and buttons (40).
            Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5,
                                                       .Padding = New Padding(14), .RightToLeft = RightToLeft.No}
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 66))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 64))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))

            Dim header As New Panel() With {.Dock = DockStyle.Fill, .BackColor = Color.White,
                                            .Padding = New Padding(14, 4, 14, 4), .Margin = New Padding(0, 0, 0, 8)}
            Dim title As New Label() With {.Dock = DockStyle.Top, .Height = 30,
                                           .Text = "تحتاج بعض بيانات الطلاب إلى تصحيح",
                                           .Font = New Font("Cairo", 11.0F, FontStyle.Bold),
                                           .ForeColor = Color.FromArgb(27, 70, 60),
                                           .RightToLeft = RightToLeft.No,
                                           .TextAlign = ContentAlignment.MiddleRight}
            Dim subtitle As New Label() With {.Dock = DockStyle.Fill,
                                              .Text = "الجدول يوضح السبب المحدد لكل طالب. لم يبدأ الرفع في هذه المحاولة.",
                                              .Font = New Font("Cairo", 8.0F),
                                              .ForeColor = Color.FromArgb(97, 118, 123),
                                              .RightToLeft = RightToLeft.No,
                                              .TextAlign = ContentAlignment.MiddleRight}
            ' The subtitle is added before the title. WinForms docks the last-added control first,
            ' so the Top-docked title takes the upper strip and the Fill subtitle takes what
            ' remains.
            header.Controls.Add(subtitle)
            header.Controls.Add(title)
            layout.Controls.Add(header, 0, 0)

            Dim summary As New Label() With {.Dock = DockStyle.Fill,
                                             .Text = "طلاب بحاجة إلى مراجعة: " & studentCount.ToString() &
                                                     "     |     الملاحظات: " & review.Rows.Count.ToString(),
                                             .BackColor = Color.FromArgb(255, 246, 226),
                                             .ForeColor = Color.FromArgb(133, 90, 22),
                                             .Font = New Font("Cairo", 8.5F, FontStyle.Bold),
                                             .Padding = New Padding(10, 0, 10, 0),
                                             .Margin = New Padding(0, 0, 0, 8),
                                             .RightToLeft = RightToLeft.No,
                                             .TextAlign = ContentAlignment.MiddleRight}
            layout.Controls.Add(summary, 0, 1)

            ' AutoGenerateColumns is off, so only the four columns defined below appear, each
            ' bound by DataPropertyName to the review table.
            Dim grid As New DataGridView() With {.Dock = DockStyle.Fill, .AutoGenerateColumns = False,
                                                 .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                                                 .AllowUserToResizeRows = False, .AllowUserToOrderColumns = False,
                                                 .RowHeadersVisible = False, .ReadOnly = True,
                                                 .MultiSelect = False,
                                                 .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                                 .RightToLeft = RightToLeft.Yes, .BackgroundColor = Color.White,
                                                 .BorderStyle = BorderStyle.None,
                                                 .EnableHeadersVisualStyles = False,
                                                 .ColumnHeadersHeight = 30, .Margin = New Padding(0)}
            grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            grid.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(19, 48, 76)
            grid.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
            grid.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
            grid.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            grid.DefaultCellStyle.Font = New Font("Cairo", 8.0F)
            grid.DefaultCellStyle.ForeColor = Color.FromArgb(37, 64, 69)
            grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(230, 242, 237)
            grid.DefaultCellStyle.SelectionForeColor = Color.FromArgb(25, 75, 59)
            grid.DefaultCellStyle.WrapMode = DataGridViewTriState.False
            grid.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            grid.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(249, 251, 250)
            grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            grid.RowTemplate.Height = 28
            grid.ShowCellToolTips = True

            Dim cStudent As New DataGridViewTextBoxColumn() With {.DataPropertyName = "StudentName", .HeaderText = "الطالب", .Width = 150}
            Dim cField As New DataGridViewTextBoxColumn() With {.DataPropertyName = "FieldName", .HeaderText = "البيان", .Width = 110}
            Dim cReason As New DataGridViewTextBoxColumn() With {.DataPropertyName = "Reason", .HeaderText = "المشكلة وما يلزم تصحيحه", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .MinimumWidth = 250}
            Dim cCurrent As New DataGridViewTextBoxColumn() With {.DataPropertyName = "CurrentValue", .HeaderText = "القيمة الحالية", .Width = 125}
            cCurrent.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            grid.Columns.AddRange(New DataGridViewColumn() {cStudent, cField, cReason, cCurrent})
            grid.DataSource = review

            ' Cell wrapping is off, so long reasons are cut off in the grid. This label below it
            ' shows the full reason of the selected row.
            Dim details As New Label() With {.Dock = DockStyle.Fill, .RightToLeft = RightToLeft.No,
                                             .TextAlign = ContentAlignment.MiddleRight,
                                             .Font = New Font("Cairo", 8.0F), .ForeColor = Color.FromArgb(95, 76, 36),
                                             .BackColor = Color.FromArgb(255, 248, 232), .Padding = New Padding(8, 3, 8, 3)}
            Dim gridHost As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .Margin = New Padding(0)}
            gridHost.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            gridHost.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            gridHost.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
            ' The handler casts DataBoundItem to DataRowView, which holds because the grid is
            ' bound directly to a DataTable.
            AddHandler grid.SelectionChanged, Sub()
                                                If grid.SelectedRows.Count > 0 Then details.Text = Convert.ToString(DirectCast(grid.SelectedRows(0).DataBoundItem, DataRowView)("Reason"))
                                            End Sub
            ' Fills the label from the first row at once, so it is not empty before the first
            ' SelectionChanged event.
            If review.Rows.Count > 0 Then details.Text = Convert.ToString(review.Rows(0)("Reason"))
            gridHost.Controls.Add(grid, 0, 0)
            gridHost.Controls.Add(details, 0, 1)
            layout.Controls.Add(gridHost, 0, 2)

            Dim instruction As New Label() With {.Dock = DockStyle.Fill, .RightToLeft = RightToLeft.No,
                                                 .Text = "للتصحيح: افتح إدارة البيانات ← الطلاب، وعدّل البيان المذكور، ثم ارجع إلى هذه الشاشة واضغط تحديث البيانات." & Environment.NewLine &
                                                 "إذا كان الطالب غير مقصود بهذه الدفعة، ألغِ تحديده قبل إعادة التجهيز.",
                                                 .Font = New Font("Cairo", 8.0F), .ForeColor = Color.FromArgb(77, 105, 106),
                                                 .Padding = New Padding(6, 9, 6, 0), .TextAlign = ContentAlignment.MiddleRight}
            layout.Controls.Add(instruction, 0, 3)

            Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .RightToLeft = RightToLeft.No,
                                                       .FlowDirection = FlowDirection.RightToLeft,
                                                       .WrapContents = False}
            ' Closes the dialog with DialogResult.OK. The caller ignores the result, so this
            ' button only dismisses the dialog.
            Dim btnOk As Button = CreateNoorActionButton("العودة لمراجعة القائمة",
                                                          Color.FromArgb(8, 126, 101), Color.White)
            SetNoorCompactButton(btnOk, 190, 32)
            btnOk.DialogResult = DialogResult.OK
            Dim btnCopy As Button = CreateNoorActionButton("نسخ الملاحظات",
                                                          Color.FromArgb(231, 239, 237), Color.FromArgb(28, 84, 68))
            SetNoorCompactButton(btnCopy, 135, 32)
            ' Copies one line per problem in the form "name - field: reason"; TrimEnd drops the
            ' final line break.
            AddHandler btnCopy.Click, Sub()
                                          Dim reportText As New StringBuilder()
                                          For Each review_row As DataRow In review.Rows
                                              reportText.AppendLine(Convert.ToString(review_row("StudentName")) & " - " & Convert.ToString(review_row("FieldName")) & ": " & Convert.ToString(review_row("Reason")))
                                          Next
                                          Clipboard.SetText(reportText.ToString().TrimEnd())
                                      End Sub
            buttons.Controls.Add(btnOk)
            buttons.Controls.Add(btnCopy)
            layout.Controls.Add(buttons, 0, 4)

            frm.Controls.Add(layout)
            ' The same button is both Accept and Cancel, so Enter and Esc both close the dialog.
            frm.AcceptButton = btnOk
            frm.CancelButton = btnOk
            ' The dialog is owned by the main form and blocks it. PrepareNoorUploadBatch resumes
            ' after the dialog closes.
            frm.ShowDialog(Me)
        End Using
    End Sub

End Class
