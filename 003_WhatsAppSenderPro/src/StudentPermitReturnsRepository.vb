' Records when a student who left school on a confirmed exit permit comes back, and reads that
' data back for lookups and reports, opening a fresh SQL Server connection in every call. Every
' query reads dbo.StudentPermitReturns, which EnsureTable creates or verifies. An open exit is a
' permit of the exit type with a confirmed gate-log row and no return row. FindOpenExitPermit and
' LoadStudentsOutsideNow list such exits, RegisterReturn closes one inside a serializable
' transaction, and GetLastReturn and LoadReturnReport read the closed ones.
Imports System.Data.SqlClient
Public Class StudentPermitReturnsRepository
    ''' <summary>
    ''' Read once when the instance is constructed, so a later change to
    ''' ModuleConnection.ConnectionString is not seen by an existing repository.
    ''' </summary>
    Private ReadOnly _connectionString As String = ModuleConnection.ConnectionString

    ''' <summary>
    ''' Has two modes: when ModuleConnection.IsSecondaryDevice is true it only verifies the schema
    ''' and changes nothing; otherwise it creates the table and both indexes if the table is absent.
    ''' </summary>
    Public Sub EnsureTable()
        If ModuleConnection.IsSecondaryDevice Then
            Using oConn As New SqlConnection(_connectionString)
                oConn.Open()
                ' Yields 1 only when the table, all ten columns and both named indexes exist. The
                ' PermitID index must also be unique, since that constraint stops a second return
                ' row for one permit.
                Dim sSchemaSql As String =
                    "SELECT CASE WHEN OBJECT_ID(N'dbo.StudentPermitReturns', N'U') IS NOT NULL " &
                    "AND COL_LENGTH(N'dbo.StudentPermitReturns', N'ReturnID') IS NOT NULL " &
                    "AND COL_LENGTH(N'dbo.StudentPermitReturns', N'PermitID') IS NOT NULL " &
                    "AND COL_LENGTH(N'dbo.StudentPermitReturns', N'ContactID') IS NOT NULL " &
                    "AND COL_LENGTH(N'dbo.StudentPermitReturns', N'ReturnTime') IS NOT NULL " &
                    "AND COL_LENGTH(N'dbo.StudentPermitReturns', N'ReturnMethod') IS NOT NULL " &
                    "AND COL_LENGTH(N'dbo.StudentPermitReturns', N'ReturnedBy') IS NOT NULL " &
                    "AND COL_LENGTH(N'dbo.StudentPermitReturns', N'Notes') IS NOT NULL " &
                    "AND COL_LENGTH(N'dbo.StudentPermitReturns', N'CreatedAt') IS NOT NULL " &
                    "AND COL_LENGTH(N'dbo.StudentPermitReturns', N'UpdatedAt') IS NOT NULL " &
                    "AND EXISTS (SELECT 1 FROM sys.indexes WHERE object_id = OBJECT_ID(N'dbo.StudentPermitReturns') AND name = N'UX_StudentPermitReturns_PermitID' AND is_unique = 1) " &
                    "AND EXISTS (SELECT 1 FROM sys.indexes WHERE object_id = OBJECT_ID(N'dbo.StudentPermitReturns') AND name = N'IX_StudentPermitReturns_ContactTime') " &
                    "THEN 1 ELSE 0 END"
                Using oCmd As New SqlCommand(sSchemaSql, oConn)
                    ' Any result other than 1 throws, so a secondary device never carries on
                    ' against a partial schema.
                    If Convert.ToInt32(oCmd.ExecuteScalar()) <> 1 Then
                        Throw New ApplicationException(
                            "StudentPermitReturns schema is missing or incomplete. Update the school database on the main device.")
                    End If
                End Using
            End Using
            ' Returning here means the creation script below is never sent from a secondary
            ' device.
            Return
        End If

        Using oConn As New SqlConnection(_connectionString)
            oConn.Open()
            ' The whole script is guarded by the table-exists check only, so on an existing table
            ' a missing column or index is not added. The unique PermitID index allows at most one
            ' return per permit, and the ContactID, ReturnTime index fits the student-and-date
            ' lookups below.
            Dim sSql As String =
                "IF OBJECT_ID(N'dbo.StudentPermitReturns', N'U') IS NULL BEGIN " &
                "CREATE TABLE dbo.StudentPermitReturns (" &
                "ReturnID INT IDENTITY(1,1) NOT NULL PRIMARY KEY, " &
                "PermitID INT NOT NULL, " &
                "ContactID INT NOT NULL, " &
                "ReturnTime DATETIME NOT NULL, " &
                "ReturnMethod NVARCHAR(30) NOT NULL, " &
                "ReturnedBy NVARCHAR(150) NULL, " &
                "Notes NVARCHAR(500) NULL, " &
                "CreatedAt DATETIME NOT NULL DEFAULT(GETDATE()), " &
                "UpdatedAt DATETIME NULL); " &
                "CREATE UNIQUE INDEX UX_StudentPermitReturns_PermitID ON dbo.StudentPermitReturns(PermitID); " &
                "CREATE INDEX IX_StudentPermitReturns_ContactTime ON dbo.StudentPermitReturns(ContactID, ReturnTime); " &
                "END;"
            Using oCmd As New SqlCommand(sSql, oConn)
                ' Allows 90 seconds instead of the default 30 for the create and index statements.
                oCmd.CommandTimeout = 90
                oCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Finds a student's most recent confirmed exit on the target date that has no return row yet.
    ''' Returns Nothing when contactID is not positive or nothing matches.
    ''' </summary>
    Public Function FindOpenExitPermit(contactID As Integer,
                                       Optional targetDate As Date = Nothing) As StudentOutsideSchoolRecord
        If contactID <= 0 Then Return Nothing

        ' An omitted targetDate arrives as Date.MinValue and means today; a given date loses its
        ' time part, so 3 PM on a day becomes midnight of that day and compares against PermitDate
        ' as a plain date.
        Dim dTargetDate As Date = If(targetDate = Date.MinValue, Date.Today, targetDate.Date)
        Using oConn As New SqlConnection(_connectionString)
            oConn.Open()
            ' The LEFT JOIN with R.ReturnID IS NULL keeps only permits without a return. A permit
            ' with several confirmed gate rows yields one row per gate row, so TOP 1 with this
            ' ordering picks the latest confirmation time, using PermitTime when ConfirmedAt is
            ' null, then the highest GateLogID.
            Dim sSql As String =
                "SELECT TOP 1 P.PermitID, P.PermitNumber, P.ContactID, ISNULL(C.FullName,N'') AS StudentName, " &
                "ISNULL(C.GradeName,N'') AS GradeName, ISNULL(C.ClassName,N'') AS ClassName, " &
                "ISNULL(P.Reason,N'') AS Reason, ISNULL(G.ConfirmedAt,P.PermitTime) AS ExitTime, " &
                "ISNULL(P.GuardianName,N'') AS GuardianName, " &
                "ISNULL(P.GuardianRelation,N'') AS GuardianRelation, " &
                "ISNULL(P.GuardianMobile,N'') AS GuardianMobile " &
                "FROM dbo.StudentPermits P " &
                "INNER JOIN dbo.WhatsAppContacts C ON C.ContactID=P.ContactID " &
                "INNER JOIN dbo.StudentPermitGateLog G ON G.PermitID=P.PermitID AND ISNULL(G.IsConfirmed,0)=1 " &
                "LEFT JOIN dbo.StudentPermitReturns R ON R.PermitID=P.PermitID " &
                "WHERE P.ContactID=@ContactID AND P.PermitType=N'خروج' " &
                "AND P.PermitDate=@PermitDate AND R.ReturnID IS NULL " &
                "ORDER BY ISNULL(G.ConfirmedAt,P.PermitTime) DESC, G.GateLogID DESC"
            Using oCmd As New SqlCommand(sSql, oConn)
                oCmd.Parameters.Add("@ContactID", SqlDbType.Int).Value = contactID
                oCmd.Parameters.Add("@PermitDate", SqlDbType.Date).Value = dTargetDate
                Using oReader As SqlDataReader = oCmd.ExecuteReader()
                    ' No row means the student has no open confirmed exit on that date.
                    If Not oReader.Read() Then Return Nothing
                    Return New StudentOutsideSchoolRecord() With {
                        .PermitID = Convert.ToInt32(oReader("PermitID")),
                        .PermitNumber = Convert.ToString(oReader("PermitNumber")),
                        .ContactID = Convert.ToInt32(oReader("ContactID")),
                        .StudentName = Convert.ToString(oReader("StudentName")),
                        .GradeName = Convert.ToString(oReader("GradeName")),
                        .ClassName = Convert.ToString(oReader("ClassName")),
                        .Reason = Convert.ToString(oReader("Reason")),
                        .ExitTime = Convert.ToDateTime(oReader("ExitTime")),
                        .GuardianName = Convert.ToString(oReader("GuardianName")),
                        .GuardianRelation = Convert.ToString(oReader("GuardianRelation")),
                        .GuardianMobile = Convert.ToString(oReader("GuardianMobile"))
                    }
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' True when any return row exists for the permit; a non-positive ID gives False without
    ''' touching the database.
    ''' </summary>
    Public Function HasReturned(permitID As Integer) As Boolean
        If permitID <= 0 Then Return False
        Using oConn As New SqlConnection(_connectionString)
            oConn.Open()
            Using oCmd As New SqlCommand(
                "SELECT CASE WHEN EXISTS (SELECT 1 FROM dbo.StudentPermitReturns WHERE PermitID=@PermitID) THEN 1 ELSE 0 END",
                oConn)
                oCmd.Parameters.Add("@PermitID", SqlDbType.Int).Value = permitID
                Return Convert.ToInt32(oCmd.ExecuteScalar()) = 1
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Inserts the single return row for a confirmed exit permit and hands back that row together
    ''' with the student and exit details. Throws ApplicationException, with user-facing messages,
    ''' for bad IDs, a missing confirmed exit, an existing return, or a return earlier than the
    ''' exit; the database work is rolled back on any failure.
    ''' </summary>
    Public Function RegisterReturn(permitID As Integer,
                                   contactID As Integer,
                                   returnTime As DateTime,
                                   returnMethod As String,
                                   returnedBy As String,
                                   notes As String) As StudentPermitReturnRecord
        If permitID <= 0 Then Throw New ApplicationException("رقم إذن الخروج غير صحيح.")
        If contactID <= 0 Then Throw New ApplicationException("بيانات الطالب غير صحيحة.")
        ' A blank method falls back to a fixed default literal, and an unset returnTime
        ' (Date.MinValue) becomes the current local time.
        If String.IsNullOrWhiteSpace(returnMethod) Then returnMethod = "يدوي"
        If returnTime = Date.MinValue Then returnTime = DateTime.Now

        Using oConn As New SqlConnection(_connectionString)
            oConn.Open()
            ' Serializable isolation plus UPDLOCK,HOLDLOCK on both reads keeps the permit row and
            ' the return key range locked until commit. Two callers registering the same permit at
            ' once are therefore serialized: the second one sees the first one's row and throws
            ' instead of inserting.
            Using oTran As SqlTransaction = oConn.BeginTransaction(IsolationLevel.Serializable)
                Try
                    Dim hasPermit As Boolean = False
                    Dim sPermitNumber As String = ""
                    Dim sStudentName As String = ""
                    Dim sGradeName As String = ""
                    Dim sClassName As String = ""
                    Dim dtExitTime As DateTime = Date.MinValue
                    ' Unlike FindOpenExitPermit, this lookup has no date filter, so a permit from
                    ' any day can be closed as long as its exit was confirmed. TOP 1 uses the same
                    ' ordering to take the latest confirmed exit time.
                    Using oCmd As New SqlCommand(
                        "SELECT TOP 1 P.PermitNumber, ISNULL(C.FullName,N'') AS StudentName, " &
                        "ISNULL(C.GradeName,N'') AS GradeName, ISNULL(C.ClassName,N'') AS ClassName, " &
                        "ISNULL(G.ConfirmedAt,P.PermitTime) AS ExitTime " &
                        "FROM dbo.StudentPermits P WITH (UPDLOCK,HOLDLOCK) " &
                        "INNER JOIN dbo.WhatsAppContacts C ON C.ContactID=P.ContactID " &
                        "INNER JOIN dbo.StudentPermitGateLog G ON G.PermitID=P.PermitID AND ISNULL(G.IsConfirmed,0)=1 " &
                        "WHERE P.PermitID=@PermitID AND P.ContactID=@ContactID AND P.PermitType=N'خروج' " &
                        "ORDER BY ISNULL(G.ConfirmedAt,P.PermitTime) DESC, G.GateLogID DESC",
                        oConn, oTran)
                        oCmd.Parameters.Add("@PermitID", SqlDbType.Int).Value = permitID
                        oCmd.Parameters.Add("@ContactID", SqlDbType.Int).Value = contactID
                        Using reader As SqlDataReader = oCmd.ExecuteReader()
                            If reader.Read() Then
                                hasPermit = True
                                sPermitNumber = Convert.ToString(reader("PermitNumber"))
                                sStudentName = Convert.ToString(reader("StudentName"))
                                sGradeName = Convert.ToString(reader("GradeName"))
                                sClassName = Convert.ToString(reader("ClassName"))
                                dtExitTime = Convert.ToDateTime(reader("ExitTime"))
                            End If
                        End Using
                    End Using
                    If Not hasPermit Then
                        Throw New ApplicationException("لا يوجد إذن خروج مؤكد لهذا الطالب.")
                    End If

                    Dim existingReturnTime As DateTime? = Nothing
                    Using oCmd As New SqlCommand(
                        "SELECT TOP 1 ReturnTime FROM dbo.StudentPermitReturns WITH (UPDLOCK,HOLDLOCK) WHERE PermitID=@PermitID",
                        oConn, oTran)
                        oCmd.Parameters.Add("@PermitID", SqlDbType.Int).Value = permitID
                        ' ExecuteScalar gives Nothing when no row exists; DBNull is treated the
                        ' same way, as no earlier return.
                        Dim oValue As Object = oCmd.ExecuteScalar()
                        If oValue IsNot Nothing AndAlso Not IsDBNull(oValue) Then
                            existingReturnTime = Convert.ToDateTime(oValue)
                        End If
                    End Using
                    ' The message shows the earlier return time in 12-hour form.
                    If existingReturnTime.HasValue Then
                        Throw New ApplicationException(
                            "تم تسجيل عودة هذا الطالب مسبقًا." & vbCrLf &
                            "وقت الرجوع: " & existingReturnTime.Value.ToString("hh:mm tt"))
                    End If

                    ' Compares full date and time: with an exit at 10:15, a returnTime of 10:00
                    ' the same day throws, while 10:15 exactly is accepted.
                    If returnTime < dtExitTime Then
                        Throw New ApplicationException("وقت الرجوع لا يمكن أن يكون قبل وقت الخروج.")
                    End If

                    Dim newReturnID As Integer
                    ' SCOPE_IDENTITY in the same batch returns the ReturnID made by this insert,
                    ' unaffected by identities created in other scopes such as triggers.
                    Using oCmd As New SqlCommand(
                        "INSERT INTO dbo.StudentPermitReturns " &
                        "(PermitID,ContactID,ReturnTime,ReturnMethod,ReturnedBy,Notes) " &
                        "VALUES (@PermitID,@ContactID,@ReturnTime,@ReturnMethod,@ReturnedBy,@Notes); " &
                        "SELECT CAST(SCOPE_IDENTITY() AS INT);",
                        oConn, oTran)
                        oCmd.Parameters.Add("@PermitID", SqlDbType.Int).Value = permitID
                        oCmd.Parameters.Add("@ContactID", SqlDbType.Int).Value = contactID
                        oCmd.Parameters.Add("@ReturnTime", SqlDbType.DateTime).Value = returnTime
                        ' The method is trimmed here and in the result. ReturnedBy and Notes go
                        ' through DbValue, so blank input is stored as NULL.
                        oCmd.Parameters.Add("@ReturnMethod", SqlDbType.NVarChar, 30).Value = returnMethod.Trim()
                        oCmd.Parameters.Add("@ReturnedBy", SqlDbType.NVarChar, 150).Value = DbValue(returnedBy)
                        oCmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 500).Value = DbValue(notes)
                        newReturnID = Convert.ToInt32(oCmd.ExecuteScalar())
                    End Using

                    ' Commit comes before the record is built, so a returned object corresponds to
                    ' a committed row.
                    oTran.Commit()
                    ' ReturnedBy and Notes echo the caller's text with only Nothing replaced by
                    ' empty, so they can differ from the trimmed or NULL values actually stored.
                    Return New StudentPermitReturnRecord() With {
                        .ReturnID = newReturnID,
                        .PermitID = permitID,
                        .ContactID = contactID,
                        .PermitNumber = sPermitNumber,
                        .StudentName = sStudentName,
                        .GradeName = sGradeName,
                        .ClassName = sClassName,
                        .ExitTime = dtExitTime,
                        .ReturnTime = returnTime,
                        .ReturnMethod = returnMethod.Trim(),
                        .ReturnedBy = If(returnedBy, ""),
                        .Notes = If(notes, "")
                    }
                Catch ex As Exception
                    ' Rollback covers the validation throws above as well as SQL errors.
                    Try
                        oTran.Rollback()
                    Catch rollbackEx As Exception
                        ' ignore rollback failure; original exception is more important
                    End Try
                    ' A bare Throw rethrows the caught exception with its original stack trace.
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the latest return recorded for the student on the given date (today when omitted),
    ''' or Nothing.
    ''' </summary>
    Public Function GetLastReturn(contactID As Integer,
                                  Optional targetDate As Date = Nothing) As StudentPermitReturnRecord
        If contactID <= 0 Then Return Nothing
        Dim dTargetDate As Date = If(targetDate = Date.MinValue, Date.Today, targetDate.Date)
        Using oConn As New SqlConnection(_connectionString)
            oConn.Open()
            ' The date filter is on the return's own date, not the permit date, so an exit from an
            ' earlier day that was closed today is found. The gate log is LEFT joined, so ExitTime
            ' falls back to PermitTime when no confirmed gate row exists; with several confirmed
            ' gate rows the same return appears once per row and TOP 1 takes one of them.
            Dim sSql As String =
                "SELECT TOP 1 R.ReturnID, R.PermitID, R.ContactID, P.PermitNumber, " &
                "ISNULL(C.FullName,N'') AS StudentName, ISNULL(C.GradeName,N'') AS GradeName, " &
                "ISNULL(C.ClassName,N'') AS ClassName, ISNULL(G.ConfirmedAt,P.PermitTime) AS ExitTime, " &
                "R.ReturnTime, ISNULL(R.ReturnMethod,N'') AS ReturnMethod, " &
                "ISNULL(R.ReturnedBy,N'') AS ReturnedBy, ISNULL(R.Notes,N'') AS Notes " &
                "FROM dbo.StudentPermitReturns R " &
                "INNER JOIN dbo.StudentPermits P ON P.PermitID=R.PermitID " &
                "INNER JOIN dbo.WhatsAppContacts C ON C.ContactID=R.ContactID " &
                "LEFT JOIN dbo.StudentPermitGateLog G ON G.PermitID=P.PermitID AND ISNULL(G.IsConfirmed,0)=1 " &
                "WHERE R.ContactID=@ContactID AND CAST(R.ReturnTime AS DATE)=@ReturnDate " &
                "ORDER BY R.ReturnTime DESC, R.ReturnID DESC"
            Using oCmd As New SqlCommand(sSql, oConn)
                oCmd.Parameters.Add("@ContactID", SqlDbType.Int).Value = contactID
                oCmd.Parameters.Add("@ReturnDate", SqlDbType.Date).Value = dTargetDate
                Using oReader As SqlDataReader = oCmd.ExecuteReader()
                    If Not oReader.Read() Then Return Nothing
                    Return New StudentPermitReturnRecord() With {
                        .ReturnID = Convert.ToInt32(oReader("ReturnID")),
                        .PermitID = Convert.ToInt32(oReader("PermitID")),
                        .ContactID = Convert.ToInt32(oReader("ContactID")),
                        .PermitNumber = Convert.ToString(oReader("PermitNumber")),
                        .StudentName = Convert.ToString(oReader("StudentName")),
                        .GradeName = Convert.ToString(oReader("GradeName")),
                        .ClassName = Convert.ToString(oReader("ClassName")),
                        .ExitTime = Convert.ToDateTime(oReader("ExitTime")),
                        .ReturnTime = Convert.ToDateTime(oReader("ReturnTime")),
                        .ReturnMethod = Convert.ToString(oReader("ReturnMethod")),
                        .ReturnedBy = Convert.ToString(oReader("ReturnedBy")),
                        .Notes = Convert.ToString(oReader("Notes"))
                    }
                End Using
            End Using
        End Using
    End Function

    ''' <summary>يُرجع فقط الطلاب الذين لديهم خروج مؤكّد اليوم ولم يسجّلوا رجوعاً بعد.</summary>
    Public Function LoadStudentsOutsideNow() As List(Of StudentOutsideSchoolRecord)
        ' A new list is built on each call; an empty list, not Nothing, means nobody is outside.
        Dim list As New List(Of StudentOutsideSchoolRecord)
        Using oConn As New SqlConnection(_connectionString)
            oConn.Open()
            ' CROSS APPLY takes a single confirmed gate row per permit, so each open permit
            ' appears once and permits with no confirmed gate row are dropped. "Today" is the
            ' database server's GETDATE date, not the client clock. Rows come oldest exit first.
            Dim sSql As String =
                "SELECT P.PermitID, P.PermitNumber, P.ContactID, ISNULL(C.FullName,N'') AS StudentName, " &
                "ISNULL(C.GradeName,N'') AS GradeName, ISNULL(C.ClassName,N'') AS ClassName, " &
                "ISNULL(P.Reason,N'') AS Reason, ISNULL(G.ConfirmedAt,P.PermitTime) AS ExitTime, " &
                "ISNULL(P.GuardianName,N'') AS GuardianName, " &
                "ISNULL(P.GuardianRelation,N'') AS GuardianRelation, " &
                "ISNULL(P.GuardianMobile,N'') AS GuardianMobile " &
                "FROM dbo.StudentPermits P " &
                "INNER JOIN dbo.WhatsAppContacts C ON C.ContactID=P.ContactID " &
                "CROSS APPLY (SELECT TOP 1 GL.ConfirmedAt FROM dbo.StudentPermitGateLog GL " &
                "WHERE GL.PermitID=P.PermitID AND ISNULL(GL.IsConfirmed,0)=1 " &
                "ORDER BY ISNULL(GL.ConfirmedAt,P.PermitTime) DESC, GL.GateLogID DESC) G " &
                "LEFT JOIN dbo.StudentPermitReturns R ON R.PermitID=P.PermitID " &
                "WHERE P.PermitType=N'خروج' AND P.PermitDate=CAST(GETDATE() AS DATE) AND R.ReturnID IS NULL " &
                "ORDER BY ISNULL(G.ConfirmedAt,P.PermitTime) ASC"
            Using oCmd As New SqlCommand(sSql, oConn)
                Using oReader As SqlDataReader = oCmd.ExecuteReader()
                    While oReader.Read()
                        list.Add(New StudentOutsideSchoolRecord() With {
                            .PermitID = Convert.ToInt32(oReader("PermitID")),
                            .PermitNumber = Convert.ToString(oReader("PermitNumber")),
                            .ContactID = Convert.ToInt32(oReader("ContactID")),
                            .StudentName = Convert.ToString(oReader("StudentName")),
                            .GradeName = Convert.ToString(oReader("GradeName")),
                            .ClassName = Convert.ToString(oReader("ClassName")),
                            .Reason = Convert.ToString(oReader("Reason")),
                            .ExitTime = Convert.ToDateTime(oReader("ExitTime")),
                            .GuardianName = Convert.ToString(oReader("GuardianName")),
                            .GuardianRelation = Convert.ToString(oReader("GuardianRelation")),
                            .GuardianMobile = Convert.ToString(oReader("GuardianMobile"))
                        })
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Returns a DataTable whose aliased column names serve directly as display headers, with one
    ''' row per return whose return date falls in the inclusive range.
    ''' </summary>
    Public Function LoadReturnReport(dateFrom As Date, dateTo As Date) As DataTable
        Dim oTable As New DataTable()
        Using oConn As New SqlConnection(_connectionString)
            oConn.Open()
            ' OUTER APPLY keeps returns whose permit has no confirmed gate row, with PermitTime
            ' used as the exit time. DATEDIFF(MINUTE) counts minute boundaries crossed, not
            ' elapsed time: an exit at 10:59:50 and a return at 11:00:10 give 1, while 10:00:00 to
            ' 10:00:59 gives 0.
            Dim sSql As String =
                "SELECT P.PermitNumber AS [رقم الإذن], ISNULL(C.FullName,N'') AS [اسم الطالب], " &
                "ISNULL(C.GradeName,N'') AS [الصف], ISNULL(C.ClassName,N'') AS [الفصل], " &
                "ISNULL(G.ConfirmedAt,P.PermitTime) AS [وقت الخروج], " &
                "R.ReturnTime AS [وقت الرجوع], " &
                "DATEDIFF(MINUTE,ISNULL(G.ConfirmedAt,P.PermitTime),R.ReturnTime) AS [مدة الغياب بالدقائق], " &
                "ISNULL(R.ReturnMethod,N'') AS [طريقة الرجوع], " &
                "ISNULL(R.ReturnedBy,N'') AS [سجل بواسطة], " &
                "ISNULL(R.Notes,N'') AS [ملاحظات] " &
                "FROM dbo.StudentPermitReturns R " &
                "INNER JOIN dbo.StudentPermits P ON P.PermitID=R.PermitID " &
                "INNER JOIN dbo.WhatsAppContacts C ON C.ContactID=R.ContactID " &
                "OUTER APPLY (SELECT TOP 1 GL.ConfirmedAt FROM dbo.StudentPermitGateLog GL " &
                "WHERE GL.PermitID=P.PermitID AND ISNULL(GL.IsConfirmed,0)=1 " &
                "ORDER BY ISNULL(GL.ConfirmedAt,P.PermitTime) DESC, GL.GateLogID DESC) G " &
                "WHERE CAST(R.ReturnTime AS DATE) BETWEEN @DateFrom AND @DateTo " &
                "ORDER BY R.ReturnTime DESC"
            Using oCmd As New SqlCommand(sSql, oConn)
                ' Time parts are dropped from both bounds. If dateFrom is later than dateTo,
                ' BETWEEN matches nothing and the table comes back empty.
                oCmd.Parameters.Add("@DateFrom", SqlDbType.Date).Value = dateFrom.Date
                oCmd.Parameters.Add("@DateTo", SqlDbType.Date).Value = dateTo.Date
                Using oAdapter As New SqlDataAdapter(oCmd)
                    oAdapter.Fill(oTable)
                End Using
            End Using
        End Using
        Return oTable
    End Function

    ''' <summary>
    ''' Turns Nothing, empty or whitespace-only text into DBNull so the column stores NULL, and
    ''' trims anything else: " note " is stored as "note", and "   " as NULL.
    ''' </summary>
    Private Function DbValue(value As String) As Object
        If String.IsNullOrWhiteSpace(value) Then Return DBNull.Value
        Return value.Trim()
    End Function
End Class
