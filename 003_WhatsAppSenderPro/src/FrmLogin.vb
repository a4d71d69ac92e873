Imports System.Data.SqlClient

''' <summary>
''' The sign-in window that Program.Main runs once the start check is Ready. A complex activation
''' (code starting with CMP) also picks the school from the complex directory; a secondary device
''' must be approved on the main computer first. On success the window hides and opens FrmMain;
''' closing FrmMain signs out and ends the program.
''' </summary>
Public Class FrmLogin

    ''' <summary>
    ''' The school chosen at the last successful complex sign-in. FrmMain_Shown compares them with
    ''' the active school context.
    ''' </summary>
    Public Shared Property SelectedComplexSchoolDatabase As String = ""
    ''' <summary>
    ''' Holds the ministry number of that same school. SignIn sets both properties together, and a
    ''' non-complex sign-in leaves them as they were, so they always describe the last complex
    ''' choice.
    ''' </summary>
    Public Shared Property SelectedComplexSchoolCode As String = ""

    ''' <summary>
    ''' LoadComplexSchools sets this from the activation code. It decides whether the school picker
    ''' is shown. It also decides whether SignIn demands a school, checks device and per-school
    ''' access, and authenticates against the directory database.
    ''' </summary>
    Private complexMode As Boolean = False

    Private ReadOnly Navy As Color = Color.FromArgb(8, 31, 78)
    Private ReadOnly TextGray As Color = Color.FromArgb(95, 105, 120)

    ''' <summary>
    ''' One enabled row of the complex directory. ToString is what the picker displays, for example
    ''' a school name, a long dash, then its ministry number. LoadComplexSchools never adds rows
    ''' that lack a ministry number or a database name.
    ''' </summary>
    Private Class LoginSchoolItem
        Public Property MinistryNumber As String = ""
        Public Property SchoolName As String = ""
        Public Property DatabaseName As String = ""
        Public Overrides Function ToString() As String
            Return SchoolName & "  —  " & MinistryNumber
        End Function
    End Class

    Public Sub New()
        MyBase.New()
        Text = "DRAVOVO - تسجيل الدخول"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(720, 430)
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        BackColor = Color.White
        Font = New Font("Cairo", 9.0F, FontStyle.Regular)
        RightToLeft = RightToLeft.Yes
        ' Layout is not mirrored, so the bounds below are absolute from the left.
        RightToLeftLayout = False
        Icon = My.Resources.dravovo
        BuildControls()
        ' Must follow BuildControls, because btnLogin is Nothing until then. Pressing Enter in any
        ' field then runs btnLogin_Click.
        AcceptButton = btnLogin
        AddHandler Load, AddressOf FrmLogin_Load
    End Sub

    ''' <summary>
    ''' The brand panel takes the right 270 pixels of the 720-pixel client area. With layout not
    ''' mirrored, the form fields sit at x 40 with width 370, so they end at 410, clear of the
    ''' panel.
    ''' </summary>
    Private Sub BuildControls()
        pnlBrand = New LoginBrandPanel() With {.Dock = DockStyle.Right, .Width = 270}
        picLogo = New PictureBox() With {.Image = My.Resources.ZENLETRA7Logo, .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Color.Transparent}
        picLogo.SetBounds(75, 90, 120, 120)
        lblBrandName = New Label() With {.Text = "DRAVOVO", .Font = New Font("Cairo", 18.0F, FontStyle.Bold), .ForeColor = Color.White, .BackColor = Color.Transparent, .TextAlign = ContentAlignment.MiddleCenter}
        lblBrandName.SetBounds(10, 220, 250, 44)
        lblBrandHint = New Label() With {.Text = "نظام الإدارة المدرسية", .ForeColor = Color.FromArgb(222, 233, 245), .BackColor = Color.Transparent, .TextAlign = ContentAlignment.MiddleCenter}
        lblBrandHint.SetBounds(10, 266, 250, 30)
        lnkPlatformAdmin = New LinkLabel() With {.Text = "دخول مدير المنصة", .LinkColor = Color.FromArgb(222, 233, 245), .BackColor = Color.Transparent, .LinkBehavior = LinkBehavior.HoverUnderline, .TextAlign = ContentAlignment.MiddleLeft}
        lnkPlatformAdmin.SetBounds(70, 390, 130, 26)
        ' The platform-admin link reuses the login handler and passes itself as sender. That
        ' comparison is the only way SignIn learns it should use the platform administrator path.
        AddHandler lnkPlatformAdmin.LinkClicked, Sub() btnLogin_Click(lnkPlatformAdmin, EventArgs.Empty)
        pnlBrand.Controls.Add(picLogo)
        pnlBrand.Controls.Add(lblBrandName)
        pnlBrand.Controls.Add(lblBrandHint)
        pnlBrand.Controls.Add(lnkPlatformAdmin)
        Controls.Add(pnlBrand)

        lblTitle = CreateLabel("تسجيل الدخول", 14.0F, FontStyle.Bold, Navy)
        lblTitle.SetBounds(40, 24, 370, 40)
        lblHint = CreateLabel("أدخل اسم المستخدم وكلمة المرور للمتابعة", 8.5F, FontStyle.Regular, TextGray)
        lblHint.SetBounds(40, 64, 370, 26)

        lblSchool = CreateLabel("المدرسة", 8.5F, FontStyle.Bold, Navy)
        lblSchool.SetBounds(40, 96, 370, 24)
        ' The picker and its label stay hidden until FrmLogin_Load knows complexMode. DropDownList
        ' lets the user pick only a school that was loaded from the directory.
        cmbSchool = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        cmbSchool.SetBounds(40, 120, 370, 30)

        lblUserName = CreateLabel("اسم المستخدم", 8.5F, FontStyle.Bold, Navy)
        lblUserName.SetBounds(40, 156, 370, 24)
        txtUserName = New TextBox() With {.BorderStyle = BorderStyle.FixedSingle, .RightToLeft = RightToLeft.No, .TextAlign = HorizontalAlignment.Center, .MaxLength = 80}
        txtUserName.SetBounds(40, 180, 370, 30)

        lblPassword = CreateLabel("كلمة المرور", 8.5F, FontStyle.Bold, Navy)
        lblPassword.SetBounds(40, 216, 370, 24)
        txtPassword = New TextBox() With {.BorderStyle = BorderStyle.FixedSingle, .RightToLeft = RightToLeft.No, .TextAlign = HorizontalAlignment.Center, .UseSystemPasswordChar = True}
        txtPassword.SetBounds(40, 240, 370, 30)

        chkShowPassword = New CheckBox() With {.Text = "إظهار كلمة المرور", .Font = New Font("Cairo", 7.5F), .ForeColor = TextGray}
        chkShowPassword.SetBounds(250, 274, 160, 26)
        AddHandler chkShowPassword.CheckedChanged, Sub() txtPassword.UseSystemPasswordChar = Not chkShowPassword.Checked

        lnkForgotPassword = New LinkLabel() With {.Text = "نسيت كلمة المرور؟", .Font = New Font("Cairo", 7.5F), .LinkBehavior = LinkBehavior.HoverUnderline, .TextAlign = ContentAlignment.MiddleLeft}
        lnkForgotPassword.SetBounds(40, 274, 180, 26)
        AddHandler lnkForgotPassword.LinkClicked, AddressOf lnkForgotPassword_LinkClicked

        btnLogin = New Button() With {.Text = "دخول", .Font = New Font("Cairo", 10.0F, FontStyle.Bold), .BackColor = Navy, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
        btnLogin.FlatAppearance.BorderSize = 0
        btnLogin.SetBounds(40, 308, 370, 42)
        AddHandler btnLogin.Click, AddressOf btnLogin_Click

        lblStatus = CreateLabel("", 8.0F, FontStyle.Regular, TextGray)
        lblStatus.TextAlign = ContentAlignment.TopCenter
        lblStatus.SetBounds(40, 356, 370, 66)

        Controls.AddRange(New Control() {lblTitle, lblHint, lblSchool, cmbSchool, lblUserName, txtUserName,
                                         lblPassword, txtPassword, chkShowPassword, lnkForgotPassword, btnLogin, lblStatus})
    End Sub

    Private Shared Function CreateLabel(textValue As String, size As Single, style As FontStyle, color As Color) As Label
        Return New Label() With {.Text = textValue, .Font = New Font("Cairo", size, style), .ForeColor = color, .TextAlign = ContentAlignment.MiddleRight}
    End Function

    Private Sub FrmLogin_Load(sender As Object, e As EventArgs)
        ' This call has to come before the Visible lines, because it is what sets complexMode.
        LoadComplexSchools()
        lblSchool.Visible = complexMode
        cmbSchool.Visible = complexMode
        txtUserName.Select()
    End Sub

    ''' <summary>
    ''' A complex activation lists the enabled schools of its directory, with the school that is
    ''' already active selected. Any other activation signs in to the active database directly.
    ''' </summary>
    Private Sub LoadComplexSchools()
        ' The mode and the list are reset first, so a non-complex activation or a failed read
        ' starts from the non-complex state. If the directory query fails after complexMode is
        ' set, the mode stays True with a partial or empty list, and SignIn then stops at the
        ' choose-school message.
        complexMode = False
        cmbSchool.Items.Clear()
        Try
            Using con As New SqlConnection(ModuleConnection.ComplexDirectoryConnectionString)
                con.Open()
                Dim activationCode As String
                Using cmd As New SqlCommand("SELECT TOP (1) SettingValue FROM dbo.SystemSettings WHERE SettingName=N'PlatformActivationSchoolCode'", con)
                    ' A missing setting makes ExecuteScalar return Nothing, and a NULL value
                    ' returns DBNull. Convert.ToString turns both into an empty string, which does
                    ' not start with CMP, so the copy signs in as non-complex.
                    activationCode = Convert.ToString(cmd.ExecuteScalar()).Trim()
                End Using
                If Not activationCode.StartsWith("CMP", StringComparison.OrdinalIgnoreCase) Then Return

                complexMode = True
                Using cmd As New SqlCommand("SELECT MinistryNumber, SchoolName, DatabaseName FROM dbo.ZENLETRA7ComplexSchoolDirectory WHERE ComplexCode=@complex AND IsEnabled=1 ORDER BY SortOrder, MinistryNumber;", con)
                    cmd.Parameters.Add("@complex", SqlDbType.NVarChar, 100).Value = activationCode
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            Dim school As New LoginSchoolItem With {
                                .MinistryNumber = Convert.ToString(reader("MinistryNumber")).Trim(),
                                .SchoolName = Convert.ToString(reader("SchoolName")).Trim(),
                                .DatabaseName = Convert.ToString(reader("DatabaseName")).Trim()
                            }
                            If school.MinistryNumber <> "" AndAlso school.DatabaseName <> "" Then cmbSchool.Items.Add(school)
                        End While
                    End Using
                End Using
            End Using

            ' The school already active is preselected by matching database names without regard
            ' to case.
            Dim activeDatabase As String = ModuleConnection.ActiveSchoolDatabase
            For Each school As LoginSchoolItem In cmbSchool.Items
                If String.Equals(school.DatabaseName, activeDatabase, StringComparison.OrdinalIgnoreCase) Then cmbSchool.SelectedItem = school
            Next
            ' When nothing matched and the directory lists exactly one school, that school is
            ' selected. With two or more schools and no match, nothing is selected and the user
            ' must choose.
            If cmbSchool.SelectedIndex < 0 AndAlso cmbSchool.Items.Count = 1 Then cmbSchool.SelectedIndex = 0
        Catch ex As Exception
            ShowStatus("تعذر قراءة بيانات التفعيل ومدارس المجمع: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' SignIn runs synchronously on the UI thread. The button is disabled for that time, and the
    ''' Finally block restores it on every return path, including an early return or an exception.
    ''' </summary>
    Private Sub btnLogin_Click(sender As Object, e As EventArgs)
        ShowStatus("", False)
        Cursor = Cursors.WaitCursor
        btnLogin.Enabled = False
        Try
            SignIn(sender Is lnkPlatformAdmin)
        Catch ex As Exception
            ShowStatus("تعذر تسجيل الدخول: " & ex.Message, True)
        Finally
            btnLogin.Enabled = True
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' The platform administrator signs in with the vendor's server (PlatformAdminAuthService)
    ''' instead of a local account, then goes on as any other sign-in.
    ''' </summary>
    Private Sub SignIn(Optional asPlatformAdmin As Boolean = False)
        Dim reason As String = ""

        ' A secondary device asks the main computer for approval on every attempt; only an
        ' approved device goes on.
        If ModuleConnection.IsSecondaryDevice Then
            ' The approval reply is one of three outcomes. "APPROVED" goes on. "ERROR:" starts a
            ' failure text, and Substring(6) removes those six characters. "PENDING" means the
            ' request is waiting. Any other value is shown in parentheses as the device's status.
            Dim approval As String = ModuleConnection.RegisterSecondaryDeviceApprovalRequest()
            If approval <> "APPROVED" Then
                If approval.StartsWith("ERROR:", StringComparison.Ordinal) Then
                    ShowStatus("تعذر طلب اعتماد الجهاز من الجهاز الرئيسي: " & approval.Substring(6).Trim(), True)
                ElseIf approval = "PENDING" Then
                    ShowStatus("تم إرسال طلب اعتماد هذا الجهاز. انتظر موافقة مدير المجمع على الجهاز الرئيسي ثم أعد المحاولة.", True)
                Else
                    ShowStatus("هذا الجهاز غير معتمد للدخول (" & approval & "). راجع مدير المجمع.", True)
                End If
                Return
            End If
        End If

        Dim school As LoginSchoolItem = Nothing
        If complexMode Then
            school = TryCast(cmbSchool.SelectedItem, LoginSchoolItem)
            If school Is Nothing Then
                ShowStatus("اختر المدرسة أولاً.", True)
                Return
            End If
            ' OrElse checks the school database only after device access for that school passes.
            ' Reason then carries the message of whichever check failed.
            If Not ModuleConnection.CheckSecondaryDeviceSchoolAccess(school.MinistryNumber, reason) OrElse
               Not ModuleConnection.CheckSchoolDatabaseReady(school.DatabaseName, reason) Then
                ShowStatus(reason, True)
                Return
            End If
        End If

        Dim result As AuthenticationResult
        If asPlatformAdmin Then
            ' In complex mode the chosen school's name goes to the server; otherwise the active
            ' school's name is sent.
            Dim adminResult As PlatformAdminLoginResult = PlatformAdminAuthService.Login(txtUserName.Text, txtPassword.Text, If(school Is Nothing, ModuleConnection.ActiveSchoolName, school.SchoolName))
            ' The admin reply is wrapped in an AuthenticationResult so that both paths share the
            ' failure handling below. On success the user is whatever SecurityManager.CurrentUser
            ' holds after the administrator is activated.
            result = New AuthenticationResult With {.Success = adminResult.Success, .Message = adminResult.Message}
            If adminResult.Success Then
                SecurityManager.ActivatePlatformAdministrator(adminResult.FullName, adminResult.UserName, adminResult.Token, adminResult.ExpiresAtUtc)
                result.User = SecurityManager.CurrentUser
            End If
        Else
            ' In a complex the accounts live in the directory database, not in the school's own.
            result = SecurityManager.Authenticate(
                txtUserName.Text, txtPassword.Text, Environment.MachineName,
                If(complexMode, ModuleConnection.ComplexDirectoryConnectionString, Nothing))
        End If
        ' A failed attempt clears only the password, so the user name and the chosen school stay
        ' for the next try.
        If Not result.Success Then
            ShowStatus(result.Message, True)
            txtPassword.Clear()
            txtPassword.Focus()
            Return
        End If

        If complexMode Then
            ' The per-school check runs after authentication because it needs the user's ID and
            ' role. A refusal signs out the session that was just opened and records the refusal
            ' in the directory database before showing the reason.
            If Not CheckComplexUserSchoolAccess(result.User.UserID, result.User.RoleCode, school.MinistryNumber, reason) Then
                SecurityManager.SignOut()
                SecurityManager.RecordRefusedLogin(result.User.UserID, reason, ModuleConnection.ComplexDirectoryConnectionString)
                ShowStatus(reason, True)
                Return
            End If
            ' The active school is switched before OpenMainForm, so FrmMain starts in the chosen
            ' school's context. FrmMain_Shown compares against the two shared properties set next.
            ModuleConnection.SetActiveSchool(school.MinistryNumber, school.SchoolName, school.MinistryNumber, school.DatabaseName)
            SelectedComplexSchoolDatabase = school.DatabaseName
            SelectedComplexSchoolCode = school.MinistryNumber
        End If

        txtPassword.Clear()
        OpenMainForm()
    End Sub

    Private Sub OpenMainForm()
        Dim main As New FrmMain()
        ' The handler is attached before Show, so closing FrmMain always reaches
        ' MainForm_FormClosed.
        AddHandler main.FormClosed, AddressOf MainForm_FormClosed
        Hide()
        main.Show()
    End Sub

    ''' <summary>
    ''' This window stays hidden as the application's main form while FrmMain is open, so closing
    ''' FrmMain signs out and closes it, which ends the program.
    ''' </summary>
    Private Sub MainForm_FormClosed(sender As Object, e As FormClosedEventArgs)
        SecurityManager.SignOut()
        Close()
    End Sub

    Private Sub lnkForgotPassword_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        ' The dialog opens with the typed user name. Only an OK result clears the old password and
        ' moves focus there for the new one.
        Using recovery As New FrmForgotPassword(txtUserName.Text)
            If recovery.ShowDialog(Me) = DialogResult.OK Then
                txtPassword.Clear()
                txtPassword.Focus()
            End If
        End Using
    End Sub

    Private Sub ShowStatus(messageText As String, isError As Boolean)
        ' A Nothing message is treated as empty. An empty message clears the status. Errors show
        ' in red and anything else in gray.
        lblStatus.Text = If(messageText, "").Trim()
        lblStatus.ForeColor = If(isError, Color.FromArgb(190, 55, 55), TextGray)
    End Sub

    ''' <summary>
    ''' A school administrator (the complex manager) and the platform administrator may open every
    ''' school of the complex. Any other user needs an allowed row in Zenletra7ComplexUserSchoolAccess
    ''' for an enabled school of the directory.
    ''' </summary>
    Public Shared Function CheckComplexUserSchoolAccess(userId As Integer, roleCode As String, ministryNumber As String, ByRef errorMessage As String) As Boolean
        ' errorMessage is reset on entry, so it is empty whenever True is returned. The ministry
        ' number is trimmed before it is used in the query.
        errorMessage = ""
        ministryNumber = If(ministryNumber, "").Trim()
        If ministryNumber = "" Then
            errorMessage = "لم يتم تحديد مدرسة صالحة."
            Return False
        End If

        ' Roles are compared without regard to case. A Nothing role matches neither and falls
        ' through to the access query.
        If String.Equals(roleCode, "SCHOOL_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(roleCode, "SYSTEM_ADMIN", StringComparison.OrdinalIgnoreCase) Then Return True

        Try
            Using con As New SqlConnection(ModuleConnection.ComplexDirectoryConnectionString)
                con.Open()
                ' The join requires the row's complex code to match a directory entry that is
                ' still enabled. An allowed row for a disabled school, or for another complex's
                ' school with the same ministry number, does not grant access.
                Using cmd As New SqlCommand("SELECT COUNT(1) FROM dbo.Zenletra7ComplexUserSchoolAccess A INNER JOIN dbo.ZENLETRA7ComplexSchoolDirectory D ON D.ComplexCode=A.ComplexCode AND D.MinistryNumber=A.MinistryNumber WHERE A.UserID=@user AND A.MinistryNumber=@ministry AND A.IsAllowed=1 AND D.IsEnabled=1;", con)
                    cmd.Parameters.Add("@user", SqlDbType.Int).Value = userId
                    cmd.Parameters.Add("@ministry", SqlDbType.NVarChar, 100).Value = ministryNumber
                    If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then Return True
                End Using
            End Using
        Catch ex As Exception
            ' A failed query gets its own message, different from a plain refusal, so the user can
            ' tell a failed check from a denied one.
            errorMessage = "تعذر التحقق من صلاحية المستخدم لهذه المدرسة: " & ex.Message
            Return False
        End Try

        ' Reached only when the query ran and counted zero allowed rows.
        errorMessage = "هذه المدرسة غير مسموحة لهذا المستخدم. راجع مدير المجمع."
        Return False
    End Function

End Class
