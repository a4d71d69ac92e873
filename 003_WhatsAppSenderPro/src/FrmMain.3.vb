' Part of the main form that prepares one day's student absence and lateness records for upload to
' Noor. EnsureNoorUploadTables creates or widens the upload tracking tables. LoadNoorUploadGrid
' fills dgvNoorUpload from attendance joined to contacts, and keeps each row's raw upload state in
' row.Tag. It then calls RefreshNoorViewFilters, which rebuilds the grade list, then the class
' list for that grade, then hides rows and recounts. noorUpdatingFilters is true only while those
' combo boxes are being repopulated.
Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Makes a counter label docked to fill its cell, with bold Cairo text centred on a pale
    ''' background, so every counter looks the same.
    ''' </summary>
    Private Function CreateNoorCounterLabel(textValue As String, colorValue As Color) As Label
        Return New Label() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(6, 2, 6, 2),
            .Text = textValue,
            .Font = New Font("Cairo", 8.5!, FontStyle.Bold),
            .ForeColor = colorValue,
            .BackColor = Color.FromArgb(247, 250, 253),
            .TextAlign = ContentAlignment.MiddleCenter
        }
    End Function

    ''' <summary>
    ''' The column is found later by its name (for example row.Cells("GradeName")), so the name must
    ''' match those lookups; cells are read-only because the grid only displays loaded data.
    ''' </summary>
    Private Sub AddNoorGridTextColumn(columnName As String, headerText As String, columnWidth As Integer)
        Dim column As New DataGridViewTextBoxColumn()
        column.Name = columnName
        column.HeaderText = headerText
        column.Width = columnWidth
        column.ReadOnly = True
        dgvNoorUpload.Columns.Add(column)
    End Sub

    ''' <summary>
    ''' A hidden column can still be read by name through row.Cells, so it can carry values the user
    ''' never sees.
    ''' </summary>
    Private Sub AddNoorHiddenColumn(columnName As String)
        Dim column As New DataGridViewTextBoxColumn()
        column.Name = columnName
        column.Visible = False
        dgvNoorUpload.Columns.Add(column)
    End Sub

    ''' <summary>
    ''' When both tables already exist, only the NationalID width is checked. Otherwise a secondary
    ''' device stops with an error, and the main device runs the creation script.
    ''' </summary>
    Private Sub EnsureNoorUploadTables()
        Using connection As New SqlClient.SqlConnection(ConnectionString)
            connection.Open()
            Using existsCommand As New SqlClient.SqlCommand(
                "SELECT CASE WHEN OBJECT_ID(N'dbo.NoorUploadBatches', N'U') IS NOT NULL AND OBJECT_ID(N'dbo.NoorUploadItems', N'U') IS NOT NULL THEN 1 ELSE 0 END", connection)
                ' The query returns 1 only when both tables exist. If just one exists, control
                ' falls through to the script, which creates only the missing one.
                If Convert.ToInt32(existsCommand.ExecuteScalar()) = 1 Then
                    Using lengthCommand As New SqlClient.SqlCommand("SELECT COL_LENGTH(N'dbo.NoorUploadItems', N'NationalID')", connection)
                        ' SQL Server's COL_LENGTH returns -1 for an NVARCHAR(MAX) column, so any
                        ' other length means the column is still fixed-width and must be widened.
                        If Convert.ToInt32(lengthCommand.ExecuteScalar()) <> -1 Then
                            ' Schema changes are made only from the main device; a secondary
                            ' device gets an error telling the user to open the screen on the main
                            ' device first.
                            If IsSecondaryDevice Then
                                Throw New InvalidOperationException("افتح شاشة الرفع إلى نور من الجهاز الرئيسي أولًا لتحديث مساحة حفظ أرقام الطلاب.")
                            End If

                            Using alterCommand As New SqlClient.SqlCommand("ALTER TABLE dbo.NoorUploadItems ALTER COLUMN NationalID NVARCHAR(MAX) NULL", connection)
                                alterCommand.ExecuteNonQuery()
                            End Using
                        End If
                    End Using

                    ' The tables already exist, so the creation script is skipped.
                    Return
                End If
            End Using

            If IsSecondaryDevice Then
                Throw New InvalidOperationException("جهز جداول الرفع إلى نور من الجهاز الرئيسي أولًا، ثم افتح الشاشة من الجهاز الفرعي.")
            End If

            ' Each CREATE is wrapped in an IF OBJECT_ID check, so rerunning the script leaves
            ' existing tables alone. Batches are created first because the items table's foreign
            ' key references it. The two indexes are built only together with the items table.
            Dim setupSql As String =
                "IF OBJECT_ID(N'dbo.NoorUploadBatches', N'U') IS NULL " &
                "BEGIN " &
                "CREATE TABLE dbo.NoorUploadBatches (BatchID UNIQUEIDENTIFIER NOT NULL PRIMARY KEY, AttendanceDate DATE NOT NULL, BatchState NVARCHAR(30) NOT NULL, TotalItems INT NOT NULL CONSTRAINT DF_NoorUploadBatches_Total DEFAULT(0), CreatedAt DATETIME NOT NULL CONSTRAINT DF_NoorUploadBatches_Created DEFAULT(GETDATE()), UpdatedAt DATETIME NULL, ConfirmedAt DATETIME NULL); " &
                "END; " &
                "IF OBJECT_ID(N'dbo.NoorUploadItems', N'U') IS NULL " &
                "BEGIN " &
                "CREATE TABLE dbo.NoorUploadItems (NoorUploadItemID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, BatchID UNIQUEIDENTIFIER NOT NULL, AttendanceID INT NOT NULL, ContactID INT NOT NULL, NationalID NVARCHAR(MAX) NULL, StudentName NVARCHAR(250) NOT NULL, GradeName NVARCHAR(100) NULL, ClassName NVARCHAR(100) NULL, AttendanceStatus NVARCHAR(30) NOT NULL, NoorStatus NVARCHAR(60) NOT NULL, UploadState NVARCHAR(30) NOT NULL, ResultMessage NVARCHAR(1000) NULL, CreatedAt DATETIME NOT NULL CONSTRAINT DF_NoorUploadItems_Created DEFAULT(GETDATE()), UpdatedAt DATETIME NULL, CONSTRAINT FK_NoorUploadItems_Batches FOREIGN KEY(BatchID) REFERENCES dbo.NoorUploadBatches(BatchID)); " &
                "CREATE INDEX IX_NoorUploadItems_Attendance ON dbo.NoorUploadItems(AttendanceID, UploadState); " &
                "CREATE INDEX IX_NoorUploadItems_Batch ON dbo.NoorUploadItems(BatchID); " &
                "END;"

            Using setupCommand As New SqlClient.SqlCommand(setupSql, connection)
                ' Allows 60 seconds for the script, twice the 30-second default.
                setupCommand.CommandTimeout = 60
                setupCommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds the whole grid for the picked date, or for today when no picker exists. It counts
    ''' ready and saved rows, then hands off to the filter refresh.
    ''' </summary>
    Private Sub LoadNoorUploadGrid()
        If dgvNoorUpload Is Nothing OrElse dgvNoorUpload.IsDisposed Then Return

        dgvNoorUpload.Rows.Clear()

        Dim selectedDate As Date = Date.Today

        If dtpNoorUploadDate IsNot Nothing Then
            selectedDate = dtpNoorUploadDate.Value.Date
        End If

        Dim readyCount As Integer = 0
        Dim savedCount As Integer = 0

        Using connection As New SqlClient.SqlConnection(ConnectionString)
            connection.Open()

            ' NoorStatus passes the exact excused-absence text through, folds the four lateness
            ' spellings into one, and maps everything else to unexcused absence. OUTER APPLY picks
            ' one upload item per attendance: a Saved item first, otherwise the newest by
            ' NoorUploadItemID. Only items whose recorded status matches the current attendance
            ' status count, so changing a student's status makes the row Ready again. For example,
            ' items Filled (7) and Saved (3) give Saved; items Error (9) and Filled (7) give
            ' Error. With no item, the state is Ready. A null IsActive counts as active.
            Dim sql As String =
                "SELECT A.AttendanceID, A.ContactID, " &
                "ISNULL(C.NationalID, N'') AS NationalID, " &
                "ISNULL(C.FullName, N'') AS StudentName, " &
                "ISNULL(C.GradeName, N'') AS GradeName, " &
                "ISNULL(C.ClassName, N'') AS ClassName, " &
                "ISNULL(A.AttendanceStatus, N'') AS AttendanceStatus, " &
                "CASE WHEN A.AttendanceStatus = N'غياب بعذر' THEN N'غياب بعذر' " &
                "WHEN A.AttendanceStatus IN (N'متأخر', N'متاخر', N'تأخر', N'تأخير') THEN N'متأخر' " &
                "ELSE N'غياب بدون عذر' END AS NoorStatus, " &
                "ISNULL(U.UploadState, N'Ready') AS UploadState, " &
                "ISNULL(U.ResultMessage, N'') AS ResultMessage " &
                "FROM dbo.StudentAttendance A " &
                "INNER JOIN dbo.WhatsAppContacts C ON C.ContactID = A.ContactID " &
                "OUTER APPLY (SELECT TOP 1 I.UploadState, I.ResultMessage FROM dbo.NoorUploadItems I " &
                "WHERE I.AttendanceID = A.AttendanceID AND I.AttendanceStatus = A.AttendanceStatus " &
                "ORDER BY CASE WHEN I.UploadState = N'Saved' THEN 0 ELSE 1 END, I.NoorUploadItemID DESC) U " &
                "WHERE A.AttendanceDate = @AttendanceDate " &
                "AND A.AttendanceStatus IN (N'غائب', N'غياب', N'غياب بدون عذر', N'غياب بعذر', N'متأخر', N'متاخر', N'تأخر', N'تأخير') " &
                "AND ISNULL(C.IsActive, 1) = 1 " &
                "ORDER BY C.GradeName, C.ClassName, C.FullName"

            Using command As New SqlClient.SqlCommand(sql, connection)
                ' A Date-typed parameter keeps the comparison to the calendar day.
                command.Parameters.Add("@AttendanceDate", SqlDbType.Date).Value = selectedDate

                Using reader As SqlClient.SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        Dim uploadState As String = Convert.ToString(reader("UploadState"))
                        Dim isSaved As Boolean = uploadState.Equals("Saved", StringComparison.OrdinalIgnoreCase)
                        Dim isSelected As Boolean = Not isSaved

                        If isSaved Then
                            savedCount += 1
                        Else
                            readyCount += 1
                        End If

                        ' Rows.Add fills cells by position, so these eleven values must follow the
                        ' grid's column order.
                        dgvNoorUpload.Rows.Add(
                            isSelected,
                            Convert.ToString(reader("NationalID")),
                            Convert.ToString(reader("StudentName")),
                            Convert.ToString(reader("GradeName")),
                            Convert.ToString(reader("ClassName")),
                            Convert.ToString(reader("AttendanceStatus")),
                            Convert.ToString(reader("NoorStatus")),
                            GetNoorUploadStateText(uploadState),
                            Convert.ToString(reader("ResultMessage")),
                            Convert.ToInt32(reader("AttendanceID")),
                            Convert.ToInt32(reader("ContactID"))
                        )

                        ' The row just added is the last one. Its Tag keeps the raw state code
                        ' because the displayed cell holds translated text, and later comparisons
                        ' against "Saved" read the Tag.
                        Dim row As DataGridViewRow = dgvNoorUpload.Rows(dgvNoorUpload.Rows.Count - 1)
                        row.Tag = uploadState
                        row.Cells("Selected").ReadOnly = isSaved
                    End While
                End Using
            End Using
        End Using

        ' These totals cover all rows. When the grade combo exists, ApplyNoorViewFilter replaces
        ' them with counts of visible rows only.
        If lblNoorReadyCount IsNot Nothing Then
            lblNoorReadyCount.Text = "جاهز للرفع: " & readyCount.ToString()
        End If

        If lblNoorSavedCount IsNot Nothing Then
            lblNoorSavedCount.Text = "حُفظ بتأكيد المستخدم: " & savedCount.ToString()
        End If

        If lblNoorStatus IsNot Nothing Then
            ' An empty grid means no absence or lateness for that date, shown in orange. Otherwise
            ' a grey reminder says that filling is not saving.
            If dgvNoorUpload.Rows.Count = 0 Then
                lblNoorStatus.Text = "لا توجد حالات غياب أو تأخر مسجلة في التاريخ المحدد."
                lblNoorStatus.ForeColor = Color.FromArgb(205, 110, 20)
            Else
                lblNoorStatus.Text = "التعبئة لا تعني الحفظ؛ راجع البيانات واحفظها داخل نور لكل فصل."
                lblNoorStatus.ForeColor = Color.FromArgb(92, 105, 125)
            End If
        End If

        RefreshNoorViewFilters()
    End Sub

    ''' <summary>
    ''' Remembers the chosen grade and rebuilds the list as "all grades" plus each distinct grade in
    ''' row order. The choice is then restored by IndexOf; a grade that has disappeared gives -1,
    ''' which Math.Max turns into 0 ("all").
    ''' </summary>
    Private Sub RefreshNoorViewFilters()
        If cboNoorGrade Is Nothing Then Return

        noorUpdatingFilters = True

        Dim selectedGrade As String = Convert.ToString(cboNoorGrade.SelectedItem)
        cboNoorGrade.Items.Clear()
        cboNoorGrade.Items.Add("جميع الصفوف")

        For Each row As DataGridViewRow In dgvNoorUpload.Rows
            Dim grade As String = Convert.ToString(row.Cells("GradeName").Value)

            If Not cboNoorGrade.Items.Contains(grade) Then
                cboNoorGrade.Items.Add(grade)
            End If
        Next

        cboNoorGrade.SelectedIndex = Math.Max(0, cboNoorGrade.Items.IndexOf(selectedGrade))
        noorUpdatingFilters = False

        ' The class list depends on the grade just restored, so it is rebuilt after it, and
        ' visibility is applied last.
        RefreshNoorClassFilter()
        ApplyNoorViewFilter()
    End Sub

    ''' <summary>
    ''' Lists only the classes found in rows of the selected grade. A SelectedIndex of 0 or -1 means
    ''' every grade. The previous class is restored, or the list falls back to "all classes" when it
    ''' is gone.
    ''' </summary>
    Private Sub RefreshNoorClassFilter()
        noorUpdatingFilters = True

        Dim selectedClass As String = Convert.ToString(cboNoorClass.SelectedItem)
        cboNoorClass.Items.Clear()
        cboNoorClass.Items.Add("جميع الفصول")

        For Each row As DataGridViewRow In dgvNoorUpload.Rows
            Dim rowMatchesGrade As Boolean =
                cboNoorGrade.SelectedIndex <= 0 OrElse
                Convert.ToString(row.Cells("GradeName").Value) = Convert.ToString(cboNoorGrade.SelectedItem)

            If Not rowMatchesGrade Then Continue For

            Dim className As String = Convert.ToString(row.Cells("ClassName").Value)

            If Not cboNoorClass.Items.Contains(className) Then
                cboNoorClass.Items.Add(className)
            End If
        Next

        cboNoorClass.SelectedIndex = Math.Max(0, cboNoorClass.Items.IndexOf(selectedClass))
        noorUpdatingFilters = False
    End Sub

    ''' <summary>
    ''' Shows only rows matching both filters and recounts over the visible rows.
    ''' </summary>
    Private Sub ApplyNoorViewFilter()
        If dgvNoorUpload Is Nothing Then Return

        ' Clearing the current cell first lets the row that held it be hidden.
        dgvNoorUpload.CurrentCell = Nothing

        Dim absenceCount As Integer = 0
        Dim lateCount As Integer = 0
        Dim readyCount As Integer = 0
        Dim savedCount As Integer = 0

        For Each row As DataGridViewRow In dgvNoorUpload.Rows
            Dim gradeMatches As Boolean =
                cboNoorGrade.SelectedIndex <= 0 OrElse
                Convert.ToString(row.Cells("GradeName").Value) = Convert.ToString(cboNoorGrade.SelectedItem)
            Dim rowVisible As Boolean = gradeMatches AndAlso
                (cboNoorClass.SelectedIndex <= 0 OrElse
                 Convert.ToString(row.Cells("ClassName").Value) = Convert.ToString(cboNoorClass.SelectedItem))

            row.Visible = rowVisible

            If rowVisible Then
                ' Only the late status counts as lateness; excused and unexcused absences both add
                ' to absenceCount.
                If Convert.ToString(row.Cells("NoorStatus").Value) = "متأخر" Then
                    lateCount += 1
                Else
                    absenceCount += 1
                End If

                ' Every state other than Saved counts as waiting, including Error and NotFound.
                ' For example, three visible rows (late/Ready, excused/Saved, unexcused/Error)
                ' give absence 2, late 1, waiting 2, saved 1.
                If Convert.ToString(row.Tag).Equals("Saved", StringComparison.OrdinalIgnoreCase) Then
                    savedCount += 1
                Else
                    readyCount += 1
                End If
            End If

        Next

        lblNoorAbsence.Text = "غياب: " & absenceCount.ToString()
        lblNoorLate.Text = "تأخر: " & lateCount.ToString()
        lblNoorReadyCount.Text = "بانتظار الرفع: " & readyCount.ToString()
        lblNoorSavedCount.Text = "حُفظ بتأكيد المستخدم: " & savedCount.ToString()
    End Sub

    ''' <summary>
    ''' Translates a stored state code, ignoring case and surrounding spaces. Any unlisted code,
    ''' including the "Ready" default from the load query, is shown as ready.
    ''' </summary>
    Private Function GetNoorUploadStateText(stateCode As String) As String
        Select Case stateCode.Trim().ToLowerInvariant()
            Case "queued"
                Return "تم التجهيز"

            Case "matched"
                Return "تمت المطابقة"

            Case "filled"
                Return "تمت التعبئة"

            Case "saved"
                Return "حُفظ بتأكيد المستخدم"

            Case "notfound"
                Return "غير موجود"

            Case "needsreview"
                Return "يحتاج مراجعة"

            Case "error"
                Return "فشل"

            Case Else
                Return "جاهز"
        End Select
    End Function

    ''' <summary>
    ''' Rewrites every checkbox, hidden rows included: rows whose Tag is not Saved become checked
    ''' and Saved rows become unchecked, discarding any manual picks.
    ''' </summary>
    Private Sub SelectOnlyReadyNoorRows()
        If dgvNoorUpload Is Nothing Then Return

        For Each row As DataGridViewRow In dgvNoorUpload.Rows
            Dim rowState As String = Convert.ToString(row.Tag)
            row.Cells("Selected").Value = Not rowState.Equals("Saved", StringComparison.OrdinalIgnoreCase)
        Next
    End Sub

End Class
