' Handles the student grid's edit and delete buttons, marks students inactive in the database, and
' builds the teachers page in code, along with shared helpers for summary cards, buttons, grid
' styling, column layout, text filtering and value counting over a DataTable. Editing copies the
' current row into FrmStudentEditor and reloads through ShowContacts when the dialog returns OK.
' Deleting counts the checked SelectStudent rows, asks for confirmation, calls DeleteStudent once
' per checked row, then reloads. ShowTeachers loads one DataTable, binds it to the grid, derives
' the card counts from it, and wires a search box that filters the table's DefaultView. The code
' shares the form fields dgvContactsMain, dgvTeachersMain, platformSubscriptionReadOnly and
' ConnectionString.
Imports System.Data.SqlClient

Partial Public Class FrmMain
    Inherits Form

#Region "هوية المنصة والاشتراك المحلي"

    ''' <summary>
    ''' Reads the current row's values and opens the editor with them. A missing column or a DBNull
    ''' cell becomes an empty string. A DBNull ContactID makes Convert.ToInt32 throw, which the
    ''' Catch below reports as an error message.
    ''' </summary>
    Private Sub btnEditContact_Click(sender As Object, e As EventArgs)

        ' Returns silently here when modification is not allowed, before the grid is touched at
        ' all.
        If Not CanModifyPlatformData() Then
            Return
        End If

        If dgvContactsMain Is Nothing Then
            AppMsg.Warning("جدول الطلاب غير جاهز")
            Return
        End If

        If dgvContactsMain.CurrentRow Is Nothing Then
            AppMsg.Warning("فضلاً اختر الطالب المراد تعديله")
            Return
        End If

        ' The new-row placeholder at the bottom of the grid has no ContactID, so it is ignored
        ' instead of converted.
        If dgvContactsMain.CurrentRow.IsNewRow Then
            Return
        End If

        Try
            Dim contactID As Integer = Convert.ToInt32(dgvContactsMain.CurrentRow.Cells("ContactID").Value)

            Dim currentNationalID As String = ""
            Dim currentFullName As String = ""
            Dim currentGradeName As String = ""
            Dim currentClassName As String = ""
            Dim currentPhoneNumber As String = ""

            ' Each field is guarded twice: the grid may lack the column, and the cell may hold
            ' DBNull, which ToString would render as an empty value anyway but is skipped
            ' explicitly.
            If dgvContactsMain.Columns.Contains("NationalID") AndAlso Not IsDBNull(dgvContactsMain.CurrentRow.Cells("NationalID").Value) Then
                currentNationalID = dgvContactsMain.CurrentRow.Cells("NationalID").Value.ToString()
            End If

            If dgvContactsMain.Columns.Contains("FullName") AndAlso Not IsDBNull(dgvContactsMain.CurrentRow.Cells("FullName").Value) Then
                currentFullName = dgvContactsMain.CurrentRow.Cells("FullName").Value.ToString()
            End If

            If dgvContactsMain.Columns.Contains("GradeName") AndAlso Not IsDBNull(dgvContactsMain.CurrentRow.Cells("GradeName").Value) Then
                currentGradeName = dgvContactsMain.CurrentRow.Cells("GradeName").Value.ToString()
            End If

            If dgvContactsMain.Columns.Contains("ClassName") AndAlso Not IsDBNull(dgvContactsMain.CurrentRow.Cells("ClassName").Value) Then
                currentClassName = dgvContactsMain.CurrentRow.Cells("ClassName").Value.ToString()
            End If

            If dgvContactsMain.Columns.Contains("PhoneNumber") AndAlso Not IsDBNull(dgvContactsMain.CurrentRow.Cells("PhoneNumber").Value) Then
                currentPhoneNumber = dgvContactsMain.CurrentRow.Cells("PhoneNumber").Value.ToString()
            End If

            ' The Using block disposes the editor after the modal dialog closes, and
            ' ShowDialog(Me) makes this form its owner.
            Using frm As New FrmStudentEditor()
                frm.LoadStudentForEdit(
                    contactID,
                    currentNationalID,
                    currentFullName,
                    currentGradeName,
                    currentClassName,
                    currentPhoneNumber
                )

                ' Only an OK result reloads the list; any other result leaves the grid exactly as
                ' it was.
                If frm.ShowDialog(Me) = DialogResult.OK Then
                    ShowContacts()
                End If
            End Using

        Catch ex As Exception
            AppMsg.Error("حدث خطأ أثناء فتح تعديل الطالب:" & vbCrLf & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs two passes over the rows. The first only counts checked rows, so an empty selection
    ''' gets a warning without a confirmation prompt. The second pass deletes. For example, with 3
    ''' rows checked and one DeleteStudent call returning False, the final message reports 2.
    ''' </summary>
    Private Sub btnDeleteContact_Click(sender As Object, e As EventArgs)

        If Not CanModifyPlatformData() Then
            Return
        End If

        If dgvContactsMain Is Nothing Then
            AppMsg.Warning("جدول الطلاب غير جاهز")
            Return
        End If

        Dim selectedCount As Integer = 0

        For Each row As DataGridViewRow In dgvContactsMain.Rows
            If row.IsNewRow Then Continue For

            ' Without a SelectStudent column nothing is counted, so the handler ends at the
            ' warning below.
            If dgvContactsMain.Columns.Contains("SelectStudent") Then
                Dim isChecked As Boolean = False

                If row.Cells("SelectStudent").Value IsNot Nothing AndAlso
                   row.Cells("SelectStudent").Value IsNot DBNull.Value Then
                    ' The checkbox value is parsed from its text: True becomes "True" and parses
                    ' as true, and any unparsable text leaves isChecked False.
                    Boolean.TryParse(row.Cells("SelectStudent").Value.ToString(), isChecked)
                End If

                If isChecked Then
                    selectedCount += 1
                End If
            End If
        Next

        If selectedCount = 0 Then
            AppMsg.Warning("فضلاً اختر طالبًا واحدًا على الأقل للحذف")
            Return
        End If

        Dim result As DialogResult = AppMsg.Confirm("هل تريد حذف الطلاب المحددين؟")

        ' Only an explicit No aborts; any other DialogResult from Confirm continues to the
        ' deletion pass.
        If result = DialogResult.No Then
            Return
        End If

        Dim deletedCount As Integer = 0

        For Each row As DataGridViewRow In dgvContactsMain.Rows
            If row.IsNewRow Then Continue For

            Dim isChecked As Boolean = False

            If row.Cells("SelectStudent").Value IsNot Nothing AndAlso
               row.Cells("SelectStudent").Value IsNot DBNull.Value Then
                Boolean.TryParse(row.Cells("SelectStudent").Value.ToString(), isChecked)
            End If

            If isChecked Then
                ' Each checked row is handled independently. A failed DeleteStudent, which already
                ' showed its own error, does not stop the remaining rows.
                Dim contactID As Integer = Convert.ToInt32(row.Cells("ContactID").Value)

                If DeleteStudent(contactID) Then
                    deletedCount += 1
                End If
            End If
        Next

        ' deletedCount counts only calls that returned True, so it can be lower than
        ' selectedCount.
        AppMsg.Success("تم حذف عدد " & deletedCount.ToString() & " طالب بنجاح")

        ' The grid is rebuilt so the checkbox state and row list reflect the database after the
        ' updates.
        ShowContacts()

    End Sub

    ''' <summary>
    ''' Marks a student inactive by setting IsActive to 0 instead of removing the row. Returns True
    ''' only when the UPDATE matched at least one row. Returns False when no row has that ContactID,
    ''' or after showing an error message when the connection or command throws.
    ''' </summary>
    Private Function DeleteStudent(contactID As Integer) As Boolean

        Try
            Using dbConnection As New SqlConnection(ConnectionString)
                dbConnection.Open()

                Dim query As String = "UPDATE WhatsAppContacts SET IsActive = 0 WHERE ContactID = @ContactID"

                Using cmd As New SqlCommand(query, dbConnection)
                    ' The ID is sent as a parameter rather than concatenated into the SQL text.
                    cmd.Parameters.AddWithValue("@ContactID", contactID)

                    Dim rowsAffected As Integer = cmd.ExecuteNonQuery()

                    ' Returning from inside the Using blocks still disposes the command and the
                    ' connection.
                    If rowsAffected = 0 Then
                        Return False
                    End If
                End Using
            End Using

            Return True

        Catch ex As Exception
            AppMsg.Error("حدث خطأ أثناء حذف الطالب:" & vbCrLf & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the teachers page inside a new page container. It creates a bottom bar docked to the
    ''' bottom and a body panel placed by hand below the 125-pixel header area. The body holds a
    ''' two-row table with summary cards above the grid. The grid is stored in dgvTeachersMain, and
    ''' the read-only treatment is applied at the end when platformSubscriptionReadOnly is set.
    ''' </summary>
    Private Sub ShowTeachers()

        Dim pageContainer As Panel = CreatePageContainer("المعلمون", "إدارة بيانات المعلمين والتخصصات وأرقام التواصل")
        pageContainer.SuspendLayout()

        ' One table serves as the grid's DataSource and as the input for the card counts. The
        ' cards therefore show totals as of load time, and filtering does not change them.
        Dim teachersTable As DataTable = GetTeachersTable()

        Dim bottomBar As New Panel()
        bottomBar.Name = "pnlTeachersBottomBar"
        bottomBar.Dock = DockStyle.Bottom
        bottomBar.Height = 58
        bottomBar.BackColor = Color.White
        bottomBar.Padding = New Padding(18, 6, 18, 6)
        bottomBar.RightToLeft = RightToLeft.No
        pageContainer.Controls.Add(bottomBar)

        Dim mainBodyPanel As New Panel()
        mainBodyPanel.Name = "pnlTeachersFinalBody"

        ' مهم جدًا:
        ' نحدد الموقع والمقاس قبل Anchor
        mainBodyPanel.Left = 0
        mainBodyPanel.Top = 125
        mainBodyPanel.Width = pageContainer.ClientSize.Width
        ' Example: with a 800-pixel client height and the 58-pixel bar, 800 - 125 - 58 gives 617.
        ' Any result under 100 is raised to 100.
        mainBodyPanel.Height = Math.Max(100, pageContainer.ClientSize.Height - 125 - bottomBar.Height)
        ' Anchor records the distances to the parent's edges at the moment it is set, so the
        ' bounds above decide how the panel stretches later.
        mainBodyPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        mainBodyPanel.BackColor = Color.White
        mainBodyPanel.Padding = New Padding(28, 4, 28, 4)

        pageContainer.Controls.Add(mainBodyPanel)

        Dim bodyLayout As New TableLayoutPanel()
        bodyLayout.Dock = DockStyle.Fill
        bodyLayout.Margin = New Padding(0)
        bodyLayout.Padding = New Padding(0)
        bodyLayout.BackColor = Color.White
        bodyLayout.RightToLeft = RightToLeft.No

        bodyLayout.ColumnCount = 1
        bodyLayout.RowCount = 2
        bodyLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' Row 0 is fixed at 72 pixels for the cards, and row 1 takes all remaining height for the
        ' grid.
        bodyLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 72.0F))
        bodyLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        mainBodyPanel.Controls.Add(bodyLayout)

        Dim summaryLayout As New TableLayoutPanel()
        summaryLayout.Dock = DockStyle.Fill
        summaryLayout.Margin = New Padding(0)
        summaryLayout.Padding = New Padding(0)
        summaryLayout.BackColor = Color.White
        summaryLayout.RightToLeft = RightToLeft.No

        summaryLayout.ColumnCount = 4
        summaryLayout.RowCount = 1

        Dim teacherColumnIndex As Integer
        For teacherColumnIndex = 0 To 3
            summaryLayout.ColumnStyles.Add(
        New ColumnStyle(SizeType.Percent, 25.0F)
    )
        Next

        ' With RightToLeft.No, column 3 is the rightmost, so the total appears first for a
        ' right-to-left reader and the archived count, in column 0, appears last.
        summaryLayout.Controls.Add(
    CreatePremiumPeopleCard(
        "إجمالي المعلمين",
        teachersTable.Rows.Count.ToString(),
        Color.FromArgb(20, 78, 145)
    ),
    3,
    0
)

        ' Counts distinct non-empty specializations, trimmed and compared case-insensitively.
        summaryLayout.Controls.Add(
    CreatePremiumPeopleCard(
        "التخصصات",
        CountDistinctPeopleValues(teachersTable, "Specialization").ToString(),
        Color.FromArgb(22, 190, 178)
    ),
    2,
    0
)

        summaryLayout.Controls.Add(
    CreatePremiumPeopleCard(
        "أرقام الجوال",
        CountNonEmptyPeopleValues(teachersTable, "PhoneNumber").ToString(),
        Color.FromArgb(110, 90, 170)
    ),
    1,
    0
)

        ' The archived count comes from its own call rather than from teachersTable, which holds
        ' the rows bound to the grid.
        summaryLayout.Controls.Add(
    CreatePremiumPeopleCard(
    "المعلمون المؤرشفون",
    GetDeletedTeachersCount().ToString(),
    Color.FromArgb(230, 143, 25)
),
    0,
    0
)

        bodyLayout.Controls.Add(summaryLayout, 0, 0)

        Dim dbContactsTeachers As New DataGridView()
        dbContactsTeachers.Name = "dgvTeachers"
        dbContactsTeachers.Dock = DockStyle.Fill
        dbContactsTeachers.Margin = New Padding(6, 0, 6, 0)
        dbContactsTeachers.DataSource = teachersTable

        ' Removing before adding keeps the handler attached exactly once. On this freshly created
        ' grid, the Remove has nothing to detach.
        RemoveHandler dbContactsTeachers.DataBindingComplete, AddressOf dgvTeachers_DataBindingComplete
        AddHandler dbContactsTeachers.DataBindingComplete, AddressOf dgvTeachers_DataBindingComplete

        Dim teacherSelectColumn As New DataGridViewCheckBoxColumn()
        teacherSelectColumn.Name = "SelectTeacher"
        teacherSelectColumn.HeaderText = "☐"
        teacherSelectColumn.Width = 52
        teacherSelectColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        teacherSelectColumn.TrueValue = True
        teacherSelectColumn.FalseValue = False
        teacherSelectColumn.ValueType = GetType(Boolean)
        teacherSelectColumn.ReadOnly = False
        ' The checkbox column is inserted after the DataSource is set, so it is unbound and its
        ' values never reach teachersTable. It must exist before FormatPremiumTeachersColumns
        ' runs, because ConfigurePremiumGridColumn skips columns it cannot find.
        dbContactsTeachers.Columns.Insert(0, teacherSelectColumn)

        StylePremiumPeopleGrid(dbContactsTeachers)
        FormatPremiumTeachersColumns(dbContactsTeachers)
        LockTeachersGridEditing(dbContactsTeachers)

        AddHandler dbContactsTeachers.CurrentCellDirtyStateChanged, AddressOf dgvTeachers_CurrentCellDirtyStateChanged
        AddHandler dbContactsTeachers.ColumnHeaderMouseClick, AddressOf dgvTeachers_ColumnHeaderMouseClick
        ' The field gives the teacher button handlers access to this grid after the method
        ' returns.
        dgvTeachersMain = dbContactsTeachers

        bodyLayout.Controls.Add(dbContactsTeachers, 0, 1)

        Dim btnBackTeachers As Button = CreateStandardScreenBackButton("btnBackTeachers")
        btnBackTeachers.Left = 18
        ' Integer division centers the button vertically in the 58-pixel bar.
        btnBackTeachers.Top = (bottomBar.Height - btnBackTeachers.Height) \ 2
        btnBackTeachers.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        AddHandler btnBackTeachers.Click, Sub() btnBackToDashboard_Click()
        bottomBar.Controls.Add(btnBackTeachers)

        Dim teachersButtonsPanel As New FlowLayoutPanel()
        teachersButtonsPanel.Height = 38
        teachersButtonsPanel.Width = 580
        ' This first position uses the bar's width at construction; the bottomBar.Resize handler
        ' below recomputes it whenever the bar is resized.
        teachersButtonsPanel.Left = bottomBar.ClientSize.Width - teachersButtonsPanel.Width - 18
        teachersButtonsPanel.Top = (bottomBar.Height - teachersButtonsPanel.Height) \ 2
        teachersButtonsPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        teachersButtonsPanel.Margin = New Padding(0)
        teachersButtonsPanel.Padding = New Padding(0)
        ' With RightToLeft flow, the first button added (Add Teacher) sits at the right end and
        ' Reports sits leftmost.
        teachersButtonsPanel.FlowDirection = FlowDirection.RightToLeft
        teachersButtonsPanel.WrapContents = False
        teachersButtonsPanel.AutoScroll = False
        teachersButtonsPanel.RightToLeft = RightToLeft.No

        Dim btnAddTeacher As Button = CreatePremiumPeopleButton("btnAddTeacher", "إضافة معلم", Color.FromArgb(22, 190, 178), 115)
        Dim btnEditTeacher As Button = CreatePremiumPeopleButton("btnEditTeacher", "تعديل", Color.FromArgb(20, 78, 145), 100)
        Dim btnDeleteTeacher As Button = CreatePremiumPeopleButton("btnDeleteTeacher", "حذف", Color.FromArgb(190, 55, 55), 95)
        Dim btnTeachersArchive As Button = CreatePremiumPeopleButton("btnTeachersArchive", "الأرشيف", Color.FromArgb(95, 105, 120), 105)
        Dim btnTeachersReports As Button = CreatePremiumPeopleButton("btnTeachersReports", "تقارير المعلمين", Color.FromArgb(95, 105, 120), 125)

        AddHandler btnAddTeacher.Click, AddressOf btnAddTeacher_Click
        AddHandler btnEditTeacher.Click, AddressOf btnEditTeacher_Click
        AddHandler btnDeleteTeacher.Click, AddressOf btnDeleteTeacher_Click
        AddHandler btnTeachersArchive.Click, AddressOf btnTeachersArchive_Click
        ' The lambda adapts ShowTeachersReport, which takes no sender or event arguments, to the
        ' Click event.
        AddHandler btnTeachersReports.Click, Sub() ShowTeachersReport()

        teachersButtonsPanel.Controls.Add(btnAddTeacher)
        teachersButtonsPanel.Controls.Add(btnEditTeacher)
        teachersButtonsPanel.Controls.Add(btnDeleteTeacher)
        teachersButtonsPanel.Controls.Add(btnTeachersArchive)
        teachersButtonsPanel.Controls.Add(btnTeachersReports)

        bottomBar.Controls.Add(teachersButtonsPanel)

        Dim searchPanel As New Panel()
        searchPanel.Width = 330
        searchPanel.Height = 34
        ' Places the search box 2 pixels left of the buttons, but never closer than 16 pixels to
        ' the back button. Example: buttons at Left 600 give 600 - 330 - 2 = 268; if the back
        ' button's Right is 300, the box moves to 316.
        searchPanel.Left = Math.Max(btnBackTeachers.Right + 16, teachersButtonsPanel.Left - searchPanel.Width - 2)
        searchPanel.Top = teachersButtonsPanel.Top
        searchPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        searchPanel.Margin = New Padding(0)
        searchPanel.Padding = New Padding(0)
        searchPanel.BackColor = Color.White

        Dim txtSearchTeachers As New TextBox()
        txtSearchTeachers.Name = "txtPremiumTeachersSearch"
        txtSearchTeachers.Left = 0
        txtSearchTeachers.Top = 0
        txtSearchTeachers.Width = searchPanel.Width
        txtSearchTeachers.Height = searchPanel.Height
        txtSearchTeachers.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' Multiline lets the TextBox take the 34-pixel height; a single-line TextBox sizes its
        ' height from its font.
        txtSearchTeachers.Multiline = True
        txtSearchTeachers.BorderStyle = BorderStyle.FixedSingle
        txtSearchTeachers.BackColor = Color.White
        txtSearchTeachers.Font = New Font("Cairo", 7.8F)
        txtSearchTeachers.RightToLeft = RightToLeft.Yes
        txtSearchTeachers.TextAlign = HorizontalAlignment.Right
        ' The hint text is shown in grey. Enter clears it when it is still present, and Leave
        ' restores it when the box is left blank.
        txtSearchTeachers.Text = "البحث بالاسم أو الهوية أو رقم الجوال أو التخصص"
        txtSearchTeachers.ForeColor = Color.FromArgb(135, 145, 160)

        AddHandler txtSearchTeachers.Enter, Sub(sender, e)
                                                If txtSearchTeachers.Text = "البحث بالاسم أو الهوية أو رقم الجوال أو التخصص" Then
                                                    txtSearchTeachers.Text = ""
                                                    txtSearchTeachers.ForeColor = Color.Black
                                                End If
                                            End Sub

        AddHandler txtSearchTeachers.Leave, Sub(sender, e)
                                                If String.IsNullOrWhiteSpace(txtSearchTeachers.Text) Then
                                                    txtSearchTeachers.Text = "البحث بالاسم أو الهوية أو رقم الجوال أو التخصص"
                                                    txtSearchTeachers.ForeColor = Color.FromArgb(135, 145, 160)
                                                End If
                                            End Sub

        searchPanel.Controls.Add(txtSearchTeachers)
        bottomBar.Controls.Add(searchPanel)

        AddHandler txtSearchTeachers.TextChanged,
    Sub(sender, e)
        ' Stops the restored hint text from being applied as a filter. When Enter clears the box,
        ' the empty text reaches FilterPremiumPeopleGrid and resets the filter.
        If txtSearchTeachers.Text = "البحث بالاسم أو الهوية أو رقم الجوال أو التخصص" Then
            Return
        End If

        FilterPremiumPeopleGrid(
            dbContactsTeachers,
            txtSearchTeachers.Text,
            "NationalID",
            "FullName",
            "PhoneNumber",
            "Specialization"
        )
    End Sub

        AddHandler bottomBar.Resize,
    Sub(sender, e)
        ' The lambdas capture these locals, so the guard only matters if one of them was never
        ' assigned.
        If searchPanel Is Nothing OrElse teachersButtonsPanel Is Nothing OrElse btnBackTeachers Is Nothing Then Return

        ' The 18-pixel floor keeps the buttons inside the left edge when the bar is narrower than
        ' 580 + 36 pixels.
        teachersButtonsPanel.Left = Math.Max(
        18,
        bottomBar.ClientSize.Width - teachersButtonsPanel.Width - 18
    )

        teachersButtonsPanel.Top = Math.Max(
        0,
        (bottomBar.ClientSize.Height - teachersButtonsPanel.Height) \ 2
    )

        searchPanel.Left = Math.Max(
        btnBackTeachers.Right + 16,
        teachersButtonsPanel.Left - searchPanel.Width - 2
    )

        searchPanel.Top = teachersButtonsPanel.Top
    End Sub

        AddHandler pageContainer.Resize,
    Sub(sender, e)
        ' Reapplies the same geometry as the initial placement, so the body keeps filling the
        ' space between the header area and the bottom bar.
        If mainBodyPanel Is Nothing OrElse bottomBar Is Nothing Then Return

        mainBodyPanel.Left = 0
        mainBodyPanel.Top = 125
        mainBodyPanel.Width = pageContainer.ClientSize.Width
        mainBodyPanel.Height = Math.Max(
        100,
        pageContainer.ClientSize.Height - 125 - bottomBar.Height
    )
    End Sub

        ' After layout resumes, the BringToFront calls set the z-order so the bottom bar and its
        ' children draw above the body panel. The body's 100-pixel minimum height can make it
        ' overlap the bar on small containers.
        pageContainer.ResumeLayout(True)
        mainBodyPanel.BringToFront()
        bottomBar.BringToFront()
        btnBackTeachers.BringToFront()
        teachersButtonsPanel.BringToFront()
        searchPanel.BringToFront()

        ' Applied last so the read-only treatment reaches every control created above.
        If platformSubscriptionReadOnly Then
            ApplyPlatformReadOnlyToControl(pageContainer)
        End If

    End Sub

    ''' <summary>
    ''' Builds a summary card: a 6-pixel accent strip on the right, a small bold title at the top,
    ''' and the value in large text in the accent color filling the rest.
    ''' </summary>
    Private Function CreatePremiumPeopleCard(titleText As String, valueText As String, accentColor As Color) As Panel

        Dim cardPanel As New Panel()
        cardPanel.Dock = DockStyle.Fill
        cardPanel.Margin = New Padding(6, 0, 6, 6)
        cardPanel.BackColor = Color.FromArgb(248, 250, 253)
        cardPanel.RightToLeft = RightToLeft.No

        Dim accentLine As New Panel()
        accentLine.Dock = DockStyle.Right
        accentLine.Width = 6
        accentLine.BackColor = accentColor

        Dim titleLabel As New Label()
        titleLabel.Text = titleText
        titleLabel.Dock = DockStyle.Top
        titleLabel.Height = 28
        titleLabel.Padding = New Padding(0, 8, 15, 0)
        titleLabel.Font = New Font("Cairo", 7.6F, FontStyle.Bold)
        titleLabel.ForeColor = Color.FromArgb(85, 95, 112)
        titleLabel.TextAlign = ContentAlignment.MiddleRight
        titleLabel.RightToLeft = RightToLeft.Yes

        Dim valueLabel As New Label()
        valueLabel.Text = valueText
        valueLabel.Dock = DockStyle.Fill
        valueLabel.Padding = New Padding(0, 0, 16, 8)
        valueLabel.Font = New Font("Cairo", 14.0F, FontStyle.Bold)
        valueLabel.ForeColor = accentColor
        valueLabel.TextAlign = ContentAlignment.MiddleRight
        valueLabel.RightToLeft = RightToLeft.Yes

        cardPanel.Controls.Add(valueLabel)
        cardPanel.Controls.Add(titleLabel)
        cardPanel.Controls.Add(accentLine)

        accentLine.BringToFront()

        Return cardPanel

    End Function

    ''' <summary>
    ''' Buttons are 34 pixels high to fit the 38-pixel flow panel, and the 6-pixel left margin
    ''' spaces them apart.
    ''' </summary>
    Private Function CreatePremiumPeopleButton(buttonName As String, buttonText As String, buttonColor As Color, buttonWidth As Integer) As Button

        Dim actionButton As New Button()
        actionButton.Name = buttonName
        actionButton.Text = buttonText
        actionButton.Size = New Size(buttonWidth, 34)
        actionButton.Margin = New Padding(6, 0, 0, 0)
        actionButton.BackColor = buttonColor
        actionButton.ForeColor = Color.White
        actionButton.FlatStyle = FlatStyle.Flat
        actionButton.FlatAppearance.BorderSize = 0
        actionButton.Font = New Font("Cairo", 7.6F, FontStyle.Bold)
        actionButton.Cursor = Cursors.Hand

        Return actionButton

    End Function
    ''' <summary>
    ''' StyleModernGrid runs first, so every setting below overrides whatever it set. Single-row
    ''' selection is separate from the checkbox column, which carries the multi-row choice for
    ''' deletion.
    ''' </summary>
    Private Sub StylePremiumPeopleGrid(gridControl As DataGridView)

        StyleModernGrid(gridControl)

        gridControl.BackgroundColor = Color.White
        gridControl.BorderStyle = BorderStyle.None
        gridControl.RowHeadersVisible = False
        gridControl.AllowUserToResizeRows = False
        gridControl.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridControl.MultiSelect = False
        gridControl.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gridControl.ScrollBars = ScrollBars.Vertical
        gridControl.EnableHeadersVisualStyles = False
        gridControl.ColumnHeadersHeight = 31

        gridControl.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(18, 46, 88)
        gridControl.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridControl.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 6.9F, FontStyle.Bold)
        gridControl.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        gridControl.RowTemplate.Height = 26

        gridControl.DefaultCellStyle.Font = New Font("Cairo", 6.7F)
        gridControl.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        gridControl.DefaultCellStyle.SelectionBackColor = Color.FromArgb(220, 235, 249)
        gridControl.DefaultCellStyle.SelectionForeColor = Color.FromArgb(18, 38, 75)
        gridControl.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 250, 253)

    End Sub
    ''' <summary>
    ''' Hides internal columns when they exist, then orders and sizes the visible ones. Fill weights
    ''' 6 + 17 + 32 + 13 + 13 + 19 add up to 100, so each reads roughly as a percentage of the width
    ''' shared by Fill columns.
    ''' </summary>
    Private Sub FormatPremiumStudentsColumns(gridControl As DataGridView)

        Dim hiddenColumns() As String =
    {
        "ContactID",
        "StudentID",
        "StudentNumber",
        "PhoneDuplicateCount",
        "GroupName",
        "City",
        "HasOptIn",
        "IsActive",
        "HasWhatsAppInteraction",
        "LastWhatsAppInteractionAt",
        "OptInStatus"
    }

        For Each columnName As String In hiddenColumns
            If gridControl.Columns.Contains(columnName) Then
                gridControl.Columns(columnName).Visible = False
            End If
        Next

        ConfigurePremiumGridColumn(gridControl, "SelectStudent", "تحديد", 55, 6.0F, 0)
        ConfigurePremiumGridColumn(gridControl, "NationalID", "رقم الهوية", 115, 17.0F, 1)
        ConfigurePremiumGridColumn(gridControl, "FullName", "اسم الطالب", 220, 32.0F, 2)
        ConfigurePremiumGridColumn(gridControl, "GradeName", "الصف", 90, 13.0F, 3)
        ConfigurePremiumGridColumn(gridControl, "ClassName", "الفصل", 90, 13.0F, 4)
        ConfigurePremiumGridColumn(gridControl, "PhoneNumber", "جوال ولي الأمر", 125, 19.0F, 5)

        ' =====================================================
        ' خط رقم جوال ولي الأمر أصغر قليلاً من بقية الخلايا
        ' حتى يتسع الرقم كامل في العمود
        ' =====================================================
        If gridControl.Columns.Contains("PhoneNumber") Then
            gridControl.Columns("PhoneNumber").DefaultCellStyle.Font = New Font("Cairo", 6.2F, FontStyle.Regular)
        End If

    End Sub
    Private Sub FormatPremiumTeachersColumns(gridControl As DataGridView)

        ' Only TeacherID is hidden explicitly; any other column in the table keeps its default
        ' visibility.
        If gridControl.Columns.Contains("TeacherID") Then
            gridControl.Columns("TeacherID").Visible = False
        End If

        ConfigurePremiumGridColumn(gridControl, "SelectTeacher", "تحديد", 55, 7.0F, 0)
        ConfigurePremiumGridColumn(gridControl, "NationalID", "رقم الهوية", 120, 20.0F, 1)
        ConfigurePremiumGridColumn(gridControl, "FullName", "اسم المعلم", 240, 38.0F, 2)
        ConfigurePremiumGridColumn(gridControl, "PhoneNumber", "رقم الجوال", 125, 18.0F, 3)
        ConfigurePremiumGridColumn(gridControl, "Specialization", "التخصص", 130, 22.0F, 4)

    End Sub

    ''' <summary>
    ''' Does nothing when the column is absent. DisplayIndex is clamped to Columns.Count - 1 to stay
    ''' in range: a grid with 3 columns asked for index 4 gets 2. Data columns sort automatically,
    ''' while the checkbox columns are not sortable.
    ''' </summary>
    Private Sub ConfigurePremiumGridColumn(
    gridControl As DataGridView,
    columnName As String,
    headerText As String,
    minimumWidth As Integer,
    fillWeight As Single,
    displayIndex As Integer
)

        If Not gridControl.Columns.Contains(columnName) Then
            Return
        End If

        With gridControl.Columns(columnName)
            .HeaderText = headerText
            .MinimumWidth = minimumWidth
            .FillWeight = fillWeight
            .DisplayIndex = Math.Min(displayIndex, gridControl.Columns.Count - 1)
            .SortMode = If(
    columnName = "SelectStudent" OrElse columnName = "SelectTeacher",
    DataGridViewColumnSortMode.NotSortable,
    DataGridViewColumnSortMode.Automatic
)
        End With

        ' =====================================================
        ' عمود التحديد يجب أن يبقى صغيرًا ولا يتأثر بالحشو
        ' =====================================================
        If columnName = "SelectStudent" OrElse columnName = "SelectTeacher" Then
            ' AutoSizeMode None takes the checkbox column out of Fill sizing, so it stays at 55
            ' pixels whatever fill weight was passed. ReadOnly False keeps it clickable as far as
            ' this method is concerned.
            gridControl.Columns(columnName).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            gridControl.Columns(columnName).Width = 55
            gridControl.Columns(columnName).ReadOnly = False
        End If

    End Sub

    ''' <summary>
    ''' Filters through the bound DataTable's DefaultView, so non-matching rows are hidden but stay
    ''' in the table. Returns quietly when the DataSource is anything other than a DataTable.
    ''' </summary>
    Private Sub FilterPremiumPeopleGrid(
        gridControl As DataGridView,
        searchText As String,
        ParamArray searchColumns() As String
    )

        If gridControl Is Nothing Then Return
        If gridControl.DataSource Is Nothing Then Return

        Dim dataTable As DataTable = TryCast(gridControl.DataSource, DataTable)

        If dataTable Is Nothing Then Return

        ' A Nothing search text becomes an empty string, and an empty or blank search removes any
        ' filter.
        searchText = If(searchText, "").Trim()

        If searchText = "" Then
            dataTable.DefaultView.RowFilter = ""
            Return
        End If

        ' Escapes the text for a DataView expression. A single quote is doubled so it stays inside
        ' the literal, and "[", "%" and "*" are wrapped in brackets so they match literally. "["
        ' is replaced first so the brackets added later are not escaped again. Example: "50%"
        ' becomes "50[%]".
        searchText = searchText.
        Replace("'", "''").
        Replace("[", "[[]").
        Replace("%", "[%]").
        Replace("*", "[*]")

        Dim filterConditions As New List(Of String)

        For Each columnName As String In searchColumns
            If dataTable.Columns.Contains(columnName) Then
                ' CONVERT to String lets numeric columns be matched by substring. Example for
                ' "ali" over FullName and PhoneNumber: CONVERT([FullName], 'System.String') LIKE
                ' '%ali%' OR CONVERT([PhoneNumber], 'System.String') LIKE '%ali%'.
                filterConditions.Add(
                "CONVERT([" & columnName & "], 'System.String') LIKE '%" & searchText & "%'"
            )
            End If
        Next

        ' If none of the listed columns exist, the join yields an empty string, which clears the
        ' filter and shows every row.
        dataTable.DefaultView.RowFilter = String.Join(" OR ", filterConditions.ToArray())

    End Sub
    ''' <summary>
    ''' Counts how many distinct values occur more than once, not how many rows are involved. Values
    ''' are trimmed and compared case-insensitively, and DBNull or blank cells, which
    ''' Convert.ToString turns into "", are skipped. Example: phones A, A, A, B, B, C give 2.
    ''' </summary>
    Private Function CountDuplicatePeopleValues(table As DataTable, columnName As String) As Integer

        If table Is Nothing OrElse Not table.Columns.Contains(columnName) Then
            Return 0
        End If

        Dim countMap As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        For Each dataRow As DataRow In table.Rows
            Dim value As String = Convert.ToString(dataRow(columnName)).Trim()

            If value = "" Then Continue For

            If countMap.ContainsKey(value) Then
                countMap(value) += 1
            Else
                countMap.Add(value, 1)
            End If
        Next

        Dim duplicateCount As Integer = 0

        For Each pair In countMap
            If pair.Value > 1 Then
                duplicateCount += 1
            End If
        Next

        Return duplicateCount

    End Function

    ''' <summary>
    ''' Counts distinct non-empty trimmed values, ignoring case. Example: "Math", " math ",
    ''' "Science" and "" give 2.
    ''' </summary>
    Private Function CountDistinctPeopleValues(table As DataTable, columnName As String) As Integer

        If table Is Nothing OrElse Not table.Columns.Contains(columnName) Then
            Return 0
        End If

        Dim valuesSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each dataRow As DataRow In table.Rows
            Dim value As String = Convert.ToString(dataRow(columnName)).Trim()

            If value = "" Then Continue For

            valuesSet.Add(value)
        Next

        Return valuesSet.Count

    End Function

#End Region

End Class
