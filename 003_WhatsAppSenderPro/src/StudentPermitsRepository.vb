' Stores and reads student permits and the school's period timetable in SQL Server, opening a new
' connection for every call. EnsureTables must run first on the main device to create or migrate
' the permit, period and schedule-settings tables; on a secondary device it only checks that this
' was done. LoadPeriods asks GetCurrentScheduleType which timetable is active, and
' GetCurrentPeriod picks the period covering a given time, which a caller can copy into a permit.
' SavePermit numbers and inserts a permit inside one serializable transaction, and
' MarkPermitPrinted and LoadTodayPermits then update and list the stored permits.
Imports System.Data
Imports System.Data.SqlClient

Public Class StudentPermitsRepository

    ''' <summary>
    ''' Captured once at construction, so a later change to ModuleConnection.ConnectionString does
    ''' not reach an existing instance; every method except the secondary-device check in
    ''' EnsureTables uses this copy.
    ''' </summary>
    Private ReadOnly _connectionString As String

    Public Sub New()
        _connectionString = ModuleConnection.ConnectionString
    End Sub

    ''' <summary>
    ''' Schema setup that can run at every start-up, because each step first tests the catalog or is
    ''' wrapped in an IF guard. On a secondary device it creates nothing and throws
    ''' InvalidOperationException unless all three tables, the ScheduleType column and the composite
    ''' period index already exist, so a secondary device depends on a prior run on the main device.
    ''' </summary>
    Public Sub EnsureTables()
        If ModuleConnection.IsSecondaryDevice Then
            Using secondaryConnection As New SqlConnection(ModuleConnection.ConnectionString)
                secondaryConnection.Open()
                Using check As New SqlCommand("
SELECT CASE WHEN 
OBJECT_ID(N'dbo.StudentPermits',N'U') IS NOT NULL
AND OBJECT_ID(N'dbo.SchoolPeriods',N'U') IS NOT NULL
AND OBJECT_ID(N'dbo.SchoolScheduleSettings',N'U') IS NOT NULL
AND COL_LENGTH(N'dbo.SchoolPeriods',N'ScheduleType') IS NOT NULL
AND EXISTS (SELECT 1 FROM sys.indexes WHERE object_id=OBJECT_ID(N'dbo.SchoolPeriods') AND name=N'UX_SchoolPeriods_Schedule_Period')
 THEN 1 ELSE 0 END", secondaryConnection)
                    If CInt(check.ExecuteScalar()) <> 1 Then
                        Throw New InvalidOperationException("Secondary school database schema is not ready. Run the main-device database update first.")
                    End If
                End Using
            End Using
            Return
        End If

        Using con As New SqlConnection(_connectionString)
            con.Open()

            ' Creates the permit table and its two indexes only when the table is missing; an
            ' existing table is not altered by this command.
            Using cmd As New SqlCommand("
IF OBJECT_ID(N'dbo.StudentPermits', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.StudentPermits (
        PermitID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
        PermitNumber NVARCHAR(30) NOT NULL UNIQUE,
        ContactID INT NOT NULL,
        PermitType NVARCHAR(20) NOT NULL,
        PermitDate DATE NOT NULL,
        PermitTime DATETIME NOT NULL,
        PeriodNumber INT NOT NULL DEFAULT(0),
        PeriodName NVARCHAR(100) NULL,
        Reason NVARCHAR(250) NULL,
        GuardianName NVARCHAR(150) NULL,
        GuardianRelation NVARCHAR(80) NULL,
        GuardianMobile NVARCHAR(30) NULL,
        IssuedBy NVARCHAR(150) NULL,
        PrintedAt DATETIME NULL,
        Notes NVARCHAR(500) NULL,
        CreatedAt DATETIME NOT NULL DEFAULT(GETDATE()),
        UpdatedAt DATETIME NULL
    );

    CREATE INDEX IX_StudentPermits_Date ON dbo.StudentPermits(PermitDate);
    CREATE INDEX IX_StudentPermits_ContactDate ON dbo.StudentPermits(ContactID, PermitDate);
END;", con)
                ' Each schema command gets 90 seconds instead of the SqlCommand default of 30.
                cmd.CommandTimeout = 90
                cmd.ExecuteNonQuery()
            End Using

            Using cmd As New SqlCommand("
IF OBJECT_ID(N'dbo.SchoolPeriods', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.SchoolPeriods (
        PeriodID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
        ScheduleType NVARCHAR(20) NOT NULL,
        PeriodNumber INT NOT NULL,
        PeriodName NVARCHAR(100) NOT NULL,
        StartTime TIME(0) NOT NULL,
        EndTime TIME(0) NOT NULL,
        IsActive BIT NOT NULL DEFAULT(1),
        CreatedAt DATETIME NOT NULL DEFAULT(GETDATE()),
        UpdatedAt DATETIME NULL
    );
END;", con)
                cmd.CommandTimeout = 90
                cmd.ExecuteNonQuery()
            End Using

            ' ScheduleType is brought in over three separate commands: added as nullable so
            ' existing rows are accepted, backfilled with the default schedule type, then
            ' tightened to NOT NULL. Running the ALTER COLUMN first would fail on any row still
            ' NULL, and keeping the ADD in its own batch lets the following UPDATE compile against
            ' the new column.
            Dim periodScheduleColumnExists As Boolean = False
            Using checkCmd As New SqlCommand("
SELECT CASE WHEN COL_LENGTH(N'dbo.SchoolPeriods', N'ScheduleType') IS NULL THEN 0 ELSE 1 END", con)
                periodScheduleColumnExists = CInt(checkCmd.ExecuteScalar()) = 1
            End Using

            If Not periodScheduleColumnExists Then
                Using alterCmd As New SqlCommand("
ALTER TABLE dbo.SchoolPeriods
ADD ScheduleType NVARCHAR(20) NULL;", con)
                    alterCmd.CommandTimeout = 90
                    alterCmd.ExecuteNonQuery()
                End Using
            End If

            Using fillCmd As New SqlCommand("
UPDATE dbo.SchoolPeriods
SET ScheduleType = N'شتوي'
WHERE ScheduleType IS NULL OR LTRIM(RTRIM(ScheduleType)) = N'';", con)
                fillCmd.CommandTimeout = 90
                fillCmd.ExecuteNonQuery()
            End Using

            ' Runs on every call; on a column that is already NOT NULL it changes nothing.
            Using alterCmd As New SqlCommand("
ALTER TABLE dbo.SchoolPeriods
ALTER COLUMN ScheduleType NVARCHAR(20) NOT NULL;", con)
                alterCmd.CommandTimeout = 90
                alterCmd.ExecuteNonQuery()
            End Using

            ' Looks for a UNIQUE constraint whose index covers PeriodNumber alone, which would
            ' stop two schedule types from sharing a period number. With no match ExecuteScalar
            ' returns Nothing, Convert.ToString turns it into an empty string, and nothing is
            ' dropped. Because of TOP 1, each run drops at most one such constraint.
            Dim periodNumberConstraintName As String = ""
            Using findCmd As New SqlCommand("
SELECT TOP 1 KC.name
FROM sys.key_constraints KC
WHERE KC.parent_object_id = OBJECT_ID(N'dbo.SchoolPeriods')
AND KC.type = N'UQ'
AND (
    SELECT COUNT(*)
    FROM sys.index_columns IC
    WHERE IC.object_id = KC.parent_object_id
      AND IC.index_id = KC.unique_index_id
) = 1
AND EXISTS (
    SELECT 1
    FROM sys.index_columns IC
    INNER JOIN sys.columns C ON C.object_id = IC.object_id AND C.column_id = IC.column_id
    WHERE IC.object_id = KC.parent_object_id
      AND IC.index_id = KC.unique_index_id
      AND C.name = N'PeriodNumber'
);", con)
                periodNumberConstraintName = Convert.ToString(findCmd.ExecuteScalar()).Trim()
            End Using

            If periodNumberConstraintName <> "" Then
                ' Doubling any closing bracket keeps the catalog name intact inside the
                ' bracket-quoted identifier of this concatenated DDL.
                Dim escapedConstraintName As String = periodNumberConstraintName.Replace("]", "]]")
                Using dropCmd As New SqlCommand("ALTER TABLE dbo.SchoolPeriods DROP CONSTRAINT [" & escapedConstraintName & "];", con)
                    dropCmd.CommandTimeout = 90
                    dropCmd.ExecuteNonQuery()
                End Using
            End If

            ' Same search for a standalone unique index (not a primary key or constraint) on
            ' PeriodNumber alone. The composite index built below is excluded by name, so a later
            ' run never drops it.
            Dim periodNumberIndexName As String = ""
            Using findIndexCmd As New SqlCommand("
SELECT TOP 1 I.name
FROM sys.indexes I
WHERE I.object_id = OBJECT_ID(N'dbo.SchoolPeriods')
AND I.is_unique = 1
AND I.is_primary_key = 0
AND I.is_unique_constraint = 0
AND I.name <> N'UX_SchoolPeriods_Schedule_Period'
AND (
    SELECT COUNT(*)
    FROM sys.index_columns IC
    WHERE IC.object_id = I.object_id
      AND IC.index_id = I.index_id
) = 1
AND EXISTS (
    SELECT 1
    FROM sys.index_columns IC
    INNER JOIN sys.columns C ON C.object_id = IC.object_id AND C.column_id = IC.column_id
    WHERE IC.object_id = I.object_id
      AND IC.index_id = I.index_id
      AND C.name = N'PeriodNumber'
);", con)
                periodNumberIndexName = Convert.ToString(findIndexCmd.ExecuteScalar()).Trim()
            End Using

            If periodNumberIndexName <> "" Then
                Dim escapedIndexName As String = periodNumberIndexName.Replace("]", "]]")
                Using dropIndexCmd As New SqlCommand("DROP INDEX [" & escapedIndexName & "] ON dbo.SchoolPeriods;", con)
                    dropIndexCmd.CommandTimeout = 90
                    dropIndexCmd.ExecuteNonQuery()
                End Using
            End If

            ' Built only after the backfill and the drops, so uniqueness applies per schedule type
            ' and period number together: period 3 may exist once for each schedule type, but not
            ' twice for the same one.
            Using cmd As New SqlCommand("
IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE object_id = OBJECT_ID(N'dbo.SchoolPeriods') AND name = N'UX_SchoolPeriods_Schedule_Period')
BEGIN
    CREATE UNIQUE INDEX UX_SchoolPeriods_Schedule_Period ON dbo.SchoolPeriods(ScheduleType, PeriodNumber);
END;", con)
                cmd.CommandTimeout = 90
                cmd.ExecuteNonQuery()
            End Using

            Using cmd As New SqlCommand("
IF OBJECT_ID(N'dbo.SchoolScheduleSettings', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.SchoolScheduleSettings (
        SettingID INT NOT NULL PRIMARY KEY,
        CurrentScheduleType NVARCHAR(20) NOT NULL,
        UpdatedAt DATETIME NOT NULL DEFAULT(GETDATE())
    );
END;", con)
                cmd.CommandTimeout = 90
                cmd.ExecuteNonQuery()
            End Using

            ' Seeds the single settings row, key 1, that GetCurrentScheduleType reads, using the
            ' default schedule type; an existing row is left unchanged.
            Using cmd As New SqlCommand("
IF NOT EXISTS (SELECT 1 FROM dbo.SchoolScheduleSettings WHERE SettingID = 1)
BEGIN
    INSERT INTO dbo.SchoolScheduleSettings (SettingID, CurrentScheduleType)
    VALUES (1, N'شتوي');
END;", con)
                cmd.CommandTimeout = 90
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns up to maximumRows active contacts; a value of 0 or below is raised to 1. The search
    ''' text is normalized first, and the SQL applies the same five letter substitutions to
    ''' FullName, so a name typed with a different letter form still matches. An empty text matches
    ''' every active contact. Names that start with the text sort before names that only contain it,
    ''' then by FullName.
    ''' </summary>
    Public Function SearchStudents(searchText As String, Optional maximumRows As Integer = 500) As List(Of StudentPermitStudent)
        Dim result As New List(Of StudentPermitStudent)
        Dim text As String = NormalizeArabicSearchText(searchText)

        Using con As New SqlConnection(_connectionString)
            con.Open()

            Dim sql As String =
"SELECT TOP (@MaximumRows) C.ContactID, ISNULL(C.NationalID, N'') AS NationalID, ISNULL(C.FullName, N'') AS StudentName, ISNULL(C.GradeName, N'') AS GradeName, ISNULL(C.ClassName, N'') AS ClassName, ISNULL(C.PhoneNumber, N'') AS ParentMobile " &
"FROM WhatsAppContacts C " &
"WHERE ISNULL(C.IsActive, 1) = 1 " &
"AND (@SearchText = N'' " &
"    OR REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ISNULL(C.FullName, N''), N'أ', N'ا'), N'إ', N'ا'), N'آ', N'ا'), N'ى', N'ي'), N'ة', N'ه') LIKE @StartsWith " &
"    OR REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ISNULL(C.FullName, N''), N'أ', N'ا'), N'إ', N'ا'), N'آ', N'ا'), N'ى', N'ي'), N'ة', N'ه') LIKE @Contains " &
"    OR ISNULL(C.NationalID, N'') LIKE @Contains " &
"    OR ISNULL(C.PhoneNumber, N'') LIKE @Contains) " &
"ORDER BY CASE WHEN REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ISNULL(C.FullName, N''), N'أ', N'ا'), N'إ', N'ا'), N'آ', N'ا'), N'ى', N'ي'), N'ة', N'ه') LIKE @StartsWith THEN 0 ELSE 1 END, C.FullName"

            Using cmd As New SqlCommand(sql, con)
                cmd.Parameters.Add("@MaximumRows", SqlDbType.Int).Value = Math.Max(1, maximumRows)
                cmd.Parameters.Add("@SearchText", SqlDbType.NVarChar, 200).Value = text
                ' Both patterns come from the same normalized text: the prefix pattern filters and
                ' ranks names, and the substring pattern matches name, NationalID and PhoneNumber.
                cmd.Parameters.Add("@StartsWith", SqlDbType.NVarChar, 210).Value = text & "%"
                cmd.Parameters.Add("@Contains", SqlDbType.NVarChar, 210).Value = "%" & text & "%"

                Using rd As SqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        ' ISNULL in the query already turns NULL text columns into empty strings,
                        ' so the conversions here do not meet DBNull.
                        result.Add(New StudentPermitStudent() With {
                            .ContactID = Convert.ToInt32(rd("ContactID")),
                            .NationalID = Convert.ToString(rd("NationalID")),
                            .StudentName = Convert.ToString(rd("StudentName")),
                            .GradeName = Convert.ToString(rd("GradeName")),
                            .ClassName = Convert.ToString(rd("ClassName")),
                            .ParentMobile = Convert.ToString(rd("ParentMobile"))
                        })
                    End While
                End Using
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Returns the stored type only when it equals, after trimming, the one alternative value
    ''' tested here. A missing row, NULL, any other text, or any exception, including a missing
    ''' table, yields the default type, which is the same value EnsureTables seeds and backfills.
    ''' </summary>
    Public Function GetCurrentScheduleType() As String
        Try
            Using con As New SqlConnection(_connectionString)
                con.Open()
                Using cmd As New SqlCommand("SELECT TOP 1 CurrentScheduleType FROM SchoolScheduleSettings WHERE SettingID = 1", con)
                    Dim value As String = Convert.ToString(cmd.ExecuteScalar()).Trim()
                    If value = "صيفي" Then Return "صيفي"
                End Using
            End Using
        Catch
        End Try

        Return "شتوي"
    End Function

    ''' <summary>
    ''' Each call uses two connections, one inside GetCurrentScheduleType and one here. Only active
    ''' periods of the current schedule type are returned, ordered by PeriodNumber, and rows with a
    ''' NULL IsActive count as active. TIME(0) columns arrive from the reader as TimeSpan, which is
    ''' what the casts expect.
    ''' </summary>
    Public Function LoadPeriods() As List(Of SchoolPeriodInfo)
        Dim result As New List(Of SchoolPeriodInfo)
        Dim currentScheduleType As String = GetCurrentScheduleType()

        Using con As New SqlConnection(_connectionString)
            con.Open()

            Dim sql As String =
"SELECT ScheduleType, PeriodNumber, PeriodName, StartTime, EndTime " &
"FROM SchoolPeriods " &
"WHERE ISNULL(IsActive, 1) = 1 AND ScheduleType = @ScheduleType " &
"ORDER BY PeriodNumber"

            Using cmd As New SqlCommand(sql, con)
                cmd.Parameters.Add("@ScheduleType", SqlDbType.NVarChar, 20).Value = currentScheduleType
                Using rd As SqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        result.Add(New SchoolPeriodInfo() With {
                            .ScheduleType = Convert.ToString(rd("ScheduleType")),
                            .PeriodNumber = Convert.ToInt32(rd("PeriodNumber")),
                            .PeriodName = Convert.ToString(rd("PeriodName")),
                            .StartTime = CType(rd("StartTime"), TimeSpan),
                            .EndTime = CType(rd("EndTime"), TimeSpan)
                        })
                    End While
                End Using
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Reloads the periods from the database on every call and returns the first one, in
    ''' period-number order, whose half-open range contains the time. With periods 08:00–08:45 and
    ''' 08:45–09:30, a time of 08:45 returns the second. A time in a gap between periods or outside
    ''' the day returns Nothing, and callers must handle that.
    ''' </summary>
    Public Function GetCurrentPeriod(currentTime As TimeSpan) As SchoolPeriodInfo
        For Each item In LoadPeriods()
            If currentTime >= item.StartTime AndAlso currentTime < item.EndTime Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Sets PermitNumber and PermitID on the record passed in and returns that same instance. The
    ''' duplicate check, the count behind the number and the insert all run in one serializable
    ''' transaction, so they see a stable set of rows. A concurrent save for the same day waits on
    ''' the range locks instead of reading the same count.
    ''' </summary>
    Public Function SavePermit(record As StudentPermitRecord) As StudentPermitRecord
        If record Is Nothing Then Throw New ArgumentNullException("record")

        Using con As New SqlConnection(_connectionString)
            con.Open()

            Using tr As SqlTransaction = con.BeginTransaction(Data.IsolationLevel.Serializable)
                Try
                    ' Permits of this type are limited to one per student per permit date, and the
                    ' ordinal comparison requires an exact match of the type text. Other types
                    ' skip this check.
                    If String.Equals(record.PermitType, "خروج", StringComparison.Ordinal) Then
                        Dim existingPermitNumber As String = ""

                        Using checkCmd As New SqlCommand("
SELECT TOP 1 PermitNumber
FROM dbo.StudentPermits WITH (UPDLOCK, HOLDLOCK)
WHERE ContactID = @ContactID
  AND PermitType = N'خروج'
  AND PermitDate = @PermitDate
ORDER BY PermitID DESC", con, tr)
                            checkCmd.Parameters.Add("@ContactID", SqlDbType.Int).Value = record.ContactID
                            checkCmd.Parameters.Add("@PermitDate", SqlDbType.Date).Value = record.PermitDate.Date

                            ' No earlier permit makes ExecuteScalar return Nothing; the DBNull
                            ' test also covers a stored NULL.
                            Dim existingValue = checkCmd.ExecuteScalar()
                            If existingValue IsNot Nothing AndAlso existingValue IsNot DBNull.Value Then
                                existingPermitNumber = Convert.ToString(existingValue).Trim()
                            End If
                        End Using

                        ' The message carries the existing permit number, and the Catch below
                        ' rolls back and rethrows it to the caller.
                        If existingPermitNumber <> "" Then
                            Throw New ApplicationException("لا يمكن إصدار إذن خروج جديد لهذا الطالب." & vbCrLf & vbCrLf &
                                "يوجد له إذن خروج صادر اليوم." & vbCrLf &
                                "رقم الإذن: " & existingPermitNumber)
                        End If
                    End If

                    ' Numbering happens inside the same transaction and after the duplicate check,
                    ' so the locked count it reads matches the row about to be inserted.
                    record.PermitNumber = CreatePermitNumber(record.PermitType, record.PermitDate, con, tr)

                    Dim sql As String =
"INSERT INTO StudentPermits (PermitNumber, ContactID, PermitType, PermitDate, PermitTime, PeriodNumber, PeriodName, Reason, GuardianName, GuardianRelation, GuardianMobile, IssuedBy, Notes) " &
"VALUES (@PermitNumber, @ContactID, @PermitType, @PermitDate, @PermitTime, @PeriodNumber, @PeriodName, @Reason, @GuardianName, @GuardianRelation, @GuardianMobile, @IssuedBy, @Notes); SELECT CAST(SCOPE_IDENTITY() AS INT);"

                    Using cmd As New SqlCommand(sql, con, tr)
                        cmd.Parameters.Add("@PermitNumber", SqlDbType.NVarChar, 30).Value = record.PermitNumber
                        cmd.Parameters.Add("@ContactID", SqlDbType.Int).Value = record.ContactID
                        cmd.Parameters.Add("@PermitType", SqlDbType.NVarChar, 20).Value = record.PermitType
                        cmd.Parameters.Add("@PermitDate", SqlDbType.Date).Value = record.PermitDate.Date
                        cmd.Parameters.Add("@PermitTime", SqlDbType.DateTime).Value = record.PermitTime
                        ' Negative period numbers are stored as 0. Blank text fields pass through
                        ' DbValue and are stored as NULL.
                        cmd.Parameters.Add("@PeriodNumber", SqlDbType.Int).Value = Math.Max(0, record.PeriodNumber)
                        cmd.Parameters.Add("@PeriodName", SqlDbType.NVarChar, 100).Value = DbValue(record.PeriodName)
                        cmd.Parameters.Add("@Reason", SqlDbType.NVarChar, 250).Value = DbValue(record.Reason)
                        cmd.Parameters.Add("@GuardianName", SqlDbType.NVarChar, 150).Value = DbValue(record.GuardianName)
                        cmd.Parameters.Add("@GuardianRelation", SqlDbType.NVarChar, 80).Value = DbValue(record.GuardianRelation)
                        cmd.Parameters.Add("@GuardianMobile", SqlDbType.NVarChar, 30).Value = DbValue(record.GuardianMobile)
                        cmd.Parameters.Add("@IssuedBy", SqlDbType.NVarChar, 150).Value = DbValue(record.IssuedBy)
                        cmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 500).Value = DbValue(record.Notes)

                        ' SCOPE_IDENTITY returns the identity created by this INSERT in this
                        ' batch, not one from a trigger or another session.
                        record.PermitID = Convert.ToInt32(cmd.ExecuteScalar())
                    End Using

                    tr.Commit()
                Catch
                    ' The rollback is wrapped so that a failure while rolling back, such as a
                    ' broken connection, does not hide the original exception rethrown on the next
                    ' line.
                    Try : tr.Rollback() : Catch : End Try
                    Throw
                End Try
            End Using
        End Using

        Return record
    End Function

    ''' <summary>
    ''' Zero or negative IDs return without touching the database. An unknown positive ID updates no
    ''' rows and raises no error. Calling it again overwrites PrintedAt with the newer time.
    ''' </summary>
    Public Sub MarkPermitPrinted(permitID As Integer)
        If permitID <= 0 Then Return

        Using con As New SqlConnection(_connectionString)
            con.Open()
            Using cmd As New SqlCommand("UPDATE StudentPermits SET PrintedAt = GETDATE(), UpdatedAt = GETDATE() WHERE PermitID = @PermitID", con)
                cmd.Parameters.Add("@PermitID", SqlDbType.Int).Value = permitID
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Lists permits for the date passed in, ignoring its time part, newest first by PermitID. The
    ''' INNER JOIN leaves out permits whose ContactID has no matching contact row. Text columns come
    ''' back as empty strings rather than DBNull.
    ''' </summary>
    Public Function LoadTodayPermits(targetDate As Date) As DataTable
        Dim result As New DataTable()

        Using con As New SqlConnection(_connectionString)
            con.Open()

            Dim sql As String =
"SELECT P.PermitID, P.PermitNumber, P.PermitType, P.PermitTime, ISNULL(C.FullName, N'') AS StudentName, ISNULL(C.GradeName, N'') AS GradeName, ISNULL(C.ClassName, N'') AS ClassName, ISNULL(P.PeriodName, N'') AS PeriodName, ISNULL(P.Reason, N'') AS Reason, ISNULL(P.IssuedBy, N'') AS IssuedBy " &
"FROM StudentPermits P INNER JOIN WhatsAppContacts C ON C.ContactID = P.ContactID " &
"WHERE P.PermitDate = @PermitDate " &
"ORDER BY P.PermitID DESC"

            Using cmd As New SqlCommand(sql, con)
                cmd.Parameters.Add("@PermitDate", SqlDbType.Date).Value = targetDate.Date
                Using da As New SqlDataAdapter(cmd)
                    da.Fill(result)
                End Using
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Reads the row with the highest SchoolID. No row, a NULL name or any error returns an empty
    ''' string.
    ''' </summary>
    Public Function GetSchoolName() As String
        Try
            Using con As New SqlConnection(_connectionString)
                con.Open()
                Using cmd As New SqlCommand("SELECT TOP 1 ISNULL(SchoolName, N'') FROM SchoolInfo ORDER BY SchoolID DESC", con)
                    Return Convert.ToString(cmd.ExecuteScalar()).Trim()
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds PREFIX-yyyyMMdd-NNNN, where NNNN is one more than the number of permits of the same
    ''' type already stored for that date; with three such permits the result ends in -0004, and
    ''' counts past 9999 simply print more digits. Only the type value compared on the next line
    ''' gets EN, and every other type gets EX. Under the caller's serializable transaction, the
    ''' UPDLOCK and HOLDLOCK hints keep the counted range locked until commit.
    ''' </summary>
    Private Function CreatePermitNumber(permitType As String, permitDate As Date, con As SqlConnection, tr As SqlTransaction) As String
        Dim prefix As String = If(permitType = "دخول", "EN", "EX")
        Dim nextNumber As Integer

        Dim sql As String =
"SELECT ISNULL(COUNT(*), 0) + 1 FROM StudentPermits WITH (UPDLOCK, HOLDLOCK) WHERE PermitDate = @PermitDate AND PermitType = @PermitType"

        Using cmd As New SqlCommand(sql, con, tr)
            cmd.Parameters.Add("@PermitDate", SqlDbType.Date).Value = permitDate.Date
            cmd.Parameters.Add("@PermitType", SqlDbType.NVarChar, 20).Value = permitType
            nextNumber = Convert.ToInt32(cmd.ExecuteScalar())
        End Using

        Return prefix & "-" & permitDate.ToString("yyyyMMdd") & "-" & nextNumber.ToString("0000")
    End Function

    ''' <summary>
    ''' Blank or whitespace-only text becomes DBNull, so the nullable column stores NULL; any other
    ''' text is trimmed before it is stored.
    ''' </summary>
    Private Function DbValue(value As String) As Object
        If String.IsNullOrWhiteSpace(value) Then Return DBNull.Value
        Return value.Trim()
    End Function

    ''' <summary>
    ''' Shared, so callers can normalize text without a repository instance. Null or whitespace
    ''' input returns an empty string, which SearchStudents treats as match-all. The replacements
    ''' fold the alef variants to a bare alef, alef maqsura to ya and ta marbuta to ha, and they
    ''' remove the tatweel character.
    ''' </summary>
    Public Shared Function NormalizeArabicSearchText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""

        Dim result As String = value.Trim()
        result = result.Replace("أ", "ا")
        result = result.Replace("إ", "ا")
        result = result.Replace("آ", "ا")
        result = result.Replace("ى", "ي")
        result = result.Replace("ة", "ه")
        result = result.Replace("ـ", "")

        ' Repeats until no double space remains, because one Replace pass only halves a run: four
        ' spaces become two, then one. Only the space character is collapsed, so tabs stay.
        While result.Contains("  ")
            result = result.Replace("  ", " ")
        End While

        Return result
    End Function

End Class
