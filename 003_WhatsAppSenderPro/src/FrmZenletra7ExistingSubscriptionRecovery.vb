' Runs a stepwise dialog that restores an earlier subscription on this device. The user enters the
' registered mobile number, then receives and enters a six-digit one-time code. If no
' administrator account exists yet, the user also sets a password for the 'admin' user. One button
' drives every step: ContinueRecovery picks the next action from _requestSent and _otpVerified,
' and each async step wraps its remote call in SetBusy and ShowStatus. SetSchoolCode must run
' before the first step, since every remote and local call keys on _schoolCode.
Imports System.Text.RegularExpressions

Public Class FrmZenletra7ExistingSubscriptionRecovery

    ''' <summary>
    ''' Grant and operation id come only from a successful verification and are cleared when the
    ''' mobile number changes after a request; saving refuses to run while either is blank.
    ''' </summary>
    Private _recoveryAdminGrant As String = ""
    Private _recoveryAdminOperationId As String = ""
    ''' <summary>
    ''' _requestSent and _otpVerified together mark the step: with neither set the next click asks
    ''' for a code, with only _requestSent set it verifies the code, and with _otpVerified set it
    ''' saves the password.
    ''' </summary>
    Private _otpVerified As Boolean = False
    Private _schoolCode As String = ""
    Private _requestSent As Boolean = False
    ''' <summary>
    ''' Set by SetBusy while a remote call is pending, so a second click or Enter press is ignored.
    ''' </summary>
    Private _busy As Boolean = False
    ''' <summary>
    ''' Decides whether the new-subscription link closes the dialog with Retry or only shows an
    ''' information box; only OfferNewActivation sets it.
    ''' </summary>
    Private _newActivationAllowed As Boolean = False

    ''' <summary>
    ''' Builds the whole layout in code at its smallest size; the code and password controls are
    ''' created hidden, and ApplyOtpLayout later grows the card and window to reveal them.
    ''' </summary>
    Public Sub New()
        Text = "DRAVOVO | استعادة الاشتراك"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(560, 395)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = True
        RightToLeft = RightToLeft.Yes
        RightToLeftLayout = True
        BackColor = Color.FromArgb(245, 247, 250)
        Font = New Font("Cairo", 9.0F, FontStyle.Regular)

        Dim header As New Panel() With {.Bounds = New Rectangle(0, 0, 560, 110), .BackColor = Color.FromArgb(8, 37, 79)}
        Dim accent As New Panel() With {.Bounds = New Rectangle(0, 106, 560, 4), .BackColor = Color.FromArgb(0, 155, 104)}
        Dim title As New Label() With {.Text = "استعادة الاشتراك السابق", .Bounds = New Rectangle(40, 19, 480, 42), .Font = New Font("Cairo", 15.0F, FontStyle.Bold), .ForeColor = Color.White, .TextAlign = ContentAlignment.MiddleCenter}
        lblSubtitle.Text = "استعد ربط الجهاز باستخدام الجوال المسجل في DRAVOVO"
        lblSubtitle.SetBounds(25, 63, 510, 30)
        lblSubtitle.ForeColor = Color.FromArgb(222, 233, 245)
        lblSubtitle.TextAlign = ContentAlignment.MiddleCenter
        header.Controls.Add(title)
        header.Controls.Add(lblSubtitle)
        header.Controls.Add(accent)

        ' The password controls sit below y=185, so the card's initial height clips them; they
        ' only fit once the verified layout raises the card to 420.
        Dim card As New Panel() With {.Bounds = New Rectangle(26, 125, 508, 185), .BackColor = Color.White}
        lblSchoolCode.SetBounds(24, 10, 460, 33)
        lblSchoolCode.Text = "اشتراك المجمع"
        lblSchoolCode.Font = New Font("Cairo", 9.5F, FontStyle.Bold)
        lblSchoolCode.ForeColor = Color.FromArgb(8, 37, 79)
        lblSchoolCode.TextAlign = ContentAlignment.MiddleCenter
        Dim lblMobile As New Label() With {.Text = "رقم الجوال المسجل للاشتراك", .Bounds = New Rectangle(30, 49, 448, 26), .TextAlign = ContentAlignment.MiddleRight, .ForeColor = Color.FromArgb(60, 72, 90)}
        txtMobile.SetBounds(30, 79, 448, 35)
        txtMobile.MaxLength = 15
        txtMobile.Font = New Font("Segoe UI", 11.0F)
        txtMobile.RightToLeft = RightToLeft.No
        txtMobile.TextAlign = HorizontalAlignment.Center
        txtMobile.BorderStyle = BorderStyle.FixedSingle
        txtMobile.BackColor = Color.FromArgb(250, 251, 253)
        lblOtp.Text = "رمز التحقق (6 أرقام)"
        lblOtp.SetBounds(30, 120, 448, 24)
        lblOtp.ForeColor = Color.FromArgb(60, 72, 90)
        lblOtp.TextAlign = ContentAlignment.MiddleRight
        lblOtp.Visible = False
        txtOtp.SetBounds(30, 147, 448, 35)
        txtOtp.MaxLength = 6
        txtOtp.Font = New Font("Segoe UI", 12.0F)
        txtOtp.RightToLeft = RightToLeft.No
        txtOtp.TextAlign = HorizontalAlignment.Center
        txtOtp.BorderStyle = BorderStyle.FixedSingle
        txtOtp.BackColor = Color.FromArgb(250, 251, 253)
        txtOtp.Visible = False
        lblUsername.Text = "اسم المستخدم لتسجيل الدخول:  admin"
        lblUsername.SetBounds(30, 190, 448, 30)
        lblUsername.TextAlign = ContentAlignment.MiddleRight
        lblUsername.Font = New Font("Cairo", 10.0F, FontStyle.Bold)
        lblUsername.ForeColor = Color.FromArgb(8, 37, 79)
        lblUsername.Visible = False
        lblNewPassword.Text = "كلمة مرور مدير المجمع"
        lblNewPassword.SetBounds(30, 230, 448, 24)
        lblNewPassword.TextAlign = ContentAlignment.MiddleRight
        lblNewPassword.ForeColor = Color.FromArgb(60, 72, 90)
        lblNewPassword.Visible = False
        txtNewPassword.SetBounds(30, 256, 448, 35)
        txtNewPassword.UseSystemPasswordChar = True
        txtNewPassword.Font = New Font("Segoe UI", 11.0F)
        txtNewPassword.RightToLeft = RightToLeft.No
        txtNewPassword.Visible = False
        lblConfirmPassword.Text = "تأكيد كلمة المرور"
        lblConfirmPassword.SetBounds(30, 299, 448, 24)
        lblConfirmPassword.TextAlign = ContentAlignment.MiddleRight
        lblConfirmPassword.ForeColor = Color.FromArgb(60, 72, 90)
        lblConfirmPassword.Visible = False
        txtConfirmPassword.SetBounds(30, 325, 448, 35)
        txtConfirmPassword.UseSystemPasswordChar = True
        txtConfirmPassword.Font = New Font("Segoe UI", 11.0F)
        txtConfirmPassword.RightToLeft = RightToLeft.No
        txtConfirmPassword.Visible = False
        btnContinue.Text = "إرسال رمز التحقق"
        btnContinue.SetBounds(30, 132, 448, 42)
        btnContinue.Font = New Font("Cairo", 9.5F, FontStyle.Bold)
        btnContinue.BackColor = Color.FromArgb(8, 37, 79)
        btnContinue.ForeColor = Color.White
        btnContinue.FlatStyle = FlatStyle.Flat
        btnContinue.FlatAppearance.BorderSize = 0
        btnContinue.Cursor = Cursors.Hand
        ' Every step goes through this handler; AcceptButton below also routes Enter to it.
        AddHandler btnContinue.Click, AddressOf ContinueRecovery
        card.Controls.AddRange(New Control() {lblSchoolCode, lblMobile, txtMobile, lblOtp, txtOtp, lblUsername, lblNewPassword, txtNewPassword, lblConfirmPassword, txtConfirmPassword, btnContinue})
        recoveryCard = card

        lblMessage.SetBounds(36, 315, 488, 34)
        lblMessage.ForeColor = Color.FromArgb(170, 55, 55)
        lblMessage.TextAlign = ContentAlignment.MiddleCenter
        lblMessage.AutoEllipsis = True
        lblMessage.Font = New Font("Cairo", 7.5F)
        btnNew.Text = "طلب اشتراك جديد من إدارة DRAVOVO"
        btnNew.SetBounds(168, 354, 288, 25)
        btnNew.TextAlign = ContentAlignment.MiddleCenter
        btnNew.LinkColor = Color.FromArgb(85, 105, 132)
        btnNew.Font = New Font("Cairo", 7.5F)
        btnNew.LinkBehavior = LinkBehavior.HoverUnderline
        AddHandler btnNew.LinkClicked, Sub()
                                           If _newActivationAllowed Then
                                               DialogResult = DialogResult.Retry
                                               Close()
                                           Else
                                               MessageBox.Show("الاشتراك الجديد يصدر فقط عن إدارة DRAVOVO. لن يتم تعديل اشتراكك السابق.", "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                           End If
                                       End Sub
        btnCancel.Text = "إغلاق"
        btnCancel.SetBounds(26, 354, 105, 27)
        btnCancel.FlatStyle = FlatStyle.Flat
        btnCancel.FlatAppearance.BorderSize = 0
        btnCancel.ForeColor = Color.FromArgb(95, 107, 125)
        btnCancel.BackColor = Color.FromArgb(235, 239, 244)
        AddHandler btnCancel.Click, Sub() Close()
        Controls.Add(header)
        Controls.Add(card)
        Controls.Add(btnNew)
        Controls.Add(btnCancel)
        Controls.Add(lblMessage)
        AcceptButton = btnContinue
        CancelButton = btnCancel
        AddHandler Shown, Sub() txtMobile.Focus()
        ' Editing the number after a code was requested discards that request, so a code is never
        ' verified against a different number than the one it was sent to.
        AddHandler txtMobile.TextChanged, AddressOf ResetOtpOnMobileChange
    End Sub

    ''' <summary>
    ''' Call this before showing the dialog so the link closes with Retry instead of showing the
    ''' information box.
    ''' </summary>
    Public Sub OfferNewActivation()
        _newActivationAllowed = True
        btnNew.Text = "لدي كود تفعيل اشتراك جديد"
    End Sub

    Public Sub SetSchoolCode(code As String)
        ' Concatenating with an empty string turns Nothing into an empty string before trimming;
        ' for example ' cmp12 ' becomes 'CMP12'.
        _schoolCode = (code & "").Trim().ToUpperInvariant()
        lblSchoolCode.Text = "المجمع " & _schoolCode & "  •  اشتراك سابق"
    End Sub

    Private Sub ResetOtpOnMobileChange(sender As Object, e As EventArgs)
        ' Does nothing until a request was sent, so typing the number the first time triggers no
        ' reset.
        If Not _requestSent Then Return
        _requestSent = False
        _otpVerified = False
        _recoveryAdminGrant = ""
        _recoveryAdminOperationId = ""
        txtNewPassword.Clear()
        txtConfirmPassword.Clear()
        txtNewPassword.Visible = False
        txtConfirmPassword.Visible = False
        lblUsername.Visible = False
        lblNewPassword.Visible = False
        lblConfirmPassword.Visible = False
        txtOtp.Clear()
        txtOtp.Visible = False
        lblOtp.Visible = False
        btnContinue.Text = "إرسال رمز التحقق"
        ' _otpVerified is cleared above first; otherwise ApplyOtpLayout would keep the tall
        ' verified layout.
        ApplyOtpLayout(False)
    End Sub

    ''' <summary>
    ''' Chooses one of three fixed layouts, and the verified state wins over otpVisible. The card
    ''' starts at y=125, so a height of 185 ends at 310 with the message at 315. A height of 255
    ''' ends at 380 with the message at 385, and 420 ends at 545 with the message at 552. The window
    ''' grows from 395 to 465 to 630 to match.
    ''' </summary>
    Private Sub ApplyOtpLayout(otpVisible As Boolean)
        If recoveryCard Is Nothing Then Return
        If _otpVerified Then
            recoveryCard.Height = 420
            btnContinue.Top = 372
            lblMessage.Top = 552
            btnNew.Top = 591
            btnCancel.Top = 591
            ClientSize = New Size(560, 630)
        ElseIf otpVisible Then
            recoveryCard.Height = 255
            btnContinue.Top = 196
            lblMessage.Top = 385
            btnNew.Top = 424
            btnCancel.Top = 424
            ClientSize = New Size(560, 465)
        Else
            recoveryCard.Height = 185
            btnContinue.Top = 132
            lblMessage.Top = 315
            btnNew.Top = 354
            btnCancel.Top = 354
            ClientSize = New Size(560, 395)
        End If
    End Sub

    Private Sub SetBusy(value As Boolean)
        _busy = value
        btnContinue.Enabled = Not value
        ' The mobile and code boxes stay disabled after verification even when busy ends, so the
        ' verified number and code can't be altered before saving.
        txtMobile.Enabled = Not value AndAlso Not _otpVerified
        txtOtp.Enabled = Not value AndAlso Not _otpVerified
        txtNewPassword.Enabled = Not value
        txtConfirmPassword.Enabled = Not value
        btnNew.Enabled = Not value
        btnCancel.Enabled = Not value
        Cursor = If(value, Cursors.WaitCursor, Cursors.Default)
    End Sub

    Private Sub ShowStatus(message As String, isError As Boolean)
        lblMessage.Text = message
        lblMessage.ForeColor = If(isError, Color.FromArgb(170, 55, 55), Color.FromArgb(0, 125, 82))
        lblMessage.BringToFront()
        ' The new-subscription link shows only while the status text is empty; any message, error
        ' or progress hides it.
        btnNew.Visible = message = ""
    End Sub

    Private Function FriendlyError(ex As Exception) As String
        ' A missing server endpoint is recognised by '404' or 'Not Found' anywhere in the message;
        ' all other errors are shown with their own text after a fixed prefix.
        Dim text = If(ex.Message, "")
        If text.IndexOf("404", StringComparison.OrdinalIgnoreCase) >= 0 OrElse text.IndexOf("Not Found", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "خدمة الاستعادة غير مفعلة على السيرفر حاليًا؛ لم تتغير بيانات اشتراكك."
        End If
        Return "تعذرت العملية: " & text
    End Function

    Private Sub EnsureRecoveredComplexLocalActivationIfNeeded()
        Using conn As New Data.SqlClient.SqlConnection(ModuleConnection.ComplexDirectoryConnectionString)
            conn.Open()
            ' An aggregate without GROUP BY returns exactly one row, so MAX(CASE ...) folds the
            ' two setting rows into two columns, each NULL when that setting is absent.
            Using cmd As New Data.SqlClient.SqlCommand("SELECT MAX(CASE WHEN SettingName=N'PlatformActivated' THEN SettingValue END), MAX(CASE WHEN SettingName=N'PlatformActivationSchoolCode' THEN SettingValue END) FROM dbo.SystemSettings WHERE SettingName IN (N'PlatformActivated',N'PlatformActivationSchoolCode')", conn)
                Using reader = cmd.ExecuteReader()
                    If reader.Read() Then
                        Dim activated = If(reader.IsDBNull(0), "", Convert.ToString(reader.GetValue(0)).Trim())
                        Dim activationCode = If(reader.IsDBNull(1), "", Convert.ToString(reader.GetValue(1)).Trim())
                        ' Re-activation is skipped only when the flag is exactly '1' and the
                        ' stored code equals _schoolCode ignoring case. For example, stored
                        ' 'cmp12' with _schoolCode 'CMP12' returns here, while stored 'CMP99'
                        ' falls through.
                        If activated = "1" AndAlso String.Equals(activationCode, _schoolCode, StringComparison.OrdinalIgnoreCase) Then Return
                    End If
                End Using
            End Using
        End Using
        ' The connection is already closed here. Codes beginning with 'CMP' take the complex path;
        ' any other code takes the standalone path, which also gets the school name and the
        ' entered mobile.
        If _schoolCode.StartsWith("CMP", StringComparison.OrdinalIgnoreCase) Then
            Program.EnsureRecoveredComplexLocalActivation(_schoolCode)
        Else
            Program.EnsureRecoveredStandaloneLocalActivation(_schoolCode, Zenletra7WhatsAppService.CurrentSchoolName, txtMobile.Text.Trim())
        End If
    End Sub

    Private Async Sub ContinueRecovery(sender As Object, e As EventArgs)
        ' Drops clicks while a step is running, including Enter through AcceptButton.
        If _busy Then Return
        If _otpVerified Then
            Await SaveRecoveredManagerAsync()
        ElseIf Not _requestSent Then
            Await RequestOtpAsync()
        Else
            Await VerifyOtpAsync()
        End If
    End Sub

    Private Async Function SaveRecoveredManagerAsync() As Task
        ' Stops a save that reaches here without the grant and operation id from VerifyOtpAsync.
        If Not _otpVerified OrElse String.IsNullOrWhiteSpace(_recoveryAdminGrant) OrElse String.IsNullOrWhiteSpace(_recoveryAdminOperationId) Then
            ShowStatus("يلزم التحقق من رمز الجوال أولاً.", True)
            Return
        End If
        ' The mismatch is checked before the length, so two different short passwords report the
        ' mismatch.
        If txtNewPassword.Text <> txtConfirmPassword.Text Then
            ShowStatus("كلمتا المرور غير متطابقتين.", True)
            txtConfirmPassword.Focus()
            Return
        End If
        If txtNewPassword.Text.Length < 8 Then
            ShowStatus("يجب ألا تقل كلمة المرور عن 8 أحرف.", True)
            txtNewPassword.Focus()
            Return
        End If
        SetBusy(True)
        ShowStatus("جاري حفظ حساب المدير...", False)
        Try
            ' The password is read on the UI thread before the background call.
            Dim password = txtNewPassword.Text
            ' Runs synchronously before the account is created, so the local activation settings
            ' exist first; if it throws, no account is created and the catch shows the error.
            EnsureRecoveredComplexLocalActivationIfNeeded()
            Dim recoveredAdmin = Await Task.Run(Function() SecurityManager.CreateRecoveredFirstAdministrator(_schoolCode, _recoveryAdminGrant, _recoveryAdminOperationId, "مدير المجمع", "admin", password, txtMobile.Text.Trim()))
            ' A Nothing result is turned into an exception so it follows the same error path as a
            ' thrown failure.
            If recoveredAdmin Is Nothing Then Throw New InvalidOperationException("تعذر حفظ حساب المدير.")
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            ShowStatus(FriendlyError(ex), True)
        Finally
            SetBusy(False)
        End Try
    End Function

    Private Async Function RequestOtpAsync() As Task
        Dim mobile = txtMobile.Text.Trim()
        ' Accepts exactly ten digits starting with 05: '0512345678' passes, while '512345678' or a
        ' number with a leading country code fails.
        If Not Regex.IsMatch(mobile, "^05[0-9]{8}$") Then
            ShowStatus("أدخل رقم جوال سعودي يبدأ بـ 05 ويتكون من 10 أرقام.", True)
            txtMobile.Focus()
            Return
        End If
        SetBusy(True)
        ShowStatus("جاري إرسال رمز التحقق إلى الجوال المسجل...", False)
        Try
            Dim status = Await Task.Run(Function() Zenletra7WhatsAppService.RequestExistingSubscriptionRecoveryOtp(_schoolCode, mobile))
            ' Set only after the call returns, so a failed request leaves the dialog at the first
            ' step and the next click asks again.
            _requestSent = True
            txtOtp.Visible = True
            lblOtp.Visible = True
            ApplyOtpLayout(True)
            btnContinue.Text = "التحقق واستعادة الجهاز"
            ' A blank status from the service is replaced by a default confirmation.
            ShowStatus(If(String.IsNullOrWhiteSpace(status), "تم طلب رمز التحقق.", status), False)
            txtOtp.Focus()
        Catch ex As Exception
            ShowStatus(FriendlyError(ex), True)
        Finally
            SetBusy(False)
            ' txtOtp is disabled while busy, so the focus call inside Try has no effect; focusing
            ' again after SetBusy(False) has re-enabled it puts the cursor in the code box.
            If _requestSent Then txtOtp.Focus()
        End Try
    End Function

    Private Async Function VerifyOtpAsync() As Task
        ' Checks the trimmed text, so surrounding spaces are ignored, while letters or fewer than
        ' six digits stop here.
        If Not Regex.IsMatch(txtOtp.Text.Trim(), "^[0-9]{6}$") Then
            ShowStatus("أدخل رمز التحقق المكون من 6 أرقام.", True)
            txtOtp.Focus()
            Return
        End If
        SetBusy(True)
        ShowStatus("جاري التحقق من الرمز وربط الجهاز...", False)
        Try
            Dim result = Await Task.Run(Function() Zenletra7WhatsAppService.VerifyAndRestoreExistingSubscription(_schoolCode, txtMobile.Text.Trim(), txtOtp.Text.Trim()))
            ' A failed result is rethrown so its server message reaches the error label through
            ' FriendlyError.
            If Not result.Success Then Throw New InvalidOperationException(result.Message)
            If String.IsNullOrWhiteSpace(result.RecoveryAdminGrant) OrElse String.IsNullOrWhiteSpace(result.RecoveryAdminOperationId) Then
                Throw New InvalidOperationException("تحقق الرمز لكن لم يصل تصريح استعادة المدير. لم يُنشأ حساب.")
            End If
            _recoveryAdminGrant = result.RecoveryAdminGrant
            _recoveryAdminOperationId = result.RecoveryAdminOperationId
            ' The grant and operation id are stored before this check so both branches can use
            ' them.
            Dim managerExists = Await Task.Run(Function() SecurityManager.HasRecoveredComplexAdministrator(_schoolCode))
            ' If the complex already has an administrator, the device is rebound with the grant
            ' and the dialog closes with OK without asking for a password.
            If managerExists Then
                Await Task.Run(Sub() SecurityManager.RebindExistingComplexAfterVerifiedOtp(_schoolCode, _recoveryAdminGrant, _recoveryAdminOperationId))
                DialogResult = DialogResult.OK
                Close()
                Return
            End If

            ' Set before ApplyOtpLayout below so the tall password layout is chosen, and before
            ' Finally so SetBusy(False) keeps the mobile and code boxes locked.
            _otpVerified = True
            txtMobile.Enabled = False
            txtOtp.Enabled = False
            lblUsername.Visible = True
            txtNewPassword.Visible = True
            txtConfirmPassword.Visible = True
            lblNewPassword.Visible = True
            lblConfirmPassword.Visible = True
            btnContinue.Text = "حفظ وفتح تسجيل الدخول"
            ApplyOtpLayout(True)
            ShowStatus("اسم المستخدم هو admin. أدخل كلمة المرور الجديدة وأكّدها.", False)
            txtNewPassword.Focus()
        Catch ex As Exception
            ShowStatus(FriendlyError(ex), True)
        Finally
            SetBusy(False)
        End Try
    End Function
End Class
