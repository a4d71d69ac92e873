' A Windows Forms screen on the primary device for reviewing secondary-device approval requests
' held in a central SQL Server database, changing a request's status, and choosing which schools
' an approved device may reach. Refreshing loads every approval row into one shared DataTable. The
' four counters are recounted from that table, and a DataView filtered by the search box and
' status combo becomes the grid's source. The selected row drives the detail label, and its GUID
' feeds the status update and the school editor, each of which opens its own connection and
' transaction. Every action first checks CanManageDevices, and filtering stays inert until a load
' has succeeded.
Imports System.Data.SqlClient

Public Class FrmSecondaryDevicesPreview
    Inherits Form

    Private ReadOnly navy As Color = Color.FromArgb(20, 31, 56)
    Private ReadOnly blue As Color = Color.FromArgb(20, 78, 145)
    Private ReadOnly canvas As Color = Color.FromArgb(245, 248, 252)
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly status As New Label()
    ''' <summary>
    ''' Four labels in a fixed order: pending, approved, rejected, revoked. The constructor's labels
    ''' and colors arrays and the order array in RefreshCounters index them by the same position, so
    ''' all four must stay aligned.
    ''' </summary>
    Private ReadOnly counters() As Label = {New Label(), New Label(), New Label(), New Label()}
    Private ReadOnly searchBox As New TextBox()
    Private ReadOnly stateBox As New ComboBox()
    Private ReadOnly detail As New Label()
    ''' <summary>
    ''' Shared by the loader, RefreshCounters and ApplyFilter. Each load clears and refills it, so
    ''' counters and views built afterwards see the current rows.
    ''' </summary>
    Private ReadOnly table As New DataTable()
    ''' <summary>
    ''' Set only after a successful fill and reset on failure. It gates ApplyFilter, so typing in
    ''' the search box before any load changes nothing.
    ''' </summary>
    Private loaded As Boolean = False
    Private btnApprove As Button
    Private btnReject As Button
    Private btnRevoke As Button
    Private btnSchools As Button

    Public Sub New()
        Text = "إدارة الأجهزة الفرعية"
        ' The form itself lays out left to right; controls that need right-to-left text set it
        ' individually.
        RightToLeft = RightToLeft.No
        RightToLeftLayout = False
        BackColor = canvas
        Font = New Font("Cairo", 9)
        Padding = New Padding(18, 12, 18, 12)

        Dim root As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5, .RightToLeft = RightToLeft.No, .BackColor = canvas}
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 90))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 96))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        Controls.Add(root)

        Dim header As New TableLayoutPanel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .RightToLeft = RightToLeft.No, .ColumnCount = 1, .RowCount = 2, .Padding = New Padding(18, 4, 18, 4)}
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        header.RowStyles.Add(New RowStyle(SizeType.Absolute, 45))
        header.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Dim title As New Label With {.Dock = DockStyle.Fill, .RightToLeft = RightToLeft.No, .Text = "إدارة الأجهزة الفرعية", .TextAlign = ContentAlignment.MiddleRight, .Font = New Font("Cairo", 16, FontStyle.Bold), .ForeColor = navy}
        Dim subtitle As New Label With {.Dock = DockStyle.Fill, .RightToLeft = RightToLeft.No, .TextAlign = ContentAlignment.MiddleRight, .Text = "إدارة طلبات الأجهزة والمدارس المسموحة على الجهاز الرئيسي", .Font = New Font("Cairo", 8.5F), .ForeColor = Color.FromArgb(110, 80, 65)}
        header.Controls.Add(title, 0, 0)
        header.Controls.Add(subtitle, 0, 1)
        root.Controls.Add(header, 0, 0)

        Dim summary As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1, .RightToLeft = RightToLeft.No, .Padding = New Padding(0, 12, 0, 8)}
        ' Four equal 25% columns, one per status card.
        For i = 0 To 3 : summary.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25)) : Next
        Dim labels = New String() {"طلبات معلقة", "أجهزة معتمدة", "أجهزة مرفوضة", "أجهزة موقوفة"}
        Dim colors = New Color() {Color.FromArgb(230, 151, 48), Color.FromArgb(24, 160, 108), Color.FromArgb(205, 70, 73), Color.FromArgb(105, 115, 130)}
        For i = 0 To 3
            Dim card As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Margin = New Padding(4, 0, 4, 0)}
            Dim accent As New Panel With {.Dock = DockStyle.Right, .Width = 5, .BackColor = colors(i)}
            Dim t As New Label With {.Text = labels(i), .Dock = DockStyle.Top, .Height = 31, .RightToLeft = RightToLeft.No, .Font = New Font("Cairo", 8.2F), .ForeColor = Color.FromArgb(90, 101, 116), .TextAlign = ContentAlignment.BottomRight}
            counters(i).Text = "—"
            counters(i).Dock = DockStyle.Fill
            counters(i).Font = New Font("Cairo", 19, FontStyle.Bold)
            counters(i).ForeColor = colors(i)
            counters(i).RightToLeft = RightToLeft.No
            counters(i).TextAlign = ContentAlignment.MiddleRight
            counters(i).Padding = New Padding(0, 0, 12, 0)
            ' Controls added later dock first, so the accent strip takes the right edge, the
            ' caption takes the top, and the Fill counter, added first, gets what remains.
            card.Controls.Add(counters(i)) : card.Controls.Add(t) : card.Controls.Add(accent)
            ' Card i goes into column 3 - i, so pending (i = 0) sits in the rightmost column and
            ' revoked in column 0. This gives right-to-left reading order inside a left-to-right
            ' panel.
            summary.Controls.Add(card, 3 - i, 0)
        Next
        root.Controls.Add(summary, 0, 1)

        ' A RightToLeft flow puts the first-added control, the refresh button, at the right end of
        ' the toolbar.
        Dim toolbar As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .RightToLeft = RightToLeft.No, .WrapContents = False, .Padding = New Padding(0, 7, 0, 0)}
        Dim refreshButton = MakeButton("تحديث الطلبات", blue, Color.White, 135)
        AddHandler refreshButton.Click, AddressOf LoadTestDevices
        searchBox.RightToLeft = RightToLeft.Yes
        searchBox.TextAlign = HorizontalAlignment.Right
        searchBox.Width = 225
        searchBox.Font = New Font("Cairo", 9)
        searchBox.Margin = New Padding(12, 5, 8, 0)
        AddHandler searchBox.TextChanged, AddressOf ApplyFilter
        stateBox.RightToLeft = RightToLeft.Yes
        stateBox.DropDownStyle = ComboBoxStyle.DropDownList
        stateBox.Width = 155
        stateBox.Margin = New Padding(6, 5, 8, 0)
        stateBox.Items.AddRange(New Object() {"جميع الحالات", "معلق", "معتمد", "مرفوض", "موقوف"})
        ' The index is set before the handler below is attached, so building the form does not
        ' trigger ApplyFilter.
        stateBox.SelectedIndex = 0
        AddHandler stateBox.SelectedIndexChanged, AddressOf ApplyFilter

        btnApprove = MakeButton("اعتماد", Color.FromArgb(24, 145, 95), Color.White, 90)
        btnReject = MakeButton("رفض", Color.FromArgb(190, 60, 65), Color.White, 75)
        btnRevoke = MakeButton("إيقاف", Color.FromArgb(100, 110, 123), Color.White, 75)
        btnSchools = MakeButton("المدارس المسموحة", blue, Color.White, 150)
        ' Each lambda passes the raw status token that is written to ApprovalStatus. The same
        ' uppercase tokens are matched by RefreshCounters, ApplyFilter and FormatStatus.
        AddHandler btnApprove.Click, Sub() ChangeApprovalStatus("APPROVED")
        AddHandler btnReject.Click, Sub() ChangeApprovalStatus("REJECTED")
        AddHandler btnRevoke.Click, Sub() ChangeApprovalStatus("REVOKED")
        AddHandler btnSchools.Click, AddressOf EditAllowedSchools
        Dim closeButton = MakeButton("رجوع", Color.White, navy, 90)
        AddHandler closeButton.Click, Sub() Close()
        toolbar.Controls.Add(refreshButton) : toolbar.Controls.Add(btnApprove) : toolbar.Controls.Add(btnReject) : toolbar.Controls.Add(btnRevoke) : toolbar.Controls.Add(btnSchools) : toolbar.Controls.Add(searchBox) : toolbar.Controls.Add(stateBox) : toolbar.Controls.Add(closeButton)
        root.Controls.Add(toolbar, 0, 2)

        Dim content As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        ' The grid takes 78% of the content area and the detail panel 22%.
        content.RowStyles.Add(New RowStyle(SizeType.Percent, 78))
        content.RowStyles.Add(New RowStyle(SizeType.Percent, 22))
        grid.RightToLeft = RightToLeft.Yes
        grid.Dock = DockStyle.Fill
        ' The grid is display-only; status and school access change only through the toolbar
        ' buttons.
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.AllowUserToResizeRows = False
        grid.RowHeadersVisible = False
        grid.BackgroundColor = Color.White
        grid.BorderStyle = BorderStyle.None
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' Single full-row selection means CurrentRow is the one device that SelectedDeviceId
        ' returns to the action buttons.
        grid.MultiSelect = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.ColumnHeadersHeight = 42
        grid.EnableHeadersVisualStyles = False
        grid.ColumnHeadersDefaultCellStyle.BackColor = navy
        grid.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        grid.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 9, FontStyle.Bold)
        grid.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        grid.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
        grid.RowTemplate.Height = 38
        grid.DefaultCellStyle.Font = New Font("Cairo", 8.4F)
        grid.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        grid.RowsDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(218, 233, 250)
        grid.DefaultCellStyle.SelectionForeColor = navy
        grid.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(246, 249, 253)
        ' Selection changes refresh the detail label. CellFormatting replaces status tokens with
        ' display text at paint time without altering the table.
        AddHandler grid.SelectionChanged, AddressOf UpdateDetails
        AddHandler grid.CellFormatting, AddressOf FormatStatus
        content.Controls.Add(grid, 0, 0)
        Dim detailPanel As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(16, 8, 16, 6), .Margin = New Padding(0, 8, 0, 0)}
        detail.RightToLeft = RightToLeft.No
        detail.Dock = DockStyle.Fill
        detail.TextAlign = ContentAlignment.MiddleRight
        detail.ForeColor = navy
        detail.Font = New Font("Cairo", 9)
        detail.Text = "اضغط تحديث الطلبات لقراءة سجل الأجهزة المركزي."
        detailPanel.Controls.Add(detail)
        content.Controls.Add(detailPanel, 0, 1)
        root.Controls.Add(content, 0, 3)

        status.Dock = DockStyle.Fill
        status.RightToLeft = RightToLeft.No
        status.TextAlign = ContentAlignment.MiddleRight
        status.ForeColor = Color.FromArgb(110, 80, 65)
        status.Text = "الاعتماد محفوظ مركزيًا؛ منع دخول الأجهزة سيفعل في المرحلة التالية."
        root.Controls.Add(status, 0, 4)
    End Sub

    Private Function MakeButton(ByVal caption As String, ByVal bg As Color, ByVal fg As Color, ByVal width As Integer) As Button
        ' Shared styling for all toolbar buttons. Only caption, colors and width vary; height is
        ' fixed at 37.
        Dim button As New Button With {.Text = caption, .Width = width, .Height = 37, .RightToLeft = RightToLeft.Yes, .TextAlign = ContentAlignment.MiddleCenter, .BackColor = bg, .ForeColor = fg, .FlatStyle = FlatStyle.Flat, .Font = New Font("Cairo", 8.5F, FontStyle.Bold), .Margin = New Padding(6, 0, 6, 0)}
        button.FlatAppearance.BorderColor = Color.FromArgb(215, 223, 232)
        Return button
    End Function

    ''' <summary>
    ''' Starts from the module's connection string, forces the catalog to WhatsAppSenderPro, and
    ''' sets a 10-second connect timeout. It returns an unopened connection that callers open and
    ''' dispose in a Using block.
    ''' </summary>
    Private Function CentralConnection() As SqlConnection
        Dim builder As New SqlConnectionStringBuilder(ModuleConnection.ConnectionString)
        builder.InitialCatalog = "WhatsAppSenderPro"
        builder.ConnectTimeout = 10
        Return New SqlConnection(builder.ConnectionString)
    End Function

    ''' <summary>
    ''' Both conditions are required: the machine must not be flagged as a secondary device, and the
    ''' current user must hold USERS_MANAGE. Only LoadTestDevices reports a refusal; the other
    ''' actions return silently.
    ''' </summary>
    Private Function CanManageDevices() As Boolean
        Return Not ModuleConnection.IsSecondaryDevice AndAlso SecurityManager.HasPermission("USERS_MANAGE")
    End Function

    ''' <summary>
    ''' Guid.Empty is the "nothing usable selected" result. It is returned when there is no current
    ''' row, when the bound item is not a DataRowView, or when the request-number text does not
    ''' parse. That column is DeviceId rendered as 36-character text by the load query, so parsing
    ''' it back recovers the key.
    ''' </summary>
    Private Function SelectedDeviceId() As Guid
        If grid.CurrentRow Is Nothing Then Return Guid.Empty
        Dim row = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        If row Is Nothing Then Return Guid.Empty
        Dim id As Guid
        If Guid.TryParse(Convert.ToString(row("رقم الطلب")), id) Then Return id
        Return Guid.Empty
    End Function

    Private Sub LoadTestDevices(ByVal sender As Object, ByVal e As EventArgs)
        If Not CanManageDevices() Then
            status.Text = "غير مسموح: يلزم الجهاز الرئيسي وصلاحية إدارة المستخدمين."
            Return
        End If
        Try
            Using connection = CentralConnection()
                connection.Open()
                ' Column aliases are looked up by name in the filter, counters, details and
                ' formatting, so changing an alias means changing those lookups. DeviceId becomes
                ' text so the LIKE filter can search it. PublicKeyHash is rendered with style 2 as
                ' hex without a 0x prefix, up to 64 characters. Newest requests come first.
                Using command As New SqlCommand("SELECT CONVERT(nvarchar(36), DeviceId) AS [رقم الطلب], DeviceName AS [اسم الجهاز], ApprovalStatus AS [الحالة], RequestedAt AS [تاريخ الطلب], CONVERT(varchar(64),PublicKeyHash,2) AS [بصمة المفتاح] FROM dbo.Zenletra7DeviceApprovals ORDER BY RequestedAt DESC", connection)
                    Using adapter As New SqlDataAdapter(command)
                        ' Clearing before Fill makes a refresh replace the rows rather than append
                        ' duplicates.
                        table.Clear()
                        adapter.Fill(table)
                    End Using
                End Using
            End Using
            loaded = True
            ' Counters are recomputed from the full table. The filter then rebinds the grid
            ' through a new view and refreshes the detail label.
            RefreshCounters()
            ApplyFilter(Nothing, EventArgs.Empty)
            status.Text = "السجل المركزي — الأجهزة: " & table.Rows.Count.ToString & " | منع الدخول لم يفعّل بعد."
        Catch ex As Exception
            ' On failure the grid is unbound and filtering disabled until the next successful
            ' load. Counters are not touched here, so they keep their previous values.
            loaded = False
            grid.DataSource = Nothing
            status.Text = "تعذر قراءة سجل الأجهزة المركزي: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Requires permission, a selected device and a Yes confirmation before writing. On success it
    ''' reloads the whole list.
    ''' </summary>
    Private Sub ChangeApprovalStatus(ByVal newStatus As String)
        If Not CanManageDevices() Then Return
        Dim id = SelectedDeviceId()
        If id = Guid.Empty Then MessageBox.Show("اختر الجهاز أولاً.") : Return
        If MessageBox.Show("تأكيد تغيير حالة الجهاز إلى " & newStatus & "؟", "تأكيد", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            Using connection = CentralConnection()
                connection.Open()
                Using transaction = connection.BeginTransaction()
                    Try
                        ' APPROVED stamps ApprovedAt and sets ApprovedBy to the actor. REVOKED
                        ' stamps RevokedAt and clears ApprovedAt. REJECTED clears both timestamps.
                        ' ApprovedBy is kept for any status other than APPROVED. Example: revoking
                        ' an approved device leaves ApprovedBy, nulls ApprovedAt and sets
                        ' RevokedAt.
                        Using command As New SqlCommand("UPDATE dbo.Zenletra7DeviceApprovals SET ApprovalStatus=@status, ApprovedAt=CASE WHEN @status=N'APPROVED' THEN SYSUTCDATETIME() ELSE NULL END, ApprovedBy=CASE WHEN @status=N'APPROVED' THEN @actor ELSE ApprovedBy END, RevokedAt=CASE WHEN @status=N'REVOKED' THEN SYSUTCDATETIME() ELSE NULL END WHERE DeviceId=@id", connection, transaction)
                            ' The longest token, REJECTED, is 8 characters, within the
                            ' 12-character parameter size.
                            command.Parameters.Add("@status", SqlDbType.NVarChar, 12).Value = newStatus
                            command.Parameters.Add("@actor", SqlDbType.NVarChar, 100).Value = SecurityManager.CurrentUser.UserName
                            command.Parameters.Add("@id", SqlDbType.UniqueIdentifier).Value = id
                            ' Exactly one row must change. If the device row no longer exists,
                            ' zero rows match, the throw below rolls back, and the outer handler
                            ' shows the message.
                            If command.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("الجهاز غير موجود.")
                        End Using
                        transaction.Commit()
                    Catch
                        ' Rolls back, then rethrows so the outer Catch shows the error and the
                        ' reload below is skipped.
                        transaction.Rollback()
                        Throw
                    End Try
                End Using
            End Using
            ' The reload rebinds the grid, so the current row may move to the first row of the new
            ' view.
            LoadTestDevices(Nothing, EventArgs.Empty)
        Catch ex As Exception
            MessageBox.Show("تعذر تحديث الاعتماد: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Works in two phases: it reads the directory and the device's current access on one
    ''' connection, shows a checklist, then rewrites the access rows on a second connection inside a
    ''' transaction.
    ''' </summary>
    Private Sub EditAllowedSchools(ByVal sender As Object, ByVal e As EventArgs)
        If Not CanManageDevices() Then Return
        Dim id = SelectedDeviceId()
        If id = Guid.Empty Then MessageBox.Show("اختر الجهاز أولاً.") : Return
        Try
            ' The case-insensitive set lets stored ministry numbers match directory values
            ' regardless of letter case.
            Dim directory As New DataTable(), currentAccess As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), complexCode As String = ""
            Using connection = CentralConnection()
                connection.Open()
                Using command As New SqlCommand("SELECT TOP 1 ComplexCode FROM dbo.ZENLETRA7ComplexSchoolDirectory WHERE IsEnabled=1 ORDER BY SortOrder", connection)
                    ' The complex is the first enabled directory row by SortOrder. With no rows,
                    ' ExecuteScalar returns Nothing, which Convert.ToString turns into an empty
                    ' string and the next check rejects.
                    complexCode = Convert.ToString(command.ExecuteScalar()).Trim()
                End Using
                If complexCode = "" Then Throw New InvalidOperationException("دليل المجمع المركزي فارغ.")
                Using command As New SqlCommand("SELECT MinistryNumber,SchoolName,DatabaseName FROM dbo.ZENLETRA7ComplexSchoolDirectory WHERE IsEnabled=1 AND ComplexCode=@complex ORDER BY SortOrder,MinistryNumber", connection)
                    command.Parameters.Add("@complex", SqlDbType.NVarChar, 100).Value = complexCode
                    Using adapter As New SqlDataAdapter(command) : adapter.Fill(directory) : End Using
                End Using
                ' Only access rows for this device within the chosen complex are read; rows for
                ' other complexes are ignored here.
                Using command As New SqlCommand("SELECT MinistryNumber FROM dbo.Zenletra7DeviceSchoolAccess WHERE DeviceId=@id AND ComplexCode=@complex", connection)
                    command.Parameters.Add("@id", SqlDbType.UniqueIdentifier).Value = id
                    command.Parameters.Add("@complex", SqlDbType.NVarChar, 100).Value = complexCode
                    Using reader = command.ExecuteReader()
                        While reader.Read() : currentAccess.Add(Convert.ToString(reader(0))) : End While
                    End Using
                End Using
            End Using

            Using dialog As New Form With {.Text = "المدارس المسموحة للجهاز", .Font = New Font("Cairo", 10), .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(510, 370), .RightToLeft = RightToLeft.Yes, .RightToLeftLayout = True}
                Dim list As New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True, .Font = New Font("Cairo", 10)}
                For Each row As DataRow In directory.Rows
                    Dim ministry = Convert.ToString(row("MinistryNumber"))
                    ' Items are added in directory row order, so list index i corresponds to
                    ' directory.Rows(i); the save loop depends on this. Each item starts checked
                    ' if the device already has that ministry number.
                    list.Items.Add(ministry & "  —  " & Convert.ToString(row("SchoolName")), currentAccess.Contains(ministry))
                Next
                Dim save As New Button With {.Text = "حفظ المدارس المسموحة", .Dock = DockStyle.Bottom, .Height = 46}
                ' Setting DialogResult closes the modal dialog with OK. Closing the window any
                ' other way returns Cancel, and the method exits without writing.
                AddHandler save.Click, Sub() dialog.DialogResult = DialogResult.OK
                dialog.Controls.Add(list) : dialog.Controls.Add(save)
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                Dim chosen As New List(Of String)()
                For i = 0 To directory.Rows.Count - 1
                    If list.GetItemChecked(i) Then chosen.Add(Convert.ToString(directory.Rows(i)("MinistryNumber")))
                Next
                Using connection = CentralConnection()
                    connection.Open()
                    Using transaction = connection.BeginTransaction()
                        Try
                            ' Approval is rechecked inside the write transaction. UPDLOCK holds
                            ' the approval row until commit, so a concurrent status change waits.
                            ' The count must be exactly 1 for an APPROVED device.
                            Using command As New SqlCommand("SELECT COUNT(*) FROM dbo.Zenletra7DeviceApprovals WITH (UPDLOCK) WHERE DeviceId=@id AND ApprovalStatus=N'APPROVED'", connection, transaction)
                                command.Parameters.Add("@id", SqlDbType.UniqueIdentifier).Value = id
                                If Convert.ToInt32(command.ExecuteScalar()) <> 1 Then Throw New InvalidOperationException("اعتمد الجهاز قبل تحديد المدارس.")
                            End Using
                            ' Access is replaced rather than merged: all rows for this device and
                            ' complex are deleted, then one row per checked school is inserted.
                            ' Checking nothing leaves the device with no schools in this complex.
                            Using command As New SqlCommand("DELETE FROM dbo.Zenletra7DeviceSchoolAccess WHERE DeviceId=@id AND ComplexCode=@complex", connection, transaction)
                                command.Parameters.Add("@id", SqlDbType.UniqueIdentifier).Value = id
                                command.Parameters.Add("@complex", SqlDbType.NVarChar, 100).Value = complexCode
                                command.ExecuteNonQuery()
                            End Using
                            For Each ministry In chosen
                                Using command As New SqlCommand("INSERT INTO dbo.Zenletra7DeviceSchoolAccess(DeviceId,ComplexCode,MinistryNumber,AllowedBy) VALUES(@id,@complex,@ministry,@actor)", connection, transaction)
                                    command.Parameters.Add("@id", SqlDbType.UniqueIdentifier).Value = id
                                    command.Parameters.Add("@complex", SqlDbType.NVarChar, 100).Value = complexCode
                                    command.Parameters.Add("@ministry", SqlDbType.NVarChar, 100).Value = ministry
                                    command.Parameters.Add("@actor", SqlDbType.NVarChar, 100).Value = SecurityManager.CurrentUser.UserName
                                    command.ExecuteNonQuery()
                                End Using
                            Next
                            transaction.Commit()
                        Catch
                            ' Any failure in the check, delete or inserts undoes the whole set, so
                            ' the previous access list stays intact.
                            transaction.Rollback() : Throw
                        End Try
                    End Using
                End Using
                MessageBox.Show("تم حفظ المدارس المسموحة للجهاز.")
            End Using
        Catch ex As Exception
            MessageBox.Show("تعذر حفظ المدارس: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' For each status token it scans the table and counts case-insensitive matches, four passes in
    ''' all. Rows with any other status value are not counted anywhere.
    ''' </summary>
    Private Sub RefreshCounters()
        Dim order = New String() {"PENDING", "APPROVED", "REJECTED", "REVOKED"}
        For i = 0 To order.Length - 1
            Dim count = 0
            For Each row As DataRow In table.Rows
                If String.Equals(Convert.ToString(row("الحالة")), order(i), StringComparison.OrdinalIgnoreCase) Then count += 1
            Next
            counters(i).Text = count.ToString
        Next
    End Sub

    Private Sub ApplyFilter(ByVal sender As Object, ByVal e As EventArgs)
        If Not loaded Then Return
        Dim search = searchBox.Text.Trim()
        Dim selectedStatus = ""
        ' The indexes mirror the order of the stateBox items. Index 0, all states, leaves
        ' selectedStatus empty, so no status condition is added.
        Select Case stateBox.SelectedIndex
            Case 1 : selectedStatus = "PENDING"
            Case 2 : selectedStatus = "APPROVED"
            Case 3 : selectedStatus = "REJECTED"
            Case 4 : selectedStatus = "REVOKED"
        End Select
        Dim view As New DataView(table)
        Dim filters As New List(Of String)()
        If search.Length > 0 Then
            ' Quotes are doubled for the filter string literal. [, % and * are wrapped in brackets
            ' so DataView LIKE treats them literally, and [ is escaped first so the brackets added
            ' for % and * are not escaped again. Example: 50% becomes the pattern %50[%]%.
            Dim escaped = search.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
            ' The search matches either the device name or the request-number text, so part of a
            ' GUID also finds a device.
            filters.Add("([اسم الجهاز] LIKE '%" & escaped & "%' OR [رقم الطلب] LIKE '%" & escaped & "%')")
        End If
        If selectedStatus <> "" Then filters.Add("[الحالة] = '" & selectedStatus & "'")
        ' With no conditions, Join returns an empty string, which removes any filter and shows
        ' every row.
        view.RowFilter = String.Join(" AND ", filters.ToArray())
        ' A new view is bound on each call. Rebinding resets the current row, so the detail label
        ' is refreshed explicitly next.
        grid.DataSource = view
        UpdateDetails(Nothing, EventArgs.Empty)
    End Sub

    Private Sub UpdateDetails(ByVal sender As Object, ByVal e As EventArgs)
        ' Also covers an empty filtered view and an unbound grid, showing the no-match hint.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then
            detail.Text = "لا توجد أجهزة مطابقة للبحث. عند وصول طلب جديد سيظهر هنا بعد التحديث."
            Return
        End If
        Dim row = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        If row IsNot Nothing Then
            ' Shows the raw status token rather than the formatted display text, because it reads
            ' the bound row directly.
            detail.Text = "اسم الجهاز: " & Convert.ToString(row("اسم الجهاز")) & Environment.NewLine & "الحالة: " & Convert.ToString(row("الحالة")) & "    |    تاريخ الطلب: " & Convert.ToString(row("تاريخ الطلب")) & Environment.NewLine & "بصمة المفتاح: " & Convert.ToString(row("بصمة المفتاح"))
        End If
    End Sub

    Private Sub FormatStatus(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
        ' The column-count check covers the grid with no data source, as it is left after a failed
        ' load.
        If grid.Columns.Count = 0 OrElse e.RowIndex < 0 OrElse grid.Columns(e.ColumnIndex).Name <> "الحالة" OrElse e.Value Is Nothing Then Return
        ' The comparison is case-insensitive through upper-casing. Values outside the four tokens
        ' keep their text and the default color.
        Select Case Convert.ToString(e.Value).ToUpperInvariant()
            Case "PENDING"
                e.Value = "معلق" : e.CellStyle.ForeColor = Color.FromArgb(182, 107, 22)
            Case "APPROVED"
                e.Value = "معتمد" : e.CellStyle.ForeColor = Color.FromArgb(20, 145, 93)
            Case "REJECTED"
                e.Value = "مرفوض" : e.CellStyle.ForeColor = Color.FromArgb(195, 60, 66)
            Case "REVOKED"
                e.Value = "موقوف" : e.CellStyle.ForeColor = Color.FromArgb(100, 110, 123)
        End Select
        e.FormattingApplied = True
    End Sub

End Class
