' Shows a borderless dialog that adds a teacher to the Teachers table or edits an existing row.
' Edit mode comes from the public Edit fields, set directly or through LoadTeacherForEdit before
' the form loads. Load builds every control in code, then fills or clears the four text boxes.
' Save validates the input and calls AddTeacher or UpdateTeacher; each opens its own connection,
' rejects a national ID already held by another active teacher, then writes. The header panel and
' the title label share three mouse handlers and two fields so the user can drag the window.
Imports System.Data.SqlClient

Public Class FrmTeacherEditor

    ''' <summary>
    ''' Read twice: once in Load to choose prefill or clear, and again in Save to choose UPDATE or
    ''' INSERT, so it must be set before the form is shown.
    ''' </summary>
    Public IsEditMode As Boolean = False
    ''' <summary>
    ''' Identifies the row to UPDATE and the row to exclude from the duplicate check; its default of
    ''' 0 is only read in edit mode.
    ''' </summary>
    Public EditTeacherID As Integer = 0
    Public EditNationalID As String = ""
    Public EditFullName As String = ""
    Public EditPhoneNumber As String = ""
    Public EditSpecialization As String = ""

    Private pnlHeader As Panel
    Private lblTitle As Label
    Private btnClose As Button

    Private lblNationalID As Label
    Private txtNationalID As TextBox

    Private lblFullName As Label
    Private txtFullName As TextBox

    Private lblPhoneNumber As Label
    Private txtPhoneNumber As TextBox

    Private lblSpecialization As Label
    Private txtSpecialization As TextBox

    Private btnSave As Button
    Private btnCancel As Button

    ''' <summary>
    ''' Drag state shared by the three Header_ handlers: the flag is set by a left-button press, and
    ''' the point is where that press landed, relative to the pressed control.
    ''' </summary>
    Private mouseDownFlag As Boolean = False
    Private mouseStartPoint As Point

    ''' <summary>
    ''' BuildModernForm must run first because every control field stays Nothing until it creates
    ''' them.
    ''' </summary>
    Private Sub FrmTeacherEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        BuildModernForm()

        If IsEditMode Then
            Me.Text = "تعديل معلم"
            lblTitle.Text = "تعديل معلم"

            txtNationalID.Text = EditNationalID
            txtFullName.Text = EditFullName
            txtPhoneNumber.Text = EditPhoneNumber
            txtSpecialization.Text = EditSpecialization
        Else
            Me.Text = "إضافة معلم جديد"
            lblTitle.Text = "إضافة معلم جديد"

            txtNationalID.Clear()
            txtFullName.Clear()
            txtPhoneNumber.Clear()
            txtSpecialization.Clear()
        End If

        txtNationalID.Focus()
    End Sub

    ''' <summary>
    ''' Builds the whole layout by hand; with RightToLeftLayout off, Left values are measured from
    ''' the left edge even though the form is right-to-left.
    ''' </summary>
    Private Sub BuildModernForm()
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.Manual
        Me.Width = 400
        Me.Height = 230
        ' Centers the window on the primary working area using the starting 230 height; for a
        ' 1920x1040 area, Left is (1920-400)/2 = 760 and Top is (1040-230)/2-50 = 355. The height
        ' grows later without recentering.
        Me.Left = CInt((Screen.PrimaryScreen.WorkingArea.Width - Me.Width) / 2)
        Me.Top = CInt((Screen.PrimaryScreen.WorkingArea.Height - Me.Height) / 2) - 50

        Me.BackColor = Color.White
        Me.RightToLeft = Windows.Forms.RightToLeft.Yes
        Me.RightToLeftLayout = False
        Me.Font = New Font("Cairo", 9, FontStyle.Regular)
        ' Starts as None so the form stays open until a Save or Cancel handler sets a result.
        Me.DialogResult = Windows.Forms.DialogResult.None

        ' The gray outer panel shows through a 1-pixel gap around the white inner panel, drawing a
        ' border. The anchors on all four sides let both panels stretch when Me.Height is reset at
        ' the end.
        Dim pnlMainOuter As New Panel()
        pnlMainOuter.Left = 0
        pnlMainOuter.Top = 0
        pnlMainOuter.Width = Me.Width
        pnlMainOuter.Height = Me.Height
        pnlMainOuter.BackColor = Color.FromArgb(230, 235, 242)
        pnlMainOuter.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Me.Controls.Add(pnlMainOuter)

        Dim pnlMain As New Panel()
        pnlMain.Left = 1
        pnlMain.Top = 1
        pnlMain.Width = Me.Width - 2
        pnlMain.Height = Me.Height - 2
        pnlMain.BackColor = Color.White
        pnlMain.RightToLeft = Windows.Forms.RightToLeft.No
        pnlMain.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        pnlMainOuter.Controls.Add(pnlMain)

        pnlHeader = New Panel()
        pnlHeader.Left = 0
        pnlHeader.Top = 0
        pnlHeader.Width = pnlMain.Width
        pnlHeader.Height = 58
        pnlHeader.BackColor = Color.FromArgb(35, 45, 65)
        pnlHeader.RightToLeft = Windows.Forms.RightToLeft.Yes
        pnlHeader.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlMain.Controls.Add(pnlHeader)
        ' The title label covers most of the header and would take its mouse events, so the same
        ' drag handlers are attached to both controls.
        AddHandler pnlHeader.MouseDown, AddressOf Header_MouseDown
        AddHandler pnlHeader.MouseMove, AddressOf Header_MouseMove
        AddHandler pnlHeader.MouseUp, AddressOf Header_MouseUp

        lblTitle = New Label()
        lblTitle.Left = 60
        lblTitle.Top = 0
        lblTitle.Width = pnlHeader.Width - 120
        lblTitle.Height = pnlHeader.Height
        lblTitle.Text = "إضافة معلم جديد"
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        lblTitle.ForeColor = Color.White
        lblTitle.Font = New Font("Cairo", 14, FontStyle.Bold)
        lblTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlHeader.Controls.Add(lblTitle)
        AddHandler lblTitle.MouseDown, AddressOf Header_MouseDown
        AddHandler lblTitle.MouseMove, AddressOf Header_MouseMove
        AddHandler lblTitle.MouseUp, AddressOf Header_MouseUp

        ' With the layout not mirrored, Left 12 places the close button at the header's left edge.
        ' It shares btnCancel_Click, so closing it this way also returns Cancel.
        btnClose = New Button()
        btnClose.Text = "×"
        btnClose.Width = 38
        btnClose.Height = 34
        btnClose.Left = 12
        btnClose.Top = 12
        btnClose.FlatStyle = FlatStyle.Flat
        btnClose.FlatAppearance.BorderSize = 0
        btnClose.BackColor = Color.FromArgb(35, 45, 65)
        btnClose.ForeColor = Color.White
        btnClose.Font = New Font("Arial", 15, FontStyle.Bold)
        btnClose.Cursor = Cursors.Hand
        btnClose.DialogResult = Windows.Forms.DialogResult.None
        pnlHeader.Controls.Add(btnClose)
        AddHandler btnClose.Click, AddressOf btnCancel_Click

        ' pnlMain is 398 wide, so inputRightX = 398-35-340 = 23 is the x position. inputLeftX
        ' (340) is passed as the width, so every label and box spans x 23 to 363.
        Dim contentW As Integer = 340
        Dim gap As Integer = 35
        Dim inputRightX As Integer = pnlMain.Width - gap - contentW
        Dim inputLeftX As Integer = contentW
        Dim labelRightX As Integer = inputRightX
        Dim labelLeftX As Integer = inputLeftX
        Dim labelH As Integer = 22
        Dim boxH As Integer = 31

        ' Running vertical cursor: each label advances it by 24 and each box by 39, giving box
        ' tops of 99, 162, 225 and 288.
        Dim y As Integer = 75

        lblNationalID = CreateLabel("رقم الهوية", labelRightX, y, labelLeftX, labelH)
        pnlMain.Controls.Add(lblNationalID)
        y += 24

        txtNationalID = CreateTextBox(inputRightX, y, inputLeftX, boxH)
        ' MaxLength 10 only limits typing, so Save's length check still rejects shorter input.
        txtNationalID.MaxLength = 10
        txtNationalID.RightToLeft = Windows.Forms.RightToLeft.No
        txtNationalID.TextAlign = HorizontalAlignment.Center
        pnlMain.Controls.Add(txtNationalID)
        y += 39

        lblFullName = CreateLabel("اسم المعلم", labelRightX, y, labelLeftX, labelH)
        pnlMain.Controls.Add(lblFullName)
        y += 24

        txtFullName = CreateTextBox(inputRightX, y, inputLeftX, boxH)
        ' The name and specialization boxes stay right-to-left for Arabic text, while the ID and
        ' phone boxes are left-to-right for digits.
        txtFullName.RightToLeft = Windows.Forms.RightToLeft.Yes
        txtFullName.TextAlign = HorizontalAlignment.Center
        pnlMain.Controls.Add(txtFullName)
        y += 39

        lblPhoneNumber = CreateLabel("رقم الجوال", labelRightX, y, labelLeftX, labelH)
        pnlMain.Controls.Add(lblPhoneNumber)
        y += 24

        txtPhoneNumber = CreateTextBox(inputRightX, y, inputLeftX, boxH)
        txtPhoneNumber.MaxLength = 10
        txtPhoneNumber.RightToLeft = Windows.Forms.RightToLeft.No
        txtPhoneNumber.TextAlign = HorizontalAlignment.Center
        pnlMain.Controls.Add(txtPhoneNumber)
        y += 39

        lblSpecialization = CreateLabel("التخصص", labelRightX, y, labelLeftX, labelH)
        pnlMain.Controls.Add(lblSpecialization)
        y += 24

        txtSpecialization = CreateTextBox(inputRightX, y, inputLeftX, boxH)
        txtSpecialization.RightToLeft = Windows.Forms.RightToLeft.Yes
        txtSpecialization.TextAlign = HorizontalAlignment.Center
        pnlMain.Controls.Add(txtSpecialization)

        btnSave = New Button()
        btnSave.Text = "حفظ"
        btnSave.Width = 145
        btnSave.Height = 38
        ' Right-aligns Save with the boxes: 23+340-145 = 218, ending at 363. Cancel then sits at
        ' 218-160 = 58, leaving a 15-pixel gap between the buttons.
        btnSave.Left = inputRightX + inputLeftX - 145
        btnSave.Top = y + 49
        btnSave.FlatStyle = FlatStyle.Flat
        btnSave.FlatAppearance.BorderSize = 0
        btnSave.BackColor = Color.FromArgb(0, 150, 90)
        btnSave.ForeColor = Color.White
        btnSave.Font = New Font("Cairo", 10, FontStyle.Bold)
        btnSave.Cursor = Cursors.Hand
        btnSave.DialogResult = Windows.Forms.DialogResult.None
        pnlMain.Controls.Add(btnSave)
        AddHandler btnSave.Click, AddressOf btnSave_Click

        btnCancel = New Button()
        btnCancel.Text = "إلغاء"
        btnCancel.Width = 145
        btnCancel.Height = 38
        btnCancel.Left = btnSave.Left - 160
        btnCancel.Top = btnSave.Top
        btnCancel.FlatStyle = FlatStyle.Flat
        btnCancel.FlatAppearance.BorderSize = 0
        btnCancel.BackColor = Color.FromArgb(120, 120, 120)
        btnCancel.ForeColor = Color.White
        btnCancel.Font = New Font("Cairo", 10, FontStyle.Bold)
        btnCancel.Cursor = Cursors.Hand
        btnCancel.DialogResult = Windows.Forms.DialogResult.None
        pnlMain.Controls.Add(btnCancel)
        AddHandler btnCancel.Click, AddressOf btnCancel_Click
        ' Sizes the form to the content: btnSave.Top is 288+49 = 337 and its bottom is 375, so the
        ' height becomes 399. The anchored panels stretch to match.
        Me.Height = btnSave.Bottom + 24
    End Sub

    ''' <summary>
    ''' Labels are fixed-size and left-to-right with right-aligned text, so each caption sits
    ''' against the right end of the box below it.
    ''' </summary>
    Private Function CreateLabel(textValue As String, x As Integer, y As Integer, w As Integer, h As Integer) As Label
        Return New Label() With {
            .AutoSize = False,
            .Text = textValue,
            .Left = x,
            .Top = y,
            .Width = w,
            .Height = h,
            .RightToLeft = Windows.Forms.RightToLeft.No,
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Cairo", 9, FontStyle.Bold),
            .ForeColor = Color.FromArgb(35, 45, 65),
            .BackColor = Color.White
        }
    End Function

    Private Function CreateTextBox(x As Integer, y As Integer, w As Integer, h As Integer) As TextBox
        Return New TextBox() With {
            .Left = x,
            .Top = y,
            .Width = w,
            .Height = h,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Cairo", 9, FontStyle.Regular),
            .TextAlign = HorizontalAlignment.Center
        }
    End Function

    ''' <summary>
    ''' Checks fields top to bottom and stops at the first failure with a warning and focus on that
    ''' box. No database call happens until all checks pass. Lengths are measured after Trim, and
    ''' only length is tested, not whether the characters are digits.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        If txtNationalID.Text.Trim() = "" Then
            AppMsg.Warning("فضلاً أدخل رقم الهوية")
            txtNationalID.Focus()
            Return
        End If

        If txtNationalID.Text.Trim().Length <> 10 Then
            AppMsg.Warning("رقم الهوية يجب أن يكون 10 أرقام")
            txtNationalID.Focus()
            Return
        End If

        If txtFullName.Text.Trim() = "" Then
            AppMsg.Warning("فضلاً أدخل اسم المعلم")
            txtFullName.Focus()
            Return
        End If

        If txtPhoneNumber.Text.Trim() = "" Then
            AppMsg.Warning("فضلاً أدخل رقم الجوال")
            txtPhoneNumber.Focus()
            Return
        End If

        If txtPhoneNumber.Text.Trim().Length <> 10 Then
            AppMsg.Warning("رقم الجوال يجب أن يكون 10 أرقام")
            txtPhoneNumber.Focus()
            Return
        End If

        If txtSpecialization.Text.Trim() = "" Then
            AppMsg.Warning("فضلاً أدخل التخصص")
            txtSpecialization.Focus()
            Return
        End If

        ' Values are trimmed again before being passed on. The form closes with OK only when the
        ' write returns True; on a duplicate or an error it stays open with the input intact.
        If IsEditMode Then
            If UpdateTeacher(EditTeacherID,
                             txtNationalID.Text.Trim(),
                             txtFullName.Text.Trim(),
                             txtPhoneNumber.Text.Trim(),
                             txtSpecialization.Text.Trim()) Then

                AppMsg.Success("تم تعديل بيانات المعلم بنجاح")

                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Else
            If AddTeacher(txtNationalID.Text.Trim(),
                          txtFullName.Text.Trim(),
                          txtPhoneNumber.Text.Trim(),
                          txtSpecialization.Text.Trim()) Then

                AppMsg.Success("تم حفظ بيانات المعلم بنجاح")

                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the duplicate check and the insert on one connection. Only rows with IsActive = 1
    ''' count, so an inactive row with the same ID does not block the insert. An early Return still
    ''' disposes the connection through Using. Any exception is shown and turned into False.
    ''' </summary>
    Private Function AddTeacher(nationalID As String, fullName As String, phoneNumber As String, specialization As String) As Boolean
        Try
            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()

                Dim checkQuery As String =
                    "SELECT COUNT(*) FROM Teachers " &
                    "WHERE NationalID = @NationalID AND IsActive = 1"

                Using checkCmd As New SqlCommand(checkQuery, conn)
                    checkCmd.Parameters.AddWithValue("@NationalID", nationalID)

                    ' COUNT(*) always yields one value, so ExecuteScalar is never empty here.
                    Dim exists As Integer = Convert.ToInt32(checkCmd.ExecuteScalar())

                    If exists > 0 Then
                        AppMsg.Warning("رقم الهوية مسجل مسبقاً لمعلم آخر")
                        Return False
                    End If
                End Using

                ' The new row is created active, and both timestamps come from the database server
                ' clock.
                Dim query As String =
                    "INSERT INTO Teachers " &
                    "(NationalID, FullName, PhoneNumber, Specialization, IsActive, CreatedAt, UpdatedAt) " &
                    "VALUES (@NationalID, @FullName, @PhoneNumber, @Specialization, 1, GETDATE(), GETDATE())"

                Using cmd As New SqlCommand(query, conn)
                    cmd.Parameters.AddWithValue("@NationalID", nationalID)
                    cmd.Parameters.AddWithValue("@FullName", fullName)
                    cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)
                    cmd.Parameters.AddWithValue("@Specialization", specialization)

                    cmd.ExecuteNonQuery()
                End Using
            End Using

            Return True

        Catch ex As Exception
            AppMsg.Error("خطأ أثناء حفظ بيانات المعلم:" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like AddTeacher, but the duplicate check skips the edited row itself. For example, if
    ''' teacher 7 keeps its own national ID, the count excludes row 7 and returns 0, so the save is
    ''' allowed.
    ''' </summary>
    Private Function UpdateTeacher(teacherID As Integer,
                                   nationalID As String,
                                   fullName As String,
                                   phoneNumber As String,
                                   specialization As String) As Boolean
        Try
            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()

                Dim checkQuery As String =
                    "SELECT COUNT(*) FROM Teachers " &
                    "WHERE NationalID = @NationalID " &
                    "AND TeacherID <> @TeacherID " &
                    "AND IsActive = 1"

                Using checkCmd As New SqlCommand(checkQuery, conn)
                    checkCmd.Parameters.AddWithValue("@NationalID", nationalID)
                    checkCmd.Parameters.AddWithValue("@TeacherID", teacherID)

                    Dim exists As Integer = Convert.ToInt32(checkCmd.ExecuteScalar())

                    If exists > 0 Then
                        AppMsg.Warning("رقم الهوية مسجل مسبقاً لمعلم آخر")
                        Return False
                    End If
                End Using

                ' IsActive and CreatedAt are left unchanged. The affected-row count is not read,
                ' so True means only that the statement ran without an exception.
                Dim query As String =
                    "UPDATE Teachers SET " &
                    "NationalID = @NationalID, " &
                    "FullName = @FullName, " &
                    "PhoneNumber = @PhoneNumber, " &
                    "Specialization = @Specialization, " &
                    "UpdatedAt = GETDATE() " &
                    "WHERE TeacherID = @TeacherID"

                Using cmd As New SqlCommand(query, conn)
                    cmd.Parameters.AddWithValue("@TeacherID", teacherID)
                    cmd.Parameters.AddWithValue("@NationalID", nationalID)
                    cmd.Parameters.AddWithValue("@FullName", fullName)
                    cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)
                    cmd.Parameters.AddWithValue("@Specialization", specialization)

                    cmd.ExecuteNonQuery()
                End Using
            End Using

            Return True

        Catch ex As Exception
            AppMsg.Error("خطأ أثناء تعديل بيانات المعلم:" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only stores the values. Load copies them into the text boxes once, so this must be called
    ''' before the form loads for the prefill to appear.
    ''' </summary>
    Public Sub LoadTeacherForEdit(teacherID As Integer,
                                  nationalID As String,
                                  fullName As String,
                                  phoneNumber As String,
                                  specialization As String)
        IsEditMode = True
        EditTeacherID = teacherID
        EditNationalID = nationalID
        EditFullName = fullName
        EditPhoneNumber = phoneNumber
        EditSpecialization = specialization
    End Sub

    ''' <summary>
    ''' Setting DialogResult before Close lets a ShowDialog caller tell a cancel apart from a
    ''' successful save.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs)
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Only the left button starts a drag; other buttons leave the flag unchanged.
    ''' </summary>
    Private Sub Header_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            mouseDownFlag = True
            mouseStartPoint = e.Location
        End If
    End Sub

    ''' <summary>
    ''' The pressed control keeps the mouse and moves with the form, so the offset stays relative to
    ''' the same origin. For example, a press at (100,20) followed by a move to (110,25) shifts the
    ''' form by (10,5), putting the cursor back over (100,20).
    ''' </summary>
    Private Sub Header_MouseMove(sender As Object, e As MouseEventArgs)
        If mouseDownFlag Then
            Me.Left += (e.X - mouseStartPoint.X)
            Me.Top += (e.Y - mouseStartPoint.Y)
        End If
    End Sub

    ''' <summary>
    ''' Any button release ends the drag, including one that never started it.
    ''' </summary>
    Private Sub Header_MouseUp(sender As Object, e As MouseEventArgs)
        mouseDownFlag = False
    End Sub

End Class
