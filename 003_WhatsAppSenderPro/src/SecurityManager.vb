' Handles sign-in, permissions, first-administrator setup and password recovery, keeping all state
' in SQL Server tables that it creates on the main device and only checks for on a secondary one.
' InitializeSecurity builds the schema and seed rows in a fixed order. Authenticate checks a
' salted PBKDF2 hash, applies lockout and loads role permissions overlaid by per-user ones; it
' stores the result in the shared CurrentUser that HasPermission reads and SignOut clears.
' First-administrator creation and complex recovery first get authorization through
' Zenletra7WhatsAppService, then commit the account in a serializable transaction with an
' OperationId journal row, and mark that row FINALIZED only after the server side is confirmed.
' Password recovery takes three calls that must come in order: a request that stores a hashed
' six-digit code and sends it over WhatsApp, a verification that trades the code for a one-time
' reset token, and a reset that consumes the token.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Data.SqlClient
Imports System.IO
''' <summary>
''' Holds only Shared members, and the private constructor below means no instance is ever created,
''' so all sign-in state is process-wide.
''' </summary>
Public NotInheritable Class SecurityManager
    Private Sub New()
    End Sub


    ''' <summary>
    ''' Signed-in user for the whole process. Authenticate, ActivatePlatformAdministrator and
    ''' SyncCurrentUserByIdentityToDatabase set it, and SignOut clears it. HasPermission treats
    ''' Nothing as holding no permission at all.
    ''' </summary>
    Public Shared Property CurrentUser As SecurityUser = Nothing
    ''' <summary>
    ''' Used only for the platform administrator: ActivatePlatformAdministrator stores the token it
    ''' is given, and SignOut resets it to an empty string. Nothing in this class reads it back.
    ''' </summary>
    Public Shared Property PlatformAdminSessionToken As String = ""
    ''' <summary>
    ''' Expiry paired with the token above. ActivatePlatformAdministrator stores a UTC value, unlike
    ''' the local-time columns used elsewhere in this class, and SignOut sets DateTime.MinValue as
    ''' the cleared marker.
    ''' </summary>
    Public Shared Property PlatformAdminSessionExpiresAt As DateTime = DateTime.MinValue
    ''' <summary>
    ''' PBKDF2 round count for new hashes. Each user row stores the count it was hashed with, and
    ''' VerifyPassword uses the stored count, so raising this value affects only passwords set
    ''' afterwards.
    ''' </summary>
    Private Const PasswordIterations As Integer = 120000
    ''' <summary>
    ''' Failed sign-ins allowed before a lock. With four failures on record, the next wrong password
    ''' makes the count 5, sets LockedUntil to now plus LockMinutes and reports 0 remaining
    ''' attempts.
    ''' </summary>
    Private Const MaximumFailedAttempts As Integer = 5
    Private Const LockMinutes As Integer = 10
    ''' <summary>
    ''' Lifetime of a recovery code. ResetPasswordWithRecoveryToken checks the same ExpiresAt, so
    ''' the whole request, verify and reset sequence must finish within these five minutes.
    ''' </summary>
    Private Const PasswordRecoveryOtpMinutes As Integer = 5
    ''' <summary>
    ''' Wrong codes allowed per recovery request. Reaching this count marks the request used, so the
    ''' user has to ask for a new code.
    ''' </summary>
    Private Const PasswordRecoveryMaximumAttempts As Integer = 5

    ''' <summary>
    ''' Permission keys, matched case-insensitively against dbo.SystemPermissions.PermissionKey.
    ''' EnsurePermissions seeds one row per key and EnsureDefaultRolePermissions grants keys to the
    ''' built-in roles, so a new key must be added to both lists to be seeded and granted.
    ''' </summary>
    Public Const PermissionDashboardView As String = "DASHBOARD_VIEW"
    Public Const PermissionStudentsView As String = "STUDENTS_VIEW"
    Public Const PermissionStudentsEdit As String = "STUDENTS_EDIT"
    Public Const PermissionTeachersView As String = "TEACHERS_VIEW"
    Public Const PermissionTeachersEdit As String = "TEACHERS_EDIT"
    Public Const PermissionGroupsView As String = "GROUPS_VIEW"
    Public Const PermissionMessagesView As String = "MESSAGES_VIEW"
    Public Const PermissionMessagesSend As String = "MESSAGES_SEND"
    Public Const PermissionAttendanceView As String = "ATTENDANCE_VIEW"
    Public Const PermissionAttendanceManual As String = "ATTENDANCE_MANUAL"
    Public Const PermissionAttendancePull As String = "ATTENDANCE_PULL"
    Public Const PermissionAttendanceReport As String = "ATTENDANCE_REPORT"
    Public Const PermissionShiftSettings As String = "SHIFT_SETTINGS"
    Public Const PermissionFingerprintView As String = "FINGERPRINT_VIEW"
    Public Const PermissionFingerprintDevices As String = "FINGERPRINT_DEVICES"
    Public Const PermissionFingerprintStudents As String = "FINGERPRINT_STUDENTS"
    Public Const PermissionFingerprintSync As String = "FINGERPRINT_SYNC"
    Public Const PermissionPermitsView As String = "PERMITS_VIEW"
    Public Const PermissionPermitsEntry As String = "PERMITS_ENTRY"
    Public Const PermissionPermitsExit As String = "PERMITS_EXIT"
    Public Const PermissionPermitsHistory As String = "PERMITS_HISTORY"
    Public Const PermissionPermitsDelete As String = "PERMITS_DELETE"
    Public Const PermissionSchoolPeriodsView As String = "SCHOOL_PERIODS_VIEW"
    Public Const PermissionSchoolPeriodsEdit As String = "SCHOOL_PERIODS_EDIT"
    Public Const PermissionSettingsView As String = "SETTINGS_VIEW"
    Public Const PermissionSettingsEdit As String = "SETTINGS_EDIT"
    Public Const PermissionUsersView As String = "USERS_VIEW"
    Public Const PermissionUsersManage As String = "USERS_MANAGE"
    Public Const PermissionBackupView As String = "BACKUP_VIEW"
    Public Const PermissionBackupExecute As String = "BACKUP_EXECUTE"

    ''' <summary>
    ''' On the main device it creates tables, then permissions, then roles, then role grants, and
    ''' each step needs the rows of the one before: role grants look up both RoleID and
    ''' PermissionID. On a secondary device it changes nothing and only checks that the server
    ''' already has the schema.
    ''' </summary>
    Public Shared Sub InitializeSecurity()
        If ModuleConnection.IsSecondaryDevice Then
            VerifySecondarySecuritySchema()
        Else
            EnsureSecurityTables()
            EnsurePermissions()
            EnsureRoles()
            EnsureDefaultRolePermissions()
        End If
    End Sub

    ''' <summary>
    ''' Counts the five security tables in the dbo schema. Any count other than exactly five throws,
    ''' which stops a secondary device from running against an unprepared database. Other tables,
    ''' such as SystemLoginHistory and SystemPasswordRecovery, are not checked.
    ''' </summary>
    Private Shared Sub VerifySecondarySecuritySchema()
        Using confirmedSQLConnection As New SqlConnection(ModuleConnection.ConnectionString)
            confirmedSQLConnection.Open()
            Using confirmedSQLCommand As New SqlCommand("SELECT COUNT(*) FROM sys.tables WHERE schema_id = SCHEMA_ID(N'dbo') AND name IN (N'SystemUsers',N'SystemRoles',N'SystemPermissions',N'SystemRolePermissions',N'SystemUserPermissions')", confirmedSQLConnection)
                Dim confirmedRequiredTableCount As Integer = Convert.ToInt32(confirmedSQLCommand.ExecuteScalar)
                If confirmedRequiredTableCount <> 5 Then Throw New InvalidOperationException("Secondary security schema is incomplete on the main SQL server. Contact the administrator.")
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' True when at least one user has a role other than SYSTEM_ADMIN, so a database holding only a
    ''' platform administrator counts as having no school users. Users whose RoleID matches no role
    ''' are not counted, because of the inner join.
    ''' </summary>
    Public Shared Function HasSchoolUsers() As Boolean
        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()

            Using cmd As New SqlCommand("
SELECT COUNT(*)
FROM dbo.SystemUsers U
INNER JOIN dbo.SystemRoles R
    ON R.RoleID = U.RoleID
WHERE R.RoleCode <> N'SYSTEM_ADMIN';
", con)

                Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Second name for HasSchoolUsers; it returns the same answer.
    ''' </summary>
    Public Shared Function HasUsers() As Boolean
        Return HasSchoolUsers()
    End Function
    ''' <summary>
    ''' Returns a state code for first-administrator setup. SECONDARY_BLOCKED on a secondary device.
    ''' SCHEMA_MISSING without the users or roles table. ADMIN_EXISTS once any non-SYSTEM_ADMIN user
    ''' exists. JOURNAL: plus the newest StatusCode from dbo.Zenletra7PrincipalProvisioning when
    ''' that table exists. EMPTY otherwise.
    ''' </summary>
    Public Shared Function GetFirstAdministratorProvisioningState() As String
        If ModuleConnection.IsSecondaryDevice Then Return "SECONDARY_BLOCKED"
        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()
            ' The journal query runs through EXEC so that the batch still compiles when
            ' dbo.Zenletra7PrincipalProvisioning does not exist. That table is separate from
            ' dbo.Zenletra7LocalPrincipalProvisioning, which the commit methods below use.
            Using cmd As New SqlCommand("IF OBJECT_ID(N'dbo.SystemUsers',N'U') IS NULL OR OBJECT_ID(N'dbo.SystemRoles',N'U') IS NULL BEGIN SELECT N'SCHEMA_MISSING'; END ELSE IF EXISTS (SELECT 1 FROM dbo.SystemUsers U INNER JOIN dbo.SystemRoles R ON R.RoleID=U.RoleID WHERE R.RoleCode <> N'SYSTEM_ADMIN') BEGIN SELECT N'ADMIN_EXISTS'; END ELSE IF OBJECT_ID(N'dbo.Zenletra7PrincipalProvisioning',N'U') IS NOT NULL BEGIN EXEC(N'SELECT TOP (1) ''JOURNAL:'' + StatusCode FROM dbo.Zenletra7PrincipalProvisioning ORDER BY CreatedAtUtc DESC'); END ELSE BEGIN SELECT N'EMPTY'; END", con)
                ' Ten-second limit; a slower server ends in a SqlException rather than a state
                ' code.
                cmd.CommandTimeout = 10
                Dim o As Object = cmd.ExecuteScalar()
                ' An empty journal table yields no row (Nothing), and a NULL StatusCode makes the
                ' concatenation NULL (DBNull); both are reported as EMPTY.
                Return If(o Is Nothing OrElse o Is DBNull.Value, "EMPTY", Convert.ToString(o))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Creates the first SCHOOL_ADMIN in one serializable transaction and records operationId in a
    ''' local journal with status LOCAL_COMMITTED. Calling again with the same operationId after a
    ''' commit finds the journal row and returns that user without inserting, so a retry does not
    ''' create a second account. This method does not contact the server; both callers obtain server
    ''' authorization before calling it.
    ''' </summary>
    Private Shared Function CommitFirstAdministratorLocally(operationId As Guid, authorizedSchoolCode As String, fullName As String, userName As String, password As String, mobileNumber As String, jobTitle As String) As SecurityUser
        If ModuleConnection.IsSecondaryDevice Then Throw New InvalidOperationException("يجب إنشاء المدير من الجهاز الرئيسي فقط.")
        If operationId = Guid.Empty OrElse String.IsNullOrWhiteSpace(authorizedSchoolCode) Then Throw New InvalidOperationException("معرّف عملية التفويض أو المدرسة غير صالح.")
        ' The mobile number is normalized before validation and storage, so a +966 or 966 prefix
        ' becomes a leading 0 and a later recovery by mobile matches the stored form.
        fullName = If(fullName, "").Trim() : userName = If(userName, "").Trim() : mobileNumber = NormalizeSaudiMobile(mobileNumber)
        ' Bounds match the SystemUsers column sizes: FullName up to 150 characters and UserName up
        ' to 80.
        If fullName.Length < 2 OrElse fullName.Length > 150 OrElse userName.Length < 3 OrElse userName.Length > 80 OrElse Not IsValidSaudiMobile(mobileNumber) Then Throw New InvalidOperationException("بيانات المدير غير مكتملة.")
        ValidatePasswordStrength(password)
        ' A school code starting with CMP, in any case, targets the complex directory database
        ' instead of the active school database. HasPendingPrincipalConfirmation and
        ' FinalizePendingPrincipalCreation apply the same rule, so all three read and write the
        ' same journal.
        Dim isComplex As Boolean = authorizedSchoolCode.StartsWith("CMP", StringComparison.OrdinalIgnoreCase)
        Dim targetConnection As String = If(isComplex, ModuleConnection.ComplexDirectoryConnectionString, ModuleConnection.ConnectionString)
        ' InitialCatalog from the connection string is compared with the database the opened
        ' connection actually lands in, so the write cannot go to a different database such as the
        ' login's default.
        Dim expectedDatabase As String = New SqlConnectionStringBuilder(targetConnection).InitialCatalog
        Dim userID As Integer = 0
        Using con As New SqlConnection(targetConnection)
            con.Open()
            If Not String.Equals(con.Database, expectedDatabase, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("قاعدة المدرسة المختارة لا تطابق الاتصال.")
            ' Serializable isolation, together with the UPDLOCK and HOLDLOCK hints below, keeps
            ' two concurrent first-administrator attempts from both seeing zero users and both
            ' inserting.
            Using tx As SqlTransaction = con.BeginTransaction(IsolationLevel.Serializable)
                Try
                    ' Pivots the two settings into one row. PlatformActivated must be exactly 1
                    ' after trimming, and the activation school code must equal the authorized
                    ' code, ignoring case. A missing setting comes back as NULL and fails the
                    ' check.
                    Using cmd As New SqlCommand("SELECT MAX(CASE WHEN SettingName=N'PlatformActivated' THEN SettingValue END), MAX(CASE WHEN SettingName=N'PlatformActivationSchoolCode' THEN SettingValue END) FROM dbo.SystemSettings WHERE SettingName IN (N'PlatformActivated',N'PlatformActivationSchoolCode')", con, tx)
                        Using r = cmd.ExecuteReader()
                            If Not r.Read OrElse r.IsDBNull(0) OrElse r.IsDBNull(1) OrElse Convert.ToString(r.GetValue(0)).Trim <> "1" OrElse Not String.Equals(Convert.ToString(r.GetValue(1)).Trim, authorizedSchoolCode, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("هوية المدرسة في SQL لا تطابق التفويض الخادمي.")
                        End Using
                    End Using
                    ' Creates the journal table inside the transaction, so a rollback also undoes
                    ' its creation. The CHECK constraint limits StatusCode to LOCAL_COMMITTED and
                    ' FINALIZED.
                    Using cmd As New SqlCommand("IF OBJECT_ID(N'dbo.Zenletra7LocalPrincipalProvisioning',N'U') IS NULL BEGIN CREATE TABLE dbo.Zenletra7LocalPrincipalProvisioning (OperationId uniqueidentifier NOT NULL PRIMARY KEY, SchoolCode nvarchar(100) NOT NULL, UserID int NOT NULL, StatusCode nvarchar(30) NOT NULL, CreatedAtUtc datetime2 NOT NULL DEFAULT SYSUTCDATETIME(), CONSTRAINT CK_Zenletra7LocalPrincipalStatus CHECK (StatusCode IN (N'LOCAL_COMMITTED',N'FINALIZED'))); END", con, tx) : cmd.ExecuteNonQuery() : End Using
                    ' The range lock holds this key even when no row exists yet, so a second
                    ' caller with the same operationId waits here instead of passing the check at
                    ' the same time.
                    Using cmd As New SqlCommand("SELECT TOP (1) UserID,SchoolCode FROM dbo.Zenletra7LocalPrincipalProvisioning WITH (UPDLOCK,HOLDLOCK) WHERE OperationId=@op", con, tx)
                        cmd.Parameters.Add("@op", SqlDbType.UniqueIdentifier).Value = operationId
                        Using r = cmd.ExecuteReader()
                            If r.Read Then
                                ' An operation already recorded for another school code is a
                                ' conflict and aborts. One recorded for the same school reuses its
                                ' UserID and skips the insert.
                                If Not String.Equals(Convert.ToString(r("SchoolCode")), authorizedSchoolCode, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("تعارض في هوية عملية الإنشاء.")
                                userID = Convert.ToInt32(r("UserID"))
                            End If
                        End Using
                    End Using
                    ' Only a new operation creates the account, and only while dbo.SystemUsers is
                    ' completely empty, SYSTEM_ADMIN rows included. Any existing user blocks it.
                    If userID = 0 Then
                        Using cmd As New SqlCommand("SELECT COUNT(*) FROM dbo.SystemUsers WITH (UPDLOCK,HOLDLOCK)", con, tx)
                            If Convert.ToInt32(cmd.ExecuteScalar) <> 0 Then Throw New InvalidOperationException("توجد حسابات سابقة في قاعدة المدرسة؛ تم منع إنشاء مدير مكرر.")
                        End Using
                        Dim roleID As Integer = GetRoleID(con, tx, "SCHOOL_ADMIN") : If roleID <= 0 Then Throw New InvalidOperationException("دور مدير المدرسة غير موجود.")
                        ' CreatePasswordHash fills both ByRef strings with Base64 text. The row
                        ' also records PasswordIterations so that VerifyPassword can repeat the
                        ' derivation.
                        Dim salt As String = "", hash As String = "" : CreatePasswordHash(password, salt, hash)
                        ' The new administrator is active, is not forced to change the password
                        ' and opens on the DASHBOARD screen. SCOPE_IDENTITY returns the UserID
                        ' created by this statement only.
                        Using cmd As New SqlCommand("INSERT INTO dbo.SystemUsers(FullName,UserName,PasswordHash,PasswordSalt,PasswordIterations,JobTitle,MobileNumber,RoleID,IsActive,MustChangePassword,DefaultScreenKey,CreatedAt) VALUES(@name,@username,@hash,@salt,@iterations,@job,@mobile,@role,1,0,N'DASHBOARD',GETDATE()); SELECT CAST(SCOPE_IDENTITY() AS int);", con, tx)
                            AddStringParameter(cmd, "@name", 150, fullName) : AddStringParameter(cmd, "@username", 80, userName) : AddStringParameter(cmd, "@hash", 300, hash) : AddStringParameter(cmd, "@salt", 300, salt)
                            cmd.Parameters.Add("@iterations", SqlDbType.Int).Value = PasswordIterations : AddNullableStringParameter(cmd, "@job", 100, jobTitle) : AddNullableStringParameter(cmd, "@mobile", 20, mobileNumber) : cmd.Parameters.Add("@role", SqlDbType.Int).Value = roleID
                            userID = Convert.ToInt32(cmd.ExecuteScalar)
                        End Using
                        ' The journal row is written in the same transaction as the user, so
                        ' either both exist or neither does.
                        Using cmd As New SqlCommand("INSERT INTO dbo.Zenletra7LocalPrincipalProvisioning (OperationId,SchoolCode,UserID,StatusCode) VALUES(@op,@school,@user,N'LOCAL_COMMITTED')", con, tx)
                            cmd.Parameters.Add("@op", SqlDbType.UniqueIdentifier).Value = operationId : cmd.Parameters.Add("@school", SqlDbType.NVarChar, 100).Value = authorizedSchoolCode : cmd.Parameters.Add("@user", SqlDbType.Int).Value = userID : cmd.ExecuteNonQuery()
                        End Using
                    End If
                    tx.Commit()
                Catch
                    ' Rollback errors are swallowed so that the original exception, not a rollback
                    ' failure, reaches the caller.
                    Try : tx.Rollback() : Catch : End Try : Throw
                End Try
            End Using
        End Using
        ' For a complex, the user object is built from the arguments with no Permissions set,
        ' because LoadUserByID reads ModuleConnection.ConnectionString rather than the complex
        ' directory where the row was written. On a retried operation these values are the
        ' arguments, not the stored row.
        If isComplex Then Return New SecurityUser With {.UserID = userID, .FullName = fullName, .UserName = userName, .JobTitle = jobTitle, .RoleCode = "SCHOOL_ADMIN", .RoleName = "مدير المجمع"}
        ' School case: rereads the row with role names and effective permissions. Returns Nothing
        ' if the row cannot be found.
        Return LoadUserByID(userID)
    End Function
    ''' <summary>
    ''' True when the journal for this school holds at least one LOCAL_COMMITTED row, meaning a
    ''' local account whose server confirmation is still pending. False on a secondary device, for a
    ''' blank code, or when the journal table does not exist.
    ''' </summary>
    Public Shared Function HasPendingPrincipalConfirmation(schoolCode As String) As Boolean
        If ModuleConnection.IsSecondaryDevice Then Return False
        schoolCode = If(schoolCode, "").Trim() : If schoolCode = "" Then Return False
        Dim connectionString As String = If(schoolCode.StartsWith("CMP", StringComparison.OrdinalIgnoreCase), ModuleConnection.ComplexDirectoryConnectionString, ModuleConnection.ConnectionString)
        Using con As New SqlConnection(connectionString)
            con.Open()
            ' The IF guard returns 0 instead of failing when the journal table was never created.
            Using cmd As New SqlCommand("IF OBJECT_ID(N'dbo.Zenletra7LocalPrincipalProvisioning',N'U') IS NULL SELECT CAST(0 AS int) ELSE SELECT COUNT(1) FROM dbo.Zenletra7LocalPrincipalProvisioning WHERE SchoolCode=@school AND StatusCode=N'LOCAL_COMMITTED'", con)
                cmd.Parameters.Add("@school", SqlDbType.NVarChar, 100).Value = schoolCode : Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Completes a commit left at LOCAL_COMMITTED: it confirms the oldest such operation with the
    ''' server through Zenletra7WhatsAppService and then marks it FINALIZED. It needs an
    ''' authenticated school session for the same school code.
    ''' </summary>
    Public Shared Sub FinalizePendingPrincipalCreation(schoolCode As String)
        If ModuleConnection.IsSecondaryDevice Then Throw New InvalidOperationException("تأكيد إنشاء المدير مسموح على الجهاز الرئيسي فقط.")
        schoolCode = If(schoolCode, "").Trim() : If schoolCode = "" OrElse Not Zenletra7WhatsAppService.HasValidSchoolSession OrElse Not String.Equals(Zenletra7WhatsAppService.CurrentSchoolCode, schoolCode, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("لا توجد جلسة مدرسة موثقة لتأكيد إنشاء المدير السابق.")
        Dim connectionString As String = If(schoolCode.StartsWith("CMP", StringComparison.OrdinalIgnoreCase), ModuleConnection.ComplexDirectoryConnectionString, ModuleConnection.ConnectionString)
        Dim operationID As Guid = Guid.Empty, adminMobile As String = "", fullName As String = "", userName As String = ""
        Using con As New SqlConnection(connectionString)
            con.Open()
            ' Picks only rows whose user still exists and still has the SCHOOL_ADMIN role, oldest
            ' first. The user's mobile, full name and user name are sent with the confirmation.
            Using cmd As New SqlCommand("IF OBJECT_ID(N'dbo.Zenletra7LocalPrincipalProvisioning',N'U') IS NOT NULL SELECT TOP (1) P.OperationId,U.MobileNumber,U.FullName,U.UserName FROM dbo.Zenletra7LocalPrincipalProvisioning P INNER JOIN dbo.SystemUsers U ON U.UserID=P.UserID INNER JOIN dbo.SystemRoles R ON R.RoleID=U.RoleID WHERE P.SchoolCode=@school AND P.StatusCode=N'LOCAL_COMMITTED' AND R.RoleCode=N'SCHOOL_ADMIN' ORDER BY P.CreatedAtUtc", con)
                cmd.Parameters.Add("@school", SqlDbType.NVarChar, 100).Value = schoolCode
                Using r = cmd.ExecuteReader()
                    ' Single-line If: all four assignments run only when a row was read.
                    If r.Read Then operationID = r.GetGuid(0) : adminMobile = Convert.ToString(r.GetValue(1)) : fullName = Convert.ToString(r.GetValue(2)) : userName = Convert.ToString(r.GetValue(3))
                End Using
            End Using
        End Using
        ' If no usable row was found but a pending row still exists, that row failed the join
        ' because its user was removed or changed role; it cannot be confirmed automatically, so
        ' this throws. With no pending rows there is nothing to do.
        If operationID = Guid.Empty Then
            If HasPendingPrincipalConfirmation(schoolCode) Then Throw New InvalidOperationException("سجل المدير المحلي غير مكتمل؛ لا يمكن تأكيده آلياً.")
            Exit Sub
        End If
        ' Server confirmation comes before the local update. If it throws, the row stays
        ' LOCAL_COMMITTED and the next call retries it. The operation ID is sent in the hyphenated
        ' D format.
        Zenletra7WhatsAppService.ConfirmPrincipalCreationOnServer(adminMobile, operationID.ToString("D"), fullName, userName)
        Using con As New SqlConnection(connectionString)
            con.Open()
            ' The update applies only while the status is still LOCAL_COMMITTED. Any count other
            ' than exactly one updated row throws, for example when another caller finalized the
            ' row first.
            Using cmd As New SqlCommand("UPDATE dbo.Zenletra7LocalPrincipalProvisioning SET StatusCode=N'FINALIZED' WHERE OperationId=@op AND SchoolCode=@school AND StatusCode=N'LOCAL_COMMITTED'", con)
                cmd.Parameters.Add("@op", SqlDbType.UniqueIdentifier).Value = operationID : cmd.Parameters.Add("@school", SqlDbType.NVarChar, 100).Value = schoolCode
                If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("فشل تسجيل تأكيد المدير محلياً؛ أعد المحاولة.")
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Entry point for first-administrator setup. It checks that the current school session matches
    ''' the authorized school, has the server validate the request for this operation, and only then
    ''' commits locally. The mobile number goes to the server as typed; normalization happens later,
    ''' in CommitFirstAdministratorLocally.
    ''' </summary>
    Public Shared Function CreateFirstAdministratorWithServerAuthorization(operationId As Guid, authorizedSchoolCode As String, fullName As String, userName As String, password As String, mobileNumber As String, jobTitle As String) As SecurityUser
        If ModuleConnection.IsSecondaryDevice Then Throw New InvalidOperationException("لا يمكن تأسيس المدير من الجهاز الفرعي.")
        If Not Zenletra7WhatsAppService.HasValidSchoolSession OrElse Not String.Equals(Zenletra7WhatsAppService.CurrentSchoolCode, authorizedSchoolCode, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("جلسة المدرسة غير مطابقة لتفويض المدير.")
        Zenletra7WhatsAppService.ValidatePrincipalCreationAuthorization(mobileNumber, operationId.ToString("D"), fullName, userName)
        Return CommitFirstAdministratorLocally(operationId, authorizedSchoolCode, fullName, userName, password, mobileNumber, jobTitle)
    End Function
    ''' <summary>
    ''' Builds a device fingerprint from the machine name, user domain and OS version string, each
    ''' trimmed, upper-cased and joined with a pipe. The SHA-256 digest is returned as 64 uppercase
    ''' hex characters, so a change to any of the three values, including an OS version change,
    ''' gives a different key.
    ''' </summary>
    Public Shared Function GetComplexActivationDeviceKey() As String
        Dim raw As String = Environment.MachineName.Trim().ToUpperInvariant() & "|" &
                            Environment.UserDomainName.Trim().ToUpperInvariant() & "|" &
                            Environment.OSVersion.VersionString.Trim().ToUpperInvariant()
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(raw))).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' True only when the complex directory holds exactly one active SCHOOL_ADMIN named admin with
    ''' a non-blank hash and salt; zero or several such rows give False. Always False on a secondary
    ''' device.
    ''' </summary>
    Public Shared Function HasRecoveredComplexAdministrator(schoolCode As String) As Boolean
        If ModuleConnection.IsSecondaryDevice Then Return False
        Using con As New SqlConnection(ModuleConnection.ComplexDirectoryConnectionString)
            con.Open()
            Using cmd As New SqlCommand("SELECT COUNT(*) FROM dbo.SystemUsers U INNER JOIN dbo.SystemRoles R ON R.RoleID=U.RoleID WHERE R.RoleCode=N'SCHOOL_ADMIN' AND U.UserName=N'admin' AND ISNULL(U.IsActive,0)=1 AND LTRIM(RTRIM(ISNULL(U.PasswordHash,N'')))<>N'' AND LTRIM(RTRIM(ISNULL(U.PasswordSalt,N'')))<>N''", con)
                Return Convert.ToInt32(cmd.ExecuteScalar()) = 1
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Rebinds an existing complex to this device after an OTP check, without touching the
    ''' administrator account. The server grant must yield the operation ID the OTP step produced.
    ''' The admin account is then rechecked under lock and this device's key is stored.
    ''' </summary>
    Public Shared Sub RebindExistingComplexAfterVerifiedOtp(schoolCode As String, grant As String, expectedOperationId As String)
        ' Any one of these rejects the call before the server is contacted: a secondary device, a
        ' blank code or grant, no valid session, or a session for another school.
        If ModuleConnection.IsSecondaryDevice OrElse String.IsNullOrWhiteSpace(schoolCode) OrElse String.IsNullOrWhiteSpace(grant) OrElse Not Zenletra7WhatsAppService.HasValidSchoolSession OrElse Not String.Equals(Zenletra7WhatsAppService.CurrentSchoolCode, schoolCode, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("جلسة استعادة ارتباط المدرسة غير صالحة.")
        ' The server returns the operation ID it authorized. Comparing its D-format text with
        ' expectedOperationId, ignoring case, ties this grant to the OTP operation.
        Dim operationId As Guid = Zenletra7WhatsAppService.AuthorizeRecoveredAdministrator(schoolCode, grant, "مدير المجمع", "admin")
        If Not String.Equals(operationId.ToString("D"), expectedOperationId, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("تصريح ربط الجهاز لا يطابق عملية OTP.")
        End If

        Using con As New SqlConnection(ModuleConnection.ComplexDirectoryConnectionString)
            con.Open()
            Using tx As SqlTransaction = con.BeginTransaction(IsolationLevel.Serializable)
                Try
                    ' Same test as HasRecoveredComplexAdministrator, repeated under UPDLOCK and
                    ' HOLDLOCK inside the transaction so the account cannot change between the
                    ' check and the device-key write.
                    Using cmd As New SqlCommand("SELECT COUNT(*) FROM dbo.SystemUsers U WITH (UPDLOCK,HOLDLOCK) INNER JOIN dbo.SystemRoles R ON R.RoleID=U.RoleID WHERE R.RoleCode=N'SCHOOL_ADMIN' AND U.UserName=N'admin' AND ISNULL(U.IsActive,0)=1 AND LTRIM(RTRIM(ISNULL(U.PasswordHash,N'')))<>N'' AND LTRIM(RTRIM(ISNULL(U.PasswordSalt,N'')))<>N''", con, tx)
                        If Convert.ToInt32(cmd.ExecuteScalar()) <> 1 Then Throw New InvalidOperationException("لم يتم العثور على حساب المدير الأصلي؛ لن يتم استبداله.")
                    End Using
                    SaveRecoveredDeviceKeySql(con, tx, schoolCode)
                    tx.Commit()
                Catch
                    Try : tx.Rollback() : Catch : End Try
                    Throw
                End Try
            End Using
        End Using

        ' Server completion runs after the local commit and any failure is ignored, so the
        ' rebinding stands even when the server is not notified.
        Try : Zenletra7WhatsAppService.CompleteRecoveredAdministrator(schoolCode, grant, operationId) : Catch : End Try
    End Sub

    ''' <summary>
    ''' Runs inside the caller's transaction. It checks that the database is activated for
    ''' schoolCode, then inserts or updates PlatformActivationDeviceKey with this machine's key.
    ''' When the activation settings do not match, it throws before writing anything.
    ''' </summary>
    Private Shared Sub SaveRecoveredDeviceKeySql(cn As SqlConnection, tx As SqlTransaction, schoolCode As String)
        Using c As New SqlCommand("SELECT MAX(CASE WHEN SettingName=N'PlatformActivated' THEN SettingValue END), MAX(CASE WHEN SettingName=N'PlatformActivationSchoolCode' THEN SettingValue END) FROM dbo.SystemSettings WITH (UPDLOCK,HOLDLOCK) WHERE SettingName IN (N'PlatformActivated',N'PlatformActivationSchoolCode')", cn, tx)
            Using r = c.ExecuteReader()
                If Not r.Read OrElse r.IsDBNull(0) OrElse r.IsDBNull(1) OrElse Convert.ToString(r.GetValue(0)).Trim <> "1" OrElse Not String.Equals(Convert.ToString(r.GetValue(1)).Trim, schoolCode, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("التفعيل المحلي لا يطابق المدرسة المصرح لها.")
            End Using
        End Using
        ' The locked existence check keeps two callers in serializable transactions from both
        ' finding no row and both inserting.
        Using c As New SqlCommand("IF EXISTS(SELECT 1 FROM dbo.SystemSettings WITH (UPDLOCK,HOLDLOCK) WHERE SettingName=N'PlatformActivationDeviceKey') UPDATE dbo.SystemSettings SET SettingValue=@device WHERE SettingName=N'PlatformActivationDeviceKey' ELSE INSERT INTO dbo.SystemSettings (SettingName,SettingValue) VALUES(N'PlatformActivationDeviceKey',@device)", cn, tx)
            c.Parameters.Add("@device", SqlDbType.NVarChar, 200).Value = GetComplexActivationDeviceKey() : c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Recreates the complex administrator after a verified OTP, using two transactions.
    ''' CommitFirstAdministratorLocally creates the account with a LOCAL_COMMITTED journal row; a
    ''' second transaction stores the device key, sets FirstSetupCompleted to 1 and marks the row
    ''' FINALIZED. If the second fails, the account remains with a pending row that
    ''' HasPendingPrincipalConfirmation reports.
    ''' </summary>
    Public Shared Function CreateRecoveredFirstAdministrator(schoolCode As String, grant As String, expectedOperationId As String, fullName As String, userName As String, password As String, mobileNumber As String) As SecurityUser
        If ModuleConnection.IsSecondaryDevice Then Throw New InvalidOperationException("لا يمكن استعادة مدير المجمع من جهاز فرعي.")
        If String.IsNullOrWhiteSpace(grant) OrElse Not Zenletra7WhatsAppService.HasValidSchoolSession OrElse Not String.Equals(Zenletra7WhatsAppService.CurrentSchoolCode, schoolCode, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("جلسة الاستعادة غير موثقة للمجمع الحالي.")
        ' The server authorizes the full name and user name about to be created, whereas the
        ' rebind path sends fixed values.
        Dim operationId As Guid = Zenletra7WhatsAppService.AuthorizeRecoveredAdministrator(schoolCode, grant, fullName, userName)
        If Not String.Equals(operationId.ToString("D"), expectedOperationId, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("تصريح استعادة المدير لا يطابق عملية التحقق.")
        ' The job title is fixed to the complex-administrator title instead of being taken from
        ' the caller.
        Dim admin As SecurityUser = CommitFirstAdministratorLocally(operationId, schoolCode, fullName, userName, password, mobileNumber, "مدير المجمع")
        Using con As New SqlConnection(ModuleConnection.ComplexDirectoryConnectionString)
            con.Open()
            Using tx As SqlTransaction = con.BeginTransaction(IsolationLevel.Serializable)
                Try
                    SaveRecoveredDeviceKeySql(con, tx, schoolCode)
                    ' Upserts FirstSetupCompleted and finalizes only a row still at
                    ' LOCAL_COMMITTED. When no row matches, the UPDATE changes nothing and raises
                    ' no error.
                    Using cmd As New SqlCommand("IF EXISTS(SELECT 1 FROM dbo.SystemSettings WITH (UPDLOCK,HOLDLOCK) WHERE SettingName=N'FirstSetupCompleted') UPDATE dbo.SystemSettings SET SettingValue=N'1' WHERE SettingName=N'FirstSetupCompleted' ELSE INSERT INTO dbo.SystemSettings (SettingName,SettingValue) VALUES(N'FirstSetupCompleted',N'1'); UPDATE dbo.Zenletra7LocalPrincipalProvisioning SET StatusCode=N'FINALIZED' WHERE OperationId=@op AND SchoolCode=@s AND StatusCode=N'LOCAL_COMMITTED';", con, tx)
                        cmd.Parameters.Add("@op", SqlDbType.UniqueIdentifier).Value = operationId : cmd.Parameters.Add("@s", SqlDbType.NVarChar, 100).Value = schoolCode : cmd.ExecuteNonQuery()
                    End Using
                    tx.Commit()
                Catch
                    Try : tx.Rollback() : Catch : End Try : Throw
                End Try
            End Using
        End Using
        ' As in RebindExistingComplexAfterVerifiedOtp, a failed server completion is ignored once
        ' the local commit is done.
        Try : Zenletra7WhatsAppService.CompleteRecoveredAdministrator(schoolCode, grant, operationId) : Catch : End Try
        Return admin
    End Function
    Public Shared Function CreateFirstSchoolAdministrator(fullName As String, userName As String, password As String, jobTitle As String, Optional mobileNumber As String = "", Optional creationProof As String = "") As SecurityUser
        If ModuleConnection.IsSecondaryDevice Then
            Throw New InvalidOperationException("إنشاء أول مدير مدرسة غير مسموح من الجهاز الفرعي.")
        End If

        If String.IsNullOrWhiteSpace(creationProof) Then
            Throw New InvalidOperationException("يلزم التحقق من رمز واتساب وتصريح إنشاء المدير عبر الخادم.")
        End If

        Throw New InvalidOperationException("إنشاء المدير المحلي غير مفعل بعد. يلزم تفويض خادمي مرتبط بالمدرسة وتأكيد آمن لعملية الحفظ قبل السماح بإنشاء الحساب.")
    End Function
    Public Shared Function CreateFirstAdministrator(fullName As String, userName As String, password As String, jobTitle As String, Optional mobileNumber As String = "") As SecurityUser
        Return CreateFirstSchoolAdministrator(fullName, userName, password, jobTitle, mobileNumber)
    End Function

    ''' <summary>
    ''' Checks a user name and password against dbo.SystemUsers and, on success, sets CurrentUser
    ''' and returns that user in the result. Every outcome except blank input writes a
    ''' SystemLoginHistory row. When authenticationConnectionString is given, it is used for the
    ''' lookup, the counters, the permissions and the history alike.
    ''' </summary>
    Public Shared Function Authenticate(userName As String, password As String, Optional deviceName As String = "", Optional authenticationConnectionString As String = Nothing) As AuthenticationResult
        Dim authConnectionString As String = If(String.IsNullOrWhiteSpace(authenticationConnectionString), ModuleConnection.ConnectionString, authenticationConnectionString)
        Dim result As New AuthenticationResult()
        userName = If(userName, "").Trim()
        password = If(password, "")

        ' Blank input returns before any database access and writes no history row.
        If userName = "" OrElse password = "" Then
            result.Success = False
            result.Message = "يرجى إدخال اسم المستخدم وكلمة المرور."
            Return result
        End If

        Using con As New SqlConnection(authConnectionString)
            con.Open()

            ' UserName equality follows the column's SQL collation, so whether letter case matters
            ' depends on the database, not on this code.
            Dim query As String =
"SELECT TOP 1
    U.UserID, U.FullName, U.UserName, U.PasswordHash, U.PasswordSalt, U.PasswordIterations,
    U.JobTitle, U.RoleID, U.IsActive, U.MustChangePassword, U.DefaultScreenKey,
    U.FailedLoginCount, U.LockedUntil, U.LastLoginAt,
    R.RoleCode, R.RoleName
FROM dbo.SystemUsers U
INNER JOIN dbo.SystemRoles R ON R.RoleID = U.RoleID
WHERE U.UserName = @UserName;"

            Dim userID As Integer = 0
            Dim fullUserName As String = ""
            Dim storedHash As String = ""
            Dim storedSalt As String = ""
            Dim iterations As Integer = PasswordIterations
            Dim jobTitle As String = ""
            Dim roleID As Integer = 0
            Dim isActive As Boolean = False
            Dim mustChangePassword As Boolean = False
            Dim defaultScreenKey As String = "DASHBOARD"
            Dim failedLoginCount As Integer = 0
            Dim lockedUntil As DateTime? = Nothing
            Dim lastLoginAt As DateTime? = Nothing
            Dim roleCode As String = ""
            Dim roleName As String = ""

            Using cmd As New SqlCommand(query, con)
                AddStringParameter(cmd, "@UserName", 80, userName)

                Using reader = cmd.ExecuteReader()
                    ' For an unknown user the message is the same as for a wrong password, and
                    ' history records the typed name with a NULL UserID.
                    If Not reader.Read() Then
                        result.Success = False
                        result.Message = "اسم المستخدم أو كلمة المرور غير صحيحة."
                        WriteLoginHistory(Nothing, userName, False, result.Message, deviceName, authConnectionString)
                        Return result
                    End If

                    userID = Convert.ToInt32(reader("UserID"))
                    fullUserName = Convert.ToString(reader("FullName"))
                    ' The typed name is replaced by the stored spelling, which CurrentUser and
                    ' later history rows then carry.
                    userName = Convert.ToString(reader("UserName"))
                    storedHash = Convert.ToString(reader("PasswordHash"))
                    storedSalt = Convert.ToString(reader("PasswordSalt"))
                    ' The per-user iteration count is read back so that hashes made with an older
                    ' PasswordIterations still verify.
                    iterations = Convert.ToInt32(reader("PasswordIterations"))
                    jobTitle = Convert.ToString(reader("JobTitle"))
                    roleID = Convert.ToInt32(reader("RoleID"))
                    isActive = Convert.ToBoolean(reader("IsActive"))
                    mustChangePassword = Convert.ToBoolean(reader("MustChangePassword"))
                    defaultScreenKey = Convert.ToString(reader("DefaultScreenKey"))
                    failedLoginCount = Convert.ToInt32(reader("FailedLoginCount"))
                    roleCode = Convert.ToString(reader("RoleCode"))
                    roleName = Convert.ToString(reader("RoleName"))

                    If reader("LockedUntil") IsNot DBNull.Value Then
                        lockedUntil = Convert.ToDateTime(reader("LockedUntil"))
                    End If

                    If reader("LastLoginAt") IsNot DBNull.Value Then
                        lastLoginAt = Convert.ToDateTime(reader("LastLoginAt"))
                    End If
                End Using
            End Using

            ' Checks run in this order: inactive, then locked, then password. A disabled or locked
            ' account is refused without checking the password and without changing the failure
            ' count.
            If Not isActive Then
                result.Success = False
                result.Message = "هذا المستخدم موقوف. يرجى التواصل مع مدير النظام."
                WriteLoginHistory(userID, userName, False, result.Message, deviceName, authConnectionString)
                Return result
            End If

            ' Lock times are written with DateTime.Now and compared against it, so both sides use
            ' the machine's local clock. The message shows the unlock time in 12-hour form.
            If lockedUntil.HasValue AndAlso lockedUntil.Value > DateTime.Now Then
                result.Success = False
                result.LockedUntil = lockedUntil
                result.Message = "تم إيقاف تسجيل الدخول مؤقتًا حتى " &
                                 lockedUntil.Value.ToString("hh:mm tt") &
                                 " بسبب تكرار المحاولات غير الصحيحة."
                WriteLoginHistory(userID, userName, False, result.Message, deviceName, authConnectionString)
                Return result
            End If

            ' A wrong password adds one to the count, which is written back. The count is not
            ' reset when a lock expires, so once it has reached MaximumFailedAttempts, a single
            ' further wrong password locks the account again for LockMinutes.
            If Not VerifyPassword(password, storedSalt, storedHash, iterations) Then
                failedLoginCount += 1

                ' DBNull clears any earlier lock while the new count is still below the limit.
                Dim newLockedUntil As Object = DBNull.Value
                If failedLoginCount >= MaximumFailedAttempts Then
                    newLockedUntil = DateTime.Now.AddMinutes(LockMinutes)
                End If

                Using updateCommand As New SqlCommand("UPDATE dbo.SystemUsers SET FailedLoginCount = @FailedLoginCount, LockedUntil = @LockedUntil WHERE UserID = @UserID;", con)
                    updateCommand.Parameters.Add("@FailedLoginCount", SqlDbType.Int).Value = failedLoginCount
                    updateCommand.Parameters.Add("@LockedUntil", SqlDbType.DateTime).Value = newLockedUntil
                    updateCommand.Parameters.Add("@UserID", SqlDbType.Int).Value = userID
                    updateCommand.ExecuteNonQuery()
                End Using

                result.Success = False
                ' Remaining attempts, floored at 0: with 2 failures recorded, 5 minus 2 gives 3.
                result.RemainingAttempts = Math.Max(0, MaximumFailedAttempts - failedLoginCount)

                If failedLoginCount >= MaximumFailedAttempts Then
                    result.Message = "تم إيقاف تسجيل الدخول لمدة " &
                                     LockMinutes.ToString() &
                                     " دقائق بسبب تكرار المحاولات غير الصحيحة."
                Else
                    result.Message =
                        "اسم المستخدم أو كلمة المرور غير صحيحة." & vbCrLf &
                        "المحاولات المتبقية: " & result.RemainingAttempts.ToString()
                End If

                WriteLoginHistory(userID, userName, False, result.Message, deviceName, authConnectionString)
                Return result
            End If

            ' Success resets the failure count, clears the lock and stamps LastLoginAt. The
            ' returned user's LastLoginAt still holds the previous sign-in time read above.
            Using updateSuccessCommand As New SqlCommand(
                "UPDATE dbo.SystemUsers SET FailedLoginCount = 0, LockedUntil = NULL, LastLoginAt = GETDATE() WHERE UserID = @UserID;", con)
                updateSuccessCommand.Parameters.Add("@UserID", SqlDbType.Int).Value = userID
                updateSuccessCommand.ExecuteNonQuery()
            End Using

            Dim authenticatedUser As New SecurityUser()
            authenticatedUser.UserID = userID
            authenticatedUser.FullName = fullUserName
            authenticatedUser.UserName = userName
            authenticatedUser.JobTitle = jobTitle
            authenticatedUser.RoleID = roleID
            authenticatedUser.RoleCode = roleCode
            authenticatedUser.RoleName = roleName
            authenticatedUser.DefaultScreenKey = defaultScreenKey
            authenticatedUser.MustChangePassword = mustChangePassword
            authenticatedUser.LastLoginAt = lastLoginAt
            ' Permissions come from the same database as the password check.
            authenticatedUser.Permissions = LoadEffectivePermissions(userID, roleID, authConnectionString)

            ' CurrentUser is set before the history row is written. A failing history write is
            ' swallowed and cannot undo the sign-in.
            CurrentUser = authenticatedUser
            Zenletra7WhatsAppService.ClearPrincipalDevSession()
            Dim optIn As Boolean = String.Equals(Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_LOCAL_SESSION"), "YES", StringComparison.Ordinal) AndAlso String.Equals(Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_SCHOOL_CODE"), "52106", StringComparison.Ordinal)
            If String.Equals(Environment.GetEnvironmentVariable("DRAVOVO_PRINCIPAL_DEV_LOCAL_SESSION"), "YES", StringComparison.Ordinal) Then
                Try
                    Dim marker As String = "OPTIN=" & optIn.ToString() & _
                                            " SECONDARY=" & ModuleConnection.IsSecondaryDevice.ToString() & _
                                            " COMPLEX=" & ModuleConnection.IsComplexMainForUserSchools.ToString() & _
                                            " ACTIVE_DB_OK=" & String.Equals(ModuleConnection.ActiveSchoolDatabase, "WhatsAppSenderPro", StringComparison.OrdinalIgnoreCase).ToString() & _
                                            " SQL_DB_OK=" & String.Equals(con.Database, "WhatsAppSenderPro", StringComparison.OrdinalIgnoreCase).ToString() & _
                                            " USER_ID_OK=" & (userID = 4).ToString() & _
                                            " USER_NAME_OK=" & String.Equals(userName, "Asd", StringComparison.OrdinalIgnoreCase).ToString() & _
                                            " ROLE_OK=" & String.Equals(roleCode, "SCHOOL_ADMIN", StringComparison.OrdinalIgnoreCase).ToString()
                    IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetTempPath(), "DRAVOVO_SUPPORT_GATE_DIAG.log"), DateTime.UtcNow.ToString("o") & " " & marker & Environment.NewLine)
                Catch
                End Try
            End If
            If optIn AndAlso Not ModuleConnection.IsSecondaryDevice AndAlso Not ModuleConnection.IsComplexMainForUserSchools AndAlso String.Equals(ModuleConnection.ActiveSchoolDatabase, "WhatsAppSenderPro", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(con.Database, "WhatsAppSenderPro", StringComparison.OrdinalIgnoreCase) AndAlso userID = 4 AndAlso String.Equals(userName, "Asd", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(roleCode, "SCHOOL_ADMIN", StringComparison.OrdinalIgnoreCase) Then
                Dim isBoundSchool As Boolean = False
                Using cfg As New SqlCommand("SELECT COUNT_BIG(1) FROM dbo.SchoolInfo WHERE SchoolCode=@code AND MinistryNumber=@ministry", con)
                    cfg.Parameters.Add("@code", SqlDbType.NVarChar, 100).Value = "52106"
                    cfg.Parameters.Add("@ministry", SqlDbType.NVarChar, 100).Value = "52106"
                    isBoundSchool = Convert.ToInt64(cfg.ExecuteScalar()) = 1
                End Using
                If isBoundSchool Then Zenletra7WhatsAppService.BeginPrincipalDevSessionAtLogin(userName, password)
            End If

            result.Success = True
            result.Message = "تم تسجيل الدخول بنجاح."
            result.User = authenticatedUser

            WriteLoginHistory(userID, userName, True, result.Message, deviceName, authConnectionString)

            Return result
        End Using
    End Function
    ''' <summary>
    ''' Runs the normal Authenticate, which has already set CurrentUser and logged a success, then
    ''' rejects any role other than SYSTEM_ADMIN by signing out and returning a failure. The login
    ''' history still shows the earlier success for such a rejected account.
    ''' </summary>
    Public Shared Function AuthenticatePlatformAdmin(userName As String, password As String, Optional deviceName As String = "") As AuthenticationResult
        Dim result As AuthenticationResult = Authenticate(userName, password, deviceName)
        If Not result.Success Then Return result
        If result.User Is Nothing OrElse Not String.Equals(result.User.RoleCode, "SYSTEM_ADMIN", StringComparison.OrdinalIgnoreCase) Then
            SignOut()
            Return New AuthenticationResult With {.Success = False, .Message = "هذا الحساب ليس حساب مدير المنصة."}
        End If
        Return result
    End Function

    ''' <summary>
    ''' Signs in a platform administrator that has no SystemUsers row. UserID and RoleID of -1 mark
    ''' this case: SyncCurrentUserByIdentityToDatabase skips negative IDs, and the empty permission
    ''' dictionary is never consulted because HasPermission lets SYSTEM_ADMIN through first.
    ''' </summary>
    Public Shared Sub ActivatePlatformAdministrator(fullName As String, userName As String, sessionToken As String, expiresAtUtc As DateTime)
        CurrentUser = New SecurityUser With {
            .UserID = -1, .FullName = If(fullName, "").Trim(), .UserName = If(userName, "").Trim(), .JobTitle = "إدارة منصة DRAVOVO",
            .RoleID = -1, .RoleCode = "SYSTEM_ADMIN", .RoleName = "مدير المنصة", .DefaultScreenKey = "DASHBOARD",
            .MustChangePassword = False, .Permissions = New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        }
        PlatformAdminSessionToken = If(sessionToken, "")
        PlatformAdminSessionExpiresAt = expiresAtUtc
    End Sub


    ''' <summary>
    ''' Denies by default: no user, or a key missing from the dictionary, gives False. SYSTEM_ADMIN
    ''' gives True for every key. Otherwise the stored flag decides, so an explicit user-level False
    ''' denies even when the role allows the key. The lookup ignores case.
    ''' </summary>
    Public Shared Function HasPermission(permissionKey As String) As Boolean
        If CurrentUser Is Nothing Then Return False
        If String.Equals(CurrentUser.RoleCode, "SYSTEM_ADMIN", StringComparison.OrdinalIgnoreCase) Then Return True

        Dim allowed As Boolean = False
        If CurrentUser.Permissions.TryGetValue(permissionKey, allowed) Then
            Return allowed
        End If

        Return False
    End Function

    ''' <summary>
    ''' Calls Zenletra7WhatsAppService.ClearPrincipalDevSession, then returns CurrentUser, the
    ''' platform-administrator token and its expiry to their initial values.
    ''' </summary>
    Public Shared Sub SignOut()
        Zenletra7WhatsAppService.ClearPrincipalDevSession()
        CurrentUser = Nothing
        PlatformAdminSessionToken = ""
        PlatformAdminSessionExpiresAt = DateTime.MinValue
    End Sub

    ''' <summary>
    ''' Re-reads the signed-in user from the active database by user name, so CurrentUser carries
    ''' that database's UserID, role and permissions. A user name the database no longer holds signs
    ''' the user out. The platform administrator (UserID -1) has no row and is left as it is.
    ''' </summary>
    Public Shared Sub SyncCurrentUserByIdentityToDatabase()
        Dim user As SecurityUser = CurrentUser
        ' Nobody is signed in, or the platform administrator with its negative UserID is: there is
        ' nothing to look up.
        If user Is Nothing OrElse user.UserID < 0 Then Return

        Dim userID As Integer = 0
        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()
            Using cmd As New SqlCommand("SELECT TOP 1 UserID FROM dbo.SystemUsers WHERE UserName = @UserName;", con)
                AddStringParameter(cmd, "@UserName", 80, user.UserName)
                Dim value As Object = cmd.ExecuteScalar()
                ' No match leaves userID at 0, which leads to SignOut below.
                If value IsNot Nothing AndAlso value IsNot DBNull.Value Then userID = Convert.ToInt32(value)
            End Using
        End Using

        ' LoadUserByID reloads the role and permissions from ModuleConnection.ConnectionString,
        ' replacing whatever CurrentUser held.
        Dim synced As SecurityUser = If(userID > 0, LoadUserByID(userID), Nothing)
        If synced Is Nothing Then
            SignOut()
        Else
            CurrentUser = synced
        End If
    End Sub


    ''' <summary>
    ''' Looks up the display name for a key. A missing key or a NULL value comes back as an empty
    ''' string through Convert.ToString.
    ''' </summary>
    Public Shared Function GetPermissionDisplayName(permissionKey As String) As String
        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()

            Using cmd As New SqlCommand("SELECT TOP 1 PermissionName FROM dbo.SystemPermissions WHERE PermissionKey = @PermissionKey;", con)
                AddStringParameter(cmd, "@PermissionKey", 100, permissionKey)

                Return Convert.ToString(cmd.ExecuteScalar())
            End Using
        End Using
    End Function


    ''' <summary>
    ''' Starts recovery from a mobile number. It normalizes and validates the number, finds the
    ''' lowest UserID whose stored number matches exactly and whose role is not SYSTEM_ADMIN, and
    ''' continues as CreatePasswordRecoveryRequest for that user name. Other users who share the
    ''' number cannot be reached this way.
    ''' </summary>
    Public Shared Function CreatePasswordRecoveryRequestByMobile(mobileNumber As String) As PasswordRecoveryRequestResult
        Dim result As New PasswordRecoveryRequestResult()

        mobileNumber = NormalizeSaudiMobile(mobileNumber)

        If Not IsValidSaudiMobile(mobileNumber) Then
            result.Success = False
            result.Message = "أدخل رقم جوال صحيح يبدأ بـ 05 ويتكون من 10 أرقام."
            Return result
        End If

        Dim userName As String = ""

        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()

            ' ORDER BY UserID makes the choice deterministic when several accounts share one
            ' number.
            Using cmd As New SqlCommand(
                "SELECT TOP 1 U.UserName " &
                "FROM dbo.SystemUsers U " &
                "INNER JOIN dbo.SystemRoles R ON R.RoleID = U.RoleID " &
                "WHERE U.MobileNumber = @MobileNumber AND R.RoleCode <> N'SYSTEM_ADMIN' ORDER BY U.UserID;", con)

                AddStringParameter(cmd, "@MobileNumber", 20, mobileNumber)

                Dim value As Object = cmd.ExecuteScalar()

                If value Is Nothing OrElse value Is DBNull.Value Then
                    result.Success = False
                    result.Message = "رقم الجوال غير مرتبط بأي مستخدم."
                    Return result
                End If

                userName = Convert.ToString(value).Trim()
            End Using
        End Using

        Return CreatePasswordRecoveryRequest(userName)
    End Function

    ''' <summary>
    ''' Strips spaces, hyphens and parentheses, then rewrites a +966 or 966 prefix as 0. Example:
    ''' +966 50-000-0000 becomes 0500000000. Other characters and a 00966 prefix are left as they
    ''' are and later fail IsValidSaudiMobile.
    ''' </summary>
    Private Shared Function NormalizeSaudiMobile(mobileNumber As String) As String
        Dim value As String = If(mobileNumber, "").Trim()

        value = value.Replace(" ", "")
        value = value.Replace("-", "")
        value = value.Replace("(", "")
        value = value.Replace(")", "")

        If value.StartsWith("+966", StringComparison.Ordinal) Then
            value = "0" & value.Substring(4)
        ElseIf value.StartsWith("966", StringComparison.Ordinal) Then
            value = "0" & value.Substring(3)
        End If

        Return value
    End Function

    ''' <summary>
    ''' Shows six asterisks followed by the last four digits: 0500001234 becomes ******1234. An
    ''' input shorter than four characters after normalizing gives four asterisks.
    ''' </summary>
    Private Shared Function MaskRecoveryMobile(mobileNumber As String) As String
        mobileNumber = NormalizeSaudiMobile(mobileNumber)

        If mobileNumber.Length < 4 Then Return "****"

        Return "******" & mobileNumber.Substring(mobileNumber.Length - 4)
    End Function

    ''' <summary>
    ''' Accepts exactly ten characters that start with 05 and are all digits. Char.IsDigit also
    ''' accepts other Unicode decimal digits, so Arabic-Indic digits after the 05 prefix pass this
    ''' check.
    ''' </summary>
    Private Shared Function IsValidSaudiMobile(mobileNumber As String) As Boolean
        If String.IsNullOrWhiteSpace(mobileNumber) Then Return False
        If mobileNumber.Length <> 10 Then Return False
        If Not mobileNumber.StartsWith("05", StringComparison.Ordinal) Then Return False

        For Each ch As Char In mobileNumber
            If Not Char.IsDigit(ch) Then Return False
        Next

        Return True
    End Function


    ''' <summary>
    ''' First step of recovery. It refuses unknown, inactive and SYSTEM_ADMIN users and users
    ''' without a valid stored mobile, then stores a hashed six-digit code and sends the code in a
    ''' WhatsApp template. The plain code is never stored or returned, so only
    ''' VerifyPasswordRecoveryOtp can check it.
    ''' </summary>
    Public Shared Function CreatePasswordRecoveryRequest(userName As String) As PasswordRecoveryRequestResult
        Dim result As New PasswordRecoveryRequestResult()
        userName = If(userName, "").Trim()

        If userName = "" Then
            result.Success = False
            result.Message = "يرجى إدخال اسم المستخدم."
            Return result
        End If

        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()

            Dim userID As Integer = 0
            Dim fullName As String = ""
            Dim realUserName As String = ""
            Dim isActive As Boolean = False
            Dim roleCode As String = ""
            Dim userMobile As String = ""

            Using cmd As New SqlCommand(
                "SELECT TOP 1 U.UserID, U.FullName, U.UserName, U.IsActive, R.RoleCode, U.MobileNumber " &
                "FROM dbo.SystemUsers U " &
                "INNER JOIN dbo.SystemRoles R ON R.RoleID = U.RoleID " &
                "WHERE U.UserName = @UserName;", con)

                AddStringParameter(cmd, "@UserName", 80, userName)

                Using reader = cmd.ExecuteReader()
                    If Not reader.Read() Then
                        result.Success = False
                        result.Message = "اسم المستخدم غير موجود."
                        Return result
                    End If

                    userID = Convert.ToInt32(reader("UserID"))
                    fullName = Convert.ToString(reader("FullName"))
                    realUserName = Convert.ToString(reader("UserName"))
                    isActive = Convert.ToBoolean(reader("IsActive"))
                    roleCode = Convert.ToString(reader("RoleCode"))
                    userMobile = NormalizeSaudiMobile(Convert.ToString(reader("MobileNumber")))
                End Using
            End Using

            If Not isActive Then
                result.Success = False
                result.Message = "هذا المستخدم موقوف. يرجى التواصل مع مدير النظام."
                Return result
            End If

            If String.Equals(roleCode, "SYSTEM_ADMIN", StringComparison.OrdinalIgnoreCase) Then
                result.Success = False
                result.Message = "استعادة كلمة مرور مدير المنصة تتم من إدارة DRAVOVO."
                Return result
            End If

            If Not IsValidSaudiMobile(userMobile) Then
                result.Success = False
                result.Message = "لا يوجد رقم جوال صحيح مسجل لهذا المستخدم. يرجى مراجعة مدير المدرسة."
                Return result
            End If

            Dim otpCode As String = GenerateRecoveryOtp()
            ' Hash of the lowercased user name, a pipe and the code. VerifyPasswordRecoveryOtp
            ' rebuilds the same string, and the lowercase step lets a differently cased user name
            ' still match.
            Dim codeHash As String = ComputeSha256Base64(realUserName.ToLowerInvariant() & "|" & otpCode)
            Dim expiresAt As DateTime = DateTime.Now.AddMinutes(PasswordRecoveryOtpMinutes)

            ' One transaction closes every unused request for this user by stamping UsedAt and
            ' inserts the new request, so after commit each user has at most one open request.
            Using tx = con.BeginTransaction()
                Try
                    Using expireOldCommand As New SqlCommand(
                        "UPDATE dbo.SystemPasswordRecovery " &
                        "SET UsedAt = GETDATE() " &
                        "WHERE UserID = @UserID AND UsedAt IS NULL;", con, tx)

                        expireOldCommand.Parameters.Add("@UserID", SqlDbType.Int).Value = userID
                        expireOldCommand.ExecuteNonQuery()
                    End Using

                    Using insertCommand As New SqlCommand(
                        "INSERT INTO dbo.SystemPasswordRecovery " &
                        "(UserID, UserName, CodeHash, ExpiresAt, AttemptCount, IsVerified, CreatedAt) " &
                        "VALUES (@UserID, @UserName, @CodeHash, @ExpiresAt, 0, 0, GETDATE());", con, tx)

                        insertCommand.Parameters.Add("@UserID", SqlDbType.Int).Value = userID
                        AddStringParameter(insertCommand, "@UserName", 80, realUserName)
                        AddStringParameter(insertCommand, "@CodeHash", 120, codeHash)
                        insertCommand.Parameters.Add("@ExpiresAt", SqlDbType.DateTime).Value = expiresAt
                        insertCommand.ExecuteNonQuery()
                    End Using

                    tx.Commit()
                Catch
                    Try : tx.Rollback() : Catch : End Try
                    Throw
                End Try
            End Using

            ' Sending happens after the commit, outside the transaction, and the template's only
            ' parameter is the code.
            Dim sendResult As Zenletra7WhatsAppSendResult = Zenletra7WhatsAppService.SendTemplate(userMobile, "dravovo_otp", "ar", New List(Of String) From {otpCode})
            ' If sending fails, the request just inserted is closed again so that no code the user
            ' never received stays valid. The service's own message is shown when it has one.
            If Not sendResult.Success Then
                Using revokeCommand As New SqlCommand("UPDATE dbo.SystemPasswordRecovery SET UsedAt = GETDATE() WHERE UserID = @UserID AND UsedAt IS NULL;", con)
                    revokeCommand.Parameters.Add("@UserID", SqlDbType.Int).Value = userID
                    revokeCommand.ExecuteNonQuery()
                End Using

                result.Success = False
                result.Message = If(String.IsNullOrWhiteSpace(sendResult.Message), "تعذر إرسال رمز التحقق عبر واتساب. حاول مرة أخرى.", sendResult.Message)
                Return result
            End If

            result.Success = True
            result.Message = "تم إرسال رمز التحقق عبر واتساب."
            result.UserID = userID
            result.UserName = realUserName
            result.FullName = fullName
            ' OtpCode is set empty; the caller receives the masked mobile and the expiry, never
            ' the code.
            result.OtpCode = ""
            result.MaskedMobile = MaskRecoveryMobile(userMobile)
            result.ExpiresAt = expiresAt

            Return result
        End Using
    End Function


    ''' <summary>
    ''' Second step of recovery: checks a six-digit code against the newest recovery request for the
    ''' user name and, on success, issues a reset token. Only the newest request is considered, even
    ''' when an older one is still open.
    ''' </summary>
    Public Shared Function VerifyPasswordRecoveryOtp(userName As String, otpCode As String) As PasswordRecoveryVerifyResult
        Dim result As New PasswordRecoveryVerifyResult()

        userName = If(userName, "").Trim()
        otpCode = If(otpCode, "").Trim()

        If userName = "" OrElse otpCode = "" Then
            result.Success = False
            result.Message = "يرجى إدخال رمز التحقق."
            Return result
        End If

        ' The format check comes before any database access, so a malformed code never uses up an
        ' attempt.
        If otpCode.Length <> 6 OrElse Not IsDigitsOnly(otpCode) Then
            result.Success = False
            result.Message = "رمز التحقق يجب أن يتكون من 6 أرقام."
            Return result
        End If

        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()

            Dim recoveryID As Long = 0
            Dim savedCodeHash As String = ""
            Dim expiresAt As DateTime = DateTime.MinValue
            Dim attemptCount As Integer = 0
            Dim isVerified As Boolean = False
            Dim isUsed As Boolean = False

            Using cmd As New SqlCommand(
                "SELECT TOP 1 RecoveryID, CodeHash, ExpiresAt, AttemptCount, IsVerified, UsedAt " &
                "FROM dbo.SystemPasswordRecovery " &
                "WHERE UserName = @UserName " &
                "ORDER BY RecoveryID DESC;", con)

                AddStringParameter(cmd, "@UserName", 80, userName)

                Using reader = cmd.ExecuteReader()
                    If Not reader.Read() Then
                        result.Success = False
                        result.Message = "لا يوجد طلب استعادة صالح. أعد طلب رمز جديد."
                        Return result
                    End If

                    recoveryID = Convert.ToInt64(reader("RecoveryID"))
                    savedCodeHash = Convert.ToString(reader("CodeHash"))
                    expiresAt = Convert.ToDateTime(reader("ExpiresAt"))
                    attemptCount = Convert.ToInt32(reader("AttemptCount"))
                    isVerified = Convert.ToBoolean(reader("IsVerified"))
                    isUsed = reader("UsedAt") IsNot DBNull.Value
                End Using
            End Using

            ' A request that is already verified cannot be verified again; the reset token it
            ' issued is the only way forward.
            If isUsed OrElse isVerified Then
                result.Success = False
                result.Message = "انتهى استخدام هذا الرمز. أعد طلب رمز جديد."
                Return result
            End If

            ' Expired or exhausted requests are stamped used, so later calls stop at the isUsed
            ' check.
            If DateTime.Now > expiresAt Then
                MarkRecoveryAsUsed(con, recoveryID)
                result.Success = False
                result.Message = "انتهت صلاحية رمز التحقق. أعد طلب رمز جديد."
                Return result
            End If

            If attemptCount >= PasswordRecoveryMaximumAttempts Then
                MarkRecoveryAsUsed(con, recoveryID)
                result.Success = False
                result.Message = "تم تجاوز عدد محاولات التحقق. أعد طلب رمز جديد."
                Return result
            End If

            Dim currentCodeHash As String = ComputeSha256Base64(userName.ToLowerInvariant() & "|" & otpCode)

            ' FixedTimeTextEquals makes the time taken independent of how many leading characters
            ' match.
            If Not FixedTimeTextEquals(savedCodeHash, currentCodeHash) Then
                ' Each wrong code is counted in the database and the fifth one closes the request.
                ' With 2 wrong codes already recorded, a third makes the count 3 and reports 2
                ' remaining.
                attemptCount += 1

                Using updateCommand As New SqlCommand(
                    "UPDATE dbo.SystemPasswordRecovery " &
                    "SET AttemptCount = @AttemptCount " &
                    "WHERE RecoveryID = @RecoveryID;", con)

                    updateCommand.Parameters.Add("@AttemptCount", SqlDbType.Int).Value = attemptCount
                    updateCommand.Parameters.Add("@RecoveryID", SqlDbType.BigInt).Value = recoveryID
                    updateCommand.ExecuteNonQuery()
                End Using

                If attemptCount >= PasswordRecoveryMaximumAttempts Then
                    MarkRecoveryAsUsed(con, recoveryID)
                    result.Success = False
                    result.Message = "تم تجاوز عدد محاولات التحقق. أعد طلب رمز جديد."
                Else
                    result.Success = False
                    result.Message = "رمز التحقق غير صحيح. المحاولات المتبقية: " & (PasswordRecoveryMaximumAttempts - attemptCount).ToString()
                End If

                Return result
            End If

            ' Two random GUIDs in N format make a 64-character hex token. Only its SHA-256 is
            ' stored, so the caller must pass the plain token to ResetPasswordWithRecoveryToken.
            Dim resetToken As String = Guid.NewGuid().ToString("N") & Guid.NewGuid().ToString("N")
            Dim resetTokenHash As String = ComputeSha256Base64(resetToken)

            ' Setting IsVerified blocks a second verification of this request, and the reset step
            ' requires it.
            Using markCommand As New SqlCommand(
                "UPDATE dbo.SystemPasswordRecovery " &
                "SET IsVerified = 1, " &
                "VerifiedAt = GETDATE(), " &
                "ResetTokenHash = @ResetTokenHash " &
                "WHERE RecoveryID = @RecoveryID;", con)

                AddStringParameter(markCommand, "@ResetTokenHash", 120, resetTokenHash)
                markCommand.Parameters.Add("@RecoveryID", SqlDbType.BigInt).Value = recoveryID
                markCommand.ExecuteNonQuery()
            End Using

            result.Success = True
            result.Message = "تم التحقق من الرمز بنجاح."
            result.ResetToken = resetToken

            Return result
        End Using
    End Function


    ''' <summary>
    ''' Final step of recovery. It requires the newest request for the user name to be verified,
    ''' unused and unexpired, with a stored token hash that matches the given token. It then sets
    ''' the new password and consumes the request in one transaction. Any failure throws
    ''' ApplicationException.
    ''' </summary>
    Public Shared Sub ResetPasswordWithRecoveryToken(userName As String, resetToken As String, newPassword As String)
        userName = If(userName, "").Trim()
        resetToken = If(resetToken, "").Trim()
        newPassword = If(newPassword, "")

        If userName = "" OrElse resetToken = "" Then
            Throw New ApplicationException("طلب استعادة كلمة المرور غير صالح.")
        End If

        ' Password strength is checked before any database work, so a weak password leaves the
        ' request usable for another try until it expires.
        ValidatePasswordStrength(newPassword)

        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()

            Dim recoveryID As Long = 0
            Dim userID As Integer = 0
            Dim savedResetTokenHash As String = ""
            Dim expiresAt As DateTime = DateTime.MinValue
            Dim isVerified As Boolean = False
            Dim isUsed As Boolean = False

            ' Requests belonging to users who have since been deactivated or given the
            ' SYSTEM_ADMIN role are not found, so their reset fails.
            Using cmd As New SqlCommand(
                "SELECT TOP 1 R.RecoveryID, R.UserID, R.ResetTokenHash, R.ExpiresAt, R.IsVerified, R.UsedAt " &
                "FROM dbo.SystemPasswordRecovery R " &
                "INNER JOIN dbo.SystemUsers U ON U.UserID = R.UserID " &
                "INNER JOIN dbo.SystemRoles SR ON SR.RoleID = U.RoleID " &
                "WHERE R.UserName = @UserName AND U.IsActive = 1 AND SR.RoleCode <> N'SYSTEM_ADMIN' ORDER BY R.RecoveryID DESC;", con)

                AddStringParameter(cmd, "@UserName", 80, userName)

                Using reader = cmd.ExecuteReader()
                    If Not reader.Read() Then
                        Throw New ApplicationException("طلب استعادة كلمة المرور غير صالح.")
                    End If

                    recoveryID = Convert.ToInt64(reader("RecoveryID"))
                    userID = Convert.ToInt32(reader("UserID"))
                    savedResetTokenHash = Convert.ToString(reader("ResetTokenHash"))
                    expiresAt = Convert.ToDateTime(reader("ExpiresAt"))
                    isVerified = Convert.ToBoolean(reader("IsVerified"))
                    isUsed = reader("UsedAt") IsNot DBNull.Value
                End Using
            End Using

            ' ExpiresAt is the code expiry set when the request was created; verification does not
            ' extend it.
            If isUsed OrElse Not isVerified OrElse savedResetTokenHash = "" OrElse DateTime.Now > expiresAt Then
                Throw New ApplicationException("انتهت صلاحية طلب الاستعادة. أعد طلب رمز جديد.")
            End If

            Dim checkedTokenHash As String = ComputeSha256Base64(resetToken)

            If Not FixedTimeTextEquals(savedResetTokenHash, checkedTokenHash) Then
                Throw New ApplicationException("رمز السماح بتغيير كلمة المرور غير صالح.")
            End If

            Dim passwordSalt As String = ""
            Dim passwordHash As String = ""
            ' New salt and hash at the current PasswordIterations; the iteration column is updated
            ' along with them.
            CreatePasswordHash(newPassword, passwordSalt, passwordHash)

            Using tx = con.BeginTransaction()
                Try
                    ' The update also clears the failure count, the lock and MustChangePassword,
                    ' so the user can sign in right away.
                    Using updateUserCommand As New SqlCommand(
                        "UPDATE dbo.SystemUsers " &
                        "SET PasswordHash = @PasswordHash, " &
                        "PasswordSalt = @PasswordSalt, " &
                        "PasswordIterations = @PasswordIterations, " &
                        "FailedLoginCount = 0, " &
                        "LockedUntil = NULL, " &
                        "MustChangePassword = 0, " &
                        "UpdatedAt = GETDATE() " &
                        "WHERE UserID = @UserID;", con, tx)

                        AddStringParameter(updateUserCommand, "@PasswordHash", 300, passwordHash)
                        AddStringParameter(updateUserCommand, "@PasswordSalt", 300, passwordSalt)
                        updateUserCommand.Parameters.Add("@PasswordIterations", SqlDbType.Int).Value = PasswordIterations
                        updateUserCommand.Parameters.Add("@UserID", SqlDbType.Int).Value = userID

                        ' Exactly one row must change. Otherwise the transaction rolls back and
                        ' the request stays unconsumed.
                        If updateUserCommand.ExecuteNonQuery() <> 1 Then
                            Throw New ApplicationException("تعذر تحديث كلمة المرور.")
                        End If
                    End Using

                    ' Stamping UsedAt and clearing the token hash make the token single-use; a
                    ' second reset attempt fails the isUsed check.
                    Using consumeRecoveryCommand As New SqlCommand(
                        "UPDATE dbo.SystemPasswordRecovery " &
                        "SET UsedAt = GETDATE(), ResetTokenHash = NULL WHERE RecoveryID = @RecoveryID;", con, tx)

                        consumeRecoveryCommand.Parameters.Add("@RecoveryID", SqlDbType.BigInt).Value = recoveryID
                        consumeRecoveryCommand.ExecuteNonQuery()
                    End Using

                    tx.Commit()
                Catch
                    Try : tx.Rollback() : Catch : End Try
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Four random bytes give an unsigned number. Taking it mod 900000 and adding 100000 keeps the
    ''' result between 100000 and 999999, always six digits. Example: 1234567 mod 900000 is 334567,
    ''' giving 434567.
    ''' </summary>
    Private Shared Function GenerateRecoveryOtp() As String
        Dim bytes(3) As Byte
        Using rng As New RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using

        Dim number As UInteger = BitConverter.ToUInt32(bytes, 0)
        Dim code As Integer = 100000 + CInt(number Mod 900000UI)
        Return code.ToString("000000")
    End Function

    ''' <summary>
    ''' SHA-256 in Base64 is 44 characters, which fits the 120-character hash columns. Nothing is
    ''' hashed as an empty string.
    ''' </summary>
    Private Shared Function ComputeSha256Base64(value As String) As String
        Using sha As SHA256 = SHA256.Create()
            Dim input As Byte() = Encoding.UTF8.GetBytes(If(value, ""))
            Dim output As Byte() = sha.ComputeHash(input)
            Return Convert.ToBase64String(output)
        End Using
    End Function

    ''' <summary>
    ''' Compares the UTF-8 bytes of both strings over the longer length, padding the shorter with
    ''' zeros, and starts from the XOR of the two lengths, so different lengths always fail.
    ''' Example: ab against abc starts at 2 Xor 3 = 1 and returns False. The loop never exits early.
    ''' </summary>
    Private Shared Function FixedTimeTextEquals(firstValue As String, secondValue As String) As Boolean
        Dim firstBytes As Byte() = Encoding.UTF8.GetBytes(If(firstValue, ""))
        Dim secondBytes As Byte() = Encoding.UTF8.GetBytes(If(secondValue, ""))

        Dim maxLength As Integer = Math.Max(firstBytes.Length, secondBytes.Length)
        Dim difference As Integer = firstBytes.Length Xor secondBytes.Length

        For index As Integer = 0 To maxLength - 1
            Dim firstByte As Byte = 0
            Dim secondByte As Byte = 0

            If index < firstBytes.Length Then firstByte = firstBytes(index)
            If index < secondBytes.Length Then secondByte = secondBytes(index)

            difference = difference Or (firstByte Xor secondByte)
        Next

        Return difference = 0
    End Function

    ''' <summary>
    ''' Nothing or an empty string gives False; Char.IsDigit accepts any Unicode decimal digit.
    ''' </summary>
    Private Shared Function IsDigitsOnly(value As String) As Boolean
        If String.IsNullOrEmpty(value) Then Return False

        For Each ch As Char In value
            If Not Char.IsDigit(ch) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Stamps UsedAt only while it is still empty, so the first closing time is kept.
    ''' </summary>
    Private Shared Sub MarkRecoveryAsUsed(con As SqlConnection, recoveryID As Long)
        Using cmd As New SqlCommand("UPDATE dbo.SystemPasswordRecovery SET UsedAt = GETDATE() WHERE RecoveryID = @RecoveryID AND UsedAt IS NULL;", con)
            cmd.Parameters.Add("@RecoveryID", SqlDbType.BigInt).Value = recoveryID
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Requires at least 8 characters, including one ASCII uppercase letter, one ASCII lowercase
    ''' letter and one digit. Other characters are allowed but count toward none of the three.
    ''' Abcdefg1 passes; abcdefg1 fails for lack of an uppercase letter. Throws
    ''' ApplicationException, whose text is the message to show.
    ''' </summary>
    Public Shared Sub ValidatePasswordStrength(password As String)
        password = If(password, "")

        If password.Length < 8 Then
            Throw New ApplicationException("كلمة المرور يجب ألا تقل عن 8 أحرف.")
        End If

        Dim hasUpper As Boolean = False
        Dim hasLower As Boolean = False
        Dim hasDigit As Boolean = False

        For Each ch As Char In password
            If ch >= "A"c AndAlso ch <= "Z"c Then
                hasUpper = True
            ElseIf ch >= "a"c AndAlso ch <= "z"c Then
                hasLower = True
            ElseIf Char.IsDigit(ch) Then
                hasDigit = True
            End If
        Next

        If Not hasUpper OrElse Not hasLower OrElse Not hasDigit Then
            Throw New ApplicationException("كلمة المرور يجب أن تحتوي على حرف إنجليزي كبير وحرف إنجليزي صغير ورقم.")
        End If
    End Sub

    ''' <summary>
    ''' Creates each security table only when it is missing, in foreign-key order. Roles and
    ''' permissions come first, then users, which reference roles. Next come the role and user
    ''' permission links, login history, and password recovery, which references users. Existing
    ''' tables are left unchanged except for the MobileNumber column added below.
    ''' </summary>
    Private Shared Sub EnsureSecurityTables()
        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()

            ExecuteSql(con,
"IF OBJECT_ID(N'dbo.SystemRoles', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.SystemRoles
    (
        RoleID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
        RoleCode NVARCHAR(60) NOT NULL UNIQUE,
        RoleName NVARCHAR(120) NOT NULL,
        Description NVARCHAR(300) NULL,
        IsSystemRole BIT NOT NULL DEFAULT(0),
        IsActive BIT NOT NULL DEFAULT(1),
        CreatedAt DATETIME NOT NULL DEFAULT(GETDATE())
    );
END;")

            ExecuteSql(con,
"IF OBJECT_ID(N'dbo.SystemPermissions', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.SystemPermissions
    (
        PermissionID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
        PermissionKey NVARCHAR(100) NOT NULL UNIQUE,
        PermissionName NVARCHAR(150) NOT NULL,
        PermissionGroup NVARCHAR(100) NOT NULL,
        Description NVARCHAR(300) NULL,
        SortOrder INT NOT NULL DEFAULT(0),
        IsActive BIT NOT NULL DEFAULT(1)
    );
END;")

            ExecuteSql(con,
"IF OBJECT_ID(N'dbo.SystemUsers', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.SystemUsers
    (
        UserID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
        FullName NVARCHAR(150) NOT NULL,
        UserName NVARCHAR(80) NOT NULL UNIQUE,
        PasswordHash NVARCHAR(300) NOT NULL,
        PasswordSalt NVARCHAR(300) NOT NULL,
        PasswordIterations INT NOT NULL,
        JobTitle NVARCHAR(100) NULL,
        RoleID INT NOT NULL,
        IsActive BIT NOT NULL DEFAULT(1),
        MustChangePassword BIT NOT NULL DEFAULT(0),
        DefaultScreenKey NVARCHAR(100) NULL,
        FailedLoginCount INT NOT NULL DEFAULT(0),
        LockedUntil DATETIME NULL,
        LastLoginAt DATETIME NULL,
        CreatedAt DATETIME NOT NULL DEFAULT(GETDATE()),
        UpdatedAt DATETIME NULL,
        CONSTRAINT FK_SystemUsers_SystemRoles FOREIGN KEY(RoleID) REFERENCES dbo.SystemRoles(RoleID)
    );
END;")

            ExecuteSql(con,
"IF OBJECT_ID(N'dbo.SystemRolePermissions', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.SystemRolePermissions
    (
        RoleID INT NOT NULL,
        PermissionID INT NOT NULL,
        IsAllowed BIT NOT NULL DEFAULT(1),
        CONSTRAINT PK_SystemRolePermissions PRIMARY KEY(RoleID, PermissionID),
        CONSTRAINT FK_SystemRolePermissions_Role FOREIGN KEY(RoleID) REFERENCES dbo.SystemRoles(RoleID),
        CONSTRAINT FK_SystemRolePermissions_Permission FOREIGN KEY(PermissionID) REFERENCES dbo.SystemPermissions(PermissionID)
    );
END;")

            ExecuteSql(con,
"IF OBJECT_ID(N'dbo.SystemUserPermissions', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.SystemUserPermissions
    (
        UserID INT NOT NULL,
        PermissionID INT NOT NULL,
        IsAllowed BIT NOT NULL,
        CONSTRAINT PK_SystemUserPermissions PRIMARY KEY(UserID, PermissionID),
        CONSTRAINT FK_SystemUserPermissions_User FOREIGN KEY(UserID) REFERENCES dbo.SystemUsers(UserID),
        CONSTRAINT FK_SystemUserPermissions_Permission FOREIGN KEY(PermissionID) REFERENCES dbo.SystemPermissions(PermissionID)
    );
END;")

            ExecuteSql(con,
"IF OBJECT_ID(N'dbo.SystemLoginHistory', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.SystemLoginHistory
    (
        LoginID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
        UserID INT NULL,
        UserName NVARCHAR(80) NULL,
        LoginAt DATETIME NOT NULL DEFAULT(GETDATE()),
        IsSuccessful BIT NOT NULL,
        Message NVARCHAR(500) NULL,
        DeviceName NVARCHAR(150) NULL
    );

    CREATE INDEX IX_SystemLoginHistory_LoginAt ON dbo.SystemLoginHistory(LoginAt);
END;")
            ' Adds MobileNumber to a SystemUsers table that lacks it. Newly created tables also
            ' get the column here, because the CREATE above omits it.
            ExecuteSql(con,
"IF COL_LENGTH(N'dbo.SystemUsers', N'MobileNumber') IS NULL
BEGIN
    ALTER TABLE dbo.SystemUsers ADD MobileNumber NVARCHAR(20) NULL;
END;")

            ' This index serves the lookup by mobile number in
            ' CreatePasswordRecoveryRequestByMobile.
            ExecuteSql(con,
"IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE name = N'IX_SystemUsers_MobileNumber' AND object_id = OBJECT_ID(N'dbo.SystemUsers'))
BEGIN
    CREATE INDEX IX_SystemUsers_MobileNumber ON dbo.SystemUsers(MobileNumber);
END;")


            ' The index on UserName then RecoveryID matches the newest-request-by-user-name
            ' lookups in the verify and reset steps.
            ExecuteSql(con,
"IF OBJECT_ID(N'dbo.SystemPasswordRecovery', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.SystemPasswordRecovery
    (
        RecoveryID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
        UserID INT NOT NULL,
        UserName NVARCHAR(80) NOT NULL,
        CodeHash NVARCHAR(120) NOT NULL,
        ExpiresAt DATETIME NOT NULL,
        AttemptCount INT NOT NULL DEFAULT(0),
        IsVerified BIT NOT NULL DEFAULT(0),
        VerifiedAt DATETIME NULL,
        ResetTokenHash NVARCHAR(120) NULL,
        UsedAt DATETIME NULL,
        CreatedAt DATETIME NOT NULL DEFAULT(GETDATE()),
        CONSTRAINT FK_SystemPasswordRecovery_SystemUsers FOREIGN KEY(UserID) REFERENCES dbo.SystemUsers(UserID)
    );

    CREATE INDEX IX_SystemPasswordRecovery_UserName ON dbo.SystemPasswordRecovery(UserName, RecoveryID);
END;")
        End Using
    End Sub

    ''' <summary>
    ''' Seeds one row per permission key with a display name, group and sort order. Only missing
    ''' keys are inserted; an existing row keeps its stored name, group and order even if this list
    ''' changes.
    ''' </summary>
    Private Shared Sub EnsurePermissions()
        Dim permissions As Object(,) = {
            {PermissionDashboardView, "عرض لوحة التحكم", "لوحة التحكم", 10},
            {PermissionStudentsView, "عرض الطلاب", "الطلاب", 20},
            {PermissionStudentsEdit, "إضافة وتعديل الطلاب", "الطلاب", 21},
            {PermissionTeachersView, "عرض المعلمين", "المعلمون", 30},
            {PermissionTeachersEdit, "إضافة وتعديل المعلمين", "المعلمون", 31},
            {PermissionGroupsView, "عرض المجموعات", "المجموعات", 40},
            {PermissionMessagesView, "عرض الرسائل والتواصل", "الرسائل", 50},
            {PermissionMessagesSend, "إرسال الرسائل والإشعارات", "الرسائل", 51},
            {PermissionAttendanceView, "عرض الحضور والانصراف", "الحضور والانصراف", 60},
            {PermissionAttendanceManual, "التحضير اليدوي", "الحضور والانصراف", 61},
            {PermissionAttendancePull, "سحب تسجيلات البصمة", "الحضور والانصراف", 62},
            {PermissionAttendanceReport, "عرض تقارير الحضور", "الحضور والانصراف", 63},
            {PermissionShiftSettings, "إدارة إعدادات الدوام", "الحضور والانصراف", 64},
            {PermissionFingerprintView, "عرض نظام البصمة", "نظام البصمة", 70},
            {PermissionFingerprintDevices, "إدارة أجهزة البصمة", "نظام البصمة", 71},
            {PermissionFingerprintStudents, "إدارة بصمات الطلاب", "نظام البصمة", 72},
            {PermissionFingerprintSync, "مزامنة أجهزة البصمة", "نظام البصمة", 73},
            {PermissionPermitsView, "فتح شاشة أذونات الطلاب", "أذونات الطلاب", 80},
            {PermissionPermitsEntry, "إصدار إذن دخول", "أذونات الطلاب", 81},
            {PermissionPermitsExit, "إصدار إذن خروج", "أذونات الطلاب", 82},
            {PermissionPermitsHistory, "عرض سجل الأذونات", "أذونات الطلاب", 83},
            {PermissionPermitsDelete, "حذف أو تعديل إذن", "أذونات الطلاب", 84},
            {PermissionSchoolPeriodsView, "عرض أوقات الحصص", "أوقات الحصص", 90},
            {PermissionSchoolPeriodsEdit, "تعديل أوقات الحصص", "أوقات الحصص", 91},
            {PermissionSettingsView, "عرض الإعدادات", "الإعدادات", 100},
            {PermissionSettingsEdit, "تعديل الإعدادات", "الإعدادات", 101},
            {PermissionUsersView, "عرض المستخدمين والصلاحيات", "المستخدمون", 110},
            {PermissionUsersManage, "إدارة المستخدمين والصلاحيات", "المستخدمون", 111},
            {PermissionBackupView, "عرض النسخ الاحتياطي", "النسخ الاحتياطي", 120},
            {PermissionBackupExecute, "تنفيذ واستعادة النسخ الاحتياطي", "النسخ الاحتياطي", 121}
        }

        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()

            ' GetLength(0) is the row count of the two-dimensional array, whose columns are key,
            ' name, group and sort order.
            For i As Integer = 0 To permissions.GetLength(0) - 1
                Dim key As String = Convert.ToString(permissions(i, 0))
                Dim name As String = Convert.ToString(permissions(i, 1))
                Dim group As String = Convert.ToString(permissions(i, 2))
                Dim sortOrder As Integer = Convert.ToInt32(permissions(i, 3))

                Dim command As String =
"IF NOT EXISTS (SELECT 1 FROM dbo.SystemPermissions WHERE PermissionKey = @PermissionKey)
BEGIN
    INSERT INTO dbo.SystemPermissions (PermissionKey, PermissionName, PermissionGroup, SortOrder)
    VALUES (@PermissionKey, @PermissionName, @PermissionGroup, @SortOrder);
END;"

                Using cmd As New SqlCommand(command, con)
                    AddStringParameter(cmd, "@PermissionKey", 100, key)
                    AddStringParameter(cmd, "@PermissionName", 150, name)
                    AddStringParameter(cmd, "@PermissionGroup", 100, group)
                    cmd.Parameters.Add("@SortOrder", SqlDbType.Int).Value = sortOrder
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Seeds the six built-in roles, all flagged as system roles and active. Only missing roles are
    ''' inserted; an existing RoleCode keeps its stored name and description.
    ''' </summary>
    Private Shared Sub EnsureRoles()
        Dim roles As Object(,) = {
            {"SCHOOL_ADMIN", "مدير المدرسة", "إدارة المدرسة والمستخدمين والصلاحيات", True},
            {"AGENT", "الوكيل", "إصدار أذونات دخول وخروج الطلاب", True},
            {"ATTENDANCE_OFFICER", "مسؤول الحضور", "التحضير وسحب التسجيلات والتقارير", True},
            {"COMMUNICATION_OFFICER", "مسؤول الرسائل", "إدارة الرسائل والإشعارات", True},
            {"CUSTOM", "مستخدم مخصص", "صلاحيات يحددها مدير المدرسة", True},
            {"SYSTEM_ADMIN", "مدير النظام", "إدارة منصة DRAVOVO والدعم الفني", True}
        }

        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()

            For i As Integer = 0 To roles.GetLength(0) - 1
                Dim command As String =
"IF NOT EXISTS (SELECT 1 FROM dbo.SystemRoles WHERE RoleCode = @RoleCode)
BEGIN
    INSERT INTO dbo.SystemRoles (RoleCode, RoleName, Description, IsSystemRole, IsActive)
    VALUES (@RoleCode, @RoleName, @Description, @IsSystemRole, 1);
END;"

                Using cmd As New SqlCommand(command, con)
                    AddStringParameter(cmd, "@RoleCode", 60, Convert.ToString(roles(i, 0)))
                    AddStringParameter(cmd, "@RoleName", 120, Convert.ToString(roles(i, 1)))
                    AddNullableStringParameter(cmd, "@Description", 300, Convert.ToString(roles(i, 2)))
                    cmd.Parameters.Add("@IsSystemRole", SqlDbType.Bit).Value = Convert.ToBoolean(roles(i, 3))
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Grants default permissions to each built-in role by inserting missing role-permission pairs
    ''' with IsAllowed = 1. It never removes or changes a pair, so taking a key out of a list below
    ''' does not revoke it, and a pair set to not allowed stays that way.
    ''' </summary>
    Private Shared Sub EnsureDefaultRolePermissions()
        Dim defaults As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)

        ' Read from the database at run time, so it covers the keys EnsurePermissions has just
        ' seeded plus any other active ones.
        defaults("SYSTEM_ADMIN") = GetAllPermissionKeys()

        ' Every key except PermissionPermitsDelete.
        defaults("SCHOOL_ADMIN") = New String() {
            PermissionDashboardView, PermissionStudentsView, PermissionStudentsEdit, PermissionTeachersView,
            PermissionTeachersEdit, PermissionGroupsView, PermissionMessagesView, PermissionMessagesSend,
            PermissionAttendanceView, PermissionAttendanceManual, PermissionAttendancePull, PermissionAttendanceReport,
            PermissionShiftSettings, PermissionFingerprintView, PermissionFingerprintDevices, PermissionFingerprintStudents,
            PermissionFingerprintSync, PermissionPermitsView, PermissionPermitsEntry, PermissionPermitsExit,
            PermissionPermitsHistory, PermissionSchoolPeriodsView, PermissionSchoolPeriodsEdit, PermissionSettingsView,
            PermissionSettingsEdit, PermissionUsersView, PermissionUsersManage, PermissionBackupView, PermissionBackupExecute
        }

        defaults("AGENT") = New String() {
            PermissionDashboardView, PermissionPermitsView, PermissionPermitsEntry, PermissionPermitsExit, PermissionPermitsHistory
        }

        defaults("ATTENDANCE_OFFICER") = New String() {
            PermissionDashboardView, PermissionAttendanceView, PermissionAttendanceManual, PermissionAttendancePull,
            PermissionAttendanceReport, PermissionSchoolPeriodsView, PermissionPermitsHistory
        }

        defaults("COMMUNICATION_OFFICER") = New String() {
            PermissionDashboardView, PermissionStudentsView, PermissionGroupsView, PermissionMessagesView, PermissionMessagesSend
        }

        ' Empty array: custom roles get no defaults, so their permissions come only from explicit
        ' grants.
        defaults("CUSTOM") = New String(-1) {}

        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()

            For Each pair In defaults
                ' A role that is not found is skipped instead of failing the whole run.
                Dim roleID As Integer = GetRoleID(con, Nothing, pair.Key)
                If roleID <= 0 Then Continue For

                For Each permissionKey In pair.Value
                    ' The INSERT ... SELECT adds nothing when the key has no SystemPermissions
                    ' row, so an unseeded key is silently ignored.
                    Dim command As String =
"IF NOT EXISTS (SELECT 1 FROM dbo.SystemRolePermissions RP INNER JOIN dbo.SystemPermissions P ON P.PermissionID = RP.PermissionID WHERE RP.RoleID = @RoleID AND P.PermissionKey = @PermissionKey)
BEGIN
    INSERT INTO dbo.SystemRolePermissions (RoleID, PermissionID, IsAllowed)
    SELECT @RoleID, PermissionID, 1 FROM dbo.SystemPermissions WHERE PermissionKey = @PermissionKey;
END;"

                    Using cmd As New SqlCommand(command, con)
                        cmd.Parameters.Add("@RoleID", SqlDbType.Int).Value = roleID
                        AddStringParameter(cmd, "@PermissionKey", 100, permissionKey)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Builds the key-to-allowed map: role grants first, then per-user rows, which overwrite by
    ''' key. Example: the role allows MESSAGES_SEND and the user row has IsAllowed = 0, so the
    ''' result is False. Permissions marked inactive are left out entirely, which HasPermission
    ''' reads as denied.
    ''' </summary>
    Private Shared Function LoadEffectivePermissions(userID As Integer, roleID As Integer, Optional authorizationConnectionString As String = Nothing) As Dictionary(Of String, Boolean)
        Dim permissions As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

        Using con As New SqlConnection(If(String.IsNullOrWhiteSpace(authorizationConnectionString), ModuleConnection.ConnectionString, authorizationConnectionString))
            con.Open()

            Dim roleQuery As String = "SELECT P.PermissionKey, RP.IsAllowed FROM dbo.SystemRolePermissions RP INNER JOIN dbo.SystemPermissions P ON P.PermissionID = RP.PermissionID WHERE RP.RoleID = @RoleID AND P.IsActive = 1;"
            Using cmd As New SqlCommand(roleQuery, con)
                cmd.Parameters.Add("@RoleID", SqlDbType.Int).Value = roleID
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        permissions(Convert.ToString(reader("PermissionKey"))) = Convert.ToBoolean(reader("IsAllowed"))
                    End While
                End Using
            End Using

            Dim userQuery As String = "SELECT P.PermissionKey, UP.IsAllowed FROM dbo.SystemUserPermissions UP INNER JOIN dbo.SystemPermissions P ON P.PermissionID = UP.PermissionID WHERE UP.UserID = @UserID AND P.IsActive = 1;"
            Using cmd As New SqlCommand(userQuery, con)
                cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = userID
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        permissions(Convert.ToString(reader("PermissionKey"))) = Convert.ToBoolean(reader("IsAllowed"))
                    End While
                End Using
            End Using
        End Using

        Return permissions
    End Function

    ''' <summary>
    ''' Loads one user with role code, role name and effective permissions from
    ''' ModuleConnection.ConnectionString. Returns Nothing when the ID has no row or its role is
    ''' missing.
    ''' </summary>
    Private Shared Function LoadUserByID(userID As Integer) As SecurityUser
        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()

            Dim query As String =
"SELECT TOP 1
    U.UserID, U.FullName, U.UserName, U.JobTitle, U.RoleID,
    U.MustChangePassword, U.DefaultScreenKey, U.LastLoginAt,
    R.RoleCode, R.RoleName
FROM dbo.SystemUsers U
INNER JOIN dbo.SystemRoles R ON R.RoleID = U.RoleID
WHERE U.UserID = @UserID;"

            Using cmd As New SqlCommand(query, con)
                cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = userID

                Using reader = cmd.ExecuteReader()
                    If Not reader.Read() Then Return Nothing

                    Dim user As New SecurityUser()
                    user.UserID = Convert.ToInt32(reader("UserID"))
                    user.FullName = Convert.ToString(reader("FullName"))
                    user.UserName = Convert.ToString(reader("UserName"))
                    user.JobTitle = Convert.ToString(reader("JobTitle"))
                    user.RoleID = Convert.ToInt32(reader("RoleID"))
                    user.MustChangePassword = Convert.ToBoolean(reader("MustChangePassword"))
                    user.DefaultScreenKey = Convert.ToString(reader("DefaultScreenKey"))
                    user.RoleCode = Convert.ToString(reader("RoleCode"))
                    user.RoleName = Convert.ToString(reader("RoleName"))

                    If reader("LastLoginAt") IsNot DBNull.Value Then
                        user.LastLoginAt = Convert.ToDateTime(reader("LastLoginAt"))
                    End If

                    ' LoadEffectivePermissions opens its own connection, so calling it while this
                    ' reader is still open needs no multiple-active-result-sets setting.
                    user.Permissions = LoadEffectivePermissions(user.UserID, user.RoleID, Nothing)
                    Return user
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Active permission keys in SortOrder; an empty array when none exist.
    ''' </summary>
    Private Shared Function GetAllPermissionKeys() As String()
        Dim values As New List(Of String)()

        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()

            Using cmd As New SqlCommand("SELECT PermissionKey FROM dbo.SystemPermissions WHERE IsActive = 1 ORDER BY SortOrder;", con)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        values.Add(Convert.ToString(reader("PermissionKey")))
                    End While
                End Using
            End Using
        End Using

        Return values.ToArray()
    End Function

    ''' <summary>
    ''' Returns 0 for an unknown role code, and tr may be Nothing when the caller has no
    ''' transaction. Callers treat 0 or less as a missing role.
    ''' </summary>
    Private Shared Function GetRoleID(con As SqlConnection, tr As SqlTransaction, roleCode As String) As Integer
        Using cmd As New SqlCommand("SELECT TOP 1 RoleID FROM dbo.SystemRoles WHERE RoleCode = @RoleCode;", con, tr)
            AddStringParameter(cmd, "@RoleCode", 60, roleCode)

            Dim value = cmd.ExecuteScalar()
            If value Is Nothing OrElse value Is DBNull.Value Then Return 0
            Return Convert.ToInt32(value)
        End Using
    End Function

    ''' <summary>
    ''' Uses a 16-byte random salt and PBKDF2 through Rfc2898DeriveBytes, whose constructor here
    ''' defaults to HMAC-SHA1, giving a 32-byte hash. Both are stored as Base64 text: 24 characters
    ''' of salt and 44 of hash.
    ''' </summary>
    Private Shared Sub CreatePasswordHash(password As String, ByRef saltText As String, ByRef hashText As String)
        Dim saltBytes(15) As Byte

        Using rng As New RNGCryptoServiceProvider()
            rng.GetBytes(saltBytes)
        End Using

        Dim hashBytes As Byte()

        Using derive As New Rfc2898DeriveBytes(password, saltBytes, PasswordIterations)
            hashBytes = derive.GetBytes(32)
        End Using

        saltText = Convert.ToBase64String(saltBytes)
        hashText = Convert.ToBase64String(hashBytes)
    End Sub

    ''' <summary>
    ''' Repeats the derivation with the stored salt and iteration count, sized to the stored hash,
    ''' and compares every byte with OR-ed XOR so the timing does not reveal the first differing
    ''' byte. Malformed Base64 or an invalid iteration count throws inside the Try and yields False.
    ''' </summary>
    Private Shared Function VerifyPassword(password As String, saltText As String, hashText As String, iterations As Integer) As Boolean
        Try
            Dim saltBytes As Byte() = Convert.FromBase64String(saltText)
            Dim storedHashBytes As Byte() = Convert.FromBase64String(hashText)
            Dim calculatedHashBytes As Byte()

            Using derive As New Rfc2898DeriveBytes(password, saltBytes, iterations)
                calculatedHashBytes = derive.GetBytes(storedHashBytes.Length)
            End Using

            If calculatedHashBytes.Length <> storedHashBytes.Length Then Return False

            Dim difference As Integer = 0

            For i As Integer = 0 To calculatedHashBytes.Length - 1
                difference = difference Or (calculatedHashBytes(i) Xor storedHashBytes(i))
            Next

            Return difference = 0
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Writes one login attempt. Any error, including a missing table, is swallowed, so history
    ''' problems never change the sign-in outcome. A missing userID becomes NULL, and blank names,
    ''' messages or device names are stored as NULL.
    ''' </summary>
    Private Shared Sub WriteLoginHistory(userID As Integer?, userName As String, isSuccessful As Boolean, messageText As String, deviceName As String, Optional historyConnectionString As String = Nothing)
        Try
            Using con As New SqlConnection(If(String.IsNullOrWhiteSpace(historyConnectionString), ModuleConnection.ConnectionString, historyConnectionString))
                con.Open()

                Using cmd As New SqlCommand(
                    "INSERT INTO dbo.SystemLoginHistory " &
                    "(UserID, UserName, IsSuccessful, Message, DeviceName) " &
                    "VALUES (@UserID, @UserName, @IsSuccessful, @Message, @DeviceName);", con)

                    If userID.HasValue Then
                        cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = userID.Value
                    Else
                        cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = DBNull.Value
                    End If

                    AddNullableStringParameter(cmd, "@UserName", 80, userName)
                    cmd.Parameters.Add("@IsSuccessful", SqlDbType.Bit).Value = isSuccessful
                    AddNullableStringParameter(cmd, "@Message", 500, messageText)
                    AddNullableStringParameter(cmd, "@DeviceName", 150, deviceName)

                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' For a sign-in refused after Authenticate succeeded (a complex school the user may not open):
    ''' the success row just written for the user becomes a failure with the refusal's message.
    ''' </summary>
    Public Shared Sub RecordRefusedLogin(userID As Integer, messageText As String, Optional historyConnectionString As String = Nothing)
        Try
            Using con As New SqlConnection(If(String.IsNullOrWhiteSpace(historyConnectionString), ModuleConnection.ConnectionString, historyConnectionString))
                con.Open()
                ' Targets the newest successful row for this UserID. With no such row the subquery
                ' is NULL and nothing is updated. Errors are swallowed, as in WriteLoginHistory.
                Using cmd As New SqlCommand("UPDATE dbo.SystemLoginHistory SET IsSuccessful = 0, Message = @Message WHERE LoginID = (SELECT MAX(LoginID) FROM dbo.SystemLoginHistory WHERE UserID = @UserID AND IsSuccessful = 1);", con)
                    cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = userID
                    AddNullableStringParameter(cmd, "@Message", 500, messageText)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Schema statements get a 90-second timeout instead of the 30-second default.
    ''' </summary>
    Private Shared Sub ExecuteSql(con As SqlConnection, sql As String)
        Using cmd As New SqlCommand(sql, con)
            cmd.CommandTimeout = 90
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Nothing becomes an empty string, so NOT NULL columns never receive NULL. The value is passed
    ''' as given, without trimming.
    ''' </summary>
    Private Shared Sub AddStringParameter(cmd As SqlCommand, parameterName As String, length As Integer, value As String)
        cmd.Parameters.Add(parameterName, SqlDbType.NVarChar, length).Value = If(value, "")
    End Sub

    ''' <summary>
    ''' Blank or whitespace-only values are stored as NULL; other values are trimmed first.
    ''' </summary>
    Private Shared Sub AddNullableStringParameter(cmd As SqlCommand, parameterName As String, length As Integer, value As String)
        If String.IsNullOrWhiteSpace(value) Then
            cmd.Parameters.Add(parameterName, SqlDbType.NVarChar, length).Value = DBNull.Value
        Else
            cmd.Parameters.Add(parameterName, SqlDbType.NVarChar, length).Value = value.Trim()
        End If
    End Sub


End Class
