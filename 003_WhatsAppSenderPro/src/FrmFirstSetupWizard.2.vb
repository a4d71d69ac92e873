' Talks to the activation server and builds two screens of the first-run setup wizard: the
' administrator-account step and the school-information step. SendActivationRequest hand-builds a
' JSON body and posts it, with a hashed device key from GetPlatformDeviceKey. It reads the reply
' with small regex helpers, ReadJsonBoolean and ReadJsonString, rather than a JSON parser. The
' step builders create controls on a card inside pnlContent and store them in form fields, so the
' wizard's other handlers can read the entered values later. Logo choice and saving share
' SelectedLogoPath and SavedLogoPath, and the mobile helpers check numbers as ten digits beginning
' with 05.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class FrmFirstSetupWizard
    Inherits Form


    Private Sub RecoverStandaloneSubscription_Click(sender As Object, e As LinkLabelLinkClickedEventArgs)
        ' Clicks are ignored while the wizard is busy or on a secondary device, so recovery can
        ' only start from the main device.
        If IsBusy OrElse ModuleConnection.IsSecondaryDevice Then Return
        ' A missing text box counts as empty input, which then fails the pattern check below and
        ' shows the error instead of throwing.
        Dim schoolCode = NormalizeSchoolCodeInput(If(txtMinistryNumber Is Nothing, "", txtMinistryNumber.Text))
        ' After normalization the code must be 3 to 30 uppercase letters or digits. Codes starting
        ' with CMP are rejected here even when they match the pattern.
        If Regex.IsMatch(schoolCode, "^[A-Z0-9]{3,30}$") = False OrElse
           schoolCode.StartsWith("CMP", StringComparison.OrdinalIgnoreCase) Then
            ShowStepError(lblActivationStatus, "أدخل الرقم الوزاري للمدرسة المستقلة أولاً.")
            Return
        End If
        Using dialog = New FrmZenletra7ExistingSubscriptionRecovery()
            dialog.SetSchoolCode(schoolCode)
            ' Only a confirmed recovery ends the wizard, and it closes with OK. Cancelling the
            ' dialog leaves the wizard open on its current step.
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                DialogResult = DialogResult.OK
                Close()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Never throws: every failure comes back as Success False with a message. A reply that lacks a
    ''' "success": true pair also counts as failure.
    ''' </summary>
    Private Function SendActivationRequest(schoolCode As String, activationCode As String) As ActivationApiResult
        Dim result As New ActivationApiResult
        Try
            ' This assigns the process-wide protocol setting, so it also applies to any later
            ' HttpWebRequest made by the application.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim q As String = Chr(34)
            Dim machineName As String = Environment.MachineName.Trim()
            ' The device name must not be blank in the request, so an empty machine name is
            ' replaced by a fixed fallback name.
            If machineName = "" Then machineName = "DRAVOVO-PC"

            ' Each value goes through EscapeJson so that quotes or backslashes in a code or
            ' machine name cannot break the hand-built JSON string.
            Dim body As String =
                "{" & q & "schoolCode" & q & ":" & q & EscapeJson(schoolCode) & q & "," &
                      q & "activationCode" & q & ":" & q & EscapeJson(activationCode) & q & "," &
                      q & "deviceName" & q & ":" & q & EscapeJson(machineName) & q & "," &
                      q & "deviceKey" & q & ":" & q & EscapeJson(GetPlatformDeviceKey()) & q & "}"

            Dim req As HttpWebRequest = DirectCast(WebRequest.Create(ACTIVATE_URL), HttpWebRequest)
            req.Method = "POST"
            req.Accept = "application/json"
            req.ContentType = "application/json; charset=utf-8"
            ' Both the connect/response timeout and the stream read/write timeout are 30000 ms, so
            ' a stalled server fails after about 30 seconds per phase.
            req.Timeout = 30000
            req.ReadWriteTimeout = 30000
            req.KeepAlive = False

            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            ' ContentLength is the UTF-8 byte count, not the character count, so non-ASCII input
            ' (for example Arabic text) still declares the correct length.
            req.ContentLength = bytes.Length
            Using stream As IO.Stream = req.GetRequestStream()
                stream.Write(bytes, 0, bytes.Length)
            End Using

            Dim responseText As String = ""
            Try
                Using resp As HttpWebResponse = DirectCast(req.GetResponse(), HttpWebResponse)
                    Using reader As StreamReader = New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                        responseText = reader.ReadToEnd()
                    End Using
                End Using
            Catch ex As WebException
                If ex.Response IsNot Nothing Then
                    Using errResp As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
                        Using reader As StreamReader = New StreamReader(errResp.GetResponseStream(), Encoding.UTF8)
                            responseText = reader.ReadToEnd()
                        End Using
                    End Using
                Else
                    result.Success = False
                    result.Message = "تعذر الاتصال بخادم DRAVOVO." & vbCrLf & ex.Message
                    Return result
                End If
            End Try

            ' Parsing shares one path for normal and error replies. A missing or malformed field
            ' yields False or an empty string rather than an exception.
            result.Success = ReadJsonBoolean(responseText, "success")
            result.Message = ReadJsonString(responseText, "message")
            result.SchoolName = ReadJsonString(responseText, "schoolName")
            Return result
        Catch ex As Exception
            result.Success = False
            result.Message = "تعذر الاتصال بخادم DRAVOVO." & vbCrLf & ex.Message
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Returns 64 uppercase hex characters: the SHA-256 of machine name, user domain and OS version
    ''' string, each trimmed and upper-cased and joined with "|". The key is the same between runs
    ''' while those three values stay unchanged; a change to any of them gives a different key.
    ''' </summary>
    Private Function GetPlatformDeviceKey() As String
        Dim stableMachineInfo As String =
            Environment.MachineName.Trim().ToUpperInvariant() & "|" &
            Environment.UserDomainName.Trim().ToUpperInvariant() & "|" &
            Environment.OSVersion.VersionString.Trim().ToUpperInvariant()

        Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Dim hash As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(stableMachineInfo))
            ' BitConverter writes bytes as "AB-CD-…", so removing the dashes leaves plain hex of
            ' 32 bytes × 2 = 64 characters.
            Return BitConverter.ToString(hash).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' Makes ministry numbers typed on Arabic keyboards comparable to ASCII codes. Arabic-Indic and
    ''' Extended Arabic-Indic digits become 0–9, and invisible direction marks are dropped before
    ''' the result is trimmed and upper-cased.
    ''' </summary>
    Private Function NormalizeSchoolCodeInput(value As String) As String
        If value Is Nothing Then Return ""
        Dim normalized As String = value.Trim()
        Dim builder As New Text.StringBuilder()

        For Each ch As Char In normalized
            Select Case ch
                ' Offset mapping: U+0663 minus U+0660 is 3, and 3 plus the code of "0" (48) is 51,
                ' which is "3". So "١٢٣" becomes "123".
                Case ChrW(&H660) To ChrW(&H669)
                    builder.Append(ChrW(AscW(ch) - AscW(ChrW(&H660)) + AscW("0"c)))
                Case ChrW(&H6F0) To ChrW(&H6F9)
                    builder.Append(ChrW(AscW(ch) - AscW(ChrW(&H6F0)) + AscW("0"c)))
                ' An empty Case body drops these characters. They are left-to-right, right-to-left
                ' and embedding/override marks that a pasted code often carries invisibly.
                Case ChrW(&H200E), ChrW(&H200F), ChrW(&H202A), ChrW(&H202B), ChrW(&H202C), ChrW(&H202D), ChrW(&H202E)
                Case Else
                    builder.Append(ch)
            End Select
        Next

        Return builder.ToString().Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Backslashes are doubled first; otherwise the backslashes added for quotes and control
    ''' characters would be doubled again.
    ''' </summary>
    Private Function EscapeJson(value As String) As String
        If value Is Nothing Then Return ""
        Dim q As String = Chr(34)
        Return value.Replace("\", "\\").Replace(q, "\" & q) _
                    .Replace(Chr(13), "\r").Replace(Chr(10), "\n").Replace(Chr(9), "\t")
    End Function

    ''' <summary>
    ''' Matches the first "name": true/false pair anywhere in the text, ignoring case and nesting. A
    ''' missing key, a non-boolean value or empty input all return False.
    ''' </summary>
    Private Function ReadJsonBoolean(json As String, propertyName As String) As Boolean
        If String.IsNullOrWhiteSpace(json) Then Return False
        Dim q As String = Chr(34)
        Dim pattern As String = q & Regex.Escape(propertyName) & q & "\s*:\s*(true|false)"
        Dim m As Match = Regex.Match(json, pattern, RegexOptions.IgnoreCase)
        If Not m.Success Then Return False
        Return String.Equals(m.Groups(1).Value, "true", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Captures the first quoted value after "name": and lets escaped characters such as \" stay
    ''' inside the capture. For example, {"message":"a\"b"} captures a\"b, which unescaping turns
    ''' into a"b. A missing key or a non-string value returns an empty string.
    ''' </summary>
    Private Function ReadJsonString(json As String, propertyName As String) As String
        If String.IsNullOrWhiteSpace(json) Then Return ""
        Dim q As String = Chr(34)
        Dim pattern As String = q & Regex.Escape(propertyName) & q & "\s*:\s*" & q & "((?:\\.|[^" & q & "])*)" & q
        Dim m As Match = Regex.Match(json, pattern, RegexOptions.IgnoreCase)
        If Not m.Success Then Return ""
        Return Regex.Replace(m.Groups(1).Value, "\\(u[0-9A-Fa-f]{4}|.)", AddressOf UnescapeJsonToken)
    End Function

    ''' <summary>
    ''' For "u0041" (length 5) the four hex digits give code 65, which is "A". The named escapes map
    ''' to control characters. Any other escaped character, such as \", \\ or \/, returns that
    ''' character itself.
    ''' </summary>
    Private Function UnescapeJsonToken(token As Match) As String
        Dim s As String = token.Groups(1).Value
        If s.Length = 5 Then Return ChrW(Convert.ToInt32(s.Substring(1), 16)).ToString()
        Select Case s
            Case "r" : Return vbCr
            Case "n" : Return vbLf
            Case "t" : Return vbTab
            Case "b" : Return vbBack
            Case "f" : Return vbFormFeed
            Case Else : Return s
        End Select
    End Function


    ''' <summary>
    ''' Builds the administrator card in one of three states. Either a principal already exists and
    ''' the fields are locked, or one is saved locally but awaits server confirmation, or a new
    ''' account is needed, in which case OTP controls are added.
    ''' </summary>
    Private Sub ShowAdministratorStep()
        Dim card As Panel = CreateCard()

        Dim lblTitle As Label = New Label() With {
            .Text = If(IsComplexActivationForSetup(), "إنشاء حساب مدير المجمع", "إنشاء حساب مدير المدرسة"),
            .Location = New Point(110, 8),
            .Size = New Size(504, 30),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = Navy,
            .Font = New Font("Cairo", 12.0F, FontStyle.Bold)
        }
        Dim lblHint As Label = New Label() With {
            .Text = If(IsComplexActivationForSetup(), "سيستخدم مدير المجمع هذا الحساب لإدارة مراحل المجمع", "سيستخدم المدير هذا الحساب للدخول إلى منصة DRAVOVO"),
            .Location = New Point(110, 36),
            .Size = New Size(504, 20),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = MutedText,
            .Font = New Font("Cairo", 7.2F)
        }

        ' Two 220-pixel columns at x=125 and x=379 sit side by side. The confirmation box is
        ' centred between them at x=252.
        Dim width As Integer = 220
        Dim firstColumn As Integer = 125
        Dim secondColumn As Integer = 379

        Dim lblFullName As Label = CreateSetupLabel("اسم المدير", secondColumn, 58, width)
        txtAdminFullName = CreateSetupTextBox(secondColumn, 80, width, False)

        Dim lblUserName As Label = CreateSetupLabel("اسم المستخدم", secondColumn, 113, width)
        txtAdminUserName = CreateSetupTextBox(secondColumn, 135, width, False)

        Dim lblMobile As Label = CreateSetupLabel("رقم جوال المدير", firstColumn, 58, width)
        txtAdminMobile = CreateSetupTextBox(firstColumn, 80, width, False)
        txtAdminMobile.RightToLeft = RightToLeft.No
        ' The 10-character limit matches the 05XXXXXXXX form that IsValidSaudiMobile accepts.
        txtAdminMobile.MaxLength = 10

        Dim lblPassword As Label = CreateSetupLabel("كلمة المرور", firstColumn, 113, width)
        txtAdminPassword = CreateSetupTextBox(firstColumn, 135, width, True)

        Dim lblPasswordConfirm As Label = CreateSetupLabel("تأكيد كلمة المرور", 252, 168, width)
        txtAdminPasswordConfirm = CreateSetupTextBox(252, 190, width, True)

        lblAdminStatus = New Label() With {
            .Location = New Point(85, 224),
            .Size = New Size(554, 48),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = MutedText,
            .Font = New Font("Cairo", 6.9F)
        }

        ' Failures during security initialization are swallowed, so AdministratorCompleted keeps
        ' whatever value it already had and the step still renders.
        Try
            SecurityManager.InitializeSecurity()
            ' An existing principal counts as completed only when no server confirmation is still
            ' pending for the activated school.
            If HasPrincipalSetupUser() AndAlso Not SecurityManager.HasPendingPrincipalConfirmation(ActivatedSchoolCode) Then
                AdministratorCompleted = True
            End If
        Catch
        End Try

        If AdministratorCompleted Then
            lblAdminStatus.Text = "✓ يوجد حساب مدير محفوظ مسبقًا"
            lblAdminStatus.ForeColor = Green
            SetAdminControlsEnabled(False)
        ElseIf SecurityManager.HasPendingPrincipalConfirmation(ActivatedSchoolCode) Then
            lblAdminStatus.Text = "تم حفظ المدير في SQL. اضغط التالي لاستكمال تأكيده على الخادم دون إنشاء حساب آخر."
        Else
            lblAdminStatus.Text = "كلمة المرور: 8 أحرف على الأقل، وتحتوي على حرف إنجليزي كبير وصغير ورقم."
        End If

        ' OTP controls are added only for a brand-new administrator. In this case the password
        ' hint set just above is replaced by the OTP instruction, and the status label is moved
        ' below the OTP row and shrunk to one line.
        If Not AdministratorCompleted AndAlso Not SecurityManager.HasPendingPrincipalConfirmation(ActivatedSchoolCode) Then
            txtPrincipalOtpCode = CreateSetupTextBox(235, 232, 110, False)
            txtPrincipalOtpCode.MaxLength = 6
            txtPrincipalOtpCode.RightToLeft = RightToLeft.No

            btnRequestPrincipalOtp = New Button() With {
                .Text = "إرسال الرمز",
                .Location = New Point(360, 230),
                .Size = New Size(105, 28)
            }
            btnVerifyPrincipalOtp = New Button() With {
                .Text = "تحقق",
                .Location = New Point(125, 230),
                .Size = New Size(100, 28)
            }

            AddHandler btnRequestPrincipalOtp.Click, AddressOf RequestPrincipalOtp_Click
            AddHandler btnVerifyPrincipalOtp.Click, AddressOf VerifyPrincipalOtp_Click

            card.Controls.Add(txtPrincipalOtpCode)
            card.Controls.Add(btnRequestPrincipalOtp)
            card.Controls.Add(btnVerifyPrincipalOtp)
            lblAdminStatus.Location = New Point(85, 259)
            lblAdminStatus.Size = New Size(554, 22)
            lblAdminStatus.Text = "أرسل رمز التحقق إلى جوال المدير ثم أدخله هنا."
        End If

        card.Controls.Add(lblTitle)
        card.Controls.Add(lblHint)
        card.Controls.Add(lblFullName)
        card.Controls.Add(txtAdminFullName)
        card.Controls.Add(lblUserName)
        card.Controls.Add(txtAdminUserName)
        card.Controls.Add(lblMobile)
        card.Controls.Add(txtAdminMobile)
        card.Controls.Add(lblPassword)
        card.Controls.Add(txtAdminPassword)
        card.Controls.Add(lblPasswordConfirm)
        card.Controls.Add(txtAdminPasswordConfirm)
        card.Controls.Add(lblAdminStatus)
        pnlContent.Controls.Add(card)
    End Sub

    ''' <summary>
    ''' Each box is null-checked, so this can be called before or after the step's controls are
    ''' created.
    ''' </summary>
    Private Sub SetAdminControlsEnabled(enabledValue As Boolean)
        If txtAdminFullName IsNot Nothing Then txtAdminFullName.Enabled = enabledValue
        If txtAdminUserName IsNot Nothing Then txtAdminUserName.Enabled = enabledValue
        If txtAdminMobile IsNot Nothing Then txtAdminMobile.Enabled = enabledValue
        If txtAdminPassword IsNot Nothing Then txtAdminPassword.Enabled = enabledValue
        If txtAdminPasswordConfirm IsNot Nothing Then txtAdminPasswordConfirm.Enabled = enabledValue
    End Sub

    ''' <summary>
    ''' Guard for creating the first principal. The wizard must be activated, with a non-blank
    ''' school code and a valid messaging-service session for that same code (compared
    ''' case-insensitively). It must also run on the main device. Otherwise it shows the reason in
    ''' lblAdminStatus and returns False.
    ''' </summary>
    Private Function EnsurePrincipalOtpSchool() As Boolean
        If Not ActivationCompleted OrElse ActivatedSchoolCode.Trim() = "" OrElse Not Zenletra7WhatsAppService.HasValidSchoolSession OrElse
           Not String.Equals(Zenletra7WhatsAppService.CurrentSchoolCode, ActivatedSchoolCode, StringComparison.OrdinalIgnoreCase) Then
            ShowStepError(lblAdminStatus, "جلسة المدرسة لا تطابق التفعيل الحالي. أعد توثيق المدرسة أولاً.")
            Return False
        End If
        If ModuleConnection.IsSecondaryDevice Then
            ShowStepError(lblAdminStatus, "إنشاء أول مدير متاح من الجهاز الرئيسي فقط.")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Complex activations show the stage table instead. Standalone schools get the editable
    ''' school-information form.
    ''' </summary>
    Private Sub ShowSchoolInfoStep()
        If IsComplexActivationForSetup() Then
            ShowComplexStagesStep()
            Return
        End If

        Dim card As Panel = CreateCard()
        ' Complex activations returned above, so isComplex is always False here and every If on it
        ' below takes the single-school text.
        Dim isComplex As Boolean = False

        Dim lblTitle As Label = New Label() With {
            .Text = If(isComplex, "بيانات مدرسة المجمع", "بيانات المدرسة"),
            .Location = New Point(110, 8),
            .Size = New Size(504, 30),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = Navy,
            .Font = New Font("Cairo", 12.0F, FontStyle.Bold)
        }
        Dim width As Integer = 200
        Dim secondColumn As Integer = 145
        Dim thirdColumn As Integer = 379

        card.Controls.Add(CreateSetupLabel("اسم المدرسة", thirdColumn, 43, width))
        txtSchoolName = CreateSetupTextBox(thirdColumn, 65, width, False)
        If Not isComplex AndAlso ActivatedSchoolName <> "" Then
            txtSchoolName.Text = ActivatedSchoolName
        End If
        card.Controls.Add(CreateSetupLabel("الرقم الوزاري", secondColumn, 43, width))
        Dim txtSchoolMinistryNumber As TextBox = CreateSetupTextBox(secondColumn, 65, width, False)
        ' The ministry number shows the activated code and is disabled, so the school's identity
        ' cannot be changed in this step.
        txtSchoolMinistryNumber.Text = ActivatedSchoolCode
        txtSchoolMinistryNumber.Enabled = False
        card.Controls.Add(txtSchoolMinistryNumber)
        Dim lblManagerFromAdmin As Label = New Label() With {
            .Text = "اسم مدير المدرسة يُسحب تلقائياً من خطوة حساب المدير",
            .Location = New Point(secondColumn, 121),
            .Size = New Size(width, 34),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = MutedText,
            .Font = New Font("Cairo", 6.8F, FontStyle.Bold)
        }
        card.Controls.Add(lblManagerFromAdmin)

        card.Controls.Add(CreateSetupLabel("إدارة التعليم", thirdColumn, 105, width))
        txtEducationDept = CreateSetupTextBox(thirdColumn, 127, width, False)

        ' Hidden box that is never added to the card. It carries the administrator's full name,
        ' captured now from the earlier step, as the principal name.
        txtPrincipalName = New TextBox()
        txtPrincipalName.Visible = False
        txtPrincipalName.Text = If(txtAdminFullName IsNot Nothing, txtAdminFullName.Text.Trim(), "")

        card.Controls.Add(CreateSetupLabel("جوال المدرسة", thirdColumn, 166, width))
        txtSchoolMobile = CreateSetupTextBox(thirdColumn, 188, width, False)
        txtSchoolMobile.RightToLeft = RightToLeft.No
        txtSchoolMobile.MaxLength = 10
        card.Controls.Add(CreateSetupLabel("هاتف المدرسة", secondColumn, 166, width))
        txtSchoolPhone = CreateSetupTextBox(secondColumn, 188, width, False)
        txtSchoolPhone.RightToLeft = RightToLeft.No

        picSchoolLogoSetup = New PictureBox() With {
            .Location = New Point(620, 58),
            .Size = New Size(72, 72),
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle
        }
        Dim btnChooseLogo As ZenletraRoundedButton = CreateSecondaryButton("اختيار الشعار", 610, 140, 92)
        AddHandler btnChooseLogo.Click, AddressOf ChooseSchoolLogo
        lblLogoPath = New Label() With {
            .Text = "الشعار اختياري",
            .Location = New Point(590, 174),
            .Size = New Size(130, 38),
            .TextAlign = ContentAlignment.TopCenter,
            .ForeColor = MutedText,
            .Font = New Font("Cairo", 6.4F)
        }
        ' The label gets a Name so other code can find the status label by name.
        ' ShowComplexStagesStep uses the same name for its label.
        Dim lblSchoolStepInfo As Label = New Label() With {
            .Name = "lblSchoolInfoStatus",
            .Location = New Point(110, 228),
            .Size = New Size(504, 33),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = MutedText,
            .Text = If(isComplex, "اختر المرحلة وأدخل بيانات المدرسة الفعلية ثم اضغط «التالي»", "أدخل البيانات الأساسية ثم اضغط «التالي»"),
            .Font = New Font("Cairo", 7.0F)
        }

        card.Controls.Add(lblTitle)
        card.Controls.Add(txtSchoolName)
        card.Controls.Add(txtEducationDept)
        card.Controls.Add(txtSchoolMobile)
        card.Controls.Add(txtSchoolPhone)
        card.Controls.Add(picSchoolLogoSetup)
        card.Controls.Add(btnChooseLogo)
        card.Controls.Add(lblLogoPath)
        card.Controls.Add(lblSchoolStepInfo)
        pnlContent.Controls.Add(card)

        ' Runs after every control exists, so loading saved data can fill the new boxes.
        LoadSchoolInfoIntoControls()
    End Sub

    ''' <summary>
    ''' Shows the stages registered at install time as a read-only table. If loading them fails, the
    ''' error is shown and the table is still built, with rows left unchecked and empty.
    ''' </summary>
    Private Sub ShowComplexStagesStep()
        Try
            LoadInstallerComplexSchools()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Dim card As Panel = CreateCard()
        ' The lists are cleared so they hold only this render's controls. Showing the step again
        ' would otherwise keep references to disposed controls from the previous card.
        complexStageChecks.Clear()
        complexStageMinistryBoxes.Clear()
        complexStageNameBoxes.Clear()

        Dim lblTitle As Label = New Label() With {
            .Text = "مدارس ومراحل المجمع",
            .Location = New Point(85, 4),
            .Size = New Size(550, 30),
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Navy,
            .Font = New Font("Cairo", 11.5F, FontStyle.Bold)
        }
        Dim lblInfo As Label = New Label() With {
            .Text = "المدارس التالية أُضيفت أثناء التثبيت — راجع البيانات ثم اضغط التالي",
            .Location = New Point(85, 34),
            .Size = New Size(550, 24),
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = MutedText,
            .Font = New Font("Cairo", 7.1F)
        }
        Dim lblComplexCodeHint As Label = New Label() With {
            .Text = "كود المجمع: " & ActivatedSchoolCode.Trim().ToUpperInvariant(),
            .Location = New Point(90, 57),
            .Size = New Size(540, 20),
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Green,
            .Font = New Font("Cairo", 7.1F, FontStyle.Bold)
        }
        card.Controls.Add(lblTitle)
        card.Controls.Add(lblInfo)
        card.Controls.Add(lblComplexCodeHint)

        card.Controls.Add(CreateSetupLabel("المرحلة", 525, 81, 165))
        card.Controls.Add(CreateSetupLabel("الرقم الوزاري", 355, 81, 145))
        card.Controls.Add(CreateSetupLabel("اسم المدرسة", 35, 81, 300))
        Dim firstY As Integer = 104
        Dim rowHeight As Integer = 29
        ' One row per stage name, placed at y = 104 + index × 29; index 3, for example, lands at y
        ' = 191. The check box, ministry box and name box in a row share the same index in Tag and
        ' at the same list position.
        For index As Integer = 0 To ComplexStageNames.Length - 1
            Dim stageName As String = ComplexStageNames(index)
            Dim chk As New CheckBox() With {
                .Name = "chkComplexStage_" & index.ToString(),
                .Text = stageName,
                .Location = New Point(525, firstY + index * rowHeight),
                .Size = New Size(165, 27),
                .RightToLeft = RightToLeft.Yes,
                .CheckAlign = ContentAlignment.MiddleRight,
                .TextAlign = ContentAlignment.MiddleRight,
                .Font = New Font("Cairo", 7.5F, FontStyle.Bold),
                .ForeColor = Navy,
                .Tag = index
            }
            Dim txtMinistry As TextBox = CreateSetupTextBox(355, firstY + index * rowHeight, 145, False)
            txtMinistry.Name = "txtComplexMinistry_" & index.ToString()
            txtMinistry.RightToLeft = RightToLeft.No
            txtMinistry.Tag = index

            Dim txtSchool As TextBox = CreateSetupTextBox(35, firstY + index * rowHeight, 300, False)
            txtSchool.Name = "txtComplexSchoolName_" & index.ToString()
            txtSchool.Tag = index
            txtSchool.TextAlign = HorizontalAlignment.Right

            Dim selectedMinistry As String = ""
            Dim selectedSchoolName As String = ""
            ' A stage is checked only when it has an entry in complexSelectedMinistry. Its school
            ' name comes separately from complexSelectedNames, so a row can show a name without
            ' being checked.
            If complexSelectedMinistry.TryGetValue(stageName, selectedMinistry) Then
                chk.Checked = True
                txtMinistry.Text = selectedMinistry
            End If
            If complexSelectedNames.TryGetValue(stageName, selectedSchoolName) Then
                txtSchool.Text = selectedSchoolName
            End If
            ' All rows are locked, so the values shown are exactly those loaded at install time.
            chk.Enabled = False
            txtMinistry.ReadOnly = True
            txtSchool.ReadOnly = True
            txtMinistry.BackColor = Color.FromArgb(240, 245, 250)
            txtSchool.BackColor = Color.FromArgb(240, 245, 250)

            complexStageChecks.Add(chk)
            complexStageMinistryBoxes.Add(txtMinistry)
            complexStageNameBoxes.Add(txtSchool)
            card.Controls.Add(chk)
            card.Controls.Add(txtMinistry)
            card.Controls.Add(txtSchool)
        Next

        Dim lblSchoolStepInfo As Label = New Label() With {
            .Name = "lblSchoolInfoStatus",
            .Location = New Point(80, 254),
            .Size = New Size(560, 24),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = MutedText,
            .Text = "المدارس مثبتة مسبقًا؛ التعديل يتم من إدارة المدارس لاحقًا",
            .Font = New Font("Cairo", 7.0F)
        }
        card.Controls.Add(lblSchoolStepInfo)
        pnlContent.Controls.Add(card)
    End Sub

    Private Sub ChooseSchoolLogo(sender As Object, e As EventArgs)
        Using dialog As OpenFileDialog = New OpenFileDialog()
            dialog.Title = "اختيار شعار المدرسة"
            dialog.Filter = "ملفات الصور|*.png;*.jpg;*.jpeg;*.bmp"
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' Drawing into a new Bitmap lets the Using block dispose the loaded image and
                ' release the file. The path is recorded only after the image loads, so a file
                ' that fails to open leaves the previous choice in place.
                Using img As Image = Image.FromFile(dialog.FileName)
                    picSchoolLogoSetup.Image = New Bitmap(img)
                End Using
                SelectedLogoPath = dialog.FileName
                lblLogoPath.Text = Path.GetFileName(SelectedLogoPath)
            Catch ex As Exception
                MessageBox.Show("تعذر قراءة صورة الشعار." & vbCrLf & ex.Message, "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' With nothing newly chosen, returns the earlier saved path (possibly empty). Otherwise copies
    ''' the file into the per-user local application data folder as school_logo plus the original
    ''' extension, overwriting any file of that exact name. IO errors propagate to the caller.
    ''' </summary>
    Private Function SaveSchoolLogo() As String
        If SelectedLogoPath.Trim() = "" Then Return SavedLogoPath
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DRAVOVO", "School")
        Directory.CreateDirectory(folder)
        Dim extension As String = Path.GetExtension(SelectedLogoPath)
        ' Only the extension is kept. "C:\img\logo.PNG" is saved as "school_logo.PNG", so choosing
        ' a JPG later creates a second file beside an older PNG.
        Dim targetPath As String = Path.Combine(folder, "school_logo" & extension)
        File.Copy(SelectedLogoPath, targetPath, True)
        SavedLogoPath = targetPath
        Return targetPath
    End Function

    Private Function NormalizeSaudiMobile(rawValue As String) As String
        ' Keeps digits only, so "055 123 4567" becomes "0551234567". A null input becomes an empty
        ' string.
        Return Regex.Replace(If(rawValue, ""), "[^0-9]", "")
    End Function

    Private Function IsValidSaudiMobile(rawValue As String) As Boolean
        Dim normalized As String = NormalizeSaudiMobile(rawValue)
        ' Exactly ten digits starting with 05. An international form such as "+966 55 123 4567"
        ' normalizes to "966551234567" and fails.
        Return Regex.IsMatch(normalized, "^05\d{8}$")
    End Function

End Class
