' Loads active fingerprint devices and active students from SQL Server into two check-box grids,
' lets the user tick rows, filter students by name or national ID and see a running summary, then
' opens network connections to the ticked devices through zkemkeeper CZKEM objects. Students live
' in the fpSyncStudentsTable field, and the grid shows its DefaultView, so a search hides rows
' without removing them; student selection is read from the table, device selection from the grid.
' Open connections are kept in fpSyncConnections keyed by DeviceID and reused on later calls,
' while fpSyncOperationBusy blocks a second connection run. LoadFpSyncDevices must fill the device
' grid before any connection, since the selected devices are read from its rows.
Imports System.Data.SqlClient

Partial Public Class FrmMain
    Inherits Form

    ' ===== متغيرات قسم تسجيل الدخول ببصمات DRAVOVO =====


    ' ===== تحميل أجهزة البصمة في WinForms =====
    Private Sub LoadFpSyncDevices()
        ' The table is built by hand: the check column comes first, and ConnectionStatus and
        ' DeviceUserCount are not in the query but are filled in later by
        ' ConnectSelectedFpSyncDevices.
        Dim dt As New DataTable()
        dt.Columns.Add("SelectDevice", GetType(Boolean))
        dt.Columns.Add("DeviceID", GetType(Integer))
        dt.Columns.Add("DeviceName", GetType(String))
        dt.Columns.Add("IPAddress", GetType(String))
        dt.Columns.Add("PortNumber", GetType(Integer))
        dt.Columns.Add("MachineNumber", GetType(Integer))
        dt.Columns.Add("ConnectionStatus", GetType(String))
        dt.Columns.Add("DeviceUserCount", GetType(Integer))

        ' There is no Try here, unlike LoadFpSyncStudents, so a failure to open the database or
        ' run the query propagates to the caller.
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            ' ISNULL(IsActive, 1) = 1 treats a NULL IsActive as active; only inactive rows marked
            ' 0 are left out.
            Dim sql As String = "SELECT DeviceID, DeviceName, IPAddress, PortNumber, MachineNumber FROM FingerprintDevices WHERE ISNULL(IsActive, 1) = 1 ORDER BY DeviceName"
            Using cmd As New SqlCommand(sql, conn)
                Using r As SqlDataReader = cmd.ExecuteReader()
                    While r.Read()
                        ' Each device starts unticked, shown as not connected, with a user count
                        ' of 0; a NULL in DeviceID, PortNumber or MachineNumber makes
                        ' Convert.ToInt32 throw on DBNull.
                        dt.Rows.Add(False, Convert.ToInt32(r("DeviceID")), r("DeviceName").ToString(), r("IPAddress").ToString(), Convert.ToInt32(r("PortNumber")), Convert.ToInt32(r("MachineNumber")), "غير متصل", 0)
                    End While
                End Using
            End Using
        End Using

        ' The table itself, not a view, is the data source, and the grid must be bound before it
        ' is configured because the configuration looks columns up by name.
        dgvFpSyncDevices.DataSource = dt
        ConfigureFpSyncDevicesGrid()
    End Sub

    Private Sub ConfigureFpSyncDevicesGrid()
        If dgvFpSyncDevices Is Nothing OrElse dgvFpSyncDevices.IsDisposed Then Return

        With dgvFpSyncDevices
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToResizeRows = False
            .AllowUserToResizeColumns = False
            .RowHeadersVisible = False
            ' The grid as a whole stays editable so the check boxes can be clicked; every other
            ' column is set read-only in the loop below.
            .ReadOnly = False
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            ' In Fill mode each visible column gets width in proportion to its FillWeight: the
            ' weights below add up to 8+22+18+10+18+12 = 88, so DeviceName takes 22/88, a quarter
            ' of the width.
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .ColumnHeadersHeight = 34
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            .RowTemplate.Height = 22
            .DefaultCellStyle.Font = New Font("Cairo", 7.6!, FontStyle.Regular)
            .DefaultCellStyle.WrapMode = DataGridViewTriState.False
            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            .RowsDefaultCellStyle.BackColor = Color.White
            .AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(247, 249, 252)
            .DefaultCellStyle.SelectionBackColor = Color.FromArgb(24, 119, 242)
            .DefaultCellStyle.SelectionForeColor = Color.White
            .GridColor = Color.FromArgb(210, 215, 225)

            .Columns("SelectDevice").HeaderText = "تحديد"
            .Columns("SelectDevice").FillWeight = 8
            .Columns("DeviceID").Visible = False
            .Columns("DeviceName").HeaderText = "اسم الجهاز"
            .Columns("DeviceName").FillWeight = 22
            .Columns("IPAddress").HeaderText = "العنوان"
            .Columns("IPAddress").FillWeight = 18
            .Columns("PortNumber").HeaderText = "المنفذ"
            .Columns("PortNumber").FillWeight = 10
            .Columns("MachineNumber").Visible = False
            .Columns("ConnectionStatus").HeaderText = "حالة الاتصال"
            .Columns("ConnectionStatus").FillWeight = 18
            .Columns("DeviceUserCount").HeaderText = "المستخدمون"
            .Columns("DeviceUserCount").FillWeight = 12

            ' Sorting is turned off on every column, so rows stay in the query's DeviceName order,
            ' and only SelectDevice remains editable.
            For Each col As DataGridViewColumn In .Columns
                col.SortMode = DataGridViewColumnSortMode.NotSortable
                col.Resizable = DataGridViewTriState.False
                If col.Name <> "SelectDevice" Then col.ReadOnly = True
            Next
        End With

        ' This runs last and replaces the header height of 34 and row height of 22 set above with
        ' 27 and 21.
        ApplyFpSyncGridHeaderStyle(dgvFpSyncDevices, 27, 21)
    End Sub

    ' ===== تحميل الطلاب والبصمات في WinForms =====
    Private Sub LoadFpSyncStudents()
        ' Unlike the device loader, this returns quietly if the grid has not been created.
        If dgvFpSyncStudents Is Nothing Then Return

        Dim dt As New DataTable()
        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()
                ' عدد البصمات المنفذة على DRAVOVO لكل طالب - يُظهر في عمود "بصمات DRAVOVO"
                Dim sql As String = _
                    "SELECT " & _
                    " C.ContactID, " & _
                    " ISNULL(C.NationalID, N'') AS NationalID, " & _
                    " ISNULL(C.FullName, N'') AS StudentName, " & _
                    " ISNULL(C.GradeName, N'') AS GradeName, " & _
                    " ISNULL(C.ClassName, N'') AS ClassName, " & _
                    " COUNT(DISTINCT SF.FingerIndex) AS FingerprintCount " & _
                    "FROM WhatsAppContacts C " & _
                    "LEFT JOIN StudentFingerprints SF ON SF.ContactID = C.ContactID AND ISNULL(SF.IsActive, 1) = 1 AND SF.TemplateData IS NOT NULL " & _
                    "WHERE ISNULL(C.IsActive, 1) = 1 " & _
                    "GROUP BY C.ContactID, C.NationalID, C.FullName, C.GradeName, C.ClassName " & _
                    "ORDER BY C.FullName"
                ' The LEFT JOIN keeps students without templates, and COUNT(DISTINCT
                ' SF.FingerIndex) ignores the NULLs it produces, so they show 0; a finger stored
                ' twice with active templates still counts once.
                Using cmd As New SqlCommand(sql, conn)
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                End Using
            End Using

            ' The extra columns are added after Fill so they do not clash with the adapter's
            ' schema; SetOrdinal(0) moves the check column to the front.
            dt.Columns.Add("SelectStudent", GetType(Boolean))
            dt.Columns("SelectStudent").SetOrdinal(0)
            dt.Columns.Add("DevicesFound", GetType(String))
            dt.Columns.Add("ReviewStatus", GetType(String))
            ' New columns hold DBNull until this loop sets them, and the check-reading code treats
            ' DBNull as unticked.
            For Each row As DataRow In dt.Rows
                row("SelectStudent") = False
                row("DevicesFound") = "-"
                row("ReviewStatus") = "لم تتم المراجعة"
            Next

            ' Binding to DefaultView lets RowFilter hide rows in the grid while the table still
            ' holds every student.
            fpSyncStudentsTable = dt
            dgvFpSyncStudents.DataSource = fpSyncStudentsTable.DefaultView
            ConfigureFpSyncStudentsGrid()
            ' An empty search clears any filter, and the call also refreshes the summary and
            ' header style for the new table.
            ApplyFpSyncStudentSearchFilter("")
            UpdateFpSyncSummary()
        Catch ex As Exception
            ' On any failure the user sees the error, and the field and grid keep whatever they
            ' held before.
            AppMsg.Error("تعذر تحميل الطلاب والبصمات:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ' ===== تطبيق البحث على جدول الطلاب =====
    Private Sub ApplyFpSyncStudentSearchFilter(searchText As String)
        If fpSyncStudentsTable Is Nothing Then Return

        Try
            ' If(searchText, "") turns Nothing into an empty string before Trim, so a null search
            ' clears the filter.
            Dim filterText As String = If(searchText, "").Trim()
            If filterText = "" Then
                fpSyncStudentsTable.DefaultView.RowFilter = ""
            Else
                ' Single quotes are doubled so the text cannot end the quoted LIKE pattern; "["
                ' must be escaped before "%" and "*", because those steps add brackets that would
                ' otherwise be escaped again, turning "[%]" into "[[]%]".
                filterText = filterText.Replace("'", "''")
                filterText = filterText.Replace("[", "[[]")
                filterText = filterText.Replace("%", "[%]")
                filterText = filterText.Replace("*", "[*]")
                ' The text is matched anywhere in the name or national ID: a search for 50%
                ' becomes StudentName LIKE '%50[%]%' OR NationalID LIKE '%50[%]%'.
                fpSyncStudentsTable.DefaultView.RowFilter = "StudentName LIKE '%" & filterText & "%' OR NationalID LIKE '%" & filterText & "%'"
            End If

            ' The summary counts ticks from the whole table, so ticked students hidden by the
            ' filter are still counted.
            dgvFpSyncStudents.ClearSelection()
            UpdateFpSyncSummary()
            ApplyFpSyncGridHeaderStyle(dgvFpSyncStudents, 30, 20)
            dgvFpSyncStudents.Invalidate()
            dgvFpSyncStudents.Refresh()
        Catch ex As Exception
            ' If the filter expression is rejected, the filter is cleared and every row is shown
            ' again.
            fpSyncStudentsTable.DefaultView.RowFilter = ""
        End Try
    End Sub

    ''' <summary>
    ''' Sets every table row, including rows hidden by the current search, unlike SetFpSyncChecks,
    ''' which only touches rows present in the grid.
    ''' </summary>
    Private Sub SetAllFpSyncStudentChecks(checkedValue As Boolean)
        If fpSyncStudentsTable Is Nothing Then Return

        For Each row As DataRow In fpSyncStudentsTable.Rows
            row("SelectStudent") = checkedValue
        Next

        If dgvFpSyncStudents IsNot Nothing Then
            ' EndEdit closes any cell still being edited, and Refresh redraws the changed check
            ' boxes.
            dgvFpSyncStudents.EndEdit()
            dgvFpSyncStudents.Refresh()
        End If
        UpdateFpSyncSummary()
    End Sub

    Private Sub ConfigureFpSyncStudentsGrid()
        If dgvFpSyncStudents Is Nothing OrElse dgvFpSyncStudents.IsDisposed Then Return

        With dgvFpSyncStudents
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToResizeRows = False
            .AllowUserToResizeColumns = False
            .RowHeadersVisible = False
            .ReadOnly = False
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .ColumnHeadersHeight = 30
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            .RowTemplate.Height = 20
            .DefaultCellStyle.Font = New Font("Cairo", 7.0!, FontStyle.Regular)
            .DefaultCellStyle.WrapMode = DataGridViewTriState.False
            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            .RowsDefaultCellStyle.BackColor = Color.White
            .AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(247, 249, 252)
            .DefaultCellStyle.SelectionBackColor = Color.FromArgb(24, 119, 242)
            .DefaultCellStyle.SelectionForeColor = Color.White
            .GridColor = Color.FromArgb(210, 215, 225)

            .Columns("SelectStudent").HeaderText = "تحديد"
            .Columns("SelectStudent").FillWeight = 6
            .Columns("ContactID").Visible = False
            .Columns("NationalID").HeaderText = "رقم الهوية"
            .Columns("NationalID").FillWeight = 13
            .Columns("StudentName").HeaderText = "اسم الطالب"
            .Columns("StudentName").FillWeight = 22
            .Columns("GradeName").HeaderText = "الصف"
            .Columns("GradeName").FillWeight = 11
            .Columns("ClassName").HeaderText = "الفصل"
            .Columns("ClassName").FillWeight = 10
            .Columns("FingerprintCount").HeaderText = "بصمات DRAVOVO"
            .Columns("FingerprintCount").FillWeight = 9
            .Columns("DevicesFound").HeaderText = "وجوده بالأجهزة"
            .Columns("DevicesFound").FillWeight = 10
            .Columns("ReviewStatus").HeaderText = "نتيجة المراجعة"
            .Columns("ReviewStatus").FillWeight = 30

            ' Columns are never squeezed below these minimums, which together need
            ' 46+98+175+95+82+88+92+205 = 881 pixels.
            .Columns("SelectStudent").MinimumWidth = 46
            .Columns("NationalID").MinimumWidth = 98
            .Columns("StudentName").MinimumWidth = 175
            .Columns("GradeName").MinimumWidth = 95
            .Columns("ClassName").MinimumWidth = 82
            .Columns("FingerprintCount").MinimumWidth = 88
            .Columns("DevicesFound").MinimumWidth = 92
            .Columns("ReviewStatus").MinimumWidth = 205

            For Each col As DataGridViewColumn In .Columns
                col.SortMode = DataGridViewColumnSortMode.NotSortable
                col.Resizable = DataGridViewTriState.False
                If col.Name <> "SelectStudent" Then col.ReadOnly = True
            Next
        End With

        ' The same 30 and 20 set above are passed here, so this grid's heights stay as configured.
        ApplyFpSyncGridHeaderStyle(dgvFpSyncStudents, 30, 20)
    End Sub

    ' تنسيق ثابت للهيدر والصفوف
    Private Sub ApplyFpSyncGridHeaderStyle(grid As DataGridView, headerHeight As Integer, rowHeight As Integer)
        If grid Is Nothing OrElse grid.IsDisposed Then Return

        ' Custom header colours only take effect when header visual styles are turned off.
        grid.EnableHeadersVisualStyles = False
        grid.ColumnHeadersHeight = headerHeight
        grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single

        With grid
            .ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(35, 45, 65)
            .ColumnHeadersDefaultCellStyle.ForeColor = Color.White
            .ColumnHeadersDefaultCellStyle.SelectionBackColor = Color.FromArgb(35, 45, 65)
            .ColumnHeadersDefaultCellStyle.SelectionForeColor = Color.White
            .ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 7.8!, FontStyle.Bold)
            .ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            .ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
            .RowTemplate.Height = rowHeight
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None

            ' Each header cell gets its own style as well as the grid default, so any per-column
            ' header style set earlier is overwritten.
            For Each col As DataGridViewColumn In .Columns
                col.HeaderCell.Style.BackColor = Color.FromArgb(35, 45, 65)
                col.HeaderCell.Style.ForeColor = Color.White
                col.HeaderCell.Style.SelectionBackColor = Color.FromArgb(35, 45, 65)
                col.HeaderCell.Style.SelectionForeColor = Color.White
                col.HeaderCell.Style.Font = New Font("Cairo", 7.8!, FontStyle.Bold)
                col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            Next

            ' RowTemplate.Height only affects rows created later, so rows already in the grid are
            ' resized here one by one.
            For Each row As DataGridViewRow In .Rows
                If Not row.IsNewRow Then
                    row.Height = rowHeight
                    row.Resizable = DataGridViewTriState.False
                End If
            Next

            .Invalidate()
        End With
    End Sub

    ''' <summary>
    ''' Writes go through the grid's rows; with the student grid bound to a filtered view, only
    ''' visible students change. A missing column makes the call do nothing.
    ''' </summary>
    Private Sub SetFpSyncChecks(grid As DataGridView, columnName As String, checkedValue As Boolean)
        If grid Is Nothing OrElse grid.IsDisposed OrElse Not grid.Columns.Contains(columnName) Then Return
        For Each row As DataGridViewRow In grid.Rows
            If Not row.IsNewRow Then row.Cells(columnName).Value = checkedValue
        Next
        grid.EndEdit()
        grid.Invalidate()
        UpdateFpSyncSummary()
    End Sub

    ''' <summary>
    ''' Unticks all rows when every row is ticked, otherwise ticks all: with three rows and two
    ''' ticked, the loop stops at the first unticked row, allChecked is False, and all three become
    ''' ticked. An empty grid is left alone.
    ''' </summary>
    Private Sub ToggleFpSyncChecks(grid As DataGridView, columnName As String)
        Dim allChecked As Boolean = True
        Dim hasRows As Boolean = False
        For Each row As DataGridViewRow In grid.Rows
            If row.IsNewRow Then Continue For
            hasRows = True
            If Not IsFpSyncChecked(row, columnName) Then
                allChecked = False
                Exit For
            End If
        Next
        If hasRows Then SetFpSyncChecks(grid, columnName, Not allChecked)
    End Sub

    ''' <summary>
    ''' A missing column, Nothing or DBNull counts as unticked; otherwise the value's text is
    ''' parsed, so only "True" or "False" (in any case) give a result and any other text reads as
    ''' False.
    ''' </summary>
    Private Function IsFpSyncChecked(row As DataGridViewRow, columnName As String) As Boolean
        If row Is Nothing OrElse row.DataGridView Is Nothing OrElse row.DataGridView.IsDisposed OrElse Not row.DataGridView.Columns.Contains(columnName) Then Return False
        If row.Cells(columnName).Value Is Nothing OrElse IsDBNull(row.Cells(columnName).Value) Then Return False
        Dim checked As Boolean = False
        Boolean.TryParse(row.Cells(columnName).Value.ToString(), checked)
        Return checked
    End Function

    Private Function GetSelectedFpSyncDevices() As List(Of StudentFingerprintDeviceItem)
        Dim devices As New List(Of StudentFingerprintDeviceItem)()
        ' EndEdit commits a check box the user has just clicked, which would otherwise not yet be
        ' in the cell value.
        dgvFpSyncDevices.EndEdit()
        For Each row As DataGridViewRow In dgvFpSyncDevices.Rows
            If row.IsNewRow OrElse Not IsFpSyncChecked(row, "SelectDevice") Then Continue For
            Dim device As New StudentFingerprintDeviceItem()
            ' The hidden DeviceID and MachineNumber columns are still in the grid, so their values
            ' can be read here.
            device.DeviceID = Convert.ToInt32(row.Cells("DeviceID").Value)
            device.DeviceName = Convert.ToString(row.Cells("DeviceName").Value)
            device.Address = Convert.ToString(row.Cells("IPAddress").Value)
            device.Port = Convert.ToInt32(row.Cells("PortNumber").Value)
            device.MachineNumber = Convert.ToInt32(row.Cells("MachineNumber").Value)
            devices.Add(device)
        Next
        Return devices
    End Function

    Private Function GetSelectedFpSyncStudents() As List(Of FpSyncStudent)
        Dim students As New List(Of FpSyncStudent)()
        If dgvFpSyncStudents IsNot Nothing Then dgvFpSyncStudents.EndEdit()

        If fpSyncStudentsTable Is Nothing Then Return students

        ' Reads the table rather than the grid, so students ticked and then hidden by a search are
        ' still returned.
        For Each row As DataRow In fpSyncStudentsTable.Rows
            Dim isChecked As Boolean = False
            If row("SelectStudent") IsNot Nothing AndAlso Not IsDBNull(row("SelectStudent")) Then
                Boolean.TryParse(row("SelectStudent").ToString(), isChecked)
            End If

            If isChecked Then
                Dim student As New FpSyncStudent()
                student.ContactID = Convert.ToInt32(row("ContactID"))
                ' The query's ISNULL gives empty strings instead of DBNull, so Convert.ToString
                ' and Trim always have text to work on.
                student.NationalID = Convert.ToString(row("NationalID")).Trim()
                student.StudentName = Convert.ToString(row("StudentName")).Trim()
                students.Add(student)
            End If
        Next

        Return students
    End Function

    Private Sub UpdateFpSyncSummary()
        If lblFpSyncSummary Is Nothing OrElse lblFpSyncSummary.IsDisposed Then Return

        Dim selectedDevices As Integer = 0
        ' The connected count is every cached connection, whether or not its device is currently
        ' ticked.
        Dim connectedDevices As Integer = fpSyncConnections.Count
        Dim selectedStudents As Integer = 0
        Dim totalStudents As Integer = 0

        If dgvFpSyncDevices IsNot Nothing AndAlso Not dgvFpSyncDevices.IsDisposed Then
            For Each row As DataGridViewRow In dgvFpSyncDevices.Rows
                If row.IsNewRow Then Continue For
                If IsFpSyncChecked(row, "SelectDevice") Then selectedDevices += 1
            Next
        End If

        If fpSyncStudentsTable IsNot Nothing Then
            totalStudents = fpSyncStudentsTable.Rows.Count
            For Each row As DataRow In fpSyncStudentsTable.Rows
                Dim isChecked As Boolean = False
                If row("SelectStudent") IsNot Nothing AndAlso Not IsDBNull(row("SelectStudent")) Then Boolean.TryParse(row("SelectStudent").ToString(), isChecked)
                If isChecked Then selectedStudents += 1
            Next
        End If

        ' With 2 devices ticked, 1 connected and 5 of 120 students ticked, the label reads the
        ' four counts in that order, separated by vertical bars.
        lblFpSyncSummary.Text = "الأجهزة المحددة: " & selectedDevices.ToString() & "   |   الأجهزة المتصلة: " & connectedDevices.ToString() & "   |   الطلاب المحددون: " & selectedStudents.ToString() & " من " & totalStudents.ToString()
    End Sub

    ''' <summary>
    ''' Returns how many ticked devices are connected once the loop ends, counting reused cached
    ''' connections; it returns 0 without trying when another run is busy or nothing is ticked.
    ''' </summary>
    Private Function ConnectSelectedFpSyncDevices(showMessage As Boolean, Optional playThankYouVoice As Boolean = True, Optional ignoreErrors As Boolean = False) As Integer
        If fpSyncOperationBusy Then
            If showMessage Then AppMsg.Warning("توجد عملية أخرى قيد التنفيذ")
            Return 0
        End If

        Dim selectedDevices As List(Of StudentFingerprintDeviceItem) = GetSelectedFpSyncDevices()
        If selectedDevices.Count = 0 Then
            If showMessage Then AppMsg.Warning("حدد جهازًا واحدًا على الأقل")
            Return 0
        End If

        Dim connectedCount As Integer = 0
        Dim failedCount As Integer = 0
        fpSyncOperationBusy = True
        ' Cursor.Current shows a wait cursor while the loop runs; the Finally block restores it.
        Cursor.Current = Cursors.WaitCursor

        Try
            For Each device As StudentFingerprintDeviceItem In selectedDevices
                ' The grid row is found by DeviceID and can be Nothing, so every cell write below
                ' checks it first.
                Dim row As DataGridViewRow = FindFpSyncDeviceRow(device.DeviceID)
                ' A device already in fpSyncConnections is counted as connected without
                ' reconnecting, and its user count is not refreshed. Voice 0 plays here
                ' only when playThankYouVoice is set, and a voice failure is ignored.
                If fpSyncConnections.ContainsKey(device.DeviceID) Then
                    connectedCount += 1
                    If row IsNot Nothing Then row.Cells("ConnectionStatus").Value = "متصل"
                    Try
                        If playThankYouVoice Then fpSyncConnections(device.DeviceID).PlayVoiceByIndex(0)
                        Continue For
                    Catch
                        Continue For
                    End Try
                End If

                ' A fresh CZKEM object is created for each device without a cached connection.
                Dim axDevice As zkemkeeper.CZKEM = New zkemkeeper.CZKEM()
                Dim connected As Boolean = False
                Try
                    ' An exception from Connect_Net is treated as a failed connection, so one bad
                    ' device does not stop the loop.
                    connected = axDevice.Connect_Net(device.Address, device.Port)
                Catch
                    connected = False
                End Try

                If connected Then
                    ' Only successful connections are cached; the ContainsKey check above relies
                    ' on this to reuse them on the next call.
                    fpSyncConnections.Add(device.DeviceID, axDevice)
                    connectedCount += 1
                    If row IsNot Nothing Then
                        row.Cells("ConnectionStatus").Value = "متصل"
                        ' The user count is read once, when the connection is first made, using
                        ' the device's machine number.
                        row.Cells("DeviceUserCount").Value = CountFpSyncDeviceUsers(axDevice, device.MachineNumber)
                        ' تلوين حالة الاتصال باللون الأخضر
                        row.Cells("ConnectionStatus").Style.ForeColor = Color.FromArgb(46, 125, 50)
                        row.Cells("ConnectionStatus").Style.Font = New Font("Cairo", 8, FontStyle.Bold)
                    End If
                    ' تشغيل الصوت عند الاتصال
                    If playThankYouVoice Then
                        Try
                            axDevice.PlayVoiceByIndex(0)
                        Catch
                        End Try
                    End If
                Else
                    ' A failed device is shown in red; only the text colour changes, the font is
                    ' left as it is.
                    failedCount += 1
                    If row IsNot Nothing Then
                        row.Cells("ConnectionStatus").Value = "فشل الاتصال"
                        row.Cells("ConnectionStatus").Style.ForeColor = Color.FromArgb(210, 55, 65)
                    End If
                    Try
                        ' The unconnected object is disconnected anyway, and any error from doing
                        ' so is swallowed.
                        axDevice.Disconnect()
                    Catch
                    End Try
                End If
            Next

            If showMessage Then
                ' With 2 of 3 devices connected the message says so, adds one failure, and is
                ' shown as a success; it is shown as an error only when none connected.
                Dim msg As String = "تم الاتصال بـ " & connectedCount.ToString() & " من " & selectedDevices.Count.ToString() & " أجهزة"
                If failedCount > 0 Then msg &= vbCrLf & "فشل الاتصال: " & failedCount.ToString()
                If connectedCount > 0 Then AppMsg.Success(msg) Else AppMsg.[Error](msg)
            End If

        Catch ex As Exception
            ' An unexpected error is shown only when messages are on and errors are not ignored;
            ' the count reached so far is still returned.
            If showMessage AndAlso Not ignoreErrors Then AppMsg.[Error]("حدث خطأ أثناء الاتصال بأجهزة البصمة:" & vbCrLf & ex.Message)
        Finally
            ' The busy flag is cleared in Finally, so an exception cannot leave later runs
            ' blocked.
            fpSyncOperationBusy = False
            Cursor.Current = Cursors.Default
            UpdateFpSyncSummary()
        End Try

        Return connectedCount

    End Function

End Class
