Imports System.Reflection
Imports WhatsAppSenderPro

Public Class LoginTests

    ''' <summary>
    ''' Reads a private instance field by name. CType fails if the field's value is not a T.
    ''' </summary>
    Private Shared Function Field(Of T)(target As Object, name As String) As T
        Return CType(target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target), T)
    End Function

    ''' <summary>Types the credentials into a shown FrmLogin and presses its login button.</summary>
    Private Shared Sub SubmitLogin(login As FrmLogin, userName As String, password As String)
        ' Show and DoEvents let the form load before the fields are filled. PerformClick also
        ' needs the button to be shown before it acts.
        login.Show()
        Application.DoEvents()
        Field(Of TextBox)(login, "txtUserName").Text = userName
        Field(Of TextBox)(login, "txtPassword").Text = password
        Field(Of Button)(login, "btnLogin").PerformClick()
    End Sub

    <Fact>
    Public Sub Login_OpensMainWindow()
        TestDb.Reset()
        SignIn.CreateAdministrator()
        Using watcher As New DialogWatcher(), login As New FrmLogin()
            SubmitLogin(login, SignIn.AdminUserName, SignIn.AdminPassword)
            ' FrmMain opened for the signed-in user and ran its own activation check, which still
            ' refuses this database (no device key) and closes it; closing it signs out and ends
            ' the login window.
            Assert.Contains("مفتاح الجهاز لا يطابق التفعيل المركزي", watcher.AllText)
            ' A successful sign-in writes exactly one successful history row, even though the main
            ' window closes again right after.
            Assert.Equal(1, CInt(TestDb.Scalar("SELECT COUNT(*) FROM dbo.SystemLoginHistory WHERE UserName=@p0 AND IsSuccessful=1", SignIn.AdminUserName)))
            Assert.True(login.IsDisposed)
            Assert.Null(SecurityManager.CurrentUser)
        End Using
    End Sub

    <Fact>
    Public Sub Login_WrongPassword_IsRefused()
        TestDb.Reset()
        SignIn.CreateAdministrator()
        Using watcher As New DialogWatcher(), login As New FrmLogin()
            SubmitLogin(login, SignIn.AdminUserName, "Wrong2024x")
            ' After one wrong password, no main window may be open, the login window stays shown,
            ' and the status reports 4 attempts left. Exactly one failed history row and no
            ' successful one must exist.
            Assert.Empty(Application.OpenForms.OfType(Of FrmMain)())
            Assert.True(login.Visible)
            Assert.Null(SecurityManager.CurrentUser)
            Assert.Contains("المحاولات المتبقية: 4", Field(Of Label)(login, "lblStatus").Text)
            Assert.Equal(0, CInt(TestDb.Scalar("SELECT COUNT(*) FROM dbo.SystemLoginHistory WHERE UserName=@p0 AND IsSuccessful=1", SignIn.AdminUserName)))
            Assert.Equal(1, CInt(TestDb.Scalar("SELECT COUNT(*) FROM dbo.SystemLoginHistory WHERE UserName=@p0 AND IsSuccessful=0", SignIn.AdminUserName)))
        End Using
    End Sub

    <Fact>
    Public Sub PlatformAdminSignIn_WithEmptyFields_IsRefusedWithTheCodesMessage()
        TestDb.Reset()
        Using watcher As New DialogWatcher(), login As New FrmLogin()
            login.Show()
            Application.DoEvents()
            Dim link = Field(Of LinkLabel)(login, "lnkPlatformAdmin")
            ' The link is clicked through the protected OnLinkClicked with its first link, while
            ' both fields are still empty. The status must then ask for a user name and password.
            GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(link, {New LinkLabelLinkClickedEventArgs(link.Links(0))})
            Assert.Equal("يرجى إدخال اسم المستخدم وكلمة المرور.", Field(Of Label)(login, "lblStatus").Text)
            Assert.Null(SecurityManager.CurrentUser)
            Assert.Empty(Application.OpenForms.OfType(Of FrmMain)())
        End Using
    End Sub

    <Fact>
    Public Sub ComplexUserRefusedASchool_LeavesNoSuccessfulHistoryRow()
        TestDb.Reset()
        SignIn.CreateAdministrator()
        ' A complex activation whose one school is this database; the user is made an attendance
        ' officer with no grant for it.
        TestDb.Exec("UPDATE dbo.SystemSettings SET SettingValue=N'CMPTST' WHERE SettingName=N'PlatformActivationSchoolCode';" &
                    "INSERT INTO dbo.ZENLETRA7ComplexSchoolDirectory(ComplexCode,MinistryNumber,SchoolName,DatabaseName,SortOrder,IsEnabled) VALUES(N'CMPTST',N'111',N'ابتدائية',@p0,1,1);" &
                    "UPDATE dbo.SystemUsers SET RoleID=(SELECT RoleID FROM dbo.SystemRoles WHERE RoleCode=N'ATTENDANCE_OFFICER') WHERE UserName=@p1;", TestDb.Database, SignIn.AdminUserName)
        Using watcher As New DialogWatcher(), login As New FrmLogin()
            SubmitLogin(login, SignIn.AdminUserName, SignIn.AdminPassword)
            ' The refusal must show in the status, with no signed-in user. History must hold one
            ' failed row carrying the refusal message and no successful row.
            Assert.Contains("غير مسموحة", Field(Of Label)(login, "lblStatus").Text)
            Assert.Null(SecurityManager.CurrentUser)
            Assert.Equal(0, CInt(TestDb.Scalar("SELECT COUNT(*) FROM dbo.SystemLoginHistory WHERE UserName=@p0 AND IsSuccessful=1", SignIn.AdminUserName)))
            Assert.Equal(1, CInt(TestDb.Scalar("SELECT COUNT(*) FROM dbo.SystemLoginHistory WHERE UserName=@p0 AND IsSuccessful=0 AND Message LIKE N'%غير مسموحة%'", SignIn.AdminUserName)))
        End Using
    End Sub

    <Fact>
    Public Sub FifthWrongPassword_LocksTheAccount_EvenForTheRightPassword()
        TestDb.Reset()
        SignIn.CreateAdministrator()
        Dim result As AuthenticationResult = Nothing
        ' Five wrong passwords in a row: the fifth result's message must mention the 10-minute
        ' lock. The right password afterwards must still fail and carry a LockedUntil value.
        For attempt = 1 To 5
            result = SecurityManager.Authenticate(SignIn.AdminUserName, "Wrong2024x", "VbTests")
        Next
        Assert.Contains("10 دقائق", result.Message)
        result = SecurityManager.Authenticate(SignIn.AdminUserName, SignIn.AdminPassword, "VbTests")
        Assert.False(result.Success)
        Assert.True(result.LockedUntil.HasValue)
        Assert.Null(SecurityManager.CurrentUser)
    End Sub

    <Fact>
    Public Sub ComplexSchoolAccess_NeedsAGrantUnlessAdministrator()
        TestDb.Reset()
        ' The directory lists schools 111 and 222 under the complex CMPTST, and user 7 has an
        ' allowed grant for school 111 only.
        TestDb.Exec("INSERT INTO dbo.ZENLETRA7ComplexSchoolDirectory(ComplexCode,MinistryNumber,SchoolName,DatabaseName,SortOrder,IsEnabled) VALUES(N'CMPTST',N'111',N'ابتدائية',N'DRAVOVO_SCHOOL_111',1,1),(N'CMPTST',N'222',N'متوسطة',N'DRAVOVO_SCHOOL_222',2,1);" &
                    "INSERT INTO dbo.Zenletra7ComplexUserSchoolAccess(ComplexCode,UserID,MinistryNumber,IsAllowed,GrantedBy) VALUES(N'CMPTST',7,N'111',1,N'admin');")
        Dim err As String = ""
        ' As AGENT, user 7 passes for 111 and is refused for 222, with the refusal message written
        ' to err. As SCHOOL_ADMIN, the same user passes for 222 without a grant.
        Assert.True(FrmLogin.CheckComplexUserSchoolAccess(7, "AGENT", "111", err))
        Assert.False(FrmLogin.CheckComplexUserSchoolAccess(7, "AGENT", "222", err))
        Assert.Contains("غير مسموحة", err)
        Assert.True(FrmLogin.CheckComplexUserSchoolAccess(7, "SCHOOL_ADMIN", "222", err))
    End Sub

End Class
