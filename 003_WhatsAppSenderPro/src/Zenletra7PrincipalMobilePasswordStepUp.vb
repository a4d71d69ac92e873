' Confirms locally that the signed-in school admin may approve a mobile change.
' ResolveVerifiedSchoolCode ties the active school to the newest SchoolInfo row and to either the
' tenant ministry number or the platform activation settings, returning an empty string on any
' mismatch or error. VerifyCurrentPrincipal calls it, then checks the password against the stored
' PBKDF2 hash under a row lock. It keeps a failed-attempt counter and a ten-minute lockout, and
' commits them whether the password is right or wrong. Zenletra7PrincipalMobileCommit calls the
' first before checking the permit signature and the second after.
Imports System.Data.SqlClient
Imports System.Security.Cryptography

''' <summary>يتحقق محليًا من هوية مدير المدرسة قبل اعتماد تغيير رقم الجوال.</summary>
Public NotInheritable Class Zenletra7PrincipalMobilePasswordStepUp

    Private Sub New()
    End Sub

    ''' <summary>يطابق رمز المدرسة النشطة مع بيانات المدرسة وإعدادات تفعيل المنصة.</summary>
    Public Shared Function ResolveVerifiedSchoolCode() As String
        Try
            ' Appending an empty string turns a Nothing database name into "" before Trim; no
            ' active database, or a secondary device, yields no verified code.
            Dim activeRoot = (ModuleConnection.ActiveSchoolDatabase & "").Trim()
            If activeRoot = "" OrElse ModuleConnection.IsSecondaryDevice Then Return ""

            Dim tenantMinistry = (ModuleConnection.ActiveSchoolMinistryNumber & "").Trim()
            Using connection As New SqlConnection(ModuleConnection.ConnectionString)
                connection.Open()
                Dim infoCode = ""
                ' Takes the code from the SchoolInfo row with the highest SchoolID; a NULL code or
                ' an empty table gives an empty string.
                Using infoCommand As New SqlCommand(
                    "SELECT TOP 1 ISNULL(LTRIM(RTRIM(SchoolCode)),N'') FROM dbo.SchoolInfo ORDER BY SchoolID DESC;",
                    connection)
                    infoCode = Convert.ToString(infoCommand.ExecuteScalar()).Trim()
                End Using
                If infoCode = "" Then Return ""
                ' A configured ministry number decides on its own: it must equal the SchoolInfo
                ' code, ignoring case, or the result is empty, and the settings are never read.
                If tenantMinistry <> "" Then
                    Return If(String.Equals(tenantMinistry, infoCode, StringComparison.OrdinalIgnoreCase), infoCode, "")
                End If
                ' Without a ministry number, only the one fixed root database name goes on to the
                ' activation check.
                If Not String.Equals(activeRoot, "WhatsAppSenderPro", StringComparison.OrdinalIgnoreCase) Then Return ""

                Dim activated = ""
                Dim centralCode = ""
                ' MAX(CASE ...) pivots the two settings into one row. The aggregate returns a row
                ' even when neither setting exists, and the IsDBNull checks turn its NULLs into
                ' empty strings.
                Using settingsCommand As New SqlCommand(
                    "SELECT MAX(CASE WHEN SettingName=N'PlatformActivated' THEN SettingValue END), " &
                    "MAX(CASE WHEN SettingName=N'PlatformActivationSchoolCode' THEN SettingValue END) " &
                    "FROM dbo.SystemSettings WHERE SettingName IN (N'PlatformActivated',N'PlatformActivationSchoolCode');",
                    connection)
                    Using reader = settingsCommand.ExecuteReader()
                        If reader.Read() Then
                            If Not reader.IsDBNull(0) Then activated = Convert.ToString(reader.GetValue(0)).Trim()
                            If Not reader.IsDBNull(1) Then centralCode = Convert.ToString(reader.GetValue(1)).Trim()
                        End If
                    End Using
                End Using
                ' Activation must be exactly the text 1, and the activation code must be non-empty
                ' and must not start with CMP.
                If activated <> "1" OrElse centralCode = "" Then Return ""
                If centralCode.StartsWith("CMP", StringComparison.OrdinalIgnoreCase) Then Return ""
                ' Example: a SchoolInfo code of s-100 and an activation code of S-100 match
                ' ignoring case, so s-100 is returned; S-101 would give an empty string.
                Return If(String.Equals(infoCode, centralCode, StringComparison.OrdinalIgnoreCase), infoCode, "")
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>يتحقق من كلمة المرور الحالية لمدير المدرسة ويقفل الحساب مؤقتًا بعد تكرار الفشل.</summary>
    Public Shared Function VerifyCurrentPrincipal(password As String,
                                                  ByRef failure As String) As Boolean
        failure = "تعذر التحقق من هوية مدير المدرسة."
        Dim current = SecurityManager.CurrentUser
        ' The session, role, device, password-presence and active-school checks all return before
        ' the database is touched, so none of them counts as a failed attempt.
        If current Is Nothing OrElse current.UserID <= 0 Then Return False
        If Not String.Equals(current.RoleCode, "SCHOOL_ADMIN", StringComparison.OrdinalIgnoreCase) Then Return False
        If ModuleConnection.IsSecondaryDevice Then
            failure = "تغيير جوال مدير المدرسة متاح من الجهاز الرئيسي فقط."
            Return False
        End If
        If String.IsNullOrEmpty(password) Then
            failure = "أدخل كلمة المرور الحالية."
            Return False
        End If
        If String.IsNullOrWhiteSpace(ModuleConnection.ActiveSchoolDatabase) OrElse
           String.IsNullOrWhiteSpace(ResolveVerifiedSchoolCode()) Then
            failure = "لم يتم تحديد مدرسة نشطة وموثقة."
            Return False
        End If
        If ModuleConnection.IsComplexMainForUserSchools Then
            failure = "لا يمكن اعتماد تغيير جوال المدير من إدارة المجمع حاليًا."
            Return False
        End If
        Dim connectionString = ModuleConnection.ConnectionString
        Try
            Using connection As New SqlConnection(connectionString)
                connection.Open()
                ' The serializable transaction with UPDLOCK and HOLDLOCK makes concurrent attempts
                ' for the same user wait in turn. Two wrong passwords therefore cannot read the
                ' same FailedLoginCount and lose an increment.
                Using transaction = connection.BeginTransaction(IsolationLevel.Serializable)
                    Try
                        Dim hash = ""
                        Dim salt = ""
                        Dim iterations = 0
                        Dim failed = 0
                        Dim lockedUntil As DateTime? = Nothing
                        Using command = New SqlCommand(
                            "SELECT TOP 1 U.PasswordHash,U.PasswordSalt,U.PasswordIterations,U.FailedLoginCount,U.LockedUntil,U.IsActive,R.RoleCode " &
                            "FROM dbo.SystemUsers U WITH (UPDLOCK,HOLDLOCK) INNER JOIN dbo.SystemRoles R ON R.RoleID=U.RoleID " &
                            "WHERE U.UserID=@id AND U.UserName=@name;", connection, transaction)
                            command.Parameters.Add("@id", SqlDbType.Int).Value = current.UserID
                            command.Parameters.Add("@name", SqlDbType.NVarChar, 80).Value = current.UserName
                            Using reader = command.ExecuteReader()
                                ' No row matching both the id and the session's user name ends
                                ' with the default message.
                                If Not reader.Read() Then transaction.Rollback() : Return False
                                ' The database's current IsActive and role take precedence over
                                ' the role cached in the session.
                                If Not Convert.ToBoolean(reader("IsActive")) OrElse
                                   Not String.Equals(Convert.ToString(reader("RoleCode")), "SCHOOL_ADMIN",
                                                     StringComparison.OrdinalIgnoreCase) Then
                                    transaction.Rollback() : Return False
                                End If
                                hash = Convert.ToString(reader("PasswordHash"))
                                salt = Convert.ToString(reader("PasswordSalt"))
                                iterations = Convert.ToInt32(reader("PasswordIterations"))
                                failed = Convert.ToInt32(reader("FailedLoginCount"))
                                If reader("LockedUntil") IsNot DBNull.Value Then
                                    lockedUntil = Convert.ToDateTime(reader("LockedUntil"))
                                End If
                            End Using
                        End Using
                        ' A lock that has not yet expired refuses without checking the password or
                        ' raising the counter; local time is used, as when the lock is written
                        ' below.
                        If lockedUntil.HasValue AndAlso lockedUntil.Value > DateTime.Now Then
                            failure = "الحساب مقفل مؤقتًا. حاول بعد انتهاء مدة القفل."
                            transaction.Rollback() : Return False
                        End If
                        Dim valid = False
                        ' Malformed Base64 and derivation errors are swallowed by the empty Catch
                        ' blocks, so they too count as a failed attempt.
                        Try
                            ' Stored parameters outside these bounds leave valid False, so a
                            ' corrupt record counts as a wrong password instead of throwing. The
                            ' bounds are 10,000 to 2,000,000 iterations, a salt of at least 8
                            ' bytes and a hash of 16 to 64 bytes.
                            If iterations >= 10000 AndAlso iterations <= 2000000 Then
                                Dim saltBytes = Convert.FromBase64String(salt)
                                Dim expected = Convert.FromBase64String(hash)
                                If saltBytes.Length >= 8 AndAlso expected.Length >= 16 AndAlso expected.Length <= 64 Then
                                    ' This constructor gives PBKDF2 with HMAC-SHA1. It derives as
                                    ' many bytes as the stored hash holds, and every byte is
                                    ' compared with no early exit.
                                    Using deriver = New Rfc2898DeriveBytes(password, saltBytes, iterations)
                                        Dim actual = deriver.GetBytes(expected.Length)
                                        Dim diff = 0
                                        For i = 0 To expected.Length - 1
                                            diff = diff Or (actual(i) Xor expected(i))
                                        Next
                                        valid = (diff = 0)
                                    End Using
                                End If
                            End If
                        Catch ex As FormatException
                        Catch ex As CryptographicException
                        End Try
                        ' A correct password resets the counter and clears any lapsed lock before
                        ' committing.
                        If valid Then
                            Using reset = New SqlCommand(
                                "UPDATE dbo.SystemUsers SET FailedLoginCount=0,LockedUntil=NULL WHERE UserID=@id;", connection, transaction)
                                reset.Parameters.Add("@id", SqlDbType.Int).Value = current.UserID
                                reset.ExecuteNonQuery()
                            End Using
                            transaction.Commit()
                            failure = ""
                            Return True
                        End If
                        ' Example: a count of 4 becomes 5 and sets LockedUntil ten minutes from
                        ' now; a count of 2 becomes 3 and writes NULL.
                        failed += 1
                        Using failCmd = New SqlCommand(
                            "UPDATE dbo.SystemUsers SET FailedLoginCount=@n,LockedUntil=@until WHERE UserID=@id;",
                            connection, transaction)
                            failCmd.Parameters.Add("@id", SqlDbType.Int).Value = current.UserID
                            failCmd.Parameters.Add("@n", SqlDbType.Int).Value = failed
                            Dim untilValue As Object = DBNull.Value
                            If failed >= 5 Then untilValue = DateTime.Now.AddMinutes(10)
                            failCmd.Parameters.Add("@until", SqlDbType.DateTime).Value = untilValue
                            failCmd.ExecuteNonQuery()
                        End Using
                        ' The failure record is committed rather than rolled back, so the attempt
                        ' counts although False is returned.
                        transaction.Commit()
                        failure = "كلمة المرور غير صحيحة."
                        Return False
                    Catch
                        ' Rollback can itself fail on a broken connection, so it is guarded and
                        ' the original exception is rethrown.
                        Try
                            transaction.Rollback()
                        Catch
                        End Try
                        Throw
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ' Any database or conversion error that reaches here is reported as a local
            ' verification failure.
            failure = "تعذر إجراء التحقق المحلي. لم يُغيّر رقم الجوال."
            Return False
        End Try
    End Function

End Class
