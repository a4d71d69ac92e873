' Maintains the school period timetable in SQL Server for two schedule variants, winter and
' summer, and records which variant is in force for the student permissions screen. The
' constructor builds the whole layout in code. On Load the schema is created or upgraded (or only
' verified on a secondary device), the stored schedule is put into the combo box, and the grid and
' editor are filled. The combo selection scopes listing, numbering and validation, so those apply
' to one schedule at a time. Two fields hold shared state: selectedPeriodID chooses between insert
' and update and is excluded from the checks, and isLoadingSchedule mutes the combo handler during
' Load.
Imports System.Data.SqlClient

Public Class FrmSchoolPeriods

    Private selectedPeriodID As Integer = 0
    ''' <summary>
    ''' True only while Load pushes the stored schedule into the combo box, so
    ''' cmbScheduleType_SelectedIndexChanged skips its reload. Load then refreshes the label, grid
    ''' and editor itself, once.
    ''' </summary>
    Private isLoadingSchedule As Boolean = False

    ''' <summary>
    ''' Runs in two steps: InitializeForm sets form properties and hooks Load and KeyDown, then
    ''' BuildScreen creates every control. No database access happens until Load fires.
    ''' </summary>
    Public Sub New()
        InitializeForm()
        BuildScreen()
    End Sub

    Private Sub InitializeForm()
        Me.Text = "DRAVOVO - إعداد أوقات الحصص"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Size = New Size(1150, 620)
        Me.MinimumSize = New Size(0, 0)
        Me.BackColor = Color.FromArgb(247, 249, 252)
        Me.Font = New Font("Cairo", 8, FontStyle.Regular)
        Me.RightToLeft = RightToLeft.Yes
        Me.RightToLeftLayout = True
        ' KeyPreview lets FrmSchoolPeriods_KeyDown see Ctrl+S, Ctrl+N and Escape before the
        ' focused control does.
        Me.KeyPreview = True

        AddHandler Me.Load, AddressOf FrmSchoolPeriods_Load
        AddHandler Me.KeyDown, AddressOf FrmSchoolPeriods_KeyDown
    End Sub

    Private Sub BuildScreen()
        ' Clearing first makes BuildScreen rebuild from scratch. The four Build calls below must
        ' run before the root is filled, because they create the header panel, editor panel, grid
        ' and status label that it places.
        Me.Controls.Clear()

        Dim root As New TableLayoutPanel()
        root.Dock = DockStyle.Fill
        root.Padding = New Padding(18)
        root.BackColor = Me.BackColor
        root.RightToLeft = RightToLeft.Yes
        root.ColumnCount = 1
        root.RowCount = 4
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 90)) ' Header
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 150)) ' Editor
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 300)) ' Grid
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 30)) ' Status

        BuildHeader()
        BuildEditor()
        BuildGrid()
        BuildStatusBar()

        ' هنا بقى اللف فعلاً
        pnlPeriodsHost = New Panel()
        ' The grid sits in a plain host panel whose padding (18 left, 36 right) lines it up with
        ' the header's inner padding. The host is left-to-right like pnlHeader, so both sets of
        ' asymmetric padding are read the same way.
        pnlPeriodsHost.Dock = DockStyle.Fill
        pnlPeriodsHost.Margin = New Padding(0)
        pnlPeriodsHost.Padding = New Padding(18, 6, 36, 0)
        pnlPeriodsHost.BackColor = Me.BackColor
        pnlPeriodsHost.RightToLeft = RightToLeft.No

        ' Fill docking inside the host lets the grid take whatever the 300-pixel grid row leaves
        ' after the host padding.
        dgvPeriods.Dock = DockStyle.Fill
        dgvPeriods.Margin = New Padding(0)

        pnlPeriodsHost.Controls.Add(dgvPeriods)

        ' Rows 0 to 3 match the four row styles set above, in the same order.
        root.Controls.Add(pnlHeader, 0, 0)
        root.Controls.Add(pnlEditor, 0, 1)
        root.Controls.Add(pnlPeriodsHost, 0, 2)
        root.Controls.Add(lblStatus, 0, 3)

        Me.Controls.Add(root)
    End Sub

    Private Sub BuildHeader()
        pnlHeader = New Panel()
        pnlHeader.Dock = DockStyle.Fill
        pnlHeader.BackColor = Color.White
        ' The header panel is left-to-right while its labels right-align their text, so the larger
        ' right padding (34) is the gap before the Arabic text.
        pnlHeader.RightToLeft = RightToLeft.No
        pnlHeader.Padding = New Padding(18, 10, 34, 10)

        lblTitle = New Label()
        lblTitle.Text = "إعداد أوقات الحصص"
        lblTitle.Dock = DockStyle.Top
        lblTitle.Height = 30
        lblTitle.Font = New Font("Cairo", 14, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(8, 31, 78)
        lblTitle.TextAlign = ContentAlignment.MiddleRight

        lblSubtitle = New Label()
        lblSubtitle.Text = "إعداد توقيت صيفي وشتوي وتحديد التوقيت المعتمد حاليًا لشاشة أذونات الطلاب"
        lblSubtitle.Dock = DockStyle.Top
        lblSubtitle.Height = 21
        lblSubtitle.Font = New Font("Cairo", 8, FontStyle.Regular)
        lblSubtitle.ForeColor = Color.FromArgb(100, 110, 125)
        lblSubtitle.TextAlign = ContentAlignment.MiddleRight

        lblCurrentSchedule = New Label()
        lblCurrentSchedule.Text = "التوقيت المعتمد حاليًا: -"
        lblCurrentSchedule.Dock = DockStyle.Top
        lblCurrentSchedule.Height = 20
        lblCurrentSchedule.Font = New Font("Cairo", 7.5F, FontStyle.Bold)
        lblCurrentSchedule.ForeColor = Color.FromArgb(40, 150, 95)
        lblCurrentSchedule.TextAlign = ContentAlignment.MiddleRight
        lblCurrentSchedule.Padding = New Padding(0, 0, 4, 0)

        ' Top-docked controls are laid out starting from the last one added. Adding them in
        ' reverse puts the title on top, then the subtitle, then the current-schedule line.
        pnlHeader.Controls.Add(lblCurrentSchedule)
        pnlHeader.Controls.Add(lblSubtitle)
        pnlHeader.Controls.Add(lblTitle)
    End Sub

    Private Sub BuildEditor()
        pnlEditor = New Panel()
        pnlEditor.Dock = DockStyle.Fill
        pnlEditor.BackColor = Color.White
        pnlEditor.RightToLeft = RightToLeft.Yes
        pnlEditor.Padding = New Padding(10, 12, 10, 12)

        Dim container As New TableLayoutPanel()
        container.Dock = DockStyle.Fill
        container.RightToLeft = RightToLeft.Yes
        container.Padding = New Padding(0, 0, 14, 0)
        ' Six fixed-width columns each hold one caption above one input. The third row takes the
        ' remaining height and holds the button strip, which spans all six columns.
        container.ColumnCount = 6
        container.RowCount = 3

        container.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 125))
        container.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))
        container.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 180))
        container.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 135))
        container.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 135))
        container.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 115))

        container.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        container.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        container.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim lblScheduleType As Label = CreateFieldLabel("نوع التوقيت")
        Dim lblNumber As Label = CreateFieldLabel("رقم الحصة")
        Dim lblName As Label = CreateFieldLabel("اسم الحصة")
        Dim lblStart As Label = CreateFieldLabel("وقت البداية")
        Dim lblEnd As Label = CreateFieldLabel("وقت النهاية")
        Dim lblActive As Label = CreateFieldLabel("الحالة")

        cmbScheduleType = New ComboBox()
        cmbScheduleType.Dock = DockStyle.Fill
        cmbScheduleType.DropDownStyle = ComboBoxStyle.DropDownList
        cmbScheduleType.Font = New Font("Cairo", 9, FontStyle.Regular)
        cmbScheduleType.RightToLeft = RightToLeft.Yes
        ' Item order matters: index 0 is the winter value. It is the default here, in
        ' GetSelectedScheduleType, and in Load when the stored schedule is not one of the items.
        cmbScheduleType.Items.Clear()
        cmbScheduleType.Items.Add("شتوي")
        cmbScheduleType.Items.Add("صيفي")
        cmbScheduleType.SelectedIndex = 0
        ' The handler is attached after SelectedIndex is set, so building the form does not
        ' trigger a grid reload before the tables exist.
        AddHandler cmbScheduleType.SelectedIndexChanged, AddressOf cmbScheduleType_SelectedIndexChanged

        nudPeriodNumber = New NumericUpDown()
        nudPeriodNumber.Dock = DockStyle.Fill
        ' The 1–20 range bounds period numbers. GetNextPeriodNumber clamps to the same range, and
        ' SelectPeriodFromRow relies on stored numbers falling within it, because assigning Value
        ' outside Minimum–Maximum throws.
        nudPeriodNumber.Minimum = 1
        nudPeriodNumber.Maximum = 20
        nudPeriodNumber.Value = 1
        nudPeriodNumber.Font = New Font("Cairo", 9, FontStyle.Regular)
        nudPeriodNumber.TextAlign = HorizontalAlignment.Center
        nudPeriodNumber.RightToLeft = RightToLeft.Yes
        ' While no row is selected, changing the number rewrites the name box with the default
        ' name for that number.
        AddHandler nudPeriodNumber.ValueChanged, AddressOf nudPeriodNumber_ValueChanged

        txtPeriodName = New TextBox()
        txtPeriodName.Dock = DockStyle.Fill
        txtPeriodName.Font = New Font("Cairo", 9, FontStyle.Regular)
        txtPeriodName.TextAlign = HorizontalAlignment.Center
        txtPeriodName.RightToLeft = RightToLeft.Yes
        txtPeriodName.BorderStyle = BorderStyle.FixedSingle

        dtpStartTime = CreateTimePicker()
        dtpEndTime = CreateTimePicker()
        ' Initial 07:00–07:45 slot; ClearEditor replaces it after the first load.
        dtpStartTime.Value = DateTime.Today.AddHours(7)
        dtpEndTime.Value = DateTime.Today.AddHours(7).AddMinutes(45)

        chkIsActive = New CheckBox()
        chkIsActive.Text = "الحصة مفعلة"
        chkIsActive.Checked = True
        chkIsActive.AutoSize = True
        chkIsActive.RightToLeft = RightToLeft.Yes
        chkIsActive.Font = New Font("Cairo", 8, FontStyle.Bold)
        chkIsActive.ForeColor = Color.FromArgb(8, 31, 78)

        Dim activeHost As New Panel()
        activeHost.Dock = DockStyle.Fill
        activeHost.RightToLeft = RightToLeft.Yes
        ' The check box is placed at a fixed point inside its host instead of being docked, so it
        ' keeps its auto size.
        chkIsActive.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        chkIsActive.Location = New Point(6, 8)
        activeHost.Controls.Add(chkIsActive)

        Dim buttonsPanel As New FlowLayoutPanel()
        buttonsPanel.Dock = DockStyle.Fill
        ' A left-to-right panel flowing right-to-left puts the first button added (Save) at the
        ' right edge. The others follow leftward in the order they are added.
        buttonsPanel.RightToLeft = RightToLeft.No
        buttonsPanel.FlowDirection = FlowDirection.RightToLeft
        buttonsPanel.WrapContents = False
        buttonsPanel.Padding = New Padding(0)
        buttonsPanel.Margin = New Padding(0)

        Dim btnWidth As Integer = 112
        Dim btnMargin As New Padding(4, 0, 4, 0)

        btnSave = CreateButton("حفظ", Color.FromArgb(8, 31, 78), btnWidth)
        btnNew = CreateButton("جديد", Color.FromArgb(40, 150, 95), btnWidth)
        btnDelete = CreateButton("حذف", Color.FromArgb(190, 55, 55), btnWidth)
        btnActivateSchedule = CreateButton("اعتماد التوقيت", Color.FromArgb(20, 115, 190), btnWidth)
        btnClose = CreateButton("إغلاق", Color.FromArgb(125, 135, 150), btnWidth)

        btnSave.Margin = btnMargin
        btnNew.Margin = btnMargin
        btnDelete.Margin = btnMargin
        btnActivateSchedule.Margin = btnMargin
        btnClose.Margin = btnMargin

        AddHandler btnSave.Click, AddressOf btnSave_Click
        AddHandler btnNew.Click, AddressOf btnNew_Click
        AddHandler btnDelete.Click, AddressOf btnDelete_Click
        AddHandler btnActivateSchedule.Click, AddressOf btnActivateSchedule_Click
        AddHandler btnClose.Click, AddressOf btnClose_Click

        buttonsPanel.Controls.Add(btnSave)
        buttonsPanel.Controls.Add(btnNew)
        buttonsPanel.Controls.Add(btnDelete)
        buttonsPanel.Controls.Add(btnActivateSchedule)
        buttonsPanel.Controls.Add(btnClose)

        container.Controls.Add(lblScheduleType, 0, 0)
        container.Controls.Add(lblNumber, 1, 0)
        container.Controls.Add(lblName, 2, 0)
        container.Controls.Add(lblStart, 3, 0)
        container.Controls.Add(lblEnd, 4, 0)
        container.Controls.Add(lblActive, 5, 0)

        container.Controls.Add(cmbScheduleType, 0, 1)
        container.Controls.Add(nudPeriodNumber, 1, 1)
        container.Controls.Add(txtPeriodName, 2, 1)
        container.Controls.Add(dtpStartTime, 3, 1)
        container.Controls.Add(dtpEndTime, 4, 1)
        container.Controls.Add(activeHost, 5, 1)

        container.Controls.Add(buttonsPanel, 0, 2)
        container.SetColumnSpan(buttonsPanel, 6)

        pnlEditor.Controls.Add(container)

        ' Fills the name box for the initial number 1; txtPeriodName already exists at this point.
        SetDefaultPeriodName()
    End Sub

    Private Sub BuildGrid()
        dgvPeriods = New DataGridView()
        dgvPeriods.Dock = DockStyle.Fill
        dgvPeriods.Margin = New Padding(0)
        dgvPeriods.RightToLeft = RightToLeft.Yes
        ' Editing happens only through the editor above. The grid is read-only, selects one full
        ' row, and blocks user adds and deletes, so removals go through btnDelete_Click.
        dgvPeriods.AllowUserToAddRows = False
        dgvPeriods.AllowUserToDeleteRows = False
        dgvPeriods.AllowUserToResizeRows = False
        dgvPeriods.AllowUserToResizeColumns = False
        dgvPeriods.RowHeadersVisible = False
        dgvPeriods.MultiSelect = False
        dgvPeriods.ReadOnly = True
        dgvPeriods.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' With autosize off, the explicit widths set in LoadPeriods decide the column sizes.
        dgvPeriods.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

        dgvPeriods.BackgroundColor = Color.FromArgb(247, 249, 252)
        dgvPeriods.BorderStyle = BorderStyle.None
        dgvPeriods.EnableHeadersVisualStyles = False
        dgvPeriods.GridColor = Color.FromArgb(220, 225, 232)
        dgvPeriods.ColumnHeadersHeight = 30
        dgvPeriods.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(8, 31, 78)
        dgvPeriods.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgvPeriods.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 7.6F, FontStyle.Bold)
        dgvPeriods.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        dgvPeriods.DefaultCellStyle.Font = New Font("Cairo", 7.5F, FontStyle.Regular)
        dgvPeriods.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvPeriods.DefaultCellStyle.SelectionBackColor = Color.FromArgb(198, 239, 206)
        dgvPeriods.DefaultCellStyle.SelectionForeColor = Color.FromArgb(0, 97, 0)
        dgvPeriods.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 250, 253)
        dgvPeriods.RowTemplate.Height = 25
        dgvPeriods.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None

        ' Click, double-click and Enter all load the row into the editor, and Delete routes to the
        ' delete button.
        AddHandler dgvPeriods.CellClick, AddressOf dgvPeriods_CellClick
        AddHandler dgvPeriods.CellDoubleClick, AddressOf dgvPeriods_CellDoubleClick
        AddHandler dgvPeriods.KeyDown, AddressOf dgvPeriods_KeyDown
    End Sub

    Private Sub BuildStatusBar()
        lblStatus = New Label()
        lblStatus.Dock = DockStyle.Fill
        lblStatus.Text = "جاهز"
        lblStatus.Font = New Font("Cairo", 7.5F, FontStyle.Regular)
        lblStatus.ForeColor = Color.FromArgb(90, 100, 115)
        lblStatus.TextAlign = ContentAlignment.MiddleRight
        lblStatus.RightToLeft = RightToLeft.Yes
    End Sub

    ''' <summary>
    ''' Order matters here. The schema must exist before the schedule setting or the periods are
    ''' read. The combo must hold the stored schedule before LoadPeriods and ClearEditor, because
    ''' both filter by the combo selection. Any failure, including the secondary-device schema
    ''' check, is shown as one error and leaves the grid unbound.
    ''' </summary>
    Private Sub FrmSchoolPeriods_Load(sender As Object, e As EventArgs)
        Try
            EnsureTablesAndUpgrade()

            Dim currentSchedule As String = GetCurrentScheduleType()
            ' The flag stops the combo handler from reloading in the middle of this sequence; the
            ' three calls after it do that work once.
            isLoadingSchedule = True
            If cmbScheduleType.Items.Contains(currentSchedule) Then
                cmbScheduleType.SelectedItem = currentSchedule
            Else
                cmbScheduleType.SelectedItem = "شتوي"
            End If
            isLoadingSchedule = False

            RefreshCurrentScheduleLabel()
            LoadPeriods()
            ClearEditor()
        Catch ex As Exception
            AppMsg.[Error]("تعذر فتح إعداد أوقات الحصص:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Uses one connection for all schema steps. A secondary device never alters the schema. It
    ''' runs a single check that both tables, each required column, the composite unique index and
    ''' the settings row with SettingID 1 exist, and throws if any is missing so Load reports it.
    ''' Otherwise each step below can be re-run on every open without changing a schema that is
    ''' already current.
    ''' </summary>
    Private Sub EnsureTablesAndUpgrade()
        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()

            If ModuleConnection.IsSecondaryDevice Then
                Using vc As New SqlCommand("SELECT CASE WHEN OBJECT_ID(N'dbo.SchoolPeriods', N'U') IS NOT NULL AND OBJECT_ID(N'dbo.SchoolScheduleSettings', N'U') IS NOT NULL AND COL_LENGTH(N'dbo.SchoolPeriods', N'PeriodID') IS NOT NULL AND COL_LENGTH(N'dbo.SchoolPeriods', N'ScheduleType') IS NOT NULL AND COL_LENGTH(N'dbo.SchoolPeriods', N'PeriodNumber') IS NOT NULL AND COL_LENGTH(N'dbo.SchoolPeriods', N'PeriodName') IS NOT NULL AND COL_LENGTH(N'dbo.SchoolPeriods', N'StartTime') IS NOT NULL AND COL_LENGTH(N'dbo.SchoolPeriods', N'EndTime') IS NOT NULL AND COL_LENGTH(N'dbo.SchoolPeriods', N'IsActive') IS NOT NULL AND COL_LENGTH(N'dbo.SchoolScheduleSettings', N'SettingID') IS NOT NULL AND COL_LENGTH(N'dbo.SchoolScheduleSettings', N'CurrentScheduleType') IS NOT NULL AND EXISTS (SELECT 1 FROM sys.indexes WHERE object_id = OBJECT_ID(N'dbo.SchoolPeriods') AND name = N'UX_SchoolPeriods_Schedule_Period') AND EXISTS (SELECT 1 FROM dbo.SchoolScheduleSettings WHERE SettingID = 1) THEN 1 ELSE 0 END", con)
                    If Convert.ToInt32(vc.ExecuteScalar()) <> 1 Then
                        Throw New InvalidOperationException("School periods schema is not ready. Update the database on the main device.")
                    End If
                End Using
                Return
            End If

            ' Creates the periods table only when it is absent. An existing table in an older
            ' layout is brought up to date by the steps that follow.
            Using cmd As New SqlCommand("IF OBJECT_ID(N'dbo.SchoolPeriods', N'U') IS NULL BEGIN CREATE TABLE dbo.SchoolPeriods (PeriodID INT IDENTITY(1,1) NOT NULL PRIMARY KEY, ScheduleType NVARCHAR(20) NOT NULL, PeriodNumber INT NOT NULL, PeriodName NVARCHAR(100) NOT NULL, StartTime TIME(0) NOT NULL, EndTime TIME(0) NOT NULL, IsActive BIT NOT NULL DEFAULT(1), CreatedAt DATETIME NOT NULL DEFAULT(GETDATE()), UpdatedAt DATETIME NULL); END;", con)
                cmd.CommandTimeout = 90
                cmd.ExecuteNonQuery()
            End Using

            ' Older tables may lack ScheduleType. It is added as nullable first because the
            ' existing rows have no value for it.
            Dim hasScheduleType As Boolean = False
            Using chk As New SqlCommand("SELECT CASE WHEN COL_LENGTH(N'dbo.SchoolPeriods', N'ScheduleType') IS NULL THEN 0 ELSE 1 END", con)
                hasScheduleType = Convert.ToInt32(chk.ExecuteScalar()) = 1
            End Using

            If Not hasScheduleType Then
                Using alt As New SqlCommand("ALTER TABLE dbo.SchoolPeriods ADD ScheduleType NVARCHAR(20) NULL;", con)
                    alt.CommandTimeout = 90
                    alt.ExecuteNonQuery()
                End Using
            End If

            ' Every row with a NULL or blank schedule is assigned to the winter schedule, so the
            ' NOT NULL change below cannot fail on existing data.
            Using fill As New SqlCommand("UPDATE dbo.SchoolPeriods SET ScheduleType = N'شتوي' WHERE ScheduleType IS NULL OR LTRIM(RTRIM(ScheduleType)) = N'';", con)
                fill.CommandTimeout = 90
                fill.ExecuteNonQuery()
            End Using

            ' Runs on every open; on a column that is already NOT NULL it changes nothing.
            Using altType As New SqlCommand("ALTER TABLE dbo.SchoolPeriods ALTER COLUMN ScheduleType NVARCHAR(20) NOT NULL;", con)
                altType.CommandTimeout = 90
                altType.ExecuteNonQuery()
            End Using

            ' Looks for a leftover unique constraint whose only column is PeriodNumber. That rule
            ' would forbid the same number in both schedules. Convert.ToString turns the Nothing
            ' returned when no row matches into an empty string, which skips the drop.
            Dim oldUniqueConstraintName As String = ""
            Using chkOldConstraint As New SqlCommand("SELECT TOP 1 KC.name FROM sys.key_constraints KC WHERE KC.parent_object_id = OBJECT_ID(N'dbo.SchoolPeriods') AND KC.type = N'UQ' AND (SELECT COUNT(*) FROM sys.index_columns IC WHERE IC.object_id = KC.parent_object_id AND IC.index_id = KC.unique_index_id) = 1 AND EXISTS (SELECT 1 FROM sys.index_columns IC INNER JOIN sys.columns C ON C.object_id = IC.object_id AND C.column_id = IC.column_id WHERE IC.object_id = KC.parent_object_id AND IC.index_id = KC.unique_index_id AND C.name = N'PeriodNumber');", con)
                oldUniqueConstraintName = Convert.ToString(chkOldConstraint.ExecuteScalar()).Trim()
            End Using

            If oldUniqueConstraintName <> "" Then
                ' Closing brackets are doubled so the name stays one bracket-quoted identifier
                ' even if it contains a bracket.
                Dim safeOldUniqueConstraintName As String = oldUniqueConstraintName.Replace("]", "]]")
                Using dropOldConstraint As New SqlCommand("ALTER TABLE dbo.SchoolPeriods DROP CONSTRAINT [" & safeOldUniqueConstraintName & "];", con)
                    dropOldConstraint.CommandTimeout = 90
                    dropOldConstraint.ExecuteNonQuery()
                End Using
            End If

            ' The same single-column uniqueness can also exist as a plain unique index rather than
            ' a constraint. Primary keys, unique constraints (handled above) and the composite
            ' index itself are excluded from the search.
            Dim oldUniqueIndexName As String = ""
            Using chkOldIndex As New SqlCommand("SELECT TOP 1 I.name FROM sys.indexes I WHERE I.object_id = OBJECT_ID(N'dbo.SchoolPeriods') AND I.is_unique = 1 AND I.is_primary_key = 0 AND I.is_unique_constraint = 0 AND I.name <> N'UX_SchoolPeriods_Schedule_Period' AND (SELECT COUNT(*) FROM sys.index_columns IC WHERE IC.object_id = I.object_id AND IC.index_id = I.index_id) = 1 AND EXISTS (SELECT 1 FROM sys.index_columns IC INNER JOIN sys.columns C ON C.object_id = IC.object_id AND C.column_id = IC.column_id WHERE IC.object_id = I.object_id AND IC.index_id = I.index_id AND C.name = N'PeriodNumber');", con)
                oldUniqueIndexName = Convert.ToString(chkOldIndex.ExecuteScalar()).Trim()
            End Using

            If oldUniqueIndexName <> "" Then
                Dim safeOldUniqueIndexName As String = oldUniqueIndexName.Replace("]", "]]")
                Using dropOldIndex As New SqlCommand("DROP INDEX [" & safeOldUniqueIndexName & "] ON dbo.SchoolPeriods;", con)
                    dropOldIndex.CommandTimeout = 90
                    dropOldIndex.ExecuteNonQuery()
                End Using
            End If

            ' Uniqueness is now per schedule: number 3 may exist once in winter and once in
            ' summer, but not twice in one schedule. SaveCurrentPeriod checks this first so it can
            ' show a readable warning; this index rejects anything that gets past that check.
            Using altIdx As New SqlCommand("IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE object_id = OBJECT_ID(N'dbo.SchoolPeriods') AND name = N'UX_SchoolPeriods_Schedule_Period') BEGIN CREATE UNIQUE INDEX UX_SchoolPeriods_Schedule_Period ON dbo.SchoolPeriods(ScheduleType, PeriodNumber); END;", con)
                altIdx.CommandTimeout = 90
                altIdx.ExecuteNonQuery()
            End Using

            ' Single-row settings table; SettingID 1 is the only row this form reads or writes.
            Using scheduleCmd As New SqlCommand("IF OBJECT_ID(N'dbo.SchoolScheduleSettings', N'U') IS NULL BEGIN CREATE TABLE dbo.SchoolScheduleSettings (SettingID INT NOT NULL PRIMARY KEY, CurrentScheduleType NVARCHAR(20) NOT NULL, UpdatedAt DATETIME NOT NULL DEFAULT(GETDATE())); END;", con)
                scheduleCmd.CommandTimeout = 90
                scheduleCmd.ExecuteNonQuery()
            End Using

            ' Seeds the row with winter so that GetCurrentScheduleType and SetCurrentScheduleType
            ' find SettingID 1. Without this row, the UPDATE in SetCurrentScheduleType would
            ' affect nothing.
            Using scheduleSeedCmd As New SqlCommand("IF NOT EXISTS (SELECT 1 FROM dbo.SchoolScheduleSettings WHERE SettingID = 1) BEGIN INSERT INTO dbo.SchoolScheduleSettings (SettingID, CurrentScheduleType) VALUES (1, N'شتوي'); END;", con)
                scheduleSeedCmd.CommandTimeout = 90
                scheduleSeedCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Falls back to the winter value when the combo is not yet created or has no selection, so
    ''' callers always get a schedule name.
    ''' </summary>
    Private Function GetSelectedScheduleType() As String
        If cmbScheduleType Is Nothing OrElse cmbScheduleType.SelectedItem Is Nothing Then Return "شتوي"
        Return cmbScheduleType.SelectedItem.ToString()
    End Function

    ''' <summary>
    ''' Maps the stored value to one of the two combo items. Only an exact summer match after
    ''' trimming returns summer. A missing row, NULL, any other text or any database error yields
    ''' winter. Because errors are swallowed, the label can show winter even when the database
    ''' cannot be reached.
    ''' </summary>
    Private Function GetCurrentScheduleType() As String
        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()
                Using cmd As New SqlCommand("SELECT TOP 1 CurrentScheduleType FROM SchoolScheduleSettings WHERE SettingID = 1", con)
                    Dim result As String = Convert.ToString(cmd.ExecuteScalar()).Trim()
                    If result = "صيفي" Then Return "صيفي"
                End Using
            End Using
        Catch
        End Try
        Return "شتوي"
    End Function

    ''' <summary>
    ''' Updates the single settings row and refreshes its UpdatedAt stamp. Exceptions propagate to
    ''' btnActivateSchedule_Click, which reports them.
    ''' </summary>
    Private Sub SetCurrentScheduleType(scheduleType As String)
        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()
            Dim sql As String = "UPDATE SchoolScheduleSettings SET CurrentScheduleType = @ScheduleType, UpdatedAt = GETDATE() WHERE SettingID = 1"
            Using cmd As New SqlCommand(sql, con)
                cmd.Parameters.Add("@ScheduleType", SqlDbType.NVarChar, 20).Value = scheduleType
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads from the database on each call instead of caching. When the combo shows the schedule
    ''' already in force, the activate button turns green with the already-active caption; otherwise
    ''' it offers activation in blue. Example: stored summer with the combo on winter gives the blue
    ''' activate button.
    ''' </summary>
    Private Sub RefreshCurrentScheduleLabel()
        Dim currentSchedule As String = GetCurrentScheduleType()
        lblCurrentSchedule.Text = "التوقيت المعتمد حاليًا: " & currentSchedule

        If GetSelectedScheduleType() = currentSchedule Then
            btnActivateSchedule.Text = "التوقيت معتمد"
            btnActivateSchedule.BackColor = Color.FromArgb(40, 150, 95)
        Else
            btnActivateSchedule.Text = "اعتماد التوقيت"
            btnActivateSchedule.BackColor = Color.FromArgb(20, 115, 190)
        End If
    End Sub

    ''' <summary>
    ''' Switching schedule reloads that schedule's rows, resets the editor to its next free number
    ''' and recolours the activate button. It is skipped while Load sets the initial value.
    ''' </summary>
    Private Sub cmbScheduleType_SelectedIndexChanged(sender As Object, e As EventArgs)
        If isLoadingSchedule Then Return
        Try
            LoadPeriods()
            ClearEditor()
            RefreshCurrentScheduleLabel()
        Catch ex As Exception
            AppMsg.[Error]("تعذر تحميل التوقيت المحدد:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills a fresh DataTable with the selected schedule's periods, ordered by number, and binds
    ''' it. Columns are generated from the result, so captions, widths and formats are reapplied
    ''' after every bind. PeriodID stays as a hidden column because SelectPeriodFromRow reads it.
    ''' </summary>
    Private Sub LoadPeriods()
        Dim dt As New DataTable()

        Using con As New SqlConnection(ModuleConnection.ConnectionString)
            con.Open()
            Dim sql As String = "SELECT PeriodID, PeriodNumber, PeriodName, StartTime, EndTime, IsActive FROM SchoolPeriods WHERE ScheduleType = @ScheduleType ORDER BY PeriodNumber"
            Using cmd As New SqlCommand(sql, con)
                cmd.Parameters.Add("@ScheduleType", SqlDbType.NVarChar, 20).Value = GetSelectedScheduleType()
                Using da As New SqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using

        dgvPeriods.DataSource = dt

        If dgvPeriods.Columns.Contains("PeriodID") Then dgvPeriods.Columns("PeriodID").Visible = False

        ' FillWeight only affects layout in Fill autosize mode. With the grid's mode set to None,
        ' the explicit widths that follow decide the sizes.
        SetGridColumn("PeriodNumber", "رقم الحصة", 55)
        SetGridColumn("PeriodName", "اسم الحصة", 105)
        SetGridColumn("StartTime", "وقت البداية", 82)
        SetGridColumn("EndTime", "وقت النهاية", 82)
        SetGridColumn("IsActive", "مفعلة", 55)

        If dgvPeriods.Columns.Contains("PeriodNumber") Then dgvPeriods.Columns("PeriodNumber").Width = 90
        If dgvPeriods.Columns.Contains("PeriodName") Then dgvPeriods.Columns("PeriodName").Width = 270
        If dgvPeriods.Columns.Contains("StartTime") Then dgvPeriods.Columns("StartTime").Width = 175
        If dgvPeriods.Columns.Contains("EndTime") Then dgvPeriods.Columns("EndTime").Width = 175
        If dgvPeriods.Columns.Contains("IsActive") Then dgvPeriods.Columns("IsActive").Width = 110

        For Each col As DataGridViewColumn In dgvPeriods.Columns
            col.Resizable = DataGridViewTriState.[False]
        Next

        ' TIME columns arrive as TimeSpan, whose custom format needs the colon escaped; a stored
        ' 07:45:00 displays as 07:45.
        If dgvPeriods.Columns.Contains("StartTime") Then dgvPeriods.Columns("StartTime").DefaultCellStyle.Format = "hh\:mm"
        If dgvPeriods.Columns.Contains("EndTime") Then dgvPeriods.Columns("EndTime").DefaultCellStyle.Format = "hh\:mm"

        ' Clearing the automatic first-row highlight keeps the grid from suggesting that a row is
        ' loaded into the editor.
        dgvPeriods.ClearSelection()
        lblStatus.Text = "توقيت " & GetSelectedScheduleType() & " - عدد الحصص: " & dt.Rows.Count.ToString()
    End Sub

    Private Sub SetGridColumn(columnName As String, headerText As String, fillWeight As Single)
        If dgvPeriods.Columns.Contains(columnName) Then
            dgvPeriods.Columns(columnName).HeaderText = headerText
            dgvPeriods.Columns(columnName).FillWeight = fillWeight
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation, then makes the combo's schedule the one in force. The grid and editor
    ''' are not reloaded, because activation changes only the settings row.
    ''' </summary>
    Private Sub btnActivateSchedule_Click(sender As Object, e As EventArgs)
        Dim selectedSchedule As String = GetSelectedScheduleType()
        If AppMsg.Confirm("هل تريد اعتماد التوقيت " & selectedSchedule & " ليستخدم في شاشة أذونات الطلاب؟") <> DialogResult.Yes Then Return

        Try
            SetCurrentScheduleType(selectedSchedule)
            RefreshCurrentScheduleLabel()
            AppMsg.Success("تم اعتماد التوقيت " & selectedSchedule & " بنجاح")
        Catch ex As Exception
            AppMsg.[Error]("تعذر اعتماد التوقيت:" & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        SaveCurrentPeriod()
    End Sub

    ''' <summary>
    ''' Validation runs in a fixed order: name, then time order, then the two database checks on one
    ''' shared connection, and only then the INSERT or UPDATE. Each failed check warns, usually
    ''' focuses the field at fault, and returns without writing. After a successful write the grid
    ''' is reloaded and the editor is cleared to the next number.
    ''' </summary>
    Private Sub SaveCurrentPeriod()
        Dim scheduleType As String = GetSelectedScheduleType()
        Dim periodNumber As Integer = Convert.ToInt32(nudPeriodNumber.Value)
        Dim periodName As String = txtPeriodName.Text.Trim()
        ' Only the time-of-day part of the picker values is kept, matching the TIME(0) columns.
        Dim startTime As TimeSpan = dtpStartTime.Value.TimeOfDay
        Dim endTime As TimeSpan = dtpEndTime.Value.TimeOfDay

        If periodName = "" Then
            AppMsg.Warning("يرجى إدخال اسم الحصة")
            txtPeriodName.Focus()
            Return
        End If

        ' Equal or reversed times are rejected, so a period cannot span midnight. For example,
        ' 23:30–00:15 is refused because 00:15 is earlier than 23:30.
        If endTime <= startTime Then
            AppMsg.Warning("وقت نهاية الحصة يجب أن يكون بعد وقت البداية")
            dtpEndTime.FocusPicker()
            Return
        End If

        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()

                ' Checked before overlap so a reused number is reported first. The unique index
                ' would also reject it, but only as a raw database error.
                If HasDuplicatePeriodNumber(con, scheduleType, periodNumber) Then
                    AppMsg.Warning("رقم الحصة مستخدم مسبقًا في التوقيت " & scheduleType)
                    nudPeriodNumber.Focus()
                    Return
                End If

                If HasOverlappingPeriod(con, scheduleType, startTime, endTime) Then
                    AppMsg.Warning("وقت هذه الحصة يتداخل مع حصة أخرى في التوقيت " & scheduleType)
                    Return
                End If

                Dim sql As String
                ' ScheduleType is written on update too. Switching the combo calls ClearEditor,
                ' which resets selectedPeriodID, so an edited row is always saved under the
                ' schedule it was loaded from.
                If selectedPeriodID <= 0 Then
                    sql = "INSERT INTO SchoolPeriods (ScheduleType, PeriodNumber, PeriodName, StartTime, EndTime, IsActive) VALUES (@ScheduleType, @PeriodNumber, @PeriodName, @StartTime, @EndTime, @IsActive)"
                Else
                    sql = "UPDATE SchoolPeriods SET ScheduleType = @ScheduleType, PeriodNumber = @PeriodNumber, PeriodName = @PeriodName, StartTime = @StartTime, EndTime = @EndTime, IsActive = @IsActive, UpdatedAt = GETDATE() WHERE PeriodID = @PeriodID"
                End If

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.Add("@ScheduleType", SqlDbType.NVarChar, 20).Value = scheduleType
                    cmd.Parameters.Add("@PeriodNumber", SqlDbType.Int).Value = periodNumber
                    cmd.Parameters.Add("@PeriodName", SqlDbType.NVarChar, 100).Value = periodName
                    cmd.Parameters.Add("@StartTime", SqlDbType.Time).Value = startTime
                    cmd.Parameters.Add("@EndTime", SqlDbType.Time).Value = endTime
                    cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = chkIsActive.Checked

                    ' @PeriodID is added only for the UPDATE text, the only statement that
                    ' references it.
                    If selectedPeriodID > 0 Then
                        cmd.Parameters.Add("@PeriodID", SqlDbType.Int).Value = selectedPeriodID
                    End If

                    cmd.ExecuteNonQuery()
                End Using
            End Using

            AppMsg.Success("تم حفظ وقت الحصة في التوقيت " & scheduleType & " بنجاح")
            LoadPeriods()
            ClearEditor()
        Catch ex As Exception
            AppMsg.[Error]("تعذر حفظ الحصة:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Counts other rows in the same schedule with the same number. The current row is excluded so
    ''' that re-saving an edited period does not flag itself. Example: editing ID 5 with number 3
    ''' finds a conflict only if another row in that schedule also has number 3.
    ''' </summary>
    Private Function HasDuplicatePeriodNumber(con As SqlConnection, scheduleType As String, periodNumber As Integer) As Boolean
        Dim sql As String = "SELECT COUNT(*) FROM SchoolPeriods WHERE ScheduleType = @ScheduleType AND PeriodNumber = @PeriodNumber AND PeriodID <> @PeriodID"
        Using cmd As New SqlCommand(sql, con)
            cmd.Parameters.Add("@ScheduleType", SqlDbType.NVarChar, 20).Value = scheduleType
            cmd.Parameters.Add("@PeriodNumber", SqlDbType.Int).Value = periodNumber
            cmd.Parameters.Add("@PeriodID", SqlDbType.Int).Value = selectedPeriodID
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Treats periods as half-open ranges: two ranges overlap when each starts before the other
    ''' ends. Existing 07:00–07:45 and new 07:45–08:30 do not overlap, because 07:45 &lt; 07:45 is
    ''' false, while a new 07:30–08:15 does. Only active rows are compared, so a stored inactive
    ''' period never blocks another, and the row being edited is excluded.
    ''' </summary>
    Private Function HasOverlappingPeriod(con As SqlConnection, scheduleType As String, startTime As TimeSpan, endTime As TimeSpan) As Boolean
        Dim sql As String = "SELECT COUNT(*) FROM SchoolPeriods WHERE ScheduleType = @ScheduleType AND PeriodID <> @PeriodID AND IsActive = 1 AND @StartTime < EndTime AND @EndTime > StartTime"
        Using cmd As New SqlCommand(sql, con)
            cmd.Parameters.Add("@ScheduleType", SqlDbType.NVarChar, 20).Value = scheduleType
            cmd.Parameters.Add("@PeriodID", SqlDbType.Int).Value = selectedPeriodID
            cmd.Parameters.Add("@StartTime", SqlDbType.Time).Value = startTime
            cmd.Parameters.Add("@EndTime", SqlDbType.Time).Value = endTime
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    Private Sub btnNew_Click(sender As Object, e As EventArgs)
        ClearEditor()
    End Sub

    ''' <summary>
    ''' Requires a row loaded in the editor and deletes it by ID alone; the combo's schedule appears
    ''' only in the confirmation text.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As EventArgs)
        If selectedPeriodID <= 0 Then
            AppMsg.Warning("اختر الحصة المراد حذفها أولًا")
            Return
        End If

        Dim selectedSchedule As String = GetSelectedScheduleType()
        If AppMsg.Confirm("هل تريد حذف الحصة المحددة من التوقيت " & selectedSchedule & "؟") <> DialogResult.Yes Then Return

        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()
                Dim sql As String = "DELETE FROM SchoolPeriods WHERE PeriodID = @PeriodID"
                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.Add("@PeriodID", SqlDbType.Int).Value = selectedPeriodID
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            AppMsg.Success("تم حذف الحصة بنجاح")
            LoadPeriods()
            ClearEditor()
        Catch ex As Exception
            AppMsg.[Error]("تعذر حذف الحصة:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Generates periods 1 to 7 back to back from the editor's start time. Each lasts as long as
    ''' the editor's start-to-end span. Example: 07:00–07:45 gives period 3 from 07:00 + 2 × 45 min
    ''' = 08:30 to 09:15.
    ''' </summary>
    Private Sub btnCreateDefaults_Click(sender As Object, e As EventArgs)
        Dim scheduleType As String = GetSelectedScheduleType()

        Dim firstStartTime As TimeSpan = dtpStartTime.Value.TimeOfDay
        Dim firstEndTime As TimeSpan = dtpEndTime.Value.TimeOfDay
        Dim periodDuration As TimeSpan = firstEndTime.Subtract(firstStartTime)

        ' A zero or negative span would stack or reverse every generated period, so it is rejected
        ' before the confirmation is shown.
        If periodDuration.TotalMinutes <= 0 Then
            AppMsg.Warning("حدد وقت بداية ونهاية صحيحة للحصة الأولى")
            Return
        End If

        If AppMsg.Confirm("سيتم إنشاء 7 حصص تلقائيًا للتوقيت " & scheduleType & " تبدأ من " & DateTime.Today.Add(firstStartTime).ToString("hh:mm tt") & " ومدة كل حصة " & Convert.ToInt32(periodDuration.TotalMinutes).ToString() & " دقيقة." & vbCrLf & "هل تريد المتابعة؟") <> DialogResult.Yes Then Return

        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()
                ' All seven inserts share one transaction. Any failure rolls back every insert
                ' from this run and rethrows to the outer handler, which shows the error. A
                ' failure of the rollback itself is swallowed so that the original exception is
                ' the one reported.
                Using trx As SqlTransaction = con.BeginTransaction()
                    Try
                        For period As Integer = 1 To 7
                            ' Offsets come from multiplying the duration's ticks by the period
                            ' index. A period that starts or ends at 24:00 or later is not a valid
                            ' TIME value, so its insert fails and the whole batch rolls back.
                            Dim start As TimeSpan = firstStartTime.Add(TimeSpan.FromTicks(periodDuration.Ticks * (period - 1)))
                            Dim [end] As TimeSpan = start.Add(periodDuration)

                            ' IF NOT EXISTS skips numbers already present in this schedule, so
                            ' existing periods are kept rather than overwritten. Their times are
                            ' not checked against the generated ones.
                            Dim sql As String = "IF NOT EXISTS (SELECT 1 FROM SchoolPeriods WHERE ScheduleType = @ScheduleType AND PeriodNumber = @PeriodNumber) INSERT INTO SchoolPeriods (ScheduleType, PeriodNumber, PeriodName, StartTime, EndTime, IsActive) VALUES (@ScheduleType, @PeriodNumber, @PeriodName, @StartTime, @EndTime, 1)"
                            Using cmd As New SqlCommand(sql, con, trx)
                                cmd.Parameters.Add("@ScheduleType", SqlDbType.NVarChar, 20).Value = scheduleType
                                cmd.Parameters.Add("@PeriodNumber", SqlDbType.Int).Value = period
                                cmd.Parameters.Add("@PeriodName", SqlDbType.NVarChar, 100).Value = GetPeriodName(period)
                                cmd.Parameters.Add("@StartTime", SqlDbType.Time).Value = start
                                cmd.Parameters.Add("@EndTime", SqlDbType.Time).Value = [end]
                                cmd.ExecuteNonQuery()
                            End Using
                        Next
                        trx.Commit()
                    Catch
                        Try
                            trx.Rollback()
                        Catch
                        End Try
                        Throw
                    End Try
                End Using
            End Using

            AppMsg.Success("تمت إضافة الحصص للتوقيت " & scheduleType & " بنجاح")
            LoadPeriods()
            ClearEditor()
        Catch ex As Exception
            AppMsg.[Error]("تعذر إضافة الحصص:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' RowIndex −1 is the header row, which holds no period.
    ''' </summary>
    Private Sub dgvPeriods_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 Then SelectPeriodFromRow(dgvPeriods.Rows(e.RowIndex))
    End Sub

    Private Sub dgvPeriods_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 Then SelectPeriodFromRow(dgvPeriods.Rows(e.RowIndex))
    End Sub

    ''' <summary>
    ''' Enter loads the current row instead of moving to the next one. Delete goes through the
    ''' delete button, so the same selection check and confirmation apply.
    ''' </summary>
    Private Sub dgvPeriods_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.[Return] Then
            If dgvPeriods.CurrentRow IsNot Nothing Then SelectPeriodFromRow(dgvPeriods.CurrentRow)
            e.Handled = True
            e.SuppressKeyPress = True
        ElseIf e.KeyCode = Keys.Delete Then
            btnDelete.PerformClick()
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' selectedPeriodID is set before the number so that nudPeriodNumber_ValueChanged sees an
    ''' existing row and leaves the name alone; the name is then taken from the row. The Value
    ''' assignment throws if a stored number lies outside 1–20. The time cells are cast directly to
    ''' TimeSpan, which relies on the NOT NULL TIME columns.
    ''' </summary>
    Private Sub SelectPeriodFromRow(row As DataGridViewRow)
        selectedPeriodID = Convert.ToInt32(row.Cells("PeriodID").Value)
        nudPeriodNumber.Value = Convert.ToDecimal(row.Cells("PeriodNumber").Value)
        txtPeriodName.Text = Convert.ToString(row.Cells("PeriodName").Value)

        Dim startTime As TimeSpan = CType(row.Cells("StartTime").Value, TimeSpan)
        Dim endTime As TimeSpan = CType(row.Cells("EndTime").Value, TimeSpan)
        ' Today's date is attached because the pickers hold a DateTime; only TimeOfDay is read
        ' back on save.
        dtpStartTime.Value = DateTime.Today.Add(startTime)
        dtpEndTime.Value = DateTime.Today.Add(endTime)

        chkIsActive.Checked = Convert.ToBoolean(row.Cells("IsActive").Value)

        ' The caption change marks edit mode until ClearEditor restores the plain save caption.
        btnSave.Text = "حفظ التعديل"
        lblStatus.Text = "تم اختيار: " & txtPeriodName.Text & " - توقيت " & GetSelectedScheduleType()
        txtPeriodName.Focus()
    End Sub

    ''' <summary>
    ''' Resets to new-period mode and pre-fills the next free slot. selectedPeriodID goes to 0 first
    ''' so the number change below renames the period. The name is also set explicitly, because
    ''' ValueChanged does not fire when the number stays the same. Example: if the last period ends
    ''' at 09:15, the editor shows 09:15–10:00; with no periods it shows 07:00–07:45.
    ''' </summary>
    Private Sub ClearEditor()
        selectedPeriodID = 0
        nudPeriodNumber.Value = GetNextPeriodNumber()
        txtPeriodName.Text = GetPeriodName(Convert.ToInt32(nudPeriodNumber.Value))

        Dim lastEndTime As TimeSpan? = GetLastPeriodEndTime()
        If lastEndTime.HasValue Then
            dtpStartTime.Value = DateTime.Today.Add(lastEndTime.Value)
            ' Near midnight the end rolls into the next day: an end of 23:30 gives a new end of
            ' 00:15, which SaveCurrentPeriod rejects as earlier than the start.
            dtpEndTime.Value = DateTime.Today.Add(lastEndTime.Value.Add(TimeSpan.FromMinutes(45)))
        Else
            dtpStartTime.Value = DateTime.Today.AddHours(7)
            dtpEndTime.Value = DateTime.Today.AddHours(7).AddMinutes(45)
        End If

        chkIsActive.Checked = True
        btnSave.Text = "حفظ"
        dgvPeriods.ClearSelection()
        lblStatus.Text = "جاهز لإضافة حصة جديدة في التوقيت " & GetSelectedScheduleType()
        nudPeriodNumber.Focus()
    End Sub

    ''' <summary>
    ''' Returns MAX + 1 within the schedule, clamped to the picker's 1–20 range. No rows gives 1, a
    ''' highest number of 7 gives 8, and 20 gives 21 clamped to 20, which the duplicate check then
    ''' reports on save. Gaps are not filled: with 1, 2 and 5 the suggestion is 6. Any error yields
    ''' 1.
    ''' </summary>
    Private Function GetNextPeriodNumber() As Integer
        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()
                Dim sql As String = "SELECT ISNULL(MAX(PeriodNumber), 0) + 1 FROM SchoolPeriods WHERE ScheduleType = @ScheduleType"
                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.Add("@ScheduleType", SqlDbType.NVarChar, 20).Value = GetSelectedScheduleType()
                    Dim nextNumber As Integer = Convert.ToInt32(cmd.ExecuteScalar())
                    Return Math.Max(1, Math.Min(20, nextNumber))
                End Using
            End Using
        Catch
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Uses the highest-numbered period, not the latest end time. Returns Nothing when the schedule
    ''' is empty or the query fails, which makes ClearEditor fall back to 07:00.
    ''' </summary>
    Private Function GetLastPeriodEndTime() As TimeSpan?
        Try
            Using con As New SqlConnection(ModuleConnection.ConnectionString)
                con.Open()
                Dim sql As String = "SELECT TOP 1 EndTime FROM SchoolPeriods WHERE ScheduleType = @ScheduleType ORDER BY PeriodNumber DESC"
                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.Add("@ScheduleType", SqlDbType.NVarChar, 20).Value = GetSelectedScheduleType()
                    Dim result As Object = cmd.ExecuteScalar()
                    If result Is Nothing OrElse result Is DBNull.Value Then Return Nothing
                    Return CType(result, TimeSpan)
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' In edit mode the name from the row or typed by the user is kept when the number changes.
    ''' </summary>
    Private Sub nudPeriodNumber_ValueChanged(sender As Object, e As EventArgs)
        If selectedPeriodID <= 0 Then SetDefaultPeriodName()
    End Sub

    ''' <summary>
    ''' Guards against a call made before the name box has been created.
    ''' </summary>
    Private Sub SetDefaultPeriodName()
        If txtPeriodName IsNot Nothing Then txtPeriodName.Text = GetPeriodName(Convert.ToInt32(nudPeriodNumber.Value))
    End Sub

    ''' <summary>
    ''' Ordinal names cover 1–12. Higher numbers, reachable up to 20 through the picker, use the
    ''' generic word followed by the digits, for example 13.
    ''' </summary>
    Private Function GetPeriodName(periodNumber As Integer) As String
        Select Case periodNumber
            Case 1
                Return "الحصة الأولى"
            Case 2
                Return "الحصة الثانية"
            Case 3
                Return "الحصة الثالثة"
            Case 4
                Return "الحصة الرابعة"
            Case 5
                Return "الحصة الخامسة"
            Case 6
                Return "الحصة السادسة"
            Case 7
                Return "الحصة السابعة"
            Case 8
                Return "الحصة الثامنة"
            Case 9
                Return "الحصة التاسعة"
            Case 10
                Return "الحصة العاشرة"
            Case 11
                Return "الحصة الحادية عشرة"
            Case 12
                Return "الحصة الثانية عشرة"
            Case Else
                Return "الحصة " & periodNumber.ToString()
        End Select
    End Function

    ''' <summary>
    ''' Setting OK lets a caller that opened the form with ShowDialog tell this button apart from
    ''' Escape, which closes without setting a result.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Receives keys first because KeyPreview is on: Ctrl+S saves, Ctrl+N starts a new period and
    ''' Escape closes. Marking them handled keeps the focused control from also acting on them.
    ''' Other keys, including the grid's Enter and Delete, pass through to the control.
    ''' </summary>
    Private Sub FrmSchoolPeriods_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Control AndAlso e.KeyCode = Keys.S Then
            SaveCurrentPeriod()
            e.Handled = True
            e.SuppressKeyPress = True
        ElseIf e.Control AndAlso e.KeyCode = Keys.N Then
            ClearEditor()
            e.Handled = True
            e.SuppressKeyPress = True
        ElseIf e.KeyCode = Keys.Escape Then
            Me.Close()
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Builds the centred bold captions placed above each editor input.
    ''' </summary>
    Private Function CreateFieldLabel(textValue As String) As Label
        Return New Label() With {.Text = textValue, .Dock = DockStyle.Fill, .RightToLeft = RightToLeft.Yes, .Font = New Font("Cairo", 7.5F, FontStyle.Bold), .ForeColor = Color.FromArgb(60, 70, 90), .TextAlign = ContentAlignment.MiddleCenter}
    End Function

    ''' <summary>
    ''' Both time fields come from this factory so they share docking and margin.
    ''' </summary>
    Private Function CreateTimePicker() As StandardTimePickerHost
        Return New StandardTimePickerHost() With {.Dock = DockStyle.Fill, .Margin = New Padding(2, 2, 2, 2)}
    End Function

    ''' <summary>
    ''' Builds flat, borderless buttons with a fixed height of 38 and the width given by the caller
    ''' (112 for all five).
    ''' </summary>
    Private Function CreateButton(textValue As String, backColorValue As Color, widthValue As Integer) As Button
        Dim btn As New Button() With {.Text = textValue, .Width = widthValue, .Height = 38, .AutoSize = False, .RightToLeft = RightToLeft.Yes, .Font = New Font("Cairo", 8, FontStyle.Bold), .BackColor = backColorValue, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .TextAlign = ContentAlignment.MiddleCenter, .Cursor = Cursors.Hand}
        btn.FlatAppearance.BorderSize = 0
        Return btn
    End Function
End Class
