' Builds the parent-app activation report and the messaging screens of the main form.
' GetParentZenletra7ActivatedDevicesTable reads active contacts from SQL Server and downloads
' activation records over HTTPS. It matches each record to a local student and returns one display
' row per mobile and student id, shaping the cells with the Normalize, Format, Platform and Date
' helpers. The back-button helpers give the screens built here one image button, with hover and
' press states driven by the shared backButtonNormalBounds dictionary and a lazily created
' tooltip. ShowMessagesTiles lays out the section tiles; its sync tile opens ShowStudentsSync,
' which builds the search bar, action buttons and selection grid before asking
' LoadStudentsSyncGrid to fill them.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports ClosedXML.Excel

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' A blank response body returns the table with columns but no rows. SQL and HTTP failures are
    ''' not caught here, so exceptions from Open, ExecuteReader or GetResponse reach the caller.
    ''' </summary>
    Private Function GetParentZenletra7ActivatedDevicesTable() As DataTable

        Dim dtResult As New DataTable()

        ' Every column is text because each value is already formatted for display, such as
        ' "0501234567" or "-".
        dtResult.Columns.Add("Mobile", GetType(String))
        dtResult.Columns.Add("StudentName", GetType(String))
        dtResult.Columns.Add("GradeClass", GetType(String))
        dtResult.Columns.Add("Platform", GetType(String))
        dtResult.Columns.Add("DeviceName", GetType(String))
        dtResult.Columns.Add("ActivatedAt", GetType(String))
        dtResult.Columns.Add("Status", GetType(String))

        ' Two indexes over the same local students: by server id for the exact match, and by
        ' normalised mobile for the fallback match, where one phone can map to several children.
        Dim localStudents As New Dictionary(Of Integer, ParentZenletra7LocalStudent)()
        Dim localByMobile As New Dictionary(Of String, List(Of ParentZenletra7LocalStudent))(StringComparer.OrdinalIgnoreCase)

        Using cn As New SqlConnection(ConnectionString)

            cn.Open()

            ' ISNULL turns missing values into 0 or empty strings, so the reader loop never sees
            ' DBNull. Rows whose IsActive is NULL count as active.
            Dim sqlLocalStudents As String =
"SELECT ISNULL(ServerStudentId,0) AS ServerStudentId, " &
"ISNULL(FullName,N'') AS FullName, " &
"ISNULL(PhoneNumber,N'') AS PhoneNumber, " &
"ISNULL(GradeName,N'') AS GradeName, " &
"ISNULL(ClassName,N'') AS ClassName " &
"FROM dbo.WhatsAppContacts " &
"WHERE ISNULL(IsActive,1)=1;"

            Using cmd As New SqlCommand(sqlLocalStudents, cn)

                Using rd As SqlDataReader = cmd.ExecuteReader()

                    While rd.Read()

                        Dim item As New ParentZenletra7LocalStudent()

                        item.ServerStudentId = Convert.ToInt32(rd("ServerStudentId"))
                        item.StudentName = rd("FullName").ToString().Trim()
                        item.ParentMobile = NormalizeParentZenletra7Mobile(rd("PhoneNumber").ToString())
                        item.GradeName = rd("GradeName").ToString().Trim()
                        item.ClassName = rd("ClassName").ToString().Trim()

                        ' Ids of 0 or less are not indexed. When two rows share an id the first
                        ' one read wins, so later duplicates are reachable only through the mobile
                        ' index.
                        If item.ServerStudentId > 0 AndAlso Not localStudents.ContainsKey(item.ServerStudentId) Then
                            localStudents.Add(item.ServerStudentId, item)
                        End If

                        ' Contacts whose phone normalises to empty stay out of the mobile index,
                        ' so a student with neither an id nor a phone can never be matched.
                        If item.ParentMobile <> "" Then

                            If Not localByMobile.ContainsKey(item.ParentMobile) Then
                                localByMobile.Add(item.ParentMobile, New List(Of ParentZenletra7LocalStudent)())
                            End If

                            localByMobile(item.ParentMobile).Add(item)

                        End If

                    End While

                End Using

            End Using

        End Using

        ' These ServicePointManager settings apply to the whole process, not just this request.
        ' TLS 1.2 is forced and the Expect: 100-continue handshake is turned off.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        ServicePointManager.Expect100Continue = False

        Dim request As HttpWebRequest =
        CType(
            WebRequest.Create("https://api.dravovo.com/api/parent-app-activations"),
            HttpWebRequest
        )

        request.Method = "GET"
        request.Accept = "application/json"
        request.UserAgent = "DRAVOVO-Desktop/1.0"
        ' A 15-second limit applies both to getting the response and to each read of its stream.
        ' KeepAlive False closes the connection after this single call.
        request.Timeout = 15000
        request.ReadWriteTimeout = 15000
        request.KeepAlive = False

        Dim json As String = ""

        ' GetResponse throws a WebException for non-success HTTP statuses, so json is only
        ' assigned from a successful response.
        Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

            Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                json = reader.ReadToEnd()
            End Using

        End Using


        If String.IsNullOrWhiteSpace(json) Then
            Return dtResult
        End If

        ' The JSON is not parsed as a document. Each brace pair with no braces inside counts as
        ' one activation record, and the Extract helpers pull values from that substring by key.
        Dim objects As MatchCollection =
        Regex.Matches(
            json,
            "\{[^\{\}]*\}",
            RegexOptions.Singleline
        )

        ' Holds the keys already emitted, in the form mobile|studentId, so each pairing appears
        ' once even if the server returns it several times.
        Dim done As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each obj As Match In objects

            Dim v As String = obj.Value

            ' A missing or non-numeric studentId leaves 0, which skips the id lookup below.
            Dim studentId As Integer = 0

            Integer.TryParse(
            ExtractJsonNumber(v, "studentId"),
            studentId
        )

            ' The server mobile goes through the same rules as the local phones, so "0501234567"
            ' and "966501234567" both key as "966501234567".
            Dim mobile As String =
            NormalizeParentZenletra7Mobile(
                ExtractUpdateJsonString(v, "parentMobile")
            )

            ' Records without a usable mobile are dropped.
            If mobile = "" Then
                Continue For
            End If

            Dim serverName As String =
            ExtractUpdateJsonString(v, "studentName").Trim()

            Dim matchedStudent As ParentZenletra7LocalStudent = Nothing

            If studentId > 0 Then
                localStudents.TryGetValue(studentId, matchedStudent)
            End If

            ' Fallback when the id gives no match: among local students sharing this mobile, take
            ' the first whose trimmed name equals the server name, ignoring case. For a parent
            ' with two children on one phone, the name picks the child.
            If matchedStudent Is Nothing Then

                If localByMobile.ContainsKey(mobile) Then

                    For Each itm As ParentZenletra7LocalStudent In localByMobile(mobile)

                        If String.Equals(
                    itm.StudentName.Trim(),
                    serverName,
                    StringComparison.OrdinalIgnoreCase
                ) Then

                            matchedStudent = itm
                            Exit For

                        End If

                    Next

                End If

            End If

            ' Records that match no local student are not reported, so the table lists activations
            ' only for students among the active local contacts.
            If matchedStudent Is Nothing Then
                Continue For
            End If

            ' studentId here is the server value, not the matched student's id. Records with no
            ' parsable id all share the key ending in "|0", so only the first such record for each
            ' mobile is kept.
            Dim deviceKey As String =
    mobile & "|" & studentId.ToString()

            If done.Contains(deviceKey) Then
                Continue For
            End If

            done.Add(deviceKey)

            Dim deviceName As String =
            ExtractUpdateJsonString(v, "deviceName").Trim()

            ' The server platform is upper-cased, so "android" becomes "ANDROID". The device name
            ' is inspected only when that value is missing, and it returns the mixed-case "iOS" or
            ' "Android".
            Dim platform As String =
            ExtractUpdateJsonString(v, "platform").Trim().ToUpperInvariant()

            If platform = "" Then
                platform = GetParentZenletra7Platform(deviceName)
            End If

            If platform = "" Then
                platform = "-"
            End If

            Dim activatedAt As String =
            ExtractUpdateJsonString(v, "lastActivatedAt").Trim()

            ' Joins grade and class, then trims spaces and slashes from both ends. "3" and "B"
            ' give "3 / B", "3" and "" give "3", and two empty values give "" rather than " / ".
            Dim gradeClass As String =
            (matchedStudent.GradeName & " / " & matchedStudent.ClassName).Trim(" "c, "/"c)

            Dim row As DataRow = dtResult.NewRow()

            ' The mobile is shown in local form, so "966501234567" appears as "0501234567".
            row("Mobile") =
            FormatParentZenletra7Mobile(mobile)

            row("StudentName") =
            matchedStudent.StudentName

            row("GradeClass") =
            gradeClass

            row("Platform") =
            platform

            ' An empty device name shows as "-". The activation time is either reformatted or
            ' passed through unchanged by FormatParentZenletra7Date.
            row("DeviceName") =
            If(deviceName = "", "-", deviceName)

            row("ActivatedAt") =
            FormatParentZenletra7Date(activatedAt)

            ' Every row carries the same fixed Arabic status label, since only matched activation
            ' records reach this point.
            row("Status") =
            "مفعّل"

            dtResult.Rows.Add(row)

        Next

        Return dtResult

    End Function

    ''' <summary>
    ''' Strips every non-digit, then rewrites Saudi-style numbers to the 966 international form.
    ''' "+966 50 123 4567" and "00966501234567" become "966501234567", as do "0501234567" (ten
    ''' digits starting 05) and "501234567" (nine digits starting 5). Anything else comes back as
    ''' its digits, and Nothing gives "".
    ''' </summary>
    Private Function NormalizeParentZenletra7Mobile(value As String) As String

        If value Is Nothing Then
            Return ""
        End If

        Dim phone As String =
        Regex.Replace(value, "[^0-9]", "")

        ' Dropping only the two leading zeros leaves the 966 country code in place for the checks
        ' below.
        If phone.StartsWith("00966") Then
            phone = phone.Substring(2)
        End If

        If phone.StartsWith("05") AndAlso
       phone.Length = 10 Then

            Return "966" & phone.Substring(1)

        End If

        If phone.StartsWith("5") AndAlso
       phone.Length = 9 Then

            Return "966" & phone

        End If

        Return phone

    End Function

    ''' <summary>
    ''' Normalises again first, so it accepts raw or normalised input. A twelve-digit number
    ''' starting 9665 becomes "0" plus its last nine digits: "966501234567" gives "0501234567". Any
    ''' other value is returned as passed in, not as its normalised digits.
    ''' </summary>
    Private Function FormatParentZenletra7Mobile(normalizedMobile As String) As String

        Dim phone As String =
        NormalizeParentZenletra7Mobile(normalizedMobile)

        If phone.StartsWith("9665") AndAlso
       phone.Length = 12 Then

            Return "0" & phone.Substring(3)

        End If

        Return normalizedMobile

    End Function

    ''' <summary>
    ''' Classifies a device name by substring, ignoring case. Names containing ios, iphone or ipad
    ''' give "iOS". Any other non-empty name gives "Android", whether or not it contains android. An
    ''' empty or Nothing name gives the Arabic undetermined label.
    ''' </summary>
    Private Function GetParentZenletra7Platform(deviceName As String) As String

        Dim s As String =
        If(deviceName, "").Trim().ToLowerInvariant()

        If s.Contains("ios") OrElse
       s.Contains("iphone") OrElse
       s.Contains("ipad") Then
            Return "iOS"
        End If

        If s.Contains("android") Then
            Return "Android"
        End If

        If s <> "" Then
            Return "Android"
        End If

        Return "غير محدد"

    End Function

    ''' <summary>
    ''' Tries the invariant culture first, then the current culture, and shows either success as
    ''' yyyy/MM/dd HH:mm. A timestamp carrying Z or an offset is converted to local time by
    ''' TryParse. Blank input gives "-", and text that neither parse accepts is returned unchanged.
    ''' </summary>
    Private Function FormatParentZenletra7Date(value As String) As String

        If String.IsNullOrWhiteSpace(value) Then
            Return "-"
        End If

        Dim dt As DateTime

        If DateTime.TryParse(
        value,
        Globalization.CultureInfo.InvariantCulture,
        Globalization.DateTimeStyles.AllowWhiteSpaces,
        dt
    ) Then

            Return dt.ToString("yyyy/MM/dd HH:mm")

        ElseIf DateTime.TryParse(value, dt) Then

            Return dt.ToString("yyyy/MM/dd HH:mm")

        End If

        Return value

    End Function


    ''' <summary>
    ''' Sets only the name and size, then hands all look-and-feel to ApplyStandardBackButtonStyle,
    ''' so buttons created here match buttons passed straight to that method.
    ''' </summary>
    Private Function CreateStandardScreenBackButton(buttonName As String) As Button

        Dim btnBack As New Button()

        btnBack.Name = buttonName
        btnBack.Width = 40
        btnBack.Height = 40

        ApplyStandardBackButtonStyle(btnBack)

        Return btnBack

    End Function

    ''' <summary>
    ''' Safe to call more than once on one button: each handler is removed before it is added, so
    ''' repeated styling never subscribes the hover or press handlers twice.
    ''' </summary>
    Private Sub ApplyStandardBackButtonStyle(btnBack As Button)

        If btnBack Is Nothing Then
            Return
        End If

        ' The caption is cleared because the BackButtonNavy background image, zoomed to fit the
        ' 40×40 box, supplies the whole visual.
        btnBack.Text = ""
        btnBack.Width = 40
        btnBack.Height = 40

        btnBack.BackgroundImage = My.Resources.BackButtonNavy
        btnBack.BackgroundImageLayout = ImageLayout.Zoom

        ' Flat style with transparent hover and press colours keeps the button from painting a
        ' coloured block behind the image.
        btnBack.FlatStyle = FlatStyle.Flat
        btnBack.FlatAppearance.BorderSize = 0
        btnBack.FlatAppearance.MouseOverBackColor = Color.Transparent
        btnBack.FlatAppearance.MouseDownBackColor = Color.Transparent
        btnBack.BackColor = Color.Transparent
        btnBack.UseVisualStyleBackColor = False

        btnBack.Cursor = Cursors.Hand
        btnBack.TabStop = False

        ' The tooltip is created lazily and shared by all back buttons, so it must exist before
        ' SetToolTip is called.
        EnsureBackButtonToolTip()
        backButtonToolTip.SetToolTip(btnBack, "الرجوع للشاشة السابقة")

        RemoveHandler btnBack.MouseEnter, AddressOf StandardBackButton_MouseEnter
        RemoveHandler btnBack.MouseLeave, AddressOf StandardBackButton_MouseLeave
        RemoveHandler btnBack.MouseDown, AddressOf StandardBackButton_MouseDown
        RemoveHandler btnBack.MouseUp, AddressOf StandardBackButton_MouseUp

        AddHandler btnBack.MouseEnter, AddressOf StandardBackButton_MouseEnter
        AddHandler btnBack.MouseLeave, AddressOf StandardBackButton_MouseLeave
        AddHandler btnBack.MouseDown, AddressOf StandardBackButton_MouseDown
        AddHandler btnBack.MouseUp, AddressOf StandardBackButton_MouseUp

    End Sub

    ''' <summary>
    ''' Creates backButtonToolTip once, with a 250 ms delay to show, 4 s on screen and a fixed title
    ''' and icon. Later calls leave the existing instance untouched.
    ''' </summary>
    Private Sub EnsureBackButtonToolTip()

        If backButtonToolTip Is Nothing Then

            backButtonToolTip = New ToolTip()
            backButtonToolTip.InitialDelay = 250
            backButtonToolTip.ReshowDelay = 100
            backButtonToolTip.AutoPopDelay = 4000
            backButtonToolTip.ShowAlways = True
            backButtonToolTip.IsBalloon = False
            backButtonToolTip.ToolTipTitle = "رجوع"
            backButtonToolTip.ToolTipIcon = ToolTipIcon.Info

        End If

    End Sub

    ''' <summary>
    ''' Records the button's current bounds as its normal size, then grows it by 2 pixels on every
    ''' side around the same centre. A 40×40 button at (35, 500) becomes 44×44 at (33, 498).
    ''' BringToFront keeps the enlarged edge above neighbouring controls.
    ''' </summary>
    Private Sub StandardBackButton_MouseEnter(sender As Object, e As EventArgs)

        Dim btnBack As Button = TryCast(sender, Button)

        If btnBack Is Nothing Then
            Return
        End If

        ' The stored bounds are overwritten on every entry, so they follow the button's position
        ' at the moment the pointer arrives.
        If backButtonNormalBounds.ContainsKey(btnBack) Then
            backButtonNormalBounds(btnBack) = btnBack.Bounds
        Else
            backButtonNormalBounds.Add(btnBack, btnBack.Bounds)
        End If

        Dim normalBounds As Rectangle = backButtonNormalBounds(btnBack)

        btnBack.Bounds = New Rectangle(
            normalBounds.Left - 2,
            normalBounds.Top - 2,
            normalBounds.Width + 4,
            normalBounds.Height + 4
        )

        btnBack.BringToFront()

    End Sub

    Private Sub StandardBackButton_MouseLeave(sender As Object, e As EventArgs)

        Dim btnBack As Button = TryCast(sender, Button)

        If btnBack Is Nothing Then
            Return
        End If

        RestoreStandardBackButtonBounds(btnBack)

    End Sub

    ''' <summary>
    ''' Pressing shrinks the button back to its normal bounds for a pressed effect. The dictionary
    ''' entry stays, so MouseUp can enlarge it again.
    ''' </summary>
    Private Sub StandardBackButton_MouseDown(sender As Object, e As MouseEventArgs)

        Dim btnBack As Button = TryCast(sender, Button)

        If btnBack Is Nothing Then
            Return
        End If

        If backButtonNormalBounds.ContainsKey(btnBack) Then
            btnBack.Bounds = backButtonNormalBounds(btnBack)
        End If

    End Sub

    ''' <summary>
    ''' Releasing re-applies the 2-pixel growth, but only while the dictionary still holds the
    ''' button, meaning the pointer has not left since MouseEnter.
    ''' </summary>
    Private Sub StandardBackButton_MouseUp(sender As Object, e As MouseEventArgs)

        Dim btnBack As Button = TryCast(sender, Button)

        If btnBack Is Nothing Then
            Return
        End If

        If backButtonNormalBounds.ContainsKey(btnBack) Then

            Dim normalBounds As Rectangle = backButtonNormalBounds(btnBack)

            btnBack.Bounds = New Rectangle(
                normalBounds.Left - 2,
                normalBounds.Top - 2,
                normalBounds.Width + 4,
                normalBounds.Height + 4
            )

        End If

    End Sub

    ''' <summary>
    ''' Restores the recorded normal bounds and forgets them, so the dictionary holds only buttons
    ''' currently hovered. A button that was never entered is left as it is.
    ''' </summary>
    Private Sub RestoreStandardBackButtonBounds(btnBack As Button)

        If btnBack Is Nothing Then
            Return
        End If

        If backButtonNormalBounds.ContainsKey(btnBack) Then
            btnBack.Bounds = backButtonNormalBounds(btnBack)
            backButtonNormalBounds.Remove(btnBack)
        End If

    End Sub

    ''' <summary>
    ''' Builds the messages landing page with five equal tiles placed from the right edge in a
    ''' right-to-left grid of three columns. Layout stays suspended until every control has been
    ''' added.
    ''' </summary>
    Private Sub ShowMessagesTiles()

        Dim pageContainer As Panel = CreatePageContainer(
        "الرسائل والتواصل",
        "إدارة قوالب واتساب والإرسال وسجل الرسائل والمجموعات"
    )

        pageContainer.SuspendLayout()

        Dim tileWidth As Integer = GetResponsiveSectionTileWidth(pageContainer)

        Dim tileHeight As Integer = 145
        Dim spacing As Integer = 22

        ' الصف الأول
        Dim firstRowTop As Integer = 155

        ' الصف الثاني
        Dim secondRowTop As Integer = firstRowTop + tileHeight + spacing

        ' Columns are measured from the container's right edge. With a width of 1000 and tiles 280
        ' wide, the columns start at 685, 383 and 81, and the second row sits at 155 + 145 + 22 =
        ' 322.
        Dim rightSpacing As Integer = 35

        Dim column1Left As Integer = pageContainer.Width - rightSpacing - tileWidth
        Dim column2Left As Integer = column1Left - tileWidth - spacing
        Dim column3Left As Integer = column2Left - tileWidth - spacing

        Dim tileTemplates As Panel =
        CreateSectionTile(
            "",
            "قوالب واتساب",
            "إدارة قوالب واتساب المعتمدة",
            Color.FromArgb(52, 152, 219),
            "MSG_TEMPLATES"
        )

        Dim tileLogs As Panel =
        CreateSectionTile(
            "",
            "سجل الرسائل",
            "متابعة حالة الإرسال والقبول",
            Color.FromArgb(123, 31, 162),
            "MSG_LOGS"
        )

        Dim tileGroups As Panel =
        CreateSectionTile(
            "",
            "المجموعات",
            "إدارة مجموعات الطلاب وأولياء الأمور",
            Color.FromArgb(245, 124, 0),
            "MSG_GROUPS"
        )

        Dim tileUnifiedSend As Panel =
        CreateSectionTile(
            "",
            "إرسال موحد",
            "إرسال عبر واتساب أو SMS أو إشعار التطبيق",
            Color.FromArgb(35, 45, 65),
            "MSG_UNIFIED_SEND"
        )

        Dim tileStudentsSync As Panel =
            CreateSectionTile(
                "",
                "المزامنة",
                "مزامنة بيانات الطلاب مع تطبيق ولي الأمر",
                Color.FromArgb(0, 150, 90),
                "MSG_SYNC"
            )

        tileTemplates.Size = New Size(tileWidth, tileHeight)
        tileLogs.Size = New Size(tileWidth, tileHeight)
        tileGroups.Size = New Size(tileWidth, tileHeight)
        tileUnifiedSend.Size = New Size(tileWidth, tileHeight)
        tileStudentsSync.Size = New Size(tileWidth, tileHeight)
        ' الصف الأول من اليمين لليسار
        tileTemplates.Location = New Point(column1Left, firstRowTop)
        tileGroups.Location = New Point(column2Left, firstRowTop)
        tileLogs.Location = New Point(column3Left, firstRowTop)

        ' الصف الثاني
        tileUnifiedSend.Location = New Point(column1Left, secondRowTop)
        ' The second row uses the first and third columns and leaves the middle slot empty.
        tileStudentsSync.Location = New Point(column3Left, secondRowTop)

        ' Anchoring to top and right keeps the right-to-left arrangement fixed against the right
        ' edge when the container widens.
        tileTemplates.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        tileLogs.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        tileGroups.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        tileUnifiedSend.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        tileStudentsSync.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        ' Only the sync tile gets a click handler in this method, through
        ' AddClickHandlerToAllControls, and that handler leads to ShowStudentsSync.
        AddClickHandlerToAllControls(tileStudentsSync, AddressOf tileSync_Click)

        pageContainer.Controls.Add(tileTemplates)
        pageContainer.Controls.Add(tileLogs)
        pageContainer.Controls.Add(tileGroups)
        pageContainer.Controls.Add(tileUnifiedSend)
        pageContainer.Controls.Add(tileStudentsSync)

        ' The back button sits 35 px from the left and 60 px above the bottom. It is anchored
        ' bottom-left so it stays in that corner on resize, and BringToFront keeps it above the
        ' tiles.
        Dim btnBack As Button = CreateStandardScreenBackButton("btnBackMessagesTiles")
        btnBack.Left = 35
        btnBack.Top = pageContainer.Height - 60
        btnBack.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnBack.Click, Sub() btnBackToDashboardFromMessages_Click()
        pageContainer.Controls.Add(btnBack)

        btnBack.BringToFront()

        pageContainer.ResumeLayout()

    End Sub

    ''' <summary>
    ''' The sender and event arguments are ignored; any click routed here simply opens the sync
    ''' screen.
    ''' </summary>
    Private Sub tileSync_Click(sender As Object, e As EventArgs)

        ShowStudentsSync()

    End Sub


    ' ============================================
    ' Students Sync
    ' ============================================

    Private Sub ShowStudentsSync()


        ' Builds the student sync screen: a white bordered body panel holding a search box, three
        ' action buttons and a selection grid. Once layout resumes, it fills the grid by calling
        ' LoadStudentsSyncGrid with an empty search string.
        Dim pageContainer As Panel =
        CreatePageContainer(
            "مزامنة الطلاب",
            "مزامنة بيانات الطلاب مع تطبيق ولي الأمر"
        )

        pageContainer.SuspendLayout()

        pageContainer.BackColor =
        Color.FromArgb(245, 247, 250)

        Dim pnlBody As New Panel()

        pnlBody.Name = "pnlStudentsSyncBody"

        pnlBody.Left = 35
        pnlBody.Top = 145

        ' The body keeps 35 px margins on the left and right, starts at 145 and ends 75 px above
        ' the page bottom, leaving room for the back button. All four anchors make it resize with
        ' the page.
        pnlBody.Width =
        pageContainer.Width - 70

        pnlBody.Height =
        pageContainer.Height - 220

        pnlBody.Anchor =
        AnchorStyles.Top Or
        AnchorStyles.Bottom Or
        AnchorStyles.Left Or
        AnchorStyles.Right

        pnlBody.BackColor =
        Color.White

        pnlBody.BorderStyle =
        BorderStyle.FixedSingle

        pnlBody.RightToLeft =
        RightToLeft.Yes

        pageContainer.Controls.Add(pnlBody)


        Dim topY As Integer = 20
        Dim gridTop As Integer = 75

        Dim gap As Integer = 10

        ' =========================
        ' مربع البحث
        ' =========================

        Dim pnlSearchBox As New Panel()

        pnlSearchBox.Name =
        "pnlStudentsSyncSearchBox"

        pnlSearchBox.Size =
        New Size(360, 40)

        ' The toolbar is placed right to left. With a body 1000 wide, the search box starts at
        ' 610, Select All at 480, Refresh at 370 and Sync at 260, with 10 px between each.
        pnlSearchBox.Location =
        New Point(
            pnlBody.Width - pnlSearchBox.Width - 30,
            topY
        )

        pnlSearchBox.Anchor =
        AnchorStyles.Top Or
        AnchorStyles.Right

        pnlSearchBox.BackColor =
        Color.White

        AddHandler pnlSearchBox.Paint,
        AddressOf DrawStudentsSearchBorder

        ' txtStudentsSyncSearch and dgvStudentsSync are form-level fields replaced each time this
        ' screen is built, so they always refer to the latest page's controls.
        txtStudentsSyncSearch =
        New TextBox()

        txtStudentsSyncSearch.Name =
        "txtStudentsSyncSearch"

        txtStudentsSyncSearch.Font =
        New Font("Cairo", 10, FontStyle.Regular)

        txtStudentsSyncSearch.TextAlign =
        HorizontalAlignment.Center

        txtStudentsSyncSearch.RightToLeft =
        RightToLeft.Yes

        txtStudentsSyncSearch.BorderStyle =
        BorderStyle.None

        txtStudentsSyncSearch.BackColor =
        Color.White

        txtStudentsSyncSearch.ForeColor =
        Color.Gray

        ' The grey hint text is set before the TextChanged handler is attached, so assigning it
        ' does not run the search handler.
        txtStudentsSyncSearch.Text =
        "بحث برقم الهوية أو جوال ولي الأمر"

        txtStudentsSyncSearch.Location =
        New Point(14, 9)

        txtStudentsSyncSearch.Size =
        New Size(pnlSearchBox.Width - 28, 22)

        txtStudentsSyncSearch.Anchor =
        AnchorStyles.Top Or
        AnchorStyles.Left Or
        AnchorStyles.Right

        AddHandler txtStudentsSyncSearch.GotFocus,
        AddressOf TxtStudentsSyncSearch_GotFocus

        AddHandler txtStudentsSyncSearch.LostFocus,
        AddressOf TxtStudentsSyncSearch_LostFocus

        AddHandler txtStudentsSyncSearch.TextChanged,
        AddressOf TxtStudentsSyncSearch_TextChanged

        pnlSearchBox.Controls.Add(txtStudentsSyncSearch)

        ' =========================
        ' Select All Button
        ' =========================

        Dim btnSelectAll As New Button()

        btnSelectAll.Name =
        "btnStudentsSyncSelectAll"

        btnSelectAll.Text =
        "تحديد الكل"

        btnSelectAll.Font =
        New Font("Cairo", 10, FontStyle.Regular)

        btnSelectAll.Size =
        New Size(120, 35)

        btnSelectAll.Location =
        New Point(
            pnlSearchBox.Left - btnSelectAll.Width - gap,
            topY
        )

        btnSelectAll.Anchor =
        AnchorStyles.Top Or
        AnchorStyles.Right

        btnSelectAll.BackColor =
        Color.FromArgb(35, 45, 65)

        btnSelectAll.ForeColor =
        Color.White

        btnSelectAll.FlatStyle =
        FlatStyle.Flat

        btnSelectAll.FlatAppearance.BorderSize = 0

        AddHandler btnSelectAll.Click,
        AddressOf BtnStudentsSyncSelectAll_Click

        ' =========================
        ' Refresh Button
        ' =========================

        Dim btnRefresh As New Button()

        btnRefresh.Name =
        "btnStudentsSyncRefresh"

        btnRefresh.Text =
        "تحديث"

        btnRefresh.Font =
        New Font("Cairo", 10, FontStyle.Regular)

        btnRefresh.Size =
        New Size(100, 35)

        btnRefresh.Location =
        New Point(
            btnSelectAll.Left - btnRefresh.Width - gap,
            topY
        )

        btnRefresh.Anchor =
        AnchorStyles.Top Or
        AnchorStyles.Right

        btnRefresh.BackColor =
        Color.FromArgb(
            52,
            152,
            219
        )

        btnRefresh.ForeColor =
        Color.White

        btnRefresh.FlatStyle =
        FlatStyle.Flat

        btnRefresh.FlatAppearance.BorderSize = 0

        AddHandler btnRefresh.Click,
        AddressOf BtnStudentsSyncRefresh_Click

        ' =========================
        ' Sync Button
        ' =========================

        Dim btnSync As New Button()

        btnSync.Name =
        "btnStudentsSync"

        btnSync.Text =
        "مزامنة"

        btnSync.Font =
        New Font("Cairo", 10, FontStyle.Regular)

        btnSync.Size =
        New Size(100, 35)

        btnSync.Location =
        New Point(
            btnRefresh.Left - btnSync.Width - gap,
            topY
        )

        btnSync.Anchor =
        AnchorStyles.Top Or
        AnchorStyles.Right

        btnSync.BackColor =
        Color.FromArgb(
            0,
            150,
            90
        )

        btnSync.ForeColor =
        Color.White

        btnSync.FlatStyle =
        FlatStyle.Flat

        btnSync.FlatAppearance.BorderSize = 0

        AddHandler btnSync.Click,
        AddressOf BtnStudentsSync_Click

        dgvStudentsSync =
        New DataGridView()

        dgvStudentsSync.Name =
        "dgvStudentsSync"

        ' The grid fills the body from 75 down to 20 px above its bottom. When that comes to less
        ' than 420 px the height becomes 440 instead: a body of 480 gives 385, which is replaced
        ' by 440.
        Dim gridHeight As Integer =
        pnlBody.Height - gridTop - 20

        If gridHeight < 420 Then
            gridHeight = 440
        End If

        dgvStudentsSync.Location =
        New Point(
            0,
            gridTop
        )

        dgvStudentsSync.Size =
        New Size(
            pnlBody.Width,
            gridHeight
        )

        dgvStudentsSync.Anchor =
        AnchorStyles.Top Or
        AnchorStyles.Bottom Or
        AnchorStyles.Left Or
        AnchorStyles.Right

        dgvStudentsSync.RightToLeft =
        RightToLeft.Yes

        dgvStudentsSync.AllowUserToAddRows = False
        dgvStudentsSync.AllowUserToDeleteRows = False
        dgvStudentsSync.AllowUserToResizeColumns = False
        dgvStudentsSync.AllowUserToResizeRows = False

        ' The grid as a whole is editable so the checkbox column can be ticked; every data column
        ' is made read-only below.
        dgvStudentsSync.ReadOnly = False

        dgvStudentsSync.SelectionMode =
        DataGridViewSelectionMode.FullRowSelect

        ' Only one row can be selected at a time, so choosing several students depends on the
        ' checkbox column rather than row selection.
        dgvStudentsSync.MultiSelect = False

        dgvStudentsSync.RowHeadersVisible =
        False

        dgvStudentsSync.BackgroundColor =
        Color.White

        dgvStudentsSync.BorderStyle =
        BorderStyle.FixedSingle

        dgvStudentsSync.GridColor =
        Color.FromArgb(
            220,
            225,
            235
        )

        dgvStudentsSync.AutoSizeColumnsMode =
        DataGridViewAutoSizeColumnsMode.Fill

        ' ==============================
        ' Custom Header Style
        ' ==============================

        dgvStudentsSync.EnableHeadersVisualStyles =
        False

        dgvStudentsSync.RowHeadersWidthSizeMode =
        DataGridViewRowHeadersWidthSizeMode.DisableResizing

        dgvStudentsSync.ColumnHeadersHeight = 40

        dgvStudentsSync.ColumnHeadersHeightSizeMode =
        DataGridViewColumnHeadersHeightSizeMode.DisableResizing

        dgvStudentsSync.ColumnHeadersDefaultCellStyle.BackColor =
        Color.FromArgb(245, 247, 250)

        dgvStudentsSync.ColumnHeadersDefaultCellStyle.ForeColor =
        Color.FromArgb(35, 45, 65)

        dgvStudentsSync.ColumnHeadersDefaultCellStyle.Font =
        New Font("Cairo", 9, FontStyle.Bold)

        dgvStudentsSync.ColumnHeadersDefaultCellStyle.Alignment =
        DataGridViewContentAlignment.MiddleCenter

        dgvStudentsSync.Font =
        New Font("Cairo", 9, FontStyle.Regular)

        dgvStudentsSync.RowTemplate.Height = 24

        dgvStudentsSync.DefaultCellStyle.BackColor =
        Color.White

        dgvStudentsSync.DefaultCellStyle.ForeColor =
        Color.FromArgb(35, 45, 65)

        dgvStudentsSync.DefaultCellStyle.Font =
        New Font("Cairo", 10, FontStyle.Regular)

        dgvStudentsSync.DefaultCellStyle.Alignment =
        DataGridViewContentAlignment.MiddleCenter

        dgvStudentsSync.DefaultCellStyle.SelectionBackColor =
        Color.FromArgb(225, 240, 255)

        dgvStudentsSync.DefaultCellStyle.SelectionForeColor =
        Color.FromArgb(35, 45, 65)

        dgvStudentsSync.AlternatingRowsDefaultCellStyle.BackColor =
        Color.FromArgb(250, 252, 255)

        dgvStudentsSync.AlternatingRowsDefaultCellStyle.SelectionBackColor =
        Color.FromArgb(225, 240, 255)

        dgvStudentsSync.AlternatingRowsDefaultCellStyle.SelectionForeColor =
        Color.FromArgb(35, 45, 65)

        ' =========================
        ' columns
        ' =========================

        dgvStudentsSync.Columns.Clear()

        ' The checkbox column is named colSelect, and its FillWeight and ReadOnly settings below
        ' are reached through that name.
        Dim chk As New DataGridViewCheckBoxColumn()

        chk.Name = "colSelect"
        chk.HeaderText = "تحديد"
        chk.Width = 60

        dgvStudentsSync.Columns.Add(chk)

        dgvStudentsSync.Columns.Add(
        "NationalID",
        "هوية"
    )

        dgvStudentsSync.Columns.Add(
        "StudentName",
        "اسم الطالب"
    )

        dgvStudentsSync.Columns.Add(
        "MobileNumber",
        "الجوال"
    )

        dgvStudentsSync.Columns.Add(
        "SyncStatus",
        "مزامنة"
    )

        ' With Fill sizing, the widths follow these weights out of a total of 495: the student
        ' name takes about 46% and the checkbox about 8%.
        dgvStudentsSync.Columns("colSelect").FillWeight = 40
        dgvStudentsSync.Columns("NationalID").FillWeight = 80
        dgvStudentsSync.Columns("StudentName").FillWeight = 230
        dgvStudentsSync.Columns("MobileNumber").FillWeight = 90
        dgvStudentsSync.Columns("SyncStatus").FillWeight = 55

        dgvStudentsSync.Columns("colSelect").ReadOnly = False

        dgvStudentsSync.Columns("NationalID").ReadOnly =
        True

        dgvStudentsSync.Columns("StudentName").ReadOnly =
        True

        dgvStudentsSync.Columns("MobileNumber").ReadOnly =
        True

        dgvStudentsSync.Columns("SyncStatus").ReadOnly =
    True

        ' The toolbar and grid are added to the body only after they are fully configured, while
        ' the page's layout is still suspended.
        pnlBody.Controls.Add(pnlSearchBox)
        pnlBody.Controls.Add(btnSelectAll)
        pnlBody.Controls.Add(btnRefresh)
        pnlBody.Controls.Add(btnSync)
        pnlBody.Controls.Add(dgvStudentsSync)

        Dim btnBack As Button = CreateStandardScreenBackButton("btnBackStudentsSync")
        btnBack.Left = 35
        btnBack.Top = pageContainer.Height - 60
        btnBack.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left

        AddHandler btnBack.Click,
        AddressOf BtnStudentsSyncBack_Click

        pageContainer.Controls.Add(btnBack)


        ' The body is raised over the page header area and the back button over the body, so
        ' neither is hidden behind the other.
        pnlBody.BringToFront()

        btnBack.BringToFront()

        pageContainer.ResumeLayout()

        ' The grid is filled only after ResumeLayout, once its final size has been applied.
        LoadStudentsSyncGrid("")

    End Sub


End Class
