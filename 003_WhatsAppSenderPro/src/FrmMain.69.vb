' Pulls fingerprint users from selected attendance devices into the database, and compares or
' summarises stored students against what the devices hold. LoadAllFpSyncStudents builds a
' national-ID lookup of active contacts. ReadFpSyncDeviceUsers reads each device's users and
' finger templates, keyed by enrollment number. PullFingerprintsFromSelectedFpSyncDevices joins
' the two on that key, writes matches through SavePulledFpSyncUser and logs each device user's
' outcome through SaveFpSyncResult. CompareFpSyncStudent and its two normalisers decide whether a
' stored student matches a device user, and UpdateFpSyncReviewSummary turns per-ID counts into
' grid status text.
Option Strict On
Option Explicit On


Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Builds the lookup the pull matches against: active contacts keyed by trimmed national ID,
    ''' compared case-insensitively. Rows with a blank ID are skipped. When two contacts share an
    ''' ID, the first row read wins, so later duplicates never receive templates.
    ''' </summary>
    Private Function LoadAllFpSyncStudents() As Dictionary(Of String, FpSyncStudent)
        Dim result As New Dictionary(Of String, FpSyncStudent)(StringComparer.OrdinalIgnoreCase)

        Using cn As New SqlClient.SqlConnection(ModuleConnection.ConnectionString)
            cn.Open()

            ' ISNULL(IsActive, 1) treats a null flag as active. Null names and IDs come back as
            ' empty strings, so ToString below never sees DBNull.
            Dim sql As String = "SELECT ContactID, ISNULL(NationalID, N'') AS NationalID, ISNULL(FullName, N'') AS StudentName FROM WhatsAppContacts WHERE ISNULL(IsActive, 1) = 1"

            Using cmd As New SqlClient.SqlCommand(sql, cn)
                Using r As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    Do While r.Read()
                        Dim nationalId As String = r("NationalID").ToString().Trim()
                        If nationalId = "" Then Continue Do

                        Dim s As New FpSyncStudent
                        s.ContactID = Convert.ToInt32(r("ContactID"))
                        s.NationalID = nationalId
                        s.StudentName = r("StudentName").ToString()

                        If Not result.ContainsKey(nationalId) Then
                            result.Add(nationalId, s)
                        End If
                    Loop
                End Using
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Returns device users keyed by trimmed enrollment number, each carrying templates keyed by
    ''' finger index 0–9. Users with an empty enrollment number are dropped, and a repeated number
    ''' keeps its first entry. Exceptions from the bulk read calls propagate to the caller, which
    ''' marks the device as failed.
    ''' </summary>
    Private Function ReadFpSyncDeviceUsers(sdk As zkemkeeper.CZKEM, machineNumber As Integer) As Dictionary(Of String, FpSyncDeviceUser)
        Dim result As New Dictionary(Of String, FpSyncDeviceUser)(StringComparer.OrdinalIgnoreCase)

        ' Both bulk reads are issued before the enumeration loop, which then yields one user per
        ' SSR_GetAllUserInfo call until the call reports False.
        sdk.ReadAllUserID(machineNumber)
        sdk.ReadAllTemplate(machineNumber)

        Dim enrollNum As String = ""
        Dim nameStr As String = ""
        Dim pwd As String = ""
        Dim privilege As Integer = 0
        Dim enabled As Boolean = True

        Do While sdk.SSR_GetAllUserInfo(machineNumber, enrollNum, nameStr, pwd, privilege, enabled)
            Dim user As New FpSyncDeviceUser
            user.EnrollNumber = enrollNum.Trim()
            user.UserName = nameStr.Trim()
            user.Privilege = privilege
            user.Enabled = enabled

            ' Each finger slot is queried separately, and a throw or a False result just leaves
            ' that finger out instead of failing the whole user. A slot counts only if the call
            ' succeeded, the length is positive and the text is non-blank. A user with no readable
            ' finger therefore ends with an empty Templates map.
            For fingerNo As Integer = 0 To 9
                Dim tmpFlag As Integer = 0
                Dim tmpStr As String = ""
                Dim tmpLen As Integer = 0
                Dim ok As Boolean = False

                Try
                    ok = sdk.GetUserTmpExStr(machineNumber, user.EnrollNumber, fingerNo, tmpFlag, tmpStr, tmpLen)
                Catch
                    ok = False
                End Try

                If ok AndAlso tmpLen > 0 AndAlso tmpStr.Trim() <> "" Then
                    user.Templates(fingerNo) = tmpStr
                End If
            Next

            If user.EnrollNumber <> "" AndAlso Not result.ContainsKey(user.EnrollNumber) Then
                result.Add(user.EnrollNumber, user)
            End If

            ' These locals are ByRef outputs of the SDK call; they are reset after each user so
            ' one user's values cannot carry into the next if a call leaves a field untouched.
            enrollNum = ""
            nameStr = ""
            pwd = ""
            privilege = 0
            enabled = True
        Loop

        Return result
    End Function

    ''' <summary>
    ''' Runs the whole pull once the user confirms. For each device it connects, reads users and
    ''' templates, re-enables and disconnects, then matches each enrollment number against national
    ''' IDs. Devices that fail to connect or read are marked in the grid, counted and skipped, so
    ''' one bad device does not stop the rest. No student is created for IDs missing from the
    ''' database; they are only logged as DEVICE_ONLY.
    ''' </summary>
    Private Sub PullFingerprintsFromSelectedFpSyncDevices()
        Dim devices As List(Of StudentFingerprintDeviceItem) = GetSelectedFpSyncDevices()

        If devices.Count = 0 Then
            AppMsg.Warning("حدد جهازًا واحدًا على الأقل لسحب البصمات")
            Return
        End If
        Dim confirmText As String = "سيتم قراءة جميع المستخدمين والبصمات من " & devices.Count.ToString() & " جهاز/أجهزة محددة." & vbCrLf & vbCrLf & "سيتم حفظ البصمات فقط للطلاب الموجودين في DRAVOVO والمطابقين برقم الهوية." & vbCrLf & "لن يتم إنشاء طالب جديد من الجهاز." & vbCrLf & vbCrLf & "هل تريد المتابعة؟"

        If AppMsg.Confirm(confirmText) <> DialogResult.Yes Then
            Return
        End If

        ' Sync connections left open by earlier operations are closed before this routine opens
        ' its own per-device connections.
        If fpSyncConnections IsNot Nothing AndAlso fpSyncConnections.Count > 0 Then
            DisconnectAllFpSyncDevices(False)
        End If

        Dim allStudents As Dictionary(Of String, FpSyncStudent) = LoadAllFpSyncStudents()
        ' These four sets collect distinct national IDs across all devices. A student found on
        ' three devices therefore counts once in the final message and in the grid overlay.
        Dim matchedStudents As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim studentsWithTemplates As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim studentsNoTemplates As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim missingStudents As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim totalDeviceUsers As Integer = 0
        Dim totalSavedTemplates As Integer = 0
        Dim totalFailedDevices As Integer = 0
        Dim totalPulledDevices As Integer = 0

        Dim waitForm As FrmPleaseWait = Nothing

        fpSyncOperationBusy = True
        Cursor.Current = Cursors.WaitCursor
        Me.UseWaitCursor = True

        Try
            waitForm = FrmPleaseWait.ShowWait(Me, "جاري سحب البصمات من الأجهزة المحددة...", "فضلاً انتظر")
            ' DoEvents lets the wait form and labels paint, because the loop runs on the UI thread
            ' and blocks it between these calls.
            Application.DoEvents()

            For i As Integer = 0 To devices.Count - 1
                Dim item As StudentFingerprintDeviceItem = devices(i)

                If lblFpSyncSummary IsNot Nothing AndAlso Not lblFpSyncSummary.IsDisposed Then
                    lblFpSyncSummary.ForeColor = Color.FromArgb(0, 121, 107)
                    lblFpSyncSummary.Text = "جاري الاتصال بالجهاز " & (i + 1).ToString() & " من " & devices.Count.ToString() & " — " & item.DeviceName
                    lblFpSyncSummary.Refresh()
                End If

                Application.DoEvents()

                Dim sdk As zkemkeeper.CZKEM = New zkemkeeper.CZKEM()

                Dim ok As Boolean = False
                Try
                    ' A Connect_Net exception is folded into a False result, so the
                    ' connection-failure branch handles both cases.
                    ok = sdk.Connect_Net(item.Address, item.Port)
                Catch
                    ok = False
                End Try

                Dim gridRow As DataGridViewRow = FindFpSyncDeviceRow(item.DeviceID)

                If Not ok Then
                    If gridRow IsNot Nothing Then
                        gridRow.Cells("ConnectionStatus").Value = "فشل الاتصال"
                        gridRow.Cells("ConnectionStatus").Style.ForeColor = Color.FromArgb(210, 55, 65)
                    End If
                    totalFailedDevices += 1
                    Continue For
                End If

                If gridRow IsNot Nothing Then
                    gridRow.Cells("ConnectionStatus").Value = "جاري السحب..."
                    gridRow.Cells("ConnectionStatus").Style.ForeColor = Color.FromArgb(245, 124, 0)
                End If

                If lblFpSyncSummary IsNot Nothing AndAlso Not lblFpSyncSummary.IsDisposed Then
                    lblFpSyncSummary.Text = "جاري قراءة المستخدمين والبصمات من الجهاز " & (i + 1).ToString() & " من " & devices.Count.ToString() & " — " & item.DeviceName
                    lblFpSyncSummary.Refresh()
                End If

                Application.DoEvents()

                Dim deviceUsers As Dictionary(Of String, FpSyncDeviceUser) = Nothing

                Try
                    deviceUsers = ReadFpSyncDeviceUsers(sdk, item.MachineNumber)
                Catch ex As Exception
                    If gridRow IsNot Nothing Then
                        gridRow.Cells("ConnectionStatus").Value = "فشل السحب"
                        gridRow.Cells("ConnectionStatus").Style.ForeColor = Color.FromArgb(210, 55, 65)
                    End If

                    ' On a read failure the device is still re-enabled and disconnected. Each step
                    ' is wrapped on its own so one throw does not skip the others. The SDK object
                    ' is kept in fpSyncDisconnectedSdkObjects, the same as on success.
                    Try
                        sdk.EnableDevice(item.MachineNumber, True)
                    Catch
                    End Try

                    Try
                        sdk.Disconnect()
                    Catch
                    End Try

                    Try
                        fpSyncDisconnectedSdkObjects.Add(sdk)
                    Catch
                    End Try

                    Continue For
                End Try

                ' Same teardown as the failure path, with a short pause between re-enabling and
                ' disconnecting. The users already read stay in memory, so the matching below runs
                ' after the device is released.
                Try
                    sdk.EnableDevice(item.MachineNumber, True)
                Catch
                End Try

                Application.DoEvents()
                System.Threading.Thread.Sleep(80)

                Try
                    sdk.Disconnect()
                Catch
                End Try

                Try
                    fpSyncDisconnectedSdkObjects.Add(sdk)
                Catch
                End Try

                If deviceUsers Is Nothing Then
                    Continue For
                End If

                ' totalPulledDevices counts devices whose users were read. totalDeviceUsers sums
                ' users per device, so a person enrolled on two devices adds two here.
                totalPulledDevices += 1
                totalDeviceUsers += deviceUsers.Count

                If gridRow IsNot Nothing Then
                    gridRow.Cells("DeviceUserCount").Value = deviceUsers.Count
                End If

                For Each pair As KeyValuePair(Of String, FpSyncDeviceUser) In deviceUsers
                    Application.DoEvents()

                    ' The dictionary key is the device enrollment number, and it is used directly
                    ' as the national ID for matching.
                    Dim nationalId As String = (pair.Key & "").Trim()
                    If nationalId = "" Then Continue For

                    Dim deviceUser As FpSyncDeviceUser = pair.Value

                    If Not allStudents.ContainsKey(nationalId) Then
                        missingStudents.Add(nationalId)
                        SaveFpSyncResult(Nothing, nationalId, item.DeviceID, 0, deviceUser.Templates.Count, "DEVICE_ONLY", "موجود في الجهاز فقط ولم يتم حفظ بصماته")
                        Continue For
                    End If

                    Dim contact As FpSyncStudent = allStudents(nationalId)
                    matchedStudents.Add(nationalId)

                    Dim savedCount As Integer = 0
                    Dim errorText As String = ""

                    ' A failed save adds to totalFailedDevices even though it concerns one
                    ' student. That counter therefore covers both device connect/read failures and
                    ' per-student save failures.
                    If Not SavePulledFpSyncUser(contact.ContactID, nationalId, item.DeviceID, deviceUser.Templates, savedCount, errorText) Then
                        totalFailedDevices += 1
                        SaveFpSyncResult(contact.ContactID, nationalId, item.DeviceID, 0, deviceUser.Templates.Count, "PULL_FAILED", errorText)
                        Continue For
                    End If

                    totalSavedTemplates += savedCount

                    ' A matched student whose device entry had no templates, or only blank ones,
                    ' is logged as PULL_NO_FP with zero counts.
                    If savedCount > 0 Then
                        studentsWithTemplates.Add(nationalId)
                        SaveFpSyncResult(contact.ContactID, nationalId, item.DeviceID, savedCount, deviceUser.Templates.Count, "PULLED", "")
                    Else
                        studentsNoTemplates.Add(nationalId)
                        SaveFpSyncResult(contact.ContactID, nationalId, item.DeviceID, 0, 0, "PULL_NO_FP", "الطالب موجود في الجهاز ولكن لا توجد له بصمة مقروءة")
                    End If
                Next
            Next

            ' The student table is reloaded first, and its rows are then overlaid with the pull
            ' outcome. IDs that failed to save or were not on any device keep the status the
            ' reload gave them.
            LoadFpSyncStudents()

            If fpSyncStudentsTable IsNot Nothing Then
                For Each r As DataRow In fpSyncStudentsTable.Rows
                    Dim nat As String = Convert.ToString(r("NationalID")).Trim()

                    If studentsWithTemplates.Contains(nat) Then
                        r("ReviewStatus") = "تم سحب البصمات"
                        r("DevicesFound") = "نعم"
                    ElseIf studentsNoTemplates.Contains(nat) Then
                        r("ReviewStatus") = "الطالب موجود بالجهاز بدون بصمة"
                        r("DevicesFound") = "نعم"
                    End If
                Next

                dgvFpSyncStudents.Refresh()
            End If

            Dim msg As String = "اكتمل سحب البصمات وحفظها في DRAVOVO." & vbCrLf & "الأجهزة: " & totalPulledDevices.ToString() & "   |   مستخدمو الجهاز: " & totalDeviceUsers.ToString() & vbCrLf & "طلاب مطابقون: " & matchedStudents.Count.ToString() & "   |   حُفظت لهم بصمات: " & studentsWithTemplates.Count.ToString() & vbCrLf & "قوالب محفوظة: " & totalSavedTemplates.ToString() & "   |   غير موجودين في DRAVOVO: " & missingStudents.Count.ToString()

            ' The extra line appears only when there is something to report, e.g. 2 students
            ' without fingerprints or 1 failure.
            If studentsNoTemplates.Count > 0 OrElse totalFailedDevices > 0 Then
                msg &= vbCrLf & "بدون بصمة: " & studentsNoTemplates.Count.ToString() & "   |   تعذر الحفظ: " & totalFailedDevices.ToString()
            End If

            ' Message level: success when at least one student received templates, error when none
            ' did and something failed, otherwise a warning (e.g. devices were read but no ID
            ' matched).
            If studentsWithTemplates.Count > 0 Then
                AppMsg.Success(msg)
            ElseIf totalFailedDevices > 0 Then
                AppMsg.Error(msg)
            Else
                AppMsg.Warning(msg)
            End If

        Catch ex As Exception
            AppMsg.Error("تعذر سحب البصمات من الأجهزة:" & vbCrLf & ex.Message)
        Finally
            ' Runs on every path, including exceptions: it closes the wait form, clears the busy
            ' flag, restores the cursors and refreshes the summary.
            FrmPleaseWait.CloseWait(waitForm)
            fpSyncOperationBusy = False
            Me.UseWaitCursor = False
            Cursor.Current = Cursors.Default
            UpdateFpSyncSummary()
        End Try
    End Sub


    ''' <summary>
    ''' Saves one student's pulled templates and device-membership row in a single transaction. It
    ''' returns True with savedCount set to the number of non-blank templates written. On any error
    ''' everything is rolled back, savedCount is reset to 0 and errorText carries the exception
    ''' message. Example: templates {0:"A", 6:" "} writes finger 0 only and reports savedCount 1.
    ''' </summary>
    Private Function SavePulledFpSyncUser(contactId As Integer,
                                          nationalId As String,
                                          deviceId As Integer,
                                          templates As Dictionary(Of Integer, String),
                                          ByRef savedCount As Integer,
                                          ByRef errorText As String) As Boolean
        savedCount = 0
        errorText = ""

        If String.IsNullOrWhiteSpace(nationalId) Then
            errorText = "رقم الهوية فارغ"
            Return False
        End If

        Try
            Using cn As New SqlClient.SqlConnection(ModuleConnection.ConnectionString)
                cn.Open()

                Using tr As SqlClient.SqlTransaction = cn.BeginTransaction()
                    Try
                        If templates IsNot Nothing Then
                            For Each pair As KeyValuePair(Of Integer, String) In templates
                                If String.IsNullOrWhiteSpace(pair.Value) Then Continue For

                                ' The template text is stored as its UTF-8 bytes, in a VarBinary
                                ' parameter sized to that byte length.
                                Dim bytes As Byte() = Encoding.UTF8.GetBytes(pair.Value)

                                ' Upsert keyed by device, national ID and finger index. An
                                ' existing row gets its contact, template and timestamp
                                ' overwritten and is reactivated; otherwise a new row is inserted.
                                ' Finger slots absent from this pull are left as they are.
                                Dim sqlFp As String =
                                    "IF EXISTS (SELECT 1 FROM StudentFingerprints WHERE DeviceID = @DeviceID AND NationalID = @NationalID AND FingerIndex = @FingerIndex) " &
                                    "BEGIN " &
                                    "UPDATE StudentFingerprints SET ContactID = @ContactID, TemplateData = @TemplateData, RegisteredAt = GETDATE(), IsActive = 1 " &
                                    "WHERE DeviceID = @DeviceID AND NationalID = @NationalID AND FingerIndex = @FingerIndex " &
                                    "END " &
                                    "ELSE " &
                                    "BEGIN " &
                                    "INSERT INTO StudentFingerprints " &
                                    "(ContactID, NationalID, DeviceID, FingerIndex, TemplateData, RegisteredAt, IsActive) " &
                                    "VALUES (@ContactID, @NationalID, @DeviceID, @FingerIndex, @TemplateData, GETDATE(), 1) " &
                                    "END"

                                Using cmd As New SqlClient.SqlCommand(sqlFp, cn, tr)
                                    cmd.Parameters.AddWithValue("@ContactID", contactId)
                                    cmd.Parameters.AddWithValue("@NationalID", nationalId.Trim())
                                    cmd.Parameters.AddWithValue("@DeviceID", deviceId)
                                    cmd.Parameters.AddWithValue("@FingerIndex", pair.Key)
                                    cmd.Parameters.Add("@TemplateData", SqlDbType.VarBinary, bytes.Length).Value = bytes
                                    cmd.ExecuteNonQuery()
                                End Using

                                savedCount += 1
                            Next
                        End If

                        ' Records that this national ID exists on this device, also as an upsert.
                        ' It runs even when no template was written, such as for a PULL_NO_FP
                        ' student.
                        Dim sqlUser As String =
                            "IF EXISTS (SELECT 1 FROM StudentFingerprintDeviceUsers WHERE DeviceID = @DeviceID AND NationalID = @NationalID) " &
                            "BEGIN " &
                            "UPDATE StudentFingerprintDeviceUsers SET ContactID = @ContactID, SentAt = GETDATE(), IsActive = 1 " &
                            "WHERE DeviceID = @DeviceID AND NationalID = @NationalID " &
                            "END " &
                            "ELSE " &
                            "BEGIN " &
                            "INSERT INTO StudentFingerprintDeviceUsers " &
                            "(ContactID, NationalID, DeviceID, SentAt, IsActive) " &
                            "VALUES (@ContactID, @NationalID, @DeviceID, GETDATE(), 1) " &
                            "END"

                        Using cmd2 As New SqlClient.SqlCommand(sqlUser, cn, tr)
                            cmd2.Parameters.AddWithValue("@ContactID", contactId)
                            cmd2.Parameters.AddWithValue("@NationalID", nationalId.Trim())
                            cmd2.Parameters.AddWithValue("@DeviceID", deviceId)
                            cmd2.ExecuteNonQuery()
                        End Using

                        tr.Commit()

                    Catch
                        Try
                            tr.Rollback()
                        Catch
                        End Try

                        Throw
                    End Try
                End Using
            End Using

            Return True

        Catch ex As Exception
            errorText = ex.Message
            savedCount = 0
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when name, privilege, template count and every stored template agree.
    ''' Otherwise details gets the mismatch messages joined with an Arabic comma. Only the student's
    ''' fingers are checked one by one, so an extra finger on the device shows up only through the
    ''' count message. Example: student fingers {0,1} and device {0} yield a count mismatch and a
    ''' missing finger 1.
    ''' </summary>
    Private Function CompareFpSyncStudent(student As FpSyncStudent, deviceUser As FpSyncDeviceUser, ByRef details As String) As Boolean
        Dim msgs As New List(Of String)

        If NormalizeFpSyncText(student.StudentName) <> NormalizeFpSyncText(deviceUser.UserName) Then
            msgs.Add("اسم الطالب مختلف")
        End If

        ' Privilege 0 is treated as the ordinary user role; any other value is reported.
        If deviceUser.Privilege <> 0 Then
            msgs.Add("دور المستخدم ليس مستخدمًا عاديًا")
        End If

        If student.Templates.Count <> deviceUser.Templates.Count Then
            msgs.Add("عدد البصمات في السيرفر " & student.Templates.Count.ToString() & " وفي الجهاز " & deviceUser.Templates.Count.ToString())
        End If

        For Each pair As KeyValuePair(Of Integer, String) In student.Templates
            If Not deviceUser.Templates.ContainsKey(pair.Key) Then
                msgs.Add("البصمة رقم " & pair.Key.ToString() & " غير موجودة")
            ElseIf NormalizeFpSyncTemplate(pair.Value) <> NormalizeFpSyncTemplate(deviceUser.Templates(pair.Key)) Then
                msgs.Add("قالب البصمة رقم " & pair.Key.ToString() & " مختلف")
            End If
        Next

        If msgs.Count = 0 Then
            details = "البيانات والبصمات متطابقة"
            Return True
        End If

        details = String.Join("، ", msgs.ToArray())
        Return False
    End Function

    Private Function NormalizeFpSyncText(value As String) As String
        If value Is Nothing Then Return ""
        ' Replace makes a single pass, turning each pair of spaces into one. Four spaces therefore
        ' shrink to two, not one.
        Return value.Trim().Replace("  ", " ")
    End Function

    Private Function NormalizeFpSyncTemplate(value As String) As String
        If value Is Nothing Then Return ""
        ' Line breaks are removed anywhere in the template, not only at the ends. Wrapped and
        ' unwrapped copies of the same text thus compare equal.
        Return value.Replace(vbCr, "").Replace(vbLf, "").Trim()
    End Function

    ''' <summary>
    ''' Empty schema for the comparison grid: a program-side and a device-side name, a program-side
    ''' and a device-side integer count, plus status and details text.
    ''' </summary>
    Private Function CreateFpSyncComparisonTable() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("DeviceName", GetType(String))
        dt.Columns.Add("NationalID", GetType(String))
        dt.Columns.Add("ProgramStudentName", GetType(String))
        dt.Columns.Add("DeviceStudentName", GetType(String))
        dt.Columns.Add("ProgramFingerprintCount", GetType(Integer))
        dt.Columns.Add("DeviceFingerprintCount", GetType(Integer))
        dt.Columns.Add("Status", GetType(String))
        dt.Columns.Add("Details", GetType(String))
        Return dt
    End Function

    ''' <summary>
    ''' Writes per-student review text into the grid from counts keyed by national ID. foundCounts
    ''' is how many of deviceCount devices hold the ID; exactCounts is how many hold it with
    ''' matching data; an ID absent from a dictionary counts as 0. Example with deviceCount 3: found
    ''' 3 and exact 3 gives "matched on all devices" in green. Found 3 and exact 1 gives "present on
    ''' all with different data", and found 2 gives "present on 2 of 3", both orange.
    ''' </summary>
    Private Sub UpdateFpSyncReviewSummary(foundCounts As Dictionary(Of String, Integer),
                                          exactCounts As Dictionary(Of String, Integer),
                                          deviceCount As Integer)
        For Each row As DataGridViewRow In dgvFpSyncStudents.Rows
            ' The placeholder new row has no data and is skipped.
            If row.IsNewRow Then Continue For

            Dim nationalId As String = Convert.ToString(row.Cells("NationalID").Value).Trim()

            Dim programmOrDevicesFound As Integer = 0
            Dim exactCount As Integer = 0

            If foundCounts.ContainsKey(nationalId) Then
                programmOrDevicesFound = foundCounts(nationalId)
            End If

            If exactCounts.ContainsKey(nationalId) Then
                exactCount = exactCounts(nationalId)
            End If

            row.Cells("DevicesFound").Value = programmOrDevicesFound.ToString() & " / " & deviceCount.ToString()

            Dim status As String

            ' Found 0 is tested first, so with deviceCount 0 a student reads as program-only
            ' rather than matched everywhere, since exact 0 would equal 0.
            If programmOrDevicesFound = 0 Then
                status = "موجود في البرنامج فقط"
            ElseIf exactCount = deviceCount Then
                status = "متطابق في جميع الأجهزة"
            ElseIf programmOrDevicesFound = deviceCount Then
                status = "موجود في الجميع وبياناته مختلفة"
            Else
                status = "موجود في " & programmOrDevicesFound.ToString() & " من " & deviceCount.ToString() & " أجهزة"
            End If

            row.Cells("ReviewStatus").Value = status

            ' The deviceCount > 0 guard keeps green for cases where devices were actually
            ' compared; with no devices, a found count of 0 falls through to red.
            If exactCount = deviceCount AndAlso deviceCount > 0 Then
                row.Cells("ReviewStatus").Style.ForeColor = Color.FromArgb(46, 125, 50)
            ElseIf programmOrDevicesFound = 0 Then
                row.Cells("ReviewStatus").Style.ForeColor = Color.FromArgb(210, 55, 65)
            Else
                row.Cells("ReviewStatus").Style.ForeColor = Color.FromArgb(245, 124, 0)
            End If

            row.Cells("ReviewStatus").Style.Font = New Font("Cairo", 8, FontStyle.Bold)
        Next
    End Sub

End Class
