' Runs a three-step password recovery dialog for one user name. Step 1 asks SecurityManager to
' start a recovery request. Step 2 checks a six-digit code and keeps the reset token it returns.
' Step 3 sends that token with the new password. The Next, Back, Resend and Enter-key handlers all
' dispatch on currentStep, and ShowStep decides which of the overlapping panel controls is
' visible. The busy flag, set through SetBusy around each SecurityManager call, blocks a second
' click while a call is running. The borderless form, buttons and step circles get their rounded
' or circular shapes from clip regions built with CreateRoundPath.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class FrmForgotPassword

    ''' <summary>
    ''' Step numbers double as the order of the flow. UpdateStepIndicator compares them with &lt;
    ''' and &gt;=, so they must stay 1, 2, 3 in sequence.
    ''' </summary>
    Private Const StepMobile As Integer = 1
    Private Const StepOtp As Integer = 2
    Private Const StepPassword As Integer = 3

    ''' <summary>
    ''' Drives every dispatch in btnNext_Click and btnBack_Click, and picks the button caption
    ''' restored in the Finally blocks. Only ShowStep assigns it.
    ''' </summary>
    Private currentStep As Integer = StepMobile
    ''' <summary>
    ''' Starts as the trimmed constructor argument and is replaced by the UserName returned from a
    ''' successful recovery request. Later verify and reset calls use that returned name.
    ''' </summary>
    Private recoveryUserName As String = ""
    ''' <summary>
    ''' Empty until the code is verified. It is cleared whenever the user steps back, so reaching
    ''' the password step again requires a fresh verification.
    ''' </summary>
    Private resetToken As String = ""
    Private testOtpCode As String = ""
    Private recoveryMaskedMobile As String = ""
    ''' <summary>
    ''' True only between paired SetBusy(True)/SetBusy(False) calls. Each click and link handler
    ''' returns early while it is set.
    ''' </summary>
    Private busy As Boolean = False

    Private ReadOnly Navy As Color = Color.FromArgb(8, 31, 78)
    Private ReadOnly Green As Color = Color.FromArgb(35, 166, 98)
    Private ReadOnly Gray As Color = Color.FromArgb(175, 183, 195)
    Private ReadOnly BorderGray As Color = Color.FromArgb(215, 221, 230)
    Private ReadOnly TextGray As Color = Color.FromArgb(95, 105, 120)

    ''' <summary>
    ''' Without a user name, the first Send click stops at StartByMobile's empty-name check and
    ''' shows an error instead of calling SecurityManager.
    ''' </summary>
    Public Sub New()
        MyClass.New("")
    End Sub

    ''' <summary>
    ''' A Nothing argument becomes "" before trimming, so recoveryUserName is never Nothing.
    ''' </summary>
    Public Sub New(userName As String)
        MyBase.New()
        recoveryUserName = (If(userName, "")).Trim()
        ' The order matters. ShowStep touches the labels, text boxes and buttons, so BuildControls
        ' must create them first.
        InitializeRecoveryForm()
        BuildControls()
        ShowStep(StepMobile)
    End Sub

    ''' <summary>
    ''' Minimum and maximum size are pinned to the current size, which together with the missing
    ''' border makes the window non-resizable.
    ''' </summary>
    Private Sub InitializeRecoveryForm()
        Me.Text = "DRAVOVO - استعادة كلمة المرور"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(470, 352)
        Me.FormBorderStyle = FormBorderStyle.None
        Me.MinimumSize = Me.Size
        Me.MaximumSize = Me.Size
        Me.BackColor = Color.White
        Me.Font = New Font("Cairo", 8.0F, FontStyle.Regular)
        ' Text inside controls reads right to left, but RightToLeftLayout is False, so the form
        ' does not mirror child coordinates. Every SetBounds value below is a plain left-based
        ' position, which is why step 1 sits at the right with x = 348.
        Me.RightToLeft = RightToLeft.Yes
        Me.RightToLeftLayout = False
        ' Lets FrmForgotPassword_KeyDown see Escape and Enter before the focused text box or
        ' button handles them.
        Me.KeyPreview = True
        Me.DoubleBuffered = True
        AddHandler Me.Shown, AddressOf FrmForgotPassword_Shown
        AddHandler Me.KeyDown, AddressOf FrmForgotPassword_KeyDown
    End Sub

    ''' <summary>
    ''' Draws only a 2-pixel outline. The rounded window shape itself comes from the region applied
    ''' in FrmForgotPassword_Shown with the same radius of 18.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        ' The rectangle is inset by one pixel and shrunk by three. On the 470×352 client it
        ' becomes 1,1,467,349, which keeps the 2-pixel pen inside the rounded clip region instead
        ' of being cut off at the edge.
        Using path = CreateRoundPath(New Rectangle(1, 1, ClientSize.Width - 3, ClientSize.Height - 3), 18)
            Using shadowPen As New Pen(Color.FromArgb(145, 155, 170), 2.0F)
                e.Graphics.DrawPath(shadowPen, path)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Several controls share the same spot in pnlContent. Only one of each overlapping group is
    ''' shown at a time by ShowStep, so bounds changed here must stay in line with the per-step
    ''' layout there.
    ''' </summary>
    Private Sub BuildControls()
        lblTitle = New Label() With {
            .Text = "استعادة كلمة المرور",
            .Font = New Font("Cairo", 12.0F, FontStyle.Bold),
            .ForeColor = Navy,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        lblTitle.SetBounds(60, 14, 350, 34)
        Me.Controls.Add(lblTitle)

        btnClose = New Button() With {
            .Text = "×",
            .Font = New Font("Segoe UI", 13.0F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(95, 105, 120),
            .BackColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand
        }
        btnClose.FlatAppearance.BorderSize = 0
        btnClose.SetBounds(10, 9, 34, 30)
        ' Closes without setting DialogResult, so the caller sees the default result, just as with
        ' Escape or Cancel.
        AddHandler btnClose.Click, Sub() Me.Close()
        Me.Controls.Add(btnClose)

        BuildStepIndicator()

        ' Content controls are children of this panel, so their bounds are relative to its
        ' top-left corner at 26,112.
        pnlContent = New Panel() With {.BackColor = Color.FromArgb(249, 250, 252)}
        pnlContent.SetBounds(26, 112, 418, 170)
        AddHandler pnlContent.Paint, AddressOf pnlContent_Paint
        Me.Controls.Add(pnlContent)

        lblMain = New Label() With {
            .Font = New Font("Cairo", 9.4F, FontStyle.Bold),
            .ForeColor = Navy,
            .RightToLeft = RightToLeft.Yes,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        lblMain.SetBounds(22, 10, 374, 28)
        pnlContent.Controls.Add(lblMain)

        lblHint = New Label() With {
            .Font = New Font("Cairo", 7.2F, FontStyle.Regular),
            .ForeColor = TextGray,
            .RightToLeft = RightToLeft.Yes,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        lblHint.SetBounds(22, 35, 374, 23)
        pnlContent.Controls.Add(lblHint)

        lblUserNameCaption = New Label() With {
            .Text = "اسم المستخدم",
            .Font = New Font("Cairo", 7.0F, FontStyle.Regular),
            .ForeColor = TextGray,
            .RightToLeft = RightToLeft.Yes,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        lblUserNameCaption.SetBounds(282, 60, 112, 24)
        pnlContent.Controls.Add(lblUserNameCaption)

        lblUserNameValue = New Label() With {
            .Font = New Font("Cairo", 8.6F, FontStyle.Bold),
            .ForeColor = Navy,
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        lblUserNameValue.SetBounds(22, 60, 250, 30)
        pnlContent.Controls.Add(lblUserNameValue)

        ' lblField1 is also moved by ShowStep. The OTP step sets it to y = 98 beside txtOtp, and
        ' the password step sets it back to y = 64 beside txtPassword.
        lblField1 = CreateFieldLabel()
        lblField1.SetBounds(282, 64, 112, 28)
        pnlContent.Controls.Add(lblField1)

        lblField2 = CreateFieldLabel()
        lblField2.SetBounds(282, 102, 112, 28)
        pnlContent.Controls.Add(lblField2)

        ' Ten characters at most, and the KeyPress handler lets through only digits and control
        ' characters such as Backspace.
        txtMobile = CreateTextBox(False)
        txtMobile.MaxLength = 10
        txtMobile.SetBounds(22, 64, 250, 30)
        AddHandler txtMobile.KeyPress, AddressOf DigitsOnly_KeyPress
        pnlContent.Controls.Add(txtMobile)

        txtOtp = CreateTextBox(False)
        txtOtp.MaxLength = 6
        txtOtp.SetBounds(22, 98, 250, 30)
        AddHandler txtOtp.KeyPress, AddressOf DigitsOnly_KeyPress
        pnlContent.Controls.Add(txtOtp)

        ' txtPassword occupies the same rectangle as txtMobile, and txtConfirmPassword sits in the
        ' row below. Visibility alone keeps them apart.
        txtPassword = CreateTextBox(True)
        txtPassword.SetBounds(22, 64, 250, 30)
        pnlContent.Controls.Add(txtPassword)

        txtConfirmPassword = CreateTextBox(True)
        txtConfirmPassword.SetBounds(22, 102, 250, 30)
        pnlContent.Controls.Add(txtConfirmPassword)

        chkShowPassword = New CheckBox() With {
            .Text = "إظهار كلمة المرور",
            .AutoSize = True,
            .Font = New Font("Cairo", 6.8F, FontStyle.Regular),
            .ForeColor = TextGray
        }
        chkShowPassword.SetBounds(270, 136, 124, 24)
        AddHandler chkShowPassword.CheckedChanged, AddressOf chkShowPassword_CheckedChanged
        pnlContent.Controls.Add(chkShowPassword)

        ' Resend runs the same StartByMobile call as step 1, so a new code replaces the old one
        ' from the OTP step.
        lnkResend = New LinkLabel() With {
            .Text = "إعادة إرسال الرمز",
            .AutoSize = True,
            .Font = New Font("Cairo", 6.8F, FontStyle.Regular),
            .LinkColor = Color.FromArgb(25, 92, 180),
            .ActiveLinkColor = Color.FromArgb(25, 92, 180),
            .VisitedLinkColor = Color.FromArgb(25, 92, 180),
            .LinkBehavior = LinkBehavior.HoverUnderline,
            .Cursor = Cursors.Hand
        }
        lnkResend.SetBounds(22, 136, 120, 24)
        AddHandler lnkResend.LinkClicked, AddressOf lnkResend_LinkClicked
        pnlContent.Controls.Add(lnkResend)

        ' Placed on the form rather than the panel, so status text stays visible across every
        ' step. ShowStep blanks it on each change.
        lblStatus = New Label() With {
            .Font = New Font("Cairo", 6.8F, FontStyle.Regular),
            .ForeColor = TextGray,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        lblStatus.SetBounds(26, 284, 418, 25)
        Me.Controls.Add(lblStatus)

        ' Back sits to the left of Next because layout is not mirrored.
        btnBack = CreateActionButton(False)
        btnBack.SetBounds(84, 308, 145, 36)
        AddHandler btnBack.Click, AddressOf btnBack_Click
        Me.Controls.Add(btnBack)

        btnNext = CreateActionButton(True)
        btnNext.SetBounds(241, 308, 145, 36)
        AddHandler btnNext.Click, AddressOf btnNext_Click
        Me.Controls.Add(btnNext)
    End Sub

    ''' <summary>
    ''' Circles are spaced 129 px apart and the connector lines fill the 97-px gaps. For example,
    ''' pnlLine12 spans x = 251 to 348, exactly from circle 2's right edge to circle 1's left edge.
    ''' </summary>
    Private Sub BuildStepIndicator()
        lblStep1Circle = CreateStepCircle()
        lblStep2Circle = CreateStepCircle()
        lblStep3Circle = CreateStepCircle()

        lblStep1Circle.SetBounds(348, 55, 32, 32)
        lblStep2Circle.SetBounds(219, 55, 32, 32)
        lblStep3Circle.SetBounds(90, 55, 32, 32)
        Me.Controls.Add(lblStep1Circle)
        Me.Controls.Add(lblStep2Circle)
        Me.Controls.Add(lblStep3Circle)

        pnlLine12 = New Panel() With {.BackColor = BorderGray}
        pnlLine12.SetBounds(251, 70, 97, 2)
        Me.Controls.Add(pnlLine12)

        pnlLine23 = New Panel() With {.BackColor = BorderGray}
        pnlLine23.SetBounds(122, 70, 97, 2)
        Me.Controls.Add(pnlLine23)

        lblStep1Text = CreateStepText("رقم الجوال")
        lblStep2Text = CreateStepText("رمز التحقق")
        lblStep3Text = CreateStepText("كلمة المرور")
        lblStep1Text.SetBounds(319, 87, 90, 20)
        lblStep2Text.SetBounds(190, 87, 90, 20)
        lblStep3Text.SetBounds(61, 87, 90, 20)
        Me.Controls.Add(lblStep1Text)
        Me.Controls.Add(lblStep2Text)
        Me.Controls.Add(lblStep3Text)
    End Sub

    ''' <summary>
    ''' Size is pinned three ways, so AutoSize or text changes cannot make the label non-square.
    ''' ApplyCircularRegion relies on that to clip it to a circle.
    ''' </summary>
    Private Function CreateStepCircle() As Label
        Return New Label() With {
            .AutoSize = False,
            .Size = New Size(32, 32),
            .MinimumSize = New Size(32, 32),
            .MaximumSize = New Size(32, 32),
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Color.White,
            .BackColor = Gray,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
    End Function

    Private Function CreateStepText(textValue As String) As Label
        Return New Label() With {
            .Text = textValue,
            .AutoSize = False,
            .Font = New Font("Cairo", 6.7F, FontStyle.Regular),
            .ForeColor = TextGray,
            .RightToLeft = RightToLeft.Yes,
            .TextAlign = ContentAlignment.MiddleCenter
        }
    End Function

    Private Function CreateFieldLabel() As Label
        Return New Label() With {
            .AutoSize = False,
            .Font = New Font("Cairo", 7.2F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(60, 70, 90),
            .RightToLeft = RightToLeft.Yes,
            .TextAlign = ContentAlignment.MiddleLeft
        }
    End Function

    ''' <summary>
    ''' Password boxes start masked. chkShowPassword later toggles the mask on both boxes together.
    ''' </summary>
    Private Function CreateTextBox(isPassword As Boolean) As TextBox
        Return New TextBox() With {
            .Font = New Font("Cairo", 8.0F, FontStyle.Regular),
            .BorderStyle = BorderStyle.FixedSingle,
            .RightToLeft = RightToLeft.No,
            .TextAlign = HorizontalAlignment.Center,
            .UseSystemPasswordChar = isPassword
        }
    End Function

    ''' <summary>
    ''' The rounded region is rebuilt on every resize, because a region sized for the old bounds
    ''' would clip the button wrongly.
    ''' </summary>
    Private Function CreateActionButton(primary As Boolean) As Button
        Dim btn As New Button() With {
            .Size = New Size(145, 36),
            .Font = New Font("Cairo", 8.0F, FontStyle.Bold),
            .Cursor = Cursors.Hand,
            .FlatStyle = FlatStyle.Flat
        }

        If primary Then
            btn.BackColor = Navy
            btn.ForeColor = Color.White
            btn.FlatAppearance.BorderSize = 0
        Else
            btn.BackColor = Color.White
            btn.ForeColor = Navy
            btn.FlatAppearance.BorderColor = Color.FromArgb(155, 165, 180)
            btn.FlatAppearance.BorderSize = 2
        End If

        ' The lambda captures btn, so each button reshapes only itself.
        AddHandler btn.Resize, Sub() ApplyRoundedRegion(btn, 9)
        Return btn
    End Function

    ''' <summary>
    ''' Every call first hides all step-specific controls and then shows only those the chosen step
    ''' needs. Adding a control to one step therefore means hiding it here as well.
    ''' </summary>
    Private Sub ShowStep(stepNumber As Integer)
        currentStep = stepNumber
        ' Clears leftover messages. Callers that want a message on the new step must call
        ' ShowStatus after ShowStep, as StartByMobile does.
        lblStatus.Text = ""
        lblUserNameCaption.Visible = False
        lblUserNameValue.Visible = False
        lblField1.Visible = False
        lblField2.Visible = False
        txtMobile.Visible = False
        txtOtp.Visible = False
        txtPassword.Visible = False
        txtConfirmPassword.Visible = False
        chkShowPassword.Visible = False
        lnkResend.Visible = False

        ' An unknown stepNumber leaves everything hidden and only updates currentStep.
        Select Case stepNumber
            Case StepMobile
                lblMain.Text = "استعادة كلمة المرور"
                lblHint.Text = "سيتم إرسال رمز التحقق إلى رقم الجوال المسجل لدى مدير المدرسة"
                lblUserNameCaption.Visible = True
                lblUserNameValue.Visible = True
                lblUserNameValue.Text = recoveryUserName
                btnBack.Text = "إلغاء"
                btnNext.Text = "إرسال الرمز"
                UpdateStepIndicator(StepMobile)
                btnNext.Focus()

            Case StepOtp
                lblMain.Text = "رمز التحقق"
                lblHint.Text = "ظهر اسم المستخدم، أدخل رمز التحقق للمتابعة"
                lblUserNameCaption.Visible = True
                lblUserNameValue.Visible = True
                lblUserNameValue.Text = recoveryUserName
                lblField1.Text = "رمز التحقق"
                ' lblField1 is moved down to y = 98 to line up with txtOtp, because the user-name
                ' row occupies y = 60.
                lblField1.SetBounds(282, 98, 112, 28)
                lblField1.Visible = True
                txtOtp.Visible = True
                lnkResend.Visible = True
                btnBack.Text = "السابق"
                btnNext.Text = "التالي"
                UpdateStepIndicator(StepOtp)
                txtOtp.Clear()
                txtOtp.Focus()

            Case StepPassword
                lblMain.Text = "كلمة المرور الجديدة"
                lblHint.Text = "أدخل كلمة المرور الجديدة ثم أكدها"
                ' Moves lblField1 back to the row at y = 64, since a return from the OTP step left
                ' it at y = 98.
                lblField1.SetBounds(282, 64, 112, 28)
                lblField1.Text = "كلمة المرور"
                lblField1.Visible = True
                lblField2.Text = "تأكيد كلمة المرور"
                lblField2.Visible = True
                txtPassword.Visible = True
                txtConfirmPassword.Visible = True
                chkShowPassword.Visible = True
                btnBack.Text = "السابق"
                btnNext.Text = "حفظ"
                UpdateStepIndicator(StepPassword)
                txtPassword.Clear()
                txtConfirmPassword.Clear()
                txtPassword.Focus()
        End Select
    End Sub

    ''' <summary>
    ''' With activeStep = 2, step 1 shows a green ✓, step 2 is navy with the digit 2, step 3 stays
    ''' gray, pnlLine12 turns green and pnlLine23 stays gray.
    ''' </summary>
    Private Sub UpdateStepIndicator(activeStep As Integer)
        SetStepState(lblStep1Circle, lblStep1Text, 1, activeStep)
        SetStepState(lblStep2Circle, lblStep2Text, 2, activeStep)
        SetStepState(lblStep3Circle, lblStep3Text, 3, activeStep)
        pnlLine12.BackColor = If(activeStep >= 2, Green, BorderGray)
        pnlLine23.BackColor = If(activeStep >= 3, Green, BorderGray)
    End Sub

    ''' <summary>
    ''' Sorts a step into three cases: finished (before the active step), current, or pending. The
    ''' text label's colour and weight are set to match.
    ''' </summary>
    Private Sub SetStepState(circle As Label, textLabel As Label, stepNumber As Integer, activeStep As Integer)
        If stepNumber < activeStep Then
            circle.Text = "✓"
            circle.BackColor = Green
            textLabel.ForeColor = Green
            textLabel.Font = New Font("Cairo", 6.7F, FontStyle.Bold)
        ElseIf stepNumber = activeStep Then
            circle.Text = stepNumber.ToString()
            circle.BackColor = Navy
            textLabel.ForeColor = Navy
            textLabel.Font = New Font("Cairo", 6.7F, FontStyle.Bold)
        Else
            circle.Text = stepNumber.ToString()
            circle.BackColor = Gray
            textLabel.ForeColor = TextGray
            textLabel.Font = New Font("Cairo", 6.7F, FontStyle.Regular)
        End If
        ' Re-applied on every update because the call squares and re-clips the label each time.
        ApplyCircularRegion(circle)
    End Sub

    ''' <summary>
    ''' Enter in the KeyDown handler also lands here through PerformClick, so the busy check guards
    ''' both paths.
    ''' </summary>
    Private Sub btnNext_Click(sender As Object, e As EventArgs)
        If busy Then Return

        Select Case currentStep
            Case StepMobile
                StartByMobile()
            Case StepOtp
                VerifyOtp()
            Case StepPassword
                SaveNewPassword()
        End Select
    End Sub

    ''' <summary>
    ''' Called from step 1 and from the resend link in step 2. On success it always ends on the OTP
    ''' step with a cleared code box.
    ''' </summary>
    Private Sub StartByMobile()
        If String.IsNullOrWhiteSpace(recoveryUserName) Then
            ShowStatus("أدخل اسم المستخدم في شاشة تسجيل الدخول أولاً.", True)
            Return
        End If

        SetBusy(True, "جارٍ الإرسال...")
        Try
            ' Only the Success, Message, UserName and MaskedMobile members of the result are used.
            ' On failure the step does not change and the message is shown in red.
            Dim requestResult = SecurityManager.CreatePasswordRecoveryRequest(recoveryUserName)

            If Not requestResult.Success Then
                ShowStatus(requestResult.Message, True)
                Return
            End If

            ' From here on the name returned by the request is used, not the one typed at login,
            ' so the verify and reset calls use the same name.
            recoveryUserName = requestResult.UserName
            recoveryMaskedMobile = requestResult.MaskedMobile
            testOtpCode = ""
            ' ShowStep blanks lblStatus, so the green confirmation must be set after it or it
            ' would be wiped.
            ShowStep(StepOtp)
            ShowStatus("تم إرسال رمز التحقق عبر واتساب إلى الرقم " & recoveryMaskedMobile & "، وصلاحيته 5 دقائق.", False)
        Catch ex As Exception
            ShowStatus(ex.Message, True)
        Finally
            ' SetBusy overwrites the label ShowStep set, so the label is chosen from the step we
            ' ended on. "التالي" matches the OTP step, which is also where a resend starts from.
            SetBusy(False, If(currentStep = StepOtp, "التالي", "إرسال الرمز"))
        End Try
    End Sub

    ''' <summary>
    ''' Only the trimmed length is checked here. Typed characters are limited to digits by
    ''' DigitsOnly_KeyPress.
    ''' </summary>
    Private Sub VerifyOtp()
        Dim otp = txtOtp.Text.Trim()
        ' For example, "12345" stops here with an error, and SecurityManager is never called.
        If otp.Length <> 6 Then
            ShowStatus("أدخل رمز التحقق المكون من 6 أرقام.", True)
            txtOtp.Focus()
            Return
        End If

        SetBusy(True, "جارٍ التحقق...")
        Try
            Dim verifyResult = SecurityManager.VerifyPasswordRecoveryOtp(recoveryUserName, otp)

            If Not verifyResult.Success Then
                ShowStatus(verifyResult.Message, True)
                txtOtp.SelectAll()
                txtOtp.Focus()
                Return
            End If

            ' The token is kept only in memory and is consumed in SaveNewPassword. A failed
            ' verification leaves any previous value untouched.
            resetToken = verifyResult.ResetToken
            ShowStep(StepPassword)
        Catch ex As Exception
            ShowStatus(ex.Message, True)
        Finally
            SetBusy(False, If(currentStep = StepPassword, "حفظ", "التالي"))
        End Try
    End Sub

    ''' <summary>
    ''' Both boxes must be non-empty and match exactly. Comparison is ordinal and the text is not
    ''' trimmed, so trailing spaces count.
    ''' </summary>
    Private Sub SaveNewPassword()
        ' Only an empty string fails this test. Text made of spaces passes on to the match check
        ' and the server call.
        If txtPassword.Text = "" OrElse txtConfirmPassword.Text = "" Then
            ShowStatus("أدخل كلمة المرور الجديدة وتأكيدها.", True)
            Return
        End If

        If txtPassword.Text <> txtConfirmPassword.Text Then
            ShowStatus("كلمتا المرور غير متطابقتين.", True)
            txtConfirmPassword.SelectAll()
            txtConfirmPassword.Focus()
            Return
        End If

        SetBusy(True, "جارٍ الحفظ...")
        Try
            ' No return value is checked. The reset is treated as done unless the call throws, and
            ' a thrown error keeps the form open on this step.
            SecurityManager.ResetPasswordWithRecoveryToken(recoveryUserName, resetToken, txtPassword.Text)
            ShowSuccessMessage("تم تغيير كلمة المرور بنجاح." & vbCrLf & "يمكنك الآن تسجيل الدخول بكلمة المرور الجديدة.")
            ' Setting DialogResult before Close is what lets the caller tell a completed reset
            ' from a cancel or Escape.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            ShowStatus(ex.Message, True)
        Finally
            SetBusy(False, "حفظ")
        End Try
    End Sub

    ''' <summary>
    ''' The link is disabled while busy, and this check also covers a click that arrives during the
    ''' transition.
    ''' </summary>
    Private Sub lnkResend_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        If busy Then Return
        StartByMobile()
    End Sub

    ''' <summary>
    ''' Going back discards whatever the later step produced, so moving forward again repeats the
    ''' server round trip.
    ''' </summary>
    Private Sub btnBack_Click(sender As Object, e As EventArgs)
        If busy Then Return

        Select Case currentStep
            Case StepMobile
                Me.Close()
            Case StepOtp
                ' Returning to step 1 also drops the token, so a verify from a later request
                ' cannot be paired with an older one.
                resetToken = ""
                testOtpCode = ""
                ShowStep(StepMobile)
            Case StepPassword
                resetToken = ""
                ' ShowStep(StepOtp) also clears txtOtp, so the user must enter a code again and
                ' obtain a new token.
                ShowStep(StepOtp)
        End Select
    End Sub

    ''' <summary>
    ''' One checkbox controls masking on both password boxes at once.
    ''' </summary>
    Private Sub chkShowPassword_CheckedChanged(sender As Object, e As EventArgs)
        Dim state = chkShowPassword.Checked
        txtPassword.UseSystemPasswordChar = Not state
        txtConfirmPassword.UseSystemPasswordChar = Not state
    End Sub

    ''' <summary>
    ''' Control characters pass so that Backspace and clipboard shortcuts still work. Any other
    ''' non-digit key press is swallowed.
    ''' </summary>
    Private Sub DigitsOnly_KeyPress(sender As Object, e As KeyPressEventArgs)
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Always called in pairs from a Try/Finally, so the buttons are re-enabled even when a call
    ''' throws or returns early.
    ''' </summary>
    Private Sub SetBusy(value As Boolean, buttonText As String)
        busy = value
        btnNext.Enabled = Not value
        btnBack.Enabled = Not value
        lnkResend.Enabled = Not value
        ' Overwrites the Next caption that ShowStep set. Callers therefore pass the caption that
        ' fits the step they end up on.
        btnNext.Text = buttonText
        Me.UseWaitCursor = value
    End Sub

    ''' <summary>
    ''' A Nothing message becomes "" before trimming. Errors show in red and success messages in the
    ''' dialog's green.
    ''' </summary>
    Private Sub ShowStatus(messageText As String, isError As Boolean)
        lblStatus.Text = (If(messageText, "")).Trim()
        lblStatus.ForeColor = If(isError, Color.FromArgb(190, 55, 55), Green)
    End Sub

    ''' <summary>
    ''' Looks through this assembly for a type named AppMsg, compared without regard to case. It
    ''' then calls that type's public static Success method with the message, and falls back to a
    ''' plain MessageBox otherwise.
    ''' </summary>
    Private Sub ShowSuccessMessage(messageText As String)
        Try
            Dim appMsgType As Type = Nothing
            ' The first type whose name matches wins, whatever its namespace.
            For Each t As Type In Me.GetType().Assembly.GetTypes()
                If String.Equals(t.Name, "AppMsg", StringComparison.OrdinalIgnoreCase) Then
                    appMsgType = t
                    Exit For
                End If
            Next

            If appMsgType IsNot Nothing Then
                Dim successMethod As System.Reflection.MethodInfo = appMsgType.GetMethod(
                    "Success",
                    System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Static)

                ' Only the parameter count is checked. A wrong parameter type, an ambiguous
                ' overload or an exception inside Success is caught by the empty Catch, which
                ' leads to the MessageBox below.
                If successMethod IsNot Nothing AndAlso successMethod.GetParameters().Length = 1 Then
                    successMethod.Invoke(Nothing, New Object() {messageText})
                    Return
                End If
            End If
        Catch
        End Try

        ' Reached only when the reflective call did not complete and return.
        MessageBox.Show(Me, messageText, "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Draws a 1-pixel rounded border of radius 14. Unlike the form and buttons, the panel gets no
    ''' clip region, so its square corners stay filled.
    ''' </summary>
    Private Sub pnlContent_Paint(sender As Object, e As PaintEventArgs)
        Using path = CreateRoundPath(New Rectangle(0, 0, pnlContent.Width - 1, pnlContent.Height - 1), 14)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            Using borderPen As New Pen(Color.FromArgb(226, 231, 238), 1.0F)
                e.Graphics.DrawPath(borderPen, path)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Regions are applied here, not in the constructor, because the form and controls have their
    ''' final sizes by the time Shown fires.
    ''' </summary>
    Private Sub FrmForgotPassword_Shown(sender As Object, e As EventArgs)
        ApplyRoundedRegion(Me, 18)
        ApplyRoundedRegion(btnBack, 9)
        ApplyRoundedRegion(btnNext, 9)
        ApplyCircularRegion(lblStep1Circle)
        ApplyCircularRegion(lblStep2Circle)
        ApplyCircularRegion(lblStep3Circle)
        txtMobile.Focus()
    End Sub

    ''' <summary>
    ''' Escape closes with no DialogResult. Enter acts as the Next button for whichever step is
    ''' current.
    ''' </summary>
    Private Sub FrmForgotPassword_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            Me.Close()
            e.Handled = True
        ElseIf e.KeyCode = Keys.Enter Then
            btnNext.PerformClick()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The path traces four quarter-circle corner arcs clockwise from the top-left, and CloseFigure
    ''' joins them with straight edges. For radius 18 each corner is cut by an arc inside a 36×36
    ''' square at that corner.
    ''' </summary>
    Private Shared Function CreateRoundPath(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        Dim diameter As Integer = radius * 2
        path.StartFigure()
        ' The angles go top-left 180→270, top-right 270→360, bottom-right 0→90, bottom-left
        ' 90→180, so the arcs chain into one continuous outline.
        path.AddArc(rect.Left, rect.Top, diameter, diameter, 180, 90)
        path.AddArc(rect.Right - diameter, rect.Top, diameter, diameter, 270, 90)
        path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0, 90)
        path.AddArc(rect.Left, rect.Bottom - diameter, diameter, diameter, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>
    ''' Zero-sized or Nothing controls are skipped. The control is first squared to its shorter side
    ''' so the ellipse is a true circle.
    ''' </summary>
    Private Shared Sub ApplyCircularRegion(target As Control)
        If target Is Nothing OrElse target.Width <= 0 OrElse target.Height <= 0 Then Return
        ' A 32×32 step circle stays 32×32, and the ellipse is drawn from 0,0 to 31,31 so it fits
        ' within the pixel bounds.
        Dim size As Integer = Math.Min(target.Width, target.Height)
        target.Width = size
        target.Height = size
        Using path As New GraphicsPath()
            path.AddEllipse(0, 0, size - 1, size - 1)
            target.Region = New Region(path)
        End Using
    End Sub

    ''' <summary>
    ''' Unlike OnPaint's border, the rectangle here is not inset. The clip covers the control's full
    ''' width and height, with the corners rounded by the given radius.
    ''' </summary>
    Private Shared Sub ApplyRoundedRegion(target As Control, radius As Integer)
        If target Is Nothing OrElse target.Width <= 0 OrElse target.Height <= 0 Then Return
        Using path = CreateRoundPath(New Rectangle(0, 0, target.Width, target.Height), radius)
            target.Region = New Region(path)
        End Using
    End Sub
End Class
