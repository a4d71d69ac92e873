' Reads and writes per-weekday attendance shift rules in dbo.AttendanceShiftSettings, and supplies
' built-in defaults when no stored rule can be used. Each data method first calls
' EnsureAttendanceShiftSettingsTable and then opens its own SqlConnection from
' ModuleConnection.ConnectionString, so none needs a connection from the caller. Saving upserts
' every rule inside one transaction and then copies the Sunday rule's start time and grace minutes
' into the general system settings. The per-date lookup maps Date.DayOfWeek (Sunday = 0 through
' Saturday = 6) to a stored row.
Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Bibliography
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Data.SqlClient
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports ZXing
Imports ZXing.Common

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Returns every stored rule ordered by day number. An empty table yields an empty list.
    ''' Connection or conversion errors propagate to the caller, unlike in
    ''' GetAttendanceShiftRuleForDate.
    ''' </summary>
    Private Function LoadAttendanceShiftRules() As List(Of AttendanceShiftRule)
        EnsureAttendanceShiftSettingsTable()

        Dim rules As New List(Of AttendanceShiftRule)()

        Using cn As New SqlConnection(ModuleConnection.ConnectionString)
            cn.Open()

            Dim sql As String =
                "SELECT DayOfWeekNumber, DayName, IsWorkingDay, StartTime, LateGraceMinutes, AbsenceCutoffTime, CheckoutStartTime, ShiftEndTime " &
                "FROM dbo.AttendanceShiftSettings " &
                "ORDER BY DayOfWeekNumber"

            Using cmd As New SqlCommand(sql, cn)
                Using dr As SqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        Dim rule As New AttendanceShiftRule()

                        rule.DayOfWeekNumber = Convert.ToInt32(dr("DayOfWeekNumber"))
                        rule.DayName = Convert.ToString(dr("DayName"))
                        rule.IsWorkingDay = Convert.ToBoolean(dr("IsWorkingDay"))
                        ' CType unboxes the value the reader returns for a SQL time column, which
                        ' arrives as a TimeSpan measured from midnight.
                        rule.StartTime = CType(dr("StartTime"), TimeSpan)
                        rule.LateGraceMinutes = Convert.ToInt32(dr("LateGraceMinutes"))
                        rule.AbsenceCutoffTime = CType(dr("AbsenceCutoffTime"), TimeSpan)
                        rule.CheckoutStartTime = CType(dr("CheckoutStartTime"), TimeSpan)
                        rule.ShiftEndTime = CType(dr("ShiftEndTime"), TimeSpan)

                        rules.Add(rule)
                    End While
                End Using
            End Using
        End Using

        Return rules
    End Function
    ''' <summary>
    ''' An empty list commits a transaction that writes nothing and skips the system-setting copy.
    ''' </summary>
    Private Sub SaveAttendanceShiftRules(rules As List(Of AttendanceShiftRule))
        If rules Is Nothing Then
            Throw New ArgumentNullException(NameOf(rules))
        End If

        EnsureAttendanceShiftSettingsTable()

        Using cn As New SqlConnection(ModuleConnection.ConnectionString)
            cn.Open()

            Using transaction As SqlTransaction = cn.BeginTransaction()
                Try
                    ' One statement updates the day's row if it exists and otherwise inserts it,
                    ' so repeated saves of the same day never add rows. If the list holds the same
                    ' day twice, the later rule wins.
                    Dim sql As String =
                        "IF EXISTS (SELECT 1 FROM dbo.AttendanceShiftSettings WHERE DayOfWeekNumber = @DayOfWeekNumber) " &
                        "UPDATE dbo.AttendanceShiftSettings SET " &
                        "DayName = @DayName, " &
                        "IsWorkingDay = @IsWorkingDay, " &
                        "StartTime = @StartTime, " &
                        "LateGraceMinutes = @LateGraceMinutes, " &
                        "AbsenceCutoffTime = @AbsenceCutoffTime, " &
                        "CheckoutStartTime = @CheckoutStartTime, " &
                        "ShiftEndTime = @ShiftEndTime, " &
                        "UpdatedAt = GETDATE() " &
                        "WHERE DayOfWeekNumber = @DayOfWeekNumber " &
                        "ELSE " &
                        "INSERT INTO dbo.AttendanceShiftSettings " &
                        "(DayOfWeekNumber, DayName, IsWorkingDay, StartTime, LateGraceMinutes, AbsenceCutoffTime, CheckoutStartTime, ShiftEndTime) " &
                        "VALUES " &
                        "(@DayOfWeekNumber, @DayName, @IsWorkingDay, @StartTime, @LateGraceMinutes, @AbsenceCutoffTime, @CheckoutStartTime, @ShiftEndTime);"

                    For Each rule As AttendanceShiftRule In rules
                        ' A new command for each rule keeps parameters from piling up. Each
                        ' command is bound to the transaction, which SqlClient requires while that
                        ' connection has a transaction open.
                        Using cmd As New SqlCommand(sql, cn, transaction)
                            cmd.Parameters.Add("@DayOfWeekNumber", SqlDbType.Int).Value = rule.DayOfWeekNumber
                            cmd.Parameters.Add("@DayName", SqlDbType.NVarChar, 20).Value = rule.DayName
                            cmd.Parameters.Add("@IsWorkingDay", SqlDbType.Bit).Value = rule.IsWorkingDay
                            cmd.Parameters.Add("@StartTime", SqlDbType.Time).Value = rule.StartTime
                            cmd.Parameters.Add("@LateGraceMinutes", SqlDbType.Int).Value = rule.LateGraceMinutes
                            cmd.Parameters.Add("@AbsenceCutoffTime", SqlDbType.Time).Value = rule.AbsenceCutoffTime
                            cmd.Parameters.Add("@CheckoutStartTime", SqlDbType.Time).Value = rule.CheckoutStartTime
                            cmd.Parameters.Add("@ShiftEndTime", SqlDbType.Time).Value = rule.ShiftEndTime

                            cmd.ExecuteNonQuery()
                        End Using
                    Next

                    transaction.Commit()
                Catch
                    ' Rollback errors are swallowed so that the bare Throw rethrows the original
                    ' failure, not a secondary error from a broken connection.
                    Try
                        transaction.Rollback()
                    Catch
                    End Try

                    Throw
                End Try
            End Using
        End Using

        ' Runs only after a successful commit. The first rule with day 0 is copied into the
        ' AttendanceStartTime and AttendanceLateGraceMinutes settings. If that copy fails, the
        ' committed shift rows stay saved.
        Dim sundayRule As AttendanceShiftRule = Nothing

        For Each rule As AttendanceShiftRule In rules
            If rule.DayOfWeekNumber = 0 Then
                sundayRule = rule
                Exit For
            End If
        Next

        If sundayRule IsNot Nothing Then
            ' The hh\:mm format writes the hours component as two digits with a literal colon, so
            ' 7 hours 5 minutes is saved as "07:05". A grace of 10 is saved as "10".
            SaveSystemSetting("AttendanceStartTime", sundayRule.StartTime.ToString("hh\:mm"))
            SaveSystemSetting("AttendanceLateGraceMinutes", sundayRule.LateGraceMinutes.ToString())
        End If
    End Sub
    ''' <summary>
    ''' The default is built before the Try. It is returned both when no row exists for the day and
    ''' when any error is swallowed by the empty Catch. For example, a Friday date gives day 5 and,
    ''' with no stored row, a non-working default.
    ''' </summary>
    Private Function GetAttendanceShiftRuleForDate(attendanceDate As Date) As AttendanceShiftRule
        Dim dayNumber As Integer = CInt(attendanceDate.DayOfWeek)
        Dim fallbackRule As AttendanceShiftRule = CreateDefaultAttendanceShiftRule(dayNumber)

        Try
            EnsureAttendanceShiftSettingsTable()

            Using cn As New SqlConnection(ModuleConnection.ConnectionString)
                cn.Open()

                Dim sql As String =
                    "SELECT TOP 1 DayOfWeekNumber, DayName, IsWorkingDay, StartTime, LateGraceMinutes, AbsenceCutoffTime, CheckoutStartTime, ShiftEndTime " &
                    "FROM dbo.AttendanceShiftSettings " &
                    "WHERE DayOfWeekNumber = @DayOfWeekNumber"

                Using cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.Add("@DayOfWeekNumber", SqlDbType.Int).Value = dayNumber

                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        If dr.Read() Then
                            Dim rule As New AttendanceShiftRule()

                            rule.DayOfWeekNumber = Convert.ToInt32(dr("DayOfWeekNumber"))
                            rule.DayName = Convert.ToString(dr("DayName"))
                            rule.IsWorkingDay = Convert.ToBoolean(dr("IsWorkingDay"))
                            rule.StartTime = CType(dr("StartTime"), TimeSpan)
                            rule.LateGraceMinutes = Convert.ToInt32(dr("LateGraceMinutes"))
                            rule.AbsenceCutoffTime = CType(dr("AbsenceCutoffTime"), TimeSpan)
                            rule.CheckoutStartTime = CType(dr("CheckoutStartTime"), TimeSpan)
                            rule.ShiftEndTime = CType(dr("ShiftEndTime"), TimeSpan)

                            Return rule
                        End If
                    End Using
                End Using
            End Using
        Catch
        End Try

        Return fallbackRule
    End Function
    ''' <summary>
    ''' Sunday (0) through Thursday (4) are working days. Every day starts at 07:00 with 10 grace
    ''' minutes, an absence cutoff of 07:30, checkout from 12:00 and a shift end of 13:00. Any
    ''' number outside 0 to 4 gives a non-working day.
    ''' </summary>
    Private Function CreateDefaultAttendanceShiftRule(dayNumber As Integer) As AttendanceShiftRule
        Return New AttendanceShiftRule() With {
            .DayOfWeekNumber = dayNumber,
            .DayName = GetAttendanceArabicDayName(dayNumber),
            .IsWorkingDay = dayNumber >= 0 AndAlso dayNumber <= 4,
            .StartTime = New TimeSpan(7, 0, 0),
            .LateGraceMinutes = 10,
            .AbsenceCutoffTime = New TimeSpan(7, 30, 0),
            .CheckoutStartTime = New TimeSpan(12, 0, 0),
            .ShiftEndTime = New TimeSpan(13, 0, 0)
        }
    End Function
    ''' <summary>
    ''' Uses the .NET DayOfWeek numbering, with Sunday as 0. Any other number gets a generic word
    ''' instead of throwing.
    ''' </summary>
    Private Function GetAttendanceArabicDayName(dayNumber As Integer) As String
        Select Case dayNumber
            Case 0
                Return "الأحد"
            Case 1
                Return "الاثنين"
            Case 2
                Return "الثلاثاء"
            Case 3
                Return "الأربعاء"
            Case 4
                Return "الخميس"
            Case 5
                Return "الجمعة"
            Case 6
                Return "السبت"
            Case Else
                Return "اليوم"
        End Select
    End Function
    ''' <summary>
    ''' When fingerprint capture is enabled, manual entries default to the absent status. Otherwise
    ''' they default to present.
    ''' </summary>
    Private Function GetManualAttendanceDefaultStatus() As String
        If IsFingerprintEnabled() Then
            Return "غائب"
        End If

        Return "حاضر"
    End Function
End Class
