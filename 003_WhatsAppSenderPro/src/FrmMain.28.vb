' Loads the school's subscription from the central platform, combines it with local counts of
' active contacts and users, shows the result in the sidebar, and puts the platform into read-only
' mode unless the status is ACTIVE or GRACE. LoadSidebarSubscriptionInfo drives the flow. It
' resolves the lookup code, calls TryGetCentralPlatformSubscription (which tries curl over IPv4
' first and falls back to HttpWebRequest), counts rows in SQL Server, and hands everything to
' ApplySidebarSubscriptionInfo. That method fills the platformSubscriptionCache* fields, which the
' two public getters and RefreshSubscriptionUsageOnly read later. The file also builds the sidebar
' school-switch button for complex activations.
Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Data.SqlClient
Imports System.Globalization

Partial Public Class FrmMain
    Inherits Form

    Private Sub LoadSidebarSubscriptionInfo()
        ' This runs before the Try, so an exception thrown here escapes the method instead of
        ' producing the fallback display used by the other failure paths.
        EnsureSidebarSubscriptionCard()

        Try
            Dim schoolCode As String = GetCurrentSubscriptionLookupCode()

            ' Every failure path makes the same three calls: it shows the unavailable message,
            ' turns read-only mode on and shows the identity warning. It then exits without
            ' touching the cache, so the cache stays unloaded after a failed first load.
            If schoolCode = "" Then
                ShowSidebarSubscriptionUnavailable("تعذر تحديد تفعيل المدرسة أو المجمع")
                SetPlatformSubscriptionReadOnly(True)
                ShowSecondarySchoolIdentity("تعذر التحقق من اشتراك المجمع")
                Exit Sub
            End If

            Dim subscriptionName As String = ""
            Dim statusCode As String = ""
            Dim effectiveEndDate As Date? = Nothing
            Dim maxStudents As Integer = 0
            Dim maxUsers As Integer = 0
            Dim resultMessage As String = ""

            ' The ByRef outputs start at empty, Nothing or zero and are overwritten only on
            ' success. On failure only resultMessage carries meaning.
            If Not TryGetCentralPlatformSubscription(
                schoolCode,
                subscriptionName,
                statusCode,
                effectiveEndDate,
                maxStudents,
                maxUsers,
                resultMessage
            ) Then
                ' When the server gives no readable message, a generic "could not read
                ' subscription" text is shown instead of a blank status.
                ShowSidebarSubscriptionUnavailable(
                    If(resultMessage.Trim() = "",
                       "تعذر قراءة الاشتراك من السيرفر",
                       resultMessage
                    )
                )
                SetPlatformSubscriptionReadOnly(True)
                ShowSecondarySchoolIdentity("تعذر التحقق من اشتراك المجمع")
                Exit Sub
            End If

            Dim actualStudents As Integer = 0
            Dim actualUsers As Integer = 0

            ' Usage counts come from the local database, not the server. A contact whose IsActive
            ' is NULL is counted as active.
            Using con As New SqlConnection(ConnectionString)
                con.Open()

                Using cmd As New SqlCommand(
                    "SELECT COUNT(*) " &
                    "FROM dbo.WhatsAppContacts " &
                    "WHERE ISNULL(IsActive, 1) = 1",
                    con
                )
                    actualStudents = Convert.ToInt32(cmd.ExecuteScalar())
                End Using

                ' The same open connection is reused. GetActiveSchoolUsersCount returns 0 instead
                ' of throwing when its discovery or count fails.
                actualUsers = GetActiveSchoolUsersCount(con)
            End Using

            ' Besides drawing the sidebar, this stores the subscription values in the cache, which
            ' marks it loaded for the getters and for RefreshSubscriptionUsageOnly.
            ApplySidebarSubscriptionInfo(
                subscriptionName,
                statusCode,
                effectiveEndDate,
                actualStudents,
                maxStudents,
                actualUsers,
                maxUsers
            )

            ' statusCode arrives trimmed and upper-cased, and an empty status has already become
            ' NONE. So GRACE leaves the platform editable, while EXPIRED, SUSPENDED or NONE make
            ' it read-only.
            SetPlatformSubscriptionReadOnly(
                statusCode <> "ACTIVE" AndAlso
                statusCode <> "GRACE"
            )

            ' An empty string is passed when the subscription is valid, so no warning is shown.
            ShowSecondarySchoolIdentity(
                If(statusCode = "ACTIVE" OrElse statusCode = "GRACE",
                   "",
                   "اشتراك المجمع غير فعال")
            )

        Catch ex As Exception
            ' Do not show "Unauthorized" on startup. Clients should see a clean fallback.
            ShowSidebarSubscriptionUnavailable("تعذر قراءة الاشتراك")
            ' Database errors thrown while counting contacts also land here, so a local SQL
            ' failure locks the platform just as a server failure does.
            SetPlatformSubscriptionReadOnly(True)
            ShowSecondarySchoolIdentity("تعذر التحقق من اشتراك المجمع")
        End Try
    End Sub


    ''' <summary>
    ''' Returns cached values only and never calls the server. The cache is filled, trimmed and
    ''' upper-cased by ApplySidebarSubscriptionInfo.
    ''' </summary>
    Public Function TryGetPlatformSubscriptionForUserManagement(
                                ByRef subscriptionName As String,
                                ByRef statusCode As String,
                                ByRef maxUsers As Integer,
                                ByRef resultMessage As String) As Boolean

        subscriptionName = ""
        statusCode = ""
        maxUsers = 0
        resultMessage = ""

        ' The loaded flag is set only by ApplySidebarSubscriptionInfo. After a failed startup load
        ' this returns False until a later successful load.
        If Not platformSubscriptionCacheLoaded Then
            resultMessage =
                "لم يتم تحميل اشتراك DRAVOVO المركزي في الشاشة الرئيسية. " &
                "أعد فتح البرنامج وتحقق من حالة الاشتراك."
            Return False
        End If

        ' If(..., "") guards against a Nothing cache value before Trim is called.
        subscriptionName = If(platformSubscriptionCachePlan, "").Trim()
        statusCode = If(platformSubscriptionCacheStatusCode, "").Trim().ToUpperInvariant()
        maxUsers = platformSubscriptionCacheMaxUsers

        Return True
    End Function

    ''' <summary>
    ''' Same contract as the user-management getter, but it returns the student limit and copies the
    ''' cached strings as stored.
    ''' </summary>
    Public Function TryGetCurrentPlatformSubscription(
        ByRef subscriptionName As String,
        ByRef statusCode As String,
        ByRef maxStudents As Integer,
        ByRef resultMessage As String) As Boolean

        subscriptionName = ""
        statusCode = ""
        maxStudents = 0
        resultMessage = ""

        ' False until the main screen has applied a subscription at least once.
        If Not platformSubscriptionCacheLoaded Then
            resultMessage = "بيانات الاشتراك لم تُحمّل بعد من الصفحة الرئيسية."
            Return False
        End If

        subscriptionName = platformSubscriptionCachePlan
        statusCode = platformSubscriptionCacheStatusCode
        maxStudents = platformSubscriptionCacheMaxStudents

        Return True
    End Function

    ''' <summary>
    ''' Recounts local students and users and redraws the sidebar without contacting the server. It
    ''' reuses the cached plan, status, end date and limits.
    ''' </summary>
    Public Sub RefreshSubscriptionUsageOnly()
        ' Without a loaded cache there are no limits to compare against, so nothing is redrawn.
        If Not platformSubscriptionCacheLoaded Then
            Exit Sub
        End If

        Try

            Dim actualStudents As Integer = 0
            Dim actualUsers As Integer = 0

            Using con As New SqlConnection(ConnectionString)
                con.Open()

                Using cmd As New SqlCommand(
                    "SELECT COUNT(*) " &
                    "FROM dbo.WhatsAppContacts " &
                    "WHERE ISNULL(IsActive, 1) = 1",
                    con
                )
                    actualStudents = Convert.ToInt32(cmd.ExecuteScalar())
                End Using

                actualUsers = GetActiveSchoolUsersCount(con)
            End Using

            ' Passing the cached values back rewrites the cache with the same data. The
            ' remaining-days suffix is recomputed from the current clock, so it can drop by a day
            ' between refreshes.
            ApplySidebarSubscriptionInfo(
                platformSubscriptionCachePlan,
                platformSubscriptionCacheStatusCode,
                platformSubscriptionCacheEndDate,
                actualStudents,
                platformSubscriptionCacheMaxStudents,
                actualUsers,
                platformSubscriptionCacheMaxUsers
            )

        Catch
            ' Visual only. Keep the last loaded subscription values if refresh fails.
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the endpoint by running the Windows curl.exe with IPv4 forced. On success the body
    ''' is in responseText. On failure it returns False with a localized reason and an empty
    ''' responseText.
    ''' </summary>
    Private Function TryReadSubscriptionViaIPv4(endpoint As String,
                                                ByRef responseText As String,
                                                ByRef failureReason As String) As Boolean
        responseText = ""
        failureReason = ""

        Dim windowsFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
        Dim curlPath As String = System.IO.Path.Combine(windowsFolder, "System32", "curl.exe")

        ' A 32-bit process on 64-bit Windows has System32 redirected to the 32-bit folder. The
        ' Sysnative alias reaches the native System32, where curl.exe lives.
        If Environment.Is64BitOperatingSystem AndAlso Not Environment.Is64BitProcess Then
            Dim sysnativeCurl As String = System.IO.Path.Combine(windowsFolder, "Sysnative", "curl.exe")
            If System.IO.File.Exists(sysnativeCurl) Then
                curlPath = sysnativeCurl
            End If
        End If

        If Not System.IO.File.Exists(curlPath) Then
            failureReason = "أداة اتصال IPv4 غير موجودة على هذا الجهاز."
            Return False
        End If

        Try
            Dim psi As New ProcessStartInfo()
            psi.FileName = curlPath
            ' --fail turns HTTP error statuses into a non-zero exit code. --proto =https refuses
            ' any non-HTTPS URL. Quotes are stripped from the endpoint so it cannot end the quoted
            ' argument, and "--" ends option parsing before the URL.
            psi.Arguments = "--ipv4 --silent --fail --max-time 8 --connect-timeout 5 --proto =https --tlsv1.2 -- """ &
                endpoint.Replace("""", "") & """"
            psi.UseShellExecute = False
            psi.CreateNoWindow = True
            psi.RedirectStandardOutput = True
            psi.RedirectStandardError = False
            psi.StandardOutputEncoding = Encoding.UTF8

            Using proc As New Process()
                proc.StartInfo = psi

                If Not proc.Start() Then
                    failureReason = "لم تبدأ أداة اتصال IPv4."
                    Return False
                End If

                ' Output is read asynchronously before waiting, so a child blocked on a full
                ' stdout pipe cannot stall WaitForExit.
                Dim outputTask As Task(Of String) = proc.StandardOutput.ReadToEndAsync()

                ' 9500 ms is a little longer than curl's own 8-second --max-time, so curl normally
                ' gives up first and exits non-zero. The Kill is only a backstop.
                If Not proc.WaitForExit(9500) Then
                    Try
                        proc.Kill()
                    Catch
                    End Try

                    failureReason = "انتهت مهلة اتصال IPv4."
                    Return False
                End If

                ' Any non-zero exit, including HTTP errors under --fail, is reported with its
                ' numeric code. Those cases then fall back to HttpWebRequest in the caller.
                If proc.ExitCode <> 0 Then
                    failureReason = "فشل الاتصال عبر IPv4 (" & proc.ExitCode.ToString() & ")."
                    Return False
                End If

                responseText = outputTask.GetAwaiter().GetResult()

                If String.IsNullOrWhiteSpace(responseText) Then
                    failureReason = "خادم الاشتراك أعاد استجابة فارغة."
                    Return False
                End If

                Return True
            End Using

        Catch ex As Exception
            ' Only the exception type name goes into the reason, not its message.
            failureReason = "تعذر استخدام اتصال IPv4: " & ex.GetType().Name
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queries the central server for one school code and parses the JSON reply into plan, status,
    ''' end date and limits. It returns True only when the reply's success flag is true. Empty plan
    ''' and status are replaced with defaults so callers always get non-empty values on success.
    ''' </summary>
    Private Function TryGetCentralPlatformSubscription(
                        schoolCode As String,
                        ByRef subscriptionName As String,
                        ByRef statusCode As String,
                        ByRef effectiveEndDate As Date?,
                        ByRef maxStudents As Integer,
                        ByRef maxUsers As Integer,
                        ByRef resultMessage As String) As Boolean

        subscriptionName = ""
        statusCode = ""
        effectiveEndDate = Nothing
        maxStudents = 0
        maxUsers = 0
        resultMessage = ""

        Try
            schoolCode = If(schoolCode, "").Trim()

            If schoolCode = "" Then
                resultMessage = "الرقم الوزاري غير محفوظ."
                Return False
            End If

            ' These ServicePointManager settings are process-wide. They apply to every later
            ' HttpWebRequest in the application, not just this one.
            Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Net.ServicePointManager.Expect100Continue = False

            Dim endpoint As String =
                "https://api.school-platform.example/api/school-client/subscription?schoolCode=" &
                Uri.EscapeDataString(schoolCode)

            ' The request object is built up front but sent only if the curl attempt fails.
            Dim request As HttpWebRequest = CType(HttpWebRequest.Create(endpoint), HttpWebRequest)
            request.Method = "GET"
            request.Accept = "application/json"
            request.UserAgent = "DRAVOVO-Desktop/1.0"
            request.Timeout = 8000
            request.ReadWriteTimeout = 8000
            request.KeepAlive = False

            Dim responseText As String = ""
            Dim httpFailureReason As String = ""

            ' Fallback path. If this GET times out while a curl failure reason exists, the
            ' combined message is returned here. Any other WebException goes to the outer handler,
            ' which may read an error body from the server.
            If Not TryReadSubscriptionViaIPv4(endpoint, responseText, httpFailureReason) Then
                Try
                    Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                        Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                            responseText = reader.ReadToEnd()
                        End Using
                    End Using

                Catch httpEx As WebException When httpEx.Status = WebExceptionStatus.Timeout AndAlso httpFailureReason <> ""
                    resultMessage = "فشل اتصال IPv4 والتحقق البديل من الاشتراك: " & httpFailureReason
                    Return False
                End Try
            End If

            ' The body is parsed the same way whichever transport produced it.
            Dim isSuccess As Boolean =
                ExtractUpdateJsonBoolean(responseText, "success")

            resultMessage =
                ExtractUpdateJsonString(responseText, "message")

            ' A false or missing success flag is a failure even when the HTTP status was fine. The
            ' server's message is kept when it is present.
            If Not isSuccess Then
                If resultMessage.Trim() = "" Then
                    resultMessage = "لم يتم العثور على اشتراك المدرسة في السيرفر."
                End If

                Return False
            End If

            subscriptionName = ExtractUpdateJsonString(responseText, "planName").Trim()
            statusCode = ExtractUpdateJsonString(responseText, "statusCode").Trim().ToUpperInvariant()

            Dim endDateText As String =
                ExtractUpdateJsonString(responseText, "effectiveEndDate").Trim()

            Dim parsedEndDate As Date

            ' The date is parsed with the invariant culture, so the result does not depend on the
            ' machine's regional settings. An empty or unparseable value leaves effectiveEndDate
            ' as Nothing, which removes the remaining-days suffix in the sidebar.
            If endDateText <> "" AndAlso
               Date.TryParse(
                   endDateText,
                   CultureInfo.InvariantCulture,
                   DateTimeStyles.AllowWhiteSpaces,
                   parsedEndDate
               ) Then
                effectiveEndDate = parsedEndDate
            End If

            Dim parsedMaxStudents As Integer

            ' Limits that are missing or non-numeric stay 0. Then any positive student count shows
            ' as over the limit.
            If Integer.TryParse(
                ExtractJsonNumber(responseText, "maxStudents"),
                NumberStyles.Integer,
                CultureInfo.InvariantCulture,
                parsedMaxStudents
            ) Then
                maxStudents = parsedMaxStudents
            End If

            Dim parsedMaxUsers As Integer

            If Integer.TryParse(
                ExtractJsonNumber(responseText, "maxUsers"),
                NumberStyles.Integer,
                CultureInfo.InvariantCulture,
                parsedMaxUsers
            ) Then
                maxUsers = parsedMaxUsers
            End If

            If subscriptionName = "" Then
                subscriptionName = "بدون باقة"
            End If

            ' NONE is not ACTIVE or GRACE, so a reply without a status puts the platform into
            ' read-only mode.
            If statusCode = "" Then
                statusCode = "NONE"
            End If

            Return True

        Catch ex As WebException
            Try
                If ex.Response IsNot Nothing Then
                    Using response As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                        Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                            Dim errorText As String = reader.ReadToEnd()
                            Dim message As String = ExtractUpdateJsonString(errorText, "message")

                            If message.Trim() <> "" Then
                                resultMessage = message
                                Return False
                            End If
                        End Using
                    End Using
                End If
            Catch
            End Try

            ' Maps the transport failure kind to a specific Arabic message. Any other status gets
            ' the generic text.
            If ex.Status = WebExceptionStatus.Timeout Then
                resultMessage = "انتهت مهلة التحقق من الاشتراك."
            ElseIf ex.Status = WebExceptionStatus.NameResolutionFailure Then
                resultMessage = "تعذر الوصول إلى api.school-platform.example."
            ElseIf ex.Status = WebExceptionStatus.ConnectFailure Then
                resultMessage = "تعذر الاتصال بخادم DRAVOVO."
            Else
                resultMessage = "تعذر التحقق من الاشتراك من السيرفر."
            End If

            Return False

        Catch ex As Exception
            resultMessage = "تعذر التحقق من الاشتراك من السيرفر."
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts active application users without knowing the user table's name by searching the
    ''' schema for a likely table. It returns 0 for a closed connection, when no table matches, or
    ''' on any error.
    ''' </summary>
    Private Function GetActiveSchoolUsersCount(con As SqlConnection) As Integer
        Try
            If con Is Nothing OrElse con.State <> ConnectionState.Open Then
                Return 0
            End If

            ' A table qualifies if it has one of the listed ID columns and one of the listed name
            ' columns. Users ranks first, then SystemUsers, AppUsers and SchoolUsers, and any
            ' other match ranks 10. The active column is the first found among IsActive, IsEnabled
            ' and Active, or empty if there is none.
            Dim schemaSql As String =
                "SELECT TOP 1 " &
                "QUOTENAME(SCHEMA_NAME(T.schema_id)) + '.' + QUOTENAME(T.name) AS FullTableName, " &
                "CASE " &
                " WHEN EXISTS " &
                " (SELECT 1 FROM sys.columns C " &
                "  WHERE C.object_id = T.object_id " &
                "  AND C.name = 'IsActive') THEN 'IsActive' " &
                " WHEN EXISTS " &
                " (SELECT 1 FROM sys.columns C " &
                "  WHERE C.object_id = T.object_id " &
                "  AND C.name = 'IsEnabled') THEN 'IsEnabled' " &
                " WHEN EXISTS " &
                " (SELECT 1 FROM sys.columns C " &
                "  WHERE C.object_id = T.object_id " &
                "  AND C.name = 'Active') THEN 'Active' " &
                " ELSE '' " &
                "END AS ActiveColumnName " &
                "FROM sys.tables T " &
                "WHERE EXISTS (SELECT 1 FROM sys.columns C " &
                " WHERE C.object_id = T.object_id " &
                " AND C.name IN " &
                " ('UserID', 'SystemUserID', 'AppUserID')) " &
                "AND EXISTS (SELECT 1 FROM sys.columns C " &
                " WHERE C.object_id = T.object_id " &
                " AND C.name IN " &
                " ('UserName', 'Username', 'LoginName')) " &
                "ORDER BY CASE T.name " &
                " WHEN 'Users' THEN 1 " &
                " WHEN 'SystemUsers' THEN 2 " &
                " WHEN 'AppUsers' THEN 3 " &
                " WHEN 'SchoolUsers' THEN 4 " &
                " ELSE 10 " &
                "END"

            Dim fullTableName As String = ""
            Dim activeColumnName As String = ""

            Using cmd As New SqlCommand(schemaSql, con)
                Using dr As SqlDataReader = cmd.ExecuteReader()
                    If dr.Read() Then
                        fullTableName = dr("FullTableName").ToString()
                        activeColumnName = dr("ActiveColumnName").ToString()
                    End If
                End Using
            End Using

            ' No qualifying table means no users can be counted, so 0 is shown against the limit.
            If fullTableName.Trim() = "" Then
                Return 0
            End If

            ' The table name already comes bracketed from QUOTENAME. For example, [dbo].[Users]
            ' with IsActive gives "SELECT COUNT(*) FROM [dbo].[Users] WHERE ISNULL([IsActive], 1)
            ' = 1", which counts NULL rows as active. Without an active column every row is
            ' counted.
            Dim countSql As String =
                "SELECT COUNT(*) FROM " & fullTableName

            If activeColumnName.Trim() <> "" Then
                countSql &= " WHERE ISNULL([" & activeColumnName & "], 1) = 1"
            End If

            Using cmd As New SqlCommand(countSql, con)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using

        Catch
            ' Any discovery or count error is reported as zero users rather than failing the
            ' caller.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Writes the cache first and then, only if the sidebar labels exist, renders plan, status and
    ''' usage and mirrors them into the dashboard* fields.
    ''' </summary>
    Private Sub ApplySidebarSubscriptionInfo(
            subscriptionName As String,
            statusCode As String,
            effectiveEndDate As Date?,
            actualStudents As Integer,
            maxStudents As Integer,
            actualUsers As Integer,
            maxUsers As Integer
                )

        ' The cache is filled before the label check, so the getters work even when the sidebar
        ' has not been built.
        platformSubscriptionCacheLoaded = True
        platformSubscriptionCachePlan = If(subscriptionName, "").Trim()
        platformSubscriptionCacheStatusCode = If(statusCode, "").Trim().ToUpperInvariant()
        platformSubscriptionCacheEndDate = effectiveEndDate
        platformSubscriptionCacheMaxStudents = maxStudents
        platformSubscriptionCacheMaxUsers = maxUsers

        ' When the plan label is missing, the dashboard* fields are left unchanged as well.
        If lblSidebarSubscriptionPlan Is Nothing Then Exit Sub

        If String.IsNullOrWhiteSpace(subscriptionName) Then
            subscriptionName = "اشتراك غير محدد"
        End If

        ' The dashboard* fields keep copies of what the sidebar shows, so the welcome screen can
        ' repeat them.
        dashboardSubscriptionAvailable = True
        dashboardSubscriptionPlan = subscriptionName.Trim()

        lblSidebarSubscriptionPlan.RightToLeft = RightToLeft.No
        lblSidebarSubscriptionPlan.TextAlign = ContentAlignment.MiddleRight
        lblSidebarSubscriptionPlan.Text = subscriptionName.Trim()

        Dim normalizedStatus As String = If(statusCode, "").Trim().ToUpperInvariant()
        Dim statusText As String = "● غير محدد"
        Dim statusColor As Color = Color.FromArgb(180, 190, 205)

        ' Any other status, such as NONE, keeps the grey "unspecified" text. Only ACTIVE and GRACE
        ' get a remaining-days suffix.
        Select Case normalizedStatus
            Case "ACTIVE"
                statusText = "● نشط"
                statusColor = Color.FromArgb(90, 210, 135)
                statusText &= GetSidebarRemainingDaysText(effectiveEndDate)

            Case "GRACE"
                statusText = "● فترة سماح"
                statusColor = Color.FromArgb(255, 175, 65)
                statusText &= GetSidebarRemainingDaysText(effectiveEndDate)

            Case "EXPIRED"
                statusText = "● منتهي"
                statusColor = Color.FromArgb(240, 90, 90)

            Case "SUSPENDED"
                statusText = "● موقوف"
                statusColor = Color.FromArgb(240, 90, 90)
        End Select

        dashboardSubscriptionStatus = statusText
        dashboardSubscriptionStatusColor = statusColor

        If lblSidebarSubscriptionStatus IsNot Nothing Then
            lblSidebarSubscriptionStatus.RightToLeft = RightToLeft.No
            lblSidebarSubscriptionStatus.TextAlign = ContentAlignment.MiddleRight
            lblSidebarSubscriptionStatus.Text = statusText
            lblSidebarSubscriptionStatus.ForeColor = statusColor

            lblSidebarSubscriptionStatus.Visible = True
            lblSidebarSubscriptionStatus.BringToFront()
        End If


        If lblSidebarSubscriptionLimits IsNot Nothing Then
            lblSidebarSubscriptionLimits.RightToLeft = RightToLeft.No
            lblSidebarSubscriptionLimits.TextAlign = ContentAlignment.MiddleRight
            lblSidebarSubscriptionLimits.AutoEllipsis = False
            lblSidebarSubscriptionLimits.Visible = True

            ' Over the limit, for example 130 active students against a maximum of 120, the label
            ' shows an overage of 10 and turns amber. It is shown as a warning only and is not
            ' used to lock anything here.
            If actualStudents > maxStudents Then
                Dim extraStudents As Integer = actualStudents - maxStudents

                lblSidebarSubscriptionLimits.Text =
                    "الطلاب: " &
                    actualStudents.ToString() &
                    " من " &
                    maxStudents.ToString() &
                    "  |  تجاوز مؤقت: " &
                    extraStudents.ToString() &
                    "  |  المستخدمون: " &
                    actualUsers.ToString() &
                    " من " &
                    maxUsers.ToString()

                lblSidebarSubscriptionLimits.ForeColor =
                    Color.FromArgb(255, 175, 65)

            Else
                lblSidebarSubscriptionLimits.Text =
                    "الطلاب: " &
                    actualStudents.ToString() &
                    " من " &
                    maxStudents.ToString() &
                    "  |  المستخدمون: " &
                    actualUsers.ToString() &
                    " من " &
                    maxUsers.ToString()

                lblSidebarSubscriptionLimits.ForeColor =
                    Color.FromArgb(205, 215, 230)
            End If

            ' The label's final text and colour are copied after the branch, so the dashboard
            ' matches whichever branch ran.
            dashboardSubscriptionLimits = lblSidebarSubscriptionLimits.Text
            dashboardSubscriptionLimitsColor = lblSidebarSubscriptionLimits.ForeColor

            lblSidebarSubscriptionLimits.BringToFront()

            ' The welcome screen is rebuilt only if it is the page currently in the main panel, so
            ' another open page is not replaced.
            If pnlMainContent IsNot Nothing AndAlso
               pnlMainContent.Controls.ContainsKey("pnlWelcomeDashboard") Then

                ShowWelcomeScreen()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Days are rounded up. An end date 3.2 days ahead shows 4, and a date already past shows 0
    ''' instead of a negative number.
    ''' </summary>
    Private Function GetSidebarRemainingDaysText(endDate As Date?) As String
        If Not endDate.HasValue Then
            Return ""
        End If

        Dim daysLeft As Integer = CInt(Math.Ceiling((endDate.Value - DateTime.Now).TotalDays))

        If daysLeft < 0 Then
            daysLeft = 0
        End If

        Return " — متبقي " & daysLeft.ToString() & " يوم"
    End Function

    ''' <summary>
    ''' The dashboard fields are set to show the error message in orange, while the sidebar card
    ''' itself is hidden.
    ''' </summary>
    Private Sub ShowSidebarSubscriptionUnavailable(messageText As String)
        dashboardSubscriptionAvailable = True
        dashboardSubscriptionPlan = "بيانات الاشتراك"
        dashboardSubscriptionStatus = "● " & messageText
        dashboardSubscriptionLimits = ""
        dashboardSubscriptionStatusColor = Color.FromArgb(245, 124, 0)
        dashboardSubscriptionLimitsColor = Color.FromArgb(90, 100, 115)

        If pnlSidebarSubscription IsNot Nothing Then
            pnlSidebarSubscription.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The switch button is shown only for a complex activation and hidden otherwise. It is created
    ''' once and reused, and the Click handler is attached only at creation, so repeated calls do
    ''' not stack handlers.
    ''' </summary>
    Private Sub EnsureSidebarSchoolSwitchButton()
        If pnlSidebar Is Nothing Then Exit Sub

        If Not IsComplexActivation() Then
            If btnSidebarSchoolSwitch IsNot Nothing AndAlso
               Not btnSidebarSchoolSwitch.IsDisposed Then
                btnSidebarSchoolSwitch.Visible = False
            End If

            Exit Sub
        End If

        ' A disposed button is recreated rather than reused.
        If btnSidebarSchoolSwitch Is Nothing OrElse btnSidebarSchoolSwitch.IsDisposed Then
            btnSidebarSchoolSwitch = New Button() With {
            .Name = "btnSidebarSchoolSwitch",
            .Height = 48,
            .FlatStyle = FlatStyle.Flat
        }

            btnSidebarSchoolSwitch.FlatAppearance.BorderSize = 1
            btnSidebarSchoolSwitch.FlatAppearance.BorderColor = Color.FromArgb(0, 166, 100)
            btnSidebarSchoolSwitch.FlatAppearance.MouseOverBackColor = Color.FromArgb(30, 49, 82)
            btnSidebarSchoolSwitch.FlatAppearance.MouseDownBackColor = Color.FromArgb(36, 58, 96)

            btnSidebarSchoolSwitch.BackColor = Color.FromArgb(24, 39, 68)
            btnSidebarSchoolSwitch.ForeColor = Color.White
            btnSidebarSchoolSwitch.Font = New Font("Cairo", 10.0F, FontStyle.Bold)
            btnSidebarSchoolSwitch.TextAlign = ContentAlignment.MiddleRight
            btnSidebarSchoolSwitch.RightToLeft = RightToLeft.No
            btnSidebarSchoolSwitch.Padding = New Padding(8, 0, 13, 0)
            btnSidebarSchoolSwitch.Cursor = Cursors.Hand
            btnSidebarSchoolSwitch.UseVisualStyleBackColor = False
            AddHandler btnSidebarSchoolSwitch.Click, AddressOf SidebarSchoolSwitch_Click

            pnlSidebar.Controls.Add(btnSidebarSchoolSwitch)
        Else
            ' If the button was moved under another parent, it is brought back into the sidebar.
            If btnSidebarSchoolSwitch.Parent IsNot pnlSidebar Then
                btnSidebarSchoolSwitch.Parent = pnlSidebar
            End If
        End If

        btnSidebarSchoolSwitch.Visible = True
        UpdateSidebarSchoolSwitchButtonText()
        btnSidebarSchoolSwitch.BringToFront()
    End Sub

    Private Sub UpdateSidebarSchoolSwitchButtonText()
        If btnSidebarSchoolSwitch Is Nothing OrElse btnSidebarSchoolSwitch.IsDisposed Then Exit Sub

        ' An empty stage name, meaning no known key and no active school name, falls back to a
        ' "choose school" prompt.
        Dim stageName As String = GetActiveComplexStageDisplayName()

        If stageName.Trim() = "" Then
            stageName = "اختر المدرسة"
        End If

        btnSidebarSchoolSwitch.Text = "⇄  " & stageName & "  |  تبديل"
    End Sub

    ''' <summary>
    ''' Maps the four known stage keys to Arabic stage names, ignoring case and spaces. Any other
    ''' key uses the active school's name, or an empty string if there is none.
    ''' </summary>
    Private Function GetActiveComplexStageDisplayName() As String
        Dim activeKey As String = ActiveSchoolKey.Trim().ToUpperInvariant()

        Select Case activeKey
            Case "EARLY"
                Return "الطفولة المبكرة"
            Case "PRIMARY"
                Return "الابتدائي"
            Case "MIDDLE"
                Return "المتوسط"
            Case "SECONDARY"
                Return "الثانوي"
            Case Else
                If ActiveSchoolName.Trim() <> "" Then
                    Return ActiveSchoolName.Trim()
                End If

                Return ""
        End Select
    End Function

End Class
