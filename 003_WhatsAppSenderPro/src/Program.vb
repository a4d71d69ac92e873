' Decides at launch whether the app opens the login form, runs first-time setup, offers
' subscription recovery or stops with a message, based on activation settings and user rows in the
' shared SQL database. Main calls CheckStartupStatus, routes on the result, and after any setup or
' recovery dialog calls it again so the login form opens only once the database reads as Ready.
' Secondary devices only read the primary's state and are never allowed to set up or recover. The
' two EnsureRecovered methods write the local activation settings inside serializable
' transactions, and only when the session's verified school code matches and no users exist yet.
Imports System.IO
Imports System.Windows.Forms.Application
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Module Program

    <STAThread>
    Public Sub Main()
        ' Visual styles and text rendering must be set before any form is created, so these two
        ' calls come first.
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Try
            Dim blockingReason As String = ""
            ' Security is initialised only on a primary device and before the status check, so the
            ' device key compared later in CheckStartupStatus is available when the check runs.
            If Not ModuleConnection.IsSecondaryDevice Then SecurityManager.InitializeSecurity()
            Dim status = CheckStartupStatus(blockingReason)

            If status = StartupStatus.FreshSetup Then
                ' مصدر الاسترجاع المزدوج يوضع على الجهاز الرئيسي؛ التحقق على الجهاز
                ' الفرعي يعتمد على قاعدة المجمع بعد ربطه بنفس Server وDatabase.
                If ModuleConnection.IsSecondaryDevice Then
                    ShowStartupProblem("لا يمكن إنشاء التفعيل أو المدير من جهاز فرعي. تحقق من ربطه بالجهاز الرئيسي.")
                    Return
                End If

                ' An installer marker carrying a complex code means this primary belongs to an
                ' existing complex, so recovery is offered before the setup wizard.
                Dim installerComplexCode = ReadInstallerComplexCode()
                If installerComplexCode <> "" Then
                    Using recoveryDialog As New FrmZenletra7ExistingSubscriptionRecovery()
                        recoveryDialog.SetSchoolCode(installerComplexCode)
                        recoveryDialog.OfferNewActivation()
                        Dim r = recoveryDialog.ShowDialog()
                        ' OK means recovery finished, but the login form opens only if a fresh
                        ' status check now reads Ready.
                        If r = DialogResult.OK Then
                            blockingReason = ""
                            If CheckStartupStatus(blockingReason) <> StartupStatus.Ready Then
                                ShowStartupProblem("لم تكتمل الاستعادة: " & blockingReason)
                                Return
                            End If
                            Application.Run(New FrmLogin())
                            Return
                        ElseIf r <> DialogResult.Retry Then
                            Return
                        End If
                    End Using
                End If

                ' The wizard is run as the application's main form; its DialogResult is read after
                ' Run returns to tell a finished setup from one the user closed.
                Dim setupCompleted As Boolean = False
                Using setup As New FrmFirstSetupWizard()
                    setup.StartPosition = FormStartPosition.CenterScreen
                    Application.Run(setup)
                    setupCompleted = (setup.DialogResult = DialogResult.OK)
                End Using

                blockingReason = ""
                ' Status is re-read rather than trusting the wizard's result, because the wizard
                ' may close with OK while the database is still empty.
                status = CheckStartupStatus(blockingReason)
                If status = StartupStatus.FreshSetup Then
                    ' If the wizard was simply closed and nothing was written, the program exits
                    ' silently; a message appears only when the wizard claimed success but the
                    ' database still looks fresh.
                    If setupCompleted Then ShowStartupProblem("لم يكتمل تأسيس DRAVOVO. تحقق من حالة التفعيل.")
                    Return
                End If
            End If

            ' Here status is the first check's result, or the re-check after a successful wizard;
            ' FreshSetup cannot reach this point.
            Select Case status

                Case StartupStatus.Ready
                    Application.Run(New FrmLogin())

                Case StartupStatus.RecoveryRequired
                    If ModuleConnection.IsSecondaryDevice Then
                        ShowStartupProblem("الاستعادة متاحة على الجهاز الرئيسي فقط.")
                        Return
                    End If
                    Using recovery As New FrmZenletra7ExistingSubscriptionRecovery()
                        ' If no activation code row exists, ExecuteScalar returns Nothing and
                        ' Convert.ToString turns it into an empty string, so the dialog receives
                        ' an empty code.
                        recovery.SetSchoolCode(ReadCentralActivationSchoolCode())
                        If recovery.ShowDialog() <> DialogResult.OK Then Return
                    End Using
                    blockingReason = ""
                    ' As with the installer path, the login form opens only when the database
                    ' reads as Ready after the dialog.
                    If CheckStartupStatus(blockingReason) <> StartupStatus.Ready Then
                        ShowStartupProblem("لم تكتمل الاستعادة: " & blockingReason)
                        Return
                    End If
                    Application.Run(New FrmLogin())

                Case StartupStatus.IncompleteOrInvalid
                    ' blockingReason was filled by CheckStartupStatus through its ByRef parameter.
                    ShowStartupProblem(blockingReason)

                Case Else
                    ShowStartupProblem("حالة بدء التشغيل غير معروفة. لم يُجرَ أي تعديل على التفعيل.")

            End Select

        Catch ex As Exception
            ' Any unexpected exception ends start-up with a message rather than an unhandled crash
            ' dialog.
            ShowStartupProblem("تعذر بدء DRAVOVO: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Scans the marker file line by line and returns the first ComplexCode value that, after
    ''' trimming and uppercasing, is CMP followed by 3 to 30 letters or digits; for example
    ''' "complexcode= cmp12345" yields "CMP12345", while "CMP12" is skipped. Returns an empty string
    ''' when the file is missing or no line qualifies.
    ''' </summary>
    Private Function ReadInstallerComplexCode() As String
        Dim marker = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "DRAVOVO", "complex-schools.ini")
        If Not File.Exists(marker) Then Return ""
        For Each line In File.ReadAllLines(marker, System.Text.Encoding.UTF8)
            Dim text = line.Trim()
            If text.StartsWith("ComplexCode=", StringComparison.OrdinalIgnoreCase) Then
                Dim code = text.Substring("ComplexCode=".Length).Trim().ToUpperInvariant()
                If Regex.IsMatch(code, "^CMP[A-Z0-9]{3,30}$") Then Return code
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Writes the complex activation settings on a primary device only when the code matches the
    ''' installer marker, the verified session belongs to the same complex, and the database has no
    ''' users and no conflicting activation. Every failed precondition throws, and nothing is
    ''' written unless every step succeeds.
    ''' </summary>
    Public Sub EnsureRecoveredComplexLocalActivation(authorizedCode As String)
        Dim installerCode = ReadInstallerComplexCode()
        ' The authorized code must equal the installer's code case-insensitively; a missing marker
        ' also rejects the call.
        If String.IsNullOrEmpty(installerCode) OrElse Not String.Equals(installerCode, authorizedCode, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("رمز المجمع لا يطابق ملف التثبيت.")
        End If

        If ModuleConnection.IsSecondaryDevice OrElse
           Not Zenletra7WhatsAppService.HasValidSchoolSession OrElse
           Not String.Equals(Zenletra7WhatsAppService.CurrentSchoolCode, installerCode, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("لم تثبت هوية المجمع باستخدام جلسة الاستعادة الموثقة.")
        End If

        Using connection As New SqlConnection(ModuleConnection.ComplexDirectoryConnectionString)
            connection.Open()
            ' A serializable transaction together with UPDLOCK,HOLDLOCK keeps the settings and
            ' user rows locked until commit, so another process cannot insert a user or activation
            ' between these checks and the writes.
            Using transaction = connection.BeginTransaction(IsolationLevel.Serializable)
                Try
                    Dim existingActivation = ""
                    Dim existingCode = ""
                    ' MAX over CASE folds the two setting rows into one row; the aggregate returns
                    ' a row even when neither setting exists, with both columns NULL, so both
                    ' values stay empty.
                    Using command As New SqlCommand("SELECT MAX(CASE WHEN SettingName=N'PlatformActivated' THEN SettingValue END), MAX(CASE WHEN SettingName=N'PlatformActivationSchoolCode' THEN SettingValue END) FROM dbo.SystemSettings WITH (UPDLOCK,HOLDLOCK) WHERE SettingName IN (N'PlatformActivated',N'PlatformActivationSchoolCode')", connection, transaction)
                        Using reader = command.ExecuteReader()
                            If reader.Read() Then
                                If Not reader.IsDBNull(0) Then existingActivation = Convert.ToString(reader.GetValue(0)).Trim()
                                If Not reader.IsDBNull(1) Then existingCode = Convert.ToString(reader.GetValue(1)).Trim()
                            End If
                        End Using
                    End Using

                    ' An existing code for a different complex blocks the write; an empty code or
                    ' the same code, in any case, is accepted.
                    If existingCode <> "" AndAlso Not String.Equals(existingCode, installerCode, StringComparison.OrdinalIgnoreCase) Then
                        Throw New InvalidOperationException("قاعدة SQL مرتبطة بمجمع آخر؛ لن يتم تعديلها.")
                    End If
                    ' Only an absent value, "0" or "1" is accepted as an existing activation
                    ' state; anything else aborts.
                    If existingActivation <> "" AndAlso existingActivation <> "0" AndAlso existingActivation <> "1" Then
                        Throw New InvalidOperationException("حالة التفعيل المحلية غير صالحة.")
                    End If

                    Using userCount As New SqlCommand("SELECT COUNT(*) FROM dbo.SystemUsers WITH (UPDLOCK,HOLDLOCK)", connection, transaction)
                        ' Recovery is refused once any local user exists, so it can never add a
                        ' second administrator beside existing accounts.
                        If Convert.ToInt32(userCount.ExecuteScalar()) > 0 Then
                            Throw New InvalidOperationException("يوجد مستخدمون محليون؛ لن يتم إنشاء مدير بديل.")
                        End If
                    End Using

                    ' Only the two activation settings are written for a complex;
                    ' CheckStartupStatus skips the SchoolInfo checks for CMP codes, so no school
                    ' row is needed.
                    Dim values As New Dictionary(Of String, String) From {
                        {"PlatformActivated", "1"},
                        {"PlatformActivationSchoolCode", installerCode}
                    }
                    For Each entry In values
                        ' Upsert: updates the setting when the row exists, otherwise inserts it,
                        ' under the same range locks as the reads.
                        Using save As New SqlCommand("IF EXISTS (SELECT 1 FROM dbo.SystemSettings WITH (UPDLOCK,HOLDLOCK) WHERE SettingName=@n) UPDATE dbo.SystemSettings SET SettingValue=@v WHERE SettingName=@n ELSE INSERT INTO dbo.SystemSettings (SettingName, SettingValue) VALUES(@n,@v)", connection, transaction)
                            save.Parameters.Add("@n", SqlDbType.NVarChar, 100).Value = entry.Key
                            save.Parameters.Add("@v", SqlDbType.NVarChar, 200).Value = entry.Value
                            save.ExecuteNonQuery()
                        End Using
                    Next
                    transaction.Commit()
                Catch
                    ' Rollback is wrapped so that a failure while rolling back, for example on a
                    ' broken connection, does not hide the original exception, which the bare
                    ' Throw then rethrows.
                    Try
                        transaction.Rollback()
                    Catch
                    End Try
                    Throw
                End Try
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Standalone counterpart of the complex method: besides the activation settings it creates or
    ''' updates the SchoolInfo row, so that CheckStartupStatus later finds a name, a code matching
    ''' the activation and a principal name.
    ''' </summary>
    Public Sub EnsureRecoveredStandaloneLocalActivation(authorizedCode As String, verifiedSchoolName As String, registeredMobile As String)
        ' Inputs are normalised before validation, so " ab12 " becomes "AB12" and passes the 3 to
        ' 30 alphanumeric pattern; a Nothing code becomes empty and fails it.
        authorizedCode = If(authorizedCode, "").Trim().ToUpperInvariant()
        verifiedSchoolName = If(verifiedSchoolName, "").Trim()
        ' Codes starting with CMP are rejected here because they belong to the complex path; the
        ' verified session's school code must also equal the normalised code.
        If Not Regex.IsMatch(authorizedCode, "^[A-Z0-9]{3,30}$") OrElse
           authorizedCode.StartsWith("CMP", StringComparison.OrdinalIgnoreCase) OrElse
           String.IsNullOrWhiteSpace(verifiedSchoolName) OrElse
           ModuleConnection.IsSecondaryDevice OrElse
           Not Zenletra7WhatsAppService.HasValidSchoolSession OrElse
           Not String.Equals(Zenletra7WhatsAppService.CurrentSchoolCode, authorizedCode, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("لم يكتمل التحقق الخادمي من هوية المدرسة المستقلة.")
        End If

        Using connection As New SqlConnection(ModuleConnection.ComplexDirectoryConnectionString)
            connection.Open()
            Using txn = connection.BeginTransaction(IsolationLevel.Serializable)
                Try
                    Dim existingCode = "", existingActivation = ""
                    Using cmd As New SqlCommand("SELECT MAX(CASE WHEN SettingName=N'PlatformActivationSchoolCode' THEN SettingValue END), MAX(CASE WHEN SettingName=N'PlatformActivated' THEN SettingValue END) FROM dbo.SystemSettings WITH (UPDLOCK,HOLDLOCK) WHERE SettingName IN (N'PlatformActivationSchoolCode',N'PlatformActivated')", connection, txn)
                        Using reader = cmd.ExecuteReader()
                            If reader.Read() Then
                                If Not reader.IsDBNull(0) Then existingCode = Convert.ToString(reader.GetValue(0)).Trim()
                                If Not reader.IsDBNull(1) Then existingActivation = Convert.ToString(reader.GetValue(1)).Trim()
                            End If
                        End Using
                    End Using
                    ' Same conflict rules as the complex path: a different stored code, or an
                    ' activation value other than empty, "0" or "1", aborts without writing.
                    If (existingCode <> "" AndAlso Not String.Equals(existingCode, authorizedCode, StringComparison.OrdinalIgnoreCase)) OrElse
                       (existingActivation <> "" AndAlso existingActivation <> "0" AndAlso existingActivation <> "1") Then
                        Throw New InvalidOperationException("قاعدة SQL مرتبطة بمدرسة أخرى؛ لن يتم تعديلها.")
                    End If

                    Using cmd As New SqlCommand("SELECT COUNT(*) FROM dbo.SystemUsers WITH (UPDLOCK,HOLDLOCK)", connection, txn)
                        ' Any existing user, not only administrators, blocks the recovery.
                        If Convert.ToInt32(cmd.ExecuteScalar()) <> 0 Then
                            Throw New InvalidOperationException("يوجد مستخدمون محليون؛ لا يُسمح بتأسيس مدير آخر.")
                        End If
                    End Using

                    Dim schoolID = 0, localCode = ""
                    ' The newest SchoolInfo row (highest SchoolID) is the one checked and updated;
                    ' with no rows schoolID stays 0 and a new row is inserted below.
                    Using cmd As New SqlCommand("SELECT TOP (1) SchoolID,ISNULL(SchoolCode,N'') FROM dbo.SchoolInfo WITH (UPDLOCK,HOLDLOCK) ORDER BY SchoolID DESC", connection, txn)
                        Using reader = cmd.ExecuteReader()
                            If reader.Read() Then
                                schoolID = Convert.ToInt32(reader.GetValue(0))
                                localCode = Convert.ToString(reader.GetValue(1)).Trim()
                            End If
                        End Using
                    End Using
                    ' A row with an empty code can be claimed; a row carrying a different code
                    ' aborts.
                    If localCode <> "" AndAlso Not String.Equals(localCode, authorizedCode, StringComparison.OrdinalIgnoreCase) Then
                        Throw New InvalidOperationException("بيانات المدرسة المحلية تخص رقمًا وزاريًا آخر.")
                    End If

                    If schoolID > 0 Then
                        ' PrincipalName gets a default only when blank, because CheckStartupStatus
                        ' treats an empty principal name as incomplete data.
                        Using cmd As New SqlCommand("UPDATE dbo.SchoolInfo SET SchoolCode=@code,SchoolName=@name, PrincipalName=CASE WHEN LTRIM(RTRIM(ISNULL(PrincipalName,N'')))=N'' THEN N'مدير المدرسة' ELSE PrincipalName END WHERE SchoolID=@id", connection, txn)
                            cmd.Parameters.Add("@id", SqlDbType.Int).Value = schoolID
                            cmd.Parameters.Add("@code", SqlDbType.NVarChar, 100).Value = authorizedCode
                            cmd.Parameters.Add("@name", SqlDbType.NVarChar, 200).Value = verifiedSchoolName
                            cmd.ExecuteNonQuery()
                        End Using
                    Else
                        Using cmd As New SqlCommand("INSERT INTO dbo.SchoolInfo (SchoolName,SchoolCode,EducationDept,PrincipalName,SchoolMobile,SchoolPhone,SchoolMapUrl,LogoPath) VALUES(@name,@code,N'',N'مدير المدرسة',@mobile,N'',N'',N'')", connection, txn)
                            cmd.Parameters.Add("@code", SqlDbType.NVarChar, 100).Value = authorizedCode
                            cmd.Parameters.Add("@name", SqlDbType.NVarChar, 200).Value = verifiedSchoolName
                            ' The mobile is passed unchanged, without trimming, unlike the code
                            ' and name.
                            cmd.Parameters.Add("@mobile", SqlDbType.NVarChar, 50).Value = registeredMobile
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' The verified school name is also stored as a setting, hence the larger
                    ' 300-character value parameter here.
                    Dim values As New Dictionary(Of String, String) From {
                        {"PlatformActivated", "1"},
                        {"PlatformActivationSchoolCode", authorizedCode},
                        {"PlatformActivationSchoolName", verifiedSchoolName}
                    }
                    For Each entry In values
                        Using cmd As New SqlCommand("IF EXISTS(SELECT 1 FROM dbo.SystemSettings WITH (UPDLOCK,HOLDLOCK) WHERE SettingName=@n) UPDATE dbo.SystemSettings SET SettingValue=@v WHERE SettingName=@n ELSE INSERT INTO dbo.SystemSettings(SettingName,SettingValue) VALUES(@n,@v)", connection, txn)
                            cmd.Parameters.Add("@n", SqlDbType.NVarChar, 100).Value = entry.Key
                            cmd.Parameters.Add("@v", SqlDbType.NVarChar, 300).Value = entry.Value
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                    txn.Commit()
                Catch
                    ' Same rollback guard as the complex method: a rollback failure is swallowed
                    ' and the original error rethrown.
                    Try : txn.Rollback() : Catch : End Try
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the stored activation code trimmed, or an empty string when the setting row is
    ''' missing, since Convert.ToString of Nothing gives an empty string.
    ''' </summary>
    Private Function ReadCentralActivationSchoolCode() As String
        Using connection As New SqlConnection(ModuleConnection.ComplexDirectoryConnectionString)
            connection.Open()
            Using command As New SqlCommand("SELECT TOP (1) SettingValue FROM dbo.SystemSettings WHERE SettingName=N'PlatformActivationSchoolCode'", connection)
                Return Convert.ToString(command.ExecuteScalar()).Trim()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Right alignment and RTL reading are set because the start-up messages are Arabic text.
    ''' </summary>
    Private Sub ShowStartupProblem(reason As String)
        MessageBox.Show(reason, "DRAVOVO - فحص بدء التشغيل",
                        MessageBoxButtons.OK, MessageBoxIcon.Warning,
                        MessageBoxDefaultButton.Button1,
                        MessageBoxOptions.RightAlign Or MessageBoxOptions.RtlReading)
    End Sub

    ''' <summary>
    ''' Ready opens the login form, FreshSetup runs first-time setup, RecoveryRequired offers the
    ''' recovery dialog on a primary device, and IncompleteOrInvalid only shows the reason.
    ''' </summary>
    Private Enum StartupStatus
        Ready
        FreshSetup
        RecoveryRequired
        IncompleteOrInvalid
    End Enum

    ''' <summary>
    ''' Classifies the database state and fills reason for every non-Ready result; any exception,
    ''' including a failed connection, is turned into IncompleteOrInvalid rather than thrown.
    ''' </summary>
    Private Function CheckStartupStatus(ByRef reason As String) As StartupStatus

        reason = ""

        Try

            ' A secondary device checks only that the shared database is activated with a CMP
            ' code; it never looks at users, the device key or SchoolInfo.
            If ModuleConnection.IsSecondaryDevice Then
                Using connection As New SqlConnection(ModuleConnection.ComplexDirectoryConnectionString)
                    connection.Open()
                    Using command As New SqlCommand("SELECT MAX(CASE WHEN SettingName=N'PlatformActivated' THEN SettingValue END), MAX(CASE WHEN SettingName=N'PlatformActivationSchoolCode' THEN SettingValue END) FROM dbo.SystemSettings WHERE SettingName IN (N'PlatformActivated', N'PlatformActivationSchoolCode');", connection)
                        Using reader = command.ExecuteReader()
                            ' The aggregate query always returns a row, so the NULL and value
                            ' checks carry the decision: activation must be exactly "1" after
                            ' trimming.
                            If Not reader.Read() OrElse reader.IsDBNull(0) OrElse Convert.ToString(reader.GetValue(0)).Trim() <> "1" Then
                                reason = "لم يُتحقق من تفعيل الجهاز الرئيسي للمجمع."
                                Return StartupStatus.IncompleteOrInvalid
                            ElseIf reader.IsDBNull(1) OrElse Not Convert.ToString(reader.GetValue(1)).Trim().StartsWith("CMP", StringComparison.OrdinalIgnoreCase) Then
                                reason = "الجهاز الرئيسي ليس مجمعًا مفعّلًا."
                                Return StartupStatus.IncompleteOrInvalid
                            End If
                        End Using
                    End Using
                End Using
                ' Reached only when both settings passed.
                Return StartupStatus.Ready
            End If

            Using connection As New SqlConnection(ModuleConnection.ComplexDirectoryConnectionString)
                connection.Open()

                Dim activation = "", schoolCode = "", firstSetupCompleted = ""
                ' Reads all three settings in one aggregated row; missing settings stay as empty
                ' strings.
                Using command As New SqlCommand("SELECT MAX(CASE WHEN SettingName=N'PlatformActivated' THEN SettingValue END), MAX(CASE WHEN SettingName=N'PlatformActivationSchoolCode' THEN SettingValue END), MAX(CASE WHEN SettingName=N'FirstSetupCompleted' THEN SettingValue END) FROM dbo.SystemSettings WHERE SettingName IN (N'PlatformActivated',N'PlatformActivationSchoolCode',N'FirstSetupCompleted');", connection)
                    Using reader = command.ExecuteReader()
                        If reader.Read() Then
                            If Not reader.IsDBNull(0) Then activation = Convert.ToString(reader.GetValue(0)).Trim()
                            If Not reader.IsDBNull(1) Then schoolCode = Convert.ToString(reader.GetValue(1)).Trim()
                            If Not reader.IsDBNull(2) Then firstSetupCompleted = Convert.ToString(reader.GetValue(2)).Trim()
                        End If
                    End Using
                End Using

                ' Counts every user row, whatever its role or state, for the fresh-setup test.
                Dim userCount As Integer
                Using command As New SqlCommand("SELECT COUNT(*) FROM dbo.SystemUsers;", connection)
                    userCount = Convert.ToInt32(command.ExecuteScalar())
                End Using

                ' المسار الصحيح الأول على جهاز جديد: لا مستخدمين ولا تفعيل ولا رمز
                ' مركزي. عند وجود أي مؤشر آخر يجب التوقف.
                Dim adminCount As Integer
                ' Counts only active SCHOOL_ADMIN users whose name, hash and salt are non-blank
                ' after trimming, so an admin row with an empty hash does not count.
                Using command As New SqlCommand("SELECT COUNT(*) FROM dbo.SystemUsers U INNER JOIN dbo.SystemRoles R ON R.RoleID=U.RoleID WHERE R.RoleCode=N'SCHOOL_ADMIN' AND ISNULL(U.IsActive,0)=1 AND LTRIM(RTRIM(ISNULL(U.UserName,N'')))<>N'' AND LTRIM(RTRIM(ISNULL(U.PasswordHash,N'')))<>N'' AND LTRIM(RTRIM(ISNULL(U.PasswordSalt,N'')))<>N'';", connection)
                    adminCount = Convert.ToInt32(command.ExecuteScalar())
                End Using
                ' Fresh setup needs every signal empty. Example: no users, activation "0" and no
                ' code gives FreshSetup, but activation "0" with code "CMP123" fails here and then
                ' stops at the next check as IncompleteOrInvalid.
                If userCount = 0 AndAlso adminCount = 0 AndAlso firstSetupCompleted <> "1" AndAlso
                   (activation = "" OrElse activation = "0") AndAlso schoolCode = "" Then
                    Return StartupStatus.FreshSetup
                End If

                ' Any activation value other than "1", including empty when other signals exist,
                ' is reported with the stored values and blocks start-up.
                If activation <> "1" Then
                    reason = "توجد حالة تفعيل غير مكتملة أو غير صالحة في قاعدة المجمع " &
                         "(PlatformActivated=" & activation & ", SchoolCode=" & schoolCode & "). " &
                         "لا يُسمح بإعادة التفعيل قبل مراجعة مدير المنصة."
                    Return StartupStatus.IncompleteOrInvalid
                End If

                If schoolCode = "" Then
                    reason = "رمز التفعيل المركزي فارغ."
                    Return StartupStatus.IncompleteOrInvalid
                End If

                ' Activated with a code but no usable admin is the case the recovery dialog
                ' handles.
                If adminCount <= 0 Then
                    reason = "التفعيل محفوظ ولكن حساب المدير غير موجود."
                    Return StartupStatus.RecoveryRequired
                End If

                ' Only codes starting with CMP count as complexes; all other codes go through the
                ' SchoolInfo checks below.
                Dim isCentralComplex = schoolCode.StartsWith("CMP", StringComparison.OrdinalIgnoreCase)
                If activation = "1" Then
                    Dim activationDeviceKey = ""
                    ' A missing or NULL device key setting leaves activationDeviceKey empty, which
                    ' is then compared like any other value.
                    Using command As New SqlCommand("SELECT TOP (1) SettingValue FROM dbo.SystemSettings WHERE SettingName=N'PlatformActivationDeviceKey'", connection)
                        Dim value = command.ExecuteScalar()
                        If value IsNot Nothing AndAlso value IsNot DBNull.Value Then
                            activationDeviceKey = Convert.ToString(value).Trim()
                        End If
                    End Using

                    ' The stored key must equal this machine's key case-insensitively; a database
                    ' activated on another machine therefore needs recovery.
                    If Not String.Equals(activationDeviceKey, SecurityManager.GetComplexActivationDeviceKey(), StringComparison.OrdinalIgnoreCase) Then
                        reason = "تحتاج استعادة ارتباط الجهاز الحالي عبر رمز الجوال المسجل."
                        Return StartupStatus.RecoveryRequired
                    End If
                End If

                If Not isCentralComplex Then
                    Dim schoolName = "", schoolInfoCode = "", principalName = ""
                    ' Reads the newest SchoolInfo row with SQL-side trimming and ISNULL, so NULL
                    ' columns arrive as empty strings.
                    Using command As New SqlCommand("SELECT TOP 1 ISNULL(LTRIM(RTRIM(SchoolName)),N''), ISNULL(LTRIM(RTRIM(SchoolCode)),N''), ISNULL(LTRIM(RTRIM(PrincipalName)),N'') FROM dbo.SchoolInfo ORDER BY SchoolID DESC;", connection)
                        Using reader = command.ExecuteReader()
                            If Not reader.Read() Then
                                reason = "لا توجد معلومات مدرسة في القاعدة المركزية."
                                Return StartupStatus.IncompleteOrInvalid
                            End If
                            schoolName = Convert.ToString(reader.GetValue(0)).Trim()
                            schoolInfoCode = Convert.ToString(reader.GetValue(1)).Trim()
                            principalName = Convert.ToString(reader.GetValue(2)).Trim()
                            ' All three fields must be non-empty;
                            ' EnsureRecoveredStandaloneLocalActivation fills the principal name
                            ' for this reason.
                            If schoolName = "" OrElse schoolInfoCode = "" OrElse principalName = "" Then
                                reason = "بيانات SchoolInfo الأساسية غير مكتملة."
                                Return StartupStatus.IncompleteOrInvalid
                            End If
                        End Using

                        ' The SchoolInfo code must match the activation code case-insensitively,
                        ' for example "ab12" matches "AB12".
                        If Not String.Equals(schoolInfoCode, schoolCode, StringComparison.OrdinalIgnoreCase) Then
                            reason = "الرقم الوزاري في SchoolInfo لا يطابق التفعيل المركزي."
                            Return StartupStatus.IncompleteOrInvalid
                        End If
                    End Using
                End If

            End Using

            ' Reached when every check for a primary device passed.
            Return StartupStatus.Ready

        Catch ex As Exception

            ' The exception message is appended so the user sees why SQL or the activation check
            ' failed.
            reason = "تعذر التحقق من جاهزية SQL والتفعيل المركزي: " & ex.Message
            Return StartupStatus.IncompleteOrInvalid

        End Try

    End Function

End Module
