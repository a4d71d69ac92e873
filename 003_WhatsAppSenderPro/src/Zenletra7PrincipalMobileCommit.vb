' Completes a school principal's mobile-number change. A server-issued Permit is checked field by
' field against the signed-in school admin. Its signature is then verified with an RSA public key
' whose SHA-256 digest must equal a pinned value, and only after that is the current password
' verified and the database changed. The password step runs through
' Zenletra7PrincipalMobilePasswordStepUp, which commits its own transaction, so it is reached only
' once every permit check has passed. The final write records the OperationId and updates the user
' row in one serializable transaction, so each permit can be applied once at most.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Data.SqlClient

''' <summary>آخر مرحلة لإتمام استبدال رقم جوال مدير المدرسة.</summary>
Public NotInheritable Class Zenletra7PrincipalMobileCommit

    ''' <summary>
    ''' Holds the authorization fields exactly as received; none is trusted until Commit has checked
    ''' its format and the signature that covers the other six.
    ''' </summary>
    Public NotInheritable Class Permit
        Public Property OperationId As Guid
        Public Property SchoolCode As String
        Public Property UserId As Integer
        Public Property OldMobile As String
        Public Property NewMobile As String
        Public Property ExpiresUnixSeconds As Long
        Public Property SignatureBase64 As String
    End Class

    Private Sub New()
    End Sub

    ''' <summary>ينفذ الاستبدال الذري فقط بعد التحقق المحلي الإلزامي من كلمة المرور وتصريح الخادم.</summary>
    Public Shared Function Commit(permit As Permit,
                                  currentPassword As String,
                                  trustedPublicXml As String,
                                  pinnedPublicXmlSha256 As String,
                                  ByRef failure As String) As Boolean
        ' This is the default message for every early False return that does not set its own, and
        ' it is cleared to an empty string only on success.
        failure = "تعذر اعتماد تغيير جوال مدير المدرسة."
        If permit Is Nothing OrElse permit.OperationId = Guid.Empty Then Return False
        If ModuleConnection.IsSecondaryDevice Then
            failure = "تغيير جوال المدير متاح من الجهاز الرئيسي فقط."
            Return False
        End If
        Dim current = SecurityManager.CurrentUser
        If current Is Nothing OrElse current.UserID <= 0 Then Return False
        If Not String.Equals(current.RoleCode, "SCHOOL_ADMIN", StringComparison.OrdinalIgnoreCase) Then Return False
        ' The permit must name the signed-in user; the user name is not in the permit, so the
        ' UPDATE below takes it from the session.
        If permit.UserId <> current.UserID Then Return False
        ' Formats match the column sizes. The school code is 1 to 64 letters, digits, underscores
        ' or hyphens. Each mobile is exactly ten digits starting with 05, e.g. 0512345678.
        If Not Regex.IsMatch(If(permit.SchoolCode, ""), "^[A-Za-z0-9_-]{1,64}$") Then Return False
        If Not Regex.IsMatch(If(permit.OldMobile, ""), "^05[0-9]{8}$") Then Return False
        If Not Regex.IsMatch(If(permit.NewMobile, ""), "^05[0-9]{8}$") Then Return False
        ' A permit that would set the same number again is refused rather than applied as a no-op.
        If permit.OldMobile = permit.NewMobile Then Return False
        ' An empty result means the active school could not be confirmed locally; otherwise it
        ' must equal the permit's school code, ignoring case.
        Dim verifiedSchoolCode = Zenletra7PrincipalMobilePasswordStepUp.ResolveVerifiedSchoolCode()
        If verifiedSchoolCode = "" OrElse
           Not String.Equals(verifiedSchoolCode, permit.SchoolCode, StringComparison.OrdinalIgnoreCase) Then Return False

        ' Current UTC time in whole Unix seconds, the unit of ExpiresUnixSeconds.
        Dim nowUnix = CLng(Math.Floor((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds))
        ' Only expiries from now to 180 seconds ahead pass: with now at 1000, 1000 through 1180
        ' are accepted, 999 is already expired and 1181 lies outside the window.
        If permit.ExpiresUnixSeconds < nowUnix OrElse permit.ExpiresUnixSeconds > nowUnix + 180 Then Return False

        ' The pin must be 64 hex characters, a 32-byte SHA-256 digest, which also guarantees
        ' HexBytes receives an even-length hex string.
        If String.IsNullOrWhiteSpace(trustedPublicXml) OrElse
           Not Regex.IsMatch(If(pinnedPublicXmlSha256, ""), "^[A-Fa-f0-9]{64}$") Then Return False
        Try
            Dim publicXmlBytes = Encoding.UTF8.GetBytes(trustedPublicXml)
            Using digest = SHA256.Create()
                Dim publicXmlHash = digest.ComputeHash(publicXmlBytes)
                Dim pinnedHash = HexBytes(pinnedPublicXmlSha256)
                If pinnedHash.Length <> publicXmlHash.Length Then Return False
                ' XOR differences are OR-ed over every byte instead of returning at the first
                ' mismatch, so the time taken does not reveal where the digests differ.
                Dim mismatch As Integer = 0
                For i = 0 To publicXmlHash.Length - 1
                    mismatch = mismatch Or (publicXmlHash(i) Xor pinnedHash(i))
                Next
                If mismatch <> 0 Then Return False
            End Using
            ' Rebuilds the signed text as eight LF-separated lines in a fixed order, from a
            ' version tag to SELF_SERVICE. Numbers use invariant culture and the GUID uses the
            ' hyphenated D form, so any changed or reordered field fails verification.
            Dim payload = String.Join(vbLf, New String() {
                "DRAVOVO-MOBILE-V1", permit.SchoolCode, permit.UserId.ToString(CultureInfo.InvariantCulture),
                permit.OldMobile, permit.NewMobile, permit.OperationId.ToString("D"),
                permit.ExpiresUnixSeconds.ToString(CultureInfo.InvariantCulture), "SELF_SERVICE"})
            ' A missing signature decodes to an empty array and then fails verification; malformed
            ' Base64 raises FormatException, which is caught below.
            Dim signature = Convert.FromBase64String(If(permit.SignatureBase64, ""))
            Using rsa As New RSACryptoServiceProvider()
                ' Keeps the imported public key from being persisted in the key store.
                rsa.PersistKeyInCsp = False
                rsa.FromXmlString(trustedPublicXml)
                ' Keys shorter than 3072 bits are refused even when the pinned digest matched.
                If rsa.KeySize < 3072 Then Return False
                ' VerifyData hashes the UTF-8 payload with SHA-256 and checks a PKCS#1 v1.5
                ' signature against it.
                If Not rsa.VerifyData(Encoding.UTF8.GetBytes(payload),
                                      CryptoConfig.MapNameToOID("SHA256"),
                                      signature) Then Return False
            End Using
        Catch ex As FormatException
            ' Bad hex, Base64 or key XML and cryptographic errors all end as False with the
            ' default message.
            Return False
        Catch ex As CryptographicException
            Return False
        Catch ex As ArgumentException
            Return False
        End Try

        ' This configuration is refused with its own message before the password step can be
        ' reached.
        If ModuleConnection.IsComplexMainForUserSchools Then
            failure = "تغيير جوال المدير من إدارة المجمع غير معتمد بعد."
            Return False
        End If
        ' The password check commits its attempt counter on a separate connection, so a wrong
        ' password is recorded even though nothing below runs.
        If Not Zenletra7PrincipalMobilePasswordStepUp.VerifyCurrentPrincipal(currentPassword, failure) Then Return False

        Dim connectionString = ModuleConnection.ConnectionString
        Try
            Using connection As New SqlConnection(connectionString)
                connection.Open()
                ' Serializable isolation makes the table creation, the single-use insert and the
                ' conditional update one unit; any failure rolls all three back.
                Using transaction = connection.BeginTransaction(IsolationLevel.Serializable)
                    Try
                        ' Creates the single-use ledger the first time it is needed; OperationId
                        ' as primary key is what limits each permit to one use.
                        Using uses = New SqlCommand(
                            "IF OBJECT_ID(N'dbo.Zenletra7PrincipalMobilePermitUses',N'U') IS NULL " &
                            "CREATE TABLE dbo.Zenletra7PrincipalMobilePermitUses(" &
                            "OperationId UNIQUEIDENTIFIER NOT NULL PRIMARY KEY, UserId INT NOT NULL," &
                            "SchoolCode NVARCHAR(64) NOT NULL, OldMobile NVARCHAR(20) NOT NULL," &
                            "NewMobile NVARCHAR(20) NOT NULL, UsedUtc DATETIME2 NOT NULL DEFAULT SYSUTCDATETIME());",
                            connection, transaction)
                            uses.ExecuteNonQuery()
                        End Using
                        ' Registering an OperationId that was already used violates the primary
                        ' key and raises a SqlException. That exception rolls back and is reported
                        ' as the generic save failure below.
                        Using register = New SqlCommand(
                            "INSERT dbo.Zenletra7PrincipalMobilePermitUses(OperationId,UserId,SchoolCode,OldMobile,NewMobile) " &
                            "VALUES(@op,@u,@school,@old,@new);", connection, transaction)
                            register.Parameters.Add("@op", SqlDbType.UniqueIdentifier).Value = permit.OperationId
                            register.Parameters.Add("@u", SqlDbType.Int).Value = permit.UserId
                            register.Parameters.Add("@school", SqlDbType.NVarChar, 64).Value = permit.SchoolCode
                            register.Parameters.Add("@old", SqlDbType.NVarChar, 20).Value = permit.OldMobile
                            register.Parameters.Add("@new", SqlDbType.NVarChar, 20).Value = permit.NewMobile
                            register.ExecuteNonQuery()
                        End Using
                        ' Re-checks the row at write time. It must still have the same id and
                        ' session user name, the old number, an active status and the school admin
                        ' role, and it must not be locked by the database clock.
                        Using update = New SqlCommand(
                            "UPDATE U SET MobileNumber=@new FROM dbo.SystemUsers AS U " &
                            "INNER JOIN dbo.SystemRoles AS R ON R.RoleID=U.RoleID " &
                            "WHERE U.UserID=@user AND U.UserName=@name AND U.MobileNumber=@old AND U.IsActive=1 " &
                            "AND R.RoleCode=N'SCHOOL_ADMIN' AND (U.LockedUntil IS NULL OR U.LockedUntil < GETDATE());",
                            connection, transaction)
                            update.Parameters.Add("@new", SqlDbType.NVarChar, 20).Value = permit.NewMobile
                            update.Parameters.Add("@user", SqlDbType.Int).Value = current.UserID
                            update.Parameters.Add("@name", SqlDbType.NVarChar, 80).Value = current.UserName
                            update.Parameters.Add("@old", SqlDbType.NVarChar, 20).Value = permit.OldMobile
                            ' Exactly one row must change. Zero means the account changed after
                            ' the permit was issued, so the ledger insert is rolled back too and
                            ' the permit stays unused.
                            If update.ExecuteNonQuery() <> 1 Then
                                transaction.Rollback()
                                failure = "تغيرت بيانات المدير أو صلاحياته؛ لم يتم تعديل رقم الجوال."
                                Return False
                            End If
                        End Using
                        transaction.Commit()
                        failure = ""
                        Return True
                    Catch
                        ' Any other error also undoes the ledger insert and then propagates; only
                        ' SqlException is turned into a False result.
                        transaction.Rollback()
                        Throw
                    End Try
                End Using
            End Using
        Catch ex As SqlException
            failure = "لم يتم حفظ التغيير. تحقق من صلاحية التصريح وحالة حساب المدير."
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns each pair of hex characters into one byte, e.g. "0aFF" gives 0x0A, 0xFF; the
    ''' 64-character pin yields 32 bytes.
    ''' </summary>
    Private Shared Function HexBytes(hex As String) As Byte()
        Dim bytes(hex.Length \ 2 - 1) As Byte
        For i = 0 To bytes.Length - 1
            bytes(i) = Byte.Parse(hex.Substring(i * 2, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
        Next
        Return bytes
    End Function
End Class
