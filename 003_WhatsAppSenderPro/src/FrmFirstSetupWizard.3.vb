' Collects, validates and saves the school details of a first-run setup wizard, and loads the
' complex-school list that an installer writes to an INI-style manifest. For a single school,
' ValidateAndSaveSchoolInfo checks the form fields, normalizes the mobile number, stores the logo
' and then updates or inserts one SchoolInfo row. For a complex activation, it skips the form and
' verifies the installer manifest instead. Both paths fill the shared complexSelectedMinistry and
' complexSelectedNames dictionaries, set SchoolInfoCompleted and feed the review text. Small
' helpers draw a map-pin image, toggle the location checkbox and read a Google Maps link from the
' clipboard.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class FrmFirstSetupWizard
    Inherits Form

    ' Navigation

    ' School Info Controls

    ' Complex school setup state

    ' ══════════════════════════════════════════════════════════════════════════
    ' ══════ [v1.1] check-box  -  toggle label ══════
    ' ══════════════════════════════════════════════════════════════════════════

#Region "Validation And Save Helpers"

    ''' <summary>
    ''' Returns True only after every check passes and the database write succeeds. Each failure
    ''' shows an Arabic message on the status label, usually moves focus to the offending box and
    ''' returns False. Any exception, whether from the logo save, the connection or the SQL, is
    ''' caught and shown the same way, so the wizard stays on this step instead of crashing.
    ''' </summary>
    Private Function ValidateAndSaveSchoolInfo() As Boolean
        ' Searches the whole content panel recursively for the status label. If it is absent or
        ' not a Label, the result is Nothing and is passed to ShowStepError as it is.
        Dim statusLabel As Label = TryCast(pnlContent.Controls.Find("lblSchoolInfoStatus", True).FirstOrDefault(), Label)
        Try

            ' ── complex school: التحقق من البيانات التي أنشأها المثبت ──
            If IsComplexActivationForSetup() Then
                ' Complex activations never read the single-school text boxes. The result depends
                ' entirely on whether the installer manifest loads and validates.
                Return VerifyInstallerComplexSchools(statusLabel)
            End If

            ' ── single school: اسم المدرسة مطلوب ──
            Dim schoolName As String = txtSchoolName.Text.Trim()
            ' Trim() makes a name of only spaces count as empty.
            If schoolName = "" Then
                ShowStepError(statusLabel, "يرجى إدخال اسم المدرسة.")
                txtSchoolName.Focus()
                Return False
            End If
            ' The code comes from the activation state rather than from an editable box, so the
            ' user cannot change it on this step.
            Dim schoolCode As String = GetEffectiveSchoolCodeForSetup()
            If schoolCode = "" Then
                ShowStepError(statusLabel, "الرقم الوزاري غير موجود.")
                Return False
            End If

            ' ── جوال المدرسة مطلوب + تحقق Regex فوري ───────────────────────
            Dim schoolMobile As String = NormalizeSaudiMobile(txtSchoolMobile.Text)
            ' The mobile is normalized first, so the empty check and the format check both see the
            ' cleaned value rather than the raw text.
            If schoolMobile = "" Then
                ShowStepError(statusLabel, "جوال المدرسة مطلوب ولا يمكن تركه فارغاً.")
                txtSchoolMobile.Focus()
                Return False
            End If
            ' Per the error text, a valid value starts with 05 and has 10 digits, e.g. 0551234567.
            If Not IsValidSaudiMobile(schoolMobile) Then
                ShowStepError(statusLabel, "جوال المدرسة يجب أن يبدأ بـ 05 ويتكون من 10 أرقام.")
                txtSchoolMobile.Focus() : txtSchoolMobile.SelectAll()
                Return False
            End If
            ' Writing the normalized value back means AddSchoolInfoParameters, which normalizes
            ' txtSchoolMobile.Text again, stores exactly what is shown.
            txtSchoolMobile.Text = schoolMobile  ' عرض الرقم بعد التنسيق

            ' اسم المدير = اسم المستخدم الذي سجل الدخول

            If txtAdminFullName IsNot Nothing AndAlso txtAdminFullName.Text.Trim() <> "" Then
                ' The logged-in admin's full name overrides any principal name loaded from the
                ' database. AddSchoolInfoParameters applies the same preference.
                txtPrincipalName.Text = txtAdminFullName.Text.Trim()
            End If

            ' ── حفظ الشعار (إذا تغير) ───────────────────────────────────────
            Dim logoPath As String = SaveSchoolLogo()

            ' ── حفظ أو تحديث السجل ──────────────────────────────────────────
            Using conn As New Data.SqlClient.SqlConnection(ConnectionString)
                ' The connection is opened only after all field checks pass, so invalid input
                ' never touches the database.
                conn.Open()

                ' جلب آخر SchoolID بدلاً من الثابتة 1
                Dim lastId As Integer = 0
                ' SchoolInfo is treated as holding one current school: the row with the highest
                ' SchoolID is the one that gets updated.
                Using cmdLast As New Data.SqlClient.SqlCommand(
                    "SELECT TOP 1 SchoolID FROM SchoolInfo ORDER BY SchoolID DESC;", conn)
                    Dim res = cmdLast.ExecuteScalar()
                    If res IsNot Nothing AndAlso res IsNot DBNull.Value Then
                        lastId = Convert.ToInt32(res)
                    End If
                End Using

                ' For example, with rows 1 and 3 present, only row 3 is updated. With an empty
                ' table, or a NULL result, lastId stays 0 and a new row is inserted.
                If lastId > 0 Then
                    ' UPDATE السجل الموجود
                    Dim upSql As String =
                        "UPDATE SchoolInfo SET " &
                        "SchoolName=@SchoolName, " &
                        "SchoolCode=@SchoolCode, " &
                        "EducationDept=@EducationDept, " &
                        "PrincipalName=@PrincipalName, " &
                        "SchoolMobile=@SchoolMobile, " &
                        "SchoolPhone=@SchoolPhone, " &
                        "LogoPath=@LogoPath " &
                        "WHERE SchoolID=@SchoolID;"
                    Using cmd As New Data.SqlClient.SqlCommand(upSql, conn)
                        ' The UPDATE and the INSERT share the same parameter builder, so both
                        ' write identical values for the common columns.
                        AddSchoolInfoParameters(cmd, logoPath)
                        cmd.Parameters.AddWithValue("@SchoolID", lastId)
                        cmd.ExecuteNonQuery()
                    End Using
                Else
                    ' INSERT سجل جديد (أول مرة)
                    Dim insSql As String =
                        "INSERT INTO SchoolInfo (SchoolName,SchoolCode,EducationDept,PrincipalName," &
                        "SchoolMobile,SchoolPhone,SchoolMapUrl,LogoPath) " &
                        "VALUES (@SchoolName,@SchoolCode,@EducationDept,@PrincipalName," &
                        "@SchoolMobile,@SchoolPhone,N'',@LogoPath);"
                    ' The INSERT sets SchoolMapUrl to an empty literal, while the UPDATE leaves
                    ' that column unchanged.
                    Using cmd As New Data.SqlClient.SqlCommand(insSql, conn)
                        AddSchoolInfoParameters(cmd, logoPath)
                        cmd.ExecuteNonQuery()
                    End Using
                End If

            End Using
            ' This in-memory and settings state is changed only after the Using block has
            ' committed the row, so a SQL failure leaves the earlier state intact.
            ActivatedSchoolName = schoolName
            SaveSettingValue(SETTING_ACTIVATION_SCHOOL_NAME, schoolName)
            SchoolInfoCompleted = True

            Return True

        Catch ex As Exception
            ' The exception text is appended to the Arabic prefix so the user sees the underlying
            ' cause.
            ShowStepError(statusLabel, "تعذر حفظ بيانات المدرسة: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Once activation is done, the decision rests only on the activated code. For example, "
    ''' cmp001" trims to "cmp001" and matches "CMP" case-insensitively, giving True. Before
    ''' activation, the user's entity selection decides.
    ''' </summary>
    Private Function IsComplexActivationForSetup() As Boolean
        If ActivationCompleted Then
            Return ActivatedSchoolCode.Trim().StartsWith("CMP", StringComparison.OrdinalIgnoreCase)
        End If
        Return selectedEntityComplex
    End Function

    ''' <summary>
    ''' Trimmed so that surrounding spaces never reach the SchoolCode column or the empty check.
    ''' </summary>
    Private Function GetEffectiveSchoolCodeForSetup() As String
        Return ActivatedSchoolCode.Trim()

    End Function

    ''' <summary>
    ''' Maps the Arabic stage display names to the codes written in the manifest, as the inverse of
    ''' StageNameFromCode. An unknown or Nothing name yields "".
    ''' </summary>
    Private Function GetComplexStageCodeByName(stageName As String) As String
        Select Case If(stageName, "").Trim()
            Case "رياض أطفال" : Return "KINDERGARTEN"
            Case "الطفولة المبكرة" : Return "EARLY"
            Case "الابتدائي" : Return "PRIMARY"
            Case "المتوسط" : Return "MIDDLE"
            Case "الثانوي" : Return "SECONDARY"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Walks the parallel lists complexStageChecks, ComplexStageNames, complexStageMinistryBoxes
    ''' and complexStageNameBoxes by the same index. Every checked stage is validated, then the
    ''' manifest is written, and only then are the shared dictionaries replaced. Any validation
    ''' failure returns before the file or the dictionaries change.
    ''' </summary>
    Private Function LegacyValidateAndSaveComplexStages_UNUSED(statusLabel As Label) As Boolean
        If complexStageChecks Is Nothing OrElse complexStageChecks.Count = 0 Then
            ShowStepError(statusLabel, "تعذر تحميل قائمة مراحل المجمع.")
            Return False
        End If

        Dim selectedCount As Integer = 0
        ' Results build up in local dictionaries first, so a failure partway through does not
        ' leave the class-level selections half-updated.
        Dim candidateMinistryByStage As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim candidateNameByStage As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim usedMinistryNumbers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim body As New List(Of String)
        body.Add("; DRAVOVO Complex Schools")
        body.Add("ComplexCode=" & ActivatedSchoolCode.Trim().ToUpperInvariant())

        For index As Integer = 0 To complexStageChecks.Count - 1
            ' Unchecked stages are skipped entirely, so their text boxes are never validated.
            If Not complexStageChecks(index).Checked Then Continue For

            selectedCount += 1
            Dim stageName = ComplexStageNames(index)
            Dim stageCode = GetComplexStageCodeByName(stageName)
            ' The ministry number passes through NormalizeSchoolCodeInput before the empty and
            ' duplicate checks, so both compare normalized values.
            Dim ministryNumber = NormalizeSchoolCodeInput(complexStageMinistryBoxes(index).Text)
            Dim schoolName = complexStageNameBoxes(index).Text.Trim()

            If schoolName = "" Then
                ShowStepError(statusLabel, "أدخل اسم المدرسة لمرحلة: " & stageName)
                complexStageNameBoxes(index).Focus()
                Return False
            End If

            If ministryNumber = "" Then
                ShowStepError(statusLabel, "أدخل الرقم الوزاري لمرحلة: " & stageName)
                complexStageMinistryBoxes(index).Focus()
                Return False
            End If

            ' The duplicate check ignores case, because the HashSet uses OrdinalIgnoreCase.
            If usedMinistryNumbers.Contains(ministryNumber) Then
                ShowStepError(statusLabel, "الرقم الوزاري " & ministryNumber & " مكرر في أكثر من مرحلة.")
                complexStageMinistryBoxes(index).Focus()
                Return False
            End If

            usedMinistryNumbers.Add(ministryNumber)
            candidateMinistryByStage(stageName) = ministryNumber
            candidateNameByStage(stageName) = schoolName

            ' Only letters and digits form the database name. For example, "12-345" becomes
            ' "12345" and then DRAVOVO_SCHOOL_12345.
            Dim stageKey = Regex.Replace(ministryNumber, "[^0-9A-Za-z]", "")
            ' A number made only of symbols, such as "--", strips to "" and is rejected. Otherwise
            ' it would produce a database name that is just the prefix.
            If stageKey = "" Then
                ShowStepError(statusLabel, "الرقم الوزاري لمرحلة " & stageName & " غير صالح.")
                Return False
            End If

            Dim databaseName = "DRAVOVO_SCHOOL_" & stageKey.ToUpperInvariant()
            body.Add("")
            ' Section numbers follow the count of selected stages, not the list index. Checking
            ' the first and third stages gives [School1] and [School2].
            body.Add("[School" & selectedCount.ToString() & "]")
            body.Add("StageCode=" & stageCode)
            body.Add("StageName=" & stageName)
            ' CR and LF are replaced with spaces so that each key stays on one line and a
            ' line-based reader can parse it.
            body.Add("SchoolName=" & schoolName.Replace(vbCr, " ").Replace(vbLf, " "))
            body.Add("MinistryNumber=" & ministryNumber)
            body.Add("Database=" & databaseName)
        Next

        ' Checked after the loop, because selectedCount is known only once every checkbox has been
        ' visited.
        If selectedCount = 0 Then
            ShowStepError(statusLabel, "اختر مرحلة واحدة على الأقل في المجمع.")
            Return False
        End If

        ' This writes under the per-user LocalApplicationData folder. CreateDirectory does nothing
        ' if the folder already exists.
        Dim commonDir = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DRAVOVO")
        IO.Directory.CreateDirectory(commonDir)
        Dim manifestPath = IO.Path.Combine(commonDir, "complex-schools.ini")
        ' The full content goes to a .tmp file first. The existing manifest is deleted only after
        ' that write has succeeded, and then the temp file is renamed into place.
        Dim tempPath = manifestPath & ".tmp"
        ' UTF8Encoding(False) writes no byte-order mark.
        IO.File.WriteAllLines(tempPath, body.ToArray(), New UTF8Encoding(False))
        If IO.File.Exists(manifestPath) Then IO.File.Delete(manifestPath)
        IO.File.Move(tempPath, manifestPath)

        ' Clearing before copying ensures that stages deselected since the last run do not remain
        ' in the shared dictionaries.
        complexSelectedMinistry.Clear()
        complexSelectedNames.Clear()
        For Each pair In candidateNameByStage
            complexSelectedNames(pair.Key) = pair.Value
        Next
        For Each pair In candidateMinistryByStage
            complexSelectedMinistry(pair.Key) = pair.Value
        Next

        SchoolInfoCompleted = True
        Return True
    End Function

    ''' <summary>
    ''' Returns the normalized value of the first ComplexCode= line, or "" if the file or the key is
    ''' missing. The strict decoder (throwOnInvalid True) throws on malformed UTF-8, and this method
    ''' does not catch it.
    ''' </summary>
    Private Function GetInstallerComplexCode() As String
        Dim manifestPath = InstallerComplexManifestPath()
        If Not IO.File.Exists(manifestPath) Then Return ""

        For Each rawLine In IO.File.ReadAllLines(manifestPath, New UTF8Encoding(False, True))
            Dim line = rawLine.Trim()
            If line.StartsWith("ComplexCode=", StringComparison.OrdinalIgnoreCase) Then
                Return NormalizeSchoolCodeInput(line.Substring("ComplexCode=".Length))
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' The installer manifest lives under the machine-wide CommonApplicationData folder, not the
    ''' per-user folder.
    ''' </summary>
    Private Function InstallerComplexManifestPath() As String
        Return IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "DRAVOVO",
            "complex-schools.ini")
    End Function

    ''' <summary>
    ''' The inverse of GetComplexStageCodeByName. The code is trimmed and uppercased first, so
    ''' "primary " maps the same as "PRIMARY".
    ''' </summary>
    Private Function StageNameFromCode(code As String) As String
        Select Case If(code, "").Trim().ToUpperInvariant()
            Case "KINDERGARTEN" : Return "رياض أطفال"
            Case "EARLY" : Return "الطفولة المبكرة"
            Case "PRIMARY" : Return "الابتدائي"
            Case "MIDDLE" : Return "المتوسط"
            Case "SECONDARY" : Return "الثانوي"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns False only when the file is missing. Any content problem throws
    ''' InvalidOperationException with an Arabic message. The shared dictionaries are replaced only
    ''' after the whole file parses and passes every check.
    ''' </summary>
    Private Function LoadInstallerComplexSchools() As Boolean
        Dim manifestPath = InstallerComplexManifestPath()
        If Not IO.File.Exists(manifestPath) Then Return False

        Dim manifestComplexCode = ""
        Dim currentStageCode = ""
        Dim currentSchoolName = ""
        Dim currentMinistryNumber = ""
        Dim currentDatabaseName = ""
        Dim schoolRows As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim schoolNameByStage As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim usedMinistryNumbers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' Commits the section being read. A section whose StageCode, SchoolName and MinistryNumber
        ' are all empty (such as the header lines before the first [School] section) is ignored. A
        ' partly filled section throws, so an incomplete entry is never silently dropped.
        Dim applyCurrentStage As Action = Sub()
                                              If currentStageCode = "" AndAlso currentSchoolName = "" AndAlso currentMinistryNumber = "" Then Return
                                              Dim stageName = StageNameFromCode(currentStageCode)
                                              If stageName = "" Then Throw New InvalidOperationException("ملف المجمع يحتوي على مرحلة غير معروفة")
                                              If currentSchoolName = "" Then Throw New InvalidOperationException("اسم مدرسة المجمع ناقص لمرحلة " & stageName)
                                              If currentMinistryNumber = "" Then Throw New InvalidOperationException("الرقم الوزاري ناقص لمرحلة " & stageName)
                                              ' Duplicate ministry numbers across sections are
                                              ' rejected case-insensitively. A repeated StageCode
                                              ' instead overwrites the earlier entry for that
                                              ' stage.
                                              If usedMinistryNumbers.Contains(currentMinistryNumber) Then Throw New InvalidOperationException("يوجد رقم وزاري مكرر في ملف المجمع")

                                              usedMinistryNumbers.Add(currentMinistryNumber)
                                              schoolRows(stageName) = currentMinistryNumber
                                              schoolNameByStage(stageName) = currentSchoolName
                                          End Sub

        For Each rawLine In IO.File.ReadAllLines(manifestPath, New UTF8Encoding(False, True))
            Dim line = rawLine.Trim()
            ' Blank lines and lines starting with ; or # are comments, matching the header line
            ' the writer emits.
            If line = "" OrElse line.StartsWith(";") OrElse line.StartsWith("#") Then Continue For

            ' Any line starting with [ closes the previous section. The section name itself is not
            ' read, so numbering gaps do not matter.
            If line.StartsWith("[") Then
                applyCurrentStage()
                currentStageCode = ""
                currentSchoolName = ""
                currentMinistryNumber = ""
                currentDatabaseName = ""
                Continue For
            End If

            Dim sep = line.IndexOf("="c)
            ' sep < 1 skips lines with no '=' and lines that begin with '=', which have an empty
            ' key.
            If sep < 1 Then Continue For
            ' Keys are uppercased, so "stagecode=" and "StageCode=" are treated alike. Values keep
            ' their case after trimming.
            Dim key = line.Substring(0, sep).Trim().ToUpperInvariant()
            Dim value = line.Substring(sep + 1).Trim()

            Select Case key
                Case "COMPLEXCODE"
                    manifestComplexCode = value
                Case "STAGECODE"
                    currentStageCode = value
                Case "STAGENAME"
                    ' Stage display name is resolved from StageCode.
                Case "SCHOOLNAME"
                    currentSchoolName = value
                Case "MINISTRYNUMBER"
                    currentMinistryNumber = value
                Case "DATABASE"
                    currentDatabaseName = value
            End Select
        Next

        ' The last section has no following [ header, so it must be committed explicitly here.
        applyCurrentStage()

        ' The manifest must belong to the activated complex. The comparison ignores case, and only
        ' the activation code is trimmed, while the manifest value was already trimmed during
        ' parsing.
        If Not String.Equals(manifestComplexCode, ActivatedSchoolCode.Trim(), StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("رمز تفعيل المجمع لا يطابق الرمز المستخدم أثناء التثبيت")
        End If

        ' A manifest that holds only the complex code and no valid sections is treated as an
        ' error, not as an empty selection.
        If schoolRows.Count = 0 Then
            Throw New InvalidOperationException("لم يتم العثور على مدارس المجمع التي أنشأها المثبّت")
        End If

        ' Each stage's ministry number and school name are stored under the same stage-name key,
        ' so the review text can join them.
        complexSelectedMinistry.Clear()
        complexSelectedNames.Clear()
        For Each pair In schoolRows
            complexSelectedMinistry(pair.Key) = pair.Value
            complexSelectedNames(pair.Key) = schoolNameByStage(pair.Key)
        Next

        Return True
    End Function

    Private Sub LoadComplexSchoolsFromIni()
        ' Complex school data comes from the installer manifest only.
        LoadInstallerComplexSchools()
    End Sub

    ''' <summary>
    ''' Turns a missing file into a reinstall hint and any parse exception into its own message, so
    ''' the caller only ever sees True or False.
    ''' </summary>
    Private Function VerifyInstallerComplexSchools(statusLabel As Label) As Boolean
        Try
            If Not LoadInstallerComplexSchools() Then
                ShowStepError(statusLabel, "ملف مدارس المجمع من المثبّت غير موجود. أعد تشغيل مثبت المجمع الصحيح.")
                Return False
            End If

            SchoolInfoCompleted = True
            Return True
        Catch ex As Exception
            ShowStepError(statusLabel, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the stages in ComplexStageNames order, not dictionary order, and includes only stages
    ''' that have a ministry number. Example line: "الابتدائي — School A — 123456 ✓", where the name
    ''' part is omitted if no name is stored for that stage.
    ''' </summary>
    Private Function GetSelectedComplexStagesReviewText() As String
        Dim sb As New StringBuilder()

        For Each stageName In ComplexStageNames
            Dim code As String = ""
            If complexSelectedMinistry.TryGetValue(stageName, code) Then

                ' A line break is inserted between entries only, so the text never starts or ends
                ' with a blank line.
                If sb.Length > 0 Then sb.AppendLine()

                sb.Append(stageName)
                sb.Append(" — ")

                Dim schoolName As String = ""
                If complexSelectedNames.TryGetValue(stageName, schoolName) Then
                    sb.Append(schoolName)
                    sb.Append(" — ")
                End If

                sb.Append(code)

                sb.Append(" ✓")
            End If
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Reads the current control values directly, so it must run after ValidateAndSaveSchoolInfo
    ''' has normalized and written back the mobile number. The manager name prefers the admin full
    ''' name, then the principal box, else "".
    ''' </summary>
    Private Sub AddSchoolInfoParameters(cmd As Data.SqlClient.SqlCommand,
                                        logoPath As String)
        Dim managerName As String = ""
        If txtAdminFullName IsNot Nothing AndAlso txtAdminFullName.Text.Trim() <> "" Then
            managerName = txtAdminFullName.Text.Trim()
        ElseIf txtPrincipalName IsNot Nothing Then
            managerName = txtPrincipalName.Text.Trim()
        End If
        cmd.Parameters.AddWithValue("@SchoolName", txtSchoolName.Text.Trim())
        cmd.Parameters.AddWithValue("@SchoolCode", GetEffectiveSchoolCodeForSetup())
        cmd.Parameters.AddWithValue("@EducationDept", txtEducationDept.Text.Trim())
        cmd.Parameters.AddWithValue("@PrincipalName", managerName)
        cmd.Parameters.AddWithValue("@SchoolMobile", NormalizeSaudiMobile(txtSchoolMobile.Text))
        cmd.Parameters.AddWithValue("@SchoolPhone", txtSchoolPhone.Text.Trim())
        ' A Nothing logo path is stored as "" rather than passed as a null parameter.
        cmd.Parameters.AddWithValue("@LogoPath", If(logoPath, ""))
    End Sub

    ''' <summary>
    ''' Fills the form from the newest SchoolInfo row. ISNULL makes every column a string, so
    ''' ToString never sees DBNull. Any error, such as an unreachable server or an unreadable logo,
    ''' is swallowed and leaves the controls as they were.
    ''' </summary>
    Private Sub LoadSchoolInfoIntoControls()
        Try
            Using conn As New Data.SqlClient.SqlConnection(ConnectionString)
                conn.Open()
                Dim sql As String =
                    "SELECT TOP 1 ISNULL(SchoolName,N'') AS SchoolName, " &
                    "ISNULL(EducationDept,N'') AS EducationDept, " &
                    "ISNULL(PrincipalName,N'') AS PrincipalName, " &
                    "ISNULL(SchoolMobile,N'') AS SchoolMobile, " &
                    "ISNULL(SchoolPhone,N'') AS SchoolPhone, " &
                    "ISNULL(LogoPath,N'') AS LogoPath " &
                    "FROM SchoolInfo ORDER BY SchoolID DESC;"
                Using cmd As New Data.SqlClient.SqlCommand(sql, conn)
                    Using rdr As Data.SqlClient.SqlDataReader = cmd.ExecuteReader()
                        If rdr.Read() Then
                            Dim schoolName As String = rdr("SchoolName").ToString()
                            ' A blank stored name does not overwrite a name already in the box.
                            ' The other fields are overwritten unconditionally.
                            If schoolName.Trim() <> "" Then txtSchoolName.Text = schoolName
                            txtEducationDept.Text = rdr("EducationDept").ToString()
                            If txtPrincipalName IsNot Nothing Then txtPrincipalName.Text = rdr("PrincipalName").ToString()
                            txtSchoolMobile.Text = NormalizeSaudiMobile(rdr("SchoolMobile").ToString())
                            txtSchoolPhone.Text = rdr("SchoolPhone").ToString()
                            SavedLogoPath = rdr("LogoPath").ToString()
                            If SavedLogoPath.Trim() <> "" AndAlso IO.File.Exists(SavedLogoPath) Then
                                ' The image is copied into a new Bitmap so that disposing the
                                ' loaded image releases its hold on the logo file.
                                Using img As Image = Image.FromFile(SavedLogoPath)
                                    picSchoolLogoSetup.Image = New Bitmap(img)
                                End Using
                                lblLogoPath.Text = IO.Path.GetFileName(SavedLogoPath)
                            End If
                        End If
                    End Using
                End Using
            End Using
        Catch
        End Try
    End Sub

#End Region

    ' ══════════════════════════════════════════════════════════════════════════
    ' ══════ [v1.1] Helper: create the location pin image ══════
    ' ══════════════════════════════════════════════════════════════════════════
    Private Function CreateLocationPinImage() As Image
        ' Draws a 48×48 transparent pin: a red circle at (10,4) of size 28, a triangle pointing
        ' down to (24,43), and a white 12-pixel hole centred in the circle at (24,18).
        Dim bmp As New Bitmap(48, 48)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(Color.Transparent)
            Using pinBrush As New SolidBrush(Color.FromArgb(232, 47, 47)),
                  pinBorder As New Pen(Color.FromArgb(170, 20, 20), 1.6F)
                g.FillEllipse(pinBrush, 10, 4, 28, 28)
                g.DrawEllipse(pinBorder, 10, 4, 28, 28)
                ' The triangle's base at y=22 lies inside the circle, which spans y 4 to 32, so
                ' the two shapes join without a gap.
                Dim tri() As Point = {
                    New Point(24, 43),
                    New Point(14, 22),
                    New Point(34, 22)
                }
                g.FillPolygon(pinBrush, tri)
                g.DrawPolygon(pinBorder, tri)
            End Using
            Using holeBrush As New SolidBrush(Color.White)
                g.FillEllipse(holeBrush, 18, 12, 12, 12)
            End Using
        End Using
        Return bmp
    End Function

    ' ══════════════════════════════════════════════════════════════════════════
    ' ══════ [v1.1] Click toggles the checkbox ══════
    ' ══════════════════════════════════════════════════════════════════════════
    Private Sub ToggleSchoolLocation_Click(sender As Object, e As EventArgs)
        ' Does nothing when the checkbox does not exist. Otherwise setting Checked raises its
        ' usual CheckedChanged event.
        If chkUseSchoolLocation IsNot Nothing Then chkUseSchoolLocation.Checked = Not chkUseSchoolLocation.Checked
    End Sub

    ''' <summary>
    ''' Returns the whole trimmed clipboard text when it contains any of the listed markers. The
    ''' final "google." test alone accepts any text containing that substring. Clipboard errors are
    ''' swallowed and give "".
    ''' </summary>
    Private Function TryReadGoogleMapsUrlFromClipboard() As String
        Try
            If Clipboard.ContainsText() Then
                Dim txt = Clipboard.GetText().Trim()
                If txt <> "" Then
                    Dim lower = txt.ToLowerInvariant()
                    If lower.Contains("google.com/maps") OrElse
                       lower.Contains("maps.app.goo.gl") OrElse
                       lower.Contains("goo.gl/maps") OrElse
                       lower.Contains("google.") Then Return txt
                End If
            End If
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Every edit to the map URL re-evaluates the enabled state of the location controls.
    ''' </summary>
    Private Sub txtSchoolMapUrl_TextChanged(sender As Object, e As EventArgs)
        UpdateLocationControlsState()
    End Sub

End Class
