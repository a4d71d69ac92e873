' Builds, in code, a borderless dialog for adding or editing one WhatsAppTemplates row, then
' validates the inputs and writes them with an INSERT or an UPDATE. A caller that wants edit mode
' calls LoadTemplateForEdit (or sets the public Edit fields) before the form loads. The Load
' handler builds the controls, fills the language list and copies those fields into the controls.
' Save checks the four required inputs in order, then runs AddTemplate or UpdateTemplate, and sets
' DialogResult to OK and closes only on success. Cancel and the header close button set Cancel,
' and the header panel and title label share three mouse handlers that let the user drag the form.
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Windows.Forms

Public Class FrmTemplateEditor

    ''' <summary>
    ''' Edit-mode inputs, read once by the Load handler, so setting them after the form has loaded
    ''' changes nothing on screen. EditTemplateID picks the row that UpdateTemplate changes.
    ''' </summary>
    Public IsEditMode As Boolean = False
    Public EditTemplateID As Integer = 0
    Public EditTemplateName As String = ""
    Public EditDisplayName As String = ""
    Public EditMessageBody As String = ""
    Public EditLanguageCode As String = ""
    Public EditIsApproved As Boolean = False

    Private pnlHeader As Panel
    Private lblTitle As Label
    Private btnClose As Button

    Private lblTemplateName As Label
    Private txtTemplateName As TextBox

    Private lblDisplayName As Label
    Private txtDisplayName As TextBox

    Private lblMessageBody As Label
    Private txtMessageBody As TextBox

    Private lblLanguageCode As Label
    Private cmbLanguageCode As ComboBox

    Private chkIsApproved As CheckBox

    Private btnSave As Button
    Private btnCancel As Button

    ''' <summary>
    ''' Drag state shared by the three Header_ handlers. The flag is set only while the left button
    ''' is held, and the point is the press position relative to the control that was pressed.
    ''' </summary>
    Private mouseDownFlag As Boolean = False
    Private mouseStartPoint As Point

    ''' <summary>
    ''' The order matters: BuildModernForm creates every control the later lines touch, and
    ''' PrepareLanguageCombo must fill the list before the saved language code can be matched
    ''' against it.
    ''' </summary>
    Private Sub FrmTemplateEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        BuildModernForm()
        PrepareLanguageCombo()

        If IsEditMode Then
            Me.Text = "تعديل قالب"
            lblTitle.Text = "تعديل قالب"

            txtTemplateName.Text = EditTemplateName
            txtDisplayName.Text = EditDisplayName
            txtMessageBody.Text = EditMessageBody
            ' The combo is a DropDownList, so the text is matched against the existing items "ar"
            ' and "en_US" to select one.
            cmbLanguageCode.Text = EditLanguageCode
            chkIsApproved.Checked = EditIsApproved
        Else
            Me.Text = "إضافة قالب جديد"
            lblTitle.Text = "إضافة قالب جديد"

            txtTemplateName.Clear()
            txtDisplayName.Clear()
            txtMessageBody.Clear()
            chkIsApproved.Checked = False

            ' PrepareLanguageCombo already selected the first item; this repeats it so a new
            ' template starts on "ar".
            If cmbLanguageCode.Items.Count > 0 Then
                cmbLanguageCode.SelectedIndex = 0
            End If
        End If

        txtTemplateName.Focus()
    End Sub

    Private Sub BuildModernForm()
        ' StartPosition is set to Manual below, so the position is computed here. With a 1920x1040
        ' working area: Left = (1920-400)/2 = 760, and Top = CInt(270) - 50 = 270 - 50 = 220.
        ' CInt rounds halves to even.
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterScreen

        Me.Width = 400
        Me.Height = 500
        Me.StartPosition = FormStartPosition.Manual
        Me.Left = CInt((Screen.PrimaryScreen.WorkingArea.Width - Me.Width) / 2)
        Me.Top = CInt((Screen.PrimaryScreen.WorkingArea.Height - Me.Height) / 2) - 50

        Me.BackColor = Color.White
        Me.RightToLeft = RightToLeft.Yes
        Me.RightToLeftLayout = False
        Me.Font = New Font("Cairo", 9, FontStyle.Regular)
        Me.DialogResult = DialogResult.None

        ' With no border on the form, the outer panel's grey-blue color shows only as the 1-pixel
        ' frame around the inset white inner panel. Both panels anchor on all sides, so the frame
        ' follows any resize.
        Dim outerPanel As New Panel()
        outerPanel.Left = 0
        outerPanel.Top = 0
        outerPanel.Width = Me.Width
        outerPanel.Height = Me.Height
        outerPanel.BackColor = Color.FromArgb(230, 235, 242)
        outerPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(outerPanel)

        Dim innerPanel As New Panel()
        innerPanel.Left = 1
        innerPanel.Top = 1
        innerPanel.Width = Me.Width - 2
        innerPanel.Height = Me.Height - 2
        innerPanel.BackColor = Color.White
        ' Children inherit left-to-right from this panel unless they set RightToLeft themselves,
        ' as the header, display name, message body and check box do.
        innerPanel.RightToLeft = RightToLeft.No
        innerPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        outerPanel.Controls.Add(innerPanel)

        pnlHeader = New Panel()
        pnlHeader.Left = 0
        pnlHeader.Top = 0
        pnlHeader.Width = innerPanel.Width
        pnlHeader.Height = 58
        pnlHeader.BackColor = Color.FromArgb(35, 45, 65)
        pnlHeader.RightToLeft = RightToLeft.Yes
        pnlHeader.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        innerPanel.Controls.Add(pnlHeader)

        ' The same three handlers are attached to the title label below, because the label covers
        ' most of the header and would otherwise take the mouse events that start a drag.
        AddHandler pnlHeader.MouseDown, AddressOf Header_MouseDown
        AddHandler pnlHeader.MouseMove, AddressOf Header_MouseMove
        AddHandler pnlHeader.MouseUp, AddressOf Header_MouseUp

        ' The title spans x 60 to 338 (398 - 120 = 278 wide), leaving the left 60 pixels free for
        ' the close button at x 12.
        lblTitle = New Label()
        lblTitle.Left = 60
        lblTitle.Top = 0
        lblTitle.Width = pnlHeader.Width - 120
        lblTitle.Height = pnlHeader.Height
        lblTitle.Text = "إضافة قالب جديد"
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

        ' The × button reuses the Cancel handler, so it closes with DialogResult.Cancel.
        AddHandler btnClose.Click, AddressOf btnCancel_Click

        ' Every input column is 340 wide and right-aligned with a 35-pixel margin: the inner panel
        ' is 398 wide, so rightLabelX = 398 - 35 - 340 = 23. labelY is passed as the label height,
        ' not a position, and rowY 78 places the first row 20 pixels under the 58-pixel header.
        Dim boxWidth As Integer = 340
        Dim gap As Integer = 35
        Dim rightLabelX As Integer = innerPanel.Width - gap - boxWidth
        Dim labelWidth As Integer = boxWidth
        Dim labelX As Integer = rightLabelX

        Dim labelY As Integer = 22
        Dim boxHeight As Integer = 31

        Dim rowY As Integer = 78

        lblTemplateName = CreateLabel("اسم القالب الرسمي", labelX, rowY, labelWidth, labelY)
        innerPanel.Controls.Add(lblTemplateName)

        ' Each box sits 24 pixels under its label, and rows step by 63 (label 78, box 102, next
        ' label 141), with wider steps after the 82-pixel message box.
        txtTemplateName = CreateTextBox(rightLabelX, rowY + 24, boxWidth, boxHeight)
        ' The official name field is left-to-right, while the display name below keeps
        ' right-to-left.
        txtTemplateName.RightToLeft = RightToLeft.No
        txtTemplateName.TextAlign = HorizontalAlignment.Center
        innerPanel.Controls.Add(txtTemplateName)

        lblDisplayName = CreateLabel("اسم العرض", labelX, rowY + 63, labelWidth, labelY)
        innerPanel.Controls.Add(lblDisplayName)

        txtDisplayName = CreateTextBox(rightLabelX, rowY + 87, boxWidth, boxHeight)
        txtDisplayName.RightToLeft = RightToLeft.Yes
        txtDisplayName.TextAlign = HorizontalAlignment.Center
        innerPanel.Controls.Add(txtDisplayName)

        lblMessageBody = CreateLabel("نص الرسالة", labelX, rowY + 126, labelWidth, labelY)
        innerPanel.Controls.Add(lblMessageBody)

        txtMessageBody = New TextBox()
        txtMessageBody.Left = rightLabelX
        txtMessageBody.Top = rowY + 150
        txtMessageBody.Width = boxWidth
        txtMessageBody.Height = 82
        txtMessageBody.Multiline = True
        txtMessageBody.ScrollBars = ScrollBars.Vertical
        txtMessageBody.BorderStyle = BorderStyle.FixedSingle
        txtMessageBody.Font = New Font("Cairo", 9, FontStyle.Regular)
        txtMessageBody.RightToLeft = RightToLeft.Yes
        txtMessageBody.TextAlign = HorizontalAlignment.Left
        innerPanel.Controls.Add(txtMessageBody)

        lblLanguageCode = CreateLabel("لغة القالب", labelX, rowY + 240, labelWidth, labelY)
        innerPanel.Controls.Add(lblLanguageCode)

        cmbLanguageCode = New ComboBox()
        cmbLanguageCode.Left = rightLabelX
        cmbLanguageCode.Top = rowY + 265
        cmbLanguageCode.Width = boxWidth
        cmbLanguageCode.Height = boxHeight
        cmbLanguageCode.Font = New Font("Cairo", 9, FontStyle.Regular)
        cmbLanguageCode.DropDownStyle = ComboBoxStyle.DropDownList
        cmbLanguageCode.RightToLeft = RightToLeft.No
        innerPanel.Controls.Add(cmbLanguageCode)

        chkIsApproved = New CheckBox()
        chkIsApproved.Text = "القالب معتمد في واتساب"
        ' The check box starts at 23 + 55 = 78 and is 250 wide, so it ends at 328, inside the 363
        ' right edge of the inputs.
        chkIsApproved.Left = rightLabelX + 55
        chkIsApproved.Top = rowY + 308
        chkIsApproved.Width = 250
        chkIsApproved.Height = 30
        chkIsApproved.Font = New Font("Cairo", 9, FontStyle.Bold)
        chkIsApproved.ForeColor = Color.FromArgb(35, 45, 65)
        chkIsApproved.RightToLeft = RightToLeft.Yes
        chkIsApproved.TextAlign = ContentAlignment.MiddleRight
        innerPanel.Controls.Add(chkIsApproved)

        btnSave = New Button()
        btnSave.Text = "حفظ"
        btnSave.Width = 145
        btnSave.Height = 38
        ' Save's right edge lines up with the inputs: Left = 23 + 340 - 145 = 218. Cancel sits at
        ' 218 - 160 = 58, leaving a 15-pixel gap, and both end at 428 + 38 = 466, inside the
        ' 498-high inner panel.
        btnSave.Left = rightLabelX + boxWidth - 145
        btnSave.Top = rowY + 350
        btnSave.FlatStyle = FlatStyle.Flat
        btnSave.FlatAppearance.BorderSize = 0
        btnSave.BackColor = Color.FromArgb(0, 150, 90)
        btnSave.ForeColor = Color.White
        btnSave.Font = New Font("Cairo", 10, FontStyle.Bold)
        btnSave.Cursor = Cursors.Hand
        ' DialogResult stays None on both buttons so a click does not close the form by itself;
        ' the handlers decide, and a failed validation or save keeps the dialog open.
        btnSave.DialogResult = DialogResult.None
        innerPanel.Controls.Add(btnSave)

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
        innerPanel.Controls.Add(btnCancel)

        AddHandler btnCancel.Click, AddressOf btnCancel_Click
    End Sub

    ''' <summary>
    ''' Labels have a fixed size with RightToLeft No and right alignment, so each caption sits at
    ''' the right edge of the 340-wide column above its box.
    ''' </summary>
    Private Function CreateLabel(textValue As String, x As Integer, y As Integer, w As Integer, h As Integer) As Label
        Dim lbl As New Label With {
            .AutoSize = False,
            .Text = textValue,
            .Left = x,
            .Top = y,
            .Width = w,
            .Height = h,
            .RightToLeft = RightToLeft.No,
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Cairo", 9, FontStyle.Bold),
            .ForeColor = Color.FromArgb(35, 45, 65),
            .BackColor = Color.White
        }
        Return lbl
    End Function

    ''' <summary>
    ''' Returns a single-line bordered box with centered text; callers add it to a container and may
    ''' override RightToLeft and alignment afterwards.
    ''' </summary>
    Private Function CreateTextBox(x As Integer, y As Integer, w As Integer, h As Integer) As TextBox
        Dim txt As New TextBox With {
            .Left = x,
            .Top = y,
            .Width = w,
            .Height = h,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Cairo", 9, FontStyle.Regular),
            .TextAlign = HorizontalAlignment.Center
        }
        Return txt
    End Function

    ''' <summary>
    ''' Clearing first keeps the list to exactly these two codes even if the method runs again. The
    ''' selected string is what the save stores in LanguageCode.
    ''' </summary>
    Private Sub PrepareLanguageCombo()
        cmbLanguageCode.Items.Clear()
        cmbLanguageCode.Items.Add("ar")
        cmbLanguageCode.Items.Add("en_US")

        If cmbLanguageCode.Items.Count > 0 Then
            cmbLanguageCode.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Checks run in form order and stop at the first failure, moving focus to that control. Values
    ''' are trimmed before both the emptiness test and saving, so "  x " is stored as "x" and
    ''' all-space input counts as empty.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        If txtTemplateName.Text.Trim() = "" Then
            AppMsg.Warning("فضلاً أدخل اسم القالب الرسمي")
            txtTemplateName.Focus()
            Return
        End If

        If txtDisplayName.Text.Trim() = "" Then
            AppMsg.Warning("فضلاً أدخل اسم العرض")
            txtDisplayName.Focus()
            Return
        End If

        If txtMessageBody.Text.Trim() = "" Then
            AppMsg.Warning("فضلاً أدخل نص الرسالة")
            txtMessageBody.Focus()
            Return
        End If

        ' Guards the later SelectedItem.ToString() calls against a null selection.
        If cmbLanguageCode.SelectedItem Is Nothing Then
            AppMsg.Warning("فضلاً اختر لغة القالب")
            cmbLanguageCode.Focus()
            Return
        End If

        If IsEditMode Then
            Dim ok As Boolean = UpdateTemplate(EditTemplateID,
                                               txtTemplateName.Text.Trim(),
                                               txtDisplayName.Text.Trim(),
                                               txtMessageBody.Text.Trim(),
                                               cmbLanguageCode.SelectedItem.ToString(),
                                               chkIsApproved.Checked)
            ' On failure AddTemplate or UpdateTemplate has already shown the error, so nothing
            ' more happens here and the user can correct the input and retry.
            If ok Then
                AppMsg.Success("تم تعديل القالب بنجاح")
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        Else
            Dim ok As Boolean = AddTemplate(txtTemplateName.Text.Trim(),
                                            txtDisplayName.Text.Trim(),
                                            txtMessageBody.Text.Trim(),
                                            cmbLanguageCode.SelectedItem.ToString(),
                                            chkIsApproved.Checked)
            If ok Then
                AppMsg.Success("تم حفظ القالب بنجاح")
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts one row with parameterized values and returns True only when opening the connection
    ''' and the insert both finish without an exception; any exception is shown through AppMsg.Error
    ''' and turns into False. Besides the user inputs it fixes IsActive to True and Category to
    ''' "Utility". It derives Status from the approval box (True gives "Approved", False gives
    ''' "Pending") and copies the message body into Notes.
    ''' </summary>
    Private Function AddTemplate(templateName As String, displayName As String, messageBody As String, languageCode As String, isApproved As Boolean) As Boolean
        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()

                Dim sql As String = "INSERT INTO WhatsAppTemplates " &
                                    "(TemplateName, DisplayName, MessageBody, LanguageCode, IsApproved, IsActive, Category, Status, Notes) " &
                                    "VALUES " &
                                    "(@TemplateName, @DisplayName, @MessageBody, @LanguageCode, @IsApproved, @IsActive, @Category, @Status, @Notes)"

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@TemplateName", templateName)
                    cmd.Parameters.AddWithValue("@DisplayName", displayName)
                    cmd.Parameters.AddWithValue("@MessageBody", messageBody)
                    cmd.Parameters.AddWithValue("@LanguageCode", languageCode)
                    cmd.Parameters.AddWithValue("@IsApproved", isApproved)
                    cmd.Parameters.AddWithValue("@IsActive", True)
                    cmd.Parameters.AddWithValue("@Category", "Utility")
                    If isApproved Then
                        cmd.Parameters.AddWithValue("@Status", "Approved")
                    Else
                        cmd.Parameters.AddWithValue("@Status", "Pending")
                    End If
                    cmd.Parameters.AddWithValue("@Notes", messageBody)

                    cmd.ExecuteNonQuery()
                End Using
            End Using

            Return True

        Catch ex As Exception
            AppMsg.Error("خطأ أثناء حفظ القالب: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the editable columns of the row whose TemplateID matches, recomputing Status and
    ''' Notes the same way as AddTemplate. IsActive and Category are not in the SET list, so they
    ''' keep their stored values. The affected-row count is not read, so True means only that no
    ''' exception occurred, including when no row matches.
    ''' </summary>
    Private Function UpdateTemplate(templateID As Integer, templateName As String, displayName As String, messageBody As String, languageCode As String, isApproved As Boolean) As Boolean
        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()

                Dim sql As String = "UPDATE WhatsAppTemplates SET " &
                                    "TemplateName = @TemplateName, " &
                                    "DisplayName = @DisplayName, " &
                                    "MessageBody = @MessageBody, " &
                                    "LanguageCode = @LanguageCode, " &
                                    "IsApproved = @IsApproved, " &
                                    "Status = @Status, " &
                                    "Notes = @Notes " &
                                    "WHERE TemplateID = @TemplateID"

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@TemplateID", templateID)
                    cmd.Parameters.AddWithValue("@TemplateName", templateName)
                    cmd.Parameters.AddWithValue("@DisplayName", displayName)
                    cmd.Parameters.AddWithValue("@MessageBody", messageBody)
                    cmd.Parameters.AddWithValue("@LanguageCode", languageCode)
                    cmd.Parameters.AddWithValue("@IsApproved", isApproved)
                    If isApproved Then
                        cmd.Parameters.AddWithValue("@Status", "Approved")
                    Else
                        cmd.Parameters.AddWithValue("@Status", "Pending")
                    End If
                    cmd.Parameters.AddWithValue("@Notes", messageBody)

                    cmd.ExecuteNonQuery()
                End Using
            End Using

            Return True

        Catch ex As Exception
            AppMsg.Error("خطأ أثناء تعديل القالب: " & ex.Message)
            Return False
        End Try
    End Function

    Private Sub btnCancel_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Turns on edit mode and stores the values that the Load handler copies into the controls;
    ''' call it after construction and before showing the form.
    ''' </summary>
    Public Sub LoadTemplateForEdit(templateID As Integer, templateName As String, displayName As String, messageBody As String, languageCode As String, isApproved As Boolean)
        IsEditMode = True
        EditTemplateID = templateID
        EditTemplateName = templateName
        EditDisplayName = displayName
        EditMessageBody = messageBody
        EditLanguageCode = languageCode
        EditIsApproved = isApproved
    End Sub

    Private Sub Header_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            mouseDownFlag = True
            mouseStartPoint = e.Location
        End If
    End Sub

    ''' <summary>
    ''' Moving the form by the pointer's offset from the press point also moves the pressed control,
    ''' so the pointer returns to mouseStartPoint in control coordinates and each event applies only
    ''' the new movement. Example: press at (100, 20) and move to (107, 18), and the form shifts 7
    ''' right and 2 up.
    ''' </summary>
    Private Sub Header_MouseMove(sender As Object, e As MouseEventArgs)
        If mouseDownFlag Then
            Dim dx As Integer = e.X - mouseStartPoint.X
            Dim dy As Integer = e.Y - mouseStartPoint.Y
            Me.Left += dx
            Me.Top += dy
        End If
    End Sub

    ''' <summary>
    ''' Any button release ends the drag.
    ''' </summary>
    Private Sub Header_MouseUp(sender As Object, e As MouseEventArgs)
        mouseDownFlag = False
    End Sub

End Class
