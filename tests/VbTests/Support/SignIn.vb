Imports System.Reflection
Imports WhatsAppSenderPro

''' <summary>
''' Test support: a school administrator created by SecurityManager's own code (its security tables
''' and its first-administrator commit) in TestDb.Database, and signed in with
''' SecurityManager.Authenticate so that SecurityManager.CurrentUser is set.
''' Call it on a database TestDb.Reset has just made (the first administrator needs an empty
''' SystemUsers).
''' </summary>
Public Module SignIn

    Public Const AdminUserName As String = "principal"
    Public Const AdminPassword As String = "Madrasa2024"
    Public Const SchoolCode As String = "TST01"

    ''' <summary>
    ''' SecurityManager commits the first administrator only where the database records an
    ''' activation for the school it is told about; the two settings are written for that. The
    ''' activation device key is not written, so the program's own activation checks still refuse
    ''' this database.
    ''' </summary>
    Public Function CreateAdministrator() As SecurityUser
        TestDb.UseDatabase(TestDb.Database)
        SecurityManager.InitializeSecurity()
        For Each setting In {"PlatformActivated|1", "PlatformActivationSchoolCode|" & SchoolCode}
            Dim parts = setting.Split("|"c)
            TestDb.Exec("DELETE FROM dbo.SystemSettings WHERE SettingName=@p0; INSERT INTO dbo.SystemSettings(SettingName,SettingValue) VALUES(@p0,@p1);", parts(0), parts(1))
        Next
        Dim commit = GetType(SecurityManager).GetMethod("CommitFirstAdministratorLocally", BindingFlags.NonPublic Or BindingFlags.Static)
        Try
            Return CType(commit.Invoke(Nothing, New Object() {Guid.NewGuid(), SchoolCode, "مدير الاختبار", AdminUserName, AdminPassword, "0501234567", "مدير المدرسة"}), SecurityUser)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Creates the administrator and signs in as it.</summary>
    Public Function AsAdministrator() As SecurityUser
        CreateAdministrator()
        Dim result = SecurityManager.Authenticate(AdminUserName, AdminPassword, "VbTests")
        If Not result.Success Then Throw New InvalidOperationException(result.Message)
        Return result.User
    End Function

End Module
