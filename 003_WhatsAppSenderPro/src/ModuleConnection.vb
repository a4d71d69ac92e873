Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text

Module ModuleConnection

    Private Const DefaultDatabaseName As String = "WhatsAppSenderPro"

    ' Windows Crypto API for local-machine DPAPI password storage
    <StructLayout(LayoutKind.Sequential)>
    Private Structure DATA_BLOB
        Public cbData As Integer
        Public pbData As IntPtr
    End Structure

    <DllImport("crypt32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Function CryptUnprotectData(
        ByRef pDataIn As DATA_BLOB, ppszDataDescr As IntPtr,
        pOptionalEntropy As IntPtr, pvReserved As IntPtr,
        pPromptStruct As IntPtr, dwFlags As Integer,
        ByRef pDataOut As DATA_BLOB) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Function LocalFree(hMem As IntPtr) As IntPtr
    End Function

    Private Const CRYPTPROTECT_LOCAL_MACHINE As Integer = 4

    Private ReadOnly ConfigFile As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
        "DRAVOVO", "install.ini")
    Private ReadOnly SchoolContextFile As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
        "DRAVOVO", "school-context.ini")
    Private ReadOnly LegacySchoolContextFile As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
        "DRAVOVO", "school-context.ini")


    ''' <summary>
    ''' Submits this secondary computer's public-key fingerprint to the main
    ''' server. Only one pending request is created per computer; the operator
    ''' must approve it on the main server before this secondary workstation can
    ''' connect. A per-computer RSA key is persisted in the key container and
    ''' only a SHA-256 fingerprint is stored in SQL Server.
    ''' </summary>
    Public Function RegisterSecondaryDeviceApprovalRequest() As String
        If Not IsSecondaryDevice Then Return ""

        Try
            Dim shortId As Byte(), hash As Byte()
            Using rsa As New RSACryptoServiceProvider(2048,
                New CspParameters() With {.KeyContainerName = "DRAVOVO_SecondaryApproval_RSA_v1", .Flags = CspProviderFlags.UseMachineKeyStore})
                rsa.PersistKeyInCsp = True
                Dim publicKeyBlob() As Byte = rsa.ExportCspBlob(False)
                Using sha As SHA256 = SHA256.Create()
                    hash = sha.ComputeHash(publicKeyBlob)

                    ' DeviceId is a UNIQUEIDENTIFIER, so derive a stable 16-byte
                    ' ID from SHA-256 rather than using the truncated hash directly.
                    Dim derivedId(31) As Byte
                    Array.Copy(hash, 0, derivedId, 0, 16)
                    Encoding.ASCII.GetBytes("DRAVOVO-APPROVAL").CopyTo(derivedId, 16)
                    shortId = sha.ComputeHash(derivedId)
                    Array.Resize(shortId, 16)
                End Using
            End Using

            Using cn As New SqlConnection(ComplexDirectoryConnectionString)
                cn.Open()
                Dim sql = "IF EXISTS(SELECT 1 FROM dbo.Zenletra7DeviceApprovals WHERE PublicKeyHash=@hash) BEGIN UPDATE dbo.Zenletra7DeviceApprovals SET LastSeenAt=SYSUTCDATETIME() WHERE PublicKeyHash=@hash; SELECT ApprovalStatus FROM dbo.Zenletra7DeviceApprovals WHERE PublicKeyHash=@hash; END ELSE BEGIN INSERT INTO dbo.Zenletra7DeviceApprovals(DeviceId,DeviceName,PublicKeyHash,ApprovalStatus,RequestedAt,LastSeenAt) VALUES(@id,@name,@hash,N'PENDING',SYSUTCDATETIME(),SYSUTCDATETIME()); SELECT N'PENDING'; END;"
                Using cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.Add("@id", SqlDbType.UniqueIdentifier).Value = New Guid(shortId)
                    cmd.Parameters.Add("@name", SqlDbType.NVarChar, 150).Value = Environment.MachineName
                    cmd.Parameters.Add("@hash", SqlDbType.VarBinary, 32).Value = hash
                    Return Convert.ToString(cmd.ExecuteScalar()).Trim().ToUpperInvariant()
                End Using
            End Using
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Checks the active school against the complex-scoped school permissions
    ''' that the main server grants to this secondary computer. This check runs
    ''' before the local database reconciliation, that is, before dbo.SchoolInfo
    ''' or the selected school context changes.
    ''' </summary>
    Public Function CheckSecondaryDeviceSchoolAccess(ministryNumber As String, ByRef reason As String) As Boolean
        reason = ""
        If Not IsSecondaryDevice Then Return True

        ministryNumber = If(ministryNumber, "").Trim()
        If ministryNumber = "" Then
            reason = "لم يتم تحديد مدرسة صالحة."
            Return False
        End If

        Try
            Dim hash As Byte()
            Using rsa As New RSACryptoServiceProvider(2048,
                New CspParameters() With {.KeyContainerName = "DRAVOVO_SecondaryApproval_RSA_v1", .Flags = CspProviderFlags.UseMachineKeyStore})
                rsa.PersistKeyInCsp = True
                Using sha As SHA256 = SHA256.Create()
                    hash = sha.ComputeHash(rsa.ExportCspBlob(False))
                End Using
            End Using

            Using cn As New SqlConnection(ComplexDirectoryConnectionString)
                cn.Open()

                ' The main server must authorize both the approved device and the
                ' selected school. This prevents an approved laptop from connecting
                ' to other schools even though it can see the network server.
                Using cmd As New SqlCommand("SELECT COUNT(1) FROM dbo.Zenletra7DeviceApprovals A INNER JOIN dbo.Zenletra7DeviceSchoolAccess S ON S.DeviceId=A.DeviceId INNER JOIN dbo.ZENLETRA7ComplexSchoolDirectory D ON D.ComplexCode=S.ComplexCode AND D.MinistryNumber=S.MinistryNumber WHERE A.PublicKeyHash=@hash AND A.ApprovalStatus=N'APPROVED' AND S.MinistryNumber=@ministry AND D.IsEnabled=1;", cn)
                    ' Keep this pre-login authorization check responsive. The
                    ' tables are small; ten seconds is enough for a healthy
                    ' local/network SQL Server round trip during the initial handshake.
                    cmd.CommandTimeout = 10
                    cmd.Parameters.Add("@hash", SqlDbType.VarBinary, 32).Value = hash
                    cmd.Parameters.Add("@ministry", SqlDbType.NVarChar, 100).Value = ministryNumber
                    If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then Return True
                End Using
            End Using

            ' Authorization is mandatory for a secondary laptop; without an
            ' approved grant no school database is opened.
            reason = "هذه المدرسة غير مسموحة للجهاز أو أن اعتماده غير نشط. راجع مدير المجمع."
            Return False

        Catch ex As Exception
            reason = "تعذر التحقق من اعتماد الجهاز على الرئيسي: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>True when this computer was installed as a secondary device.</summary>
    Public ReadOnly Property IsSecondaryDevice() As Boolean
        Get
            Return String.Equals(ReadIniValue("Installation", "DeviceType", "MAIN").Trim(), "SECONDARY", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Returns the currently selected school database. A new database is created per school.
    ''' Secondary laptops use this exact database and never fall back to the founder/default connection string.
    ''' </summary>
    Public ReadOnly Property ActiveSchoolDatabase() As String
        Get
            TryMigrateLegacySchoolContext()
            Dim mainDatabaseName = ReadIniValue("MainServer", "Database", If(IsSecondaryDevice, "", DefaultDatabaseName)).Trim()
            If IsSecondaryDevice AndAlso Not IsValidDatabaseName(mainDatabaseName) Then
                ' A paired secondary device must derive every school database from the
                ' main database created during pairing. It must never silently fall back
                ' to the local/founder database configured by a stale context file.
                Throw New InvalidOperationException("Secondary main database configuration is invalid.")
            End If
            If String.IsNullOrWhiteSpace(mainDatabaseName) Then mainDatabaseName = DefaultDatabaseName

            Dim contextDatabaseName = ReadSimpleIniValue(SchoolContextFile, "SchoolContext", "Database", mainDatabaseName).Trim()
            If Not IsValidDatabaseName(contextDatabaseName) Then
                If IsSecondaryDevice Then
                    Throw New InvalidOperationException("Secondary school context is invalid. No database fallback is allowed.")
                End If
                Return mainDatabaseName
            End If
            Return contextDatabaseName
        End Get
    End Property
    Public ReadOnly Property ActiveSchoolKey() As String
        Get
            TryMigrateLegacySchoolContext()
            Return ReadSimpleIniValue(SchoolContextFile, "SchoolContext", "SchoolKey", "").Trim()
        End Get
    End Property

    Public ReadOnly Property ActiveSchoolName() As String
        Get
            TryMigrateLegacySchoolContext()
            Return ReadSimpleIniValue(SchoolContextFile, "SchoolContext", "SchoolName", "").Trim()
        End Get
    End Property

    Public ReadOnly Property ActiveSchoolMinistryNumber() As String
        Get
            TryMigrateLegacySchoolContext()
            Return ReadSimpleIniValue(SchoolContextFile, "SchoolContext", "MinistryNumber", "").Trim()
        End Get
    End Property

    ''' <summary>
    ''' Verifies before opening a school that SQL Server contains its database and
    ''' that the database is at least partially initialized. This deliberately
    ''' does not create a missing database: disaster recovery should be explicit
    ''' and must not silently substitute a new/default dataset.
    ''' </summary>
    Public Function CheckSchoolDatabaseReady(databaseName As String, ByRef errorMessage As String) As Boolean
        errorMessage = ""
        databaseName = If(databaseName, "").Trim()
        If Not IsValidDatabaseName(databaseName) Then
            errorMessage = "اسم قاعدة بيانات المدرسة غير صالح."
            Return False
        End If
        Try
            ' Secondary laptops use a SQL Server login, while the primary uses
            ' Windows authentication. Build the same login context that will be
            ' used by the school window to avoid false Integrated Security
            ' failures on the main computer.
            Dim b As New SqlConnectionStringBuilder(ConnectionString)
            b.InitialCatalog = "master"
            Using cn As New SqlConnection(b.ConnectionString)
                cn.Open()
                Using cmd As New SqlCommand("SELECT DB_ID(@db)", cn)
                    cmd.Parameters.Add("@db", SqlDbType.NVarChar, 128).Value = databaseName
                    If cmd.ExecuteScalar() Is DBNull.Value Then
                        errorMessage = "قاعدة بيانات المدرسة " & databaseName & " غير موجودة على SQL Server. يجب تجهيزها قبل الدخول."
                        Return False
                    End If
                End Using
            End Using

            b.InitialCatalog = databaseName
            Using cn As New SqlConnection(b.ConnectionString)
                cn.Open()
                Using cmd As New SqlCommand("SELECT CASE WHEN OBJECT_ID(N'dbo.SchoolInfo',N'U') IS NOT NULL AND OBJECT_ID(N'dbo.SystemUsers',N'U') IS NOT NULL THEN 1 ELSE 0 END", cn)
                    If Convert.ToInt32(cmd.ExecuteScalar()) <> 1 Then
                        errorMessage = "قاعدة " & databaseName & " موجودة لكن جداول المدرسة الأساسية غير جاهزة."
                        Return False
                    End If
                End Using
            End Using
            Return True
        Catch ex As Exception
            errorMessage = "تعذر الاتصال بقاعدة المدرسة " & databaseName & ": " & ex.Message
            Return False
        End Try
    End Function

    Private Sub TraceSchoolContext(actionName As String)
        Try
            Dim p = Path.Combine(Path.GetTempPath(), "DRAVOVO-school-context-trace.log")
            Dim s = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " | " & actionName &
                " | Exists=" & File.Exists(SchoolContextFile).ToString() &
                " | Context=" & SchoolContextFile & Environment.NewLine &
                (New StackTrace(1, True)).ToString() & Environment.NewLine &
                "=================================================" & Environment.NewLine
            File.AppendAllText(p, s, New UTF8Encoding(False))
        Catch
            ' Trace logging must never alter login/logout flow.
        End Try
    End Sub

    Public Sub SetActiveSchool(schoolKey As String, schoolName As String, ministryNumber As String, databaseName As String)
        schoolKey = If(schoolKey, "").Trim()
        schoolName = If(schoolName, "").Trim()
        ministryNumber = If(ministryNumber, "").Trim()
        databaseName = If(databaseName, "").Trim()

        If schoolKey = "" Then Throw New ArgumentException("مفتاح المدرسة مطلوب.", NameOf(schoolKey))
        If schoolName = "" Then Throw New ArgumentException("اسم المدرسة مطلوب.", NameOf(schoolName))
        If ministryNumber = "" Then Throw New ArgumentException("الرقم الوزاري مطلوب.", NameOf(ministryNumber))
        If Not IsValidDatabaseName(databaseName) Then Throw New ArgumentException("اسم قاعدة بيانات المدرسة غير صالح.", NameOf(databaseName))

        EnsureZenletra7UserFolder()

        Dim lines() As String = {
            "[SchoolContext]",
            "SchoolKey=" & schoolKey,
            "SchoolName=" & schoolName,
            "MinistryNumber=" & ministryNumber,
            "Database=" & databaseName
        }

        Try
            Dim tempPath = SchoolContextFile & ".tmp"
            File.WriteAllLines(tempPath, lines, New UTF8Encoding(False))
            TraceSchoolContext("SetActiveSchool: before replace; target=" & databaseName)
            If File.Exists(SchoolContextFile) Then File.Delete(SchoolContextFile)
            File.Move(tempPath, SchoolContextFile)
            TraceSchoolContext("SetActiveSchool: after replace; target=" & databaseName)
        Catch ex As UnauthorizedAccessException
            Throw New InvalidOperationException("تعذر حفظ اختيار المدرسة الحالية. تحقق من صلاحية حساب ويندوز ثم أعد المحاولة.", ex)
        Catch ex As IOException
            Throw New InvalidOperationException("تعذر حفظ اختيار المدرسة الحالية لأن ملف الإعدادات مستخدم أو غير متاح.", ex)
        End Try
    End Sub

    Public Sub ClearActiveSchool()
        TraceSchoolContext("ClearActiveSchool: entry")
        Try
            If File.Exists(SchoolContextFile) Then
                File.Delete(SchoolContextFile)
            End If
            TraceSchoolContext("ClearActiveSchool: after deletion")
            Try
                ' Old versions wrote school-context.ini under CommonApplicationData.
                ' Remove that legacy file too, otherwise the next sign-in recreates it
                ' under %PROGRAMDATA% and the school-selection screen cannot show,
                ' especially for Windows administrator accounts.
                If File.Exists(LegacySchoolContextFile) Then
                    File.Delete(LegacySchoolContextFile)
                End If
            Catch
                ' An empty per-user context stops the legacy file from being copied back.
                EnsureZenletra7UserFolder()
                File.WriteAllLines(SchoolContextFile, {"[SchoolContext]"}, New UTF8Encoding(False))
            End Try
        Catch ex As Exception
            Throw New InvalidOperationException("تعذر مسح اختيار المدرسة الحالية.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Complex directory metadata lives once in the primary system database.
    ''' Every school has its own database and must always point at the primary
    ''' server for this directory, even if another school database is currently
    ''' active. This prevents MinistryNumber/ComplexCode queries from being sent to
    ''' the currently selected school database.
    ''' </summary>
    Public ReadOnly Property ComplexDirectoryConnectionString() As String
        Get
            Dim b As New SqlConnectionStringBuilder(ConnectionString)
            If IsSecondaryDevice Then
                Dim systemDb = ReadIniValue("MainServer", "Database", "").Trim()
                If Not IsValidDatabaseName(systemDb) Then
                    Throw New InvalidOperationException("قاعدة المجمع الرئيسية غير صالحة.")
                End If
                b.InitialCatalog = systemDb
            Else
                b.InitialCatalog = DefaultDatabaseName
            End If
            Return b.ConnectionString
        End Get
    End Property

    ''' <summary>
    ''' Returns the correct SQL Server connection string depending on device type.
    ''' MAIN      -> Windows Authentication (IntegratedSecurity=True)
    ''' SECONDARY -> SQL Server Authentication with DPAPI-decrypted password
    ''' </summary>
    Public ReadOnly Property ConnectionString() As String
        Get
            Dim deviceType As String = ReadIniValue("Installation", "DeviceType", "MAIN").Trim().ToUpperInvariant()
            Dim schoolDatabase As String = ActiveSchoolDatabase
            If deviceType <> "SECONDARY" Then
                Dim b As New SqlConnectionStringBuilder With {
                    .DataSource = ".\SQLEXPRESS",
                    .InitialCatalog = schoolDatabase,
                    .IntegratedSecurity = True,
                    .TrustServerCertificate = True,
                    .ConnectTimeout = 10
                }
                Return b.ConnectionString
            End If
            Dim server As String = ReadIniValue("MainServer", "IPAddress", "").Trim()
            Dim port As String = ReadIniValue("MainServer", "SqlPort", "1433").Trim()
            Dim sqlUser As String = ReadIniValue("MainServer", "SqlUser", "").Trim()
            Dim protectedPwd As String = ReadIniValue("MainServer", "SqlPasswordProtected", "").Trim()
            If String.IsNullOrWhiteSpace(server) OrElse
               String.IsNullOrWhiteSpace(sqlUser) OrElse
               String.IsNullOrWhiteSpace(protectedPwd) Then
                Throw New InvalidOperationException(
                    "لم يتم العثور على إعدادات الجهاز الرئيسي. " &
                    "أعد تثبيت DRAVOVO كجهاز فرعي أثناء اتصال الجهازين بنفس الشبكة.")
            End If
            Dim plainPwd As String = UnprotectPasswordWithWindowsDpapi(protectedPwd)
            Dim sb As New SqlConnectionStringBuilder With {
                .DataSource = server & "," & port,
                .InitialCatalog = schoolDatabase,
                .UserID = sqlUser,
                .Password = plainPwd,
                .IntegratedSecurity = False,
                .TrustServerCertificate = True,
                .ConnectTimeout = 10,
                .PersistSecurityInfo = False
            }
            Return sb.ConnectionString
        End Get
    End Property

    Private Function IsValidDatabaseName(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) OrElse value.Length > 100 Then Return False
        For Each c As Char In value
            If Not ((c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse c = "_"c) Then Return False
        Next
        Return True
    End Function


    Private Sub EnsureZenletra7UserFolder()
        Dim folder = Path.GetDirectoryName(SchoolContextFile)
        If String.IsNullOrWhiteSpace(folder) Then Throw New InvalidOperationException("تعذر تحديد مجلد إعدادات DRAVOVO.")
        If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
    End Sub

    Private Sub TryMigrateLegacySchoolContext()
        Try
            If File.Exists(SchoolContextFile) Then Return
            If Not File.Exists(LegacySchoolContextFile) Then Return
            EnsureZenletra7UserFolder()
            Dim lines = File.ReadAllLines(LegacySchoolContextFile, Encoding.UTF8)
            File.WriteAllLines(SchoolContextFile, lines, New UTF8Encoding(False))
        Catch
        End Try
    End Sub

    Private Function UnprotectPasswordWithWindowsDpapi(protectedValue As String) As String
        Dim encryptedBytes As Byte()
        Try
            encryptedBytes = Convert.FromBase64String(protectedValue)
        Catch ex As Exception
            Throw New InvalidOperationException("بيانات الاتصال المحفوظة للجهاز الفرعي غير صالحة.", ex)
        End Try
        If encryptedBytes Is Nothing OrElse encryptedBytes.Length = 0 Then
            Throw New InvalidOperationException("بيانات الاتصال المحفوظة للجهاز الفرعي فارغة.")
        End If
        Dim inBlob As New DATA_BLOB()
        Dim outBlob As New DATA_BLOB()
        Dim inPtr As IntPtr = IntPtr.Zero
        Try
            inPtr = Marshal.AllocHGlobal(encryptedBytes.Length)
            Marshal.Copy(encryptedBytes, 0, inPtr, encryptedBytes.Length)
            inBlob.cbData = encryptedBytes.Length
            inBlob.pbData = inPtr
            If Not CryptUnprotectData(inBlob, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, CRYPTPROTECT_LOCAL_MACHINE, outBlob) Then
                Dim err = Marshal.GetLastWin32Error()
                Throw New InvalidOperationException("تعذر فك تشفير بيانات اتصال الجهاز الرئيسي. رمز ويندوز: " & err.ToString())
            End If
            If outBlob.pbData = IntPtr.Zero OrElse outBlob.cbData <= 0 Then
                Throw New InvalidOperationException("تعذر قراءة كلمة مرور اتصال الجهاز الرئيسي.")
            End If
            Dim outBytes(outBlob.cbData - 1) As Byte
            Marshal.Copy(outBlob.pbData, outBytes, 0, outBlob.cbData)
            Return Encoding.UTF8.GetString(outBytes)
        Finally
            If inPtr <> IntPtr.Zero Then Marshal.FreeHGlobal(inPtr)
            If outBlob.pbData <> IntPtr.Zero Then LocalFree(outBlob.pbData)
        End Try
    End Function

    Private Function ReadIniValue(sectionName As String, keyName As String, defaultValue As String) As String
        Return ReadSimpleIniValue(ConfigFile, sectionName, keyName, defaultValue)
    End Function

    Private Function ReadSimpleIniValue(filePath As String, sectionName As String, keyName As String, defaultValue As String) As String
        If Not File.Exists(filePath) Then Return defaultValue
        Dim lines() As String
        Try
            lines = File.ReadAllLines(filePath, Encoding.UTF8)
        Catch
            Return defaultValue
        End Try
        Dim currentSection As String = ""
        For Each line In lines
            Dim trimmed = line.Trim()
            If trimmed.Length = 0 OrElse trimmed.StartsWith(";") OrElse trimmed.StartsWith("#") Then Continue For
            If trimmed.StartsWith("[") AndAlso trimmed.EndsWith("]") Then
                currentSection = trimmed.Substring(1, trimmed.Length - 2).Trim()
                Continue For
            End If
            If currentSection.Equals(sectionName, StringComparison.OrdinalIgnoreCase) Then
                Dim eqIndex = trimmed.IndexOf("="c)
                If eqIndex > 0 Then
                    Dim key = trimmed.Substring(0, eqIndex).Trim()
                    If key.Equals(keyName, StringComparison.OrdinalIgnoreCase) Then
                        Return trimmed.Substring(eqIndex + 1).Trim()
                    End If
                End If
            End If
        Next
        Return defaultValue
    End Function


    ''' <summary>
    ''' Detect a complex main device in school-list mode. On the main computer,
    ''' the complex file selects the library and the per-user school context file
    ''' selects the already-open school database. Its value must exist in the
    ''' complex school directory stored in the primary system database for the
    ''' active complex, otherwise the user is treated as an ordinary single-school user.
    ''' Password/session validity is checked by the login query against the school database.
    ''' </summary>
    Public ReadOnly Property IsComplexMainForUserSchools() As Boolean
        Get
            If IsSecondaryDevice Then Return False
            Try
                Dim complexFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "DRAVOVO", "complex-schools.ini")
                If Not File.Exists(complexFile) Then Return False
                Dim complexCode = ReadSimpleIniValue(complexFile, "Complex", "ComplexCode", "").Trim()
                If complexCode = "" Then
                    For Each line In File.ReadAllLines(complexFile, Encoding.UTF8)
                        Dim t = line.Trim()
                        If t.StartsWith("ComplexCode=", StringComparison.OrdinalIgnoreCase) Then
                            complexCode = t.Substring("ComplexCode=".Length).Trim()
                            Exit For
                        End If
                    Next
                End If
                If Not complexCode.StartsWith("CMP", StringComparison.OrdinalIgnoreCase) Then Return False
                Dim schoolDatabase As String = ActiveSchoolDatabase
                Dim ministryNumber As String = ActiveSchoolMinistryNumber
                If ministryNumber = "" OrElse Not IsValidDatabaseName(schoolDatabase) Then Return False

                ' ComplexCode/SchoolKey are random codes, not MinistryNumber.
                ' The user-level context proves which school database is open;
                ' validation uses the current MinistryNumber + DatabaseName pair.
                Using cn As New SqlConnection(ComplexDirectoryConnectionString)
                    cn.Open()
                    Using cmd As New SqlCommand("IF OBJECT_ID(N'dbo.ZENLETRA7ComplexSchoolDirectory',N'U') IS NULL SELECT 0 ELSE SELECT COUNT(1) FROM dbo.ZENLETRA7ComplexSchoolDirectory WHERE ComplexCode=@cmp AND MinistryNumber=@ministry AND DatabaseName=@db AND IsEnabled=1", cn)
                        cmd.CommandTimeout = 5
                        cmd.Parameters.Add("@cmp", SqlDbType.NVarChar, 100).Value = complexCode
                        cmd.Parameters.Add("@ministry", SqlDbType.NVarChar, 100).Value = ministryNumber
                        cmd.Parameters.Add("@db", SqlDbType.NVarChar, 128).Value = schoolDatabase
                        Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
                    End Using
                End Using
            Catch
                Return False
            End Try
        End Get
    End Property

End Module
