' Builds a borderless right-to-left editor for one user's permissions and saves that user's
' per-permission overrides against the defaults of the user's role. On Load, the form checks the
' viewer's right to see user permissions. It then reads the target user and role, copies every
' active permission into an in-memory DataTable, builds tabbed check-box tiles from that table,
' and writes the effective state into both the rows and the boxes. The DataTable and the
' permissionCheckBoxes dictionary, keyed by PermissionID, are the shared state: ticking a box
' writes into its row, and bulk actions edit the rows and then refresh the boxes. Saving rereads
' the role grants inside a transaction, deletes the user's override rows, and inserts one row for
' each permission whose chosen value differs from the role value.
Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D

Public Class FrmUserPermissions

    ''' <summary>
    ''' Set once by the constructor. It selects the user row, the user's override rows, and the rows
    ''' that SavePermissions deletes and inserts.
    ''' </summary>
    Private ReadOnly targetUserID As Integer
    ''' <summary>
    ''' Stays 0 until LoadTargetUser reads the user's RoleID. Every role-grant query uses it, so
    ''' those queries must run after LoadTargetUser has succeeded.
    ''' </summary>
    Private targetRoleID As Integer = 0
    ''' <summary>
    ''' Stays Nothing until LoadPermissionsTable runs. It then holds one row per active permission,
    ''' in SortOrder then PermissionID order, with the columns Allowed, PermissionID, PermissionKey,
    ''' PermissionGroup and PermissionName. The bulk and refresh helpers return early while it is
    ''' Nothing.
    ''' </summary>
    Private permissionTable As DataTable = Nothing

    ''' <summary>
    ''' Maps each PermissionID to the check box built for it. BuildPermissionTabs refills it. Rows
    ''' whose ID has no entry here are skipped when values are copied between the table and the
    ''' boxes.
    ''' </summary>
    Private permissionCheckBoxes As New Dictionary(Of Integer, CheckBox)
    ''' <summary>
    ''' Tab header buttons keyed by tab title. ShowPermissionTab walks this map to highlight the
    ''' selected button.
    ''' </summary>
    Private permissionTabButtons As New Dictionary(Of String, Button)
    ''' <summary>
    ''' Tab page panels keyed by the same titles. ShowPermissionTab makes the page whose key matches
    ''' visible and hides the others.
    ''' </summary>
    Private permissionTabPages As New Dictionary(Of String, Panel)

    ''' <summary>
    ''' User, role and permission tables are read from the directory connection when
    ''' ModuleConnection reports the complex-main mode, and from the ordinary connection string
    ''' otherwise. Every query in this form goes through this choice.
    ''' </summary>
    Private Function GetUserAccountsConnectionString() As String
        If ModuleConnection.IsComplexMainForUserSchools Then
            Return ModuleConnection.ComplexDirectoryConnectionString
        End If

        Return ModuleConnection.ConnectionString
    End Function

    ''' <summary>
    ''' Builds the whole layout before the form is shown. Data loading waits for the Load event, so
    ''' the tab containers already exist when LoadPermissionsTable fills them.
    ''' </summary>
    Public Sub New(userID As Integer)
        targetUserID = userID
        InitializeForm()
        BuildScreen()
    End Sub

    Private Sub InitializeForm()
        Text = "صلاحيات المستخدم"
        StartPosition = FormStartPosition.CenterParent
        WindowState = FormWindowState.Normal
        FormBorderStyle = FormBorderStyle.None
        BackColor = Color.FromArgb(247, 249, 252)
        Font = New Font("Cairo", 8.0!, FontStyle.Regular)
        RightToLeft = RightToLeft.Yes
        RightToLeftLayout = True
        ' KeyPreview lets the form's KeyDown handler see Ctrl+S and Escape before the focused
        ' child control handles them.
        KeyPreview = True

        ' The Load handler does the permission check and the three-step data load. Nothing touches
        ' the database during construction.
        AddHandler Load, AddressOf FrmUserPermissions_Load
        AddHandler KeyDown, AddressOf FrmUserPermissions_KeyDown
    End Sub

    Private Sub BuildScreen()
        ' Clears any existing child controls, so the form holds nothing but the root layout added
        ' at the end of this method.
        Controls.Clear()
        ' BuildHeader must run first because it creates pnlHeader, which is placed in the root
        ' layout's first row further down.
        BuildHeader()

        Dim root As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .BackColor = BackColor,
            .ColumnCount = 1,
            .RowCount = 3
        }
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        ' The root has three rows: a fixed 78 px header, a content row that takes all remaining
        ' height, and a fixed 60 px footer.
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 78.0!))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 60.0!))

        Dim content As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(28, 14, 28, 8),
            .BackColor = BackColor
        }

        ' pnlCard must be assigned before BuildPermissionsCard runs, because that method adds its
        ' layout straight into pnlCard.
        pnlCard = New UserPermissionsRoundedPanel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .BorderColor = Color.FromArgb(205, 210, 218),
            .CornerRadius = 16
        }
        ' BuildPermissionsCard also creates btnSelectAll, btnClearAll and btnRoleDefaults. The
        ' footer code below docks those buttons, so this call has to come first or those fields
        ' would still be Nothing.
        BuildPermissionsCard()
        content.Controls.Add(pnlCard)

        ' The footer turns off right-to-left, so column 0 is physically on the left. That is where
        ' the back button sits, with the action strip on the right.
        Dim footer As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(28, 2, 28, 6),
            .Padding = New Padding(0),
            .BackColor = BackColor,
            .RightToLeft = RightToLeft.No,
            .ColumnCount = 3,
            .RowCount = 1
        }
        ' Footer widths: 54 px for the back button cell, a stretching spacer, and a fixed 650 px
        ' for the four action buttons.
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 54.0!))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 650.0!))
        footer.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))

        Dim backCell As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .BackColor = Color.Transparent
        }

        btnBack = New Button With {
            .Size = New Size(42, 42),
            .FlatStyle = FlatStyle.Flat,
            .UseVisualStyleBackColor = False,
            .TabStop = False,
            .BackColor = Color.Transparent,
            .Cursor = Cursors.Hand,
            .BackgroundImageLayout = ImageLayout.Zoom
        }
        btnBack.FlatAppearance.BorderSize = 0
        btnBack.FlatAppearance.MouseOverBackColor = Color.Transparent
        btnBack.FlatAppearance.MouseDownBackColor = Color.Transparent

        ' If the resource lookup finds no image, or the cast to Image throws, the button falls
        ' back to a text arrow glyph. Both paths leave a usable button.
        Try
            Dim backImage = My.Resources.ResourceManager.GetObject("BackButtonNavy")
            If backImage IsNot Nothing Then
                btnBack.BackgroundImage = CType(backImage, Image)
            Else
                btnBack.Text = "↩"
                btnBack.Font = New Font("Segoe UI", 13.0!, FontStyle.Bold)
                btnBack.ForeColor = Color.FromArgb(20, 78, 145)
            End If
        Catch
            btnBack.Text = "↩"
            btnBack.Font = New Font("Segoe UI", 13.0!, FontStyle.Bold)
            btnBack.ForeColor = Color.FromArgb(20, 78, 145)
        End Try

        ' Re-centres the button whenever its cell is resized by the footer layout.
        AddHandler backCell.Resize, Sub() CenterPermissionsBackButton(btnBack)
        ' Any size change rebuilds the circular clip, so the hover growth and shrink below stay
        ' round.
        AddHandler btnBack.Resize, Sub() ApplyCircularRegion(btnBack)
        ' On hover the button grows from 42 to 46 px and is re-centred. In the 54 px cell its left
        ' edge moves from (54-42)\2 = 6 to (54-46)\2 = 4, so it grows evenly on both sides.
        AddHandler btnBack.MouseEnter, Sub()
                                           btnBack.Size = New Size(46, 46)
                                           CenterPermissionsBackButton(btnBack)
                                           ApplyCircularRegion(btnBack)
                                       End Sub
        AddHandler btnBack.MouseLeave, Sub()
                                           btnBack.Size = New Size(42, 42)
                                           CenterPermissionsBackButton(btnBack)
                                           ApplyCircularRegion(btnBack)
                                       End Sub
        ' Closing the form discards any unsaved tick changes. Nothing is written unless Save ran.
        AddHandler btnBack.Click, Sub() Close()

        Dim backToolTip As New ToolTip()
        backToolTip.SetToolTip(btnBack, "الرجوع للشاشة السابقة")

        backCell.Controls.Add(btnBack)
        footer.Controls.Add(backCell, 0, 0)
        ' Initial centring happens after the button has been added to backCell, because
        ' CenterPermissionsBackButton returns early when the control has no parent.
        CenterPermissionsBackButton(btnBack)

        Dim actions As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .ColumnCount = 4,
            .RowCount = 1,
            .RightToLeft = RightToLeft.No
        }
        ' The four action columns split 29/21/21/29 percent. At the 650 px footer width that is
        ' about 188, 137, 137 and 188 px, so the two longer labels get the wider outer cells.
        actions.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 29.0!))
        actions.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 21.0!))
        actions.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 21.0!))
        actions.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 29.0!))
        actions.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))

        ' Save is created here rather than in the card. Its handler goes through btnSave_Click so
        ' that database errors are caught and shown.
        btnSave = CreateActionButton("حفظ الصلاحيات", Color.FromArgb(35, 166, 98))
        btnSave.Dock = DockStyle.Fill
        btnSave.Margin = New Padding(4, 7, 4, 7)
        btnSave.Font = New Font("Cairo", 7.4!, FontStyle.Bold)
        AddHandler btnSave.Click, AddressOf btnSave_Click

        btnSelectAll.Dock = DockStyle.Fill
        btnSelectAll.Margin = New Padding(4, 7, 4, 7)
        btnClearAll.Dock = DockStyle.Fill
        btnClearAll.Margin = New Padding(4, 7, 4, 7)
        btnRoleDefaults.Dock = DockStyle.Fill
        btnRoleDefaults.Margin = New Padding(4, 7, 4, 7)

        ' With right-to-left off, the left-to-right order is role defaults, clear all, select all,
        ' then save on the far right.
        actions.Controls.Add(btnRoleDefaults, 0, 0)
        actions.Controls.Add(btnClearAll, 1, 0)
        actions.Controls.Add(btnSelectAll, 2, 0)
        actions.Controls.Add(btnSave, 3, 0)
        footer.Controls.Add(actions, 2, 0)

        root.Controls.Add(pnlHeader, 0, 0)
        root.Controls.Add(content, 0, 1)
        root.Controls.Add(footer, 0, 2)
        Controls.Add(root)
    End Sub

    ''' <summary>
    ''' Builds the white title bar: a 6 px coloured strip docked to the right, and a two-row block
    ''' holding a 35 px title and a subtitle that fills the rest.
    ''' </summary>
    Private Sub BuildHeader()
        pnlHeader = New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(28, 10, 28, 0),
            .BackColor = Color.White
        }

        Dim accent As New Panel With {
            .Dock = DockStyle.Right,
            .Width = 6,
            .BackColor = Color.FromArgb(20, 78, 145)
        }

        Dim content As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(18, 5, 18, 4),
            .BackColor = Color.White,
            .ColumnCount = 1,
            .RowCount = 2
        }
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, 35.0!))
        content.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))

        Dim lblTitle As New Label With {
            .Text = "صلاحيات المستخدم",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Font = New Font("Cairo", 14.0!, FontStyle.Bold),
            .ForeColor = Color.FromArgb(20, 31, 56),
            .RightToLeft = RightToLeft.No,
            .TextAlign = ContentAlignment.MiddleRight
        }

        Dim lblSubTitle As New Label With {
            .Text = "حدد الشاشات والعمليات التي يسمح للمستخدم بالوصول إليها",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Font = New Font("Cairo", 8.0!, FontStyle.Regular),
            .ForeColor = Color.FromArgb(105, 115, 130),
            .RightToLeft = RightToLeft.No,
            .TextAlign = ContentAlignment.MiddleRight
        }

        content.Controls.Add(lblTitle, 0, 0)
        content.Controls.Add(lblSubTitle, 0, 1)

        pnlHeader.Controls.Add(content)
        pnlHeader.Controls.Add(accent)
        accent.BringToFront()
    End Sub

    ''' <summary>
    ''' Lays out the card in three rows: a 40 px line with the user and role names, the tab area
    ''' that takes the remaining height, and a 25 px hint.
    ''' </summary>
    Private Sub BuildPermissionsCard()
        Dim layout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(18, 12, 18, 12),
            .ColumnCount = 1,
            .RowCount = 3
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0!))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 25.0!))

        Dim infoLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 0, 6),
            .Padding = New Padding(6, 0, 6, 0),
            .ColumnCount = 2,
            .RowCount = 1,
            .RightToLeft = RightToLeft.No,
            .BackColor = Color.Transparent
        }
        ' Right-to-left is off here, so the role label takes the left 62 percent and the user's
        ' name the right 38 percent.
        infoLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 62.0!))
        infoLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 38.0!))
        infoLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))

        lblRoleName = New Label With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Font = New Font("Cairo", 8.0!, FontStyle.Bold),
            .ForeColor = Color.FromArgb(90, 105, 125),
            .RightToLeft = RightToLeft.No,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        lblUserName = New Label With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Font = New Font("Cairo", 10.0!, FontStyle.Bold),
            .ForeColor = Color.FromArgb(20, 31, 56),
            .RightToLeft = RightToLeft.No,
            .TextAlign = ContentAlignment.MiddleRight
        }
        infoLayout.Controls.Add(lblRoleName, 0, 0)
        infoLayout.Controls.Add(lblUserName, 1, 0)

        ' These three buttons are created here but placed in the footer by BuildScreen. They sit
        ' in this method because their click handlers work on the card's permission data.
        btnSelectAll = CreateActionButton("تحديد الكل", Color.FromArgb(35, 166, 98))
        btnClearAll = CreateActionButton("إلغاء الكل", Color.FromArgb(190, 55, 55))
        btnRoleDefaults = CreateActionButton("صلاحيات الدور الافتراضية", Color.FromArgb(20, 78, 145))
        btnSelectAll.Font = New Font("Cairo", 7.8!, FontStyle.Bold)
        btnClearAll.Font = New Font("Cairo", 7.8!, FontStyle.Bold)
        btnRoleDefaults.Font = New Font("Cairo", 7.6!, FontStyle.Bold)
        ' Select all and clear all change only the in-memory rows and boxes. The database is not
        ' touched until Save.
        AddHandler btnSelectAll.Click, Sub() SetAllPermissions(True)
        AddHandler btnClearAll.Click, Sub() SetAllPermissions(False)
        ' Replaces the current ticks with the role's defaults. It discards both stored overrides
        ' and unsaved edits on screen.
        AddHandler btnRoleDefaults.Click, Sub() LoadRoleDefaultPermissions()

        ' Creates an empty tab strip and page host. The tabs themselves are built later by
        ' BuildPermissionTabs, once the permission rows have been loaded.
        tabPermissions = CreatePermissionsTabsControl()

        Dim lblHint As New Label With {
            .Text = "حدد فقط ما يحتاجه المستخدم؛ يمكن منحه صلاحية واحدة فقط أو عدة صلاحيات.",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Font = New Font("Cairo", 7.0!, FontStyle.Regular),
            .ForeColor = Color.FromArgb(145, 95, 30),
            .RightToLeft = RightToLeft.No,
            .TextAlign = ContentAlignment.MiddleRight
        }

        layout.Controls.Add(infoLayout, 0, 0)
        layout.Controls.Add(tabPermissions, 0, 1)
        layout.Controls.Add(lblHint, 0, 2)
        pnlCard.Controls.Add(layout)
    End Sub

    ''' <summary>
    ''' A viewer without USERS_VIEW is warned and the form closes before any query runs.
    ''' </summary>
    Private Sub FrmUserPermissions_Load(sender As Object, e As EventArgs)
        If Not SecurityManager.HasPermission("USERS_VIEW") Then
            AppMsg.Warning("لا تملك صلاحية الوصول إلى صلاحيات المستخدمين.")
            Close()
            Return
        End If

        Try
            ' The order matters. LoadTargetUser sets targetRoleID for the role queries, and
            ' LoadPermissionsTable creates the rows and tiles that LoadEffectivePermissions then
            ' fills.
            LoadTargetUser()
            LoadPermissionsTable()
            LoadEffectivePermissions()
        Catch ex As Exception
            ' Any load failure, including the "user not found" exception from LoadTargetUser, is
            ' reported and the form closes, so it is never left half-filled.
            AppMsg.Error("تعذر تحميل صلاحيات المستخدم:" & vbCrLf & ex.Message)
            Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the target user's names and role. The inner join skips users with no matching role
    ''' row, and the RoleCode filter skips SYSTEM_ADMIN users. Either case, like an unknown ID, ends
    ''' in the ApplicationException thrown below.
    ''' </summary>
    Private Sub LoadTargetUser()
        Using connection As New SqlConnection(GetUserAccountsConnectionString())
            connection.Open()
            Dim query As String =
                "SELECT TOP 1 U.FullName, U.UserName, U.RoleID, R.RoleName, R.RoleCode " &
                "FROM dbo.SystemUsers U " &
                "INNER JOIN dbo.SystemRoles R ON R.RoleID = U.RoleID " &
                "WHERE U.UserID = @UserID AND R.RoleCode <> N'SYSTEM_ADMIN';"

            Using command As New SqlCommand(query, connection)
                ' The user ID is passed as a typed Int parameter, not concatenated into the SQL
                ' text.
                command.Parameters.Add("@UserID", SqlDbType.Int).Value = targetUserID
                Using reader = command.ExecuteReader()
                    If Not reader.Read() Then
                        Throw New ApplicationException("المستخدم غير موجود.")
                    End If

                    ' This is the one place targetRoleID is assigned. Every later role-grant
                    ' lookup depends on it.
                    targetRoleID = Convert.ToInt32(reader("RoleID"))
                    lblUserName.Text = "المستخدم: " & Convert.ToString(reader("FullName")) & "  (" & Convert.ToString(reader("UserName")) & ")"
                    lblRoleName.Text = "الدور الوظيفي: " & Convert.ToString(reader("RoleName"))
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds the in-memory permission list. Every row starts with Allowed set to False, and the
    ''' real values are written afterwards by LoadEffectivePermissions.
    ''' </summary>
    Private Sub LoadPermissionsTable()
        permissionTable = New DataTable()
        permissionTable.Columns.Add("Allowed", GetType(Boolean))
        permissionTable.Columns.Add("PermissionID", GetType(Integer))
        permissionTable.Columns.Add("PermissionKey", GetType(String))
        permissionTable.Columns.Add("PermissionGroup", GetType(String))
        permissionTable.Columns.Add("PermissionName", GetType(String))

        Using connection As New SqlConnection(GetUserAccountsConnectionString())
            connection.Open()
            Dim query As String =
                "SELECT PermissionID, PermissionKey, PermissionGroup, PermissionName " &
                "FROM dbo.SystemPermissions WHERE IsActive = 1 ORDER BY SortOrder, PermissionID;"
            Using command As New SqlCommand(query, connection)
                Using reader = command.ExecuteReader()
                    Do While reader.Read()
                        ' Convert.ToString turns a NULL group or key into an empty string. A NULL
                        ' PermissionID would make Convert.ToInt32 throw, and that error ends up in
                        ' the Load handler's error message.
                        permissionTable.Rows.Add(False, Convert.ToInt32(reader("PermissionID")), Convert.ToString(reader("PermissionKey")), Convert.ToString(reader("PermissionGroup")), Convert.ToString(reader("PermissionName")))
                    Loop
                End Using
            End Using
        End Using

        ' Tiles are built from rows that are still all False. The real values reach the boxes
        ' later through RefreshPermissionChecksFromTable.
        BuildPermissionTabs()
    End Sub

    ''' <summary>
    ''' Works out each permission's effective value. The role grant comes first, with ISNULL turning
    ''' a missing role row into false, and then the user's own rows replace it. For example, if the
    ''' role allows permission 7 and the user has a row (7, false), box 7 ends up unchecked. If the
    ''' role lacks 9 and the user has (9, true), box 9 ends up checked.
    ''' </summary>
    Private Sub LoadEffectivePermissions()
        Dim rolePermissions As New Dictionary(Of Integer, Boolean)()
        Using connection As New SqlConnection(GetUserAccountsConnectionString())
            connection.Open()

            Dim roleQuery As String =
                "SELECT P.PermissionID, ISNULL(RP.IsAllowed, 0) AS IsAllowed " &
                "FROM dbo.SystemPermissions P " &
                "LEFT JOIN dbo.SystemRolePermissions RP ON RP.PermissionID = P.PermissionID AND RP.RoleID = @RoleID " &
                "WHERE P.IsActive = 1;"

            Using command As New SqlCommand(roleQuery, connection)
                command.Parameters.Add("@RoleID", SqlDbType.Int).Value = targetRoleID
                Using reader = command.ExecuteReader()
                    Do While reader.Read()
                        ' Assigning through the dictionary indexer adds or replaces an entry, so a
                        ' later value for the same ID wins.
                        rolePermissions(Convert.ToInt32(reader("PermissionID"))) = Convert.ToBoolean(reader("IsAllowed"))
                    Loop
                End Using
            End Using

            Dim userQuery As String =
                "SELECT PermissionID, IsAllowed FROM dbo.SystemUserPermissions WHERE UserID = @UserID;"

            Using command As New SqlCommand(userQuery, connection)
                command.Parameters.Add("@UserID", SqlDbType.Int).Value = targetUserID
                Using reader = command.ExecuteReader()
                    Do While reader.Read()
                        ' Runs after the role query on purpose, so a user override replaces the
                        ' role value for the same PermissionID. User rows for inactive permissions
                        ' also enter the dictionary, but no table row matches them.
                        rolePermissions(Convert.ToInt32(reader("PermissionID"))) = Convert.ToBoolean(reader("IsAllowed"))
                    Loop
                End Using
            End Using
        End Using

        For Each row As DataRow In permissionTable.Rows
            Dim permissionID As Integer = Convert.ToInt32(row("PermissionID"))
            Dim allowed As Boolean = False
            ' When the ID is missing from the dictionary, TryGetValue leaves allowed as False, so
            ' such a permission shows unchecked.
            rolePermissions.TryGetValue(permissionID, allowed)
            row("Allowed") = allowed
        Next

        ' Resets the rows' change tracking. Saving compares against role values, not row state, so
        ' this does not affect what gets stored.
        permissionTable.AcceptChanges()
        ' Pushes the row values into the boxes. Each box whose value changes fires CheckedChanged,
        ' which writes the same value back into its row and restyles its tile.
        RefreshPermissionChecksFromTable()
    End Sub

    ''' <summary>
    ''' Same role query as in LoadEffectivePermissions, but user overrides are left out, so the
    ''' screen shows exactly what the role grants. If the user saves right after this, every chosen
    ''' value equals its role value, so the delete runs and no override rows are inserted.
    ''' </summary>
    Private Sub LoadRoleDefaultPermissions()
        Dim rolePermissions As New Dictionary(Of Integer, Boolean)()
        Using connection As New SqlConnection(GetUserAccountsConnectionString())
            connection.Open()

            Dim query As String =
                "SELECT P.PermissionID, ISNULL(RP.IsAllowed, 0) AS IsAllowed " &
                "FROM dbo.SystemPermissions P " &
                "LEFT JOIN dbo.SystemRolePermissions RP ON RP.PermissionID = P.PermissionID AND RP.RoleID = @RoleID " &
                "WHERE P.IsActive = 1;"

            Using command As New SqlCommand(query, connection)
                command.Parameters.Add("@RoleID", SqlDbType.Int).Value = targetRoleID
                Using reader = command.ExecuteReader()
                    Do While reader.Read()
                        rolePermissions(Convert.ToInt32(reader("PermissionID"))) = Convert.ToBoolean(reader("IsAllowed"))
                    Loop
                End Using
            End Using
        End Using

        For Each row As DataRow In permissionTable.Rows
            Dim permissionID As Integer = Convert.ToInt32(row("PermissionID"))
            Dim allowed As Boolean = False
            rolePermissions.TryGetValue(permissionID, allowed)
            row("Allowed") = allowed
        Next

        permissionTable.AcceptChanges()
        RefreshPermissionChecksFromTable()
    End Sub

    ''' <summary>
    ''' A viewer without USERS_MANAGE gets a warning and the method returns without touching the
    ''' database or showing the success message.
    ''' </summary>
    Private Sub SavePermissions()
        If Not SecurityManager.HasPermission("USERS_MANAGE") Then
            AppMsg.Warning("لا تملك صلاحية تعديل صلاحيات المستخدمين.")
            Return
        End If

        ' Copies the current box states into the rows, so the comparison below uses exactly what
        ' is on screen.
        UpdatePermissionTableFromCheckBoxes()
        Dim rolePermissions As New Dictionary(Of Integer, Boolean)()
        Using connection As New SqlConnection(GetUserAccountsConnectionString())
            connection.Open()
            ' The read, the delete and the inserts share one transaction, so the user's override
            ' rows are either fully replaced or left as they were.
            Using transaction As SqlTransaction = connection.BeginTransaction()
                Try
                    ' The role grants are read again inside the transaction instead of reusing
                    ' earlier values, so the stored differences are measured against the role as
                    ' it is at save time.
                    Using command As New SqlCommand("SELECT P.PermissionID, ISNULL(RP.IsAllowed, 0) AS IsAllowed FROM dbo.SystemPermissions P LEFT JOIN dbo.SystemRolePermissions RP ON RP.PermissionID = P.PermissionID AND RP.RoleID = @RoleID WHERE P.IsActive = 1;", connection, transaction)
                        command.Parameters.Add("@RoleID", SqlDbType.Int).Value = targetRoleID
                        Using roleReader = command.ExecuteReader()
                            While roleReader.Read()
                                rolePermissions(Convert.ToInt32(roleReader("PermissionID"))) = Convert.ToBoolean(roleReader("IsAllowed"))
                            End While
                        End Using
                    End Using

                    ' Removes every override row for this user. The delete has no IsActive filter,
                    ' so rows for inactive permissions are removed as well.
                    Using deleteCommand As New SqlCommand("DELETE FROM dbo.SystemUserPermissions WHERE UserID = @UserID;", connection, transaction)
                        deleteCommand.Parameters.Add("@UserID", SqlDbType.Int).Value = targetUserID
                        deleteCommand.ExecuteNonQuery()
                    End Using

                    For Each row As DataRow In permissionTable.Rows
                        Dim permissionID As Integer = Convert.ToInt32(row("PermissionID"))
                        Dim newValue As Boolean = Convert.ToBoolean(row("Allowed"))
                        Dim roleValue As Boolean = False
                        rolePermissions.TryGetValue(permissionID, roleValue)

                        ' A row is stored only where the chosen value differs from the role value.
                        ' For example, if the role allows 4 and 5 and the user ends up with 4 and
                        ' 6 ticked, the inserts are (5, false) and (6, true).
                        If newValue <> roleValue Then
                            Using insertCommand As New SqlCommand("INSERT INTO dbo.SystemUserPermissions (UserID, PermissionID, IsAllowed) VALUES (@UserID, @PermissionID, @IsAllowed);", connection, transaction)
                                insertCommand.Parameters.Add("@UserID", SqlDbType.Int).Value = targetUserID
                                insertCommand.Parameters.Add("@PermissionID", SqlDbType.Int).Value = permissionID
                                insertCommand.Parameters.Add("@IsAllowed", SqlDbType.Bit).Value = newValue
                                insertCommand.ExecuteNonQuery()
                            End Using
                        End If
                    Next

                    transaction.Commit()
                Catch
                    Try
                        transaction.Rollback()
                    Catch
                    End Try
                    Throw
                End Try
            End Using
        End Using

        ' Reached only after Commit has returned, so the success message never follows a
        ' rolled-back save.
        AppMsg.Success("تم حفظ صلاحيات المستخدم بنجاح.")
    End Sub

    ''' <summary>
    ''' Sets every row to the same value and mirrors it into the boxes. It returns early when the
    ''' table has not been loaded yet, and nothing is written to the database.
    ''' </summary>
    Private Sub SetAllPermissions(allowed As Boolean)
        If permissionTable Is Nothing Then
            Return
        End If

        For Each row As DataRow In permissionTable.Rows
            row("Allowed") = allowed
        Next

        permissionTable.AcceptChanges()
        RefreshPermissionChecksFromTable()
    End Sub

    ''' <summary>
    ''' Catches any exception from SavePermissions, including a rethrown transaction error, and
    ''' shows it instead of letting it reach the form's message loop.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        Try
            SavePermissions()
        Catch ex As Exception
            AppMsg.Error("تعذر حفظ الصلاحيات:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Ctrl+S goes through PerformClick, so the keyboard shortcut takes the same permission check
    ''' and error handling as clicking Save. SuppressKeyPress stops the key from reaching the
    ''' focused control.
    ''' </summary>
    Private Sub FrmUserPermissions_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Control AndAlso e.KeyCode = Keys.S Then
            btnSave.PerformClick()
            e.Handled = True
            e.SuppressKeyPress = True
        ElseIf e.KeyCode = Keys.Escape Then
            Close()
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Builds a 36 px header row with four equal 25 percent button columns and a page host below
    ''' it. Both are kept in fields, which BuildPermissionTabs needs before it does any work.
    ''' </summary>
    Private Function CreatePermissionsTabsControl() As Panel
        Dim container As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .BackColor = Color.FromArgb(247, 249, 252)
        }

        Dim layout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .ColumnCount = 1,
            .RowCount = 2
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0!))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))

        permissionsTabsHeader = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .ColumnCount = 4,
            .RowCount = 1,
            .BackColor = Color.FromArgb(226, 232, 240),
            .RightToLeft = RightToLeft.No
        }
        For columnIndex As Integer = 1 To 4
            permissionsTabsHeader.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0!))
        Next
        permissionsTabsHeader.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))

        permissionsPagesHost = New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0, 8, 0, 0),
            .BackColor = Color.FromArgb(247, 249, 252)
        }

        layout.Controls.Add(permissionsTabsHeader, 0, 0)
        layout.Controls.Add(permissionsPagesHost, 0, 1)
        container.Controls.Add(layout)
        Return container
    End Function

    Private Sub DrawPermissionTab(sender As Object, e As DrawItemEventArgs)
    End Sub

    ''' <summary>
    ''' Rebuilds the tabs from the loaded rows. It returns without doing anything if the tab
    ''' containers or the table do not exist yet. For each fixed tab title it creates a button and a
    ''' page, collects the groups that map to that tab, reorders them where required, builds one
    ''' section per group, and splits the sections between two columns.
    ''' </summary>
    Private Sub BuildPermissionTabs()
        If tabPermissions Is Nothing OrElse permissionTable Is Nothing OrElse permissionsTabsHeader Is Nothing OrElse permissionsPagesHost Is Nothing Then
            Return
        End If

        ' Layout is suspended while dozens of controls are added and resumed once at the end, so
        ' the tab area is laid out a single time.
        tabPermissions.SuspendLayout()
        permissionsTabsHeader.Controls.Clear()
        permissionsPagesHost.Controls.Clear()
        ' The dictionaries are cleared together with the controls, so a rebuild leaves no entries
        ' pointing at discarded boxes, buttons or pages.
        permissionCheckBoxes.Clear()
        permissionTabButtons.Clear()
        permissionTabPages.Clear()

        ' The tab strip runs left to right, so index 0 is the leftmost tab and "الرئيسية" at index
        ' 3 is the rightmost.
        Dim tabTitles = New String() {"التقارير والخدمات", "التواصل والمتابعة", "إدارة البيانات", "الرئيسية"}
        For tabIndex As Integer = 0 To tabTitles.Length - 1
            Dim tabTitle As String = tabTitles(tabIndex)
            Dim button = CreatePermissionTabButton(tabTitle)
            permissionTabButtons(tabTitle) = button
            permissionsTabsHeader.Controls.Add(button, tabIndex, 0)

            Dim page = CreatePermissionTabPage(tabTitle)
            permissionTabPages(tabTitle) = page
            permissionsPagesHost.Controls.Add(page)

            ' tabTitle is declared inside the loop body, so each lambda captures its own title
            ' rather than the last one.
            AddHandler button.Click, Sub() ShowPermissionTab(tabTitle)

            ' These lookups use the Name values assigned in CreatePermissionTabPage. If a name
            ' changes there, the lookup returns Nothing and the next line throws.
            Dim scrollHost = CType(page.Controls("pnlPermissionScrollHost"), Panel)
            Dim columnLayout = CType(scrollHost.Controls("tblPermissionColumns"), TableLayoutPanel)
            Dim rightColumnFlow = CType(columnLayout.Controls("flpPermissionRight"), FlowLayoutPanel)
            Dim leftColumnFlow = CType(columnLayout.Controls("flpPermissionLeft"), FlowLayoutPanel)
            Dim groupTitles As New List(Of String)()
            For Each permissionRow As DataRow In permissionTable.Rows
                ' Groups are collected in the order they first appear in the table, which follows
                ' SortOrder, and each group is kept once.
                Dim groupTitle As String = Convert.ToString(permissionRow("PermissionGroup")).Trim()
                Dim permissionKey As String = Convert.ToString(permissionRow("PermissionKey")).Trim()
                If GetPermissionTabTitle(groupTitle, permissionKey) = tabTitle AndAlso Not groupTitles.Contains(groupTitle) Then
                    groupTitles.Add(groupTitle)
                End If
            Next

            ' On the home tab, the listed settings, backup and dashboard groups come first in this
            ' fixed order, followed by any other home groups in their original order.
            If tabTitle = "الرئيسية" Then
                Dim homePriorityGroups = New String() {"الإعدادات", "إعدادات النظام", "إعداد المنصة", "إعدادات المنصة", "النسخ الاحتياطي", "لوحة التحكم"}
                Dim orderedHomeGroups As New List(Of String)()
                For Each priorityGroup As String In homePriorityGroups
                    If groupTitles.Contains(priorityGroup) AndAlso Not orderedHomeGroups.Contains(priorityGroup) Then
                        orderedHomeGroups.Add(priorityGroup)
                    End If
                Next
                For Each groupTitle As String In groupTitles
                    If Not orderedHomeGroups.Contains(groupTitle) Then
                        orderedHomeGroups.Add(groupTitle)
                    End If
                Next
                groupTitles = orderedHomeGroups
            End If

            Dim rightSectionHeight As Integer = 0
            Dim leftSectionHeight As Integer = 0
            ' On the communication tab, the five listed groups come first in this order, followed
            ' by the rest. Listed groups that are absent are skipped.
            If tabTitle = "التواصل والمتابعة" Then
                Dim attachedgroupTitles = New String() {"الحضور والانصراف", "نظام البصمة", "الرسائل", "أذونات الطلاب", "أوقات الحصص"}
                Dim orderedGroups As New List(Of String)()
                For Each attachedGroup As String In attachedgroupTitles
                    If groupTitles.Contains(attachedGroup) AndAlso Not orderedGroups.Contains(attachedGroup) Then
                        orderedGroups.Add(attachedGroup)
                    End If
                Next
                For Each groupTitle As String In groupTitles
                    If Not orderedGroups.Contains(groupTitle) Then
                        orderedGroups.Add(groupTitle)
                    End If
                Next
                groupTitles = orderedGroups
            End If

            For Each groupTitle As String In groupTitles
                Dim groupRows As New List(Of DataRow)()
                For Each permissionRow As DataRow In permissionTable.Rows
                    ' The tab is worked out again for each row because a REPORT key can send some
                    ' rows of a group to another tab. For example, attendance-group rows with
                    ' REPORT in the key land on the reports tab, while the group's other rows stay
                    ' on the communication tab.
                    If String.Equals(Convert.ToString(permissionRow("PermissionGroup")).Trim(), groupTitle, StringComparison.Ordinal) AndAlso GetPermissionTabTitle(groupTitle, Convert.ToString(permissionRow("PermissionKey"))) = tabTitle Then
                        groupRows.Add(permissionRow)
                    End If
                Next

                Dim section = CreatePermissionSection(groupTitle, groupRows)
                ' On the communication tab, column placement is fixed: the attendance and
                ' fingerprint groups go in the right column and every other group goes in the left
                ' one.
                If tabTitle = "التواصل والمتابعة" Then
                    If groupTitle = "الحضور والانصراف" OrElse groupTitle = "نظام البصمة" Then
                        rightColumnFlow.Controls.Add(section)
                        rightSectionHeight += section.Height + section.Margin.Vertical
                    Else
                        leftColumnFlow.Controls.Add(section)
                        leftSectionHeight += section.Height + section.Margin.Vertical
                    End If
                ElseIf rightSectionHeight <= leftSectionHeight Then
                    rightColumnFlow.Controls.Add(section)
                    rightSectionHeight += section.Height + section.Margin.Vertical
                Else
                    leftColumnFlow.Controls.Add(section)
                    leftSectionHeight += section.Height + section.Margin.Vertical
                End If
            Next

            ' Column sizes are recomputed whenever the scroll host changes size. The direct call
            ' below sizes them once straight after building.
            AddHandler scrollHost.Resize, Sub() ResizePermissionColumns(page)
            ResizePermissionColumns(page)

            If tabTitle = "التواصل والمتابعة" Then
                ' The communication page does not scroll. ResizePermissionColumns caps its height
                ' to the visible area instead.
                scrollHost.AutoScroll = False
            End If
        Next

        ' The home tab is selected first. Its page is the one left visible when layout resumes.
        ShowPermissionTab("الرئيسية")
        tabPermissions.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Creates a hidden page whose Name ends with the tab title. ResizePermissionColumns relies on
    ''' that suffix to recognise the communication page, and the inner controls' names are used by
    ''' the lookups in BuildPermissionTabs and ResizePermissionColumns.
    ''' </summary>
    Private Function CreatePermissionTabPage(tabTitle As String) As Panel
        Dim page As New Panel With {
            .Name = "pagePermission_" & tabTitle,
            .Dock = DockStyle.Fill,
            .Visible = False,
            .BackColor = Color.FromArgb(247, 249, 252),
            .Padding = New Padding(0)
        }

        Dim scrollHost As New Panel With {
            .Name = "pnlPermissionScrollHost",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(6, 5, 6, 5),
            .AutoScroll = True,
            .BackColor = page.BackColor
        }

        ' The column layout is docked to the top rather than filled, so ResizePermissionColumns
        ' sets its height explicitly. The auto-scrolling host can then scroll when the layout is
        ' taller than the visible area.
        Dim columnLayout As New TableLayoutPanel With {
            .Name = "tblPermissionColumns",
            .Dock = DockStyle.Top,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .ColumnCount = 2,
            .RowCount = 1,
            .RightToLeft = RightToLeft.No,
            .BackColor = page.BackColor
        }
        columnLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
        columnLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
        columnLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))

        Dim leftColumnFlow As New FlowLayoutPanel With {
            .Name = "flpPermissionLeft",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 5, 0),
            .Padding = New Padding(0),
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoScroll = False,
            .BackColor = page.BackColor,
            .RightToLeft = RightToLeft.No
        }

        Dim rightColumnFlow As New FlowLayoutPanel With {
            .Name = "flpPermissionRight",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(5, 0, 0, 0),
            .Padding = New Padding(0),
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoScroll = False,
            .BackColor = page.BackColor,
            .RightToLeft = RightToLeft.No
        }

        Dim layout As TableLayoutPanel = columnLayout
        ' Right-to-left is off here, so column 0 holds the left flow and column 1 the right flow.
        ' That matches the "right" and "left" names used for placement.
        layout.Controls.Add(leftColumnFlow, 0, 0)
        layout.Controls.Add(rightColumnFlow, 1, 0)
        scrollHost.Controls.Add(layout)
        page.Controls.Add(scrollHost)

        Return page
    End Function

    Private Function CreatePermissionTabButton(tabTitle As String) As Button
        Dim tabButton As New Button With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(1),
            .Text = tabTitle,
            .Font = New Font("Cairo", 7.4!, FontStyle.Bold),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(235, 240, 247),
            .ForeColor = Color.FromArgb(35, 45, 65),
            .RightToLeft = RightToLeft.No,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Cursor = Cursors.Hand,
            .UseVisualStyleBackColor = False
        }
        tabButton.FlatAppearance.BorderSize = 0
        Return tabButton
    End Function

    ''' <summary>
    ''' Shows the page whose key exactly matches the title and styles its button as selected. A
    ''' title with no matching key hides every page and leaves every button unselected.
    ''' </summary>
    Private Sub ShowPermissionTab(tabTitle As String)
        For Each page In permissionTabPages
            page.Value.Visible = String.Equals(page.Key, tabTitle, StringComparison.Ordinal)
            If page.Value.Visible Then
                page.Value.BringToFront()
            End If
        Next

        For Each button In permissionTabButtons
            Dim isSelected As Boolean = String.Equals(button.Key, tabTitle, StringComparison.Ordinal)
            button.Value.BackColor = If(isSelected, Color.FromArgb(20, 78, 145), Color.FromArgb(235, 240, 247))
            button.Value.ForeColor = If(isSelected, Color.White, Color.FromArgb(35, 45, 65))
            button.Value.FlatAppearance.BorderSize = If(isSelected, 2, 0)
            button.Value.FlatAppearance.BorderColor = Color.FromArgb(0, 150, 136)
        Next
    End Sub

    ''' <summary>
    ''' Decides which of the four tabs a permission belongs on. A key containing REPORT, in any
    ''' letter case, goes to the reports tab whatever its group. Otherwise the trimmed group name is
    ''' matched. Null inputs become empty strings, so a permission with no group and no key falls
    ''' through to the default.
    ''' </summary>
    Private Function GetPermissionTabTitle(permissionGroup As String, permissionKey As String) As String
        permissionGroup = If(permissionGroup, "").Trim()
        permissionKey = If(permissionKey, "").Trim()

        ' تقارير الحضور تعتمد على مفاتيح الصلاحيات، لأن قسم التقارير لا يحتوي
        ' دائماً على سجلات مباشرة ضمن SystemPermissions، وفصلها بمفتاحها يضمن
        ' ظهورها في الوحدة الصحيحة بغض النظر عن اسم المجموعة المستخدم في قاعدة البيانات.
        If permissionKey.IndexOf("REPORT", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "التقارير والخدمات"
        End If

        Select Case permissionGroup
            Case "لوحة التحكم", "الإعدادات", "إعدادات النظام", "إعداد المنصة", "إعدادات المنصة", "النسخ الاحتياطي"
                Return "الرئيسية"
            Case "الطلاب", "المعلمون", "المجموعات", "بيانات المدرسة", "استيراد البيانات"
                Return "إدارة البيانات"
            Case "الرسائل", "الحضور والانصراف", "نظام البصمة", "أذونات الطلاب", "أوقات الحصص"
                Return "التواصل والمتابعة"
            ' This named case and Case Else return the same tab, so any group not listed above
            ' also lands on the reports tab.
            Case "التقارير", "المستخدمون", "الرفع إلى نور"
                Return "التقارير والخدمات"
            Case Else
                Return "التقارير والخدمات"
        End Select
    End Function

    ''' <summary>
    ''' Builds the card for one group. Most groups use 2 tile columns and three groups use 3, with
    ''' at least one row. Height = header + 7 + rows × row height. For example, a 7-permission
    ''' three-column group gives 3 rows and 20 + 7 + 3×38 = 141 px, while a 5-permission two-column
    ''' group gives 3 rows and 23 + 7 + 3×48 = 174 px.
    ''' </summary>
    Private Function CreatePermissionSection(groupTitle As String, permissionRows As List(Of DataRow)) As Panel
        Dim columnCount As Integer = 2
        If groupTitle = "الرسائل" OrElse groupTitle = "أذونات الطلاب" OrElse groupTitle = "أوقات الحصص" Then
            columnCount = 3
        End If

        ' The division is done in Double so Ceiling rounds up: 5 permissions in 2 columns gives 3
        ' rows, not 2. Max keeps a row for an empty group.
        Dim rowCount As Integer = Math.Max(1, CInt(Math.Ceiling(permissionRows.Count / CDbl(columnCount))))
        Dim isAttachedSmallSection As Boolean = groupTitle = "الحضور والانصراف" OrElse groupTitle = "نظام البصمة" OrElse groupTitle = "الرسائل" OrElse groupTitle = "أذونات الطلاب" OrElse groupTitle = "أوقات الحصص"
        Dim sectionHeaderHeight As Integer = If(isAttachedSmallSection, 20, 23)
        Dim sectionRowHeight As Integer = If(isAttachedSmallSection, 38, 48)

        Dim shell As New UserPermissionsRoundedPanel With {
            .Height = sectionHeaderHeight + 7 + (rowCount * sectionRowHeight),
            .Margin = New Padding(4, 0, 4, If(isAttachedSmallSection, 4, 8)),
            .BackColor = Color.White,
            .BorderColor = Color.FromArgb(218, 223, 231),
            .CornerRadius = If(isAttachedSmallSection, 8, 10)
        }

        Dim sectionLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(5, 2, 5, 3),
            .ColumnCount = 1,
            .RowCount = 2
        }
        sectionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        sectionLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, CSng(sectionHeaderHeight)))
        sectionLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))

        Dim titlePanel As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 0, 1),
            .BackColor = Color.Transparent
        }
        Dim titleAccent As New Panel With {
            .Dock = DockStyle.Right,
            .Width = 4,
            .BackColor = Color.FromArgb(0, 150, 136)
        }

        Dim displaySectionTitle As String = groupTitle
        ' The three settings group names are all shown under one title, "إعدادات المنصة".
        If groupTitle = "الإعدادات" OrElse groupTitle = "إعدادات النظام" OrElse groupTitle = "إعداد المنصة" Then
            displaySectionTitle = "إعدادات المنصة"
        ElseIf groupTitle = "الحضور والانصراف" Then
            Dim hasSchoolAttendanceReports As Boolean = False
            For Each permissionRow As DataRow In permissionRows
                If Convert.ToString(permissionRow("PermissionKey")).IndexOf("REPORT", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    hasSchoolAttendanceReports = True
                    Exit For
                End If
            Next
            If hasSchoolAttendanceReports Then
                displaySectionTitle = "تقارير الحضور"
            End If
        End If

        Dim lblTitle As New Label With {
            .Dock = DockStyle.Fill,
            .Text = displaySectionTitle,
            .Font = New Font("Cairo", If(isAttachedSmallSection, 7.7!, 8.2!), FontStyle.Bold),
            .ForeColor = Color.FromArgb(20, 31, 56),
            .TextAlign = ContentAlignment.MiddleRight,
            .RightToLeft = RightToLeft.No,
            .Padding = New Padding(0, 0, 8, 0)
        }
        titlePanel.Controls.Add(lblTitle)
        titlePanel.Controls.Add(titleAccent)
        titleAccent.BringToFront()

        Dim itemsLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .ColumnCount = columnCount,
            .RowCount = rowCount,
            .RightToLeft = RightToLeft.No
        }
        For columnIndex As Integer = 1 To columnCount
            ' Columns and rows share space equally in percent, so the tiles stretch to fill the
            ' card whose height was calculated above.
            itemsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0! / columnCount))
        Next
        For rowIndex As Integer = 1 To rowCount
            itemsLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0! / rowCount))
        Next

        For permissionIndex As Integer = 0 To permissionRows.Count - 1
            Dim permissionRow = permissionRows(permissionIndex)
            Dim chkPermission = CreatePermissionTile(permissionRow)
            If isAttachedSmallSection Then
                chkPermission.Margin = New Padding(2, 2, 2, 2)
            End If

            ' Tiles fill each row from right to left. With 3 columns, index 0 goes to column 2,
            ' index 1 to column 1, and index 4 to row 1, column 3-1-1 = 1.
            Dim rowIndex As Integer = permissionIndex \ columnCount
            Dim columnIndex As Integer = columnCount - 1 - (permissionIndex Mod columnCount)
            itemsLayout.Controls.Add(chkPermission, columnIndex, rowIndex)
        Next

        sectionLayout.Controls.Add(titlePanel, 0, 0)
        sectionLayout.Controls.Add(itemsLayout, 0, 1)
        shell.Controls.Add(sectionLayout)

        Return shell
    End Function

    ''' <summary>
    ''' Creates one rounded tile holding a check box for a permission row. The box starts from the
    ''' row's Allowed value, stores the PermissionID in Tag, and is registered in
    ''' permissionCheckBoxes.
    ''' </summary>
    Private Function CreatePermissionTile(permissionRow As DataRow) As Panel
        Dim permissionID As Integer = Convert.ToInt32(permissionRow("PermissionID"))
        Dim permissionName As String = Convert.ToString(permissionRow("PermissionName"))

        Dim tile As New UserPermissionsRoundedPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(3, 3, 3, 3),
            .Padding = New Padding(6, 3, 6, 3),
            .BackColor = Color.White,
            .BorderColor = Color.FromArgb(205, 210, 218),
            .CornerRadius = 8
        }

        Dim chkPermission As New CheckBox With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Text = permissionName,
            .Font = New Font("Cairo", 7.1!, FontStyle.Regular),
            .ForeColor = Color.FromArgb(45, 55, 75),
            .RightToLeft = RightToLeft.Yes,
            .CheckAlign = ContentAlignment.MiddleRight,
            .TextAlign = ContentAlignment.MiddleRight,
            .AutoEllipsis = True,
            .Cursor = Cursors.Hand,
            .Tag = permissionID,
            .Checked = Convert.ToBoolean(permissionRow("Allowed"))
        }

        ' The handler closes over this row and this tile, so ticking a box updates its own row
        ' straight away and restyles its own tile.
        AddHandler chkPermission.CheckedChanged, Sub()
                                                    permissionRow("Allowed") = chkPermission.Checked
                                                    ApplyPermissionTileState(tile, chkPermission)
                                                End Sub

        tile.Controls.Add(chkPermission)
        ' The dictionary is keyed by PermissionID. If two rows shared an ID, the later box would
        ' replace the earlier one here.
        permissionCheckBoxes(permissionID) = chkPermission
        ' Styles the tile once at creation, because setting Checked in the initialiser ran before
        ' this handler was attached.
        ApplyPermissionTileState(tile, chkPermission)
        Return tile
    End Function

    ''' <summary>
    ''' Highlights a ticked tile with a tinted background, a coloured border and bold text, and
    ''' restores the neutral look when unticked. Invalidate repaints the tile so the new border
    ''' colour shows.
    ''' </summary>
    Private Sub ApplyPermissionTileState(tile As UserPermissionsRoundedPanel, chkPermission As CheckBox)
        If tile Is Nothing OrElse chkPermission Is Nothing Then
            Return
        End If

        If chkPermission.Checked Then
            tile.BackColor = Color.FromArgb(235, 247, 244)
            tile.BorderColor = Color.FromArgb(0, 150, 136)
            chkPermission.ForeColor = Color.FromArgb(20, 78, 100)
            chkPermission.Font = New Font("Cairo", 7.4!, FontStyle.Bold)
        Else
            tile.BackColor = Color.White
            tile.BorderColor = Color.FromArgb(205, 210, 218)
            chkPermission.ForeColor = Color.FromArgb(45, 55, 75)
            chkPermission.Font = New Font("Cairo", 7.4!, FontStyle.Regular)
        End If

        tile.Invalidate()
    End Sub

    ''' <summary>
    ''' Copies each row's Allowed value into its box. A box is only restyled through CheckedChanged,
    ''' which fires when the value actually changes, and rows without a box are skipped.
    ''' </summary>
    Private Sub RefreshPermissionChecksFromTable()
        If permissionTable Is Nothing Then
            Return
        End If

        For Each row As DataRow In permissionTable.Rows
            Dim permissionID As Integer = Convert.ToInt32(row("PermissionID"))
            If permissionCheckBoxes.ContainsKey(permissionID) Then
                permissionCheckBoxes(permissionID).Checked = Convert.ToBoolean(row("Allowed"))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies each box's Checked state into its row, then resets the rows' change tracking. Rows
    ''' without a box keep their current value.
    ''' </summary>
    Private Sub UpdatePermissionTableFromCheckBoxes()
        If permissionTable Is Nothing Then
            Return
        End If

        For Each row As DataRow In permissionTable.Rows
            Dim permissionID As Integer = Convert.ToInt32(row("PermissionID"))
            If permissionCheckBoxes.ContainsKey(permissionID) Then
                row("Allowed") = permissionCheckBoxes(permissionID).Checked
            End If
        Next

        permissionTable.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Sizes one page's two columns from the scroll host. For example, a client width of 900,
    ''' horizontal padding of 12 and a 17 px scroll bar give 900 - 12 - 17 - 4 = 867. That yields a
    ''' column width of (867 - 5 - 5)\2 = 428 and a section width of 418.
    ''' </summary>
    Private Sub ResizePermissionColumns(pagePanel As Panel)
        If pagePanel Is Nothing Then
            Return
        End If

        ' Find the scroll host panel
        Dim scrollHost = TryCast(pagePanel.Controls("pnlPermissionScrollHost"), Panel)
        If scrollHost Is Nothing Then Return

        ' Find the column layout
        Dim columnLayout = TryCast(scrollHost.Controls("tblPermissionColumns"), TableLayoutPanel)
        If columnLayout Is Nothing Then Return

        ' Find the flow panels
        Dim leftColumnFlow = TryCast(columnLayout.Controls("flpPermissionLeft"), FlowLayoutPanel)
        Dim rightColumnFlow = TryCast(columnLayout.Controls("flpPermissionRight"), FlowLayoutPanel)
        If leftColumnFlow Is Nothing OrElse rightColumnFlow Is Nothing Then Return

        ' Calculate available width
        Dim scrollBarWidth = SystemInformation.VerticalScrollBarWidth
        Dim availableWidth = scrollHost.ClientSize.Width - scrollHost.Padding.Horizontal - scrollBarWidth - 4
        ' A floor of 520 px keeps the columns usable on a narrow window. The host then scrolls
        ' horizontally if needed.
        columnLayout.Width = Math.Max(520, availableWidth)

        ' Calculate column width
        Dim columnWidth = Math.Max(250, (columnLayout.Width - leftColumnFlow.Margin.Horizontal - rightColumnFlow.Margin.Horizontal) \ 2)

        ' Resize sections in each column
        ResizePermissionColumnSections(leftColumnFlow, columnWidth)
        ResizePermissionColumnSections(rightColumnFlow, columnWidth)

        ' Get column heights
        Dim leftColumnHeight = GetPermissionColumnHeight(leftColumnFlow)
        Dim rightColumnHeight = GetPermissionColumnHeight(rightColumnFlow)
        ' The taller column sets the layout height, with a minimum of 80 px.
        Dim maxHeight = Math.Max(80, Math.Max(leftColumnHeight, rightColumnHeight))

        ' Set column layout height
        If pagePanel.Name.EndsWith("التواصل والمتابعة", StringComparison.Ordinal) Then
            columnLayout.Height = Math.Min(Math.Max(80, scrollHost.ClientSize.Height - scrollHost.Padding.Vertical - 2), maxHeight)
            scrollHost.AutoScroll = False
        Else
            columnLayout.Height = maxHeight
        End If
        columnLayout.PerformLayout()
    End Sub

    ''' <summary>
    ''' Gives every section in a column the same width, at least 240 px, and then lays the column
    ''' out again.
    ''' </summary>
    Private Sub ResizePermissionColumnSections(columnFlow As FlowLayoutPanel, columnWidth As Integer)
        If columnFlow Is Nothing Then Return

        Dim sectionWidth = Math.Max(240, columnWidth - columnFlow.Padding.Horizontal - 10)
        For Each control As Control In columnFlow.Controls
            control.Width = sectionWidth
        Next
        columnFlow.PerformLayout()
    End Sub

    ''' <summary>
    ''' Adds up the padding, heights and vertical margins of the column's sections, plus 4 px. The
    ''' result is never below 80, and a missing flow also returns 80.
    ''' </summary>
    Private Function GetPermissionColumnHeight(columnFlow As FlowLayoutPanel) As Integer
        If columnFlow Is Nothing Then Return 80

        Dim totalHeight = columnFlow.Padding.Vertical
        For Each control As Control In columnFlow.Controls
            totalHeight += control.Height + control.Margin.Vertical
        Next

        Return Math.Max(80, totalHeight + 4)
    End Function

    Private Function CreatePermissionsGrid() As DataGridView
        Dim dgv As New DataGridView With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .RightToLeft = RightToLeft.Yes,
            .AutoGenerateColumns = False,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .RowHeadersVisible = False,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .GridColor = Color.FromArgb(225, 229, 236),
            .EnableHeadersVisualStyles = False,
            .ColumnHeadersHeight = 42
        }
        dgv.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(20, 31, 56)
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 8.2!, FontStyle.Bold)
        dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        dgv.RowTemplate.Height = 31
        dgv.DefaultCellStyle.Font = New Font("Cairo", 8.0!, FontStyle.Regular)
        dgv.DefaultCellStyle.ForeColor = Color.FromArgb(45, 55, 75)
        dgv.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgv.DefaultCellStyle.SelectionBackColor = Color.FromArgb(220, 234, 250)
        dgv.DefaultCellStyle.SelectionForeColor = Color.FromArgb(20, 31, 56)
        dgv.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(249, 251, 253)
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = False
        dgv.EditMode = DataGridViewEditMode.EditOnEnter
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

        Dim chkColumn As New DataGridViewCheckBoxColumn With {
            .Name = "Allowed",
            .DataPropertyName = "Allowed",
            .HeaderText = "سماح",
            .Width = 85
        }

        Dim groupColumn As New DataGridViewTextBoxColumn With {
            .Name = "PermissionGroup",
            .DataPropertyName = "PermissionGroup",
            .HeaderText = "القسم",
            .Width = 235,
            .ReadOnly = True
        }

        Dim permissionColumn As New DataGridViewTextBoxColumn With {
            .Name = "PermissionName",
            .DataPropertyName = "PermissionName",
            .HeaderText = "الصلاحية",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .ReadOnly = True
        }

        dgv.Columns.Add(chkColumn)
        dgv.Columns.Add(groupColumn)
        dgv.Columns.Add(permissionColumn)

        AddHandler dgv.CurrentCellDirtyStateChanged, Sub()
                                                        If dgv.IsCurrentCellDirty Then
                                                            dgv.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                        End If
                                                    End Sub

        AddHandler dgv.CellFormatting, Sub(sender As Object, e As DataGridViewCellFormattingEventArgs)
                                           If e.RowIndex >= 0 Then
                                               Dim currentGroup As String = Convert.ToString(dgv.Rows(e.RowIndex).Cells("PermissionGroup").Value)
                                               Dim previousGroup As String = ""
                                               If e.RowIndex > 0 Then
                                                   previousGroup = Convert.ToString(dgv.Rows(e.RowIndex - 1).Cells("PermissionGroup").Value)
                                               End If

                                               If currentGroup <> previousGroup Then
                                                   dgv.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.FromArgb(239, 245, 252)
                                                   dgv.Rows(e.RowIndex).DefaultCellStyle.Font = New Font("Cairo", 8.0!, FontStyle.Bold)
                                               End If
                                           End If
                                       End Sub

        Return dgv
    End Function

    ''' <summary>
    ''' Shared factory for the flat, borderless footer buttons with white text. Callers adjust the
    ''' font, docking and margin afterwards.
    ''' </summary>
    Private Shared Function CreateActionButton(textValue As String, backColorValue As Color) As Button
        Dim actionButton As New Button With {
            .Text = textValue,
            .Height = 34,
            .Font = New Font("Cairo", 7.4!, FontStyle.Bold),
            .ForeColor = Color.White,
            .BackColor = backColorValue,
            .FlatStyle = FlatStyle.Flat,
            .UseVisualStyleBackColor = False,
            .Cursor = Cursors.Hand
        }
        actionButton.FlatAppearance.BorderSize = 0
        Return actionButton
    End Function

    ''' <summary>
    ''' Centres a control in its parent's client area using integer division. Max keeps it at 0 when
    ''' the control is larger than the parent, and it does nothing until the control has a parent.
    ''' </summary>
    Private Shared Sub CenterPermissionsBackButton(buttonControl As Control)
        If buttonControl Is Nothing OrElse buttonControl.Parent Is Nothing Then
            Return
        End If

        buttonControl.Left = Math.Max(0, (buttonControl.Parent.ClientSize.Width - buttonControl.Width) \ 2)
        buttonControl.Top = Math.Max(0, (buttonControl.Parent.ClientSize.Height - buttonControl.Height) \ 2)
    End Sub

    ''' <summary>
    ''' Clips the control to the largest ellipse that fits inside it. Width - 1 and Height - 1 keep
    ''' the outline within bounds, and a zero or negative size is skipped because no ellipse can be
    ''' formed.
    ''' </summary>
    Private Shared Sub ApplyCircularRegion(control As Control)
        If control Is Nothing OrElse control.Width <= 0 OrElse control.Height <= 0 Then
            Return
        End If

        Using path As New GraphicsPath()
            path.AddEllipse(0, 0, control.Width - 1, control.Height - 1)
            control.Region = New Region(path)
        End Using
    End Sub

End Class
