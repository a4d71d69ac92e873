' Builds a right-to-left Windows Forms screen that lists school user accounts from SQL Server and
' lets an authorised user create, edit, unlock, activate or deactivate them. Clicking a grid row
' loads one account into the editor and sets selectedUserID. SaveUser then validates the editor,
' checks the subscription's active-user limit when the save would add an active seat, and writes
' inside one transaction with PBKDF2 password hashing. The loadingScreen flag stops the role
' combo's default-screen logic while fields are filled from code. Two modal dialogs built in code
' extend the screen: a five-step WhatsApp verification flow that changes the signed-in principal's
' own mobile, and a per-user school access editor for complex-main mode, where accounts live in a
' complex-wide directory database.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Drawing.Drawing2D
Imports System.Security.Cryptography
Imports DGV = System.Windows.Forms.DataGridView

Public Class FrmUsersManagement

    ''' <summary>
    ''' PBKDF2 iteration count for every hash this screen creates. The same value is written into
    ''' the PasswordIterations column next to each hash, so each stored row records the count it was
    ''' produced with, and changing this constant affects only passwords set afterwards.
    ''' </summary>
    Private Const PasswordIterations As Integer = 120000

#Region " Variables "

    ''' <summary>
    ''' Zero means the editor holds a new, unsaved account, and a positive value is the UserID being
    ''' edited. SaveUser chooses INSERT or UPDATE from it. The lock-clear, toggle and permissions
    ''' actions refuse to run while it is zero or below. ClearEditor resets it, and LoadSelectedUser
    ''' and a successful insert set it.
    ''' </summary>
    Private selectedUserID As Integer = 0
    ''' <summary>
    ''' True while controls are being filled from code (during form load and LoadSelectedUser).
    ''' cmbRole_SelectedIndexChanged checks it, so that assigning a stored role does not overwrite
    ''' the stored default screen with the role's suggested one.
    ''' </summary>
    Private loadingScreen As Boolean = False
    ''' <summary>
    ''' Remembers the last user picked in the school access dialog. Reopening that dialog while this
    ''' form instance lives then returns to the same user instead of the editor's current selection.
    ''' </summary>
    Private lastComplexSchoolsUserID As Integer = 0

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Builds every control before the form is shown. The Load handler and the click handlers rely
    ''' on the fields created here (grid, combos, text boxes, buttons) already being assigned.
    ''' </summary>
    Public Sub New()
        InitializeForm()
        BuildScreen()
    End Sub

    Private Sub InitializeForm()
        Text = "إدارة المستخدمين"
        StartPosition = FormStartPosition.CenterParent
        WindowState = FormWindowState.Normal
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(247, 249, 252)
        Font = New Font("Cairo", 8.0F, FontStyle.Regular)
        RightToLeft = RightToLeft.Yes
        RightToLeftLayout = True
        ' KeyPreview lets the form's KeyDown handler see Ctrl+S and Escape before the focused text
        ' box or grid consumes them.
        KeyPreview = True

        AddHandler Load, AddressOf FrmUsersManagement_Load
        AddHandler KeyDown, AddressOf FrmUsersManagement_KeyDown
    End Sub

#End Region

#Region " Build Screen "

    Private Sub BuildScreen()
        ' Removes existing controls first, so a second call to the builder does not stack another
        ' layout on top of the first.
        Controls.Clear()

        BuildHeader()

        ' The root has three rows: a fixed 100-pixel header, the content area taking all remaining
        ' height, and a fixed 54-pixel action bar at the bottom.
        Dim root As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .BackColor = BackColor,
            .ColumnCount = 1,
            .RowCount = 3
        }

        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 54))

        '==================== Content ====================

        Dim contentHost As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(22, 14, 22, 4),
            .Padding = New Padding(0),
            .BackColor = BackColor,
            .RightToLeft = RightToLeft.No,
            .ColumnCount = 2,
            .RowCount = 1
        }

        ' With RightToLeft turned off for this host, column 0 is on the left. The details editor
        ' gets 54% of the width there and the users list takes the remaining 46% on the right.
        contentHost.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 54))
        contentHost.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 46))
        contentHost.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' Both builders assign their card to a form field (pnlDetails, pnlUsers), so they must run
        ' before the cards are given margins and placed into the grid below.
        BuildDetailsPanel()
        BuildUsersPanel()

        pnlDetails.Margin = New Padding(0, 0, 8, 0)
        pnlUsers.Margin = New Padding(8, 0, 0, 0)

        contentHost.Controls.Add(pnlDetails, 0, 0)
        contentHost.Controls.Add(pnlUsers, 1, 0)

        '==================== Bottom Action Bar ====================

        Dim bottomBar As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(22, 0, 22, 6),
            .RightToLeft = RightToLeft.No,
            .Padding = New Padding(0, 0, 16, 0),
            .BackColor = BackColor,
            .ColumnCount = 3,
            .RowCount = 1
        }

        ' Column 0 (52 px) holds the back button, column 1 is a flexible spacer, and column 2 (620
        ' px) holds the action buttons. Four buttons of 145 px plus 30 px of margins come to 610
        ' px, which fits the column without wrapping.
        bottomBar.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 52))
        bottomBar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        bottomBar.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 620))
        bottomBar.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        btnBack = New Button With {
            .Size = New Size(42, 42),
            .Anchor = AnchorStyles.None,
            .Margin = New Padding(0),
            .FlatStyle = FlatStyle.Flat
        }
        btnBack.FlatAppearance.BorderSize = 0
        btnBack.FlatAppearance.MouseOverBackColor = Color.Transparent
        btnBack.FlatAppearance.MouseDownBackColor = Color.Transparent
        btnBack.UseVisualStyleBackColor = False
        btnBack.TabStop = False
        btnBack.BackColor = Color.Transparent
        btnBack.Cursor = Cursors.Hand
        btnBack.BackgroundImageLayout = ImageLayout.Zoom

        ' Looks the image up by name in the resource manager. A missing resource returns Nothing,
        ' and any exception from the lookup or the cast falls to the same text-arrow fallback, so
        ' the button shows an arrow glyph when no image is available.
        Try
            Dim backImage = My.Resources.Resources.ResourceManager.GetObject("BackButtonNavy")

            If backImage IsNot Nothing Then
                btnBack.BackgroundImage = CType(backImage, Image)
            Else
                btnBack.Text = "↩"
                btnBack.Font = New Font("Segoe UI", 13, FontStyle.Bold)
                btnBack.ForeColor = Color.FromArgb(20, 78, 145)
            End If

        Catch
            btnBack.Text = "↩"
            btnBack.Font = New Font("Segoe UI", 13, FontStyle.Bold)
            btnBack.ForeColor = Color.FromArgb(20, 78, 145)
        End Try

        ' The elliptical region is recomputed after every size change, so the clip keeps matching
        ' the button's current diameter.
        AddHandler btnBack.Resize, Sub() ApplyCircularRegion(btnBack)

        ' Hover grows the button from 42 to 46 pixels and leaving shrinks it back. Size changes
        ' from the top-left corner, so the button has to be re-centred and re-clipped each time to
        ' stay round and in place.
        AddHandler btnBack.MouseEnter,
        Sub()
            btnBack.Size = New Size(46, 46)
            CenterBackButton(btnBack)
            ApplyCircularRegion(btnBack)
        End Sub

        AddHandler btnBack.MouseLeave,
        Sub()
            btnBack.Size = New Size(42, 42)
            CenterBackButton(btnBack)
            ApplyCircularRegion(btnBack)
        End Sub

        AddHandler btnBack.Click, Sub() Close()

        Dim toolTip As New ToolTip()
        toolTip.SetToolTip(btnBack, "الرجوع للشاشة السابقة")

        Dim backHost As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .BackColor = Color.Transparent
        }

        ' Centring is repeated whenever the host panel resizes, and once right after it is added.
        ' The host's final size is only known after the table layout runs.
        AddHandler backHost.Resize, Sub() CenterBackButton(btnBack)

        backHost.Controls.Add(btnBack)
        bottomBar.Controls.Add(backHost, 0, 0)
        CenterBackButton(btnBack)

        Dim actionsPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0, 3, 0, 0),
            .RightToLeft = RightToLeft.Yes,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .BackColor = Color.Transparent
        }

        ' Green saves, blue opens permissions, orange clears the lock and red deactivates.
        ' ClearEditor, LoadSelectedUser and ToggleUserActive later repaint the toggle button green
        ' with the activate caption when the account is inactive.
        btnSave = CreateActionButton("حفظ المستخدم", Color.FromArgb(35, 166, 98))
        btnPermissions = CreateActionButton("صلاحيات المستخدم", Color.FromArgb(20, 78, 145))
        btnClearLock = CreateActionButton("فتح الحساب", Color.FromArgb(230, 143, 25))
        btnToggleActive = CreateActionButton("تعطيل الحساب", Color.FromArgb(190, 55, 55))

        Dim bottomButtonWidth As Integer = 145

        btnSave.Size = New Size(bottomButtonWidth, 40)
        btnPermissions.Size = New Size(bottomButtonWidth, 40)
        btnClearLock.Size = New Size(bottomButtonWidth, 40)
        btnToggleActive.Size = New Size(bottomButtonWidth, 40)

        btnSave.Margin = New Padding(0, 0, 5, 0)
        btnPermissions.Margin = New Padding(5, 0, 5, 0)
        btnClearLock.Margin = New Padding(5, 0, 5, 0)
        btnToggleActive.Margin = New Padding(5, 0, 0, 0)

        AddHandler btnSave.Click, AddressOf btnSave_Click
        AddHandler btnPermissions.Click, AddressOf btnPermissions_Click
        AddHandler btnClearLock.Click, AddressOf btnClearLock_Click
        AddHandler btnToggleActive.Click, AddressOf btnToggleActive_Click

        actionsPanel.Controls.Add(btnSave)
        actionsPanel.Controls.Add(btnPermissions)
        actionsPanel.Controls.Add(btnClearLock)
        actionsPanel.Controls.Add(btnToggleActive)
        bottomBar.Controls.Add(actionsPanel, 2, 0)

        ' pnlHeader already exists here because BuildHeader ran at the start of this method.
        root.Controls.Add(pnlHeader, 0, 0)
        root.Controls.Add(contentHost, 0, 1)
        root.Controls.Add(bottomBar, 0, 2)

        Controls.Add(root)
    End Sub
    ''' <summary>
    ''' Builds the white header card: a two-row table with a bold title over a grey subtitle, plus a
    ''' 6-pixel navy accent strip docked to the right edge.
    ''' </summary>
    Private Sub BuildHeader()
        pnlHeader = New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(22, 10, 22, 0),
            .BackColor = Color.White
        }

        Dim accentPanel As New Panel With {
            .Dock = DockStyle.Right,
            .Width = 6,
            .BackColor = Color.FromArgb(20, 78, 145)
        }

        Dim headerContent As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(18, 5, 18, 4),
            .BackColor = Color.White,
            .ColumnCount = 1,
            .RowCount = 2
        }

        headerContent.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        headerContent.RowStyles.Add(New RowStyle(SizeType.Absolute, 35))
        headerContent.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim lblTitle As New Label With {
            .Text = "إدارة المستخدمين",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Font = New Font("Cairo", 14, FontStyle.Bold),
            .ForeColor = Color.FromArgb(20, 31, 56),
            .RightToLeft = RightToLeft.No,
            .TextAlign = ContentAlignment.MiddleRight
        }

        Dim lblSubtitle As New Label With {
            .Text = "إنشاء وتعديل حسابات المدرسة والمستخدمين",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Font = New Font("Cairo", 8, FontStyle.Regular),
            .ForeColor = Color.FromArgb(105, 115, 130),
            .RightToLeft = RightToLeft.No,
            .TextAlign = ContentAlignment.MiddleRight
        }

        headerContent.Controls.Add(lblTitle, 0, 0)
        headerContent.Controls.Add(lblSubtitle, 0, 1)

        pnlHeader.Controls.Add(headerContent)
        pnlHeader.Controls.Add(accentPanel)

        ' Moves the accent strip to the top of the header's z-order, so it draws above the content
        ' table it shares the panel with.
        accentPanel.BringToFront()
    End Sub
    ''' <summary>
    ''' Builds the right-hand users card: title, search caption, search box, count label, grid and a
    ''' new-user button. Row heights of 38, 22, 38 and 27 pixels are fixed, the grid takes whatever
    ''' height remains, and the button row is 47 pixels.
    ''' </summary>
    Private Sub BuildUsersPanel()
        pnlUsers = CreateCardPanel()

        Dim layout As New TableLayoutPanel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(16),
        .RightToLeft = RightToLeft.No,
        .ColumnCount = 1,
        .RowCount = 6
    }

        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 27))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 47))

        Dim lblTitle As Label = CreateSectionTitle("مستخدمو المدرسة")

        Dim lblSearchText As New Label With {
        .Text = "البحث بالاسم أو اسم المستخدم أو رقم الجوال",
        .Dock = DockStyle.Fill,
        .Font = New Font("Cairo", 7.2, FontStyle.Bold),
        .ForeColor = Color.FromArgb(75, 85, 105),
        .TextAlign = ContentAlignment.MiddleRight
    }

        txtSearch = CreateTextBox()
        txtSearch.Dock = DockStyle.Fill
        txtSearch.Margin = New Padding(0, 2, 0, 2)
        ' Every change to the search text re-queries the database through LoadUsers. There is no
        ' delay or batching between keystrokes.
        AddHandler txtSearch.TextChanged, AddressOf txtSearch_TextChanged

        lblUsersCount = New Label With {
        .Dock = DockStyle.Fill,
        .Font = New Font("Cairo", 7.2, FontStyle.Regular),
        .ForeColor = Color.FromArgb(105, 115, 130),
        .TextAlign = ContentAlignment.MiddleRight
    }

        ' The grid wires its own CellClick handler, and that handler is the only path that loads a
        ' listed user into the editor.
        dgvUsers = CreateUsersGrid()

        btnNew = CreateActionButton("مستخدم جديد", Color.FromArgb(20, 78, 145))
        btnNew.Dock = DockStyle.Fill
        btnNew.Margin = New Padding(0, 7, 0, 0)
        AddHandler btnNew.Click, AddressOf btnNew_Click

        layout.Controls.Add(lblTitle, 0, 0)
        layout.Controls.Add(lblSearchText, 0, 1)
        layout.Controls.Add(txtSearch, 0, 2)
        layout.Controls.Add(lblUsersCount, 0, 3)
        layout.Controls.Add(dgvUsers, 0, 4)
        layout.Controls.Add(btnNew, 0, 5)

        pnlUsers.Controls.Add(layout)
    End Sub
    ''' <summary>
    ''' Builds the left-hand editor card: a title, four two-field rows, a strip of check boxes and
    ''' help text, and a footer with two buttons whose visibility depends on mode and role. The text
    ''' boxes, combos and check boxes are kept in fields so ClearEditor, LoadSelectedUser,
    ''' AddUserParameters and SaveUser can fill and read them.
    ''' </summary>
    Private Sub BuildDetailsPanel()
        pnlDetails = CreateCardPanel()

        Dim layout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(22, 10, 22, 10),
            .RightToLeft = RightToLeft.No,
            .ColumnCount = 1,
            .RowCount = 7
        }

        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 50))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 50))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 50))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 50))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        lblSelectedUser = CreateSectionTitle("بيانات المستخدم الجديد")

        txtFullName = CreateTextBox()
        txtUserName = CreateTextBox()
        txtJobTitle = CreateTextBox()

        cmbRole = CreateComboBox()
        cmbDefaultScreen = CreateComboBox()

        Dim roleComboFrame As Panel = CreateComboBorder(cmbRole)
        Dim defaultComboFrame As Panel = CreateComboBorder(cmbDefaultScreen)

        txtPassword = CreateTextBox()
        ' Both password boxes start masked. chkShowPassword_CheckedChanged switches masking on the
        ' two boxes together.
        txtPassword.UseSystemPasswordChar = True

        txtConfirmPassword = CreateTextBox()
        txtConfirmPassword.UseSystemPasswordChar = True

        txtMobileNumber = CreateTextBox()
        ' Ten characters is the length of the local 05XXXXXXXX form that NormalizeMobileNumber
        ' returns. The box is sized to exactly that shape and keeps left-to-right, centred digits
        ' inside the right-to-left form.
        txtMobileNumber.MaxLength = 10
        txtMobileNumber.RightToLeft = RightToLeft.No
        txtMobileNumber.TextAlign = HorizontalAlignment.Center
        txtMobileNumber.Font = New Font("Cairo", 8.3, FontStyle.Regular)

        chkIsActive = CreateCheckBox("الحساب مفعل")
        chkMustChangePassword = CreateCheckBox("يجب تغيير كلمة المرور عند أول دخول")
        chkShowPassword = CreateCheckBox("إظهار كلمة المرور")

        AddHandler chkShowPassword.CheckedChanged, AddressOf chkShowPassword_CheckedChanged
        ' Changing the role may set a suggested default screen. cmbRole_SelectedIndexChanged
        ' decides when that happens and when it is skipped.
        AddHandler cmbRole.SelectedIndexChanged, AddressOf cmbRole_SelectedIndexChanged

        ' CreateTwoFieldsRow places its first field on the right and its second on the left. Full
        ' name therefore appears to the right of user name, matching right-to-left reading order.
        Dim nameRow As TableLayoutPanel = CreateTwoFieldsRow(
        "الاسم الكامل", txtFullName,
        "اسم المستخدم", txtUserName)

        Dim roleRow As TableLayoutPanel = CreateTwoFieldsRow(
        "المسمى الوظيفي", txtJobTitle,
        "الدور الوظيفي", roleComboFrame)

        Dim passwordRow As TableLayoutPanel = CreateTwoFieldsRow(
        "كلمة المرور", txtPassword,
        "تأكيد كلمة المرور", txtConfirmPassword)

        Dim settingsRow As TableLayoutPanel = CreateTwoFieldsRow(
        "رقم الجوال", txtMobileNumber,
        "الشاشة الافتراضية", defaultComboFrame)

        Dim optionsPanel As New FlowLayoutPanel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(0, 5, 0, 0),
        .RightToLeft = RightToLeft.No,
        .FlowDirection = FlowDirection.RightToLeft,
        .WrapContents = False
    }

        optionsPanel.Controls.Add(chkIsActive)
        optionsPanel.Controls.Add(chkMustChangePassword)
        optionsPanel.Controls.Add(chkShowPassword)

        ' The help text mirrors SaveUser's rule: for an existing account, the password is only
        ' validated and rewritten when at least one of the two password boxes contains
        ' non-whitespace text.
        Dim lblPasswordHelp As New Label With {
        .Text = "للمستخدم الحالي اترك كلمة المرور فارغة ما لم ترغب بتغييرها.",
        .AutoSize = True,
        .Margin = New Padding(12, 5, 0, 0),
        .Font = New Font("Cairo", 7.0, FontStyle.Regular),
        .ForeColor = Color.FromArgb(145, 95, 30),
        .TextAlign = ContentAlignment.MiddleRight
    }

        optionsPanel.Controls.Add(lblPasswordHelp)


        Dim footerPanel As New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.Transparent
        }

        Dim quickActionsPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Top,
            .Height = 44,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .BackColor = Color.Transparent
        }

        Dim btnComplexSchools As Button = CreateActionButton("مدارس المستخدم",
            Color.FromArgb(20, 78, 145))
        btnComplexSchools.Width = 150
        btnComplexSchools.Height = 36
        btnComplexSchools.Margin = New Padding(4, 4, 4, 0)
        ' Visibility is decided once, when the screen is built. The school access button appears
        ' only in complex-main mode, and OpenComplexUserSchoolAccess re-checks both that mode and
        ' the USERS_MANAGE permission on every click.
        btnComplexSchools.Visible = ModuleConnection.IsComplexMainForUserSchools
        AddHandler btnComplexSchools.Click, AddressOf OpenComplexUserSchoolAccess
        quickActionsPanel.Controls.Add(btnComplexSchools)

        Dim btnChangeMobile As Button = CreateActionButton("تغيير جوال المدير",
            Color.FromArgb(20, 78, 145))
        btnChangeMobile.Width = 155
        btnChangeMobile.Height = 36
        btnChangeMobile.Margin = New Padding(4, 4, 4, 0)
        ' Shown only when the signed-in user's role code is SCHOOL_ADMIN, compared ignoring case.
        ' BeginPrincipalMobileChange repeats this check and also requires the principal's own
        ' account to be the one loaded in the editor.
        btnChangeMobile.Visible = (SecurityManager.CurrentUser IsNot Nothing AndAlso
                                  String.Equals(SecurityManager.CurrentUser.RoleCode,
                                  "SCHOOL_ADMIN", StringComparison.OrdinalIgnoreCase))
        AddHandler btnChangeMobile.Click, AddressOf BeginPrincipalMobileChange
        quickActionsPanel.Controls.Add(btnChangeMobile)
        footerPanel.Controls.Add(quickActionsPanel)

        layout.Controls.Add(lblSelectedUser, 0, 0)
        layout.Controls.Add(nameRow, 0, 1)
        layout.Controls.Add(roleRow, 0, 2)
        layout.Controls.Add(passwordRow, 0, 3)
        layout.Controls.Add(settingsRow, 0, 4)
        layout.Controls.Add(optionsPanel, 0, 5)
        layout.Controls.Add(footerPanel, 0, 6)

        pnlDetails.Controls.Add(layout)
    End Sub
    ''' <summary>
    ''' Wraps a combo in a white panel with 1-pixel padding and paints a grey rectangle around it,
    ''' because a flat ComboBox draws no border of its own. The combo is docked to the top, so the
    ''' frame can be taller than the combo without stretching it.
    ''' </summary>
    Private Function CreateComboBorder(combo As ComboBox) As Panel
        Dim frame As New Panel With {
        .Margin = New Padding(0),
        .Padding = New Padding(1),
        .BackColor = Color.White
    }

        combo.Dock = DockStyle.Top
        combo.Margin = New Padding(0)

        combo.FlatStyle = FlatStyle.Flat
        combo.BackColor = Color.White
        combo.ForeColor = Color.FromArgb(35, 45, 65)
        combo.Font = New Font("Cairo", 8.3, FontStyle.Regular)
        combo.RightToLeft = RightToLeft.Yes
        combo.IntegralHeight = True

        frame.Controls.Add(combo)

        AddHandler frame.Paint,
        Sub(sender, e)
            ' The painted border is at least 30 pixels tall. A 25-pixel combo gives Max(26, 30) =
            ' 30, while a 34-pixel combo gives 35.
            Dim comboHeight As Integer = Math.Max(combo.Height + 1, 30)
            Using borderPen As New Pen(Color.FromArgb(185, 190, 200), 1)
                e.Graphics.DrawRectangle(
                borderPen,
                0,
                0,
                frame.ClientSize.Width - 1,
                comboHeight)
            End Using
        End Sub

        ' Invalidating on resize makes the frame repaint its border at the new width instead of
        ' leaving the old outline.
        AddHandler frame.Resize,
        Sub()
            frame.Invalidate()
        End Sub

        Return frame
    End Function
#End Region

#Region " Load "

    ''' <summary>
    ''' Closes immediately, without touching the database, when USERS_VIEW is missing. Otherwise the
    ''' setup runs with loadingScreen set, so role and combo changes made while loading do not
    ''' trigger default-screen logic. Any failure is shown in one message, and Finally clears the
    ''' flag whether setup succeeds or not.
    ''' </summary>
    Private Sub FrmUsersManagement_Load(sender As Object, e As EventArgs)
        If Not SecurityManager.HasPermission("USERS_VIEW") Then
            AppMsg.Warning("لا تملك صلاحية الوصول إلى إدارة المستخدمين.")
            Close()
            Return
        End If

        Try
            loadingScreen = True

            SecurityManager.InitializeSecurity()
            ' The schema step must run before LoadUsers, because the user query selects
            ' U.MobileNumber, and that column may only exist once this step has added it.
            EnsureMobileNumberStorage()
            LoadRoles()
            LoadDefaultScreens()
            LoadUsers()
            ' Leaves the editor in new-user mode with selectedUserID = 0 and no grid row selected.
            ClearEditor()

        Catch ex As Exception
            AppMsg.Error("تعذر تحميل شاشة المستخدمين:" & vbCrLf & ex.Message)
        Finally
            loadingScreen = False
        End Try
    End Sub

    ''' <summary>
    ''' Adds the MobileNumber column to dbo.SystemUsers when it is missing, then back-fills it from
    ''' RecoveryMobile when that older column exists. Both statements can run on every load: the
    ''' ALTER is guarded by COL_LENGTH, and the UPDATE only touches rows whose MobileNumber is still
    ''' NULL or empty.
    ''' </summary>
    Private Sub EnsureMobileNumberStorage()
        Using connection As New SqlConnection(GetUserAccountsConnectionString())
            connection.Open()

            Using cmd As New SqlCommand(
            "IF COL_LENGTH(N'dbo.SystemUsers', N'MobileNumber') IS NULL " &
            "BEGIN " &
            "ALTER TABLE dbo.SystemUsers ADD MobileNumber NVARCHAR(20) NULL; " &
            "END;", connection)
                cmd.ExecuteNonQuery()
            End Using

            If ColumnExists(connection, "SystemUsers", "RecoveryMobile") Then
                ' Converts only two shapes. A 12-character value starting 9665 becomes 0 plus nine
                ' characters from position 4, so 9665XXXXXXXX gives 0 + 5XXXXXXXX = 05XXXXXXXX. A
                ' 10-character value starting 05 is copied as trimmed. Any other value leaves
                ' MobileNumber as it was, still empty.
                Using cmd As New SqlCommand(
                "UPDATE dbo.SystemUsers " &
                "SET MobileNumber = CASE " &
                "WHEN LEFT(LTRIM(RTRIM(RecoveryMobile)), 4) = N'9665' " &
                "AND LEN(LTRIM(RTRIM(RecoveryMobile))) = 12 " &
                "THEN N'0' + SUBSTRING(LTRIM(RTRIM(RecoveryMobile)), 4, 9) " &
                "WHEN LEFT(LTRIM(RTRIM(RecoveryMobile)), 2) = N'05' " &
                "AND LEN(LTRIM(RTRIM(RecoveryMobile))) = 10 " &
                "THEN LTRIM(RTRIM(RecoveryMobile)) " &
                "ELSE MobileNumber END " &
                "WHERE ISNULL(MobileNumber, N'') = N'' " &
                "AND ISNULL(RecoveryMobile, N'') <> N'';", connection)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Looks the column up in sys.columns against OBJECT_ID of the dbo-qualified table name. A
    ''' missing table yields a NULL object id, no matching row and therefore False. It runs on the
    ''' caller's already open connection and does not close it.
    ''' </summary>
    Private Shared Function ColumnExists(con As SqlConnection,
                                    tableName As String,
                                    columnName As String) As Boolean
        Using cmd As New SqlCommand(
        "SELECT COUNT(*) FROM sys.columns " &
        "WHERE object_id = OBJECT_ID(@TableName) AND name = @ColumnName;", con)

            cmd.Parameters.Add("@TableName", SqlDbType.NVarChar, 128).Value = "dbo." & tableName
            cmd.Parameters.Add("@ColumnName", SqlDbType.NVarChar, 128).Value = columnName

            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function
    ''' <summary>
    ''' Fills the role combo from active roles and excludes SYSTEM_ADMIN, so that role cannot be
    ''' picked on this screen. The CASE ordering puts SCHOOL_ADMIN first, which makes it the role
    ''' ClearEditor preselects with index 0. Codes outside the listed five sort last with weight 99.
    ''' </summary>
    Private Sub LoadRoles()
        Dim table As New DataTable()

        Using con As New SqlConnection(GetUserAccountsConnectionString())
            con.Open()

            Dim sql As String =
            "SELECT RoleID, RoleCode, RoleName " &
            "FROM dbo.SystemRoles " &
            "WHERE IsActive = 1 AND RoleCode <> N'SYSTEM_ADMIN' " &
            "ORDER BY CASE RoleCode " &
            "WHEN N'SCHOOL_ADMIN' THEN 1 " &
            "WHEN N'AGENT' THEN 2 " &
            "WHEN N'ATTENDANCE_OFFICER' THEN 3 " &
            "WHEN N'COMMUNICATION_OFFICER' THEN 4 " &
            "WHEN N'CUSTOM' THEN 5 " &
            "ELSE 99 END;"

            Using cmd As New SqlCommand(sql, con)
                Using da As New SqlDataAdapter(cmd)
                    da.Fill(table)
                End Using
            End Using
        End Using

        ' Setting DataSource raises SelectedIndexChanged, which is ignored during Load because
        ' loadingScreen is True. ValueMember RoleID is what AddUserParameters writes, while
        ' GetSelectedRoleCode reads RoleCode from the bound row.
        cmbRole.DataSource = table
        cmbRole.DisplayMember = "RoleName"
        cmbRole.ValueMember = "RoleID"
    End Sub

    ''' <summary>
    ''' Builds the fixed list of start screens in memory. The keys are what is stored in
    ''' DefaultScreenKey, and what ClearEditor, LoadSelectedUser and cmbRole_SelectedIndexChanged
    ''' select by value.
    ''' </summary>
    Private Sub LoadDefaultScreens()
        Dim table As New DataTable()
        table.Columns.Add("ScreenKey", GetType(String))
        table.Columns.Add("ScreenName", GetType(String))

        table.Rows.Add("DASHBOARD", "لوحة التحكم")
        table.Rows.Add("PERMITS", "أذونات الطلاب")
        table.Rows.Add("ATTENDANCE", "الحضور والانصراف")
        table.Rows.Add("MESSAGES", "الرسائل")
        table.Rows.Add("STUDENTS", "الطلاب")

        cmbDefaultScreen.DataSource = table
        cmbDefaultScreen.DisplayMember = "ScreenName"
        cmbDefaultScreen.ValueMember = "ScreenKey"
    End Sub

    Private Sub LoadUsers(Optional searchText As String = "")
        Dim table As New DataTable()

        Using con As New SqlConnection(GetUserAccountsConnectionString())
            con.Open()

            Dim sql As String =
            "SELECT " &
            "U.UserID, U.FullName, U.UserName, " &
            "ISNULL(U.JobTitle, N'') AS JobTitle, " &
            "ISNULL(U.MobileNumber, N'') AS MobileNumber, " &
            "R.RoleName, R.RoleCode, U.IsActive " &
            "FROM dbo.SystemUsers U " &
            "INNER JOIN dbo.SystemRoles R ON R.RoleID = U.RoleID " &
            "WHERE R.RoleCode <> N'SYSTEM_ADMIN' " &
            "AND (@SearchText = N'' OR U.FullName LIKE N'%' + @SearchText + N'%' " &
            "OR U.UserName LIKE N'%' + @SearchText + N'%' " &
            "OR ISNULL(U.JobTitle, N'') LIKE N'%' + @SearchText + N'%' " &
            "OR ISNULL(U.MobileNumber, N'') LIKE N'%' + @SearchText + N'%') " &
            "ORDER BY U.IsActive DESC, U.FullName;"

            Using cmd As New SqlCommand(sql, con)
                ' The search text is sent as a parameter and joined to % inside SQL, so typed text
                ' is never spliced into the statement. A typed % or _ still acts as a LIKE
                ' wildcard.
                cmd.Parameters.Add("@SearchText", SqlDbType.NVarChar, 150).Value = If(searchText, "").Trim()

                Using da As New SqlDataAdapter(cmd)
                    da.Fill(table)
                End Using
            End Using
        End Using

        ' The grid is rebound to a fresh table on each call. Clearing the selection and current
        ' cell leaves no row highlighted, and the editor keeps whatever account was loaded before
        ' until another row is clicked.
        dgvUsers.DataSource = table
        dgvUsers.ClearSelection()
        dgvUsers.CurrentCell = Nothing

        lblUsersCount.Text = "عدد المستخدمين: " & table.Rows.Count.ToString()
    End Sub

    ''' <summary>
    ''' Switches the editor to new-user mode: clears all text, checks active and
    ''' must-change-password, unchecks show-password, selects the first role and the DASHBOARD start
    ''' screen, and resets the title and toggle button.
    ''' </summary>
    Private Sub ClearEditor()
        selectedUserID = 0

        txtFullName.Clear()
        txtUserName.Clear()
        txtJobTitle.Clear()
        txtMobileNumber.Clear()
        txtPassword.Clear()
        txtConfirmPassword.Clear()

        chkIsActive.Checked = True
        chkMustChangePassword.Checked = True
        chkShowPassword.Checked = False

        ' Outside loading, this selection raises cmbRole_SelectedIndexChanged, which may set a
        ' role-specific screen. The explicit DASHBOARD assignment that follows runs after it, so a
        ' new account starts on DASHBOARD even if the first role were AGENT.
        If cmbRole.Items.Count > 0 Then cmbRole.SelectedIndex = 0
        cmbDefaultScreen.SelectedValue = "DASHBOARD"

        lblSelectedUser.Text = "بيانات المستخدم الجديد"
        ' The action buttons stay enabled in new-user mode. Each of their handlers rejects the
        ' click itself while selectedUserID is zero.
        btnPermissions.Enabled = True
        btnClearLock.Enabled = True
        btnToggleActive.Enabled = True
        btnToggleActive.Text = "تعطيل الحساب"
        btnToggleActive.BackColor = Color.FromArgb(190, 55, 55)

        txtFullName.Focus()
    End Sub

    ''' <summary>
    ''' Reads one account and fills the editor, with loadingScreen set so that assigning the role
    ''' combo does not replace the stored default screen. The SYSTEM_ADMIN filter means such
    ''' accounts cannot be loaded here. When no row comes back, the method returns early: the editor
    ''' and selectedUserID keep their previous values, and Finally still clears the flag.
    ''' </summary>
    Private Sub LoadSelectedUser(userID As Integer)
        loadingScreen = True

        Try
            Using con As New SqlConnection(GetUserAccountsConnectionString())
                con.Open()

                ' A NULL DefaultScreenKey comes back as DASHBOARD, so the start screen combo
                ' always receives a key from its own list for accounts that never chose one.
                Dim sql As String =
                "SELECT TOP 1 U.UserID, U.FullName, U.UserName, " &
                "ISNULL(U.JobTitle, N'') AS JobTitle, " &
                "ISNULL(U.MobileNumber, N'') AS MobileNumber, " &
                "U.RoleID, U.IsActive, U.MustChangePassword, " &
                "ISNULL(U.DefaultScreenKey, N'DASHBOARD') AS DefaultScreenKey " &
                "FROM dbo.SystemUsers U " &
                "INNER JOIN dbo.SystemRoles R ON R.RoleID = U.RoleID " &
                "WHERE U.UserID = @UserID AND R.RoleCode <> N'SYSTEM_ADMIN';"

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = userID

                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        If Not dr.Read() Then Return

                        selectedUserID = Convert.ToInt32(dr("UserID"))
                        txtFullName.Text = Convert.ToString(dr("FullName"))
                        txtUserName.Text = Convert.ToString(dr("UserName"))
                        txtJobTitle.Text = Convert.ToString(dr("JobTitle"))
                        txtMobileNumber.Text = Convert.ToString(dr("MobileNumber")).Trim()

                        cmbRole.SelectedValue = Convert.ToInt32(dr("RoleID"))
                        chkIsActive.Checked = Convert.ToBoolean(dr("IsActive"))
                        chkMustChangePassword.Checked = Convert.ToBoolean(dr("MustChangePassword"))
                        cmbDefaultScreen.SelectedValue = Convert.ToString(dr("DefaultScreenKey"))
                    End Using
                End Using
            End Using

            ' The password boxes are emptied after loading. A later save of this account therefore
            ' leaves the password unchanged unless the operator types a new one.
            txtPassword.Clear()
            txtConfirmPassword.Clear()

            lblSelectedUser.Text = "بيانات المستخدم: " & txtFullName.Text.Trim()
            btnPermissions.Enabled = True
            btnClearLock.Enabled = True
            btnToggleActive.Enabled = True
            ' The toggle button's caption and colour follow the loaded IsActive: an active account
            ' shows the red deactivate caption, an inactive one the green activate caption.
            btnToggleActive.Text = If(chkIsActive.Checked, "تعطيل الحساب", "تفعيل الحساب")
            btnToggleActive.BackColor =
            If(chkIsActive.Checked, Color.FromArgb(190, 55, 55),
            Color.FromArgb(35, 166, 98))

        Catch ex As Exception
            AppMsg.Error("تعذر تحميل بيانات المستخدم:" & vbCrLf & ex.Message)
        Finally
            loadingScreen = False
        End Try
    End Sub

    ''' <summary>
    ''' In complex-main mode, accounts live in the complex directory database; otherwise they live
    ''' in the school database. Every user query on this screen goes through this choice.
    ''' </summary>
    Private Function GetUserAccountsConnectionString() As String
        If ModuleConnection.IsComplexMainForUserSchools Then
            Return ModuleConnection.ComplexDirectoryConnectionString
        End If
        Return ModuleConnection.ConnectionString
    End Function
    ''' <summary>
    ''' Decides whether one more active user fits the complex subscription. It finds the open main
    ''' form and asks it for plan name, status and limit. It requires status ACTIVE or GRACE and a
    ''' positive limit, then counts active non-SYSTEM_ADMIN users in the directory database.
    ''' Example: a limit of 10 with 10 active users fails because 10 &gt;= 10, while 9 active users
    ''' pass. Each refusal shows its own message and returns False, and so does any unexpected
    ''' exception.
    ''' </summary>
    Private Function CanActivateAnotherComplexUser() As Boolean
        Try
            Dim mainForm As FrmMain = Nothing
            For Each openedForm As Form In Application.OpenForms
                If TypeOf openedForm Is FrmMain Then
                    mainForm = CType(openedForm, FrmMain)
                    Exit For
                End If
            Next
            If mainForm Is Nothing Then
                AppMsg.Warning("تعذر العثور على الشاشة الرئيسية للتحقق من اشتراك المجمع.")
                Return False
            End If

            Dim planName As String = ""
            Dim subscriptionStatus As String = ""
            Dim maxUsers As Integer = 0
            Dim reason As String = ""
            ' When the main form cannot report the subscription, it fills reason, and that text is
            ' shown unchanged as the warning.
            If Not mainForm.TryGetPlatformSubscriptionForUserManagement(
                planName, subscriptionStatus, maxUsers, reason) Then
                AppMsg.Warning(reason)
                Return False
            End If
            If subscriptionStatus <> "ACTIVE" AndAlso subscriptionStatus <> "GRACE" Then
                AppMsg.Warning("اشتراك المجمع غير فعال، ولا يمكن إضافة أو تفعيل مستخدمين. الحالة: " &
                    subscriptionStatus)
                Return False
            End If
            If maxUsers <= 0 Then
                AppMsg.Warning("حد مستخدمي اشتراك المجمع غير صالح. راجع تفعيل الباقة قبل الإضافة.")
                Return False
            End If

            Using con As New SqlConnection(ModuleConnection.ComplexDirectoryConnectionString)
                con.Open()
                Using activeCmd As New SqlCommand(
                    "SELECT COUNT(*) FROM dbo.SystemUsers U INNER JOIN dbo.SystemRoles R ON R.RoleID=U.RoleID " &
                    "WHERE U.IsActive=1 AND R.RoleCode<>N'SYSTEM_ADMIN';", con)
                    Dim activeUsers As Integer = Convert.ToInt32(activeCmd.ExecuteScalar())
                    If activeUsers >= maxUsers Then
                        AppMsg.Warning("وصل المجمع إلى حد المستخدمين في الاشتراك." & vbCrLf &
                            "الباقة: " & planName & vbCrLf &
                            "الحد: " & maxUsers.ToString() & vbCrLf &
                            "المستخدمون النشطون: " & activeUsers.ToString())
                        Return False
                    End If
                End Using
            End Using
            Return True
        Catch ex As Exception
            AppMsg.Error("تعذر التحقق من اشتراك المجمع وحد المستخدمين: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks the active-user limit for a single school; in complex-main mode it hands over to the
    ''' complex check instead. It takes the school id from the newest SchoolSubscriptions row by
    ''' SubscriptionId, then calls dbo.sp_UpdateAndGetSchoolSubscription for that school and reads
    ''' plan name, status and EffectiveMaxUsers from the first result row. Only ACTIVE and GRACE
    ''' pass. EXPIRED and SUSPENDED get their own messages, and any other status gets a generic one.
    ''' </summary>
    Private Function CanActivateAnotherSchoolUser() As Boolean
        If ModuleConnection.IsComplexMainForUserSchools Then
            Return CanActivateAnotherComplexUser()
        End If

        Try
            Using con As New SqlConnection(GetUserAccountsConnectionString())
                con.Open()

                Dim schoolId As Integer = 0

                Using getSchoolIdCmd As New SqlCommand(
                "SELECT TOP 1 SchoolId FROM dbo.SchoolSubscriptions ORDER BY SubscriptionId DESC;", con)
                    Dim result As Object = getSchoolIdCmd.ExecuteScalar()

                    If result IsNot Nothing AndAlso result IsNot DBNull.Value Then
                        schoolId = Convert.ToInt32(result)
                    End If
                End Using

                If schoolId <= 0 Then
                    AppMsg.Error("لا يوجد اشتراك مرتبط بالمدرسة الحالية.")
                    Return False
                End If

                Dim planName As String = ""
                Dim subscriptionStatus As String = ""
                Dim maxAllowedUsers As Integer = 0

                Using subscriptionCmd As New SqlCommand(
                "dbo.sp_UpdateAndGetSchoolSubscription", con)

                    subscriptionCmd.CommandType = CommandType.StoredProcedure
                    subscriptionCmd.Parameters.Add("@SchoolId", SqlDbType.Int).Value = schoolId

                    Using dr As SqlDataReader = subscriptionCmd.ExecuteReader()
                        If Not dr.Read() Then
                            AppMsg.Error("تعذر قراءة بيانات الاشتراك.")
                            Return False
                        End If

                        planName = dr("SubscriptionNameAr").ToString().Trim()
                        ' The status is trimmed and upper-cased, so a stored value such as 'active
                        ' ' still matches ACTIVE in the checks below.
                        subscriptionStatus = dr("StatusCode").ToString().Trim().ToUpperInvariant()
                        maxAllowedUsers = Convert.ToInt32(dr("EffectiveMaxUsers"))
                    End Using
                End Using

                If subscriptionStatus <> "ACTIVE" AndAlso subscriptionStatus <> "GRACE" Then
                    Select Case subscriptionStatus
                        Case "EXPIRED"
                            AppMsg.Warning(
                            "انتهى اشتراك DRAVOVO." & vbCrLf &
                            "يعمل البرنامج حاليًا في وضع القراءة فقط." & vbCrLf &
                            "يرجى تجديد الاشتراك للمتابعة.")

                            Return False

                        Case "SUSPENDED"
                            AppMsg.Warning(
                            "تم إيقاف اشتراك DRAVOVO." & vbCrLf &
                            "لا يمكن إضافة أو تفعيل المستخدمين." & vbCrLf &
                            "يرجى التواصل مع إدارة المنصة.")

                            Return False

                        Case Else
                            AppMsg.Warning("حالة الاشتراك غير صالحة لإضافة المستخدمين.")
                            Return False
                    End Select
                End If

                Dim activeUsers As Integer = 0

                ' A NULL IsActive counts as active in this query (ISNULL(..., 1)), so rows without
                ' a stored flag still take a seat against the limit.
                Using activeCmd As New SqlCommand(
                "SELECT COUNT(*) " &
                "FROM dbo.SystemUsers U " &
                "INNER JOIN dbo.SystemRoles R ON R.RoleID = U.RoleID " &
                "WHERE ISNULL(U.IsActive, 1) = 1 " &
                "AND ISNULL(R.RoleCode, N'') <> N'SYSTEM_ADMIN';", con)

                    activeUsers = Convert.ToInt32(activeCmd.ExecuteScalar())
                End Using

                ' The test runs on the count before the new user is added. With EffectiveMaxUsers
                ' 5 and 4 active users, one more is allowed; at 5 active users it is refused. A
                ' limit of 0 refuses every activation, because any count is >= 0.
                If activeUsers >= maxAllowedUsers Then
                    AppMsg.Warning(
                    "تم الوصول إلى الحد الأعلى للمستخدمين في الاشتراك." & vbCrLf & vbCrLf &
                    "الباقة: " & planName & vbCrLf &
                    "الحد المسموح: " & maxAllowedUsers.ToString() & vbCrLf &
                    "عدد المستخدمين المفعلين: " & activeUsers.ToString())

                    Return False
                End If

                Return True
            End Using

        Catch ex As Exception
            AppMsg.Error("تعذر التحقق من حد المستخدمين:" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the stored IsActive flag for one user. An id of zero or below, a missing row, a NULL
    ''' flag and any exception all give False.
    ''' </summary>
    Private Function IsUserCurrentlyActive(userId As Integer) As Boolean
        If userId <= 0 Then Return False
        Try
            Using con As New SqlConnection(GetUserAccountsConnectionString())
                con.Open()
                Using cmd As New SqlCommand(
                    "SELECT ISNULL(IsActive, 0) FROM dbo.SystemUsers WHERE UserID = @UserID;", con)
                    cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = userId
                    Dim result As Object = cmd.ExecuteScalar()
                    If result Is Nothing OrElse result Is DBNull.Value Then Return False
                    Return Convert.ToBoolean(result)
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks the first open main form to refresh its subscription display after active-user counts
    ''' change. The method is found by reflection, trying RefreshSubscriptionSidebar first and then
    ''' LoadSidebarSubscriptionInfo, public or not. If neither exists nothing happens, and every
    ''' exception is swallowed, so a refresh problem cannot turn a completed save into an error.
    ''' </summary>
    Private Sub RefreshMainSubscriptionSidebar()
        Try
            For Each openedForm As Form In Application.OpenForms
                If TypeOf openedForm Is FrmMain Then
                    Dim mainForm As FrmMain = CType(openedForm, FrmMain)
                    Dim refreshMethod = mainForm.GetType().GetMethod(
                        "RefreshSubscriptionSidebar",
                        Reflection.BindingFlags.Instance Or
                        Reflection.BindingFlags.Public Or
                        Reflection.BindingFlags.NonPublic)
                    If refreshMethod Is Nothing Then
                        refreshMethod = mainForm.GetType().GetMethod(
                            "LoadSidebarSubscriptionInfo",
                            Reflection.BindingFlags.Instance Or
                            Reflection.BindingFlags.Public Or
                            Reflection.BindingFlags.NonPublic)
                    End If
                    If refreshMethod IsNot Nothing Then
                        ' It is invoked with no arguments, so only a parameterless method with one
                        ' of those names can be called successfully.
                        refreshMethod.Invoke(mainForm, Nothing)
                    End If
                    Exit For
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Validates the editor, confirms capacity when the save would add an active user, then inserts
    ''' or updates inside one transaction. Validation failures show a warning and return without any
    ''' database write. Failures inside the transaction roll back and are rethrown to btnSave_Click,
    ''' which shows them as an error.
    ''' </summary>
    Private Sub SaveUser()
        If Not SecurityManager.HasPermission("USERS_MANAGE") Then
            AppMsg.Warning("لا تملك صلاحية إدارة المستخدمين.")
            Return
        End If

        Dim fullName As String = txtFullName.Text.Trim()
        Dim userName As String = txtUserName.Text.Trim()
        ' An empty result from NormalizeMobileNumber means either a blank box or an unrecognised
        ' number. The check below tells them apart by looking at the raw text.
        Dim mobileNumber As String = NormalizeMobileNumber(txtMobileNumber.Text)
        Dim password As String = txtPassword.Text
        Dim confirmPassword As String = txtConfirmPassword.Text

        If fullName = "" Then
            AppMsg.Warning("يرجى إدخال الاسم الكامل.")
            txtFullName.Focus()
            Return
        End If

        If userName.Length < 3 Then
            AppMsg.Warning("اسم المستخدم يجب ألا يقل عن 3 أحرف.")
            txtUserName.Focus()
            Return
        End If

        ' A non-blank box that normalises to '' is a malformed number, such as a 5-digit entry,
        ' and is refused. A blank box is allowed, and AddUserParameters then stores NULL.
        If txtMobileNumber.Text.Trim() <> "" AndAlso mobileNumber = "" Then
            AppMsg.Warning("رقم الجوال غير صحيح." & vbCrLf &
                       "أدخل رقمًا سعوديًا مثل 05XXXXXXXX.")
            txtMobileNumber.Focus()
            Return
        End If

        If cmbRole.SelectedValue Is Nothing Then
            AppMsg.Warning("يرجى اختيار الدور الوظيفي.")
            Return
        End If

        ' A new account always needs a password. An existing account is only checked when either
        ' password box has non-whitespace text. The mismatch test comes first, so a strength error
        ' is only reported for a matching pair.
        If selectedUserID = 0 OrElse
       password.Trim() <> "" OrElse
       confirmPassword.Trim() <> "" Then

            If password <> confirmPassword Then
                AppMsg.Warning("كلمتا المرور غير متطابقتين.")
                Return
            End If
            Try
                SecurityManager.ValidatePasswordStrength(password)
            Catch ex As Exception
                AppMsg.Warning(ex.Message)
                Return
            End Try
        End If

        ' needsNewActiveSlot is True only when the save turns a seat on: a new account saved as
        ' active, or an existing account ticked active whose stored flag is off. An existing
        ' active user edited with the box still ticked needs no slot. An inactive user being
        ' re-ticked does, and so does a new user left ticked.
        Dim needsNewActiveSlot As Boolean = False
        If selectedUserID = 0 Then
            needsNewActiveSlot = chkIsActive.Checked
        ElseIf chkIsActive.Checked Then
            needsNewActiveSlot = (Not IsUserCurrentlyActive(selectedUserID))
        End If

        If needsNewActiveSlot AndAlso Not CanActivateAnotherSchoolUser() Then
            Return
        End If

        ' The capacity check above ran on its own connection, before this transaction begins.
        Using con As New SqlConnection(GetUserAccountsConnectionString())
            con.Open()

            Using tr As SqlTransaction = con.BeginTransaction()
                Try
                    If selectedUserID > 0 Then
                        Dim currentRoleCode As String
                        Dim currentMobile As String
                        ' UPDLOCK with HOLDLOCK keeps the selected user's row locked until the
                        ' transaction ends. Two concurrent saves of the same account therefore
                        ' pass through these checks one after the other.
                        Using loadCurrentCmd As New SqlCommand(
                        "SELECT TOP 1 R.RoleCode, ISNULL(U.MobileNumber, N'') AS MobileNumber " &
                        "FROM dbo.SystemUsers U WITH (UPDLOCK, HOLDLOCK) " &
                        "INNER JOIN dbo.SystemRoles R ON R.RoleID = U.RoleID " &
                        "WHERE U.UserID = @UserID;", con, tr)
                            loadCurrentCmd.Parameters.Add("@UserID", SqlDbType.Int).Value = selectedUserID
                            Using dr As SqlDataReader = loadCurrentCmd.ExecuteReader()
                                If Not dr.Read() Then
                                    Throw New InvalidOperationException("حساب المستخدم المحدد غير موجود.")
                                End If

                                ' The role and mobile guards compare against the stored row, not
                                ' the editor, because the operator may already have changed the
                                ' editor's values.
                                currentRoleCode = Convert.ToString(dr("RoleCode")).Trim()

                                ' The principal's role cannot be changed away from SCHOOL_ADMIN
                                ' on this screen.
                                If String.Equals(currentRoleCode, "SCHOOL_ADMIN", StringComparison.OrdinalIgnoreCase) AndAlso
                               Not String.Equals(GetSelectedRoleCode(), "SCHOOL_ADMIN", StringComparison.OrdinalIgnoreCase) Then
                                    Throw New InvalidOperationException(
                                    "لا يمكن تغيير الدور الوظيفي لمدير المدرسة من شاشة إدارة المستخدمين.")
                                End If
                                ' Both sides are normalised before comparing, so a stored
                                ' 9665XXXXXXXX and an edited 05XXXXXXXX for the same number count
                                ' as unchanged. Any real change of a SCHOOL_ADMIN account's mobile
                                ' is refused here and has to go through
                                ' BeginPrincipalMobileChange.
                                currentMobile = NormalizeMobileNumber(
                                Convert.ToString(dr("MobileNumber")).Trim())

                                Dim newMobile As String = NormalizeMobileNumber(txtMobileNumber.Text)

                                If String.Equals(currentRoleCode, "SCHOOL_ADMIN", StringComparison.OrdinalIgnoreCase) AndAlso
                               Not String.Equals(currentMobile, newMobile, StringComparison.Ordinal) Then
                                    Throw New InvalidOperationException(
                                    "لا يمكن تغيير رقم جوال مدير المدرسة من شاشة إدارة المستخدمين. " &
                                    "يلزم التحقق من كلمة المرور ورمز OTP في المسار المخصص.")
                                End If
                            End Using
                        End Using
                    End If

                    ' Uniqueness is checked inside the transaction and excludes the current row by
                    ' UserID. For a new account selectedUserID is 0, so every existing row is
                    ' compared.
                    EnsureUniqueUserName(con, tr, userName, selectedUserID)
                    EnsureUniqueMobileNumber(con, tr, mobileNumber, selectedUserID)

                    If selectedUserID = 0 Then
                        Dim salt As String = ""
                        Dim hash As String = ""

                        ' Each new password gets a fresh random salt. The salt, the hash and the
                        ' iteration count are all written to the new row.
                        CreatePasswordHash(password, salt, hash)

                        ' The batch inserts the account with zero failed logins, no lock and a
                        ' server-side CreatedAt. It then returns SCOPE_IDENTITY() cast to INT, the
                        ' identity generated by this insert in this scope.
                        Dim insertSql As String =
                        "INSERT INTO dbo.SystemUsers " &
                        "(FullName, UserName, PasswordHash, PasswordSalt, PasswordIterations, " &
                        "JobTitle, MobileNumber, RoleID, IsActive, MustChangePassword, DefaultScreenKey, " &
                        "FailedLoginCount, LockedUntil, CreatedAt) " &
                        "VALUES " &
                        "(@FullName, @UserName, @PasswordHash, @PasswordSalt, @PasswordIterations, " &
                        "@JobTitle, @MobileNumber, @RoleID, @IsActive, @MustChangePassword, @DefaultScreenKey, " &
                        "0, NULL, GETDATE()); " &
                        "SELECT CAST(SCOPE_IDENTITY() AS INT);"

                        Using cmd As New SqlCommand(insertSql, con, tr)
                            AddUserParameters(cmd)
                            cmd.Parameters.Add("@PasswordHash", SqlDbType.NVarChar, 300).Value = hash
                            cmd.Parameters.Add("@PasswordSalt", SqlDbType.NVarChar, 300).Value = salt
                            cmd.Parameters.Add("@PasswordIterations", SqlDbType.Int).Value = PasswordIterations

                            ' Storing the new id switches the editor to edit mode, so the reload
                            ' after commit shows the account just created.
                            selectedUserID = Convert.ToInt32(cmd.ExecuteScalar())
                        End Using
                    Else
                        ' The update leaves the password columns untouched; they only change
                        ' through UpdatePassword below.
                        Dim updateSql As String =
                        "UPDATE dbo.SystemUsers SET " &
                        "FullName = @FullName, " &
                        "UserName = @UserName, " &
                        "JobTitle = @JobTitle, " &
                        "MobileNumber = @MobileNumber, " &
                        "RoleID = @RoleID, " &
                        "IsActive = @IsActive, " &
                        "MustChangePassword = @MustChangePassword, " &
                        "DefaultScreenKey = @DefaultScreenKey, " &
                        "UpdatedAt = GETDATE() " &
                        "WHERE UserID = @UserID;"

                        Using cmd As New SqlCommand(updateSql, con, tr)
                            AddUserParameters(cmd)
                            cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = selectedUserID
                            cmd.ExecuteNonQuery()
                        End Using

                        ' A non-blank password for an existing account is rehashed inside the same
                        ' transaction. That also clears the failed-login count and the lock.
                        If password.Trim() <> "" Then UpdatePassword(con, tr, selectedUserID, password)
                    End If

                    tr.Commit()
                Catch
                    ' The rollback is wrapped in its own Try, so an error from it, for example on
                    ' a broken connection, cannot replace the original exception that Throw then
                    ' rethrows.
                    Try : tr.Rollback() : Catch : End Try
                    Throw
                End Try
            End Using
        End Using

        AppMsg.Success("تم حفظ المستخدم بنجاح.")
        ' The id is copied before reloading. LoadUsers rebinds the grid with the current search
        ' text, and LoadSelectedUser then refills the editor from the saved row.
        Dim savedUserID As Integer = selectedUserID
        LoadUsers(txtSearch.Text.Trim())
        LoadSelectedUser(savedUserID)
        RefreshMainSubscriptionSidebar()
    End Sub
    ''' <summary>
    ''' Adds the parameters shared by INSERT and UPDATE, reading straight from the editor controls.
    ''' A blank job title and a blank or unrecognised mobile become DBNull, so those columns store
    ''' NULL rather than an empty string.
    ''' </summary>
    Private Sub AddUserParameters(cmd As SqlCommand)
        cmd.Parameters.Add("@FullName", SqlDbType.NVarChar, 150).Value = txtFullName.Text.Trim()
        cmd.Parameters.Add("@UserName", SqlDbType.NVarChar, 80).Value = txtUserName.Text.Trim()
        cmd.Parameters.Add("@JobTitle", SqlDbType.NVarChar,
        100).Value =
        If(txtJobTitle.Text.Trim() <> "", txtJobTitle.Text.Trim(), DBNull.Value)
        cmd.Parameters.Add("@MobileNumber", SqlDbType.NVarChar, 20).Value =
            If(NormalizeMobileNumber(txtMobileNumber.Text) <> "",
               NormalizeMobileNumber(txtMobileNumber.Text),
               DBNull.Value)
        ' Convert.ToInt32 on SelectedValue depends on SaveUser having already confirmed that a
        ' role is selected.
        cmd.Parameters.Add("@RoleID", SqlDbType.Int).Value = Convert.ToInt32(cmbRole.SelectedValue)
        cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = chkIsActive.Checked
        cmd.Parameters.Add("@MustChangePassword", SqlDbType.Bit).Value = chkMustChangePassword.Checked
        cmd.Parameters.Add("@DefaultScreenKey", SqlDbType.NVarChar, 100).Value = Convert.ToString(cmbDefaultScreen.SelectedValue)
    End Sub
    ''' <summary>
    ''' Converts a Saudi mobile written in common forms to the ten-digit local form 05XXXXXXXX, or
    ''' returns '' when it cannot. Spaces, hyphens and parentheses are removed first. Then +966 (13
    ''' chars), 966 (12 chars) or a bare leading 5 (9 chars) has its prefix replaced by 0. Example:
    ''' '+966 5X-XXX-XXXX' becomes '+9665XXXXXXXX' (13 chars) and then '05XXXXXXXX'.
    ''' </summary>
    Private Shared Function NormalizeMobileNumber(mobile As String) As String
        mobile = If(mobile, "").Trim()

        mobile = mobile.Replace(" ", "")
        mobile = mobile.Replace("-", "")
        mobile = mobile.Replace("(", "")
        mobile = mobile.Replace(")", "")

        If mobile.StartsWith("+966") AndAlso
       mobile.Length = 13 Then
            mobile = "0" & mobile.Substring(4)

        ElseIf mobile.StartsWith("966") AndAlso
           mobile.Length = 12 Then
            mobile = "0" & mobile.Substring(3)

        ElseIf mobile.StartsWith("5") AndAlso
           mobile.Length = 9 Then
            mobile = "0" & mobile
        End If

        ' After prefix handling, the value must be exactly 10 characters and start with 05. A
        ' value starting 04, or shorter than ten characters, returns ''.
        If mobile.Length <> 10 OrElse
       Not mobile.StartsWith("05") Then
            Return ""
        End If

        ' Char.IsDigit also accepts non-ASCII decimal digits, such as Arabic-Indic digits, so
        ' those pass this loop.
        For Each ch As Char In mobile
            If Not Char.IsDigit(ch) Then
                Return ""
            End If
        Next

        Return mobile
    End Function
    ''' <summary>
    ''' Throws when another account already stores the same normalised mobile. A blank number skips
    ''' the check, so any number of accounts may have no mobile. It uses the caller's transaction,
    ''' so it sees that transaction's earlier changes.
    ''' </summary>
    Private Sub EnsureUniqueMobileNumber(con As SqlConnection,
                                     tr As SqlTransaction,
                                     mobileNumber As String,
                                     userID As Integer)
        If mobileNumber = "" Then Return

        Using cmd As New SqlCommand(
        "SELECT COUNT(*) FROM dbo.SystemUsers " &
        "WHERE MobileNumber = @MobileNumber AND UserID <> @UserID;", con, tr)

            cmd.Parameters.Add("@MobileNumber", SqlDbType.NVarChar, 20).Value = mobileNumber
            cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = userID

            If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then
                Throw New ApplicationException("رقم الجوال مستخدم مع حساب آخر.")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Applies the same pattern to user names, excluding the account being saved. Whether the match
    ''' ignores case depends on the column's collation.
    ''' </summary>
    Private Sub EnsureUniqueUserName(con As SqlConnection, tr As SqlTransaction, userName As String, userID As Integer)
        Using cmd As New SqlCommand("SELECT COUNT(*) FROM dbo.SystemUsers WHERE UserName = @UserName AND UserID <> @UserID;", con, tr)
            cmd.Parameters.Add("@UserName", SqlDbType.NVarChar, 80).Value = userName
            cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = userID

            If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then
                Throw New ApplicationException("اسم المستخدم مستخدم مسبقًا.")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Replaces an account's password with a fresh salt and hash, and also clears FailedLoginCount
    ''' and LockedUntil, so setting a password also unlocks the account. It runs inside the caller's
    ''' transaction and commits or rolls back with it.
    ''' </summary>
    Private Sub UpdatePassword(con As SqlConnection, tr As SqlTransaction, userID As Integer, password As String)
        Dim saltText As String = ""
        Dim hashText As String = ""

        CreatePasswordHash(password, saltText, hashText)

        Using cmd As New SqlCommand(
        "UPDATE dbo.SystemUsers SET " &
        "PasswordHash = @PasswordHash, PasswordSalt = @PasswordSalt, PasswordIterations = @PasswordIterations, " &
        "FailedLoginCount = 0, LockedUntil = NULL, UpdatedAt = GETDATE() WHERE UserID = @UserID;", con, tr)

            cmd.Parameters.Add("@PasswordHash", SqlDbType.NVarChar, 300).Value = hashText
            cmd.Parameters.Add("@PasswordSalt", SqlDbType.NVarChar, 300).Value = saltText
            cmd.Parameters.Add("@PasswordIterations", SqlDbType.Int).Value = PasswordIterations
            cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = userID

            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Produces a 16-byte random salt from the cryptographic RNG and a 32-byte PBKDF2 key from
    ''' Rfc2898DeriveBytes with PasswordIterations rounds; this constructor uses HMAC-SHA1. Both are
    ''' returned as Base64: 16 bytes give a 24-character salt string and 32 bytes a 44-character
    ''' hash string, well within the 300-character parameters.
    ''' </summary>
    Private Shared Sub CreatePasswordHash(password As String, ByRef saltText As String, ByRef hashText As String)
        ' In VB, salt(15) declares indexes 0 through 15, which makes a 16-byte array.
        Dim salt(15) As Byte

        Using rng As New RNGCryptoServiceProvider()
            rng.GetBytes(salt)
        End Using

        Dim hashBytes As Byte()

        Using pbkdf2 As New Rfc2898DeriveBytes(password, salt, PasswordIterations)
            hashBytes = pbkdf2.GetBytes(32)
        End Using

        saltText = Convert.ToBase64String(salt)
        hashText = Convert.ToBase64String(hashBytes)
    End Sub

    ''' <summary>
    ''' Resets the failed-login count and lock expiry of the selected account, without changing its
    ''' password or active flag. It needs USERS_MANAGE and a saved account. The UPDATE runs on its
    ''' own connection, outside any transaction, and the editor is not reloaded afterwards.
    ''' </summary>
    Private Sub ClearUserLock()
        If Not SecurityManager.HasPermission("USERS_MANAGE") Then
            AppMsg.Warning("لا تملك صلاحية إدارة المستخدمين.")
            Return
        End If

        If selectedUserID <= 0 Then
            AppMsg.Warning("اختر المستخدم أولًا.")
            Return
        End If

        Using con As New SqlConnection(GetUserAccountsConnectionString())
            con.Open()

            Using cmd As New SqlCommand("UPDATE dbo.SystemUsers SET FailedLoginCount = 0, LockedUntil = NULL, UpdatedAt = GETDATE() WHERE UserID = @UserID;", con)
                cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = selectedUserID
                cmd.ExecuteNonQuery()
            End Using
        End Using

        AppMsg.Success("تم فتح الحساب وإلغاء الإيقاف.")
    End Sub

    ''' <summary>
    ''' Switches the selected account between active and inactive. The capacity check runs only when
    ''' activating, and the write happens only after the operator confirms. After the update, the
    ''' checkbox, toggle button and grid follow the new state, and the main form's subscription
    ''' display is refreshed.
    ''' </summary>
    Private Sub ToggleUserActive()
        If Not SecurityManager.HasPermission("USERS_MANAGE") Then
            AppMsg.Warning("لا تملك صلاحية إدارة المستخدمين.")
            Return
        End If

        If selectedUserID <= 0 Then
            AppMsg.Warning("اختر المستخدم أولًا.")
            Return
        End If

        ' The stored state is read from the database. Flipping it gives the state to write.
        Dim newActiveState As Boolean = Not IsUserCurrentlyActive(selectedUserID)

        ' Deactivating never needs a free seat, so only newActiveState = True goes through
        ' CanActivateAnotherSchoolUser.
        If newActiveState AndAlso Not CanActivateAnotherSchoolUser() Then
            Return
        End If

        Dim result As DialogResult = AppMsg.Confirm(
            "هل تريد " & If(newActiveState, "تفعيل", "تعطيل") & " هذا الحساب؟")

        If result <> DialogResult.Yes Then
            Return
        End If

        Using con As New SqlConnection(GetUserAccountsConnectionString())
            con.Open()

            Using cmd As New SqlCommand("UPDATE dbo.SystemUsers SET IsActive = @IsActive, UpdatedAt = GETDATE() WHERE UserID = @UserID;", con)
                cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = newActiveState
                cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = selectedUserID
                cmd.ExecuteNonQuery()
            End Using
        End Using

        ' Only the active checkbox and the toggle button are updated here. Other unsaved edits in
        ' the editor stay as they are and are not written by this action.
        chkIsActive.Checked = newActiveState
        btnToggleActive.Text = If(newActiveState, "تعطيل الحساب", "تفعيل الحساب")
        btnToggleActive.BackColor = If(newActiveState, Color.FromArgb(190, 55, 55), Color.FromArgb(35, 166, 98))

        LoadUsers(txtSearch.Text.Trim())
        RefreshMainSubscriptionSidebar()
    End Sub

    ''' <summary>
    ''' Re-checks, before each step of the mobile change flow, that nothing relevant changed since
    ''' the flow began. It throws when the signed-in user is different, no longer SCHOOL_ADMIN, not
    ''' the account loaded in the editor, or on a secondary device. It then requires that the school
    ''' code resolved now equals the one captured at the start, and that either a valid WhatsApp
    ''' service session exists for that school code or the local developer conditions hold.
    ''' </summary>
    Private Sub EnsurePrincipalMobileContext(expectedUserId As Integer, expectedSchoolCode As String)
        Dim user = SecurityManager.CurrentUser
        If user Is Nothing OrElse
           user.UserID <> expectedUserId OrElse
           Not String.Equals(user.RoleCode, "SCHOOL_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
           selectedUserID <> expectedUserId OrElse
           ModuleConnection.IsSecondaryDevice Then
            Throw New InvalidOperationException("تغير حساب مدير المدرسة أو فقد صلاحياته أثناء التحقق.")
        End If

        Dim currentSchoolCode = Zenletra7PrincipalMobilePasswordStepUp.ResolveVerifiedSchoolCode()
        Dim hasVerifiedBrokerSession = Zenletra7WhatsAppService.HasValidSchoolSession AndAlso
            String.Equals(Zenletra7WhatsAppService.CurrentSchoolCode, expectedSchoolCode,
                          StringComparison.OrdinalIgnoreCase)
        ' The developer session counts only for one fixed school code, and only when four
        ' environment variables are set: a YES flag, a school code equal to the expected one, and
        ' a non-blank device key and device secret.
        Dim hasLocalDeveloperSession =
            String.Equals(expectedSchoolCode, "52106", StringComparison.Ordinal) AndAlso
            String.Equals(Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_LOCAL_SESSION"),
                          "YES", StringComparison.Ordinal) AndAlso
            String.Equals(Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_SCHOOL_CODE"),
                          expectedSchoolCode, StringComparison.Ordinal) AndAlso
            Not String.IsNullOrWhiteSpace(
                Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_DEVICE_KEY")) AndAlso
            Not String.IsNullOrWhiteSpace(
                Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_DEVICE_SECRET"))
        If currentSchoolCode = "" OrElse Not String.Equals(currentSchoolCode, expectedSchoolCode,
                                                         StringComparison.OrdinalIgnoreCase) OrElse
           (Not hasVerifiedBrokerSession AndAlso Not hasLocalDeveloperSession) Then
            Throw New InvalidOperationException("تغير سياق المدرسة أو انتهت جلستها أثناء التحقق.")
        End If
    End Sub

    ''' <summary>
    ''' Lets the signed-in principal change their own stored mobile through a modal five-step flow
    ''' backed by the WhatsApp service: confirm a checklist, verify a code sent to the current
    ''' number, enter the new number, verify a code sent to it together with the account password,
    ''' then show completion. The commit call happens only in the fourth step, after the returned
    ''' permit matches this principal and both numbers. State between clicks lives in the local
    ''' variables flowStep, flowId and newMobile, which the button's lambda captures.
    ''' </summary>
    Private Sub BeginPrincipalMobileChange(sender As Object, e As EventArgs)
        Dim currentUser = SecurityManager.CurrentUser
        ' Entry requires a signed-in SCHOOL_ADMIN with a positive id, the editor showing that same
        ' account, the main device, and not complex-main mode.
        If currentUser Is Nothing OrElse currentUser.UserID <= 0 OrElse
           Not String.Equals(currentUser.RoleCode, "SCHOOL_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
           selectedUserID <> currentUser.UserID OrElse
           ModuleConnection.IsSecondaryDevice OrElse
           ModuleConnection.IsComplexMainForUserSchools Then
            AppMsg.Warning("اختر حساب مدير المدرسة على الجهاز الرئيسي أولاً.")
            Return
        End If

        Dim principalUserId = currentUser.UserID
        ' The school code captured here is the reference that EnsurePrincipalMobileContext
        ' compares against on every later click, and that the permit's school code must match.
        Dim principalSchoolCode = Zenletra7PrincipalMobilePasswordStepUp.ResolveVerifiedSchoolCode()
        If String.IsNullOrWhiteSpace(principalSchoolCode) Then
            AppMsg.Warning("تعذر التحقق من ارتباط المدير بالمدرسة الحالية.")
            Return
        End If

        Dim currentMobile As String = ""
        Try
            Using con As New SqlConnection(GetUserAccountsConnectionString())
                con.Open()
                ' The current number comes from the database, not the editor, filtered by id, user
                ' name, active flag and SCHOOL_ADMIN role. A missing row or NULL value leaves
                ' currentMobile empty, which the format test below rejects.
                Using cmd As New SqlCommand(
                    "SELECT TOP (1) U.MobileNumber FROM dbo.SystemUsers U " &
                    "INNER JOIN dbo.SystemRoles R ON R.RoleID=U.RoleID " &
                    "WHERE U.UserID=@id AND U.UserName=@name AND U.IsActive=1 AND R.RoleCode=N'SCHOOL_ADMIN'", con)
                    cmd.Parameters.Add("@id", SqlDbType.Int).Value = principalUserId
                    cmd.Parameters.Add("@name", SqlDbType.NVarChar, 80).Value = currentUser.UserName
                    Dim value = cmd.ExecuteScalar()
                    If value IsNot Nothing AndAlso value IsNot DBNull.Value Then _
                        currentMobile = Convert.ToString(value).Trim()
                End Using
            End Using
            ' Only international forms that start with the mobile prefix are converted:
            ' +9665XXXXXXXX (13 chars) and 9665XXXXXXXX (12 chars) both become 05XXXXXXXX. The
            ' result must then match ^05 plus eight digits, and it is later compared with the
            ' permit's old mobile.
            If currentMobile.StartsWith("+9665") AndAlso currentMobile.Length = 13 Then
                currentMobile = "0" & currentMobile.Substring(4)
            ElseIf currentMobile.StartsWith("9665") AndAlso currentMobile.Length = 12 Then
                currentMobile = "0" & currentMobile.Substring(3)
            End If
            If Not Regex.IsMatch(currentMobile, "^05[0-9]{8}$") Then
                AppMsg.Warning("رقم المدير الحالي غير مسجل بشكل صحيح. لم تبدأ العملية.")
                Return
            End If
        Catch
            AppMsg.Warning("تعذر قراءة جوال المدير من قاعدة المدرسة. لم تبدأ العملية.")
            Return
        End Try

        ' The flow form is disposed when this Using block ends, after ShowDialog returns.
        Using flowForm As New Form()
            flowForm.Text = ""
            flowForm.StartPosition = FormStartPosition.CenterParent
            flowForm.FormBorderStyle = FormBorderStyle.None
            flowForm.ControlBox = False
            flowForm.ShowIcon = False
            flowForm.ClientSize = New Size(580, 296)
            flowForm.MinimizeBox = False
            flowForm.MaximizeBox = False
            flowForm.ShowInTaskbar = False
            flowForm.RightToLeft = RightToLeft.Yes
            flowForm.RightToLeftLayout = True
            flowForm.Font = New Font("Cairo", 9)
            flowForm.BackColor = Color.FromArgb(245, 248, 252)

            ' Clips the borderless dialog to a rounded rectangle. AddArc takes the size of the
            ' bounding box, so 28 is the arc's diameter and each corner has a 14-pixel radius. The
            ' previous region is disposed after the replacement, and client sizes under 40 pixels
            ' are skipped.
            Dim applyFlowRounding As Action =
                Sub()
                    If flowForm.ClientSize.Width < 40 OrElse flowForm.ClientSize.Height < 40 Then Return
                    Dim radius As Integer = 28
                    Dim width As Integer = flowForm.ClientSize.Width - 1
                    Dim height As Integer = flowForm.ClientSize.Height - 1
                    Using path As New Drawing2D.GraphicsPath()
                        path.AddArc(0, 0, radius, radius, 180, 90)
                        path.AddArc(width - radius, 0, radius, radius, 270, 90)
                        path.AddArc(width - radius, height - radius, radius, radius, 0, 90)
                        path.AddArc(0, height - radius, radius, radius, 90, 90)
                        path.CloseFigure()
                        Dim oldRegion = flowForm.Region
                        flowForm.Region = New Region(path)
                        If oldRegion IsNot Nothing Then oldRegion.Dispose()
                    End Using
                End Sub
            AddHandler flowForm.ClientSizeChanged, Sub(sender2, e2) applyFlowRounding()
            ' Paint draws a 2-pixel grey border along the same rounded path, because the region
            ' clips the window but draws no outline.
            AddHandler flowForm.Paint,
                Sub(sender2, e2)
                    e2.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    Dim radius As Integer = 28
                    Dim width As Integer = flowForm.ClientSize.Width - 1
                    Dim height As Integer = flowForm.ClientSize.Height - 1
                    Using path As New Drawing2D.GraphicsPath()
                        path.AddArc(0, 0, radius, radius, 180, 90)
                        path.AddArc(width - radius, 0, radius, radius, 270, 90)
                        path.AddArc(width - radius, height - radius, radius, radius, 0, 90)
                        path.AddArc(0, height - radius, radius, radius, 90, 90)
                        path.CloseFigure()
                        Using borderPen As New Pen(Color.FromArgb(155, 165, 178), 2)
                            e2.Graphics.DrawPath(borderPen, path)
                        End Using
                    End Using
                End Sub
            applyFlowRounding()

            Dim lblFlowTitle As New Label()
            lblFlowTitle.SetBounds(25, 10, 530, 34)
            lblFlowTitle.Font = New Font("Cairo", 12, FontStyle.Bold)
            lblFlowTitle.ForeColor = Color.FromArgb(20, 78, 145)
            lblFlowTitle.TextAlign = ContentAlignment.MiddleCenter
            flowForm.Controls.Add(lblFlowTitle)

            Dim lblFlowSubtitle As New Label()
            lblFlowSubtitle.SetBounds(25, 46, 530, 22)
            lblFlowSubtitle.ForeColor = Color.FromArgb(100, 115, 130)
            lblFlowSubtitle.TextAlign = ContentAlignment.MiddleCenter
            flowForm.Controls.Add(lblFlowSubtitle)

            ' One stable container for all variable steps; only its size and
            ' its visible child change, so the current prompt position never moves.
            Dim stepHost As New Panel()
            stepHost.SetBounds(25, 75, 530, 155)
            stepHost.BackColor = Color.White
            stepHost.Padding = New Padding(0)
            flowForm.Controls.Add(stepHost)

            Dim btnFlowNext As New Button()
            btnFlowNext.Text = "التالي"
            btnFlowNext.SetBounds(310, 246, 142, 34)
            btnFlowNext.BackColor = Color.FromArgb(20, 78, 145)
            btnFlowNext.ForeColor = Color.White
            btnFlowNext.FlatStyle = FlatStyle.Flat
            btnFlowNext.FlatAppearance.BorderSize = 2
            btnFlowNext.FlatAppearance.BorderColor = Color.FromArgb(14, 62, 120)
            flowForm.Controls.Add(btnFlowNext)

            Dim btnFlowCancel As New Button()
            btnFlowCancel.Text = "إلغاء"
            btnFlowCancel.SetBounds(128, 246, 142, 34)
            btnFlowCancel.FlatStyle = FlatStyle.Flat
            flowForm.Controls.Add(btnFlowCancel)
            btnFlowCancel.FlatAppearance.BorderSize = 2
            btnFlowCancel.FlatAppearance.BorderColor = Color.FromArgb(150, 161, 174)
            btnFlowCancel.BackColor = Color.White
            btnFlowCancel.ForeColor = Color.FromArgb(55, 67, 82)
            ' Each button's rounding lambda keeps its own flowButton, because VB gives every For
            ' Each iteration a fresh variable for closures. Here 2 × radius = 24 is the arc size,
            ' so each corner has a 12-pixel radius.
            For Each flowButton In New Button() {btnFlowNext, btnFlowCancel}
                flowButton.Cursor = Cursors.Hand
                flowButton.Font = New Font("Cairo", 8.5, FontStyle.Bold)
                Dim applyButtonRounding As Action =
                    Sub()
                        If flowButton.Width < 20 OrElse flowButton.Height < 20 Then Return
                        Dim radius As Integer = 12
                        Using path As New Drawing2D.GraphicsPath()
                            path.AddArc(0, 0, radius * 2, radius * 2, 180, 90)
                            path.AddArc(flowButton.Width - radius * 2 - 1, 0, radius * 2, radius * 2, 270, 90)
                            path.AddArc(flowButton.Width - radius * 2 - 1, flowButton.Height - radius * 2 - 1, radius * 2, radius * 2, 0, 90)
                            path.AddArc(0, flowButton.Height - radius * 2 - 1, radius * 2, radius * 2, 90, 90)
                            path.CloseFigure()
                            Dim oldRegion = flowButton.Region
                            flowButton.Region = New Region(path)
                            If oldRegion IsNot Nothing Then oldRegion.Dispose()
                        End Using
                    End Sub
                AddHandler flowButton.Resize, Sub(sender2, e2) applyButtonRounding()
                applyButtonRounding()
            Next
            AddHandler btnFlowCancel.Click, Sub(sender2, e2) flowForm.Close()
            ' Esc triggers the cancel button, whose handler only closes the dialog; no further
            ' service call is made from it.
            flowForm.CancelButton = btnFlowCancel

            ' The five step panels fill the same host. updateStepUi shows exactly one of them
            ' according to flowStep: 0 checklist, 1 current-number code, 2 new number, 3
            ' new-number code and password, 4 done.
            Dim confirmPanel As New Panel() With {.Dock = DockStyle.Fill}
            Dim codePanel As New Panel() With {.Dock = DockStyle.Fill}
            Dim mobilePanel As New Panel() With {.Dock = DockStyle.Fill}
            Dim finalPanel As New Panel() With {.Dock = DockStyle.Fill}
            Dim donePanel As New Panel() With {.Dock = DockStyle.Fill}
            stepHost.Controls.Add(confirmPanel)
            stepHost.Controls.Add(codePanel)
            stepHost.Controls.Add(mobilePanel)
            stepHost.Controls.Add(finalPanel)
            stepHost.Controls.Add(donePanel)

            confirmPanel.RightToLeft = RightToLeft.No
            confirmPanel.BackColor = Color.White
            Dim confirmLayout As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .RightToLeft = RightToLeft.No,
                .Padding = New Padding(15, 3, 15, 0),
                .ColumnCount = 1,
                .RowCount = 5
            }
            confirmLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            confirmLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
            ' Row 0 (28 px) holds the checklist title, rows 1 to 3 (29 px each) hold the three
            ' check boxes, and the last row takes the remaining height.
            For index = 0 To 2
                confirmLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 29))
            Next
            confirmLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            confirmPanel.Controls.Add(confirmLayout)

            Dim checklistItems = {
                "نعم، أرغب في تغيير رقم جوال مدير المدرسة.",
                "واتساب يعمل على رقم الجوال الحالي.",
                "واتساب يعمل على رقم الجوال الجديد."}
            Dim checkBoxes As New List(Of CheckBox)()
            Dim lblConfirmTitle As New Label()
            lblConfirmTitle.Text = "قبل البدء، يرجى التأكد من البنود التالية:"
            lblConfirmTitle.Dock = DockStyle.Fill
            lblConfirmTitle.Margin = New Padding(0, 0, 0, 0)
            lblConfirmTitle.RightToLeft = RightToLeft.No
            lblConfirmTitle.TextAlign = ContentAlignment.MiddleRight
            lblConfirmTitle.Font = New Font("Cairo", 9.5, FontStyle.Bold)
            lblConfirmTitle.ForeColor = Color.FromArgb(30, 65, 105)
            confirmLayout.Controls.Add(lblConfirmTitle, 0, 0)
            For index = 0 To checklistItems.Length - 1
                Dim checkItem As New CheckBox()
                checkItem.Text = checklistItems(index)
                checkItem.Dock = DockStyle.Fill
                checkItem.AutoSize = False
                checkItem.Margin = New Padding(0, 0, 0, 0)
                checkItem.RightToLeft = RightToLeft.No
                checkItem.CheckAlign = ContentAlignment.MiddleRight
                checkItem.TextAlign = ContentAlignment.MiddleRight
                checkItem.Font = New Font("Cairo", 8.5)
                checkItem.ForeColor = Color.FromArgb(42, 55, 73)
                checkItem.Checked = False
                confirmLayout.Controls.Add(checkItem, 0, index + 1)
                checkBoxes.Add(checkItem)
            Next

            Dim lblCodeInfo As New Label()
            lblCodeInfo.Text = "أدخل رمز التحقق المرسل عبر واتساب إلى جوالك الحالي:" &
                Environment.NewLine & currentMobile
            lblCodeInfo.SetBounds(20, 16, 490, 65)
            lblCodeInfo.TextAlign = ContentAlignment.MiddleCenter
            codePanel.Controls.Add(lblCodeInfo)
            ' Six single-digit boxes at vertical position 91 in the current-number step.
            ' CreatePrincipalOtpBoxes handles digit filtering and moving to the next box.
            Dim currentOtpBoxes = CreatePrincipalOtpBoxes(codePanel, 91)

            Dim lblMobileInfo As New Label()
            lblMobileInfo.Text = "أدخل رقم الجوال الجديد، ثم اضغط إرسال الرمز."
            lblMobileInfo.SetBounds(20, 16, 490, 55)
            lblMobileInfo.TextAlign = ContentAlignment.MiddleCenter
            mobilePanel.Controls.Add(lblMobileInfo)
            Dim txtNewMobile As New TextBox()
            txtNewMobile.SetBounds(100, 94, 330, 38)
            txtNewMobile.MaxLength = 10
            txtNewMobile.RightToLeft = RightToLeft.No
            txtNewMobile.TextAlign = HorizontalAlignment.Center
            txtNewMobile.Font = New Font("Cairo", 12)
            mobilePanel.Controls.Add(txtNewMobile)

            Dim lblNewOtpInfo As New Label()
            lblNewOtpInfo.Text = "أدخل رمز واتساب المرسل إلى الجوال الجديد:"
            lblNewOtpInfo.SetBounds(20, 6, 490, 38)
            lblNewOtpInfo.TextAlign = ContentAlignment.MiddleCenter
            finalPanel.Controls.Add(lblNewOtpInfo)
            ' The new-number step places its code boxes higher, at 50, to leave room for the
            ' password prompt below them.
            Dim newOtpBoxes = CreatePrincipalOtpBoxes(finalPanel, 50)

            Dim lblPasswordConfirm As New Label()
            lblPasswordConfirm.Text = "للحفظ النهائي، أكد كلمة مرور المدير:"
            lblPasswordConfirm.SetBounds(70, 112, 390, 27)
            lblPasswordConfirm.RightToLeft = RightToLeft.Yes
            lblPasswordConfirm.TextAlign = ContentAlignment.MiddleRight
            finalPanel.Controls.Add(lblPasswordConfirm)
            Dim txtPrincipalPassword As New TextBox()
            txtPrincipalPassword.UseSystemPasswordChar = True
            txtPrincipalPassword.SetBounds(85, 145, 360, 34)
            txtPrincipalPassword.RightToLeft = RightToLeft.No
            finalPanel.Controls.Add(txtPrincipalPassword)

            Dim lblDone As New Label()
            lblDone.Text = "✓ تم تغيير رقم جوال المدير بنجاح" & Environment.NewLine &
                           "شكرًا لاستخدامك DRAVOVO."
            lblDone.SetBounds(25, 39, 480, 128)
            lblDone.TextAlign = ContentAlignment.MiddleCenter
            lblDone.ForeColor = Color.FromArgb(20, 130, 92)
            lblDone.Font = New Font("Cairo", 13, FontStyle.Bold)
            donePanel.Controls.Add(lblDone)

            ' Flow state shared by the closures below. flowStep is the visible step, flowId is the
            ' service's identifier for this change, and newMobile is kept from step 2 so step 3
            ' can compare it with the permit.
            Dim flowStep = 0
            Dim flowId = ""
            Dim newMobile = ""
            ' Shows the panel for the current step, sets the title and button caption, and resizes
            ' host, buttons and form to fit. Step 3 gets 207 px of content, step 0 gets 128 px and
            ' the others 145 px, with the buttons 13 px below. For step 0 that puts the button top
            ' at 75 + 128 + 13 = 216 and the client height at 265. For step 3 the values are 295
            ' and 344.
            Dim updateStepUi As Action =
                Sub()
                    confirmPanel.Visible = (flowStep = 0)
                    codePanel.Visible = (flowStep = 1)
                    mobilePanel.Visible = (flowStep = 2)
                    finalPanel.Visible = (flowStep = 3)
                    donePanel.Visible = (flowStep = 4)
                    Select Case flowStep
                        Case 0
                            lblFlowTitle.Text = "تأكيد تغيير رقم الجوال"
                            btnFlowNext.Text = "إرسال رمز الجوال الحالي"
                        Case 1
                            lblFlowTitle.Text = "التحقق من الجوال الحالي"
                            btnFlowNext.Text = "تحقق والتالي"
                        Case 2
                            lblFlowTitle.Text = "رقم الجوال الجديد"
                            btnFlowNext.Text = "إرسال الرمز"
                        Case 3
                            lblFlowTitle.Text = "التحقق والحفظ"
                            btnFlowNext.Text = "تحقق وحفظ"
                        Case Else
                            lblFlowTitle.Text = "تمت العملية"
                            btnFlowNext.Text = "إنهاء"
                    End Select
                    ' Math.Min caps the displayed step at 5, so the done step reads as 5 of 5.
                    lblFlowSubtitle.Text = "الخطوة " & Math.Min(flowStep + 1, 5).ToString() & " من 5"
                    Dim contentHeight As Integer =
                        If(flowStep = 3, 207, If(flowStep = 0, 128, 145))
                    stepHost.SetBounds(25, 75, 530, contentHeight)
                    Dim buttonTop As Integer = 75 + contentHeight + 13
                    btnFlowNext.SetBounds(310, buttonTop, 142, 34)
                    btnFlowCancel.SetBounds(128, buttonTop, 142, 34)
                    ' Changing ClientSize raises ClientSizeChanged, which re-applies the rounded
                    ' region. Invalidate repaints the border at the new size.
                    flowForm.ClientSize = New Size(580, buttonTop + 49)
                    flowForm.Invalidate()
                    If flowStep = 1 Then currentOtpBoxes(0).Focus()
                    If flowStep = 2 Then txtNewMobile.Focus()
                    If flowStep = 3 Then newOtpBoxes(0).Focus()
                End Sub
            updateStepUi.Invoke()

            ' Each click runs the current step and advances flowStep only on success. Every path
            ' passes through Finally, including the early Returns after input warnings, so the
            ' button is re-enabled and the wait cursor cleared each time. Network errors and other
            ' exceptions leave flowStep unchanged, so the same step can be retried.
            AddHandler btnFlowNext.Click,
                Sub(sender2, e2)
                    If flowStep = 4 Then
                        flowForm.Close()
                        Return
                    End If
                    btnFlowNext.Enabled = False
                    flowForm.UseWaitCursor = True
                    Try
                        ' The context is re-checked before any service call, so a change of user,
                        ' role, selection or school mid-flow stops the step with the thrown
                        ' message.
                        EnsurePrincipalMobileContext(principalUserId, principalSchoolCode)

                        Dim response = ""
                        Select Case flowStep
                            Case 0
                                ' All three checklist boxes must be ticked before the first code
                                ' is requested.
                                For Each confirmCheck In checkBoxes
                                    If Not confirmCheck.Checked Then
                                        AppMsg.Warning("يرجى تأكيد الشروط الثلاثة قبل إرسال رمز التحقق.")
                                        Return
                                    End If
                                Next
                                response = Zenletra7WhatsAppService.PrincipalMobileChangeStep("begin", "newMobile", "", "", "")
                                If Not Zenletra7WhatsAppService.PrincipalMobileChangeSucceeded(response) Then _
                                    Throw New InvalidOperationException("لم يقبل الخادم إرسال رمز الجوال القديم.")
                                flowId = Zenletra7WhatsAppService.PrincipalMobileChangeFlowId(response)
                                ' The returned flow id must be exactly 32 hexadecimal characters.
                                ' Anything else stops the flow at step 0 with an error.
                                If Not Regex.IsMatch(flowId, "^[0-9A-Fa-f]{32}$") Then _
                                    Throw New InvalidOperationException("لم يصدر معرّف عملية تحقق صالح.")
                                flowStep = 1
                            Case 1
                                Dim oldOtp = ReadPrincipalOtpBoxes(currentOtpBoxes)
                                ' The code must be six ASCII digits. A box left empty makes the
                                ' joined string shorter, so it fails this test.
                                If Not Regex.IsMatch(oldOtp, "^[0-9]{6}$") Then
                                    AppMsg.Warning("أدخل رمز الجوال الحالي المكون من ستة أرقام.")
                                    Return
                                End If
                                response = Zenletra7WhatsAppService.PrincipalMobileChangeStep("verify-old", "flowId", flowId,
                                    "code", oldOtp)
                                If Not Zenletra7WhatsAppService.PrincipalMobileChangeSucceeded(response) Then _
                                    Throw New InvalidOperationException("رمز الجوال الحالي غير صحيح أو انتهت صلاحيته.")
                                flowStep = 2
                            Case 2
                                newMobile = txtNewMobile.Text.Trim()
                                ' The new number must have the form 05 plus eight digits and
                                ' differ from the current number. It is taken as typed, without
                                ' NormalizeMobileNumber, so spaces or an international prefix are
                                ' refused.
                                If Not Regex.IsMatch(newMobile, "^05[0-9]{8}$") OrElse
                                   String.Equals(newMobile, currentMobile, StringComparison.Ordinal) Then
                                    AppMsg.Warning("أدخل رقمًا جديدًا صحيحًا يبدأ بـ 05 ومختلفًا عن الرقم الحالي.")
                                    Return
                                End If
                                response = Zenletra7WhatsAppService.PrincipalMobileChangeStep("send-new", "flowId", flowId,
                                    "newMobile", newMobile)
                                If Not Zenletra7WhatsAppService.PrincipalMobileChangeSucceeded(response) Then _
                                    Throw New InvalidOperationException("تعذر إرسال رمز واتساب إلى الجوال الجديد.")
                                flowStep = 3
                            Case 3
                                Dim newOtp = ReadPrincipalOtpBoxes(newOtpBoxes)
                                If Not Regex.IsMatch(newOtp, "^[0-9]{6}$") OrElse
                                   String.IsNullOrWhiteSpace(txtPrincipalPassword.Text) Then
                                    AppMsg.Warning("أدخل رمز الجوال الجديد وكلمة مرور المدير قبل الحفظ.")
                                    Return
                                End If
                                response = Zenletra7WhatsAppService.PrincipalMobileChangeStep("verify-new", "flowId", flowId,
                                    "code", newOtp)
                                If Not Zenletra7WhatsAppService.PrincipalMobileChangeSucceeded(response) Then _
                                    Throw New InvalidOperationException("رمز الجوال الجديد غير صحيح أو انتهت صلاحيته.")
                                ' The permit read from the response is matched against this
                                ' principal's id, the school code captured at the start, the
                                ' current number read from the database and the new number from
                                ' step 2. Any mismatch stops the step before the commit call.
                                Dim permit = Zenletra7PrincipalPermitBridge.ReadPermit(response)
                                If permit Is Nothing OrElse permit.UserId <> principalUserId OrElse
                                   Not String.Equals(permit.SchoolCode, principalSchoolCode,
                                                     StringComparison.OrdinalIgnoreCase) OrElse
                                   Not String.Equals(permit.OldMobile, currentMobile, StringComparison.Ordinal) OrElse
                                   Not String.Equals(permit.NewMobile, newMobile, StringComparison.Ordinal) Then
                                    Throw New InvalidOperationException("تصريح التغيير لا يطابق حساب المدير أو الأرقام.")
                                End If
                                Dim commitMessage = ""
                                ' The password is copied and cleared from the box before the
                                ' commit call, and the local copy is reset right after the call
                                ' returns.
                                Dim confirmPassword = txtPrincipalPassword.Text
                                txtPrincipalPassword.Clear()
                                Dim isCommitted = Zenletra7PrincipalPermitBridge.TryCommit(
                                    permit, confirmPassword, commitMessage)
                                confirmPassword = ""
                                If Not isCommitted Then
                                    Throw New InvalidOperationException(
                                        commitMessage & " لم يتغير رقم الجوال. ابدأ عملية جديدة إذا انتهى التصريح.")
                                End If
                                ' On success, the editor's mobile box shows the new number, the
                                ' grid is reloaded with the current search, and the flow moves to
                                ' the done step.
                                txtMobileNumber.Text = newMobile
                                LoadUsers(txtSearch.Text.Trim())
                                flowStep = 4
                        End Select
                        updateStepUi.Invoke()
                    Catch webError As Net.WebException
                        Dim codeText = ""
                        If TypeOf webError.Response Is Net.HttpWebResponse Then _
                            codeText = " (HTTP " & CInt(DirectCast(webError.Response, Net.HttpWebResponse).StatusCode).ToString() & ")"
                        AppMsg.Warning("تعذر إكمال خطوة التحقق" & codeText &
                            ". لم يتغير رقم الجوال.")
                    Catch flowError As Exception
                        AppMsg.Warning(flowError.Message & Environment.NewLine &
                            "لا يظهر النجاح إلا بعد الحفظ الفعلي.")
                    Finally
                        flowForm.UseWaitCursor = False
                        btnFlowNext.Enabled = True
                    End Try
                End Sub

            flowForm.ShowDialog(Me)
        End Using
    End Sub
    ''' <summary>
    ''' Creates six one-character text boxes in a row on the given panel and returns them in
    ''' left-to-right order. Box i sits at x = 100 + 56·i, so the last box starts at 380 and, at 44
    ''' pixels wide, ends at 424.
    ''' </summary>
    Private Shared Function CreatePrincipalOtpBoxes(parent As Panel, topPosition As Integer) As TextBox()
        Dim boxes(5) As TextBox
        For index = 0 To 5
            Dim box As New TextBox()
            box.SetBounds(100 + index * 56, topPosition, 44, 37)
            box.MaxLength = 1
            box.RightToLeft = RightToLeft.No
            box.TextAlign = HorizontalAlignment.Center
            box.Font = New Font("Segoe UI", 17, FontStyle.Bold)
            ' KeyPress rejects any character that is neither a control key nor an ASCII digit 0 to
            ' 9, so backspace and other control keys still work.
            AddHandler box.KeyPress,
                Sub(senderObj, args)
                    If Not Char.IsControl(args.KeyChar) AndAlso
                       (args.KeyChar < "0"c OrElse args.KeyChar > "9"c) Then
                        args.Handled = True
                    End If
                End Sub
            boxes(index) = box
            parent.Controls.Add(box)
        Next
        ' Moving to the next box is wired only for boxes 0 to 4, since box 5 has no next box.
        ' localIndex gives each handler its own copy of the position it belongs to.
        For index = 0 To 4
            Dim localIndex = index
            AddHandler boxes(localIndex).TextChanged,
                Sub(senderObj, args)
                    If boxes(localIndex).Text.Length = 1 Then
                        boxes(localIndex + 1).Focus()
                    End If
                End Sub
        Next
        Return boxes
    End Function
    ''' <summary>
    ''' Joins the trimmed text of each box in order. Empty boxes add nothing, so the result has
    ''' fewer than six characters when any box is blank.
    ''' </summary>
    Private Shared Function ReadPrincipalOtpBoxes(boxes As TextBox()) As String
        Dim code = ""
        For Each box In boxes
            code &= box.Text.Trim()
        Next
        Return code
    End Function
    ''' <summary>
    ''' Asks through InputBox for the principal's current number and confirms it equals the stored
    ''' number of the given active SCHOOL_ADMIN account. A cancelled or empty input returns False
    ''' without a message. A badly formed number or a mismatch shows a warning and returns False.
    ''' Only SQL errors are caught. On success the entered number is returned through currentMobile.
    ''' </summary>
    Private Function PromptPrincipalCurrentMobile(userId As Integer, ByRef currentMobile As String) As Boolean
        currentMobile = ""
        Dim enteredMobile = InputBox(
            "أدخل رقم جوالك الحالي، وسيصلك رمز تحقق عبر واتساب:",
            "DRAVOVO - التحقق من الجوال الحالي").Trim()
        If enteredMobile = "" Then Return False
        If Not Regex.IsMatch(enteredMobile, "^05[0-9]{8}$") Then
            AppMsg.Warning("أدخل رقم جوال صحيحًا مكونًا من عشرة أرقام ويبدأ بـ 05.")
            Return False
        End If

        Dim connectionString = ModuleConnection.ConnectionString
        If ModuleConnection.IsComplexMainForUserSchools Then connectionString = ModuleConnection.ComplexDirectoryConnectionString
        Try
            Using con As New SqlConnection(connectionString)
                con.Open()
                Using cmd As New SqlCommand(
                    "SELECT TOP (1) U.MobileNumber FROM dbo.SystemUsers U " &
                    "INNER JOIN dbo.SystemRoles R ON R.RoleID=U.RoleID " &
                    "WHERE U.UserID=@id AND U.UserName=@name AND U.IsActive=1 AND R.RoleCode=N'SCHOOL_ADMIN'", con)
                    cmd.Parameters.Add("@id", SqlDbType.Int).Value = userId
                    cmd.Parameters.Add("@name", SqlDbType.NVarChar, 80).Value = SecurityManager.CurrentUser.UserName
                    ' Convert.ToString turns a missing row or a NULL into an empty string, which
                    ' then fails the comparison below; the stored value is normalised from 9665 or
                    ' +9665 forms first.
                    Dim dbMobile = Convert.ToString(cmd.ExecuteScalar()).Trim()
                    If dbMobile.StartsWith("9665") AndAlso dbMobile.Length = 12 Then
                        dbMobile = "0" & dbMobile.Substring(3)
                    ElseIf dbMobile.StartsWith("+9665") AndAlso dbMobile.Length = 13 Then
                        dbMobile = "0" & dbMobile.Substring(4)
                    End If
                    If Not String.Equals(dbMobile, enteredMobile, StringComparison.Ordinal) Then
                        AppMsg.Warning("رقم الجوال الحالي غير مطابق للرقم المسجل لمدير المدرسة.")
                        Return False
                    End If
                End Using
            End Using
        Catch ex As SqlClient.SqlException
            AppMsg.Warning("تعذر التحقق من الجوال الحالي في قاعدة المدرسة. لم يتم تغيير شيء.")
            Return False
        End Try
        currentMobile = enteredMobile
        Return True
    End Function

    ''' <summary>
    ''' Shows a small fixed dialog to collect a new number. Closing it without OK returns False. An
    ''' OK with text that does not match ^05 plus eight digits shows a warning and returns False.
    ''' Otherwise the trimmed number is returned through newMobile.
    ''' </summary>
    Private Function PromptPrincipalNewMobile(ByRef newMobile As String) As Boolean
        newMobile = ""
        Using form As New Form()
            form.Text = "تغيير جوال مدير المدرسة - تأكيد الرقم الجديد"
            form.StartPosition = FormStartPosition.CenterParent
            form.FormBorderStyle = FormBorderStyle.FixedDialog
            form.MinimizeBox = False : form.MaximizeBox = False : form.ShowInTaskbar = False
            form.ClientSize = New Size(420, 175)
            form.Font = New Font("Cairo", 9)
            form.RightToLeft = RightToLeft.Yes : form.RightToLeftLayout = True

            Dim lblInfo As New Label()
            lblInfo.Text = "أدخل الرقم الجديد (لن يتغير حتى إتمام التحقق من الرقمين):"
            lblInfo.SetBounds(15, 10, 390, 42) : lblInfo.TextAlign = ContentAlignment.MiddleRight
            Dim txtNew As New TextBox()
            txtNew.SetBounds(25, 58, 370, 29) : txtNew.MaxLength = 10
            txtNew.RightToLeft = RightToLeft.No : txtNew.TextAlign = HorizontalAlignment.Center
            Dim btnContinue As New Button()
            btnContinue.Text = "متابعة" : btnContinue.SetBounds(214, 116, 140, 33)
            btnContinue.DialogResult = DialogResult.OK
            Dim btnCancel As New Button()
            btnCancel.Text = "إلغاء" : btnCancel.SetBounds(80, 116, 110, 33)
            btnCancel.DialogResult = DialogResult.Cancel

            form.Controls.Add(lblInfo) : form.Controls.Add(txtNew)
            form.Controls.Add(btnContinue) : form.Controls.Add(btnCancel)
            ' AcceptButton and CancelButton let Enter and Esc close the dialog with the matching
            ' DialogResult.
            form.AcceptButton = btnContinue : form.CancelButton = btnCancel
            If form.ShowDialog(Me) <> DialogResult.OK Then Return False
            Dim candidate = txtNew.Text.Trim()
            If Not Regex.IsMatch(candidate, "^05[0-9]{8}$") Then
                AppMsg.Warning("الرقم الجديد غير صالح؛ أدخل عشرة أرقام تبدأ بـ 05.")
                Return False
            End If
            newMobile = candidate
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Every exception from SaveUser, including the messages thrown by the guards inside its
    ''' transaction, is shown in one error dialog with the exception text.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        Try
            SaveUser()
        Catch ex As Exception
            AppMsg.Error("تعذر حفظ المستخدم:" & vbCrLf & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Edits which schools of the complex each active user may access. It loads, from the directory
    ''' database, the single complex code, the active non-SYSTEM_ADMIN users and the enabled
    ''' schools, then shows a dialog with a user combo and a checked list of schools. Each school's
    ''' list index equals its row index in the schools table, which is how ticks are mapped back to
    ''' MinistryNumber values on save.
    ''' </summary>
    Private Sub OpenComplexUserSchoolAccess(sender As Object, e As EventArgs)
        If Not ModuleConnection.IsComplexMainForUserSchools OrElse
           Not SecurityManager.HasPermission("USERS_MANAGE") Then
            AppMsg.Warning("هذه العملية مخصصة لمدير المجمع على الجهاز الرئيسي.")
            Return
        End If

        Try
            Dim complexConnectionString = ModuleConnection.ComplexDirectoryConnectionString
            Dim users As New DataTable()
            Dim schools As New DataTable()
            Dim complexCode As String = ""
            Using con As New SqlConnection(complexConnectionString)
                con.Open()
                ' The directory table must exist in the connected database; if it does not, the
                ' method stops with a message.
                Using tableCmd As New SqlCommand(
                    "SELECT CASE WHEN OBJECT_ID(N'dbo.ZENLETRA7ComplexSchoolDirectory',N'U') IS NULL THEN 0 ELSE 1 END", con)
                    If Convert.ToInt32(tableCmd.ExecuteScalar()) = 0 Then
                        Throw New InvalidOperationException(
                            "دليل مدارس المجمع غير موجود في قاعدة الاتصال الحالية. افتح إدارة مدارس المستخدم " &
                            "من DRAVOVO على الجهاز الرئيسي main-pc.example بعد تحديث النسخة، وليس من قاعدة جهاز التطوير.")
                    End If
                End Using
                Using complexCmd As New SqlCommand(
                    "SELECT DISTINCT ComplexCode FROM dbo.ZENLETRA7ComplexSchoolDirectory WHERE IsEnabled=1", con)
                    ' Exactly one distinct enabled ComplexCode is required. No row, a blank value
                    ' or a second row all raise the same error.
                    Using dr = complexCmd.ExecuteReader()
                        If dr.Read() Then complexCode = Convert.ToString(dr(0)).Trim()
                        If complexCode = "" OrElse dr.Read() Then
                            Throw New InvalidOperationException("تعذر تحديد مجمع واحد من دليل المدارس.")
                        End If
                    End Using
                End Using
                Using userCmd As New SqlCommand(
                    "SELECT U.UserID,U.FullName,U.UserName,R.RoleCode FROM dbo.SystemUsers U " &
                    "JOIN dbo.SystemRoles R ON U.RoleID=R.RoleID WHERE U.IsActive=1 AND R.RoleCode<>N'SYSTEM_ADMIN' " &
                    "ORDER BY U.FullName", con)
                    Using da As New SqlDataAdapter(userCmd)
                        da.Fill(users)
                    End Using
                End Using
                Using schoolCmd As New SqlCommand(
                    "SELECT MinistryNumber, SchoolName FROM dbo.ZENLETRA7ComplexSchoolDirectory " &
                    "WHERE ComplexCode=@complex AND IsEnabled=1 ORDER BY SortOrder", con)
                    schoolCmd.Parameters.Add("@complex", SqlDbType.NVarChar, 100).Value = complexCode
                    Using da As New SqlDataAdapter(schoolCmd)
                        da.Fill(schools)
                    End Using
                End Using
            End Using

            ' If either list is empty, the method ends with a warning before the dialog is built.
            If users.Rows.Count = 0 OrElse schools.Rows.Count = 0 Then
                AppMsg.Warning("لم يتم العثور على مستخدمين أو مدارس في المجمع.")
                Return
            End If

            Using form As New Form()
                form.Text = "مدارس المستخدم - DRAVOVO"
                form.StartPosition = FormStartPosition.CenterParent
                form.FormBorderStyle = FormBorderStyle.FixedDialog
                form.MaximizeBox = False
                form.MinimizeBox = False
                form.RightToLeft = RightToLeft.Yes
                form.RightToLeftLayout = True
                form.Font = New Font("Cairo", 9.0F)
                form.Size = New Size(535, 450)

                Dim layout As New TableLayoutPanel With {
                    .Dock = DockStyle.Fill,
                    .ColumnCount = 1,
                    .RowCount = 4,
                    .Padding = New Padding(16),
                    .BackColor = Color.White
                }
                layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 45))
                layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
                layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))

                Dim lblTitle As New Label With {
                    .Text = "حدد المستخدم والمدارس المسموحة",
                    .Dock = DockStyle.Fill,
                    .TextAlign = ContentAlignment.MiddleRight,
                    .Font = New Font("Cairo", 11.0F, FontStyle.Bold)
                }
                Dim cmbUsers As New ComboBox With {
                    .Dock = DockStyle.Fill,
                    .DropDownStyle = ComboBoxStyle.DropDownList
                }
                cmbUsers.DisplayMember = "Display"
                cmbUsers.ValueMember = "UserID"
                Dim userOptions As New DataTable()
                userOptions.Columns.Add("UserID", GetType(Integer))
                userOptions.Columns.Add("Display", GetType(String))
                userOptions.Columns.Add("RoleCode", GetType(String))
                For Each userRow As DataRow In users.Rows
                    userOptions.Rows.Add(
                        Convert.ToInt32(userRow("UserID")),
                        Convert.ToString(userRow("FullName")) & " (" &
                            Convert.ToString(userRow("UserName")) & ")",
                        Convert.ToString(userRow("RoleCode")))
                Next
                cmbUsers.DataSource = userOptions

                ' The dialog opens on the last user chosen in it during this form's lifetime,
                ' otherwise on the account loaded in the editor.
                Dim preferredUserID As Integer =
                    If(lastComplexSchoolsUserID > 0, lastComplexSchoolsUserID, selectedUserID)

                Dim clbSchools As New CheckedListBox With {
                    .Dock = DockStyle.Fill,
                    .CheckOnClick = True,
                    .Font = New Font("Cairo", 9.5F)
                }
                For Each schoolRow As DataRow In schools.Rows
                    clbSchools.Items.Add(Convert.ToString(schoolRow("SchoolName")) & "  —  " &
                                         Convert.ToString(schoolRow("MinistryNumber")))
                Next

                Dim btnSave As Button = CreateActionButton("حفظ المدارس المسموحة",
                    Color.FromArgb(35, 166, 98))
                btnSave.Dock = DockStyle.Fill

                ' Loads the allowed MinistryNumber set for the chosen user and ticks the matching
                ' schools; the HashSet compares ignoring case. A SCHOOL_ADMIN account is shown
                ' with every school ticked, and the list and save button are disabled, matching
                ' the title that says all schools apply automatically.
                Dim loadAccess As Action =
                    Sub()
                        clbSchools.ClearSelected()
                        Dim selectedOption = TryCast(cmbUsers.SelectedItem, DataRowView)
                        If selectedOption Is Nothing Then Return

                        Dim isMainAdmin =
                            String.Equals(
                                Convert.ToString(selectedOption("RoleCode")),
                                "SCHOOL_ADMIN",
                                StringComparison.OrdinalIgnoreCase)

                        Dim allowed As New HashSet(Of String)(
                            StringComparer.OrdinalIgnoreCase)

                        Using con As New SqlConnection(complexConnectionString)
                            con.Open()
                            Using accessCmd As New SqlCommand(
                                "SELECT MinistryNumber FROM dbo.Zenletra7ComplexUserSchoolAccess " &
                                "WHERE ComplexCode=@complex AND UserID=@user AND IsAllowed=1", con)

                                accessCmd.Parameters.Add(
                                    "@complex",
                                    SqlDbType.NVarChar,
                                    100).Value = complexCode

                                accessCmd.Parameters.Add(
                                    "@user",
                                    SqlDbType.Int).Value =
                                    Convert.ToInt32(selectedOption("UserID"))

                                Using dr = accessCmd.ExecuteReader()
                                    While dr.Read()
                                        allowed.Add(
                                            Convert.ToString(dr(0)))
                                    End While
                                End Using
                            End Using
                        End Using

                        For i = 0 To schools.Rows.Count - 1
                            clbSchools.SetItemChecked(
                                i,
                                isMainAdmin OrElse
                                allowed.Contains(
                                    Convert.ToString(
                                        schools.Rows(i)("MinistryNumber"))))
                        Next

                        clbSchools.Enabled = Not isMainAdmin
                        btnSave.Enabled = Not isMainAdmin

                        lblTitle.Text =
                            If(isMainAdmin,
                               "مدير المجمع: جميع المدارس تلقائيًا",
                               "حدد المدارس المسموحة للمستخدم")
                    End Sub

                ' This handler is attached after DataSource has been set, so binding the list does
                ' not trigger a load. Choosing a user records it in lastComplexSchoolsUserID and
                ' reloads that user's access.
                AddHandler cmbUsers.SelectedIndexChanged,
                    Sub()
                        Dim selectedOption = TryCast(cmbUsers.SelectedItem, DataRowView)
                        If selectedOption IsNot Nothing Then
                            lastComplexSchoolsUserID =
                                Convert.ToInt32(selectedOption("UserID"))
                        End If
                        loadAccess()
                    End Sub

                ' Saving replaces the user's whole access list in one transaction. A guard
                ' confirms the user is active and neither SYSTEM_ADMIN nor SCHOOL_ADMIN. Then
                ' every existing row for this complex and user is deleted, and one row is inserted
                ' per ticked school, with the signed-in user name as GrantedBy.
                AddHandler btnSave.Click,
                    Sub()
                        Try
                            Dim selectedOption = TryCast(cmbUsers.SelectedItem, DataRowView)
                            If selectedOption Is Nothing Then Return

                            Dim userId = Convert.ToInt32(selectedOption("UserID"))

                            Dim checkedCount As Integer
                            Using con As New SqlConnection(complexConnectionString)
                                con.Open()
                                Using tr = con.BeginTransaction()
                                    Try
                                        Using guardCmd As New SqlCommand(
                                            "SELECT COUNT(*) FROM dbo.SystemUsers U " &
                                            "JOIN dbo.SystemRoles R ON U.RoleID=R.RoleID " &
                                            "WHERE U.UserID=@user AND U.IsActive=1 AND " &
                                            "R.RoleCode NOT IN(N'SYSTEM_ADMIN',N'SCHOOL_ADMIN')",
                                            con, tr)

                                            guardCmd.Parameters.Add(
                                                "@user",
                                                SqlDbType.Int).Value = userId

                                            ' The guard needs exactly one matching row. Otherwise
                                            ' it throws, and the Catch below rolls the transaction
                                            ' back and rethrows to the message handler.
                                            If Convert.ToInt32(
                                                guardCmd.ExecuteScalar()) <> 1 Then

                                                Throw New InvalidOperationException(
                                                    "لا يمكن تعديل مدارس مدير المجمع أو مستخدم غير نشط.")
                                            End If
                                        End Using

                                        Using deleteCmd As New SqlCommand(
                                            "DELETE FROM dbo.Zenletra7ComplexUserSchoolAccess " &
                                            "WHERE ComplexCode=@complex AND UserID=@user",
                                            con, tr)

                                            deleteCmd.Parameters.Add(
                                                "@complex",
                                                SqlDbType.NVarChar,
                                                100).Value = complexCode

                                            deleteCmd.Parameters.Add(
                                                "@user",
                                                SqlDbType.Int).Value = userId

                                            deleteCmd.ExecuteNonQuery()
                                        End Using

                                        For i = 0 To schools.Rows.Count - 1
                                            If clbSchools.GetItemChecked(i) Then
                                                Using insertCmd As New SqlCommand(
                                                    "INSERT INTO dbo.Zenletra7ComplexUserSchoolAccess " &
                                                    "(ComplexCode,UserID,MinistryNumber,IsAllowed,GrantedBy) " &
                                                    "VALUES(@complex,@user,@ministry,1,@by)",
                                                    con, tr)

                                                    insertCmd.Parameters.Add(
                                                        "@complex",
                                                        SqlDbType.NVarChar,
                                                        100).Value = complexCode

                                                    insertCmd.Parameters.Add(
                                                        "@user",
                                                        SqlDbType.Int).Value = userId

                                                    insertCmd.Parameters.Add(
                                                        "@ministry",
                                                        SqlDbType.NVarChar,
                                                        100).Value =
                                                        Convert.ToString(
                                                            schools.Rows(i)("MinistryNumber"))

                                                    insertCmd.Parameters.Add(
                                                        "@by",
                                                        SqlDbType.NVarChar,
                                                        100).Value =
                                                        SecurityManager.CurrentUser.UserName

                                                    insertCmd.ExecuteNonQuery()
                                                End Using
                                            End If
                                        Next

                                        tr.Commit()

                                    Catch
                                        tr.Rollback()
                                        Throw
                                    End Try
                                End Using
                            End Using
                            lastComplexSchoolsUserID = userId
                            ' After commit, the list is reloaded from the database and the ticked
                            ' items are counted, so the success message reports what was read back
                            ' rather than what was ticked before saving.
                            loadAccess()

                            checkedCount = 0
                            For i = 0 To clbSchools.Items.Count - 1
                                If clbSchools.GetItemChecked(i) Then checkedCount += 1
                            Next

                            AppMsg.Success("تم حفظ المدارس المسموحة والتحقق من قراءتها: " & checkedCount.ToString() & " مدرسة.")

                        Catch ex As Exception
                            AppMsg.Error("تعذر حفظ المدارس: " & ex.Message)
                        End Try
                    End Sub

                layout.Controls.Add(lblTitle, 0, 0)
                layout.Controls.Add(cmbUsers, 0, 1)
                layout.Controls.Add(clbSchools, 0, 2)
                layout.Controls.Add(btnSave, 0, 3)
                form.Controls.Add(layout)
                ' The initial selection is made in Shown. If the preferred user is not in the
                ' list, the first user is selected. loadAccess is then called explicitly, because
                ' setting an index that is already selected raises no change event.
                AddHandler form.Shown,
                    Sub()
                        Try
                            Dim targetIndex As Integer = -1
                            If preferredUserID > 0 Then
                                For i = 0 To userOptions.Rows.Count - 1
                                    If Convert.ToInt32(
                                        userOptions.Rows(i)("UserID")
                                    ) = preferredUserID Then
                                        targetIndex = i
                                        Exit For
                                    End If
                                Next
                            End If

                            If targetIndex >= 0 AndAlso
                               targetIndex < cmbUsers.Items.Count Then
                                cmbUsers.SelectedIndex = targetIndex
                            ElseIf cmbUsers.Items.Count > 0 Then
                                If cmbUsers.SelectedIndex < 0 OrElse
                                   cmbUsers.SelectedIndex >=
                                   cmbUsers.Items.Count Then
                                    cmbUsers.SelectedIndex = 0
                                End If
                            End If

                            loadAccess()

                        Catch ex As Exception
                            AppMsg.Error(
                                "تعذر تحميل مدارس المستخدم المحدد: " &
                                ex.Message)
                        End Try
                    End Sub
                form.ShowDialog(Me)
            End Using

        Catch ex As Exception
            AppMsg.Error("تعذر فتح مدارس المستخدمين: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Swaps this screen for the permissions screen inside the same parent container. The
    ''' permissions form becomes a borderless, non-top-level child that fills the container, and
    ''' this form is hidden. When the permissions form closes, it is removed and this form is shown
    ''' and brought to the front again.
    ''' </summary>
    Private Sub btnPermissions_Click(sender As Object, e As EventArgs)
        If selectedUserID <= 0 Then
            AppMsg.Warning("اختر المستخدم أولًا.")
            Return
        End If

        ' Me.Parent is the container this screen is embedded in. A top-level instance has no
        ' parent, so it is refused with an error message.
        Dim containerForm As Control = Me.Parent
        If containerForm Is Nothing Then
            AppMsg.Error("تعذر تحديد حاوية شاشة المستخدمين.")
            Return
        End If

        Dim permissionsForm As New FrmUserPermissions(selectedUserID)

        permissionsForm.TopLevel = False
        permissionsForm.FormBorderStyle = FormBorderStyle.None
        permissionsForm.WindowState = FormWindowState.Normal
        permissionsForm.Dock = DockStyle.Fill
        permissionsForm.ShowInTaskbar = False
        permissionsForm.ControlBox = False

        AddHandler permissionsForm.FormClosed,
        Sub()
            Try
                If containerForm.Controls.Contains(permissionsForm) Then
                    containerForm.Controls.Remove(permissionsForm)
                End If

                Me.Visible = True
                Me.Dock = DockStyle.Fill
                Me.BringToFront()

                containerForm.PerformLayout()

            Catch ex As Exception
                AppMsg.Error("تعذر الرجوع إلى شاشة المستخدمين:" & vbCrLf & ex.Message)
            End Try
        End Sub

        ' Layout is suspended while the child is added and sized, and resumed in Finally, so it is
        ' restored even when showing fails.
        containerForm.SuspendLayout()

        Try
            containerForm.Controls.Add(permissionsForm)
            permissionsForm.Bounds = containerForm.ClientRectangle
            permissionsForm.Show()
            permissionsForm.BringToFront()

            Me.Visible = False

        Catch ex As Exception
            ' If showing fails, the partly added permissions form is disposed and this screen is
            ' made visible again.
            permissionsForm.Dispose()
            Me.Visible = True
            Me.BringToFront()
            AppMsg.Error("تعذر فتح شاشة الصلاحيات:" & vbCrLf & ex.Message)

        Finally
            containerForm.ResumeLayout(True)
        End Try
    End Sub

    Private Sub btnClearLock_Click(sender As Object, e As EventArgs)
        Try
            ClearUserLock()
        Catch ex As Exception
            AppMsg.Error("تعذر فتح الحساب:" & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Sub btnToggleActive_Click(sender As Object, e As EventArgs)
        Try
            ToggleUserActive()
        Catch ex As Exception
            AppMsg.Error("تعذر تغيير حالة الحساب:" & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Sub btnNew_Click(sender As Object, e As EventArgs)
        ClearEditor()
    End Sub

    ''' <summary>
    ''' Search errors are swallowed, so typing never opens error dialogs; the grid keeps its last
    ''' result.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs)
        Try
            LoadUsers(txtSearch.Text.Trim())
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Loads the clicked row's account into the editor. Header clicks have RowIndex -1 and are
    ''' ignored. UserID is read from the bound row, which still carries columns the grid does not
    ''' display.
    ''' </summary>
    Private Sub dgvUsers_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Return

        Dim row = TryCast(dgvUsers.Rows(e.RowIndex).DataBoundItem, DataRowView)

        If row Is Nothing Then Return

        LoadSelectedUser(Convert.ToInt32(row("UserID")))
    End Sub

    ' ==================== Role Defaults ====================

    Private Sub cmbRole_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Suggests a default screen from the role: AGENT gives PERMITS, ATTENDANCE_OFFICER gives
        ' ATTENDANCE and COMMUNICATION_OFFICER gives MESSAGES. Any other role sets DASHBOARD only
        ' for a new account, so an existing user's chosen screen is kept. The whole handler is
        ' skipped while controls are being filled from code.
        If loadingScreen = True Then Return

        Dim roleCode As String = GetSelectedRoleCode()

        Select Case roleCode
            Case "AGENT"
                cmbDefaultScreen.SelectedValue = "PERMITS"

            Case "ATTENDANCE_OFFICER"
                cmbDefaultScreen.SelectedValue = "ATTENDANCE"

            Case "COMMUNICATION_OFFICER"
                cmbDefaultScreen.SelectedValue = "MESSAGES"

            Case Else
                If selectedUserID = 0 Then cmbDefaultScreen.SelectedValue = "DASHBOARD"
        End Select
    End Sub

    ''' <summary>
    ''' Reads RoleCode from the bound DataRowView. It returns '' when nothing is selected, and ''
    ''' matches none of the codes it is compared with.
    ''' </summary>
    Private Function GetSelectedRoleCode() As String
        Dim row = TryCast(cmbRole.SelectedItem, DataRowView)
        If row Is Nothing Then Return ""
        Return Convert.ToString(row("RoleCode"))
    End Function

    Private Sub chkShowPassword_CheckedChanged(sender As Object, e As EventArgs)
        ' The right-hand side is a comparison, not an assignment: masking is on exactly when the
        ' show-password box is unchecked.
        txtPassword.UseSystemPasswordChar = chkShowPassword.Checked = False
        txtConfirmPassword.UseSystemPasswordChar = chkShowPassword.Checked = False
    End Sub

    Private Sub FrmUsersManagement_KeyDown(sender As Object, e As KeyEventArgs)
        ' Ctrl+S goes through PerformClick, so the same try/catch in btnSave_Click applies to
        ' keyboard saves.
        If e.Control AndAlso e.KeyCode = Keys.S Then
            btnSave.PerformClick()
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If

        If e.KeyCode = Keys.Escape Then
            Close()
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub
#End Region

#Region " Designer Styles "

    ''' <summary>
    ''' Builds the read-only users grid with single full-row selection. AutoGenerateColumns is off,
    ''' so only these five columns show, even though LoadUsers also returns UserID, JobTitle and
    ''' RoleCode; those stay reachable through the bound row.
    ''' </summary>
    Private Function CreateUsersGrid() As DGV
        Dim grid As New DGV()
        StyleGrid(grid)

        grid.AutoGenerateColumns = False
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.ScrollBars = ScrollBars.Vertical
        ' Fill mode shares the width by FillWeight: 30 + 22 + 26 + 26 + 12 = 116, so the name
        ' column gets about 26% of the width and the active column about 10%.
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        Dim col1 As New DataGridViewTextBoxColumn()
        col1.Name = "FullName"
        col1.DataPropertyName = "FullName"
        col1.HeaderText = "الاسم"
        col1.FillWeight = 30

        Dim col2 As New DataGridViewTextBoxColumn()
        col2.Name = "UserName"
        col2.DataPropertyName = "UserName"
        col2.HeaderText = "المستخدم"
        col2.FillWeight = 22

        Dim col3 As New DataGridViewTextBoxColumn()
        col3.Name = "RoleName"
        col3.DataPropertyName = "RoleName"
        col3.HeaderText = "الدور"
        col3.FillWeight = 26

        Dim col4 As New DataGridViewTextBoxColumn()
        col4.Name = "MobileNumber"
        col4.DataPropertyName = "MobileNumber"
        col4.HeaderText = "رقم الجوال"
        col4.FillWeight = 26

        Dim col6 As New DataGridViewCheckBoxColumn()
        col6.Name = "IsActive"
        col6.DataPropertyName = "IsActive"
        col6.HeaderText = "مفعل"
        col6.FillWeight = 12

        grid.Columns.Add(col1)
        grid.Columns.Add(col2)
        grid.Columns.Add(col3)
        grid.Columns.Add(col4)
        grid.Columns.Add(col6)

        AddHandler grid.CellClick, AddressOf dgvUsers_CellClick

        Return grid
    End Function

    ''' <summary>
    ''' Applies the shared grid look: no adding, deleting or resizing of rows, no row headers, a
    ''' dark header row with white bold text, centred cells, pale blue selection and lighter
    ''' alternating rows.
    ''' </summary>
    Private Shared Sub StyleGrid(grid As DGV)
        grid.Dock = DockStyle.Fill
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.AllowUserToResizeRows = False
        grid.RowHeadersVisible = False
        grid.BackgroundColor = Color.White
        grid.BorderStyle = BorderStyle.None
        grid.GridColor = Color.FromArgb(225, 229, 236)
        grid.EnableHeadersVisualStyles = False

        grid.ColumnHeadersHeight = 38
        grid.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(20, 31, 56)
        grid.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        grid.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 8, FontStyle.Bold)
        grid.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        grid.RowTemplate.Height = 31
        grid.DefaultCellStyle.Font = New Font("Cairo", 7.8, FontStyle.Regular)
        grid.DefaultCellStyle.ForeColor = Color.FromArgb(45, 55, 75)
        grid.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(220, 234, 250)
        grid.DefaultCellStyle.SelectionForeColor = Color.FromArgb(20, 31, 56)
        grid.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(250, 251, 253)
    End Sub

    ''' <summary>
    ''' Returns a white rounded card panel with a grey border and a corner radius of 15. It is used
    ''' for both the details and the users panel.
    ''' </summary>
    Private Shared Function CreateCardPanel() As UsersManagementRoundedPanel
        Return New UsersManagementRoundedPanel() With {
        .Dock = DockStyle.Fill,
        .BackColor = Color.White,
        .BorderColor = Color.FromArgb(205, 210, 218),
        .CornerRadius = 15
    }
    End Function


    Private Shared Function CreateSectionTitle(text As String) As Label
        Return New Label() With {
        .Text = text,
        .Dock = DockStyle.Fill,
        .Font = New Font("Cairo", 10.5, FontStyle.Bold),
        .ForeColor = Color.FromArgb(20, 31, 56),
        .TextAlign = ContentAlignment.MiddleRight
    }
    End Function


    ''' <summary>
    ''' Standard editor text box with centred left-to-right text and a single-line border. Callers
    ''' change masking, maximum length or font where needed.
    ''' </summary>
    Private Function CreateTextBox() As TextBox
        Return New TextBox() With {
        .Font = New Font("Cairo", 8.3, FontStyle.Regular),
        .BorderStyle = BorderStyle.FixedSingle,
        .BackColor = Color.White,
        .ForeColor = Color.FromArgb(35, 45, 65),
        .RightToLeft = RightToLeft.No,
        .TextAlign = HorizontalAlignment.Center
    }
    End Function


    ''' <summary>
    ''' DropDownList style lets values only be picked from the bound list, never typed, so
    ''' SelectedValue always comes from the data source.
    ''' </summary>
    Private Shared Function CreateComboBox() As ComboBox
        Return New ComboBox() With {
        .DropDownStyle = ComboBoxStyle.DropDownList,
        .Font = New Font("Cairo", 8.2, FontStyle.Regular),
        .RightToLeft = RightToLeft.Yes,
        .FlatStyle = FlatStyle.Flat
    }
    End Function
    Private Shared Function CreateCheckBox(text As String) As CheckBox
        Return New CheckBox() With {
        .Text = text,
        .AutoSize = True,
        .Font = New Font("Cairo", 7.5, FontStyle.Regular),
        .ForeColor = Color.FromArgb(70, 80, 100),
        .TextAlign = ContentAlignment.MiddleRight,
        .CheckAlign = ContentAlignment.MiddleRight
    }
    End Function
    ''' <summary>
    ''' Builds a row of two equal-width labelled fields. With RightToLeft off, the first field goes
    ''' into column 1 (right) and the second into column 0 (left). The 7-pixel inner margins keep a
    ''' gap between them.
    ''' </summary>
    Private Function CreateTwoFieldsRow(firstLabelText As String,
                                    firstControl As Control,
                                    secondLabelText As String,
                                    secondControl As Control) As TableLayoutPanel

        Dim the_table As New TableLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(0),
        .BackColor = Color.Transparent,
        .RightToLeft = RightToLeft.No,
        .ColumnCount = 2,
        .RowCount = 1
    }

        the_table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        the_table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        the_table.RowStyles.Add(New RowStyle(SizeType.Percent, 100))


        Dim firstField As TableLayoutPanel = CreateLabeledField(firstLabelText, firstControl)
        firstField.Dock = DockStyle.Fill
        firstField.Margin = New Padding(7, 0, 0, 0)

        Dim secondField As TableLayoutPanel = CreateLabeledField(secondLabelText, secondControl)
        secondField.Dock = DockStyle.Fill
        secondField.Margin = New Padding(0, 0, 7, 0)

        the_table.Controls.Add(firstField, 1, 0)
        the_table.Controls.Add(secondField, 0, 0)

        Return the_table
    End Function

    ''' <summary>
    ''' Stacks a bold 17-pixel caption above the given control, which is docked to fill the
    ''' remaining height of the cell.
    ''' </summary>
    Private Shared Function CreateLabeledField(labelText As String, fieldControl As Control) As Control
        Dim the_table As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(5, 0, 5, 0),
            .ColumnCount = 1,
            .RowCount = 2
        }

        the_table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        the_table.RowStyles.Add(New RowStyle(SizeType.Absolute, 17))
        the_table.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim label As New Label() With {
            .Text = labelText,
            .Dock = DockStyle.Fill,
            .Font = New Font("Cairo", 7.3, FontStyle.Bold),
            .ForeColor = Color.FromArgb(65, 75, 95),
            .TextAlign = ContentAlignment.MiddleRight
        }

        fieldControl.Dock = DockStyle.Fill
        the_table.Controls.Add(label, 0, 0)
        the_table.Controls.Add(fieldControl, 0, 1)

        Return the_table
    End Function


    ''' <summary>
    ''' Flat, borderless coloured button with white bold text and a hand cursor.
    ''' UseVisualStyleBackColor is turned off so the given back colour is actually drawn.
    ''' </summary>
    Private Shared Function CreateActionButton(textValue As String, backColorValue As Color) As Button
        Dim actionButton As New Button() With {
        .Text = textValue,
        .Height = 40,
        .Font = New Font("Cairo", 8, FontStyle.Bold),
        .ForeColor = Color.White,
        .BackColor = backColorValue,
        .FlatStyle = FlatStyle.Flat
    }
        actionButton.FlatAppearance.BorderSize = 0
        actionButton.UseVisualStyleBackColor = False
        actionButton.Cursor = Cursors.Hand
        Return actionButton
    End Function

    ''' <summary>
    ''' Centres the control in its parent using integer division and never lets a coordinate go
    ''' below zero. In the 52-pixel column, a 42-pixel button gets Left = 5, and the 46-pixel hover
    ''' size gets Left = 3.
    ''' </summary>
    Private Shared Sub CenterBackButton(buttonControl As Control)
        If buttonControl Is Nothing OrElse buttonControl.Parent Is Nothing Then Return

        buttonControl.Left =
        Math.Max(0, (buttonControl.Parent.ClientSize.Width - buttonControl.Width) \ 2)

        buttonControl.Top =
        Math.Max(0, (buttonControl.Parent.ClientSize.Height - buttonControl.Height) \ 2)
    End Sub

    ''' <summary>
    ''' Clips the control to the ellipse inscribed in its bounds, so a square button shows as a
    ''' circle. Zero or negative sizes are skipped, because no ellipse can be built from them.
    ''' </summary>
    Private Shared Sub ApplyCircularRegion(control As Control)
        If control Is Nothing OrElse control.Width <= 0 OrElse control.Height <= 0 Then Return

        Using path As New Drawing2D.GraphicsPath()
            path.AddEllipse(0, 0, control.Width - 1, control.Height - 1)
            control.Region = New Region(path)
        End Using

    End Sub
#End Region

End Class
