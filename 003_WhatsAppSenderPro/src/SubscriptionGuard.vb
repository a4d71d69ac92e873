' Checks the current subscription's limits before students or users are added, reading
' subscription data and live counts from SQL Server on every call. The public checks first fetch
' the subscription info. They then reject statuses other than ACTIVE or GRACE through
' IsSubscriptionWritable, and finally compare the active count plus the request against the
' effective limit. Paid plans get a fixed student overflow on top of the base limit, but users
' never do. The data helpers report failure as Nothing or -1 instead of throwing, and the public
' checks turn those into an error message and a False result.
Imports System.Data
Imports System.Data.SqlClient

Public Module SubscriptionGuard

    ''' <summary>
    ''' Extra students allowed above MaxStudents for paid plans only; both CanAddStudents and
    ''' GetAvailableStudentSlots add it, so changing it moves both limits.
    ''' </summary>
    Private Const PaidStudentOverflowAllowance As Integer = 10

    ''' <summary>
    ''' هل يمكن إضافة عدد معين من الطلاب؟
    ''' - الباقات المدفوعة: الحد الأساسي + 10 طلاب تجاوز مؤقت
    ''' - الباقة المجانية: لا يوجد تجاوز
    ''' - التجربة: لا يوجد تجاوز
    ''' </summary>
    Public Function CanAddStudents(Optional requestedCount As Integer = 1) As Boolean
        ' Zero or negative requests are allowed without any database reads or messages.
        If requestedCount <= 0 Then
            Return True
        End If

        Dim info As CurrentSubscriptionInfo = GetCurrentSubscriptionInfo()

        If info Is Nothing Then
            AppMsg.Error("تعذر قراءة بيانات الاشتراك." & vbCrLf &
                         "لن تتم إضافة الطلاب.")
            Return False
        End If

        ' A status that is not writable has already shown its own warning inside
        ' IsSubscriptionWritable, so this returns without another message.
        If Not IsSubscriptionWritable(info.StatusCode, info.PlanName) Then
            Return False
        End If

        Dim activeStudents As Integer = GetActiveStudentsCount()

        ' -1 is the failure value from GetActiveStudentsCount, not a real count.
        If activeStudents < 0 Then
            AppMsg.Error("تعذر حساب عدد الطلاب الحالي.")
            Return False
        End If

        Dim effectiveLimit As Integer = info.MaxStudents

        If IsPaidSubscription(info) Then
            effectiveLimit += PaidStudentOverflowAllowance
        End If

        Dim totalAfterAdd As Integer = activeStudents + requestedCount

        ' Example: a paid plan with MaxStudents 100 has a limit of 110; 105 active plus 3
        ' requested gives 108 and passes, while a request of 6 gives 111 and is refused.
        If totalAfterAdd > effectiveLimit Then
            AppMsg.Warning("لا يمكن إضافة العدد المطلوب من الطلاب." & vbCrLf & vbCrLf &
                           "الباقة: " & info.PlanName & vbCrLf &
                           "الحد الأساسي: " & info.MaxStudents.ToString() & vbCrLf &
                           "العدد الحالي: " & activeStudents.ToString() & vbCrLf &
                           "العدد بعد الإضافة: " & totalAfterAdd.ToString() & vbCrLf &
                           "أقصى حد مسموح حاليًا: " & effectiveLimit.ToString())
            Return False
        End If

        ' Reached only when the add fits the effective limit, so this warning is informational and
        ' the result stays True. With 108 after the add and MaxStudents 100, overflowUsed is 8 and
        ' overflowRemaining is 2.
        If IsPaidSubscription(info) AndAlso totalAfterAdd > info.MaxStudents Then
            Dim overflowUsed As Integer = totalAfterAdd - info.MaxStudents
            Dim overflowRemaining As Integer = PaidStudentOverflowAllowance - overflowUsed

            ' Keeps the displayed remainder from going below zero.
            If overflowRemaining < 0 Then
                overflowRemaining = 0
            End If

            AppMsg.Warning("سيتم استخدام التجاوز المؤقت للباقة." & vbCrLf & vbCrLf &
                           "الحد الأساسي: " & info.MaxStudents.ToString() & vbCrLf &
                           "العدد بعد الإضافة: " & totalAfterAdd.ToString() & vbCrLf &
                           "التجاوز المؤقت: " & overflowUsed.ToString() & " طالب" & vbCrLf &
                           "المتبقي من التجاوز المؤقت: " & overflowRemaining.ToString() & " طالب" & vbCrLf & vbCrLf &
                           "يرجى ترقية الاشتراك عند زيادة عدد الطلاب.")
        End If

        Return True
    End Function

    ''' <summary>
    ''' عدد الطلاب المتاح إضافته حاليًا.
    ''' </summary>
    Public Function GetAvailableStudentSlots() As Integer
        ' Unlike CanAddStudents, this shows no messages; -1 means the info, status or count could
        ' not be used, so callers must tell it apart from 0.
        Dim info As CurrentSubscriptionInfo = GetCurrentSubscriptionInfo()

        If info Is Nothing Then
            Return -1
        End If

        Dim status As String = info.StatusCode.Trim().ToUpperInvariant()

        ' Same writable statuses as IsSubscriptionWritable, checked inline so that no warning is
        ' shown.
        If status <> "ACTIVE" AndAlso status <> "GRACE" Then
            Return -1
        End If

        Dim activeStudents As Integer = GetActiveStudentsCount()

        If activeStudents < 0 Then
            Return -1
        End If

        Dim effectiveLimit As Integer = info.MaxStudents

        If IsPaidSubscription(info) Then
            effectiveLimit += PaidStudentOverflowAllowance
        End If

        Dim available As Integer = effectiveLimit - activeStudents

        ' A count already above the limit, for example 115 active against 110, reports 0 rather
        ' than a negative number.
        If available < 0 Then
            available = 0
        End If

        Return available
    End Function

    ''' <summary>
    ''' هل يمكن إضافة عدد معين من المستخدمين؟
    ''' المستخدمون لا يحصلون على تجاوز مؤقت.
    ''' </summary>
    Public Function CanAddUsers(Optional requestedCount As Integer = 1) As Boolean
        If requestedCount <= 0 Then
            Return True
        End If

        Dim info As CurrentSubscriptionInfo = GetCurrentSubscriptionInfo()

        If info Is Nothing Then
            AppMsg.Error("تعذر قراءة بيانات الاشتراك." & vbCrLf &
                         "لن تتم إضافة المستخدم.")
            Return False
        End If

        If Not IsSubscriptionWritable(info.StatusCode, info.PlanName) Then
            Return False
        End If

        Dim activeUsers As Integer = GetActiveUsersCount()

        If activeUsers < 0 Then
            AppMsg.Error("تعذر تحديد عدد مستخدمي النظام.")
            Return False
        End If

        ' Users get no overflow: MaxUsers 5 with 3 active leaves 2 slots, so a request of 3 fails;
        ' with 7 active the slots clamp to 0.
        Dim availableSlots As Integer = info.MaxUsers - activeUsers
        If availableSlots < 0 Then availableSlots = 0

        If requestedCount > availableSlots Then
            AppMsg.Warning("لا يمكن إضافة مستخدم جديد." & vbCrLf & vbCrLf &
                           "الباقة: " & info.PlanName & vbCrLf &
                           "الحد المسموح: " & info.MaxUsers.ToString() & vbCrLf &
                           "العدد الحالي: " & activeUsers.ToString() & vbCrLf &
                           "المتاح حاليًا: " & availableSlots.ToString())
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Holds one row of the stored procedure's result; PlanCode stays empty when its column is
    ''' NULL, which IsPaidSubscription treats as not paid.
    ''' </summary>
    Private Class CurrentSubscriptionInfo
        Public PlanCode As String = ""
        Public PlanName As String = ""
        Public StatusCode As String = ""
        Public IsTrial As Boolean = False
        Public MaxStudents As Integer = 0
        Public MaxUsers As Integer = 0
    End Class

    ''' <summary>
    ''' A plan counts as paid unless it is a trial, has an empty code, or has the code FREE_PRIVATE,
    ''' compared after trimming and upper-casing.
    ''' </summary>
    Private Function IsPaidSubscription(info As CurrentSubscriptionInfo) As Boolean
        If info Is Nothing Then
            Return False
        End If

        If info.IsTrial Then
            Return False
        End If

        Dim planCode As String = info.PlanCode.Trim().ToUpperInvariant()

        If planCode = "" OrElse planCode = "FREE_PRIVATE" Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' حالات الاشتراك المسموح فيها إضافة سجلات جديدة.
    ''' - ACTIVE: مسموح
    ''' - GRACE: مسموح حتى تنتهي فترة السماح
    ''' - EXPIRED: ممنوع
    ''' - SUSPENDED: ممنوع
    ''' </summary>
    Private Function IsSubscriptionWritable(statusCode As String, planName As String) As Boolean
        ' Status is trimmed and upper-cased before comparison, so " active " counts as ACTIVE; any
        ' unrecognised status falls through to the generic warning at the end.
        Dim s As String = statusCode.Trim().ToUpperInvariant()

        If s = "ACTIVE" OrElse s = "GRACE" Then
            Return True
        End If

        If s = "EXPIRED" Then
            AppMsg.Warning("انتهى اشتراك DRAVOVO." & vbCrLf &
                           "يعمل البرنامج حاليًا في وضع القراءة فقط." & vbCrLf &
                           "يرجى تجديد الاشتراك للمتابعة.")
            Return False
        End If

        If s = "SUSPENDED" Then
            AppMsg.Warning("تم إيقاف اشتراك DRAVOVO." & vbCrLf &
                           "لا يمكن إضافة أو تعديل البيانات." & vbCrLf &
                           "يرجى التواصل مع إدارة المنصة.")
            Return False
        End If

        AppMsg.Warning("حالة الاشتراك غير صالحة لإضافة البيانات." & vbCrLf &
                       "الباقة: " & planName)
        Return False
    End Function

    Private Function GetCurrentSubscriptionInfo() As CurrentSubscriptionInfo
        Try
            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()

                Dim schoolId As Integer = 0
                ' The school comes from the subscription row with the highest SubscriptionId in
                ' the table; if no row exists or the id is not positive, the caller gets Nothing.
                Dim findSchoolSql As String =
                    "SELECT TOP 1 SchoolId FROM dbo.SchoolSubscriptions ORDER BY SubscriptionId DESC"

                Using findCmd As New SqlCommand(findSchoolSql, conn)
                    Dim res As Object = findCmd.ExecuteScalar()

                    If res IsNot Nothing AndAlso Not res Is DBNull.Value Then
                        schoolId = Convert.ToInt32(res)
                    End If
                End Using

                If schoolId <= 0 Then
                    Return Nothing
                End If

                ' The stored procedure runs on the same open connection and only its first row is
                ' read; Return inside the Using blocks still disposes the reader, command and
                ' connection.
                Using cmd As New SqlCommand("dbo.sp_UpdateAndGetSchoolSubscription", conn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.Add("@SchoolId", SqlDbType.Int).Value = schoolId

                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        If Not reader.Read() Then
                            Return Nothing
                        End If

                        Dim info As New CurrentSubscriptionInfo()

                        If reader("PlanCode") IsNot DBNull.Value Then
                            info.PlanCode = reader("PlanCode").ToString().Trim()
                        End If

                        info.PlanName = reader("SubscriptionNameAr").ToString().Trim()
                        info.StatusCode = reader("StatusCode").ToString().Trim()
                        ' Convert on a NULL value here throws, and the Catch below turns that into
                        ' Nothing.
                        info.IsTrial = Convert.ToBoolean(reader("IsTrial"))
                        info.MaxStudents = Convert.ToInt32(reader("EffectiveMaxStudents"))
                        info.MaxUsers = Convert.ToInt32(reader("EffectiveMaxUsers"))

                        Return info
                    End Using
                End Using
            End Using
        Catch
            ' Any database or conversion error ends here as Nothing, which callers treat as
            ' unreadable subscription data.
            Return Nothing
        End Try
    End Function

    Private Function GetActiveStudentsCount() As Integer
        Try
            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()

                ' Rows with NULL IsActive count as active because ISNULL defaults them to 1.
                Dim sql As String =
                    "SELECT COUNT(*) FROM dbo.WhatsAppContacts WHERE ISNULL(IsActive, 1) = 1"

                Using cmd As New SqlCommand(sql, conn)
                    Return Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
        Catch
            ' -1 signals failure; callers check for negative values before using the count.
            Return -1
        End Try
    End Function

    Private Function GetActiveUsersCount() As Integer
        Try
            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()
                ' Only users whose RoleID matches a SystemRoles row are counted, and SYSTEM_ADMIN
                ' users are excluded from the plan limit; NULL IsActive counts as active.
                Dim sql As String =
                    "SELECT COUNT(*) FROM dbo.SystemUsers U INNER JOIN dbo.SystemRoles R ON R.RoleID = U.RoleID " &
                    "WHERE ISNULL(U.IsActive, 1) = 1 AND ISNULL(R.RoleCode, N'') <> N'SYSTEM_ADMIN';"

                Using cmd As New SqlCommand(sql, conn)
                    Return Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
        Catch
            ' Same -1 failure value as the student count, which CanAddUsers reports as an error.
            Return -1
        End Try
    End Function

End Module
