' Runs the student-fingerprint screen of the main form. It fills the grade, class and device combo
' boxes from the database. It loads one grid row per active contact, showing the fingerprint count
' and identity status for the selected device. It keeps the send and action buttons in step with
' the selection. Filter and device changes flow through their handlers into
' LoadStudentFingerprintsGrid, which replaces the grid's DataSource and then calls
' ConfigureStudentFingerprintsGrid. The shared studentFingerprintLoadingFilters flag mutes the
' filter handlers while combos are refilled in code. Selection and device handlers clear the
' shared selectedStudentFingerprint* and studentFingerprintSent* fields before recomputing them,
' so button-state methods read values for the current row and device.
Imports System.Data.SqlClient
Imports zkemkeeper

Partial Public Class FrmMain
    Inherits Form


    ''' <summary>
    ''' Rebuilds the grade list and then the dependent class list. The loading flag stays raised for
    ''' the whole refill, so the SelectedIndexChanged events fired here do not reload the grid. Any
    ''' error, including one from the class load, is reported through AppMsg, and Finally lowers the
    ''' flag.
    ''' </summary>
    Private Sub LoadStudentFingerprintFilterLists()
        ' Both combos are needed because the class list is rebuilt at the end; if either is
        ' missing, nothing is loaded.
        If cmbStudentFingerprintGradeFilter Is Nothing OrElse
       cmbStudentFingerprintClassFilter Is Nothing Then
            Return
        End If

        studentFingerprintLoadingFilters = True

        Try
            cmbStudentFingerprintGradeFilter.Items.Clear()
            ' Index 0 is the placeholder. GetStudentFingerprintGradeFilter turns it back into an
            ' empty string, which the queries read as "no grade filter".
            cmbStudentFingerprintGradeFilter.Items.Add("كل الصفوف")

            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()

                ' NULL and blank grades are dropped, so the placeholder is the only empty choice.
                ' A contact with NULL IsActive counts as active, as in every query in this file.
                Dim gradeSql As String =
                "SELECT DISTINCT ISNULL(GradeName, N'') AS GradeName " &
                "FROM WhatsAppContacts " &
                "WHERE ISNULL(IsActive, 1) = 1 " &
                "AND ISNULL(GradeName, N'') <> N'' " &
                "ORDER BY GradeName"

                Using cmd As New SqlCommand(gradeSql, conn)
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            cmbStudentFingerprintGradeFilter.Items.Add(dr("GradeName").ToString())
                        End While
                    End Using
                End Using
            End Using

            ' Choosing the placeholder raises SelectedIndexChanged, but the handler returns at
            ' once because the flag is set.
            cmbStudentFingerprintGradeFilter.SelectedIndex = 0
            ' Runs while the flag is still True. The callee saves and restores that value, so
            ' suppression lasts until this method's Finally.
            LoadStudentFingerprintClassFilter()

        Catch ex As Exception
            AppMsg.Error("تعذر تحميل فلاتر الطلاب:" & vbCrLf & ex.Message)
        Finally
            studentFingerprintLoadingFilters = False
        End Try
    End Sub

    ''' <summary>
    ''' Refills the class list with the classes of the selected grade. It restores the earlier flag
    ''' value instead of forcing False, so a nested call does not end the outer method's suppression
    ''' early. There is no Catch, so database errors reach the caller; both callers wrap it in Try.
    ''' </summary>
    Private Sub LoadStudentFingerprintClassFilter()
        If cmbStudentFingerprintClassFilter Is Nothing Then
            Return
        End If

        Dim oldLoading As Boolean = studentFingerprintLoadingFilters
        studentFingerprintLoadingFilters = True

        Try
            cmbStudentFingerprintClassFilter.Items.Clear()
            cmbStudentFingerprintClassFilter.Items.Add("كل الفصول")

            ' An empty grade makes the @GradeName = N'' branch true and lists every class.
            ' Choosing grade "A" returns only classes whose contacts are in grade "A".
            Dim selectedGrade As String = GetStudentFingerprintGradeFilter()

            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()

                Dim classSql As String =
                "SELECT DISTINCT ISNULL(ClassName, N'') AS ClassName " &
                "FROM WhatsAppContacts " &
                "WHERE ISNULL(IsActive, 1) = 1 " &
                "AND ISNULL(ClassName, N'') <> N'' " &
                "AND (@GradeName = N'' OR ISNULL(GradeName, N'') = @GradeName) " &
                "ORDER BY ClassName"

                Using cmd As New SqlCommand(classSql, conn)
                    cmd.Parameters.AddWithValue("@GradeName", selectedGrade)

                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            cmbStudentFingerprintClassFilter.Items.Add(dr("ClassName").ToString())
                        End While
                    End Using
                End Using
            End Using

            ' Always resets to the placeholder, so a previously chosen class is dropped even if it
            ' is still in the new list.
            cmbStudentFingerprintClassFilter.SelectedIndex = 0

        Finally
            studentFingerprintLoadingFilters = oldLoading
        End Try
    End Sub

    ''' <summary>
    ''' Returns the grade text. It returns an empty string when there is no combo, no selection, or
    ''' the placeholder is chosen; empty is the "all grades" value the SQL expects.
    ''' </summary>
    Private Function GetStudentFingerprintGradeFilter() As String
        If cmbStudentFingerprintGradeFilter Is Nothing OrElse
       cmbStudentFingerprintGradeFilter.SelectedItem Is Nothing Then
            Return ""
        End If

        Dim selected As String = cmbStudentFingerprintGradeFilter.SelectedItem.ToString()

        If selected = "كل الصفوف" Then
            Return ""
        End If

        Return selected
    End Function

    ''' <summary>
    ''' Same rule as the grade filter: missing combo, no selection or the placeholder give an empty
    ''' string, meaning no class filter.
    ''' </summary>
    Private Function GetStudentFingerprintClassFilter() As String
        If cmbStudentFingerprintClassFilter Is Nothing OrElse
       cmbStudentFingerprintClassFilter.SelectedItem Is Nothing Then
            Return ""
        End If

        Dim selected As String = cmbStudentFingerprintClassFilter.SelectedItem.ToString()

        If selected = "كل الفصول" Then
            Return ""
        End If

        Return selected
    End Function

    ''' <summary>
    ''' Maps the status combo's display text to the codes tested in the grid query's HAVING clause.
    ''' Any other text, such as an "all" entry, gives an empty string and turns the status filter
    ''' off.
    ''' </summary>
    Private Function GetStudentFingerprintStatusFilter() As String
        If cmbStudentFingerprintStatusFilter Is Nothing OrElse
       cmbStudentFingerprintStatusFilter.SelectedItem Is Nothing Then
            Return ""
        End If

        Dim selected As String = cmbStudentFingerprintStatusFilter.SelectedItem.ToString()

        Select Case selected
            Case "تم الإرسال"
                Return "SENT"

            Case "لم يرسل"
                Return "NOT_SENT"

            Case "لديه بصمة"
                Return "HAS_FP"

            Case "بدون بصمة"
                Return "NO_FP"

            Case Else
                Return ""
        End Select
    End Function


    ''' <summary>
    ''' A grade change first rebuilds the class list for the new grade, which resets the class to
    ''' the placeholder, and then reloads the grid. Both steps are skipped while lists are being
    ''' filled in code.
    ''' </summary>
    Private Sub cmbStudentFingerprintGradeFilter_SelectedIndexChanged(sender As Object, e As EventArgs)
        If studentFingerprintLoadingFilters Then Return

        Try
            LoadStudentFingerprintClassFilter()
            LoadStudentFingerprintsGrid(GetStudentFingerprintSearchText())
        Catch ex As Exception
            AppMsg.Error("تعذر تحميل فلاتر الطلاب:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the grid with the current filters and search text unless the filter lists are being
    ''' refilled in code.
    ''' </summary>
    Private Sub StudentFingerprintFilter_SelectedIndexChanged(sender As Object, e As EventArgs)
        If studentFingerprintLoadingFilters Then Return

        LoadStudentFingerprintsGrid(GetStudentFingerprintSearchText())
    End Sub

    ''' <summary>
    ''' Fills the device combo with StudentFingerprintDeviceItem objects for active
    ''' FingerprintDevices rows, sorted by name. The list is cleared before Try, so a failed query
    ''' leaves the combo empty. A NULL PortNumber, MachineNumber or DeviceID makes Convert.ToInt32
    ''' throw, which stops the loop and shows the error.
    ''' </summary>
    Private Sub LoadStudentFingerprintDevices()
        If cmbStudentFingerprintDevice Is Nothing Then Return

        cmbStudentFingerprintDevice.Items.Clear()

        Try
            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()

                Dim sql As String =
                "SELECT DeviceID, DeviceName, IPAddress, PortNumber, MachineNumber
FROM FingerprintDevices
WHERE ISNULL(IsActive, 1) = 1
ORDER BY DeviceName"

                Using cmd As New SqlCommand(sql, conn)
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            Dim item As New StudentFingerprintDeviceItem()
                            item.DeviceID = Convert.ToInt32(dr("DeviceID"))
                            item.DeviceName = dr("DeviceName").ToString()
                            item.Address = dr("IPAddress").ToString()
                            item.Port = Convert.ToInt32(dr("PortNumber"))
                            item.MachineNumber = Convert.ToInt32(dr("MachineNumber"))

                            cmbStudentFingerprintDevice.Items.Add(item)
                        End While
                    End Using
                End Using
            End Using

        Catch ex As Exception
            AppMsg.Error("تعذر تحميل أجهزة البصمة:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when no device is chosen; TryCast also gives Nothing if the selected item is
    ''' not a StudentFingerprintDeviceItem.
    ''' </summary>
    Private Function GetSelectedStudentFingerprintDevice() As StudentFingerprintDeviceItem
        If cmbStudentFingerprintDevice Is Nothing OrElse
       cmbStudentFingerprintDevice.SelectedItem Is Nothing Then
            Return Nothing
        End If

        Return TryCast(cmbStudentFingerprintDevice.SelectedItem, StudentFingerprintDeviceItem)
    End Function


    ''' <summary>
    ''' The "identity sent" state and fingerprint count belong to one device, so they are cleared
    ''' before anything else when the device changes.
    ''' </summary>
    Private Sub cmbStudentFingerprintDevice_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim selectedDevice As StudentFingerprintDeviceItem = GetSelectedStudentFingerprintDevice()

        studentFingerprintSentNationalId = ""
        studentFingerprintSentDeviceId = 0
        selectedStudentFingerprintIdentitySent = False
        selectedStudentFingerprintCount = 0

        ' With no device, the connect button is turned off and the grid reloads with device id 0.
        If selectedDevice Is Nothing Then
            SetStudentFingerprintConnectButtonState(False)
            UpdateStudentFingerprintSendButtonState()
            UpdateStudentFingerprintActionButtonState()
            LoadStudentFingerprintsGrid(GetStudentFingerprintSearchText())
            Return
        End If

        ' The SDK session is tied to one device id. Switching to another device closes it and
        ' marks the label as disconnected. Sending stays disabled until a reconnect, because
        ' isDeviceReady compares studentFingerprintConnectedDeviceId with the selected id.
        If studentFingerprintConnectedDeviceId <> selectedDevice.DeviceID Then
            If fingerprintSdkConnected Then
                DisconnectFingerprintDevice()
            End If

            studentFingerprintConnectedDeviceId = 0

            If lblStudentFingerprintConnection IsNot Nothing Then
                lblStudentFingerprintConnection.Text = "● غير متصل"
                lblStudentFingerprintConnection.ForeColor = Color.FromArgb(210, 55, 65)
            End If

            SetStudentFingerprintConnectButtonState(False)
        End If

        ' Button states are refreshed after the reset, so they reflect the new device before the
        ' grid reloads.
        UpdateStudentFingerprintSendButtonState()
        UpdateStudentFingerprintActionButtonState()
        UpdateStudentFingerprintUsbButtonState()

        LoadStudentFingerprintsGrid(GetStudentFingerprintSearchText())
    End Sub

    ''' <summary>
    ''' Loads the grid for the selected device and the current grade, class, status and search
    ''' filters. With no device the id is 0, so the joins only match rows stored with DeviceID 0.
    ''' Errors are shown through AppMsg and leave the previous grid contents in place.
    ''' </summary>
    Private Sub LoadStudentFingerprintsGrid(Optional searchText As String = "")
        If dgvStudentFingerprints Is Nothing Then Return

        Dim selectedDeviceID As Integer = 0

        Dim selectedDevice As StudentFingerprintDeviceItem = GetSelectedStudentFingerprintDevice()
        If selectedDevice IsNot Nothing Then
            selectedDeviceID = selectedDevice.DeviceID
        End If

        Dim dt As New DataTable()

        Dim selectedGrade As String = GetStudentFingerprintGradeFilter()
        Dim selectedClass As String = GetStudentFingerprintClassFilter()
        Dim selectedStatus As String = GetStudentFingerprintStatusFilter()

        Try
            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()

                ' Returns one row per active contact. The LEFT JOINs can repeat a contact once per
                ' fingerprint row and device-user row, so COUNT(DISTINCT FingerIndex) counts each
                ' finger slot once. For example, rows for finger 0 twice and finger 3 once give a
                ' count of 2. The status is the sent text when the count is above 0 or an active
                ' device-user row with a NationalID exists. The HAVING clause repeats that
                ' expression because a SELECT alias cannot be used there.
                Dim sql As String =
"SELECT
    C.ContactID,
    ISNULL(C.NationalID, N'') AS NationalID,
    ISNULL(C.FullName, N'') AS StudentName,
    ISNULL(C.GradeName, N'') AS GradeName,
    ISNULL(C.ClassName, N'') AS ClassName,
    COUNT(DISTINCT SF.FingerIndex) AS FingerprintCount,

    CASE 
        WHEN COUNT(DISTINCT SF.FingerIndex) > 0
          OR MAX(CASE 
                    WHEN DU.NationalID IS NOT NULL
                     AND ISNULL(DU.IsActive, 1) = 1
                    THEN 1
                    ELSE 0
                 END) = 1
        THEN N'تم الإرسال'
        ELSE N'لم يرسل'
    END AS IdentityStatus

FROM WhatsAppContacts C

LEFT JOIN StudentFingerprints SF 
       ON SF.ContactID = C.ContactID
      AND SF.DeviceID = @DeviceID
      AND ISNULL(SF.IsActive, 1) = 1

LEFT JOIN StudentFingerprintDeviceUsers DU
       ON DU.ContactID = C.ContactID
      AND DU.DeviceID = @DeviceID
      AND ISNULL(DU.IsActive, 1) = 1

WHERE ISNULL(C.IsActive, 1) = 1
  AND (@GradeName = N'' OR ISNULL(C.GradeName, N'') = @GradeName)
  AND (@ClassName = N'' OR ISNULL(C.ClassName, N'') = @ClassName)
  AND (
        @SearchText = N''
        OR ISNULL(C.FullName, N'') LIKE @SearchLike
        OR ISNULL(C.NationalID, N'') LIKE @SearchLike
      )

GROUP BY
    C.ContactID,
    C.NationalID,
    C.FullName,
    C.GradeName,
    C.ClassName

HAVING
    (@StatusFilter = N''
     OR (@StatusFilter = N'SENT' AND (
            COUNT(DISTINCT SF.FingerIndex) > 0
         OR MAX(CASE 
                   WHEN DU.NationalID IS NOT NULL
                    AND ISNULL(DU.IsActive, 1) = 1
                   THEN 1
                   ELSE 0
                END) = 1
     ))
     OR (@StatusFilter = N'NOT_SENT' AND COUNT(DISTINCT SF.FingerIndex) = 0 AND MAX(CASE 
                   WHEN DU.NationalID IS NOT NULL
                    AND ISNULL(DU.IsActive, 1) = 1
                   THEN 1
                   ELSE 0
                END) = 0)
     OR (@StatusFilter = N'HAS_FP' AND COUNT(DISTINCT SF.FingerIndex) > 0)
     OR (@StatusFilter = N'NO_FP' AND COUNT(DISTINCT SF.FingerIndex) = 0)
    )

ORDER BY C.FullName"

                Using cmd As New SqlCommand(sql, conn)
                    ' The same @DeviceID limits both joins, so the counts and status always refer
                    ' to the chosen device.
                    cmd.Parameters.AddWithValue("@DeviceID", selectedDeviceID)
                    cmd.Parameters.AddWithValue("@GradeName", selectedGrade)
                    cmd.Parameters.AddWithValue("@ClassName", selectedClass)
                    cmd.Parameters.AddWithValue("@StatusFilter", selectedStatus)
                    ' Whitespace-only search text becomes empty and disables the search. Otherwise
                    ' the % wrapping matches the text anywhere in the name or ID; for example,
                    ' "12" matches ID "4412389".
                    cmd.Parameters.AddWithValue("@SearchText", searchText.Trim())
                    cmd.Parameters.AddWithValue("@SearchLike", "%" & searchText.Trim() & "%")

                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                End Using
            End Using

            ' The DataSource is replaced with a new table, so the grid rows are rebuilt. The
            ' checkbox column and styles are then applied again.
            dgvStudentFingerprints.DataSource = dt
            ConfigureStudentFingerprintsGrid()

        Catch ex As Exception
            AppMsg.Error("تعذر تحميل قائمة الطلاب:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after every load and can safely run again. The checkbox column is inserted only if
    ''' absent, and each header, width and style is set only for columns the query returned.
    ''' </summary>
    Private Sub ConfigureStudentFingerprintsGrid()
        If dgvStudentFingerprints Is Nothing Then Return

        With dgvStudentFingerprints
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToResizeRows = False
            .AllowUserToResizeColumns = False
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            .RowHeadersVisible = False
            ' The grid stays editable so the checkbox column can be toggled. The column loop below
            ' makes every other column read-only.
            .ReadOnly = False
            .ColumnHeadersHeight = 36
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            .RowTemplate.Height = 27
            .DefaultCellStyle.Font = New Font("Cairo", 8.5F, FontStyle.Regular)
            .ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 9.0F, FontStyle.Bold)
            .ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

            If Not .Columns.Contains("SelectStudent") Then
                Dim colSelect As New DataGridViewCheckBoxColumn()
                colSelect.Name = "SelectStudent"
                colSelect.HeaderText = "تحديد"
                colSelect.FalseValue = False
                colSelect.TrueValue = True
                colSelect.ThreeState = False
                colSelect.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                colSelect.FillWeight = 8
                colSelect.MinimumWidth = 58
                colSelect.Width = 62
                colSelect.Resizable = DataGridViewTriState.False
                colSelect.SortMode = DataGridViewColumnSortMode.NotSortable
                colSelect.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                ' The checkbox column is inserted at position 0, ahead of the bound columns, and
                ' the next lines keep it first in display order.
                .Columns.Insert(0, colSelect)
            End If

            .Columns("SelectStudent").DisplayIndex = 0
            .Columns("SelectStudent").ReadOnly = False
            ' Freezing keeps the checkbox column visible while scrolling sideways.
            .Columns("SelectStudent").Frozen = True

            ' ContactID is hidden but kept, because the selection handler reads it from the row.
            If .Columns.Contains("ContactID") Then .Columns("ContactID").Visible = False

            If .Columns.Contains("NationalID") Then
                .Columns("NationalID").HeaderText = "رقم الهوية"
                .Columns("NationalID").FillWeight = 22
            End If

            If .Columns.Contains("StudentName") Then
                .Columns("StudentName").HeaderText = "اسم الطالب"
                .Columns("StudentName").FillWeight = 30
            End If

            If .Columns.Contains("GradeName") Then
                .Columns("GradeName").HeaderText = "الصف"
                .Columns("GradeName").FillWeight = 18
            End If

            If .Columns.Contains("ClassName") Then
                .Columns("ClassName").HeaderText = "الفصل"
                .Columns("ClassName").FillWeight = 16
            End If

            If .Columns.Contains("FingerprintCount") Then
                .Columns("FingerprintCount").HeaderText = "عدد البصمات"
                .Columns("FingerprintCount").FillWeight = 13
                .Columns("FingerprintCount").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            End If

            If .Columns.Contains("IdentityStatus") Then
                .Columns("IdentityStatus").HeaderText = "حالة الهوية"
                .Columns("IdentityStatus").FillWeight = 17
                .Columns("IdentityStatus").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            End If

            For Each col As DataGridViewColumn In .Columns
                col.Resizable = DataGridViewTriState.False
                If col.Name <> "SelectStudent" Then col.ReadOnly = True
            Next

            For Each row As DataGridViewRow In .Rows
                row.Height = 27
                row.Resizable = DataGridViewTriState.False
            Next
        End With

        ' Colours each status cell by comparing its text with the literal the SQL produces. If the
        ' SQL text changes, this comparison and the one in SelectionChanged must change with it.
        ' The sent status is shown green and bold; anything else is shown red.
        If dgvStudentFingerprints.Columns.Contains("IdentityStatus") Then
            For Each row As DataGridViewRow In dgvStudentFingerprints.Rows
                If Not row.IsNewRow Then
                    Dim statusText As String = Convert.ToString(row.Cells("IdentityStatus").Value)
                    If statusText = "تم الإرسال" Then
                        row.Cells("IdentityStatus").Style.ForeColor = Color.FromArgb(46, 125, 50)
                        row.Cells("IdentityStatus").Style.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
                    Else
                        row.Cells("IdentityStatus").Style.ForeColor = Color.FromArgb(210, 55, 65)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' A checkbox cell only commits its value when the edit ends. Committing as soon as it is dirty
    ''' lets GetCheckedStudentFingerprintRows see the new value immediately, so the send button
    ''' updates on the click itself.
    ''' </summary>
    Private Sub dgvStudentFingerprints_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs)
        If dgvStudentFingerprints Is Nothing Then Return

        If dgvStudentFingerprints.IsCurrentCellDirty Then
            dgvStudentFingerprints.CommitEdit(DataGridViewDataErrorContexts.Commit)
            UpdateStudentFingerprintSendButtonState()
        End If
    End Sub

    ''' <summary>
    ''' Clicking the checkbox column header toggles all rows. If every row is checked, all are
    ''' cleared; otherwise all are checked. For example, with 3 rows and 2 checked, the click checks
    ''' all 3, and a second click clears them. Clicks on other headers and on an empty grid do
    ''' nothing.
    ''' </summary>
    Private Sub dgvStudentFingerprints_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs)
        If dgvStudentFingerprints Is Nothing Then Return
        If e.ColumnIndex < 0 Then Return
        If dgvStudentFingerprints.Columns(e.ColumnIndex).Name <> "SelectStudent" Then Return

        Dim allChecked As Boolean = True
        Dim hasRows As Boolean = False

        For Each row As DataGridViewRow In dgvStudentFingerprints.Rows
            If row.IsNewRow Then Continue For

            hasRows = True

            Dim cellValue As Boolean = False
            ' A cell never touched holds Nothing or DBNull and counts as unchecked; TryParse
            ' leaves False for any text that is not a Boolean.
            If row.Cells("SelectStudent").Value IsNot Nothing AndAlso Not IsDBNull(row.Cells("SelectStudent").Value) Then
                Boolean.TryParse(row.Cells("SelectStudent").Value.ToString(), cellValue)
            End If

            ' One unchecked row is enough to decide, so the scan stops early.
            If Not cellValue Then
                allChecked = False
                Exit For
            End If
        Next

        If Not hasRows Then Return

        Dim newValue As Boolean = Not allChecked

        For Each row As DataGridViewRow In dgvStudentFingerprints.Rows
            If row.IsNewRow Then Continue For
            row.Cells("SelectStudent").Value = newValue
        Next

        ' Ends any pending cell edit and repaints the column so the new values appear at once.
        dgvStudentFingerprints.EndEdit()
        dgvStudentFingerprints.InvalidateColumn(e.ColumnIndex)
        UpdateStudentFingerprintSendButtonState()
    End Sub


    ''' <summary>
    ''' Clears every selection field first, so an empty selection or a device without a sent
    ''' identity leaves nothing stale for the button-state methods.
    ''' </summary>
    Private Sub dgvStudentFingerprints_SelectionChanged(sender As Object, e As EventArgs)
        selectedStudentFingerprintContactId = 0
        selectedStudentFingerprintNationalId = ""
        selectedStudentFingerprintName = ""
        selectedStudentFingerprintCount = 0
        selectedStudentFingerprintIdentitySent = False

        studentFingerprintSentNationalId = ""
        studentFingerprintSentDeviceId = 0

        If dgvStudentFingerprints Is Nothing OrElse dgvStudentFingerprints.SelectedRows.Count = 0 Then
            If lblStudentFingerprintSelected IsNot Nothing Then
                lblStudentFingerprintSelected.Text = "لم يتم اختيار طالب"
            End If

            UpdateStudentFingerprintSendButtonState()
            UpdateStudentFingerprintActionButtonState()
            UpdateStudentFingerprintUsbButtonState()
            Return
        End If

        ' Only the first selected row is used, even if several rows are selected.
        Dim row As DataGridViewRow = dgvStudentFingerprints.SelectedRows(0)

        If row.IsNewRow Then Return

        ' These cell names are the SQL aliases. Renaming a column in the query breaks these reads.
        selectedStudentFingerprintContactId = Convert.ToInt32(row.Cells("ContactID").Value)
        selectedStudentFingerprintNationalId = Convert.ToString(row.Cells("NationalID").Value).Trim()
        selectedStudentFingerprintName = Convert.ToString(row.Cells("StudentName").Value).Trim()

        ' A missing count stays 0.
        If row.Cells("FingerprintCount").Value IsNot Nothing AndAlso Not IsDBNull(row.Cells("FingerprintCount").Value) Then
            selectedStudentFingerprintCount = Convert.ToInt32(row.Cells("FingerprintCount").Value)
        End If

        Dim identityStatusText As String = ""
        If dgvStudentFingerprints.Columns.Contains("IdentityStatus") Then
            identityStatusText = Convert.ToString(row.Cells("IdentityStatus").Value).Trim()
        End If

        ' Mirrors the SQL rule: the status text or any stored fingerprint marks the identity as
        ' sent on this device.
        selectedStudentFingerprintIdentitySent = (identityStatusText = "تم الإرسال") OrElse selectedStudentFingerprintCount > 0

        Dim selectedDevice As StudentFingerprintDeviceItem = GetSelectedStudentFingerprintDevice()

        ' Records which national ID is known to be on which device, but only when a device is
        ' selected.
        If selectedStudentFingerprintIdentitySent AndAlso selectedDevice IsNot Nothing Then
            studentFingerprintSentNationalId = selectedStudentFingerprintNationalId
            studentFingerprintSentDeviceId = selectedDevice.DeviceID
        End If

        If lblStudentFingerprintSelected IsNot Nothing Then
            Dim statusText As String =
            If(selectedStudentFingerprintIdentitySent,
               "✓ الهوية مرسلة للجهاز",
               "الهوية لم ترسل للجهاز")

            lblStudentFingerprintSelected.Text =
            "الطالب: " & selectedStudentFingerprintName &
            "   |   الهوية: " & selectedStudentFingerprintNationalId &
            "   |   " & statusText &
            "   |   البصمات: " & selectedStudentFingerprintCount.ToString()

            ' Green marks a student whose identity is already on the device; grey marks one still
            ' waiting.
            lblStudentFingerprintSelected.ForeColor =
            If(selectedStudentFingerprintIdentitySent,
               Color.FromArgb(46, 125, 50),
               Color.FromArgb(70, 80, 95))
        End If

        UpdateStudentFingerprintSendButtonState()
        UpdateStudentFingerprintActionButtonState()
        UpdateStudentFingerprintUsbButtonState()
    End Sub
    ''' <summary>
    ''' Send is enabled only when the SDK is connected to the selected device and either every grid
    ''' row is checked or a student with a contact id and national ID is selected. For example, with
    ''' 5 rows and 4 checked, the button works in single-student mode for the selected row. The
    ''' caption shows "send all" for a fully checked grid, "resend identity" for a student already
    ''' sent, and "send ID" otherwise.
    ''' </summary>
    Private Sub UpdateStudentFingerprintSendButtonState()
        If btnStudentFingerprintSend Is Nothing Then Return

        Dim selectedDevice As StudentFingerprintDeviceItem = GetSelectedStudentFingerprintDevice()
        Dim isDeviceReady As Boolean =
        fingerprintSdkConnected AndAlso
        fingerprintSdk IsNot Nothing AndAlso
        selectedDevice IsNot Nothing AndAlso
        studentFingerprintConnectedDeviceId = selectedDevice.DeviceID

        Dim checkedRows As List(Of DataGridViewRow) = GetCheckedStudentFingerprintRows()
        Dim allVisibleRowsChecked As Boolean = AreAllVisibleStudentFingerprintRowsChecked()

        Dim hasSelectedStudent As Boolean =
        selectedStudentFingerprintContactId > 0 AndAlso
        selectedStudentFingerprintNationalId <> ""

        btnStudentFingerprintSend.Enabled = isDeviceReady AndAlso
            (allVisibleRowsChecked OrElse hasSelectedStudent)

        If allVisibleRowsChecked AndAlso checkedRows.Count > 0 Then
            btnStudentFingerprintSend.Text = "إرسال الكل"
        ElseIf selectedStudentFingerprintIdentitySent Then
            btnStudentFingerprintSend.Text = "إعادة إرسال الهوية"
        Else
            btnStudentFingerprintSend.Text = "إرسال رقم الهوية"
        End If

        ' Every path through this method also refreshes the action buttons, so callers that only
        ' change checkboxes keep those buttons in step too.
        UpdateStudentFingerprintActionButtonState()
    End Sub

    ''' <summary>
    ''' Collects rows whose checkbox parses as True, using the same Nothing and DBNull rule as the
    ''' header toggle. It returns an empty list when the grid or the checkbox column is missing.
    ''' </summary>
    Private Function GetCheckedStudentFingerprintRows() As List(Of DataGridViewRow)
        Dim rowsList As New List(Of DataGridViewRow)()

        If dgvStudentFingerprints Is Nothing OrElse Not dgvStudentFingerprints.Columns.Contains("SelectStudent") Then
            Return rowsList
        End If

        For Each row As DataGridViewRow In dgvStudentFingerprints.Rows
            If row.IsNewRow Then Continue For

            Dim isChecked As Boolean = False
            If row.Cells("SelectStudent").Value IsNot Nothing AndAlso Not IsDBNull(row.Cells("SelectStudent").Value) Then
                Boolean.TryParse(row.Cells("SelectStudent").Value.ToString(), isChecked)
            End If

            If isChecked Then
                rowsList.Add(row)
            End If
        Next

        Return rowsList
    End Function

    ''' <summary>
    ''' True only when the grid has at least one row and every one is checked. Every non-new row is
    ''' counted, whether or not it is visible, and an empty grid gives False, so "send all" never
    ''' applies to zero rows.
    ''' </summary>
    Private Function AreAllVisibleStudentFingerprintRowsChecked() As Boolean
        If dgvStudentFingerprints Is Nothing OrElse Not dgvStudentFingerprints.Columns.Contains("SelectStudent") Then
            Return False
        End If

        Dim visibleRowsCount As Integer = 0
        Dim checkedRowsCount As Integer = 0

        For Each row As DataGridViewRow In dgvStudentFingerprints.Rows
            If row.IsNewRow Then Continue For

            visibleRowsCount += 1

            Dim isChecked As Boolean = False
            If row.Cells("SelectStudent").Value IsNot Nothing AndAlso Not IsDBNull(row.Cells("SelectStudent").Value) Then
                Boolean.TryParse(row.Cells("SelectStudent").Value.ToString(), isChecked)
            End If

            If isChecked Then
                checkedRowsCount += 1
            End If
        Next

        Return visibleRowsCount > 0 AndAlso checkedRowsCount = visibleRowsCount
    End Function


End Class
