' Handles the school identity for the main form: finding a school logo on disk, saving school
' details to the SchoolInfo table, and renaming the active school in the multi-school definition
' file. It also builds several pages inside the main panel. Logo paths are stored relative to the
' startup folder. To load one, the code tries a fixed list of folders, then searches recursively
' under the startup folder and under the nearest folder that holds a .vbproj. SaveSchoolInfo reads
' the picture box image as PNG bytes, checks the pending-delete flag, and then updates the newest
' row or inserts one. The page builders clear the main panel, then host an embedded import form or
' an archive grid whose back actions go to btnBackToDashboard_Click.
Imports System.Drawing.Imaging
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Turns a stored logo path into an existing absolute file path, or returns "" when nothing is
    ''' found or any step throws. Candidates are tried in order and the first existing one wins.
    ''' First comes the path itself if rooted, otherwise the path relative to StartupPath. Then the
    ''' bare file name is tried under StartupPath\Images and StartupPath, then under the project
    ''' root's Images, root, Resources and My Project\Resources. For "Images/logo.png" the first
    ''' candidate is StartupPath\Images\logo.png. The slower recursive search runs only when none of
    ''' these exist.
    ''' </summary>
    Private Function ResolveSchoolLogoPath(logoPath As String) As String
        Try
            Dim safePath As String = If(logoPath, "").Trim()

            If safePath = "" Then
                Return ""
            End If

            ' Forward slashes are normalised so stored values like "Images/logo.png" combine
            ' correctly with the startup folder.
            safePath = safePath.Replace("/", System.IO.Path.DirectorySeparatorChar)

            Dim candidates As New List(Of String)()

            If System.IO.Path.IsPathRooted(safePath) Then
                candidates.Add(safePath)
            Else
                candidates.Add(System.IO.Path.Combine(Application.StartupPath, safePath))
            End If

            ' GetFileName on a path ending in a separator returns "". That skips every name-based
            ' candidate and the recursive search as well.
            Dim fileName As String = System.IO.Path.GetFileName(safePath)

            If fileName <> "" Then
                candidates.Add(System.IO.Path.Combine(Application.StartupPath, "Images", fileName))
                candidates.Add(System.IO.Path.Combine(Application.StartupPath, fileName))

                Dim projectRoot As String = GetSchoolLogoProjectRoot()

                If projectRoot <> "" Then
                    candidates.Add(System.IO.Path.Combine(projectRoot, "Images", fileName))
                    candidates.Add(System.IO.Path.Combine(projectRoot, fileName))
                    candidates.Add(System.IO.Path.Combine(projectRoot, "Resources", fileName))
                    candidates.Add(System.IO.Path.Combine(projectRoot, "My Project", "Resources", fileName))
                End If
            End If

            For Each candidate In candidates
                If candidate IsNot Nothing AndAlso candidate.Trim <> "" AndAlso System.IO.File.Exists(candidate) Then
                    Return System.IO.Path.GetFullPath(candidate)
                End If
            Next

            If fileName <> "" Then
                Dim foundFile As String = FindSchoolLogoFileRecursively(fileName)

                If foundFile <> "" Then
                    Return foundFile
                End If
            End If

        Catch

        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Walks up from StartupPath looking for a folder that contains any .vbproj file. It checks at
    ''' most eight directories, StartupPath plus seven ancestors, and stops early at the drive root,
    ''' where Parent is Nothing. When the program runs from &lt;root&gt;\bin\Debug, the third
    ''' directory checked is &lt;root&gt;. Returns "" when no folder matches or a directory can't be
    ''' listed.
    ''' </summary>
    Private Function GetSchoolLogoProjectRoot() As String
        Try
            Dim dir As New System.IO.DirectoryInfo(Application.StartupPath)

            For i As Integer = 0 To 7
                If dir Is Nothing Then Exit For

                If dir.GetFiles("*.vbproj").Length > 0 Then
                    Return dir.FullName
                End If

                dir = dir.Parent
            Next

        Catch

        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Last-resort lookup that searches every subfolder of StartupPath, then of the project root,
    ''' for a file with this name. The name is passed as a search pattern, so wildcard characters in
    ''' it would match other files. The first entry of the returned array is used, and the file
    ''' system decides that order. An error in one root, such as an unreadable folder, only skips
    ''' that root.
    ''' </summary>
    Private Function FindSchoolLogoFileRecursively(fileName As String) As String
        Try
            If fileName Is Nothing OrElse fileName.Trim = "" Then
                Return ""
            End If

            Dim searchRoots As New List(Of String)()
            searchRoots.Add(Application.StartupPath)

            Dim projectRoot As String = GetSchoolLogoProjectRoot()

            If projectRoot <> "" Then
                searchRoots.Add(projectRoot)
            End If

            For Each rootFolder In searchRoots
                If Not System.IO.Directory.Exists(rootFolder) Then Continue For

                Try
                    Dim foundFiles = System.IO.Directory.GetFiles(rootFolder, fileName, System.IO.SearchOption.AllDirectories)

                    If foundFiles IsNot Nothing AndAlso foundFiles.Length > 0 Then
                        Return System.IO.Path.GetFullPath(foundFiles(0))
                    End If

                Catch

                End Try
            Next

        Catch

        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Loads an image without leaving the file open. GDI+ needs the source stream alive for as long
    ''' as an image made by FromStream exists. So the pixels are copied into a new Bitmap before
    ''' both the image and the stream are disposed. FileShare.ReadWrite lets the file open even
    ''' while another process has it open for writing. Blank or missing paths give Nothing, and
    ''' other failures, such as a file that isn't an image, reach the caller.
    ''' </summary>
    Private Function LoadImageWithoutLock(imagePath As String) As Image
        If imagePath Is Nothing OrElse imagePath.Trim = "" Then Return Nothing
        If Not System.IO.File.Exists(imagePath) Then Return Nothing

        Using fs As New System.IO.FileStream(imagePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Using img As Image = System.Drawing.Image.FromStream(fs)
                Return New Bitmap(img)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Renames the active school in the definition file, an INI-style text file whose [School...]
    ''' sections hold MinistryNumber, Database and SchoolName keys. A section matches when its
    ''' ministry number equals the given one and its database equals the active one, ignoring case.
    ''' Exactly one matching section with a SchoolName line is required; otherwise the method throws
    ''' and the file stays unchanged. On success only that one line is rewritten, and the active
    ''' school is set again with the new name.
    ''' </summary>
    Private Sub SyncComplexSchoolNameAfterSave(newName As String, ministryNumber As String)
        If Not IO.File.Exists(ComplexSchoolsFile) Then
            Throw New IO.IOException("ملف تعريف المجمع غير موجود.")
        End If

        Dim original = IO.File.ReadAllLines(ComplexSchoolsFile, System.Text.Encoding.UTF8)
        Dim updated = CType(original.Clone(), String())
        Dim activeDatabase = ModuleConnection.ActiveSchoolDatabase.Trim()
        Dim currentMinistry = ""
        Dim currentDatabase = ""
        Dim currentNameLine = -1
        Dim matchedNameLine = -1
        Dim matchCount = 0
        Dim inSchool = False

        ' The loop runs one step past the last line and feeds a synthetic "[END]" header there.
        ' That way the final section is closed by the same header branch as every other section.
        For i As Integer = 0 To original.Length
            Dim trimmed As String = If(i = original.Length, "[END]", original(i).Trim())

            If trimmed.StartsWith("[") AndAlso trimmed.EndsWith("]") Then
                ' A header closes the previous section, so that section's collected values are
                ' compared here before they are reset for the new one.
                If inSchool AndAlso String.Equals(currentMinistry, ministryNumber, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(currentDatabase, activeDatabase, StringComparison.OrdinalIgnoreCase) Then
                    matchCount += 1
                    matchedNameLine = currentNameLine
                End If

                ' Only sections whose header begins with "[School" are read. Keys in any other
                ' section are ignored until the next School header.
                inSchool = trimmed.StartsWith("[School", StringComparison.OrdinalIgnoreCase)
                currentMinistry = ""
                currentDatabase = ""
                currentNameLine = -1
                Continue For
            End If

            If Not inSchool Then Continue For

            Dim separatorIndex As Integer = trimmed.IndexOf("="c)
            ' Lines with no "=" or beginning with "=" are skipped, such as blank lines.
            If separatorIndex <= 0 Then Continue For

            Dim key As String = trimmed.Substring(0, separatorIndex).Trim().ToUpperInvariant()
            Dim value As String = trimmed.Substring(separatorIndex + 1).Trim()

            If key = "MINISTRYNUMBER" Then
                currentMinistry = value
            ElseIf key = "DATABASE" Then
                currentDatabase = value
            ElseIf key = "SCHOOLNAME" Then
                ' Stores the line index, not the value. If a section holds several SchoolName
                ' lines, the last one is the one rewritten.
                currentNameLine = i
            End If
        Next

        ' Two sections with the same ministry number and database give matchCount = 2 and throw. A
        ' single match with no SchoolName line leaves matchedNameLine at -1 and throws too.
        If matchCount <> 1 OrElse matchedNameLine < 0 Then
            Throw New InvalidOperationException("تعذر العثور على مرحلة وحيدة تطابق الرقم الوزاري وقاعدة البيانات. لم يتم تعديل ملف المجمع.")
        End If

        ' The whole line is replaced, so that line's original indentation and key casing are not
        ' kept.
        updated(matchedNameLine) = "SchoolName=" & newName

        ' The content goes to a temp file, then File.Replace swaps it into place and keeps the
        ' previous content as the .bak file. A failure while writing the temp file leaves the
        ' definition file untouched. The Finally block removes any temp file that Replace did not
        ' consume.
        Dim tempPath As String = ComplexSchoolsFile & ".tmp"
        Dim backupPath As String = ComplexSchoolsFile & ".bak"
        Try
            IO.File.WriteAllLines(tempPath, updated, New System.Text.UTF8Encoding(False))
            IO.File.Replace(tempPath, ComplexSchoolsFile, backupPath)
        Finally
            If IO.File.Exists(tempPath) Then
                Try
                    IO.File.Delete(tempPath)
                Catch
                End Try
            End If
        End Try

        ' Runs only after the file swap succeeded, so the in-memory active school matches the
        ' file.
        ModuleConnection.SetActiveSchool(ModuleConnection.ActiveSchoolKey, newName, ministryNumber, activeDatabase)
    End Sub

    ''' <summary>
    ''' Validates the name and ministry number, then writes every field to SchoolInfo over one
    ''' connection. It updates the row with the highest SchoolID, or inserts a row when the table is
    ''' empty. Invalid input shows a warning and returns False, any exception shows an error and
    ''' returns False, and success returns True. While a school identity is active, its ministry
    ''' number is fixed and only the other fields may change.
    ''' </summary>
    Private Function SaveSchoolInfo(
        schoolName As String,
        schoolCode As String,
        educationDept As String,
        principalName As String,
        schoolMobile As String,
        schoolPhone As String,
        schoolMapUrl As String,
        logoPath As String) As Boolean

        Try
            ' A Nothing name or code throws on Trim here, and the Catch below reports it as a save
            ' error.
            If schoolName.Trim = "" Then
                AppMsg.Warning("فضلاً أدخل اسم المدرسة")
                Return False
            End If

            If schoolCode.Trim = "" Then
                AppMsg.Warning("فضلاً أدخل رقم المدرسة الوزاري")
                Return False
            End If

            Dim hasActiveSchoolIdentity As Boolean =
                Not String.IsNullOrWhiteSpace(ModuleConnection.ActiveSchoolKey) AndAlso
                Not String.IsNullOrWhiteSpace(ModuleConnection.ActiveSchoolMinistryNumber)

            ' The comparison is trimmed and case-insensitive, so " 123 " matches "123".
            If hasActiveSchoolIdentity AndAlso
               Not String.Equals(schoolCode.Trim(), ModuleConnection.ActiveSchoolMinistryNumber.Trim(), StringComparison.OrdinalIgnoreCase) Then
                AppMsg.Warning("الرقم الوزاري ثابت لهذه المرحلة؛ يمكن تعديل اسم المدرسة فقط.")
                Return False
            End If

            ' Any image in the picture box produces bytes and counts as a new logo, even one just
            ' loaded from the database. So it is re-encoded as PNG and written back on every save
            ' unless a delete is pending.
            Dim logoBytes = GetSchoolLogoBytesForSave()
            Dim hasNewLogo As Boolean = Not schoolLogoDeleteRequested AndAlso logoBytes IsNot Nothing AndAlso logoBytes.Length > 0

            Using cn As New System.Data.SqlClient.SqlConnection(ModuleConnection.ConnectionString)
                cn.Open()
                ' Runs before any SchoolInfo query, on the same open connection.
                EnsureSchoolInfoColumns(cn)

                Dim schoolId As Integer = 0

                ' SchoolInfo is treated as holding one current row; taking the highest SchoolID
                ' picks the newest when there are several.
                Using findCmd As New System.Data.SqlClient.SqlCommand("SELECT TOP 1 SchoolID FROM SchoolInfo ORDER BY SchoolID DESC", cn)
                    Dim idValue = findCmd.ExecuteScalar()
                    If idValue IsNot Nothing AndAlso idValue IsNot DBNull.Value Then
                        schoolId = Convert.ToInt32(idValue)
                    End If
                End Using

                If schoolId > 0 Then
                    ' The CASE expressions give three logo outcomes. A pending delete sets both
                    ' logo columns to NULL, a new logo writes the new values, and otherwise the
                    ' stored values are kept. hasNewLogo is False whenever a delete is pending, so
                    ' the two flags are never both 1.
                    Dim updateQuery = "UPDATE SchoolInfo SET " &
                                      "SchoolName = @SchoolName, " &
                                      "SchoolCode = @SchoolCode, " &
                                      "EducationDept = @EducationDept, " &
                                      "PrincipalName = @PrincipalName, " &
                                      "SchoolMobile = @SchoolMobile, " &
                                      "SchoolPhone = @SchoolPhone, " &
                                      "SchoolMapUrl = @SchoolMapUrl, " &
                                      "LogoPath = CASE WHEN @DeleteLogo = 1 THEN NULL WHEN @HasNewLogo = 1 THEN @LogoPath ELSE LogoPath END, " &
                                      "SchoolLogoData = CASE WHEN @DeleteLogo = 1 THEN NULL WHEN @HasNewLogo = 1 THEN @SchoolLogoData ELSE SchoolLogoData END " &
                                      "WHERE SchoolID = @SchoolID"

                    Using cmd As New System.Data.SqlClient.SqlCommand(updateQuery, cn)
                        AddSchoolInfoSaveParameters(cmd, schoolName, schoolCode, educationDept, principalName, schoolMobile, schoolPhone, schoolMapUrl, logoPath, logoBytes, hasNewLogo)
                        cmd.Parameters.AddWithValue("@SchoolID", schoolId)
                        cmd.ExecuteNonQuery()
                    End Using
                Else
                    ' The insert has no CASE, and it doesn't reference the @DeleteLogo and
                    ' @HasNewLogo parameters. The logo columns get NULL unless a new logo exists.
                    Dim insertQuery = "INSERT INTO SchoolInfo " &
                                      "(SchoolName, SchoolCode, EducationDept, PrincipalName, SchoolMobile, SchoolPhone, SchoolMapUrl, LogoPath, SchoolLogoData) " &
                                      "VALUES (@SchoolName, @SchoolCode, @EducationDept, @PrincipalName, @SchoolMobile, @SchoolPhone, @SchoolMapUrl, @LogoPath, @SchoolLogoData)"

                    Using cmd As New System.Data.SqlClient.SqlCommand(insertQuery, cn)
                        AddSchoolInfoSaveParameters(cmd, schoolName, schoolCode, educationDept, principalName, schoolMobile, schoolPhone, schoolMapUrl, logoPath, logoBytes, hasNewLogo)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
            End Using

            ' The database save has already succeeded, so a failure updating the active-school
            ' state is ignored rather than reported.
            If hasActiveSchoolIdentity Then
                Try
                    ModuleConnection.SetActiveSchool(ModuleConnection.ActiveSchoolKey, schoolName.Trim(), schoolCode.Trim(), ModuleConnection.ActiveSchoolDatabase)
                Catch

                End Try
            End If

            ' The flag is cleared only after a successful save, so a failed save keeps the pending
            ' delete for the next attempt.
            schoolLogoDeleteRequested = False
            Return True

        Catch ex As Exception
            AppMsg.[Error]("حدث خطأ أثناء حفظ بيانات المدرسة:" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds the parameters shared by the update and insert statements. The delete flag comes from
    ''' the form field schoolLogoDeleteRequested, not from an argument, so it must be set before
    ''' this call. Logo path and bytes are sent only when hasNewLogo is True and are DBNull
    ''' otherwise. A blank path gives DBNull even when new bytes are sent.
    ''' </summary>
    Private Sub AddSchoolInfoSaveParameters(cmd As System.Data.SqlClient.SqlCommand,
                                            schoolName As String,
                                            schoolCode As String,
                                            educationDept As String,
                                            principalName As String,
                                            schoolMobile As String,
                                            schoolPhone As String,
                                            schoolMapUrl As String,
                                            logoPath As String,
                                            logoBytes As Byte(),
                                            hasNewLogo As Boolean)
        cmd.Parameters.AddWithValue("@SchoolName", schoolName)
        cmd.Parameters.AddWithValue("@SchoolCode", schoolCode)
        cmd.Parameters.AddWithValue("@EducationDept", educationDept)
        cmd.Parameters.AddWithValue("@PrincipalName", principalName)
        cmd.Parameters.AddWithValue("@SchoolMobile", schoolMobile)
        cmd.Parameters.AddWithValue("@SchoolPhone", schoolPhone)
        cmd.Parameters.AddWithValue("@SchoolMapUrl", schoolMapUrl)
        cmd.Parameters.AddWithValue("@DeleteLogo", schoolLogoDeleteRequested)
        cmd.Parameters.AddWithValue("@HasNewLogo", hasNewLogo)

        ' Explicit types make a DBNull value still go out as NVARCHAR(500) or VARBINARY; size -1
        ' means VARBINARY(MAX).
        Dim p As System.Data.SqlClient.SqlParameter = cmd.Parameters.Add("@LogoPath", System.Data.SqlDbType.NVarChar, 500)
        If hasNewLogo AndAlso logoPath IsNot Nothing AndAlso logoPath.Trim <> "" Then
            p.Value = logoPath.Trim()
        Else
            p.Value = DBNull.Value
        End If

        Dim p2 As System.Data.SqlClient.SqlParameter = cmd.Parameters.Add("@SchoolLogoData", System.Data.SqlDbType.VarBinary, -1)
        If hasNewLogo Then
            p2.Value = logoBytes
        Else
            p2.Value = DBNull.Value
        End If
    End Sub

    ''' <summary>
    ''' Encodes whatever image the logo picture box shows as PNG, whatever its source format, so the
    ''' stored bytes are PNG. Returns Nothing when there is no image or encoding fails.
    ''' </summary>
    Private Function GetSchoolLogoBytesForSave() As Byte()
        Try
            If picSchoolLogo Is Nothing OrElse picSchoolLogo.Image Is Nothing Then
                Return Nothing
            End If
            Using ms As New System.IO.MemoryStream()
                picSchoolLogo.Image.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                Return ms.ToArray()
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies the logo chosen in the picture box, whose path is kept in Tag, into
    ''' StartupPath\Images. The copy is named school_logo plus the source extension in lower case
    ''' and overwrites any earlier copy. The method returns that path relative to the startup
    ''' folder: for C:\pics\Crest.JPG the result is Images\school_logo.jpg. Tag is updated to the
    ''' copy's absolute path. On failure the method warns and returns "".
    ''' </summary>
    Private Function GetSchoolLogoPathForSave() As String
        Try
            If picSchoolLogo Is Nothing Then Return ""
            If picSchoolLogo.Image Is Nothing Then Return ""
            If picSchoolLogo.Tag Is Nothing Then Return ""

            Dim selectedPath As String = picSchoolLogo.Tag.ToString().Trim()
            If selectedPath = "" Then Return ""

            ' ResolveSchoolLogoPath runs first so that relative paths saved earlier are found. The
            ' direct existence check covers any path it misses.
            Dim resolvedPath As String = ResolveSchoolLogoPath(selectedPath)

            If resolvedPath = "" AndAlso System.IO.File.Exists(selectedPath) Then
                resolvedPath = System.IO.Path.GetFullPath(selectedPath)
            End If

            If resolvedPath = "" Then Return ""

            Dim imagesFolder As String = System.IO.Path.Combine(Application.StartupPath, "Images")

            If Not System.IO.Directory.Exists(imagesFolder) Then
                System.IO.Directory.CreateDirectory(imagesFolder)
            End If

            Dim extension As String = System.IO.Path.GetExtension(resolvedPath)

            If extension = "" Then
                extension = ".png"
            End If

            Dim savedFileName As String = "school_logo" & extension.ToLowerInvariant()
            Dim savedFilePath As String = System.IO.Path.Combine(imagesFolder, savedFileName)
            Dim sourceFullPath As String = System.IO.Path.GetFullPath(resolvedPath)
            Dim destinationFullPath As String = System.IO.Path.GetFullPath(savedFilePath)

            ' The copy is skipped when the selected file already is the destination, because
            ' copying a file onto itself throws.
            If Not String.Equals(sourceFullPath, destinationFullPath, StringComparison.OrdinalIgnoreCase) Then
                System.IO.File.Copy(sourceFullPath, destinationFullPath, True)
            End If

            picSchoolLogo.Tag = destinationFullPath

            ' The relative form keeps the stored value usable if the application folder moves,
            ' since ResolveSchoolLogoPath maps it back against StartupPath.
            Return "Images\" & savedFileName
        Catch ex As Exception
            AppMsg.Warning("تعذر حفظ شعار المدرسة:" & vbCrLf & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Shows the teacher import form inside the main panel instead of in a separate window.
    ''' </summary>
    Private Sub btnImportTeachersDashboard_Click(sender As Object, e As EventArgs)
        ' The previous content is disposed once this click has finished, since the clicked
        ' button may be part of it.
        ClearMainContent(afterThisEvent:=True)
        pnlMainContent.Padding = New Padding(0)
        pnlMainContent.Margin = New Padding(0)
        pnlMainContent.AutoScroll = False
        pnlMainContent.BackColor = Color.FromArgb(244, 247, 251)

        Dim contentHost As New Panel()
        contentHost.Dock = DockStyle.Fill
        contentHost.Margin = New Padding(0)
        contentHost.Padding = New Padding(0)
        contentHost.BackColor = Color.FromArgb(244, 247, 251)
        pnlMainContent.Controls.Add(contentHost)

        Dim frm As New FrmImportTeachersExcel()
        ' A Form must have TopLevel False before it can be added to another control's Controls
        ' collection. The border, icon and taskbar settings make it look like part of the page.
        frm.TopLevel = False
        frm.FormBorderStyle = FormBorderStyle.None
        frm.ControlBox = False
        frm.ShowIcon = False
        frm.ShowInTaskbar = False
        frm.Margin = New Padding(0)
        frm.Padding = New Padding(0)
        frm.Dock = DockStyle.Fill
        ' Closing the embedded form returns to the dashboard, so the form's own close action
        ' serves as the way back.
        AddHandler frm.FormClosed, AddressOf btnBackToDashboard_Click
        contentHost.Controls.Add(frm)
        frm.Show()
        frm.BringToFront()
    End Sub

    ''' <summary>
    ''' Uses the same embedding as the teacher import page, with the contact import form instead.
    ''' </summary>
    Private Sub btnImportStudentsDashboard_Click(sender As Object, e As EventArgs)
        ' The previous content is disposed once this click has finished, since the clicked
        ' button may be part of it.
        ClearMainContent(afterThisEvent:=True)
        pnlMainContent.Padding = New Padding(0)
        pnlMainContent.Margin = New Padding(0)
        pnlMainContent.AutoScroll = False
        pnlMainContent.BackColor = Color.FromArgb(244, 247, 251)

        Dim contentHost As New Panel()
        contentHost.Dock = DockStyle.Fill
        contentHost.Margin = New Padding(0)
        contentHost.Padding = New Padding(0)
        contentHost.BackColor = Color.FromArgb(244, 247, 251)
        pnlMainContent.Controls.Add(contentHost)

        Dim frm As New FrmImportContactsExcel()
        frm.TopLevel = False
        frm.FormBorderStyle = FormBorderStyle.None
        frm.ControlBox = False
        frm.ShowIcon = False
        frm.ShowInTaskbar = False
        frm.Margin = New Padding(0)
        frm.Padding = New Padding(0)
        frm.Dock = DockStyle.Fill
        AddHandler frm.FormClosed, AddressOf btnBackToDashboard_Click
        contentHost.Controls.Add(frm)
        frm.Show()
        frm.BringToFront()
    End Sub
    ''' <summary>
    ''' Builds a white panel with right-aligned title and subtitle labels, inset 40 pixels on each
    ''' side. Its anchors let the panel and its labels stretch with the main panel. The panel is not
    ''' added to any parent here, so the caller must add it.
    ''' </summary>
    Private Function CreateWhiteContentContainer(title As String, subtitle As String) As Panel
        Dim whiteContainer As New Panel()
        whiteContainer.BackColor = Color.White
        whiteContainer.Left = 25
        whiteContainer.Top = 20
        whiteContainer.Width = pnlMainContent.Width - 10
        whiteContainer.Height = pnlMainContent.Height - 40
        whiteContainer.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

        Dim lblTitle As New Label()
        lblTitle.Text = title
        lblTitle.AutoSize = False
        lblTitle.Height = 28
        lblTitle.Top = 25
        lblTitle.Left = 40
        lblTitle.Width = whiteContainer.Width - 80
        lblTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblTitle.TextAlign = ContentAlignment.MiddleRight
        lblTitle.Font = New Font("Cairo", 14, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(35, 45, 65)

        Dim lblSubtitle As New Label()
        lblSubtitle.Text = subtitle
        lblSubtitle.AutoSize = False
        lblSubtitle.Height = 28
        lblSubtitle.Top = 58
        lblSubtitle.Left = 40
        lblSubtitle.Width = whiteContainer.Width - 80
        lblSubtitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblSubtitle.TextAlign = ContentAlignment.MiddleRight
        lblSubtitle.Font = New Font("Cairo", 9, FontStyle.Regular)
        lblSubtitle.ForeColor = Color.FromArgb(120, 130, 145)

        whiteContainer.Controls.Add(lblSubtitle)
        whiteContainer.Controls.Add(lblTitle)


        Return whiteContainer

    End Function

    Private Sub btnDashboard_Click(sender As Object, e As EventArgs) Handles btnDashboard.Click
        ShowDashboard()
    End Sub

    ''' <summary>
    ''' Builds the deleted-students page: a count label, a grid of deleted students with a tick
    ''' column, and restore and back buttons along the bottom. The restore action is handled by a
    ''' DeletedStudentsRestorer that is given the grid and this form.
    ''' </summary>
    Private Sub ShowDeletedStudentsArchive()
        Dim page = CreatePageContainer("أرشيف الطلاب المحذوفين", "عرض الطلاب المحذوفين مع إمكانية الاسترجاع")

        Dim lblCount As New Label()
        lblCount.Name = "lblDeletedStudentsCount"
        lblCount.Text = "عدد المحذوفين: " & GetDeletedStudentsCount().ToString()
        lblCount.AutoSize = False
        lblCount.Left = 35
        lblCount.Top = 110
        lblCount.Width = 260
        lblCount.Height = 30
        lblCount.TextAlign = ContentAlignment.MiddleLeft
        lblCount.Font = New Font("Cairo", 11, FontStyle.Bold)
        lblCount.ForeColor = Color.FromArgb(35, 45, 65)
        lblCount.BackColor = Color.White
        page.Controls.Add(lblCount)
        lblCount.BringToFront()

        Dim dgv As New DataGridView()
        dgv.Name = "dgvDeletedStudentsArchive"
        dgv.Left = 35
        dgv.Top = 150
        dgv.Width = page.Width - 70
        dgv.Height = page.Height - 260
        dgv.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgv.DataSource = GetDeletedStudentsTable()

        ' The tick column is inserted at position 0 after the data is bound. It is an unbound
        ' column, so the ticks live only in the grid, not in the data table.
        Dim chkSelect As New DataGridViewCheckBoxColumn
        chkSelect.Name = "SelectStudent"
        chkSelect.HeaderText = "تحديد"
        chkSelect.Width = 70
        chkSelect.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        chkSelect.TrueValue = True
        chkSelect.FalseValue = False
        chkSelect.ValueType = GetType(Boolean)
        chkSelect.ReadOnly = False
        dgv.Columns.Insert(0, chkSelect)

        StyleModernGrid(dgv)
        FormatDeletedStudentsArchiveGrid(dgv)

        ' These settings run after the styling call, so they override any header, order or width
        ' it set. Only columns that the deleted-students table actually returns are touched.
        If dgv.Columns.Contains("SelectStudent") Then
            dgv.Columns("SelectStudent").HeaderText = "تحديد"
            dgv.Columns("SelectStudent").DisplayIndex = 0
            dgv.Columns("SelectStudent").Width = 70
            dgv.Columns("SelectStudent").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        ' ContactID stays in the grid but hidden, so each row still carries it.
        If dgv.Columns.Contains("ContactID") Then dgv.Columns("ContactID").Visible = False

        If dgv.Columns.Contains("NationalID") Then
            dgv.Columns("NationalID").HeaderText = "رقم الهوية"
            dgv.Columns("NationalID").DisplayIndex = 1
            dgv.Columns("NationalID").Width = 140
            dgv.Columns("NationalID").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        If dgv.Columns.Contains("FullName") Then
            dgv.Columns("FullName").HeaderText = "اسم الطالب"
            dgv.Columns("FullName").DisplayIndex = 2
            dgv.Columns("FullName").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        End If

        If dgv.Columns.Contains("GradeName") Then
            dgv.Columns("GradeName").HeaderText = "الصف"
            dgv.Columns("GradeName").DisplayIndex = 3
            dgv.Columns("GradeName").Width = 140
            dgv.Columns("GradeName").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        If dgv.Columns.Contains("ClassName") Then
            dgv.Columns("ClassName").HeaderText = "الفصل"
            dgv.Columns("ClassName").DisplayIndex = 4
            dgv.Columns("ClassName").Width = 140
            dgv.Columns("ClassName").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        If dgv.Columns.Contains("PhoneNumber") Then
            dgv.Columns("PhoneNumber").HeaderText = "جوال ولي الأمر"
            dgv.Columns("PhoneNumber").DisplayIndex = 5
            dgv.Columns("PhoneNumber").Width = 150
            dgv.Columns("PhoneNumber").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If

        page.Controls.Add(dgv)
        FormatDeletedStudentsArchiveGrid(dgv)

        ' Grid-level ReadOnly must be False for any cell to be editable. Every column is then
        ' locked and the tick column alone is unlocked, so the user can change only the selection.
        ' EditOnEnter lets a single click toggle a tick.
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.ReadOnly = False
        dgv.EditMode = DataGridViewEditMode.EditOnEnter
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = False

        For Each colX As DataGridViewColumn In dgv.Columns
            colX.ReadOnly = True
        Next

        If dgv.Columns.Contains("SelectStudent") Then dgv.Columns("SelectStudent").ReadOnly = False

        dgv.BringToFront()

        ' The buttons sit 80 pixels above the page bottom and are laid out from the right edge. On
        ' a page 1000 wide, the restore button's Left is 1000 - 120 - 35 = 845 and the back
        ' button's is 845 - 120 - 8 = 717. Bottom and Right anchors keep them in place on resize.
        Dim rbBtnW As Integer = 120
        Dim rbBtnH As Integer = 40
        Dim rbBtnGap As Integer = 8
        Dim rbBtnTop As Integer = page.Height - 80

        Dim restoreSelectedBtn As New Button()
        restoreSelectedBtn.Name = "btnRestoreDeletedStudents"
        restoreSelectedBtn.Text = "استرجاع"
        restoreSelectedBtn.Width = rbBtnW
        restoreSelectedBtn.Height = rbBtnH
        restoreSelectedBtn.Left = page.Width - rbBtnW - 35
        restoreSelectedBtn.Top = rbBtnTop
        restoreSelectedBtn.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        StyleActionButton(restoreSelectedBtn, Color.FromArgb(0, 150, 90))
        ' The handler is an instance method of the restorer, so the button's delegate keeps the
        ' restorer alive with the grid it was given.
        Dim restorer As New DeletedStudentsRestorer(Nothing) With {.ArchiveGrid = dgv, .MainForm = Me}
        AddHandler restoreSelectedBtn.Click, AddressOf restorer.OnRestoreClick
        page.Controls.Add(restoreSelectedBtn)

        Dim backButton As New Button()
        backButton.Name = "btnBackFromDeletedStudents"
        backButton.Text = "رجوع"
        backButton.Width = rbBtnW
        backButton.Height = rbBtnH
        backButton.Left = restoreSelectedBtn.Left - rbBtnW - rbBtnGap
        backButton.Top = rbBtnTop
        backButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        StyleActionButton(backButton, Color.FromArgb(120, 120, 120))
        ' Back uses the same dashboard handler that runs when an embedded import form closes.
        AddHandler backButton.Click, AddressOf btnBackToDashboard_Click
        page.Controls.Add(backButton)

        restoreSelectedBtn.BringToFront()
        backButton.BringToFront()
    End Sub

End Class
