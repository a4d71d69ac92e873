' Loads, shows and clears the school's identity details and logo on the main form, reading the
' newest SchoolInfo row (highest SchoolID) from SQL Server. The form-level picSchoolLogo box and
' the schoolLogoDeleteRequested flag are shared by the choose, clear and load handlers: Tag holds
' a file path only when the image came from a file, and the flag is set only by an explicit clear.
' Database readers call EnsureSchoolInfoColumns before selecting, so older tables gain the phone,
' map, logo path and logo data columns first. The dashboard card builds its own picture box and
' fills it through a fallback chain: database, then the form's current logo, then image files on
' disk, then embedded resources.
Imports System.Data.SqlClient
Imports System.IO

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ' =========================
    ' الشعار الخاص بالمدرسة (School Logo)
    ' =========================

    Private Sub btnChooseSchoolLogo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The Using block disposes the dialog whether or not a file is picked; a cancel leaves the
        ' current logo, Tag and flag untouched.
        Using ofd As New OpenFileDialog()
            ofd.Title = "اختر شعار المدرسة"
            ofd.Filter = "ملفات الصور|*.png;*.jpg;*.jpeg;*.bmp"

            If ofd.ShowDialog() = DialogResult.OK Then
                Try
                    ' The old image is disposed before replacement to release its GDI handle. If
                    ' the new file then fails to load, the box stays empty rather than showing the
                    ' old logo.
                    If picSchoolLogo IsNot Nothing AndAlso picSchoolLogo.Image IsNot Nothing Then
                        picSchoolLogo.Image.Dispose()
                        picSchoolLogo.Image = Nothing
                    End If

                    ' Image.FromStream needs its stream open for the image's lifetime, so the
                    ' image is copied into a new Bitmap. This lets both Using blocks close the
                    ' file and leaves no lock on it; FileShare.ReadWrite also allows opening a
                    ' file that another process holds open.
                    Using fs As New FileStream(ofd.FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        Using img As Image = Image.FromStream(fs)
                            picSchoolLogo.Image = New Bitmap(img)
                        End Using
                    End Using

                    ' Tag keeps the absolute path of the picked file. Resetting the flag cancels
                    ' any earlier clear, so choosing after clearing means "replace", not "delete".
                    picSchoolLogo.Tag = Path.GetFullPath(ofd.FileName)
                    schoolLogoDeleteRequested = False
                Catch ex As Exception
                    ' The message shows the exception text. By this point the picture box may
                    ' already be empty.
                    AppMsg.Warning("تعذر تحميل الشعار:" & vbCrLf + ex.Message)
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Clearing only changes in-memory state: no image, no path, and the delete flag raised for
    ''' whatever later step reads it.
    ''' </summary>
    Private Sub btnClearSchoolLogo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If picSchoolLogo Is Nothing Then Exit Sub

        If picSchoolLogo.Image IsNot Nothing Then
            picSchoolLogo.Image.Dispose()
            picSchoolLogo.Image = Nothing
        End If

        picSchoolLogo.Tag = Nothing
        schoolLogoDeleteRequested = True
    End Sub


    ''' <summary>
    ''' Builds a right-to-left, centred text box at the given bounds. It is not added to any
    ''' container, so the caller must place it.
    ''' </summary>
    Private Function CreateSchoolTextBox(ByVal controlName As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As TextBox
        Dim txt As New TextBox()
        txt.Name = controlName
        txt.Left = x
        txt.Top = y
        txt.Width = w
        txt.Height = h
        txt.Font = New Font("Cairo", 9.0!, FontStyle.Regular)
        txt.RightToLeft = RightToLeft.Yes
        txt.TextAlign = HorizontalAlignment.Center
        txt.BorderStyle = BorderStyle.FixedSingle
        txt.BackColor = Color.White
        txt.ForeColor = Color.FromArgb(35, 45, 65)
        Return txt
    End Function

    ''' <summary>
    ''' Unlike the text box factory, this adds the label straight to parentPanel, so parentPanel
    ''' must not be Nothing.
    ''' </summary>
    Private Sub AddSchoolLabel(ByVal parentPanel As Panel, ByVal textValue As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        Dim lbl As New Label()
        lbl.Text = textValue
        lbl.Left = x
        lbl.Top = y
        lbl.Width = w
        lbl.Height = h
        lbl.Font = New Font("Cairo", 9.0!, FontStyle.Bold)
        lbl.ForeColor = Color.FromArgb(35, 45, 65)
        lbl.RightToLeft = RightToLeft.Yes
        lbl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        lbl.BackColor = Color.White

        parentPanel.Controls.Add(lbl)
    End Sub

    ''' <summary>
    ''' Fills the seven text boxes from the newest SchoolInfo row. If the table has no rows, the
    ''' boxes and logo keep whatever they held before.
    ''' </summary>
    Private Sub LoadSchoolInfoToFields(ByVal txtSchoolName As TextBox, ByVal txtSchoolCode As TextBox, ByVal txtEducationDept As TextBox, ByVal txtPrincipalName As TextBox, ByVal txtSchoolMobile As TextBox, ByVal txtSchoolPhone As TextBox, ByVal txtSchoolMapUrl As TextBox)
        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()
                ' Adding the columns first keeps the SELECT below from failing on a table created
                ' before these columns existed.
                EnsureSchoolInfoColumns(con)
                ' Phone, map URL and logo path are wrapped in ISNULL. The other text columns can
                ' still come back as DBNull, which is why each field below checks IsDBNull.
                Dim q As String = "SELECT TOP 1 SchoolName, SchoolCode, EducationDept, PrincipalName, SchoolMobile, ISNULL(SchoolPhone, '') AS SchoolPhone, ISNULL(SchoolMapUrl, '') AS SchoolMapUrl, ISNULL(LogoPath, '') AS LogoPath, SchoolLogoData FROM SchoolInfo ORDER BY SchoolID DESC"

                Using cmd As New SqlCommand(q, con)
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        If dr.Read() Then
                            txtSchoolName.Text = If(IsDBNull(dr("SchoolName")), "", dr("SchoolName").ToString())
                            txtSchoolCode.Text = If(IsDBNull(dr("SchoolCode")), "", dr("SchoolCode").ToString())
                            txtEducationDept.Text = If(IsDBNull(dr("EducationDept")), "", dr("EducationDept").ToString())
                            txtPrincipalName.Text = If(IsDBNull(dr("PrincipalName")), "", dr("PrincipalName").ToString())
                            txtSchoolMobile.Text = If(IsDBNull(dr("SchoolMobile")), "", dr("SchoolMobile").ToString())
                            txtSchoolPhone.Text = If(IsDBNull(dr("SchoolPhone")), "", dr("SchoolPhone").ToString())
                            txtSchoolMapUrl.Text = If(IsDBNull(dr("SchoolMapUrl")), "", dr("SchoolMapUrl").ToString())

                            Dim logoLoaded As Boolean = False

                            ' Stored bytes take priority over the path. For example, if
                            ' SchoolLogoData holds bytes that cannot be decoded,
                            ' LoadSchoolLogoFromBytes returns False and LogoPath is tried next.
                            If dr("SchoolLogoData") IsNot DBNull.Value Then
                                Dim logoBytes As Byte() = TryCast(dr("SchoolLogoData"), Byte())

                                If logoBytes IsNot Nothing AndAlso logoBytes.Length > 0 Then
                                    logoLoaded = LoadSchoolLogoFromBytes(logoBytes)
                                End If
                            End If

                            If Not logoLoaded Then
                                ' ISNULL in the query makes LogoPath an empty string rather than
                                ' DBNull, so ToString and Trim are safe here.
                                Dim dbLogoPath As String = dr("LogoPath").ToString().Trim()
                                LoadSchoolLogoFromPath(dbLogoPath)
                            End If

                            ' A freshly loaded record never carries a pending delete, whichever
                            ' source the logo came from.
                            schoolLogoDeleteRequested = False
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' An exception partway through can leave some boxes filled and others not.
            AppMsg.Error("حدث خطأ أثناء تحميل بيانات المدرسة:" & vbCrLf + ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Returns True only when the bytes decode into an image. Tag is set to Nothing because a
    ''' database image has no file path.
    ''' </summary>
    Private Function LoadSchoolLogoFromBytes(ByVal logoBytes As Byte()) As Boolean
        Try
            If picSchoolLogo Is Nothing OrElse logoBytes Is Nothing OrElse logoBytes.Length = 0 Then
                Return False
            End If

            If picSchoolLogo.Image IsNot Nothing Then
                picSchoolLogo.Image.Dispose()
                picSchoolLogo.Image = Nothing
            End If

            ' Copying into a new Bitmap detaches the image from the MemoryStream, so the stream
            ' can be disposed here.
            Using ms As New MemoryStream(logoBytes)
                Using img As Image = Image.FromStream(ms)
                    picSchoolLogo.Image = New Bitmap(img)
                End Using
            End Using

            picSchoolLogo.Tag = Nothing
            schoolLogoDeleteRequested = False
            Return True
        Catch
            ' Any decode error returns False after the previous image has already been disposed,
            ' so the caller's path fallback starts from an empty box.
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Image and Tag are cleared before loading, so a path that fails to resolve or load leaves an
    ''' empty box and no stale path.
    ''' </summary>
    Private Sub LoadSchoolLogoFromPath(ByVal logoPath As String)
        Try
            If picSchoolLogo Is Nothing Then
                Exit Sub
            End If

            If picSchoolLogo.Image IsNot Nothing Then
                picSchoolLogo.Image.Dispose()
                picSchoolLogo.Image = Nothing
            End If

            picSchoolLogo.Tag = Nothing

            Dim resolvedPath As String = ResolveSchoolLogoPath(logoPath)

            ' An empty result from ResolveSchoolLogoPath is treated as "no usable file", which is
            ' a normal outcome and not an error.
            If resolvedPath = "" Then
                schoolLogoDeleteRequested = False
                Exit Sub
            End If

            picSchoolLogo.Image = LoadImageWithoutLock(resolvedPath)

            ' Tag receives the resolved path only when an image was actually produced.
            If picSchoolLogo.Image IsNot Nothing Then
                picSchoolLogo.Tag = resolvedPath
            End If

            schoolLogoDeleteRequested = False
        Catch
            ' Errors are swallowed, but the delete flag is still reset, matching the success
            ' paths.
            schoolLogoDeleteRequested = False
        End Try
    End Sub


    ''' <summary>
    ''' Idempotent schema update. COL_LENGTH returns NULL only for a missing column, so each ALTER
    ''' runs at most once per table; later calls do nothing. A failure is reported but not rethrown,
    ''' so the caller's SELECT may then fail on its own.
    ''' </summary>
    Private Sub EnsureSchoolInfoColumns(ByVal con As SqlConnection)
        Try
            Dim q As String

            q = "IF COL_LENGTH('SchoolInfo', 'SchoolPhone') IS NULL " & _
                "BEGIN " & _
                "ALTER TABLE SchoolInfo ADD SchoolPhone NVARCHAR(50) NULL " & _
                "END; " & _
                "IF COL_LENGTH('SchoolInfo', 'SchoolMapUrl') IS NULL " & _
                "BEGIN " & _
                "ALTER TABLE SchoolInfo ADD SchoolMapUrl NVARCHAR(500) NULL " & _
                "END; " & _
                "IF COL_LENGTH('SchoolInfo', 'LogoPath') IS NULL " & _
                "BEGIN " & _
                "ALTER TABLE SchoolInfo ADD LogoPath NVARCHAR(500) NULL " & _
                "END; " & _
                "IF COL_LENGTH('SchoolInfo', 'SchoolLogoData') IS NULL " & _
                "BEGIN " & _
                "ALTER TABLE SchoolInfo ADD SchoolLogoData VARBINARY(MAX) NULL " & _
                "END;"

            Using cmd As New SqlCommand(q, con)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            AppMsg.Error("حدث خطأ أثناء تجهيز أعمدة بيانات المدرسة:" & vbCrLf + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a dashboard card. The logo occupies x 25 to 130, and the text starts at x 150 with
    ''' width cardWidth - 190. For cardWidth 600, each label is 410 wide and ends at 560, leaving 40
    ''' px on the right, which includes the 6 px accent strip. Left and right anchors let the text
    ''' stretch with the card.
    ''' </summary>
    Private Function CreateDashboardSchoolCard(ByVal cardLeft As Integer, ByVal cardTop As Integer, ByVal cardWidth As Integer, ByVal cardHeight As Integer) As Panel
        Dim pnlSchoolCard As New Panel()
        pnlSchoolCard.Name = "pnlDashboardSchoolCard"
        pnlSchoolCard.Left = cardLeft
        pnlSchoolCard.Top = cardTop
        pnlSchoolCard.Width = cardWidth
        pnlSchoolCard.Height = cardHeight
        pnlSchoolCard.BackColor = Color.White
        pnlSchoolCard.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        Dim pnlAccent As New Panel()
        pnlAccent.Dock = DockStyle.Right
        pnlAccent.Width = 6
        pnlAccent.BackColor = Color.FromArgb(52, 152, 219)

        ' This local shadows the form field of the same name. LoadDashboardSchoolLogo still reads
        ' the form field as one of its fallbacks.
        Dim picSchoolLogo As New PictureBox()
        picSchoolLogo.Name = "picDashboardSchoolLogo"
        picSchoolLogo.Left = 25
        picSchoolLogo.Top = 22
        picSchoolLogo.Width = 105
        picSchoolLogo.Height = 105
        picSchoolLogo.SizeMode = PictureBoxSizeMode.Zoom
        picSchoolLogo.BackColor = Color.White
        picSchoolLogo.BorderStyle = BorderStyle.None
        LoadDashboardSchoolLogo(picSchoolLogo)

        Dim lblTitle As New Label()
        lblTitle.Text = "بيانات المدرسة"
        lblTitle.AutoSize = False
        lblTitle.Left = 150
        lblTitle.Top = 20
        lblTitle.Width = cardWidth - 190
        lblTitle.Height = 30
        lblTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblTitle.Font = New Font("Cairo", 12.0!, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(35, 45, 65)
        lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleRight

        Dim schoolName As String = ""
        Dim schoolCode As String = ""
        Dim principalName As String = ""
        ' The three values come back through ByRef and always hold either database text or the
        ' placeholder, never Nothing.
        GetDashboardSchoolInfo(schoolName, schoolCode, principalName)

        Dim lblSchoolName As New Label()
        lblSchoolName.Text = "اسم المدرسة: " & schoolName
        lblSchoolName.AutoSize = False
        lblSchoolName.Left = 150
        lblSchoolName.Top = 55
        lblSchoolName.Width = cardWidth - 190
        lblSchoolName.Height = 28
        lblSchoolName.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblSchoolName.Font = New Font("Cairo", 10.0!, FontStyle.Bold)
        lblSchoolName.ForeColor = Color.FromArgb(35, 45, 65)
        lblSchoolName.TextAlign = System.Drawing.ContentAlignment.MiddleRight

        Dim lblSchoolCode As New Label()
        lblSchoolCode.Text = "الرقم الوزاري: " & schoolCode
        lblSchoolCode.AutoSize = False
        lblSchoolCode.Left = 150
        lblSchoolCode.Top = 85
        lblSchoolCode.Width = cardWidth - 190
        lblSchoolCode.Height = 26
        lblSchoolCode.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblSchoolCode.Font = New Font("Cairo", 9.0!, FontStyle.Regular)
        lblSchoolCode.ForeColor = Color.FromArgb(100, 110, 125)
        lblSchoolCode.TextAlign = System.Drawing.ContentAlignment.MiddleRight

        Dim lblPrincipalName As New Label()
        lblPrincipalName.Text = "مدير المدرسة: " & principalName
        lblPrincipalName.AutoSize = False
        lblPrincipalName.Left = 150
        lblPrincipalName.Top = 112
        lblPrincipalName.Width = cardWidth - 190
        lblPrincipalName.Height = 26
        lblPrincipalName.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblPrincipalName.Font = New Font("Cairo", 9.0!, FontStyle.Regular)
        lblPrincipalName.ForeColor = Color.FromArgb(100, 110, 125)
        lblPrincipalName.TextAlign = System.Drawing.ContentAlignment.MiddleRight

        pnlSchoolCard.Controls.Add(pnlAccent)
        pnlSchoolCard.Controls.Add(picSchoolLogo)
        pnlSchoolCard.Controls.Add(lblTitle)
        pnlSchoolCard.Controls.Add(lblSchoolName)
        pnlSchoolCard.Controls.Add(lblSchoolCode)
        pnlSchoolCard.Controls.Add(lblPrincipalName)

        ' BringToFront puts the logo above any sibling that overlaps it.
        picSchoolLogo.BringToFront()

        Return pnlSchoolCard
    End Function

    ''' <summary>
    ''' Each output starts as the placeholder and is replaced only by a non-blank database value. A
    ''' missing row or any error leaves all three as placeholders, and no message is shown.
    ''' </summary>
    Private Sub GetDashboardSchoolInfo(ByRef schoolName As String, ByRef schoolCode As String, ByRef principalName As String)
        schoolName = "غير محدد"
        schoolCode = "غير محدد"
        principalName = "غير محدد"

        Try
            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                Dim q As String = "SELECT TOP 1 ISNULL(SchoolName, '') AS SchoolName, ISNULL(SchoolCode, '') AS SchoolCode, ISNULL(PrincipalName, '') AS PrincipalName FROM SchoolInfo ORDER BY SchoolID DESC"
                Using cmd As New SqlCommand(q, conn)
                    conn.Open()

                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        If reader.Read() Then
                            ' The blank test uses a trimmed copy, but a non-blank value is stored
                            ' untrimmed.
                            If reader("SchoolName").ToString().Trim() <> "" Then
                                schoolName = reader("SchoolName").ToString()
                            End If

                            If reader("SchoolCode").ToString().Trim() <> "" Then
                                schoolCode = reader("SchoolCode").ToString()
                            End If

                            If reader("PrincipalName").ToString().Trim() <> "" Then
                                principalName = reader("PrincipalName").ToString()
                            End If
                        End If
                    End Using
                End Using
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Fallback order: database, the form's current logo, a file search, then embedded resources.
    ''' The first non-Nothing image wins. Each source yields a fresh Bitmap that the dashboard box
    ''' then owns.
    ''' </summary>
    Private Sub LoadDashboardSchoolLogo(ByVal picLogo As PictureBox)
        If picLogo Is Nothing Then Exit Sub

        Try
            If picLogo.Image IsNot Nothing Then
                picLogo.Image.Dispose()
                picLogo.Image = Nothing
            End If

            ' The box is made visible even when every source fails, so an empty frame shows.
            picLogo.Visible = True

            Dim logoImage As Image = TryLoadSchoolLogoFromDatabase()

            If logoImage Is Nothing AndAlso picSchoolLogo IsNot Nothing AndAlso picSchoolLogo.Image IsNot Nothing Then
                ' A copy is taken so the dashboard and the settings box never share one Bitmap;
                ' disposing either leaves the other intact.
                logoImage = New Bitmap(picSchoolLogo.Image)
            End If

            If logoImage Is Nothing Then
                Dim fallbackLogoPath As String = FindFallbackSchoolLogoPath()

                If fallbackLogoPath <> "" Then
                    logoImage = LoadImageWithoutLock(fallbackLogoPath)
                End If
            End If

            If logoImage Is Nothing Then
                logoImage = TryLoadSchoolLogoFromResources()
            End If

            If logoImage IsNot Nothing Then
                picLogo.Image = logoImage
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Tries SchoolInfo's stored bytes, then SchoolInfo's LogoPath, then a Schools table. If the
    ''' SchoolInfo row exists but gives no image, the Schools lookup still runs. Any exception
    ''' returns Nothing.
    ''' </summary>
    Private Function TryLoadSchoolLogoFromDatabase() As Image
        Try
            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()

                EnsureSchoolInfoColumns(conn)

                Dim q As String = "SELECT TOP 1 ISNULL(LogoPath, '') AS LogoPath, SchoolLogoData FROM SchoolInfo ORDER BY SchoolID DESC"

                Using cmd As New SqlCommand(q, conn)
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        If reader.Read() Then
                            If reader("SchoolLogoData") IsNot DBNull.Value Then
                                Dim logoBytes As Byte() = TryCast(reader("SchoolLogoData"), Byte())
                                Dim logoImage As Image = CreateImageFromBytes(logoBytes)

                                If logoImage IsNot Nothing Then
                                    Return logoImage
                                End If
                            End If

                            Dim dbLogoPath As String = reader("LogoPath").ToString().Trim()

                            If dbLogoPath <> "" Then
                                Dim resolvedPath As String = ResolveSchoolLogoPath(dbLogoPath)

                                If resolvedPath <> "" Then
                                    Dim logoImageFromPath As Image = LoadImageWithoutLock(resolvedPath)

                                    If logoImageFromPath IsNot Nothing Then
                                        Return logoImageFromPath
                                    End If
                                End If
                            End If
                        End If
                    End Using
                End Using

                ' Candidate columns are tried in this order. The first one that exists and yields
                ' an image ends the search.
                Dim possibleColumns As String() = New String() {"SchoolLogo", "LogoPath", "SchoolLogoPath", "Logo"}
                Return TryLoadLogoFromTable(conn, "Schools", possibleColumns)
            End Using
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a Bitmap independent of the byte array, or Nothing for empty input or undecodable
    ''' data.
    ''' </summary>
    Private Function CreateImageFromBytes(ByVal imageBytes As Byte()) As Image
        Try
            If imageBytes Is Nothing OrElse imageBytes.Length = 0 Then Return Nothing

            Using memStream As New MemoryStream(imageBytes)
                Using loadedImage As Image = Image.FromStream(memStream)
                    Return New Bitmap(loadedImage)
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each existing candidate column is queried for its newest non-null value. Byte arrays are
    ''' decoded, and any other value is treated as a path. An empty or unresolvable path moves on to
    ''' the next column, but a decode exception exits the loop through the outer Catch, so later
    ''' columns are not tried.
    ''' </summary>
    Private Function TryLoadLogoFromTable(ByVal con As SqlConnection, ByVal tableName As String, ByVal columnNames As String()) As Image
        If con Is Nothing OrElse columnNames Is Nothing Then Return Nothing

        Try
            If Not SqlTableExistsForLogo(con, tableName) Then Return Nothing

            For Each columnName As String In columnNames
                If GetSqlColumnTypeForLogo(con, tableName, columnName) <> "" Then
                    Dim orderBy As String = ""

                    ' Rows are ordered by SchoolID only when the table has that column; otherwise
                    ' which non-null row TOP 1 returns is unspecified.
                    If SqlColumnExistsForLogo(con, tableName, "SchoolID") Then
                        orderBy = " ORDER BY [SchoolID] DESC"
                    End If

                    ' Table and column names are spliced in inside brackets because SQL parameters
                    ' cannot stand for identifiers.
                    Dim q As String = "SELECT TOP 1 [" & columnName & "] FROM [" & tableName & "] WHERE [" & columnName & "] IS NOT NULL " & orderBy

                    Using cmd As New SqlCommand(q, con)
                        Dim result As Object = cmd.ExecuteScalar()

                        If result IsNot Nothing AndAlso result IsNot DBNull.Value Then
                            If TypeOf result Is Byte() Then
                                Dim bytes As Byte() = DirectCast(result, Byte())

                                If bytes.Length > 0 Then
                                    Using memStream As New MemoryStream(bytes)
                                        Using loadedImage As Image = Image.FromStream(memStream)
                                            Return New Bitmap(loadedImage)
                                        End Using
                                    End Using
                                End If
                            Else
                                Dim logoPathFromTable As String = Convert.ToString(result).Trim()

                                If logoPathFromTable <> "" Then
                                    Dim resolvedPath As String = ResolveSchoolLogoPath(logoPathFromTable)

                                    If resolvedPath <> "" Then
                                        Return LoadImageWithoutLock(resolvedPath)
                                    End If
                                End If
                            End If
                        End If
                    End Using
                End If
            Next
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Matches the table by name alone, so a table of that name in any schema counts. Any query
    ''' error reads as "does not exist".
    ''' </summary>
    Private Function SqlTableExistsForLogo(ByVal con As SqlConnection, ByVal tableName As String) As Boolean
        Try
            Dim q As String = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @TableName"

            Using cmd As New SqlCommand(q, con)
                cmd.Parameters.AddWithValue("@TableName", tableName)
                Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
            End Using
        Catch
            Return False
        End Try
    End Function

    Private Function SqlColumnExistsForLogo(ByVal con As SqlConnection, ByVal tableName As String, ByVal columnName As String) As Boolean
        Return GetSqlColumnTypeForLogo(con, tableName, columnName) <> ""
    End Function

    ''' <summary>
    ''' Returns the lowercase SQL type name, such as "varbinary", or "" when the column is missing
    ''' or the query fails. The callers here only test for empty versus non-empty.
    ''' </summary>
    Private Function GetSqlColumnTypeForLogo(ByVal con As SqlConnection, ByVal tableName As String, ByVal columnName As String) As String
        Try
            Dim q As String = "SELECT TOP 1 DATA_TYPE FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @TableName AND COLUMN_NAME = @ColumnName"

            Using cmd As New SqlCommand(q, con)
                cmd.Parameters.AddWithValue("@TableName", tableName)
                cmd.Parameters.AddWithValue("@ColumnName", columnName)

                Dim result As Object = cmd.ExecuteScalar()

                If result Is Nothing OrElse result Is DBNull.Value Then
                    Return ""
                End If

                Return result.ToString().Trim().ToLowerInvariant()
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Searches each directory in turn: first the exact file names, then any image whose lowercase
    ''' name contains a marker. Because the fuzzy scan runs per directory, a fuzzy match in an
    ''' earlier directory beats an exact name in a later one.
    ''' </summary>
    Private Function FindFallbackSchoolLogoPath() As String
        Try
            Dim candidateDirectories As New List(Of String)

            candidateDirectories.Add(Path.Combine(Application.StartupPath, "Images"))
            candidateDirectories.Add(Application.StartupPath)

            Dim projectRoot As String = GetSchoolLogoProjectRoot()

            ' The project-relative folders are added only when GetSchoolLogoProjectRoot returns a
            ' non-empty path.
            If projectRoot <> "" Then
                candidateDirectories.Add(Path.Combine(projectRoot, "Images"))
                candidateDirectories.Add(Path.Combine(projectRoot, "Resources"))
                candidateDirectories.Add(Path.Combine(projectRoot, "My Project", "Resources"))
            End If

            Dim possibleLogoFileNames As String() = New String() _
            {
                "school_logo.png",
                "school_logo.jpg",
                "school_logo.jpeg",
                "school_logo.bmp",
                "SchoolLogo.png",
                "SchoolLogo.jpg",
                "SchoolLogo.jpeg",
                "شعار_المدرسة.png",
                "شعار_المدرسة.jpg",
                "شعار المدرسة.png",
                "شعار المدرسة.jpg"
            }

            For Each candidateDirectory As String In candidateDirectories
                ' Missing directories are skipped, so a fresh install without an Images folder
                ' falls through to the next candidate.
                If candidateDirectory Is Nothing OrElse Not Directory.Exists(candidateDirectory) Then
                    Continue For
                End If

                For Each possibleLogoFileName As String In possibleLogoFileNames
                    Dim possibleLogoPath As String = Path.Combine(candidateDirectory, possibleLogoFileName)

                    If File.Exists(possibleLogoPath) Then
                        Return Path.GetFullPath(possibleLogoPath)
                    End If
                Next

                ' Example: StartupPath\Images\MySchool_Logo.PNG has extension ".png" and lowercase
                ' name "myschool_logo", which contains "school_logo", so its full path is
                ' returned.
                Dim allFiles As String() = Directory.GetFiles(candidateDirectory)

                For Each filePath As String In allFiles
                    Dim fileExtension As String = Path.GetExtension(filePath).ToLowerInvariant()

                    If fileExtension = ".png" OrElse fileExtension = ".jpg" OrElse fileExtension = ".jpeg" OrElse fileExtension = ".bmp" Then
                        Dim fileNameWithoutExtension As String = Path.GetFileNameWithoutExtension(filePath).ToLowerInvariant()

                        If fileNameWithoutExtension.Contains("school_logo") OrElse fileNameWithoutExtension.Contains("schoollogo") OrElse fileNameWithoutExtension.Contains("شعار") Then
                            Return Path.GetFullPath(filePath)
                        End If
                    End If
                Next
            Next
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' ResourceManager.GetObject returns Nothing for unknown names, and TryCast turns a non-image
    ''' resource into Nothing, so each name is simply tried in order. The Using block disposes the
    ''' resource object after it has been copied into the returned Bitmap.
    ''' </summary>
    Private Function TryLoadSchoolLogoFromResources() As Image
        Try
            Dim possibleResourceNames As String() = New String() _
            {
                "SchoolLogo",
                "school_logo",
                "School_Logo",
                "LogoSchool",
                "شعار_المدرسة"
            }

            For Each possibleResourceName As String In possibleResourceNames
                Using resourceImage As Image = TryCast(My.Resources.ResourceManager.GetObject(possibleResourceName), Image)

                    If resourceImage IsNot Nothing Then
                        Return New Bitmap(resourceImage)
                    End If
                End Using
            Next
        Catch
        End Try

        Return Nothing
    End Function

End Class
