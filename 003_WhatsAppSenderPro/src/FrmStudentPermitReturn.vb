' A Windows Forms screen for recording a student's return after leaving school on an exit permit.
' The operator enters a permit number or national ID, which a direct SQL query resolves to a
' contact ID. The repository is then asked for that contact's open exit permit for today, or
' failing that, today's last recorded return, and the card labels are filled from whichever is
' found. Only an open permit sets _selectedOutsideRecord and enables registration. Registering
' sends that record's IDs with the current time, chosen method, Windows user name and notes to the
' repository. It then drops the selection, so a new search is needed before another registration.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Windows.Forms

Public Class FrmStudentPermitReturn
    Inherits Form

    ''' <summary>
    ''' The repository handles table setup, permit lookups and saving returns. The connection string
    ''' below is used only by the contact lookup query in this form.
    ''' </summary>
    Private ReadOnly _repository As New StudentPermitReturnsRepository()
    Private ReadOnly _connectionString As String = ModuleConnection.ConnectionString

    Private pnlHeader As Panel
    Private lblTitle As Label
    Private btnBack As Button

    Private pnlSearch As Panel
    Private txtSearch As TextBox
    Private btnSearch As Button
    Private lblSearchHint As Label

    Private pnlStudentCard As Panel
    Private lblStudentName As Label
    Private lblStudentDetails As Label
    Private lblPermitNumber As Label
    Private lblExitTime As Label
    Private lblAbsenceDuration As Label
    Private lblStatus As Label
    Private cmbReturnMethod As ComboBox
    Private txtNotes As TextBox
    Private btnRegisterReturn As Button
    Private btnClear As Button

    ''' <summary>
    ''' Holds the open-exit record currently shown on the card. It is set only by a successful
    ''' search and cleared by ResetStudentCard or after a registration. btnRegisterReturn_Click
    ''' reads it for the permit and contact IDs.
    ''' </summary>
    Private _selectedOutsideRecord As StudentOutsideSchoolRecord

    ''' <summary>
    ''' InitializeForm only wires handlers and sets form properties. BuildInterface creates every
    ''' control before Load fires, so ResetScreen and the search methods can touch the controls
    ''' safely.
    ''' </summary>
    Public Sub New()
        InitializeForm()
        BuildInterface()
    End Sub

    Private Sub InitializeForm()
        Text = "رجوع الطالب"
        StartPosition = FormStartPosition.CenterScreen
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(980, 650)
        BackColor = Color.FromArgb(243, 246, 250)
        Font = New Font("Cairo", 9.0F, FontStyle.Regular)
        RightToLeft = RightToLeft.Yes
        RightToLeftLayout = True
        ' KeyPreview lets the form's KeyDown see Escape even while a text box or combo has focus.
        KeyPreview = True

        AddHandler Load, AddressOf FrmStudentPermitReturn_Load
        AddHandler KeyDown, AddressOf FrmStudentPermitReturn_KeyDown
    End Sub

    Private Sub BuildInterface()
        ' Docked controls added later are laid out first. So the card (Fill) is added first, then
        ' the search panel, then the header. This lets the header take the very top, the search
        ' panel sit under it, and the card fill what remains.
        Controls.Clear()
        BuildStudentCard()
        BuildSearchPanel()
        BuildHeader()
    End Sub

    Private Sub BuildHeader()
        pnlHeader = New Panel()
        pnlHeader.Dock = DockStyle.Top
        pnlHeader.Height = 72
        pnlHeader.BackColor = Color.White
        pnlHeader.Padding = New Padding(24, 12, 24, 12)

        lblTitle = New Label()
        lblTitle.Text = "تسجيل رجوع الطالب"
        lblTitle.Font = New Font("Cairo", 18.0F, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(28, 46, 74)
        lblTitle.TextAlign = ContentAlignment.MiddleRight
        lblTitle.Dock = DockStyle.Fill

        btnBack = New Button()
        btnBack.Text = "رجوع"
        btnBack.Width = 110
        btnBack.Dock = DockStyle.Left
        btnBack.FlatStyle = FlatStyle.Flat
        btnBack.FlatAppearance.BorderSize = 0
        btnBack.BackColor = Color.FromArgb(229, 235, 243)
        btnBack.ForeColor = Color.FromArgb(35, 54, 82)
        btnBack.Font = New Font("Cairo", 9.5F, FontStyle.Bold)
        btnBack.Cursor = Cursors.Hand
        AddHandler btnBack.Click, AddressOf btnBack_Click

        ' The same docking rule applies here: btnBack is added last, so it takes its left strip
        ' first and the Fill title gets the remaining width.
        pnlHeader.Controls.Add(lblTitle)
        pnlHeader.Controls.Add(btnBack)
        Controls.Add(pnlHeader)
    End Sub

    Private Sub BuildSearchPanel()
        pnlSearch = New Panel()
        pnlSearch.Dock = DockStyle.Top
        pnlSearch.Height = 150
        pnlSearch.BackColor = Color.White
        pnlSearch.Padding = New Padding(30, 20, 30, 18)

        lblSearchHint = New Label()
        lblSearchHint.Text = "أدخل رقم الإذن أو هوية الطالب ثم اضغط بحث"
        lblSearchHint.Dock = DockStyle.Top
        lblSearchHint.Height = 34
        lblSearchHint.Font = New Font("Cairo", 10.0F, FontStyle.Bold)
        lblSearchHint.ForeColor = Color.FromArgb(55, 72, 98)
        lblSearchHint.TextAlign = ContentAlignment.MiddleRight

        Dim searchBox As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 58,
            .Padding = New Padding(0, 8, 0, 0)
        }

        txtSearch = New TextBox()
        txtSearch.Dock = DockStyle.Fill
        txtSearch.Font = New Font("Cairo", 12.0F, FontStyle.Regular)
        txtSearch.BorderStyle = BorderStyle.FixedSingle
        txtSearch.TextAlign = HorizontalAlignment.Right

        btnSearch = New Button()
        btnSearch.Text = "بحث"
        btnSearch.Width = 125
        btnSearch.Dock = DockStyle.Left
        btnSearch.FlatStyle = FlatStyle.Flat
        btnSearch.FlatAppearance.BorderSize = 0
        btnSearch.BackColor = Color.FromArgb(32, 110, 190)
        btnSearch.ForeColor = Color.White
        btnSearch.Font = New Font("Cairo", 10.0F, FontStyle.Bold)
        btnSearch.Cursor = Cursors.Hand
        AddHandler btnSearch.Click, AddressOf btnSearch_Click
        AddHandler txtSearch.KeyDown, AddressOf txtSearch_KeyDown

        ' btnSearch is added after the Fill text box, so the button claims its left edge and the
        ' text box fills the rest.
        searchBox.Controls.Add(txtSearch)
        searchBox.Controls.Add(btnSearch)

        ' The hint label is added after searchBox, so it docks at the top first and searchBox
        ' stacks below it.
        pnlSearch.Controls.Add(searchBox)
        pnlSearch.Controls.Add(lblSearchHint)
        Controls.Add(pnlSearch)
    End Sub

    Private Sub BuildStudentCard()
        pnlStudentCard = New Panel()
        pnlStudentCard.Dock = DockStyle.Fill
        pnlStudentCard.BackColor = Color.FromArgb(243, 246, 250)
        pnlStudentCard.Padding = New Padding(30)

        Dim card As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 430,
            .BackColor = Color.White,
            .Padding = New Padding(28)
        }

        ' Nine rows hold eight caption/value pairs plus the actions row. The RowStyles below
        ' follow the same order, and the final percent row absorbs any leftover card height.
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 9,
            .RightToLeft = RightToLeft.Yes
        }
        ' Column 0 is the fixed 170-pixel caption column. The value column takes the remaining
        ' width, and RightToLeft places the captions on the right.
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 88.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        lblStudentName = CreateValueLabel("لم يتم اختيار طالب", 16.0F, FontStyle.Bold, Color.FromArgb(31, 49, 76))
        lblStudentDetails = CreateValueLabel("الصف: -   |   الفصل: -", 9.5F, FontStyle.Regular, Color.FromArgb(92, 105, 124))
        lblPermitNumber = CreateValueLabel("-", 10.0F, FontStyle.Bold, Color.FromArgb(45, 65, 92))
        lblExitTime = CreateValueLabel("-", 10.0F, FontStyle.Bold, Color.FromArgb(45, 65, 92))
        lblAbsenceDuration = CreateValueLabel("-", 10.0F, FontStyle.Bold, Color.FromArgb(172, 86, 18))
        lblStatus = CreateValueLabel("ابحث عن الطالب لعرض إذن الخروج المفتوح", 9.5F, FontStyle.Bold, Color.FromArgb(95, 105, 120))
        lblStatus.BackColor = Color.FromArgb(241, 244, 248)
        lblStatus.Padding = New Padding(8, 0, 8, 0)

        cmbReturnMethod = New ComboBox()
        cmbReturnMethod.Dock = DockStyle.Fill
        cmbReturnMethod.DropDownStyle = ComboBoxStyle.DropDownList
        cmbReturnMethod.Font = New Font("Cairo", 9.5F, FontStyle.Regular)
        cmbReturnMethod.Items.Add("يدوي")
        cmbReturnMethod.Items.Add("بصمة")
        cmbReturnMethod.Items.Add("QR")
        ' The first method is the default. ResetScreen restores the same index after each clear.
        cmbReturnMethod.SelectedIndex = 0

        txtNotes = New TextBox()
        txtNotes.Dock = DockStyle.Fill
        txtNotes.Multiline = True
        txtNotes.ScrollBars = ScrollBars.Vertical
        txtNotes.Font = New Font("Cairo", 9.5F, FontStyle.Regular)

        Dim actionsPanel As New Panel() With {.Dock = DockStyle.Fill}
        btnRegisterReturn = New Button()
        btnRegisterReturn.Text = "تسجيل الرجوع"
        btnRegisterReturn.Width = 170
        btnRegisterReturn.Height = 44
        btnRegisterReturn.Dock = DockStyle.Right
        btnRegisterReturn.FlatStyle = FlatStyle.Flat
        btnRegisterReturn.FlatAppearance.BorderSize = 0
        btnRegisterReturn.BackColor = Color.FromArgb(0, 143, 103)
        btnRegisterReturn.ForeColor = Color.White
        btnRegisterReturn.Font = New Font("Cairo", 10.0F, FontStyle.Bold)
        btnRegisterReturn.Cursor = Cursors.Hand
        ' Registration stays disabled until DisplayOpenExit shows an open permit.
        btnRegisterReturn.Enabled = False

        btnClear = New Button()
        btnClear.Text = "مسح"
        btnClear.Width = 120
        btnClear.Height = 44
        btnClear.Dock = DockStyle.Left
        btnClear.FlatStyle = FlatStyle.Flat
        btnClear.FlatAppearance.BorderSize = 0
        btnClear.BackColor = Color.FromArgb(229, 235, 243)
        btnClear.ForeColor = Color.FromArgb(35, 54, 82)
        btnClear.Font = New Font("Cairo", 9.5F, FontStyle.Bold)
        btnClear.Cursor = Cursors.Hand

        AddHandler btnRegisterReturn.Click, AddressOf btnRegisterReturn_Click
        AddHandler btnClear.Click, AddressOf btnClear_Click
        actionsPanel.Controls.Add(btnRegisterReturn)
        actionsPanel.Controls.Add(btnClear)

        AddRow(layout, "الطالب", lblStudentName, 0)
        AddRow(layout, "البيانات", lblStudentDetails, 1)
        AddRow(layout, "رقم الإذن", lblPermitNumber, 2)
        AddRow(layout, "وقت الخروج", lblExitTime, 3)
        AddRow(layout, "مدة الغياب", lblAbsenceDuration, 4)
        AddRow(layout, "الحالة", lblStatus, 5)
        AddRow(layout, "طريقة الرجوع", cmbReturnMethod, 6)
        AddRow(layout, "ملاحظات", txtNotes, 7)
        ' The actions panel sits only in the value column of the last row, leaving that row's
        ' caption cell empty.
        layout.Controls.Add(actionsPanel, 1, 8)
        layout.SetColumnSpan(actionsPanel, 1)

        card.Controls.Add(layout)
        pnlStudentCard.Controls.Add(card)
        Controls.Add(pnlStudentCard)
    End Sub

    ''' <summary>
    ''' Builds a value label that fills its cell and is right-aligned. AutoEllipsis trims long names
    ''' or details instead of wrapping them past the fixed row heights.
    ''' </summary>
    Private Function CreateValueLabel(labelText As String, fontSize As Single, labelFontStyle As FontStyle, labelForeColor As Color) As Label
        Return New Label() With {
            .Text = labelText,
            .Dock = DockStyle.Fill,
            .Font = New Font("Cairo", fontSize, labelFontStyle),
            .ForeColor = labelForeColor,
            .TextAlign = ContentAlignment.MiddleRight,
            .AutoEllipsis = True
        }
    End Function

    ''' <summary>
    ''' Places a bold caption in column 0 and the given control in column 1 of the same row. The
    ''' caller must pass row indexes that match the RowStyles order.
    ''' </summary>
    Private Sub AddRow(layout As TableLayoutPanel, caption As String, valueControl As Control, rowIndex As Integer)
        Dim lblCaption As New Label() With {
            .Text = caption,
            .Dock = DockStyle.Fill,
            .Font = New Font("Cairo", 9.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(76, 90, 111),
            .TextAlign = ContentAlignment.MiddleRight
        }

        layout.Controls.Add(lblCaption, 0, rowIndex)
        layout.Controls.Add(valueControl, 1, rowIndex)
    End Sub

    ''' <summary>
    ''' The repository table must exist before any search or registration. If EnsureTable throws,
    ''' the error is shown and ResetScreen is skipped, but the form stays open with its initial
    ''' texts.
    ''' </summary>
    Private Sub FrmStudentPermitReturn_Load(sender As Object, e As EventArgs)
        Try
            _repository.EnsureTable()
            ResetScreen()
            txtSearch.Focus()
        Catch ex As Exception
            MessageBox.Show("تعذر تجهيز نظام رجوع الطلاب." & vbCrLf & vbCrLf & ex.Message, "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnSearch_Click(sender As Object, e As EventArgs)
        SearchStudent()
    End Sub

    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' SuppressKeyPress stops the Enter key from reaching the text box after it triggers
            ' the search.
            e.SuppressKeyPress = True
            SearchStudent()
        End If
    End Sub

    ''' <summary>
    ''' Produces one of three card states: no matching student (red), no open permit for today
    ''' (either a prior return in green or an orange notice), or an open permit that can be
    ''' registered. Blank input is rejected before any database call.
    ''' </summary>
    Private Sub SearchStudent()
        Dim searchText = txtSearch.Text.Trim()
        If searchText = "" Then
            MessageBox.Show("أدخل رقم الإذن أو هوية الطالب.", "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtSearch.Focus()
            Return
        End If

        Try
            Dim contactId = FindContactIDByPermitOrNationalID(searchText)
            ' The lookup returns 0 when nothing matches, and any non-positive ID is treated the
            ' same way.
            If contactId <= 0 Then
                ResetStudentCard()
                lblStatus.Text = "لم يتم العثور على طالب بهذه البيانات"
                lblStatus.ForeColor = Color.FromArgb(175, 52, 52)
                lblStatus.BackColor = Color.FromArgb(255, 235, 235)
                MessageBox.Show("لم يتم العثور على طالب أو إذن مطابق.", "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Date.Today is passed so the repository can limit the search to today's permits.
            Dim record = _repository.FindOpenExitPermit(contactId, Date.Today)
            If record Is Nothing Then
                Dim lastReturn = _repository.GetLastReturn(contactId, Date.Today)
                ' Resetting first clears any earlier selection, so a record from a previous search
                ' cannot be registered against this student.
                ResetStudentCard()
                ' If the student already returned today, the card shows that earlier permit, exit
                ' time and absence. The register button still stays disabled.
                If lastReturn IsNot Nothing Then
                    lblStudentName.Text = lastReturn.StudentName
                    lblStudentDetails.Text = "الصف: " & lastReturn.GradeName & "   |   الفصل: " & lastReturn.ClassName
                    lblPermitNumber.Text = lastReturn.PermitNumber
                    lblExitTime.Text = lastReturn.ExitTime.ToString("hh:mm tt")
                    lblAbsenceDuration.Text = FormatDuration(lastReturn.AbsenceMinutes)
                    lblStatus.Text = "تم تسجيل رجوع الطالب مسبقًا الساعة " & lastReturn.ReturnTime.ToString("hh:mm tt")
                    lblStatus.ForeColor = Color.FromArgb(0, 125, 85)
                    lblStatus.BackColor = Color.FromArgb(230, 248, 240)
                Else
                    lblStatus.Text = "لا يوجد إذن خروج مؤكد ومفتوح لهذا الطالب اليوم"
                    lblStatus.ForeColor = Color.FromArgb(175, 85, 25)
                    lblStatus.BackColor = Color.FromArgb(255, 244, 225)
                End If
                btnRegisterReturn.Enabled = False
                Return
            End If

            ' The record is stored before display so the register handler uses exactly the permit
            ' shown on the card.
            _selectedOutsideRecord = record
            DisplayOpenExit(record)
        Catch ex As Exception
            ' The card is left as it was before the failed search, and only the error message is
            ' shown.
            MessageBox.Show("تعذر البحث عن الطالب." & vbCrLf & vbCrLf & ex.Message, "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Matches permit numbers (SortOrder 0) and national IDs (SortOrder 1) in one query. TOP 1
    ''' ordered by SortOrder makes a permit match win when text fits both. For example, "123"
    ''' matching permit 123 of contact 7 and the national ID of contact 9 returns 7. ISNULL makes
    ''' null national IDs compare as an empty string, which the caller never sends.
    ''' </summary>
    Private Function FindContactIDByPermitOrNationalID(searchText As String) As Integer
        Using cn As New SqlConnection(_connectionString)
            cn.Open()
            Dim sql = "SELECT TOP 1 ContactID FROM (SELECT P.ContactID, 0 AS SortOrder FROM dbo.StudentPermits P WHERE P.PermitNumber=@SearchText UNION ALL SELECT C.ContactID, 1 AS SortOrder FROM dbo.WhatsAppContacts C WHERE ISNULL(C.NationalID,N'')=@SearchText) X ORDER BY SortOrder"
            Using cmd As New SqlCommand(sql, cn)
                ' The search text is sent as a 100-character NVarChar parameter rather than being
                ' joined into the SQL.
                cmd.Parameters.Add("@SearchText", SqlDbType.NVarChar, 100).Value = searchText
                Dim result = cmd.ExecuteScalar()
                ' ExecuteScalar gives Nothing when no row matches. Both Nothing and DBNull map to
                ' the 0 sentinel that SearchStudent checks.
                If result Is Nothing OrElse result Is DBNull.Value Then Return 0
                Return Convert.ToInt32(result)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Fills the card from an open permit and enables registration. The absence shown is
    ''' CurrentAbsenceMinutes as returned at search time, so it does not update while the form stays
    ''' open.
    ''' </summary>
    Private Sub DisplayOpenExit(ByVal record As StudentOutsideSchoolRecord)
        lblStudentName.Text = record.StudentName
        lblStudentDetails.Text = "الصف: " & record.GradeName & "   |   الفصل: " & record.ClassName
        lblPermitNumber.Text = record.PermitNumber
        ' "hh:mm tt" is a 12-hour clock with the current culture's AM/PM designator.
        lblExitTime.Text = record.ExitTime.ToString("hh:mm tt")
        lblAbsenceDuration.Text = FormatDuration(record.CurrentAbsenceMinutes)
        lblStatus.Text = "الطالب خارج المدرسة ولم يتم تسجيل رجوعه"
        lblStatus.ForeColor = Color.FromArgb(175, 52, 52)
        lblStatus.BackColor = Color.FromArgb(255, 235, 235)
        btnRegisterReturn.Enabled = True
    End Sub

    Private Sub btnRegisterReturn_Click(sender As Object, e As EventArgs)
        ' Guards against a click with no selected record, for example after a reset or a completed
        ' registration.
        If _selectedOutsideRecord Is Nothing Then
            MessageBox.Show("ابحث عن الطالب أولًا.", "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' MessageBoxDefaultButton.Button2 makes No the default, so pressing Enter does not confirm
        ' the return.
        Dim result = MessageBox.Show("هل تريد تسجيل رجوع الطالب؟" & vbCrLf & vbCrLf & _selectedOutsideRecord.StudentName, "تأكيد تسجيل الرجوع", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If result <> DialogResult.Yes Then Return

        Try
            ' Passes the selected permit and contact IDs, the local time now, the method's display
            ' text, the Windows login name and the trimmed notes. The repository returns the saved
            ' return record.
            Dim returnRecord = _repository.RegisterReturn(_selectedOutsideRecord.PermitID, _selectedOutsideRecord.ContactID, Date.Now, Convert.ToString(cmbReturnMethod.SelectedItem), Environment.UserName, txtNotes.Text.Trim())
            ' The absence shown comes from the repository's return record, replacing the minutes
            ' captured at search time.
            lblAbsenceDuration.Text = FormatDuration(returnRecord.AbsenceMinutes)
            lblStatus.Text = "تم تسجيل الرجوع بنجاح الساعة " & returnRecord.ReturnTime.ToString("hh:mm tt")
            lblStatus.ForeColor = Color.FromArgb(0, 125, 85)
            lblStatus.BackColor = Color.FromArgb(230, 248, 240)
            btnRegisterReturn.Enabled = False
            ' Disabling the button and dropping the selection means a fresh search is required
            ' before another registration.
            _selectedOutsideRecord = Nothing
            MessageBox.Show("تم تسجيل رجوع الطالب بنجاح." & vbCrLf & vbCrLf & "الطالب: " & returnRecord.StudentName & vbCrLf & "وقت الرجوع: " & returnRecord.ReturnTime.ToString("hh:mm tt") & vbCrLf & "مدة الغياب: " & FormatDuration(returnRecord.AbsenceMinutes), "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Selecting the search text lets the operator type the next permit or ID straight over
            ' it.
            txtSearch.SelectAll()
            txtSearch.Focus()
        Catch ex As Exception
            ' Repository failures are shown with their own message. The selection and button are
            ' left unchanged, so the operator can retry.
            MessageBox.Show(ex.Message, "تعذر تسجيل الرجوع", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Negative minutes are clamped to zero, then split into hours and minutes with integer
    ''' division and Mod. For example, 45 gives "45 دقيقة", 120 gives "2 ساعة", 135 gives "2 ساعة
    ''' و15 دقيقة", and -5 gives "0 دقيقة".
    ''' </summary>
    Private Function FormatDuration(ByVal totalMinutes As Integer) As String
        totalMinutes = Math.Max(0, totalMinutes)
        Dim hours = totalMinutes \ 60
        Dim minutes = totalMinutes Mod 60
        If hours <= 0 Then Return minutes.ToString() & " دقيقة"
        If minutes <= 0 Then Return hours.ToString() & " ساعة"
        Return hours.ToString() & " ساعة و" & minutes.ToString() & " دقيقة"
    End Function

    Private Sub btnClear_Click(sender As Object, e As EventArgs)
        ResetScreen()
    End Sub

    ''' <summary>
    ''' Clears both text boxes, restores the first return method (guarded against an empty list) and
    ''' resets the card. Focus then returns to the search box.
    ''' </summary>
    Private Sub ResetScreen()
        txtSearch.Clear()
        txtNotes.Clear()
        If cmbReturnMethod.Items.Count > 0 Then cmbReturnMethod.SelectedIndex = 0
        ResetStudentCard()
        txtSearch.Focus()
    End Sub

    ''' <summary>
    ''' These texts and colours must match the initial values set in BuildStudentCard, so the card
    ''' looks the same after a reset as on first display.
    ''' </summary>
    Private Sub ResetStudentCard()
        _selectedOutsideRecord = Nothing
        lblStudentName.Text = "لم يتم اختيار طالب"
        lblStudentDetails.Text = "الصف: -   |   الفصل: -"
        lblPermitNumber.Text = "-"
        lblExitTime.Text = "-"
        lblAbsenceDuration.Text = "-"
        lblStatus.Text = "ابحث عن الطالب لعرض إذن الخروج المفتوح"
        lblStatus.ForeColor = Color.FromArgb(95, 105, 120)
        lblStatus.BackColor = Color.FromArgb(241, 244, 248)
        btnRegisterReturn.Enabled = False
    End Sub

    Private Sub btnBack_Click(sender As Object, e As EventArgs)
        Close()
    End Sub

    Private Sub FrmStudentPermitReturn_KeyDown(sender As Object, e As KeyEventArgs)
        ' Escape closes the form from any focused control because KeyPreview is on.
        If e.KeyCode = Keys.Escape Then Close()
    End Sub
End Class
