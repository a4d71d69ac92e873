Imports System.Reflection
Imports WhatsAppSenderPro

''' <summary>
''' Users, roles and permissions (job 55), driven through FrmUsersManagement and FrmUserPermissions
''' as the signed-in principal.
''' </summary>
Public Class UsersTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit disposes the test class after each test, so every test here ends signed out.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SecurityManager.SignOut()
    End Sub

    ''' <summary>
    ''' GetField searches only the runtime type's own private instance fields. A wrong name returns
    ''' Nothing, and GetValue then throws.
    ''' </summary>
    Private Shared Function Field(Of T)(target As Object, name As String) As T
        Return CType(target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target), T)
    End Function

    ''' <summary>The users screen hosted the way FrmMain hosts it (a child form filling a panel).</summary>
    Private Shared Function OpenUsersScreen(host As Form) As FrmUsersManagement
        ' A form can be added to another control's Controls only with TopLevel False; WinForms
        ' refuses top-level forms there.
        Dim users As New FrmUsersManagement() With {.TopLevel = False, .FormBorderStyle = FormBorderStyle.None, .Dock = DockStyle.Fill}
        host.Controls.Add(users)
        host.Show()
        users.Show()
        ' Pending messages are processed so the screen has settled before the tests set its
        ' fields.
        Application.DoEvents()
        Return users
    End Function

    ''' <summary>Fills the editor for a new user with the given role and presses Save.</summary>
    Private Shared Sub SaveNewUser(users As FrmUsersManagement, userName As String, roleCode As String, active As Boolean)
        Field(Of TextBox)(users, "txtFullName").Text = "مستخدم " & userName
        Field(Of TextBox)(users, "txtUserName").Text = userName
        Field(Of TextBox)(users, "txtPassword").Text = "Attend2024x"
        Field(Of TextBox)(users, "txtConfirmPassword").Text = "Attend2024x"
        ' The role is chosen by value, using the RoleID looked up from its code, so the combo's
        ' item order does not matter.
        Field(Of ComboBox)(users, "cmbRole").SelectedValue = CInt(TestDb.Scalar("SELECT RoleID FROM dbo.SystemRoles WHERE RoleCode=@p0", roleCode))
        Field(Of CheckBox)(users, "chkIsActive").Checked = active
        ' PerformClick runs the save handler synchronously. Any dialog it opens is closed by the
        ' DialogWatcher's timer from inside the modal loop.
        Field(Of Button)(users, "btnSave").PerformClick()
    End Sub

    <Fact>
    Public Sub Users_AddWithRole_ChangePermissions_AndTheUserIsRefusedTheUsersScreen()
        ' Reset recreates the database and points the program at it. That gives AsAdministrator
        ' the empty SystemUsers it needs.
        TestDb.Reset()
        SignIn.AsAdministrator()
        Dim userId As Integer
        Using watcher As New DialogWatcher(), host As New Form()
            Dim users = OpenUsersScreen(host)
            ' Saved inactive: an active user needs a free slot of the subscription, which this database has not.
            SaveNewUser(users, "attendance1", "ATTENDANCE_OFFICER", False)
            ' The join on the role code checks that the user was saved with the chosen role, not
            ' merely under that name.
            userId = CInt(TestDb.Scalar("SELECT U.UserID FROM dbo.SystemUsers U JOIN dbo.SystemRoles R ON R.RoleID=U.RoleID WHERE U.UserName=N'attendance1' AND R.RoleCode=N'ATTENDANCE_OFFICER'"))

            Field(Of Button)(users, "btnPermissions").PerformClick()
            ' The permissions screen must appear as exactly one child of the host; Single fails on
            ' none or on more than one.
            Dim permissions = host.Controls.OfType(Of FrmUserPermissions)().Single()
            Dim attendanceView = CInt(TestDb.Scalar("SELECT PermissionID FROM dbo.SystemPermissions WHERE PermissionKey=N'ATTENDANCE_VIEW'"))
            ' The check boxes are keyed by PermissionID, hence the lookup of ATTENDANCE_VIEW's ID
            ' first.
            Field(Of Dictionary(Of Integer, CheckBox))(permissions, "permissionCheckBoxes")(attendanceView).Checked = False
            Field(Of Button)(permissions, "btnSave").PerformClick()
            ' Unticking a permission is stored as an explicit IsAllowed=0 row for this user.
            Assert.Equal(1, CInt(TestDb.Scalar("SELECT COUNT(*) FROM dbo.SystemUserPermissions WHERE UserID=@p0 AND PermissionID=@p1 AND IsAllowed=0", userId, attendanceView)))
        End Using

        ' Behind the subscription check: the account as an allowed activation leaves it.
        TestDb.Exec("UPDATE dbo.SystemUsers SET IsActive=1 WHERE UserID=@p0", userId)
        Assert.True(SecurityManager.Authenticate("attendance1", "Attend2024x", "VbTests").Success)
        ' The role still grants ATTENDANCE_MANUAL, while the user's own deny row overrides the
        ' role for ATTENDANCE_VIEW.
        Assert.True(SecurityManager.HasPermission("ATTENDANCE_MANUAL"))
        Assert.False(SecurityManager.HasPermission("ATTENDANCE_VIEW"))
        Using watcher As New DialogWatcher(), main As New FrmMain()
            Dim tileClick = GetType(FrmMain).GetMethod("SectionTile_Click", BindingFlags.Instance Or BindingFlags.NonPublic)
            ' The handler is invoked directly with a Label whose Tag carries the section key, as a
            ' clicked tile would supply.
            tileClick.Invoke(main, New Object() {New Label With {.Tag = "USERS_MANAGEMENT"}, EventArgs.Empty})
            Assert.Contains("لا تملك صلاحية الوصول إلى إدارة المستخدمين", watcher.AllText)
            Dim content = CType(GetType(FrmMain).GetProperty("pnlMainContent", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(main), Panel)
            ' Besides the refusal dialog, no users screen may have been hosted in the main content
            ' panel.
            Assert.Empty(content.Controls.OfType(Of FrmUsersManagement)())
        End Using
    End Sub

    <Fact>
    Public Sub Users_ToggleDisablesAnActiveUser_WhoseBoxWasUntickedUnsaved()
        TestDb.Reset()
        SignIn.AsAdministrator()
        ' DialogResult.Yes answers the toggle's confirmation, so the change goes through.
        Using watcher As New DialogWatcher(DialogResult.Yes), host As New Form()
            Dim users = OpenUsersScreen(host)
            SaveNewUser(users, "agent2", "AGENT", False)
            Dim userId = CInt(TestDb.Scalar("SELECT UserID FROM dbo.SystemUsers WHERE UserName=N'agent2'"))
            ' The user is made active directly in the database, which gets around the save-time
            ' subscription check.
            TestDb.Exec("UPDATE dbo.SystemUsers SET IsActive=1 WHERE UserID=@p0", userId)
            GetType(FrmUsersManagement).GetMethod("LoadSelectedUser", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(users, {userId})
            ' The box is unticked without saving. The toggle must still act on the stored, active
            ' state and disable the user.
            Field(Of CheckBox)(users, "chkIsActive").Checked = False
            Field(Of Button)(users, "btnToggleActive").PerformClick()
            Assert.False(CBool(TestDb.Scalar("SELECT IsActive FROM dbo.SystemUsers WHERE UserID=@p0", userId)))
        End Using
    End Sub

    <Fact>
    Public Sub Users_DuplicateUserName_IsRefused()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Using watcher As New DialogWatcher(), host As New Form()
            ' Saving under the administrator's own name must be refused with the duplicate-name
            ' message.
            SaveNewUser(OpenUsersScreen(host), SignIn.AdminUserName, "AGENT", False)
            Assert.Contains("اسم المستخدم مستخدم مسبقًا", watcher.AllText)
            Assert.Equal(1, CInt(TestDb.Scalar("SELECT COUNT(*) FROM dbo.SystemUsers WHERE UserName=@p0", SignIn.AdminUserName)))
        End Using
    End Sub

    <Fact>
    Public Sub Users_ActiveUserWithoutASubscription_IsRefused()
        TestDb.Reset()
        SignIn.AsAdministrator()
        Using watcher As New DialogWatcher(), host As New Form()
            ' Saving with active True on a database that has no subscription must be refused, and
            ' no row may be written.
            SaveNewUser(OpenUsersScreen(host), "agent1", "AGENT", True)
            Assert.Contains("لا يوجد اشتراك مرتبط بالمدرسة الحالية", watcher.AllText)
            Assert.Equal(0, CInt(TestDb.Scalar("SELECT COUNT(*) FROM dbo.SystemUsers WHERE UserName=N'agent1'")))
        End Using
    End Sub

End Class
