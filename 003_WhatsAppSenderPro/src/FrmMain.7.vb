' Loads and saves the list of schools in a school complex, lays out the main form's header, body
' and sidebar panels, and builds the header and sidebar logos. It also sends authenticated JSON
' POST requests, cleans phone numbers and shows a modal response dialog. The weather part fetches
' current weather and dust readings for the school's location. Schools come either from a central
' directory table, on secondary devices, or from a local sectioned text file that
' SaveComplexSchools writes and LoadComplexSchools reads back. Weather results are cached in
' zenletraWeatherCache for ten minutes, and each network call goes through
' DownloadZenletraWeatherText.
Imports System.Data.SqlClient

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Returns the complex's schools from one of two sources. A secondary device reads the central
    ''' directory table, and any other device parses ComplexSchoolsFile. An empty list means no
    ''' schools were found; it does not signal an error.
    ''' </summary>
    Private Function LoadComplexSchools() As List(Of ComplexSchoolEntry)
        Dim schools As New List(Of ComplexSchoolEntry)()

        If IsSecondaryDevice Then
            Dim complexCode As String = ""
            Dim ministryNumber As String = ""
            Dim reason As String = ""
            ' A secondary device must hold a valid main-complex activation. If it doesn't, the
            ' reason text becomes the exception message and the caller gets no list.
            If Not TryGetSecondaryMainComplexActivation(complexCode, ministryNumber, reason) Then
                Throw New InvalidOperationException(reason)
            End If

            ' The shared ConnectionString is copied into a builder, and only the catalog and the
            ' 10-second connect timeout are overridden, so credentials and server stay as
            ' configured.
            Dim csb As New SqlConnectionStringBuilder(ConnectionString)
            csb.InitialCatalog = "WhatsAppSenderPro"
            csb.ConnectTimeout = 10

            Using con As New SqlConnection(csb.ConnectionString)
                con.Open()
                ' Only enabled rows of the activated complex are read, ordered by SortOrder and
                ' then MinistryNumber, and that order is kept in the returned list.
                Using cmd As New SqlCommand("SELECT MinistryNumber, SchoolName, DatabaseName, SortOrder FROM dbo.ZENLETRA7ComplexSchoolDirectory WHERE ComplexCode=@complex AND IsEnabled=1 ORDER BY SortOrder, MinistryNumber;", con)
                    cmd.CommandTimeout = 10
                    cmd.Parameters.Add("@complex", SqlDbType.NVarChar, 100).Value = complexCode
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            Dim entry As New ComplexSchoolEntry()
                            entry.MinistryNumber = Convert.ToString(dr("MinistryNumber")).Trim()
                            entry.SchoolName = Convert.ToString(dr("SchoolName")).Trim()
                            entry.DatabaseName = Convert.ToString(dr("DatabaseName")).Trim()
                            ' The stage is inferred from Arabic substrings of the school name,
                            ' checked in a fixed order, and the first match wins. A name
                            ' containing both the primary and middle substrings is classed
                            ' PRIMARY.
                            Dim schoolName As String = entry.SchoolName
                            If schoolName.Contains("ابتدائ") Then
                                entry.StageCode = "PRIMARY"
                                entry.StageName = "الابتدائي"
                            ElseIf schoolName.Contains("متوسط") Then
                                entry.StageCode = "MIDDLE"
                                entry.StageName = "المتوسط"
                            ElseIf schoolName.Contains("ثانو") Then
                                entry.StageCode = "SECONDARY"
                                entry.StageName = "الثانوي"
                            Else
                                ' A school of no recognised stage uses its own ministry number as
                                ' StageCode, so stage codes stay distinct per school.
                                entry.StageCode = entry.MinistryNumber
                                entry.StageName = "المدرسة"
                            End If
                            ' Rows with a blank ministry number, database or name after trimming
                            ' are dropped and never reach callers.
                            If entry.MinistryNumber <> "" AndAlso entry.DatabaseName <> "" AndAlso entry.SchoolName <> "" Then
                                schools.Add(entry)
                            End If
                        End While
                    End Using
                End Using
            End Using

            Return schools
        End If

        ' A missing file is not an error; it yields an empty list.
        If Not IO.File.Exists(ComplexSchoolsFile) Then Return schools

        Dim current As ComplexSchoolEntry = Nothing
        ' The file is read as UTF-8 and processed one trimmed line at a time. Blank lines and
        ' lines starting with ';' or '#' are comments.
        For Each rawLine In IO.File.ReadAllLines(ComplexSchoolsFile, System.Text.Encoding.UTF8)
            Dim line As String = rawLine.Trim()
            If line = "" OrElse line.StartsWith(";") OrElse line.StartsWith("#") Then Continue For

            ' A header such as "[School3]" closes the previous entry and starts a new one. The
            ' number in the header is not read, so sections are kept in file order.
            If line.StartsWith("[School", StringComparison.OrdinalIgnoreCase) AndAlso line.EndsWith("]") Then
                If current IsNot Nothing AndAlso current.DatabaseName.Trim() <> "" Then schools.Add(current)
                current = New ComplexSchoolEntry()
            ElseIf current IsNot Nothing Then
                Dim eq As Integer = line.IndexOf("="c)
                ' A line with no '=' or with an empty key is skipped. The split is at the first
                ' '=', so "Database=A=B" gives key "Database" and value "A=B".
                If eq <= 0 Then Continue For

                Dim key As String = line.Substring(0, eq).Trim()
                Dim value As String = line.Substring(eq + 1).Trim()
                ' Keys are matched case-insensitively and unknown keys are ignored. If a key
                ' repeats within a section, its last value wins.
                Select Case key.ToUpperInvariant()
                    Case "STAGECODE" : current.StageCode = value
                    Case "STAGENAME" : current.StageName = value
                    Case "SCHOOLNAME" : current.SchoolName = value
                    Case "MINISTRYNUMBER" : current.MinistryNumber = value
                    Case "DATABASE" : current.DatabaseName = value
                End Select
            End If
        Next

        ' The final section has no following header to close it, so it is added here under the
        ' same rule: a blank DatabaseName discards it.
        If current IsNot Nothing AndAlso current.DatabaseName.Trim() <> "" Then schools.Add(current)

        ' Each school's name is refreshed from its own database's SchoolInfo table with 3-second
        ' timeouts. Any failure, such as an unreachable database, is swallowed and the name from
        ' the file is kept.
        For Each item In schools
            Try
                Dim csb As New SqlConnectionStringBuilder(ConnectionString)
                csb.InitialCatalog = item.DatabaseName
                csb.ConnectTimeout = 3
                Using con As New SqlConnection(csb.ConnectionString)
                    con.Open()
                    Using cmd As New SqlCommand("SELECT TOP 1 SchoolName FROM dbo.SchoolInfo WHERE SchoolCode=@code", con)
                        cmd.CommandTimeout = 3
                        cmd.Parameters.AddWithValue("@code", item.MinistryNumber)
                        ' Convert.ToString turns a missing row or a DBNull into an empty string,
                        ' so an empty result leaves the file's name in place.
                        Dim name As String = Convert.ToString(cmd.ExecuteScalar()).Trim()
                        If name <> "" Then item.SchoolName = name
                    End Using
                End Using
            Catch
            End Try
        Next

        Return schools
    End Function

    ''' <summary>
    ''' Writes the same sectioned format that LoadComplexSchools parses, overwriting the whole file.
    ''' Sections are renumbered from 1 in list order, so the order survives a save and reload.
    ''' </summary>
    Private Sub SaveComplexSchools(schools As List(Of ComplexSchoolEntry))
        Dim folder As String = IO.Path.GetDirectoryName(ComplexSchoolsFile)
        If Not IO.Directory.Exists(folder) Then IO.Directory.CreateDirectory(folder)

        Dim lines As New List(Of String)()
        lines.Add("; DRAVOVO Complex Schools")
        ' ComplexCode comes before any section header, so the loader skips it when reading.
        lines.Add("ComplexCode=" & GetSystemSetting("PlatformActivationSchoolCode", "").Trim())

        For i As Integer = 0 To schools.Count - 1
            Dim item As ComplexSchoolEntry = schools(i)
            lines.Add("")
            lines.Add("[School" & (i + 1).ToString() & "]")
            lines.Add("StageCode=" & item.StageCode)
            lines.Add("StageName=" & item.StageName)
            lines.Add("SchoolName=" & item.SchoolName)
            lines.Add("MinistryNumber=" & item.MinistryNumber)
            lines.Add("Database=" & item.DatabaseName)
        Next

        ' UTF-8 without a byte-order mark. The loader reads UTF-8, so Arabic names round-trip.
        IO.File.WriteAllLines(ComplexSchoolsFile, lines.ToArray(), New System.Text.UTF8Encoding(False))
    End Sub
    ''' <summary>
    ''' Positions the sidebar and the content panel by hand inside pnlBody. The sidebar is a
    ''' 240-pixel strip on the right, and the content fills the rest. For a body 1000 wide, the
    ''' sidebar sits at Left 760 and the content is 760 wide.
    ''' </summary>
    Private Sub ArrangeBodyPanels()
        If pnlBody Is Nothing OrElse pnlSidebar Is Nothing OrElse pnlMainContent Is Nothing Then Return
        ' A zero-sized body, as happens while the window is being created or minimised, would
        ' produce meaningless bounds, so layout waits for a real size.
        If pnlBody.ClientSize.Width <= 0 OrElse pnlBody.ClientSize.Height <= 0 Then Return

        pnlBody.SuspendLayout()

        Dim sidebarWidth As Integer = 240
        Dim bw As Integer = pnlBody.ClientSize.Width
        Dim bh As Integer = pnlBody.ClientSize.Height

        ' Docking is turned off because a docked control's bounds are driven by its dock style,
        ' not by the Left, Top, Width and Height values set below.
        pnlSidebar.Dock = DockStyle.None
        pnlSidebar.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        ' On a body narrower than 240, the clamp puts the sidebar at 0 and gives the content a
        ' width of 0 rather than a negative width.
        pnlSidebar.Left = Math.Max(0, bw - sidebarWidth)
        pnlSidebar.Top = 0
        pnlSidebar.Width = sidebarWidth
        pnlSidebar.Height = bh

        pnlMainContent.Dock = DockStyle.None
        pnlMainContent.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pnlMainContent.Left = 0
        pnlMainContent.Top = 0
        pnlMainContent.Width = Math.Max(0, bw - sidebarWidth)
        pnlMainContent.Height = bh

        ' Layout resumes without an immediate layout pass, since every bound has just been set
        ' explicitly.
        pnlBody.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Every body resize re-runs the panel layout, which keeps the sidebar on the right edge.
    ''' Minimised sizes are skipped.
    ''' </summary>
    Private Sub pnlBody_SizeChanged(sender As Object, e As EventArgs) Handles pnlBody.SizeChanged
        If Me.WindowState = FormWindowState.Minimized Then Return
        ArrangeBodyPanels()
    End Sub
    ''' <summary>
    ''' Places a 62-pixel header across the top and the body below it, filling the rest of the
    ''' client area. With a client height of 700, the body gets Top 62 and Height 638. Only the
    ''' sidebar's width is set here; its position comes from ArrangeBodyPanels when pnlBody's size
    ''' changes.
    ''' </summary>
    Private Sub ArrangeMainLayout()
        If pnlHeader Is Nothing OrElse pnlBody Is Nothing OrElse pnlSidebar Is Nothing OrElse pnlMainContent Is Nothing Then Return

        Me.SuspendLayout()
        pnlBody.SuspendLayout()

        Dim headerHeight As Integer = 62

        pnlHeader.Dock = DockStyle.None
        pnlHeader.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlHeader.Left = 0
        pnlHeader.Top = 0
        pnlHeader.Width = Me.ClientSize.Width
        pnlHeader.Height = headerHeight

        pnlBody.Dock = DockStyle.None
        pnlBody.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pnlBody.Left = 0
        pnlBody.Top = headerHeight
        pnlBody.Width = Me.ClientSize.Width
        pnlBody.Height = Me.ClientSize.Height - headerHeight
        ' A client area shorter than the header would otherwise give a negative body height.
        If pnlBody.Height < 0 Then pnlBody.Height = 0

        pnlSidebar.Width = 240

        ' Layout resumes with performLayout True, so the pending layout runs now, inner panel
        ' first and then the form.
        pnlBody.ResumeLayout(True)
        Me.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Can be called repeatedly. Any earlier header logo is detached, its image and control are
    ''' disposed, and then it is rebuilt.
    ''' </summary>
    Private Sub BuildHeaderZenletra7Logo()
        If pnlHeader Is Nothing Then Return

        If picHeaderZenletra7Logo IsNot Nothing Then
            If Object.ReferenceEquals(picHeaderZenletra7Logo.Parent, pnlHeader) Then
                pnlHeader.Controls.Remove(picHeaderZenletra7Logo)
            End If
            If picHeaderZenletra7Logo.Image IsNot Nothing Then picHeaderZenletra7Logo.Image.Dispose()
            picHeaderZenletra7Logo.Dispose()
            picHeaderZenletra7Logo = Nothing
        End If

        Dim logoObj As Object = Nothing
        Try
            logoObj = My.Resources.Resources.ResourceManager.GetObject("ZENLETRA7Logo")
        Catch
            logoObj = Nothing
        End Try
        Dim logo As Image = TryCast(logoObj, Image)
        ' When the resource is missing or is not an image, the header is left without a logo; the
        ' old one has already been removed.
        If logo Is Nothing Then Return

        picHeaderZenletra7Logo = New PictureBox()
        picHeaderZenletra7Logo.Name = "picHeaderZenletra7Logo"
        picHeaderZenletra7Logo.Size = New Size(48, 48)
        picHeaderZenletra7Logo.SizeMode = PictureBoxSizeMode.Zoom
        picHeaderZenletra7Logo.BackColor = Color.Transparent
        picHeaderZenletra7Logo.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' The 48x48 box sits 62 pixels from the right edge, but never less than 8 from the left.
        ' On an 800-wide header that gives Left 738, and Top 7 centres it vertically in the
        ' 62-pixel header.
        picHeaderZenletra7Logo.Left = Math.Max(8, pnlHeader.ClientSize.Width - 62)
        picHeaderZenletra7Logo.Top = 7

        ' The PictureBox gets its own Bitmap copy, and that copy is what the disposal step above
        ' frees on the next rebuild.
        picHeaderZenletra7Logo.Image = New Bitmap(logo)
        pnlHeader.Controls.Add(picHeaderZenletra7Logo)
        picHeaderZenletra7Logo.BringToFront()
    End Sub

    ''' <summary>
    ''' Rebuilds the sidebar logo in the same replace-and-dispose way as the header logo. Unlike the
    ''' header, the PictureBox is always added, even when no image is found.
    ''' </summary>
    Private Sub BuildSidebarLogo()
        If pnlSidebar Is Nothing Then Return

        If picSidebarLogo IsNot Nothing Then
            If Object.ReferenceEquals(picSidebarLogo.Parent, pnlSidebar) Then
                pnlSidebar.Controls.Remove(picSidebarLogo)
            End If
            If picSidebarLogo.Image IsNot Nothing Then picSidebarLogo.Image.Dispose()
            picSidebarLogo.Dispose()
            picSidebarLogo = Nothing
        End If

        picSidebarLogo = New PictureBox()
        picSidebarLogo.Name = "picSidebarLogo"
        picSidebarLogo.Width = 160
        picSidebarLogo.Height = 82
        ' The box is centred horizontally, so a 240-wide sidebar gives (240 - 160) / 2 = 40.
        ' Anchoring to Top only keeps it centred when the sidebar's width changes.
        picSidebarLogo.Left = CInt((pnlSidebar.ClientSize.Width - picSidebarLogo.Width) / 2)
        picSidebarLogo.Top = 10
        picSidebarLogo.SizeMode = PictureBoxSizeMode.Zoom
        picSidebarLogo.BackColor = Color.Transparent
        picSidebarLogo.Anchor = AnchorStyles.Top

        picSidebarLogo.Image = LoadZenletra7SidebarLogoFromResources()
        pnlSidebar.Controls.Add(picSidebarLogo)
        picSidebarLogo.BringToFront()
    End Sub

    Private Function LoadZenletra7SidebarLogoFromResources() As Image
        Try
            ' Known names are tried in order first. After that, any image whose resource name
            ' contains DRAVOVO is used. Every failure ends in Nothing.
            Dim possibleNames As String() = {"ZENLETRA7Logo", "DRAVOVO_Logo", "LogoDRAVOVO", "DRAVOVO", "Zenletra7Logo", "Dravovo_Logo"}
            For Each resourceName In possibleNames
                Dim logo As Image = TryCast(My.Resources.Resources.ResourceManager.GetObject(resourceName), Image)
                If logo IsNot Nothing Then
                    ' A copy is returned, so the caller owns an image it can dispose.
                    Return New Bitmap(logo)
                End If
            Next

            ' The resource set for the current UI culture is loaded, falling back to parent
            ' cultures, and the first matching entry in enumeration order is used.
            Dim rs = My.Resources.Resources.ResourceManager.GetResourceSet(System.Globalization.CultureInfo.CurrentUICulture, True, True)
            If rs IsNot Nothing Then
                For Each entry As System.Collections.DictionaryEntry In rs
                    Dim name As String = Convert.ToString(entry.Key)
                    If Not String.IsNullOrWhiteSpace(name) AndAlso name.IndexOf("DRAVOVO", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Dim logo As Image = TryCast(entry.Value, Image)
                        If logo IsNot Nothing Then
                            Return New Bitmap(logo)
                        End If
                    End If
                Next
            End If
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Never throws to the caller. It always returns a readable report: a success report with
    ''' status, response, endpoint and body, a failure report with the HTTP status and the error
    ''' body, or a general error with the full exception text.
    ''' </summary>
    Private Function SendMetaPostRequest(endpoint As String, accessToken As String, jsonBody As String) As String
        Dim responseText As String = ""
        Dim statusText As String = ""

        Try
            ' Sets the protocol for the whole process, so every later request in the application
            ' also uses TLS 1.2.
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

            Dim req As Net.HttpWebRequest = DirectCast(Net.WebRequest.Create(endpoint), Net.HttpWebRequest)
            req.Method = "POST"
            req.ContentType = "application/json"
            req.Headers.Add("Authorization", "Bearer " & accessToken)

            Dim byteData() As Byte = System.Text.Encoding.UTF8.GetBytes(jsonBody)
            ' ContentLength is the UTF-8 byte count, not the character count; a body holding one
            ' Arabic letter counts 2 bytes.
            req.ContentLength = byteData.Length

            Using newStream As System.IO.Stream = req.GetRequestStream()
                newStream.Write(byteData, 0, byteData.Length)
            End Using

            Using response As Net.HttpWebResponse = DirectCast(req.GetResponse(), Net.HttpWebResponse)
                statusText = CType(response.StatusCode, Integer).ToString & " - " & response.StatusDescription
                Using sr As New IO.StreamReader(response.GetResponseStream())
                    responseText = sr.ReadToEnd()
                End Using
            End Using

            Return "تم الاتصال بنجاح" & vbCrLf &
                   "HTTP Status: " & statusText & vbCrLf & vbCrLf &
                   "Response:" & vbCrLf & responseText & vbCrLf & vbCrLf &
                   "Endpoint:" & vbCrLf & endpoint & vbCrLf & vbCrLf &
                   "Body:" & vbCrLf & jsonBody

        Catch ex As Net.WebException
            ' A WebException that carries a response is an HTTP error, and its body holds the
            ' server's explanation. Without a response, as with DNS failures or timeouts, only the
            ' message is available and the status stays empty.
            If ex.Response IsNot Nothing Then
                Using errResp As Net.HttpWebResponse = DirectCast(ex.Response, Net.HttpWebResponse)
                    statusText = CType(errResp.StatusCode, Integer).ToString & " - " & errResp.StatusDescription
                    Using sr As New IO.StreamReader(errResp.GetResponseStream())
                        responseText = sr.ReadToEnd()
                    End Using
                End Using
            Else
                responseText = ex.Message
            End If

            Return "فشل الاتصال بميتا" & vbCrLf &
                   "HTTP Status: " & statusText & vbCrLf & vbCrLf &
                   "Meta Response:" & vbCrLf & responseText & vbCrLf & vbCrLf &
                   "Endpoint:" & vbCrLf & endpoint & vbCrLf & vbCrLf &
                   "Body:" & vbCrLf & jsonBody

        Catch ex As Exception
            ' Any other exception is reported with its full ToString, stack trace included.
            Return "خطأ عام:" & vbCrLf & ex.ToString()
        End Try
    End Function

    ''' <summary>
    ''' Removes only '+', spaces, '-', '(' and ')', so "+966 (55) 123-4567" becomes "966551234567".
    ''' Other characters, such as letters or dots, pass through. Nothing returns an empty string.
    ''' </summary>
    Private Function CleanWhatsAppNumber(numberText As String) As String
        If numberText Is Nothing Then Return ""

        Return numberText.Trim() _
            .Replace("+", "") _
            .Replace(" ", "") _
            .Replace("-", "") _
            .Replace("(", "") _
            .Replace(")", "")
    End Function

    ''' <summary>
    ''' Shows text in a modal, fixed-size dialog with a right-to-left layout. The message box itself
    ''' stays left-to-right, so raw responses and JSON read correctly.
    ''' </summary>
    Private Sub ShowMetaResponseDialog(title As String, messageText As String)
        Dim frm As New Form()
        frm.Text = title
        frm.StartPosition = FormStartPosition.CenterParent
        frm.Size = New Size(780, 520)
        frm.FormBorderStyle = FormBorderStyle.FixedDialog
        frm.MaximizeBox = False
        frm.MinimizeBox = False
        frm.BackColor = Color.White
        frm.RightToLeft = RightToLeft.Yes
        frm.RightToLeftLayout = True

        Dim lblTitle As New Label()
        lblTitle.Text = title
        lblTitle.Dock = DockStyle.Top
        lblTitle.Height = 55
        lblTitle.Font = New Font("Cairo", 13, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(35, 45, 65)
        lblTitle.TextAlign = ContentAlignment.MiddleCenter

        Dim txtMessage As New TextBox()
        txtMessage.Multiline = True
        txtMessage.ScrollBars = ScrollBars.Both
        txtMessage.ReadOnly = True
        txtMessage.WordWrap = False
        txtMessage.Dock = DockStyle.Fill
        txtMessage.Font = New Font("Consolas", 10, FontStyle.Regular)
        txtMessage.Text = messageText
        txtMessage.RightToLeft = RightToLeft.No

        Dim btnClose As New Button()
        btnClose.Text = "إغلاق"
        btnClose.Dock = DockStyle.Bottom
        btnClose.Height = 45
        btnClose.Font = New Font("Cairo", 10, FontStyle.Bold)
        btnClose.BackColor = Color.FromArgb(35, 45, 65)
        btnClose.ForeColor = Color.White
        btnClose.FlatStyle = FlatStyle.Flat
        btnClose.FlatAppearance.BorderSize = 0
        AddHandler btnClose.Click, Sub() frm.Close()

        ' The Fill text box is added first on purpose. Docking processes controls in reverse order
        ' of addition, so the bottom button and top label claim their strips before the text box
        ' fills what remains.
        frm.Controls.Add(txtMessage)
        frm.Controls.Add(btnClose)
        frm.Controls.Add(lblTitle)
        ' The fonts are disposed only after the modal dialog returns and the form is disposed,
        ' while no control still draws with them.
        frm.ShowDialog()
        frm.Dispose()
        lblTitle.Font.Dispose()
        txtMessage.Font.Dispose()
        btnClose.Font.Dispose()
    End Sub

    ''' <summary>
    ''' Performs a GET with 1.7-second connect and read timeouts and returns the body as UTF-8 text.
    ''' Errors are not caught here, so each caller's own Try block decides the fallback.
    ''' </summary>
    Private Function DownloadZenletraWeatherText(requestUrl As String) As String
        Dim req As System.Net.HttpWebRequest = DirectCast(System.Net.WebRequest.Create(requestUrl), System.Net.HttpWebRequest)
        req.Method = "GET"
        req.Timeout = 1700
        req.ReadWriteTimeout = 1700
        req.UserAgent = "DRAVOVO/1.0"

        Using response As System.Net.HttpWebResponse = DirectCast(req.GetResponse(), System.Net.HttpWebResponse)
            Using reader As New System.IO.StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Always returns a WeatherInfo and never throws. Problems show up only in StatusText, and
    ''' fields that were never filled keep their defaults. Results are cached for ten minutes per
    ''' school database, city and configured coordinates.
    ''' </summary>
    Private Function GetSchoolWeatherInfo() As WeatherInfo
        Dim info As New WeatherInfo()

        Try
            Dim latitude As String = GetSystemSetting("SchoolLatitude", "").Trim()
            Dim longitude As String = GetSystemSetting("SchoolLongitude", "").Trim()
            Dim stationCity As String = GetSystemSetting("DefaultCity", "").Trim()
            ' The placeholder city also serves as the marker that blocks geocoding below.
            If stationCity = "" Then stationCity = "غير محدد"
            info.City = stationCity
            Dim cacheKey As String = ActiveSchoolDatabase & "|" & stationCity & "|" & latitude & "|" & longitude
            Dim cached As Tuple(Of DateTime, WeatherInfo) = Nothing

            If zenletraWeatherCache.TryGetValue(cacheKey, cached) Then
                ' An entry 9 minutes old is returned as is. One 10 minutes old or older is
                ' refetched and then overwritten by the write at the end.
                If DateTime.UtcNow.Subtract(cached.Item1).TotalMinutes < 10 Then
                    Return cached.Item2
                End If
            End If

            Try
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            Catch
            End Try

            ' A city lookup runs only when either configured coordinate is blank, and a successful
            ' lookup replaces both of them.
            If latitude = "" OrElse longitude = "" Then
                If stationCity <> "غير محدد" Then
                    Dim resolved = ResolveWeatherCoordinatesFromCity(stationCity)
                    If resolved IsNot Nothing Then
                        latitude = resolved.Item1
                        longitude = resolved.Item2
                    End If
                End If
            End If

            If latitude = "" OrElse longitude = "" Then
                info.StatusText = "حدد المدينة أو موقع المدرسة من الإعدادات لعرض الطقس"
                Return info
            End If

            ' The coordinates are inserted as text exactly as stored in settings or as returned by
            ' the geocoder.
            Dim url As String = "https://api.open-meteo.com/v1/forecast?latitude=" & latitude & "&longitude=" & longitude & "&current=temperature_2m,relative_humidity_2m,precipitation,wind_speed_10m&timezone=auto"

            Using wc As New Net.WebClient()
                wc.Encoding = System.Text.Encoding.UTF8
                wc.Headers.Add("User-Agent", "DRAVOVO/1.0")

                Dim json As String = DownloadZenletraWeatherText(url)

                info.Temperature = ExtractJsonNumber(json, "temperature_2m")
                info.Humidity = ExtractJsonNumber(json, "relative_humidity_2m")
                info.Rain = ExtractJsonNumber(json, "precipitation")
                info.Wind = ExtractJsonNumber(json, "wind_speed_10m")
            End Using

            Dim airUrl As String = "https://air-quality-api.open-meteo.com/v1/air-quality?latitude=" & latitude &
                                   "&longitude=" & longitude &
                                   "&current=dust,pm10,pm2_5&timezone=auto"

            Using wcAir As New Net.WebClient()
                wcAir.Encoding = System.Text.Encoding.UTF8
                wcAir.Headers.Add("User-Agent", "DRAVOVO/1.0")

                Dim jsonAir As String = DownloadZenletraWeatherText(airUrl)

                ' When the dust reading is absent or null, ExtractJsonNumber returns "-", and the
                ' PM10 reading is shown in its place.
                Dim dustValue As String = ExtractJsonNumber(jsonAir, "dust")
                If dustValue.Trim() = "" OrElse dustValue = "-" Then
                    dustValue = ExtractJsonNumber(jsonAir, "pm10")
                End If
                info.Dust = dustValue
            End Using

            info.StatusText = GetWeatherWarningText(info)

        Catch ex As Exception
            ' On any failure, fields already filled, such as temperature, are kept, and only the
            ' status becomes the fixed failure message.
            info.StatusText = "تعذر جلب حالة الطقس حاليًا"
        End Try

        Try
            ' The key is rebuilt from the settings, not from any resolved coordinates, so it
            ' matches the lookup key above. Failed and incomplete results are cached too, and no
            ' new fetch is tried for ten minutes.
            Dim cacheKey As String = ActiveSchoolDatabase & "|" & info.City & "|" & GetSystemSetting("SchoolLatitude", "").Trim() & "|" & GetSystemSetting("SchoolLongitude", "").Trim()
            zenletraWeatherCache(cacheKey) = Tuple.Create(DateTime.UtcNow, info)
        Catch
        End Try

        Return info
    End Function
    ''' <summary>
    ''' Geocodes a city name, asking for one result, and returns its latitude and longitude as text.
    ''' Any failure or missing field returns Nothing, and the caller then shows the "set the city"
    ''' status.
    ''' </summary>
    Private Function ResolveWeatherCoordinatesFromCity(cityName As String) As Tuple(Of String, String)
        Try
            If String.IsNullOrWhiteSpace(cityName) Then Return Nothing
            Dim geoUrl As String = "https://geocoding-api.open-meteo.com/v1/search?name=" & Uri.EscapeDataString(cityName.Trim()) & "&count=1&language=ar&format=json"
            Using wc As New Net.WebClient()
                wc.Encoding = System.Text.Encoding.UTF8
                wc.Headers.Add("User-Agent", "DRAVOVO/1.0")
                Dim json As String = DownloadZenletraWeatherText(geoUrl)
                ' Only plain decimal numbers, optionally negative, are captured, and the first
                ' occurrence of each key in the response is used.
                Dim latM As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(json, """latitude""\s*:\s*(-?\d+(?:\.\d+)?)")
                Dim lonM As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(json, """longitude""\s*:\s*(-?\d+(?:\.\d+)?)")
                If latM.Success AndAlso lonM.Success Then
                    Return Tuple.Create(latM.Groups(1).Value, lonM.Groups(1).Value)
                End If
            End Using
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the first numeric value for a key anywhere in the JSON text and returns it as a
    ''' string, or "-" when there is none. A value that is a quoted string or null does not match,
    ''' so {"a":"x","a":12.5} yields "12.5".
    ''' </summary>
    Private Function ExtractJsonNumber(json As String, key As String) As String
        Try
            If json Is Nothing Then Return "-"
            Dim pattern As String = """" & key & """\s*:\s*(-?\d+(?:\.\d+)?)"
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(json, pattern)
            If m.Success Then Return m.Groups(1).Value
        Catch
        End Try
        Return "-"
    End Function

End Class
