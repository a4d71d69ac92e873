' Puts the form's controls into a read-only mode and back, and handles activating this copy and
' registering the machine. ApplyPlatformReadOnlyToControl walks the control tree, disabling
' buttons, links and tool-strip items that IsPlatformWriteControl classes as write actions and
' locking grids. It records each control's original state in dictionaries keyed by the control,
' which RestorePlatformControls replays and then clears, so applying must come before restoring.
' ActivatePlatformCopy posts the school code, activation code, machine name, device key and
' remote-desktop ID to a web service, and RegisterCurrentSchoolDevice upserts this machine into
' dbo.SchoolDevices using the same key and ID.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.IO
Imports System.Net

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Original AllowUserToAddRows (Item1) and AllowUserToDeleteRows (Item2) for each locked grid,
    ''' captured before the first lock so RestorePlatformControls can put them back. It sits beside
    ''' the ReadOnly-state dictionary because that one holds a single Boolean per grid.
    ''' </summary>
    Private ReadOnly platformReadOnlyOriginalGridAddDelete As New Dictionary(Of DataGridView, Tuple(Of Boolean, Boolean))

    ''' <summary>
    ''' Recursively applies read-only mode to every descendant of parentControl. Write-action
    ''' buttons (ButtonBase, which includes check boxes and radio buttons) and link labels are
    ''' disabled, every grid is locked whatever its name, and tool strips have their items checked.
    ''' Each container visited gets a watcher attached before its children are processed.
    ''' </summary>
    Private Sub ApplyPlatformReadOnlyToControl(parentControl As Control)
        If parentControl Is Nothing Then Return

        AttachPlatformReadOnlyWatcher(parentControl)

        For Each ctrl As Control In parentControl.Controls
            Dim btn As ButtonBase = TryCast(ctrl, ButtonBase)
            If btn IsNot Nothing AndAlso IsPlatformWriteControl(btn.Name, btn.Text) Then
                RememberAndDisableControl(btn)
            End If

            Dim link As LinkLabel = TryCast(ctrl, LinkLabel)
            If link IsNot Nothing AndAlso IsPlatformWriteControl(link.Name, link.Text) Then
                RememberAndDisableControl(link)
            End If

            Dim grid As DataGridView = TryCast(ctrl, DataGridView)
            If grid IsNot Nothing Then
                ' The ContainsKey guards keep the first recorded value. A second pass over an
                ' already-locked grid would otherwise record ReadOnly = True as its "original"
                ' state, and restoring would leave it locked.
                If Not platformReadOnlyOriginalGridState.ContainsKey(grid) Then
                    platformReadOnlyOriginalGridState.Add(grid, grid.ReadOnly)
                End If
                If Not platformReadOnlyOriginalGridAddDelete.ContainsKey(grid) Then
                    platformReadOnlyOriginalGridAddDelete.Add(grid, Tuple.Create(grid.AllowUserToAddRows, grid.AllowUserToDeleteRows))
                End If
                ' Grids are locked unconditionally, not by keyword, so even a grid with no
                ' write-sounding name becomes read-only and stops offering the new-row line and
                ' the Delete key.
                grid.ReadOnly = True
                grid.AllowUserToAddRows = False
                grid.AllowUserToDeleteRows = False
            End If

            Dim toolStrip As ToolStrip = TryCast(ctrl, ToolStrip)
            If toolStrip IsNot Nothing Then
                ' Tool-strip items are components, not controls, so they never appear in Controls
                ' and need their own walk. MenuStrip derives from ToolStrip, so menus reached here
                ' are covered as well.
                ApplyPlatformReadOnlyToToolStripItems(toolStrip.Items)
            End If

            ' Recursion reaches controls nested in panels, group boxes and tab pages. Without it,
            ' only the top-level controls of parentControl would be affected.
            If ctrl.HasChildren Then
                ApplyPlatformReadOnlyToControl(ctrl)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only looks at the form's direct children, so a MenuStrip placed inside a container is not
    ''' handled here. ApplyPlatformReadOnlyToControl reaches such menus through its ToolStrip
    ''' branch.
    ''' </summary>
    Private Sub ApplyPlatformReadOnlyToMenuStrip(openedForm As Form)
        If openedForm Is Nothing Then Return
        For Each ctrl As Control In openedForm.Controls
            Dim menu As MenuStrip = TryCast(ctrl, MenuStrip)
            If menu IsNot Nothing Then
                ApplyPlatformReadOnlyToToolStripItems(menu.Items)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Disables matching items at every depth. Drop-down sub-items are walked even when their
    ''' parent item is left enabled, so a "View" menu stays open while an "Add" entry inside it is
    ''' greyed out.
    ''' </summary>
    Private Sub ApplyPlatformReadOnlyToToolStripItems(items As ToolStripItemCollection)
        If items Is Nothing Then Return

        For Each item As ToolStripItem In items
            If IsPlatformWriteControl(item.Name, item.Text) Then
                ' Records the enabled state only on first sight, for the same reason as the grid
                ' guards: a repeat pass must not overwrite the original with False.
                If Not platformReadOnlyOriginalToolStripEnabled.ContainsKey(item) Then
                    platformReadOnlyOriginalToolStripEnabled.Add(item, item.Enabled)
                End If
                item.Enabled = False
            End If

            Dim dropDown As ToolStripDropDownItem = TryCast(item, ToolStripDropDownItem)
            If dropDown IsNot Nothing Then
                ApplyPlatformReadOnlyToToolStripItems(dropDown.DropDownItems)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shared by the button and link branches so both record into the same dictionary. Null input
    ''' is ignored.
    ''' </summary>
    Private Sub RememberAndDisableControl(targetControl As Control)
        If targetControl Is Nothing Then Return
        If Not platformReadOnlyOriginalEnabled.ContainsKey(targetControl) Then
            platformReadOnlyOriginalEnabled.Add(targetControl, targetControl.Enabled)
        End If
        targetControl.Enabled = False
    End Sub

    ''' <summary>
    ''' Puts back every state recorded by the apply methods, then clears each dictionary. A later
    ''' apply therefore records fresh originals instead of reusing stale ones. Controls disposed
    ''' since they were recorded are skipped rather than touched.
    ''' </summary>
    Private Sub RestorePlatformControls()
        For Each pair As KeyValuePair(Of Control, Boolean) In platformReadOnlyOriginalEnabled
            If pair.Key IsNot Nothing AndAlso Not pair.Key.IsDisposed Then
                pair.Key.Enabled = pair.Value
            End If
        Next
        platformReadOnlyOriginalEnabled.Clear()

        ' ReadOnly, AllowUserToAddRows and AllowUserToDeleteRows are put back to their recorded
        ' values.
        For Each pair As KeyValuePair(Of DataGridView, Boolean) In platformReadOnlyOriginalGridState
            If pair.Key IsNot Nothing AndAlso Not pair.Key.IsDisposed Then
                pair.Key.ReadOnly = pair.Value
            End If
        Next
        platformReadOnlyOriginalGridState.Clear()

        For Each pair As KeyValuePair(Of DataGridView, Tuple(Of Boolean, Boolean)) In platformReadOnlyOriginalGridAddDelete
            If pair.Key IsNot Nothing AndAlso Not pair.Key.IsDisposed Then
                pair.Key.AllowUserToAddRows = pair.Value.Item1
                pair.Key.AllowUserToDeleteRows = pair.Value.Item2
            End If
        Next
        platformReadOnlyOriginalGridAddDelete.Clear()

        For Each pair As KeyValuePair(Of ToolStripItem, Boolean) In platformReadOnlyOriginalToolStripEnabled
            If pair.Key IsNot Nothing Then
                pair.Key.Enabled = pair.Value
            End If
        Next
        platformReadOnlyOriginalToolStripEnabled.Clear()
    End Sub

    ''' <summary>
    ''' Classifies a control by substring search over its lower-cased name and text joined with a
    ''' space. The read-only list is checked first and wins. For example, "btnSearchNew Search New"
    ''' contains "search" and returns False despite also containing "new". By contrast,
    ''' "btnAddStudent" becomes "btnaddstudent", contains "add" and returns True. Anything matching
    ''' neither list returns False, so unknown controls stay enabled.
    ''' </summary>
    Private Function IsPlatformWriteControl(controlName As String, controlText As String) As Boolean
        Dim combined As String = (controlName & " " & controlText).Trim().ToLowerInvariant()

        ' Words marking navigation, lookup and output actions, in English and Arabic. Because
        ' matching is by substring, a word here overrides any write keyword appearing in the same
        ' name or text.
        Dim readOnlySafe As String() = {
            "back", "close", "cancel",
            "search", "filter", "refresh", "report", "print", "preview", "export", "excel", "pdf",
            "backup", "view", "details",
            "رجوع", "إغلاق", "إلغاء",
            "بحث", "فلتر", "تحديث", "تقرير", "طباعة", "معاينة", "تصدير", "إكسل", "pdf", "نسخ احتياطي",
            "عرض", "تفاصيل"
            }

        For Each safe As String In readOnlySafe
            If combined.Contains(safe.ToLowerInvariant()) Then
                Return False
            End If
        Next

        ' Words marking actions that change data, in English and Arabic. The Arabic list also
        ' covers attendance-status captions and password entries. Short entries such as "run" or
        ' "new" also match inside longer words.
        Dim writeKeywords As String() = {
            "add", "new", "edit", "update", "delete", "remove", "save", "insert", "import",
            "sync", "send", "approve", "activate", "suspend", "renew", "restore",
            "enroll", "register", "upload", "clear", "reset", "start", "run", "connect",
            "pull", "apply", "submit", "confirm", "archive", "unarchive",
            "إضافة", "جديد", "تعديل", "تحديث البيانات", "حذف", "إزالة", "حفظ", "إدخال",
            "استيراد", "مزامنة", "إرسال", "اعتماد", "تطبيق", "تفعيل", "إيقاف", "تجديد",
            "استرجاع", "تسجيل", "رفع", "تفريغ", "ضبط", "إنشاء", "بدء", "تشغيل",
            "اتصال", "سحب", "تنفيذ", "تأكيد", "أرشفة", "استعادة", "إعادة", "حاضر",
            "غائب", "متأخر", "مستأذن", "استئذان", "بعذر", "بدون عذر", "كلمة المرور"
            }

        For Each keyword As String In writeKeywords
            If combined.Contains(keyword.ToLowerInvariant()) Then
                Return True
            End If
        Next

        Return False
    End Function


    ''' <summary>
    ''' Returns True when the activation may proceed against the local database. That covers an
    ''' empty SchoolInfo table (a fresh copy) or a newest row whose SchoolCode equals the requested
    ''' code, ignoring case and surrounding spaces. For example, a stored "12345" and a requested "
    ''' 12345 " match. resultMessage carries an Arabic reason on every False, including connection
    ''' or query errors caught below.
    ''' </summary>
    Private Function ValidateLocalSchoolDatabase(activationSchoolCode As String,
                                                ByRef resultMessage As String) As Boolean

        resultMessage = ""

        If activationSchoolCode.Trim() = "" Then
            resultMessage = "الرقم الوزاري الخاص بالتفعيل غير موجود."
            Return False
        End If

        Try
            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()

                Dim localSchoolName As String = ""
                Dim localMinistryCode As String = ""

                ' Only the row with the highest SchoolID is compared, and ISNULL turns NULL
                ' columns into empty strings so the Trim calls below cannot meet DBNull text.
                Using cmdInfo As New SqlCommand(
                "SELECT TOP 1 ISNULL(SchoolName, N'') AS SchoolName, ISNULL(SchoolCode, N'') AS SchoolCode FROM dbo.SchoolInfo ORDER BY SchoolID DESC;",
                conn)

                    Using r = cmdInfo.ExecuteReader()
                        If r.Read() Then
                            localSchoolName = Convert.ToString(r("SchoolName")).Trim()
                            localMinistryCode = Convert.ToString(r("SchoolCode")).Trim()
                        Else
                            ' نسخة جديدة بدون قاعدة مدرسة
                            Return True
                        End If
                    End Using
                End Using

                If localMinistryCode = "" Then
                    resultMessage =
                    "بيانات المدرسة موجودة ولكن الرقم الوزاري غير مسجل."
                    Return False
                End If

                ' OrdinalIgnoreCase compares character by character without culture rules, so only
                ' letter case is ignored.
                If Not String.Equals(localMinistryCode, activationSchoolCode.Trim(),
                                 StringComparison.OrdinalIgnoreCase) Then

                    resultMessage =
                    "هذه النسخة تحتوي بيانات مدرسة أخرى." & vbCrLf &
                    "المدرسة الموجودة: " & localSchoolName & vbCrLf &
                    "الرقم الوزاري الموجود: " & localMinistryCode & vbCrLf &
                    "رقم المدرسة المطلوب تفعيلها: " & activationSchoolCode.Trim() & vbCrLf & vbCrLf &
                    "لا يمكن تفعيل هذه النسخة لمدرسة مختلفة."

                    Return False
                End If

            End Using

            Return True

        Catch ex As Exception
            resultMessage =
            "تعذر التحقق من بيانات المدرسة." & vbCrLf & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the accepted school identity to dbo.SchoolInfo. When any row exists, every row gets
    ''' the new MinistryNumber, and SchoolName is filled only where it is blank, so an existing name
    ''' is kept. When the table is empty, one row is inserted. Secondary devices skip the write
    ''' entirely. All errors are swallowed, so callers get no signal of failure.
    ''' </summary>
    Private Sub SaveActivatedSchoolIdentity(schoolCode As String,
                                          schoolName As String)
        ' لا يتم تسجيل الهوية على الأجهزة الفرعية
        If ModuleConnection.IsSecondaryDevice Then Return

        Try
            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()

                Using cmd As New SqlCommand(
                "IF EXISTS (SELECT 1 FROM dbo.SchoolInfo) BEGIN UPDATE dbo.SchoolInfo SET MinistryNumber = @MinistryNumber, SchoolName = CASE WHEN LTRIM(RTRIM(ISNULL(SchoolName, N''))) = N'' THEN @SchoolName ELSE SchoolName END; END ELSE BEGIN INSERT INTO dbo.SchoolInfo (SchoolName, MinistryNumber) VALUES (@SchoolName, @MinistryNumber); END;",
                conn)

                    ' Typed NVarChar parameters with fixed lengths (50 and 200) match the text
                    ' columns and keep the values out of the SQL text.
                    cmd.Parameters.Add("@MinistryNumber",
                                   SqlDbType.NVarChar, 50).Value = schoolCode.Trim()
                    cmd.Parameters.Add("@SchoolName",
                                   SqlDbType.NVarChar, 200).Value = schoolName.Trim()

                    cmd.ExecuteNonQuery()

                End Using
            End Using
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Activates this copy through the online service. Both codes are null-guarded and trimmed, and
    ''' the activation code is also upper-cased, so "abc-1" and " ABC-1 " are sent the same way.
    ''' Success requires the server's success flag and a non-empty schoolName in the response.
    ''' resultMessage always receives either the server's own message or an Arabic fallback.
    ''' </summary>
    Private Function ActivatePlatformCopy(schoolCode As String,
                                       activationCode As String,
                                       ByRef schoolName As String,
                                       ByRef resultMessage As String) As Boolean

        schoolName = ""
        resultMessage = ""

        If schoolCode Is Nothing Then schoolCode = ""
        If activationCode Is Nothing Then activationCode = ""

        schoolCode = schoolCode.Trim()
        activationCode = activationCode.Trim().ToUpperInvariant()

        If schoolCode = "" OrElse activationCode = "" Then
            resultMessage = "الرقم الوزاري أو كود التفعيل غير مكتمل."
            Return False
        End If

        Try
            ' ServicePointManager settings are process-wide, so this forces TLS 1.2 for every
            ' later HttpWebRequest in the application. Turning off Expect100Continue sends the
            ' body without first waiting for a 100-Continue reply.
            System.Net.ServicePointManager.SecurityProtocol =
            Net.SecurityProtocolType.Tls12

            System.Net.ServicePointManager.Expect100Continue = False
            Dim endpoint As String =
            "https://api.dravovo.example/api/school-client/login"
            ' Character 34 is the double quote. The JSON body is built by concatenation, so every
            ' value must pass through JsonEscape to keep quotes or backslashes in it from breaking
            ' the document.
            Dim q As String = Convert.ToChar(34).ToString()
            ' An empty ID is still sent as an empty string when no remote-desktop ID can be found.
            Dim rustDeskId As String = GetZenletra7RustDeskId()

            Dim payload As String =
            "{" & q & "schoolCode" & q & ":" & q &
            JsonEscape(schoolCode) & q & "," &
            q & "activationCode" & q & ":" & q &
            JsonEscape(activationCode) & q & "," &
            q & "deviceName" & q & ":" & q &
            JsonEscape(Environment.MachineName) & q & "," &
            q & "deviceKey" & q & ":" & q &
            JsonEscape(GetPlatformDeviceKey()) & q & "," &
            q & "rustDeskId" & q & ":" & q &
            JsonEscape(rustDeskId) & q &
            "}"

            Dim request As HttpWebRequest =
            DirectCast(WebRequest.Create(endpoint), HttpWebRequest)

            request.Method = "POST"
            request.ContentType = "application/json; charset=utf-8"
            request.Accept = "application/json"
            request.UserAgent = "DRAVOVO-Desktop/1.0"
            ' Both limits are 30 000 ms: Timeout covers getting the response, and ReadWriteTimeout
            ' covers each stream read or write.
            request.Timeout = 30000
            request.ReadWriteTimeout = 30000
            request.KeepAlive = False

            Dim bytes As Byte() = Encoding.UTF8.GetBytes(payload)
            ' ContentLength is the UTF-8 byte count, not the character count, which differs for
            ' Arabic text in the machine name.
            request.ContentLength = bytes.Length

            Using requestStream As Stream = request.GetRequestStream()
                requestStream.Write(bytes, 0, bytes.Length)
            End Using

            Dim responseText As String = ""

            Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    responseText = reader.ReadToEnd()
                End Using
            End Using

            ' The three values come from ExtractUpdateJsonBoolean and ExtractUpdateJsonString over
            ' the raw response text. A missing or false success field leads to the rejection
            ' branch below.
            Dim success As Boolean = ExtractUpdateJsonBoolean(responseText, "success")
            resultMessage = ExtractUpdateJsonString(responseText, "message")
            schoolName = ExtractUpdateJsonString(responseText, "schoolName")

            If Not success Then
                If resultMessage.Trim() = "" Then
                    resultMessage = "لم يقبل الخادم عملية التفعيل."
                End If
                Return False
            End If

            ' A success without a school name is treated as a failure, because the caller relies
            ' on schoolName being filled whenever True is returned.
            If schoolName.Trim() = "" Then
                resultMessage = "تم قبول كود التفعيل، لكن اسم المدرسة لم يرجع من الخادم."
                Return False
            End If

            If resultMessage.Trim() = "" Then
                resultMessage = "تم تفعيل منصة DRAVOVO بنجاح."
            End If

            Return True

        Catch exWeb As WebException
            Try
                If exWeb.Response IsNot Nothing Then
                    Using errorResponse As HttpWebResponse = DirectCast(exWeb.Response, HttpWebResponse)
                        Using reader As New StreamReader(errorResponse.GetResponseStream(), Encoding.UTF8)
                            Dim errorText As String = reader.ReadToEnd()
                            Dim serverMessage As String = ExtractUpdateJsonString(errorText, "message")

                            If serverMessage.Trim() <> "" Then
                                resultMessage = serverMessage
                                Return False
                            End If
                        End Using
                    End Using
                End If
            Catch
            End Try

            ' Timeout, DNS failure and refused connection each get a fixed Arabic message. Other
            ' statuses append the exception text.
            If exWeb.Status = WebExceptionStatus.Timeout Then
                resultMessage = "انتهت مهلة الاتصال بخادم DRAVOVO."
            ElseIf exWeb.Status = WebExceptionStatus.NameResolutionFailure Then
                resultMessage = "تعذر الوصول إلى api.dravovo.example."
            ElseIf exWeb.Status = WebExceptionStatus.ConnectFailure Then
                resultMessage = "تعذر الاتصال بخادم DRAVOVO حاليًا."
            Else
                resultMessage = "تعذر الاتصال بخدمة تفعيل DRAVOVO." & vbCrLf & exWeb.Message
            End If

            Return False

        Catch ex As Exception
            resultMessage = "تعذر الاتصال بخدمة تفعيل DRAVOVO." & vbCrLf & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Hashes the activation code after the same trim and upper-case normalisation
    ''' ActivatePlatformCopy applies, so " abc " and "ABC" give the same 32-byte SHA-256 digest.
    ''' Callers comparing stored hashes must normalise the same way.
    ''' </summary>
    Private Function GetActivationCodeHash(activationCode As String) As Byte()
        Using sha As SHA256 = SHA256.Create()
            Return sha.ComputeHash(Encoding.UTF8.GetBytes(activationCode.Trim().ToUpperInvariant()))
        End Using
    End Function

    ''' <summary>
    ''' Finds this machine's remote-desktop ID from two sources in order. The first is a
    ''' "RustDeskId=" line in install.ini under the common application-data folder. The second is
    ''' the output of the tool's executable run with --get-id, and a valid ID found there is written
    ''' back to install.ini so later calls stop at the first source. It returns an empty string when
    ''' neither yields 6 to 30 digits. Each step appends a trace line to a text file in the temp
    ''' folder.
    ''' </summary>
    Private Function GetZenletra7RustDeskId() As String
        Dim debugPath As String = Path.Combine(Path.GetTempPath(), "DRAVOVO_RustDesk_Debug.txt")

        Try
            ' Logging failures are swallowed separately so a locked or unwritable log file never
            ' stops the lookup.
            File.AppendAllText(debugPath, "Entered GetZenletra7RustDeskId" & Environment.NewLine)
        Catch
        End Try

        ' 1) RustDeskId من ملف install.ini
        Try
            Dim iniPath As String = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "DRAVOVO",
            "install.ini"
        )

            If File.Exists(iniPath) Then
                Dim lines() As String = File.ReadAllLines(iniPath)

                For Each rawLine As String In lines
                    Dim line As String = If(rawLine, "").Trim()

                    ' Key matching ignores case and surrounding spaces, and the first line whose
                    ' value passes validation wins. An invalid value is skipped, and later lines
                    ' are still examined.
                    If line.StartsWith("RustDeskId=", StringComparison.OrdinalIgnoreCase) Then
                        Dim id As String = line.Substring("RustDeskId=".Length).Trim()

                        If IsValidZenletra7RustDeskId(id) Then
                            File.AppendAllText(debugPath, "RustDeskId from install.ini = [" & id & "]" & Environment.NewLine)
                            Return id
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            Try
                File.AppendAllText(debugPath, "install.ini error = [" & ex.Message & "]" & Environment.NewLine)
            Catch
            End Try
        End Try

        ' 2) fallback: قراءة RustDeskId مباشرة من RustDesk الرسمي
        Try
            ' The fallback runs only when the ini file is missing, unreadable, or holds no valid
            ' ID.
            Dim rustDeskExe As String = FindZenletra7RustDeskExe()

            File.AppendAllText(debugPath, "RustDesk exe = [" & rustDeskExe & "]" & Environment.NewLine)

            If rustDeskExe = "" Then
                Return ""
            End If

            ' Output is redirected so the ID can be parsed. UseShellExecute must be False for
            ' redirection, and CreateNoWindow keeps a console window from flashing.
            Dim psi As New ProcessStartInfo() With {
            .FileName = rustDeskExe,
            .Arguments = "--get-id",
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .WindowStyle = ProcessWindowStyle.Hidden,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }

            Using p As Process = Process.Start(psi)
                If p Is Nothing Then
                    Return ""
                End If

                ' Both streams are drained while waiting, so a full pipe cannot block the child.
                Dim outputTask As System.Threading.Tasks.Task(Of String) = p.StandardOutput.ReadToEndAsync()
                Dim errorTask As System.Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync()
                p.WaitForExit()

                ' Result is read only after WaitForExit. The reads started earlier have then
                ' finished or are about to, so these calls return the full text.
                Dim output As String = outputTask.Result
                Dim errorOutput As String = errorTask.Result

                File.AppendAllText(debugPath,
                    "RustDesk output = [" & output & "]" & Environment.NewLine &
                    "RustDesk error = [" & errorOutput & "]" & Environment.NewLine)

                Dim foundId As String = ExtractZenletra7RustDeskId(output)

                File.AppendAllText(debugPath,
                    "Extracted RustDeskId = [" & foundId & "]" & Environment.NewLine)

                If IsValidZenletra7RustDeskId(foundId) Then
                    ' Caching here means the process launch happens only until one ID has been
                    ' found and saved.
                    SaveZenletra7RustDeskIdToInstallIni(foundId)
                    Return foundId
                End If
            End Using

        Catch ex As Exception
            Try
                File.AppendAllText(debugPath, "RustDesk exception = [" & ex.ToString() & "]" & Environment.NewLine)
            Catch
            End Try
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Returns the first path that exists from a fixed list: two fixed spellings under Program
    ''' Files, then a per-user folder under LocalApplicationData. It returns an empty string when
    ''' none exists or the folder lookup throws.
    ''' </summary>
    Private Function FindZenletra7RustDeskExe() As String
        Try
            Dim candidates As New List(Of String) From {
            "C:\Program Files\RustDesk\RustDesk.exe",
            "C:\Program Files\RustDesk\rustdesk.exe",
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "rustdesk", "rustdesk.exe")
        }

            For Each candidatePath As String In candidates
                If File.Exists(candidatePath) Then
                    Return candidatePath
                End If
            Next
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Pulls the first run of 6 to 30 digits out of free-form tool output. The lookarounds stop a
    ''' match from starting or ending inside a longer digit run. For example, "ID: 123456789" gives
    ''' "123456789", and "12345" gives "". A 31-digit run gives "", because every slice of it
    ''' touches another digit.
    ''' </summary>
    Private Function ExtractZenletra7RustDeskId(value As String) As String
        value = If(value, "").Trim()

        If value = "" Then
            Return ""
        End If

        Dim m As Match = Regex.Match(value, "(?<!\d)\d{6,30}(?!\d)")

        If m.Success Then
            Return m.Value.Trim()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Accepts only a string made entirely of 6 to 30 digits once trimmed. For example, "123 456"
    ''' fails because of the inner space. Null is treated as empty and so fails.
    ''' </summary>
    Private Function IsValidZenletra7RustDeskId(value As String) As Boolean
        value = If(value, "").Trim()
        Return Regex.IsMatch(value, "^\d{6,30}$")
    End Function

    ''' <summary>
    ''' Rewrites install.ini with the given ID, creating the folder and file if needed. Only the
    ''' first existing "RustDeskId=" line is replaced and other lines are kept as they were; if
    ''' there is no such line, one is appended. Invalid IDs are ignored and write errors are
    ''' swallowed.
    ''' </summary>
    Private Sub SaveZenletra7RustDeskIdToInstallIni(rustDeskId As String)
        If Not IsValidZenletra7RustDeskId(rustDeskId) Then
            Return
        End If

        Try
            Dim installDir As String = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "DRAVOVO"
        )

            Directory.CreateDirectory(installDir)

            Dim iniPath As String = Path.Combine(installDir, "install.ini")
            Dim lines As New List(Of String)

            If File.Exists(iniPath) Then
                lines.AddRange(File.ReadAllLines(iniPath))
            End If

            Dim replaced As Boolean = False

            For i As Integer = 0 To lines.Count - 1
                If If(lines(i), "").Trim().StartsWith("RustDeskId=", StringComparison.OrdinalIgnoreCase) Then
                    lines(i) = "RustDeskId=" & rustDeskId
                    replaced = True
                    Exit For
                End If
            Next

            If Not replaced Then
                lines.Add("RustDeskId=" & rustDeskId)
            End If

            File.WriteAllLines(iniPath, lines.ToArray())

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Upserts this machine into dbo.SchoolDevices, keyed by GetPlatformDeviceKey and typed "MAIN"
    ''' or "SECONDARY". Any exception, including the schema check below, is swallowed, so a failed
    ''' registration is silent.
    ''' </summary>
    Private Sub RegisterCurrentSchoolDevice()
        Try
            Dim deviceKey As String = GetPlatformDeviceKey()
            Dim deviceName As String = Environment.MachineName.Trim()

            Dim deviceType As String =
            If(ModuleConnection.IsSecondaryDevice, "SECONDARY", "MAIN")
            Dim rustDeskId As String = GetZenletra7RustDeskId()

            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()

                ' The create-table script builds the table with a unique index on DeviceKey. That
                ' index is what makes the key-based upsert below find at most one row.
                Using cmd As New SqlCommand("
                IF OBJECT_ID(N'dbo.SchoolDevices', N'U') IS NULL
                BEGIN

                    CREATE TABLE dbo.SchoolDevices
                    (
                        DeviceID INT IDENTITY(1,1) NOT NULL
                            CONSTRAINT PK_SchoolDevices PRIMARY KEY,

                        DeviceKey NVARCHAR(200) NOT NULL,
                        DeviceName NVARCHAR(150) NOT NULL,
                        DeviceType NVARCHAR(20) NOT NULL,

                        RustDeskId NVARCHAR(50) NULL,

                        LastSeenAt DATETIME2 NOT NULL
                            CONSTRAINT DF_SchoolDevices_LastSeenAt
                            DEFAULT SYSUTCDATETIME(),

                        CreatedAt DATETIME2 NOT NULL
                            CONSTRAINT DF_SchoolDevices_CreatedAt
                            DEFAULT SYSUTCDATETIME()
                    );

                    CREATE UNIQUE INDEX UX_SchoolDevices_DeviceKey
                        ON dbo.SchoolDevices(DeviceKey);

                END
                ", conn)

                    ' A secondary device only checks that the table exists instead of creating it,
                    ' so schema changes stay with the main installation. A missing table raises an
                    ' exception here that the outer Catch absorbs.
                    If ModuleConnection.IsSecondaryDevice Then
                        Using checkCmd As New SqlCommand("SELECT CASE WHEN OBJECT_ID(N'dbo.SchoolDevices',N'U') IS NULL THEN 0 ELSE 1 END", conn)
                            If Convert.ToInt32(checkCmd.ExecuteScalar()) <> 1 Then
                                Throw New InvalidOperationException("SchoolDevices schema is missing on main SQL. Install the main-side update first.")
                            End If
                        End Using
                    Else
                        cmd.ExecuteNonQuery()
                    End If
                End Using

                ' The update path keeps the stored RustDeskId when the new one is empty, so a
                ' failed lookup does not erase a known ID. The insert path stores NULL instead of
                ' an empty string. LastSeenAt is refreshed in UTC on every call.
                Using cmd As New SqlCommand("
                IF EXISTS (
                    SELECT 1
                    FROM dbo.SchoolDevices
                    WHERE DeviceKey = @DeviceKey
                )
                BEGIN

                    UPDATE dbo.SchoolDevices
                    SET
                        DeviceName = @DeviceName,
                        DeviceType = @DeviceType,
                        RustDeskId =
                            CASE
                                WHEN @RustDeskId = ''
                                    THEN RustDeskId
                                ELSE @RustDeskId
                            END,
                        LastSeenAt = SYSUTCDATETIME()
                    WHERE DeviceKey = @DeviceKey;

                END
                ELSE
                BEGIN

                    INSERT INTO dbo.SchoolDevices
                    (
                        DeviceKey,
                        DeviceName,
                        DeviceType,
                        RustDeskId,
                        LastSeenAt,
                        CreatedAt
                    )
                    VALUES
                    (
                        @DeviceKey,
                        @DeviceName,
                        @DeviceType,
                        NULLIF(@RustDeskId, ''),
                        SYSUTCDATETIME(),
                        SYSUTCDATETIME()
                    );

                END
                ", conn)

                    cmd.Parameters.Add("@DeviceKey",
                                   SqlDbType.NVarChar, 200).Value = deviceKey

                    cmd.Parameters.Add("@DeviceName",
                                   SqlDbType.NVarChar, 150).Value = deviceName

                    cmd.Parameters.Add("@DeviceType",
                                   SqlDbType.NVarChar, 20).Value = deviceType
                    cmd.Parameters.Add("@RustDeskId",
                                   SqlDbType.NVarChar, 50).Value = rustDeskId


                    cmd.ExecuteNonQuery()
                End Using
            End Using

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds the device key from machine name, user domain and OS version string, each trimmed and
    ''' upper-cased and joined with "|". It then takes the SHA-256 and formats it as 64 upper-case
    ''' hex characters without dashes. If any of the three inputs changes, including the OS version
    ''' string after an OS update, a different key results and the machine registers as a new
    ''' device.
    ''' </summary>
    Private Function GetPlatformDeviceKey() As String
        Dim rawValue As String =
        (Environment.MachineName).Trim().ToUpperInvariant() & "|" &
        (Environment.UserDomainName).Trim().ToUpperInvariant() & "|" &
        (Environment.OSVersion.VersionString).Trim().ToUpperInvariant()

        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(
                System.Text.Encoding.UTF8.GetBytes(rawValue))).Replace("-", "")
        End Using
    End Function

End Class
