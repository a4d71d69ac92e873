' Provides a borderless dialog for adding a student contact or editing an existing one in the
' WhatsAppContacts table. For a new record the caller shows the form as is. For an edit it first
' calls LoadStudentForEdit, and the Load handler copies the stored values into the text boxes
' after BuildModernForm has created them. Saving validates each field in turn and converts the
' guardian phone to a 12-digit form starting with 9665. It then runs AddStudent or UpdateStudent,
' and each of these checks for a duplicate national ID before writing. The form closes with OK
' only when the write succeeds; cancel and the header × close with Cancel, and dragging the header
' moves the window.
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Edit-mode state lives in public fields that must be set before the form loads; the controls
''' those fields fill are created in code by BuildModernForm at load time.
''' </summary>
Public Class FrmStudentEditor

    ' =========================================================
    '   متغيرات تعديل الطالب
    ' =========================================================

    Public IsEditMode As Boolean = False

    ''' <summary>
    ''' Key of the row to update; the default 0 is rejected by UpdateStudent, so edit mode without a
    ''' real ID cannot save.
    ''' </summary>
    Public EditContactID As Integer = 0
    ''' <summary>
    ''' These values are copied into the text boxes only in the Load handler, so changing them after
    ''' the form is shown has no effect.
    ''' </summary>
    Public EditNationalID As String = ""
    Public EditFullName As String = ""
    Public EditGradeName As String = ""
    Public EditClassName As String = ""
    Public EditPhoneNumber As String = ""

    Private Sub FrmStudentEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Must run first: it creates the labels and text boxes that the branches below write to.
        BuildModernForm()

        ' IsEditMode is normally set by LoadStudentForEdit before the form is shown; Load reads it
        ' once.
        If Me.IsEditMode Then
            Me.Text = "تعديل طالب"
            lblTitle.Text = "تعديل طالب"

            txtNationalID.Text = Me.EditNationalID
            txtFullName.Text = Me.EditFullName
            txtGradeName.Text = Me.EditGradeName
            txtClassName.Text = Me.EditClassName
            txtPhoneNumber.Text = Me.EditPhoneNumber
        Else
            Me.Text = "إضافة طالب جديد"
            lblTitle.Text = "إضافة طالب جديد"

            ' Add mode clears the boxes so a new record starts empty.
            txtNationalID.Clear()
            txtFullName.Clear()
            txtGradeName.Clear()
            txtClassName.Clear()
            txtPhoneNumber.Clear()
        End If

        ' Focus starts on the national ID box in both modes, as it is the first field shown and
        ' the first one validated.
        txtNationalID.Focus()

    End Sub


    ''' <summary>
    ''' Builds the whole layout in code. A grey outer panel shows a 1-pixel margin around a white
    ''' inner panel, which acts as a border. Inside are a dark draggable header with a title and
    ''' close button, five label-and-textbox rows, and the save and cancel buttons.
    ''' </summary>
    Private Sub BuildModernForm()

        Me.FormBorderStyle = FormBorderStyle.None
        ' Manual start position lets the Left and Top computed below take effect.
        Me.StartPosition = FormStartPosition.Manual

        Me.Width = 400
        Me.Height = 260

        ' Centers on the primary screen's working area using the current size; for example a
        ' 1920-wide area gives Left = (1920 - 400) / 2 = 760, and Top is raised 50 pixels above
        ' center.
        Me.Left = CInt((Screen.PrimaryScreen.WorkingArea.Width - Me.Width) / 2)
        Me.Top = CInt((Screen.PrimaryScreen.WorkingArea.Height - Me.Height) / 2) - 50

        Me.BackColor = Color.White
        ' Text runs right-to-left, but RightToLeftLayout stays False, so every Left value below is
        ' measured from the left edge.
        Me.RightToLeft = Windows.Forms.RightToLeft.Yes
        Me.RightToLeftLayout = False
        Me.Font = New Font("Cairo", 9, FontStyle.Regular)
        ' None here and on every button means no click closes the form by itself; only the
        ' handlers that set DialogResult and call Close do.
        Me.DialogResult = DialogResult.None

        Dim shadowPanel As New Panel()
        shadowPanel.Left = 0
        shadowPanel.Top = 0
        shadowPanel.Width = Me.Width
        shadowPanel.Height = Me.Height
        shadowPanel.BackColor = Color.FromArgb(230, 235, 242)
        ' Anchored to all sides so this panel and the inner one grow when Me.Height is recomputed
        ' at the end of this method.
        shadowPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(shadowPanel)

        Dim mainPanel As New Panel()
        ' Inset by 1 pixel on each side so the grey panel behind shows as a thin frame.
        mainPanel.Left = 1
        mainPanel.Top = 1
        mainPanel.Width = Me.Width - 2
        mainPanel.Height = Me.Height - 2
        mainPanel.BackColor = Color.White
        ' The inner panel is left-to-right, matching the left-based coordinates used for the field
        ' rows.
        mainPanel.RightToLeft = Windows.Forms.RightToLeft.No
        mainPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        shadowPanel.Controls.Add(mainPanel)

        pnlHeader = New Panel()
        pnlHeader.Left = 0
        pnlHeader.Top = 0
        pnlHeader.Width = mainPanel.Width
        pnlHeader.Height = 58
        pnlHeader.BackColor = Color.FromArgb(35, 45, 65)
        pnlHeader.RightToLeft = Windows.Forms.RightToLeft.Yes
        pnlHeader.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        mainPanel.Controls.Add(pnlHeader)
        ' Header and title both forward mouse events to the same drag handlers, so the window can
        ' be dragged from either.
        AddHandler pnlHeader.MouseDown, AddressOf Header_MouseDown
        AddHandler pnlHeader.MouseMove, AddressOf Header_MouseMove
        AddHandler pnlHeader.MouseUp, AddressOf Header_MouseUp

        lblTitle = New Label()
        ' Title is inset 60 pixels on each side, leaving room for the close button at Left 12.
        lblTitle.Left = 60
        lblTitle.Top = 0
        lblTitle.Width = pnlHeader.Width - 120
        lblTitle.Height = pnlHeader.Height
        lblTitle.Text = "إضافة طالب جديد"
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        lblTitle.ForeColor = Color.White
        lblTitle.Font = New Font("Cairo", 14, FontStyle.Bold)
        lblTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlHeader.Controls.Add(lblTitle)
        AddHandler lblTitle.MouseDown, AddressOf Header_MouseDown
        AddHandler lblTitle.MouseMove, AddressOf Header_MouseMove
        AddHandler lblTitle.MouseUp, AddressOf Header_MouseUp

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
        btnClose.DialogResult = DialogResult.None
        pnlHeader.Controls.Add(btnClose)
        ' The × button reuses the cancel handler, so both close with DialogResult.Cancel.
        AddHandler btnClose.Click, AddressOf btnCancel_Click

        ' =====================================================
        '   الحقول
        ' =====================================================
        Dim fieldWidth As Integer = 340
        Dim startX As Integer = 35
        ' With the inner panel 398 wide, rightX = 398 - 35 - 340 = 23, so each 340-wide field
        ' spans 23 to 363 and leaves a 35-pixel right margin.
        Dim rightX As Integer = mainPanel.Width - startX - fieldWidth

        Dim labelX As Integer = rightX
        Dim textX As Integer = rightX

        Dim labelWidth As Integer = fieldWidth
        Dim textWidth As Integer = fieldWidth

        Dim labelHeight As Integer = 22
        Dim textHeight As Integer = 31

        ' Rows are rowGap apart; each label sits at its row top and its text box 24 pixels lower,
        ' so the fifth row (phone) has its label at 75 + 252 = 327 and its box at 351.
        Dim startY As Integer = 75
        Dim rowGap As Integer = 63

        lblNationalID = CreateLabel("رقم الهوية", labelX, startY, labelWidth, labelHeight)
        mainPanel.Controls.Add(lblNationalID)

        txtNationalID = CreateTextBox(textX, startY + 24, textWidth, textHeight)
        ' Ten characters matches the exact length btnSave_Click requires for the national ID.
        txtNationalID.MaxLength = 10
        txtNationalID.RightToLeft = Windows.Forms.RightToLeft.No
        txtNationalID.TextAlign = HorizontalAlignment.Center
        mainPanel.Controls.Add(txtNationalID)

        lblFullName = CreateLabel("اسم الطالب", labelX, startY + rowGap, labelWidth, labelHeight)
        mainPanel.Controls.Add(lblFullName)

        txtFullName = CreateTextBox(textX, startY + rowGap + 24, textWidth, textHeight)
        txtFullName.RightToLeft = Windows.Forms.RightToLeft.Yes
        txtFullName.TextAlign = HorizontalAlignment.Center
        mainPanel.Controls.Add(txtFullName)

        lblGradeName = CreateLabel("الصف", labelX, startY + rowGap * 2, labelWidth, labelHeight)
        mainPanel.Controls.Add(lblGradeName)

        txtGradeName = CreateTextBox(textX, startY + rowGap * 2 + 24, textWidth, textHeight)
        txtGradeName.RightToLeft = Windows.Forms.RightToLeft.Yes
        txtGradeName.TextAlign = HorizontalAlignment.Center
        mainPanel.Controls.Add(txtGradeName)

        lblClassName = CreateLabel("الفصل", labelX, startY + rowGap * 3, labelWidth, labelHeight)
        mainPanel.Controls.Add(lblClassName)

        txtClassName = CreateTextBox(textX, startY + rowGap * 3 + 24, textWidth, textHeight)
        txtClassName.RightToLeft = Windows.Forms.RightToLeft.Yes
        txtClassName.TextAlign = HorizontalAlignment.Center
        mainPanel.Controls.Add(txtClassName)

        lblPhoneNumber = CreateLabel("جوال ولي الأمر", labelX, startY + rowGap * 4, labelWidth, labelHeight)
        mainPanel.Controls.Add(lblPhoneNumber)

        txtPhoneNumber = CreateTextBox(textX, startY + rowGap * 4 + 24, textWidth, textHeight)
        ' Fourteen characters fits the longest prefixed form the normalizer handles, such as 00966
        ' followed by nine digits.
        txtPhoneNumber.MaxLength = 14
        txtPhoneNumber.RightToLeft = Windows.Forms.RightToLeft.No
        txtPhoneNumber.TextAlign = HorizontalAlignment.Center
        mainPanel.Controls.Add(txtPhoneNumber)

        ' =====================================================
        '   الأزرار
        ' =====================================================
        btnSave = New Button()
        btnSave.Text = "حفظ"
        btnSave.Width = 145
        btnSave.Height = 38
        ' Right-aligned with the same 35-pixel margin: 398 - 145 - 35 = 218; cancel then sits 160
        ' to its left, at 58.
        btnSave.Left = mainPanel.Width - btnSave.Width - 35
        ' Placed one row-step below the phone row: 75 + 63 * 5 + 11 = 401.
        btnSave.Top = startY + rowGap * 5 + 11
        btnSave.FlatStyle = FlatStyle.Flat
        btnSave.FlatAppearance.BorderSize = 0
        btnSave.BackColor = Color.FromArgb(0, 150, 90)
        btnSave.ForeColor = Color.White
        btnSave.Font = New Font("Cairo", 10, FontStyle.Bold)
        btnSave.Cursor = Cursors.Hand
        btnSave.DialogResult = DialogResult.None
        mainPanel.Controls.Add(btnSave)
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
        btnCancel.DialogResult = DialogResult.None
        mainPanel.Controls.Add(btnCancel)
        AddHandler btnCancel.Click, AddressOf btnCancel_Click
        ' Final height comes from the buttons: bottom 401 + 38 = 439, plus 24 gives 463, replacing
        ' the 260 set earlier; the all-side anchors stretch both panels to match.
        Me.Height = btnSave.Bottom + 24

    End Sub

    ''' <summary>
    ''' Builds a fixed-size bold label; it is left-to-right with MiddleRight alignment, so the
    ''' captions sit against the right edge of their row.
    ''' </summary>
    Private Function CreateLabel(ByVal textValue As String,
                                 ByVal x As Integer,
                                 ByVal y As Integer,
                                 ByVal w As Integer,
                                 ByVal h As Integer) As Label
        Dim lbl As New Label()
        lbl.AutoSize = False
        lbl.Text = textValue
        lbl.Left = x
        lbl.Top = y
        lbl.Width = w
        lbl.Height = h
        lbl.RightToLeft = Windows.Forms.RightToLeft.No
        lbl.TextAlign = ContentAlignment.MiddleRight
        lbl.Font = New Font("Cairo", 9, FontStyle.Bold)
        lbl.ForeColor = Color.FromArgb(35, 45, 65)
        lbl.BackColor = Color.White
        Return lbl
    End Function

    ''' <summary>
    ''' Builds a single-border box at the given position; callers then set RightToLeft and MaxLength
    ''' per field.
    ''' </summary>
    Private Function CreateTextBox(ByVal x As Integer,
                                   ByVal y As Integer,
                                   ByVal w As Integer,
                                   ByVal h As Integer) As TextBox
        Dim txt As New TextBox()
        txt.Left = x
        txt.Top = y
        txt.Width = w
        txt.Height = h
        txt.BorderStyle = BorderStyle.FixedSingle
        txt.Font = New Font("Cairo", 9, FontStyle.Regular)
        txt.TextAlign = HorizontalAlignment.Center
        Return txt
    End Function

    ''' <summary>
    ''' Validates fields in screen order and stops at the first failure, focusing that box and
    ''' leaving the form open; every check trims first, so whitespace-only input counts as empty.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs)

        If txtNationalID.Text.Trim() = "" Then
            AppMsg.Warning("فضلاً أدخل رقم الهوية")
            txtNationalID.Focus()
            Exit Sub
        End If

        ' Only the trimmed length is checked here; any ten characters pass this step.
        If txtNationalID.Text.Trim().Length <> 10 Then
            AppMsg.Warning("رقم الهوية يجب أن يكون 10 أرقام")
            txtNationalID.Focus()
            Exit Sub
        End If

        If txtFullName.Text.Trim() = "" Then
            AppMsg.Warning("فضلاً أدخل اسم الطالب")
            txtFullName.Focus()
            Exit Sub
        End If

        If txtGradeName.Text.Trim() = "" Then
            AppMsg.Warning("فضلاً أدخل الصف")
            txtGradeName.Focus()
            Exit Sub
        End If

        If txtClassName.Text.Trim() = "" Then
            AppMsg.Warning("فضلاً أدخل الفصل")
            txtClassName.Focus()
            Exit Sub
        End If

        If txtPhoneNumber.Text.Trim() = "" Then
            AppMsg.Warning("فضلاً أدخل جوال ولي الأمر")
            txtPhoneNumber.Focus()
            Exit Sub
        End If

        ' The phone is normalized before its format check. Inputs like 0501234567 or +966 50 123
        ' 4567 both become 966501234567, which is 12 long and starts with 9665.
        Dim normalizedPhone As String = NormalizeSaudiPhone(txtPhoneNumber.Text.Trim())

        If normalizedPhone.Length <> 12 OrElse Not normalizedPhone.StartsWith("9665") Then
            AppMsg.Warning("صيغة رقم الجوال غير صحيحة. أدخل الرقم مثل 05xxxxxxxx أو 9665xxxxxxxx")
            txtPhoneNumber.Focus()
            Exit Sub
        End If

        ' The box is overwritten with the normalized number before saving, so it stays shown even
        ' if the database write then fails.
        txtPhoneNumber.Text = normalizedPhone

        ' The form closes with OK only when the chosen write returns True; on False the helper has
        ' already shown its own message and the dialog stays open for correction.
        If Me.IsEditMode Then

            If UpdateStudent(Me.EditContactID,
                             txtNationalID.Text.Trim(),
                             txtFullName.Text.Trim(),
                             txtGradeName.Text.Trim(),
                             txtClassName.Text.Trim(),
                             normalizedPhone) Then

                AppMsg.Success("تم تعديل بيانات الطالب بنجاح")

                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If

        Else

            If AddStudent(txtNationalID.Text.Trim(),
                          txtFullName.Text.Trim(),
                          txtGradeName.Text.Trim(),
                          txtClassName.Text.Trim(),
                          normalizedPhone) Then

                AppMsg.Success("تم حفظ بيانات الطالب بنجاح")

                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Uses one connection for both the duplicate check and the insert. Returns False after a
    ''' warning if the national ID already exists anywhere in the table. Returns False after showing
    ''' the exception message if any database step throws.
    ''' </summary>
    Private Function AddStudent(ByVal nationalID As String,
                                ByVal fullName As String,
                                ByVal gradeName As String,
                                ByVal className As String,
                                ByVal phoneNumber As String) As Boolean
        Try

            Using cn As New SqlConnection(ConnectionString)
                cn.Open()

                Dim chk As String =
                    "SELECT COUNT(*) FROM WhatsAppContacts WHERE NationalID = @NationalID"

                Using cmdChk As New SqlCommand(chk, cn)
                    cmdChk.Parameters.AddWithValue("@NationalID", nationalID)

                    ' COUNT(*) always yields one row, so ExecuteScalar returns a number here.
                    Dim cnt As Integer = Convert.ToInt32(cmdChk.ExecuteScalar())

                    If cnt > 0 Then
                        AppMsg.Warning("رقم الهوية مسجل مسبقاً لطالب آخر")
                        Return False
                    End If
                End Using

                ' Besides the entered fields, the insert sets HasOptIn and IsActive to 1,
                ' HasWhatsAppInteraction to 0, CreatedDate to the server's current time, and a
                ' fixed opt-in status text. GroupName is filled with the grade and City with the
                ' class.
                Dim sql As String =
                "INSERT INTO WhatsAppContacts " &
                "(FullName, PhoneNumber, GroupName, City, HasOptIn, IsActive, CreatedDate, " &
                "HasWhatsAppInteraction, OptInStatus, NationalID, GradeName, ClassName) " &
                "VALUES " &
                "(@FullName, @PhoneNumber, @GroupName, @City, 1, 1, GETDATE(), " &
                "0, N'مشترك', @NationalID, @GradeName, @ClassName)"

                Using cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@FullName", fullName)
                    cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)
                    cmd.Parameters.AddWithValue("@GroupName", gradeName)
                    cmd.Parameters.AddWithValue("@City", className)
                    cmd.Parameters.AddWithValue("@NationalID", nationalID)
                    cmd.Parameters.AddWithValue("@GradeName", gradeName)
                    cmd.Parameters.AddWithValue("@ClassName", className)

                    cmd.ExecuteNonQuery()
                End Using

            End Using

            Return True

        Catch ex As Exception
            AppMsg.[Error]("خطأ أثناء حفظ بيانات الطالب:" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rejects a non-positive ID before opening a connection, then checks that no other row holds
    ''' the national ID; excluding the row's own ContactID lets a student keep an unchanged ID.
    ''' </summary>
    Private Function UpdateStudent(ByVal contactID As Integer,
                                   ByVal nationalID As String,
                                   ByVal fullName As String,
                                   ByVal gradeName As String,
                                   ByVal className As String,
                                   ByVal phoneNumber As String) As Boolean
        Try

            If contactID <= 0 Then
                AppMsg.Warning("رقم الطالب ContactID غير صحيح، لا يمكن التعديل.")
                Return False
            End If

            Using cn As New SqlConnection(ConnectionString)
                cn.Open()

                Dim chk As String =
                "SELECT COUNT(*) FROM WhatsAppContacts " &
                "WHERE NationalID = @NationalID AND ContactID <> @ContactID"

                Using cmdChk As New SqlCommand(chk, cn)
                    cmdChk.Parameters.AddWithValue("@NationalID", nationalID)
                    cmdChk.Parameters.AddWithValue("@ContactID", contactID)

                    Dim cnt As Integer = Convert.ToInt32(cmdChk.ExecuteScalar())

                    If cnt > 0 Then
                        AppMsg.Warning("رقم الهوية مسجل مسبقاً لطالب آخر")
                        Return False
                    End If
                End Using

                ' Only the editable fields and their GroupName and City copies are written; opt-in
                ' flags, IsActive and CreatedDate keep their stored values.
                Dim sql As String =
                "UPDATE WhatsAppContacts SET " &
                "NationalID = @NationalID, " &
                "FullName = @FullName, " &
                "GradeName = @GradeName, " &
                "ClassName = @ClassName, " &
                "PhoneNumber = @PhoneNumber, " &
                "GroupName = @GroupName, " &
                "City = @City " &
                "WHERE ContactID = @ContactID"

                Using cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@ContactID", contactID)
                    cmd.Parameters.AddWithValue("@NationalID", nationalID)
                    cmd.Parameters.AddWithValue("@FullName", fullName)
                    cmd.Parameters.AddWithValue("@GradeName", gradeName)
                    cmd.Parameters.AddWithValue("@ClassName", className)
                    cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)
                    cmd.Parameters.AddWithValue("@GroupName", gradeName)
                    cmd.Parameters.AddWithValue("@City", className)

                    ' Zero affected rows means no row matched this ContactID, which is reported as
                    ' a failure instead of success.
                    Dim affected As Integer = cmd.ExecuteNonQuery()

                    If affected = 0 Then
                        AppMsg.Warning("لم يتم تعديل أي سجل. تأكد أن ContactID موجود في جدول WhatsAppContacts.")
                        Return False
                    End If
                End Using

            End Using

            Return True

        Catch ex As Exception
            AppMsg.[Error]("خطأ أثناء تعديل بيانات الطالب:" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Switches the form to edit mode and stores the row's values; it must be called before the
    ''' form is shown, since only the Load handler copies them into the text boxes.
    ''' </summary>
    Public Sub LoadStudentForEdit(ByVal contactID As Integer,
                                  ByVal nationalID As String,
                                  ByVal fullName As String,
                                  ByVal gradeName As String,
                                  ByVal className As String,
                                  ByVal phoneNumber As String)
        Me.IsEditMode = True
        Me.EditContactID = contactID
        Me.EditNationalID = nationalID
        Me.EditFullName = fullName
        Me.EditGradeName = gradeName
        Me.EditClassName = className
        Me.EditPhoneNumber = phoneNumber
    End Sub

    ''' <summary>
    ''' Strips spaces, dashes, plus signs and parentheses, then rewrites local prefixes to the 966
    ''' form. For example, 0501234567, 501234567 and 00966501234567 all become 966501234567. Other
    ''' input is returned only stripped, and the caller rejects it unless it is 12 long and starts
    ''' with 9665.
    ''' </summary>
    Private Function NormalizeSaudiPhone(ByVal phone As String) As String
        Dim p As String = phone.Trim()
        p = p.Replace(" ", "")
        p = p.Replace("-", "")
        p = p.Replace("+", "")
        p = p.Replace("(", "")
        p = p.Replace(")", "")

        If p.StartsWith("05") AndAlso p.Length = 10 Then
            p = "966" & p.Substring(1)
        End If

        ' After the 05 branch the value already starts with 966, so this check cannot apply a
        ' second time to the same number.
        If p.StartsWith("5") AndAlso p.Length = 9 Then
            p = "966" & p
        End If

        ' The 00 international prefix is handled by dropping the first five characters and putting
        ' 966 back in front.
        If p.StartsWith("00966") Then
            p = "966" & p.Substring(5)
        End If

        Return p
    End Function

    ''' <summary>
    ''' Shared by the cancel button and the header ×.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Drag state: set by a left press on the header or title, and cleared on release.
    ''' </summary>
    Private mouseDownFlag As Boolean = False
    Private mouseStartPoint As Point

    Private Sub Header_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            mouseDownFlag = True
            mouseStartPoint = e.Location
        End If
    End Sub

    ''' <summary>
    ''' Moves the form by the pointer's offset from the press point. Because the header moves with
    ''' the form, the pointer ends up near the press point again in control coordinates after each
    ''' move. Pressing at (100, 20) and moving to (110, 25) shifts the form 10 right and 5 down.
    ''' </summary>
    Private Sub Header_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        If mouseDownFlag Then
            Me.Left = Me.Left + (e.X - mouseStartPoint.X)
            Me.Top = Me.Top + (e.Y - mouseStartPoint.Y)
        End If
    End Sub

    ''' <summary>
    ''' Releasing any mouse button ends the drag, not only the left one.
    ''' </summary>
    Private Sub Header_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        mouseDownFlag = False
    End Sub
End Class
