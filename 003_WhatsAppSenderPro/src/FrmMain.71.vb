' Supports the student fingerprint screens of the main form: it resets sync review markers, gives
' borderless popups rounded corners, gates the USB enrollment button, and builds a
' duplicate-fingerprint scan page. The scan page wires its buttons to RunDuplicateFingerprintScan.
' That method calls EnsureZk9500MatchEngine to load the matching SDK through reflection and open a
' comparison handle, then reads active templates with LoadDuplicateFingerprintTemplates. It
' compares every pair on a background task and posts progress and results back to the grid through
' BeginInvoke. DeleteSelectedDuplicateFingerprint removes one chosen template of a listed pair
' from the StudentFingerprints table. The SDK assembly, its type and the comparison handle live in
' form fields; a handle created by a scan is freed by that scan, while one that already existed is
' left open.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Threading.Tasks
Imports System.Runtime.InteropServices


Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Puts every student row of the sync table back into its unreviewed state: the device count
    ''' shows a dash and the review status shows the not-reviewed text. Each column is written only
    ''' if the table has it, so a table without one of them raises no error.
    ''' </summary>
    Private Sub ResetFpSyncReviewResults()

        ' With no table loaded there is nothing to reset, and the grid is left untouched too.
        If fpSyncStudentsTable Is Nothing Then
            Exit Sub
        End If

        For Each r As DataRow In fpSyncStudentsTable.Rows
            If fpSyncStudentsTable.Columns.Contains("DevicesFound") Then
                r("DevicesFound") = "-"
            End If

            If fpSyncStudentsTable.Columns.Contains("ReviewStatus") Then
                r("ReviewStatus") = "لم تتم المراجعة"
            End If
        Next

        ' Invalidate plus Refresh forces an immediate repaint so the reset values appear at once;
        ' the check skips a grid that was never created or is already disposed.
        If dgvFpSyncStudents IsNot Nothing AndAlso Not dgvFpSyncStudents.IsDisposed Then
            dgvFpSyncStudents.Invalidate()
            dgvFpSyncStudents.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Turns a form into a borderless popup with rounded corners and a one-pixel outline. The
    ''' form's back color is set to the border color, and the window region is clipped to a rounded
    ''' rectangle whenever the form is shown or resized. Paint draws the outline along the same
    ''' curve. Each call adds a new set of handlers, so it is meant to be called once per form.
    ''' </summary>
    Private Sub ApplyRoundedPopupStyle(frm As Form, Optional cornerRadius As Integer = 16, Optional borderColor As Color = Nothing)
        ' An omitted color arrives as the empty Color value, which compares equal to Nothing, so
        ' it falls back to a light gray.
        If borderColor = Nothing Then
            borderColor = Color.FromArgb(210, 215, 225)
        End If

        frm.FormBorderStyle = FormBorderStyle.None
        frm.ControlBox = False
        frm.BackColor = borderColor
        frm.Padding = New Padding(0)

        ' The region needs a real client size, which is final once the form is shown; SizeChanged
        ' keeps the clip matching later resizes.
        AddHandler frm.Shown,
        Sub()
            UpdateRoundedFormRegion(frm, cornerRadius)
        End Sub

        AddHandler frm.SizeChanged,
        Sub()
            UpdateRoundedFormRegion(frm, cornerRadius)
        End Sub

        AddHandler frm.Paint,
        Sub(sender As Object, e As PaintEventArgs)
            ' The rectangle is one pixel smaller than the client area so the one-pixel pen stays
            ' inside the clipped region; a full-size rectangle would lose the right and bottom
            ' edges of the outline.
            Dim rect As New Rectangle(0, 0, frm.ClientSize.Width - 1, frm.ClientSize.Height - 1)

            Dim g As Graphics = e.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit

            ' The path and pen are created per paint and disposed right away, since both wrap GDI+
            ' resources.
            Using path As GraphicsPath = CreateRoundedRectanglePath(rect, cornerRadius)
                Using pen As New Pen(borderColor, 1)
                    g.DrawPath(pen, path)
                End Using
            End Using
        End Sub
    End Sub

    ''' <summary>
    ''' Clips the window to a rounded rectangle of the current client size. Disposed forms and zero
    ''' or negative sizes are skipped, which covers a minimised form or a call before layout.
    ''' </summary>
    Private Sub UpdateRoundedFormRegion(frm As Form, cornerRadius As Integer)
        If frm Is Nothing OrElse frm.IsDisposed Then Exit Sub
        If frm.ClientSize.Width <= 0 OrElse frm.ClientSize.Height <= 0 Then Exit Sub

        Using path As GraphicsPath = CreateRoundedRectanglePath(
        New Rectangle(0, 0, frm.ClientSize.Width, frm.ClientSize.Height),
        cornerRadius
    )
            ' The previous region is kept until the new one is assigned and then disposed, so the
            ' form never holds a disposed region and each resize does not leave an undisposed one
            ' behind.
            Dim oldRegion As Region = frm.Region
            frm.Region = New Region(path)

            If oldRegion IsNot Nothing Then
                oldRegion.Dispose()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Builds a closed rounded-rectangle path from four quarter arcs, each in a square with a side
    ''' of twice the radius, traced clockwise from the top-left corner; CloseFigure joins the arcs
    ''' with straight edges. For a 300 by 200 rectangle at the origin with radius 16, the arc
    ''' squares start at (0,0), (268,0), (268,168) and (0,168). The caller owns the returned path
    ''' and must dispose it, as both callers here do with Using.
    ''' </summary>
    Private Function CreateRoundedRectanglePath(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        Dim diameter As Integer = radius * 2

        path.StartFigure()
        ' Angles are degrees measured clockwise from the positive x axis: 180 to 270 is the
        ' top-left corner, then 270 to 360 top-right, 0 to 90 bottom-right and 90 to 180
        ' bottom-left.
        path.AddArc(rect.X, rect.Y, diameter, diameter, 180, 90)
        path.AddArc(rect.Right - diameter, rect.Y, diameter, diameter, 270, 90)
        path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0, 90)
        path.AddArc(rect.X, rect.Bottom - diameter, diameter, diameter, 90, 90)
        path.CloseFigure()

        Return path
    End Function

    ''' <summary>
    ''' Enables the USB enrollment button only when the selected student has a positive contact id
    ''' and a non-blank national id, and recolors it: orange with white text and a hand cursor when
    ''' enabled, gray otherwise. The national id field must not be Nothing, since Trim is called on
    ''' it.
    ''' </summary>
    Private Sub UpdateStudentFingerprintUsbButtonState()
        ' Nothing to update when the button does not exist.
        If btnStudentFingerprintUsb Is Nothing Then Exit Sub

        btnStudentFingerprintUsb.Enabled =
        selectedStudentFingerprintContactId > 0 AndAlso
        selectedStudentFingerprintNationalId.Trim() <> ""

        If btnStudentFingerprintUsb.Enabled Then
            btnStudentFingerprintUsb.BackColor = Color.FromArgb(230, 81, 0)
            btnStudentFingerprintUsb.ForeColor = Color.White
            btnStudentFingerprintUsb.Cursor = Cursors.Hand
        Else
            btnStudentFingerprintUsb.BackColor = Color.FromArgb(220, 224, 230)
            btnStudentFingerprintUsb.ForeColor = Color.FromArgb(125, 132, 145)
            btnStudentFingerprintUsb.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Opens the hand window for the selected student and chosen device, then reloads the
    ''' fingerprint grid with the current search text and reselects the same student so the list
    ''' reflects any new enrollment.
    ''' </summary>
    Private Sub btnStudentFingerprintUsb_Click(sender As Object, e As EventArgs)
        ' The same conditions that enable the button are checked again here, so without a valid
        ' selection the handler only shows a warning.
        If selectedStudentFingerprintContactId <= 0 OrElse selectedStudentFingerprintNationalId.Trim() = "" Then
            AppMsg.Warning("اختر طالبًا من الجدول أولًا")
            Exit Sub
        End If

        Dim selectedDevice As StudentFingerprintDeviceItem = Me.GetSelectedStudentFingerprintDevice()
        ' A device id of zero or less counts as not chosen, and enrollment needs a target device.
        If selectedDevice Is Nothing OrElse selectedDevice.DeviceID <= 0 Then
            AppMsg.Warning("اختر الجهاز الذي ستُحفظ البصمة له أولًا")
            Exit Sub
        End If

        Me.ShowStudentFingerprintHandWindow(
        selectedStudentFingerprintContactId,
        selectedStudentFingerprintNationalId,
        selectedStudentFingerprintName,
        selectedDevice,
        True
    )

        ' The contact id is copied before the grid reload so the previously selected student can
        ' be found again among the refreshed rows.
        Dim selectedContactID As Integer = selectedStudentFingerprintContactId
        LoadStudentFingerprintsGrid(GetStudentFingerprintSearchText())
        RestoreStudentFingerprintGridSelection(selectedContactID)

    End Sub


    ''' <summary>
    ''' Builds the duplicate-scan page: a top bar with scan, clear and delete buttons, a status
    ''' label and a thin progress bar, a read-only single-selection grid of matching pairs, and a
    ''' back button to the fingerprint tiles. All controls are locals; their handlers capture them
    ''' and pass them to RunDuplicateFingerprintScan and DeleteSelectedDuplicateFingerprint, so no
    ''' page state is kept in form fields.
    ''' </summary>
    Private Sub ShowDuplicateFingerprintScan()

        ' Makes sure the fingerprint table exists before the page can query it or delete from it.
        EnsureStudentFingerprintsTable()

        Dim pnl As Panel = CreatePageContainer(
        "فحص البصمات المكررة",
        "مقارنة القوالب المحفوظة باستخدام محرك قارئ بصمة USB"
    )

        ' Layout is suspended while controls are added and resumed with a forced layout at the
        ' end.
        pnl.SuspendLayout()

        Dim topBar As New Panel()
        topBar.Left = 24
        topBar.Top = 132
        ' Widths never drop below 760 pixels, so on a narrow page the bar and grid extend past the
        ' right edge instead of squeezing the buttons.
        topBar.Width = Math.Max(760, pnl.ClientSize.Width - 48)
        topBar.Height = 70
        topBar.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        topBar.BackColor = Color.White
        topBar.BorderStyle = BorderStyle.FixedSingle
        topBar.RightToLeft = RightToLeft.Yes

        Dim btnScan As Button = CreateFingerprintArtButton(
        "بدء الفحص",
        Color.FromArgb(198, 40, 40),
        135
    )
        btnScan.Top = 19
        btnScan.Height = 34
        btnScan.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        Dim btnRefresh As Button = CreateFingerprintArtButton(
        "مسح النتائج",
        Color.FromArgb(84, 110, 122),
        120
    )
        btnRefresh.Top = 19
        btnRefresh.Height = 34
        btnRefresh.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        Dim btnDeleteDuplicate As Button = CreateFingerprintArtButton(
        "حذف التكرار المحدد",
        Color.FromArgb(173, 20, 87),
        165
    )
        btnDeleteDuplicate.Top = 19
        btnDeleteDuplicate.Height = 34
        ' Delete starts disabled; it is enabled by the selection handler or after a scan that
        ' returned rows.
        btnDeleteDuplicate.Enabled = False
        btnDeleteDuplicate.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        Dim lblStatus As New Label()
        lblStatus.Text = "اضغط بدء الفحص لمقارنة جميع البصمات النشطة"
        lblStatus.Font = New Font("Cairo", 9.0!, FontStyle.Bold)
        lblStatus.ForeColor = Color.FromArgb(70, 78, 92)
        lblStatus.TextAlign = ContentAlignment.MiddleRight
        lblStatus.RightToLeft = RightToLeft.Yes
        lblStatus.AutoSize = False
        lblStatus.Top = 18
        lblStatus.Height = 36
        lblStatus.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        Dim progress As New ProgressBar()
        progress.Minimum = 0
        ' Maximum is a placeholder of 1 until the scan knows how many comparisons it will run.
        progress.Maximum = 1
        progress.Value = 0
        progress.Height = 7
        progress.Left = 0
        ' The bar sits along the bottom of the top bar, just above its border.
        progress.Top = topBar.Height - 8
        progress.Width = topBar.Width
        progress.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

        topBar.Controls.Add(btnScan)
        topBar.Controls.Add(btnRefresh)
        topBar.Controls.Add(btnDeleteDuplicate)
        topBar.Controls.Add(lblStatus)
        topBar.Controls.Add(progress)

        Dim dgvDuplicates As New DataGridView()
        dgvDuplicates.Left = 24
        dgvDuplicates.Top = topBar.Bottom + 12
        dgvDuplicates.Width = Math.Max(760, pnl.ClientSize.Width - 48)
        ' The grid takes the remaining height, leaving 125 pixels for the back button area, with
        ' 250 pixels as a floor.
        dgvDuplicates.Height = Math.Max(250, pnl.ClientSize.Height - dgvDuplicates.Top - 125)
        dgvDuplicates.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgvDuplicates.BackgroundColor = Color.White
        dgvDuplicates.BorderStyle = BorderStyle.FixedSingle
        dgvDuplicates.RightToLeft = RightToLeft.Yes
        dgvDuplicates.AllowUserToAddRows = False
        dgvDuplicates.AllowUserToDeleteRows = False
        dgvDuplicates.AllowUserToResizeRows = False
        dgvDuplicates.MultiSelect = False
        dgvDuplicates.ReadOnly = True
        dgvDuplicates.RowHeadersVisible = False
        dgvDuplicates.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvDuplicates.AutoGenerateColumns = False
        dgvDuplicates.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        dgvDuplicates.RowTemplate.Height = 34
        dgvDuplicates.ColumnHeadersHeight = 38
        dgvDuplicates.ColumnHeadersHeightSizeMode =
        DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgvDuplicates.EnableHeadersVisualStyles = False

        dgvDuplicates.ColumnHeadersDefaultCellStyle.BackColor =
        Color.FromArgb(35, 56, 82)
        dgvDuplicates.ColumnHeadersDefaultCellStyle.ForeColor =
        Color.White
        dgvDuplicates.ColumnHeadersDefaultCellStyle.Font =
        New Font("Cairo", 8.5!, FontStyle.Bold)
        dgvDuplicates.ColumnHeadersDefaultCellStyle.Alignment =
        DataGridViewContentAlignment.MiddleCenter

        dgvDuplicates.DefaultCellStyle.Font =
        New Font("Cairo", 8.0!, FontStyle.Regular)
        dgvDuplicates.DefaultCellStyle.Alignment =
        DataGridViewContentAlignment.MiddleCenter
        dgvDuplicates.DefaultCellStyle.SelectionBackColor =
        Color.FromArgb(225, 238, 250)
        dgvDuplicates.DefaultCellStyle.SelectionForeColor =
        Color.FromArgb(25, 35, 48)

        ' The two hidden columns carry the StudentFingerprintID of each side of the pair, and
        ' deletion reads them by name. The column order here must match the order of values passed
        ' to Rows.Add in RunDuplicateFingerprintScan, because those rows are added positionally.
        AddDuplicateFingerprintGridColumn(dgvDuplicates, "FirstFingerprintID", "FirstFingerprintID", 5)
        dgvDuplicates.Columns("FirstFingerprintID").Visible = False

        AddDuplicateFingerprintGridColumn(dgvDuplicates, "SecondFingerprintID", "SecondFingerprintID", 5)
        dgvDuplicates.Columns("SecondFingerprintID").Visible = False

        AddDuplicateFingerprintGridColumn(dgvDuplicates, "FirstStudent", "الطالب الأول", 175)
        AddDuplicateFingerprintGridColumn(dgvDuplicates, "FirstNationalID", "هوية الطالب الأول", 125)
        AddDuplicateFingerprintGridColumn(dgvDuplicates, "FirstFinger", "إصبع الطالب الأول", 125)

        AddDuplicateFingerprintGridColumn(dgvDuplicates, "SecondStudent", "الطالب الثاني", 175)
        AddDuplicateFingerprintGridColumn(dgvDuplicates, "SecondNationalID", "هوية الطالب الثاني", 125)
        AddDuplicateFingerprintGridColumn(dgvDuplicates, "SecondFinger", "إصبع الطالب الثاني", 125)

        AddDuplicateFingerprintGridColumn(dgvDuplicates, "MatchScore", "درجة المطابقة", 100)
        AddDuplicateFingerprintGridColumn(dgvDuplicates, "DeviceID", "الجهاز", 70)

        Dim btnBackDuplicate As Button = CreateStandardScreenBackButton(
        "btnBackDuplicateFingerprintScan"
    )

        btnBackDuplicate.Left = 35
        btnBackDuplicate.Top =
        pnl.ClientSize.Height - btnBackDuplicate.Height - 20
        btnBackDuplicate.Anchor =
        AnchorStyles.Bottom Or AnchorStyles.Left

        AddHandler btnBackDuplicate.Click,
        Sub()
            ShowFingerprintTiles()
        End Sub

        pnl.Controls.Add(topBar)
        pnl.Controls.Add(dgvDuplicates)
        pnl.Controls.Add(btnBackDuplicate)

        ' Buttons are laid out right to left from the bar's right edge with 10-pixel gaps, scan
        ' first, then clear, then delete, and the status label fills what remains on the left with
        ' at least 200 pixels.
        AddHandler topBar.Resize,
        Sub()
            btnScan.Left = topBar.ClientSize.Width - btnScan.Width - 18
            btnRefresh.Left = btnScan.Left - btnRefresh.Width - 10
            btnDeleteDuplicate.Left = btnRefresh.Left - btnDeleteDuplicate.Width - 10
            lblStatus.Left = 18
            lblStatus.Width = Math.Max(200, btnDeleteDuplicate.Left - 36)
        End Sub

        ' The same placement runs once now, because Resize only fires on later size changes.
        btnScan.Left = topBar.ClientSize.Width - btnScan.Width - 18
        btnRefresh.Left = btnScan.Left - btnRefresh.Width - 10
        btnDeleteDuplicate.Left = btnRefresh.Left - btnDeleteDuplicate.Width - 10
        lblStatus.Left = 18
        lblStatus.Width = Math.Max(200, btnDeleteDuplicate.Left - 36)

        ' Clearing only resets the grid, progress and status text; nothing in the database
        ' changes.
        AddHandler btnRefresh.Click,
        Sub()
            dgvDuplicates.Rows.Clear()
            progress.Value = 0

            btnDeleteDuplicate.Enabled = False

            lblStatus.ForeColor = Color.FromArgb(70, 78, 92)
            lblStatus.Text = "اضغط بدء الفحص لمقارنة جميع البصمات النشطة"
        End Sub

        ' Delete follows the selection: it is enabled only when the grid has rows and one of them
        ' is selected.
        AddHandler dgvDuplicates.SelectionChanged,
        Sub()
            btnDeleteDuplicate.Enabled =
            dgvDuplicates.Rows.Count > 0 AndAlso
            dgvDuplicates.SelectedRows.Count > 0
        End Sub

        AddHandler btnDeleteDuplicate.Click,
        Sub()
            DeleteSelectedDuplicateFingerprint(dgvDuplicates,
                                           btnDeleteDuplicate,
                                           lblStatus)
        End Sub

        AddHandler btnScan.Click,
        Sub()
            RunDuplicateFingerprintScan(dgvDuplicates,
                                    progress,
                                    lblStatus,
                                    btnScan,
                                    btnRefresh,
                                    btnDeleteDuplicate)
        End Sub

        ' ResumeLayout(True) applies the pending layout so anchored controls take their positions
        ' against the final panel size.
        pnl.ResumeLayout(True)

    End Sub

    ''' <summary>
    ''' Adds one text column whose Name is the key used by the cell lookups elsewhere, with header
    ''' text and width as given; sorting by header click stays on, which is harmless because cells
    ''' are always read by column name from the selected row.
    ''' </summary>
    Private Sub AddDuplicateFingerprintGridColumn(dgv As DataGridView, _
                                              columnName As String, _
                                              headerText As String, _
                                              columnWidth As Integer)

        Dim col As New DataGridViewTextBoxColumn()
        col.Name = columnName
        col.HeaderText = headerText
        col.Width = columnWidth
        col.SortMode = DataGridViewColumnSortMode.Automatic
        dgv.Columns.Add(col)

    End Sub

    ''' <summary>
    ''' Deletes one side of the selected duplicate pair. A three-way dialog chooses which: Yes
    ''' removes the second student's template, No removes the first's, and Cancel, the default
    ''' button, stops. The record is deleted by its StudentFingerprintID; on success only the
    ''' selected grid row is removed, so other listed pairs that include the same template stay
    ''' until the next scan.
    ''' </summary>
    Private Sub DeleteSelectedDuplicateFingerprint(dgv As DataGridView, _
                                               btnDeleteDuplicate As Button, _
                                               lblStatus As Label)

        ' With no selection the delete button is also switched off so its state matches the grid.
        If dgv.SelectedRows.Count = 0 Then
            btnDeleteDuplicate.Enabled = False
            AppMsg.Warning("حدد حالة التكرار من الجدول أولًا.")
            Exit Sub
        End If

        Dim selectedRow As DataGridViewRow = dgv.SelectedRows(0)

        ' Ids come from the hidden columns filled by the scan; names and fingers are read only for
        ' the dialog and status messages.
        Dim firstFingerprintID As Integer = Convert.ToInt32(selectedRow.Cells("FirstFingerprintID").Value)

        Dim secondFingerprintID As Integer = Convert.ToInt32(selectedRow.Cells("SecondFingerprintID").Value)

        Dim firstStudentName As String = Convert.ToString(selectedRow.Cells("FirstStudent").Value)

        Dim firstFinger As String = Convert.ToString(selectedRow.Cells("FirstFinger").Value)

        Dim secondStudentName As String = Convert.ToString(selectedRow.Cells("SecondStudent").Value)

        Dim secondFinger As String = Convert.ToString(selectedRow.Cells("SecondFinger").Value)

        ' The right-aligned, right-to-left reading options lay out the Arabic text properly, and
        ' Button3 makes Cancel the default so pressing Enter deletes nothing.
        Dim result As DialogResult = MessageBox.Show("تم تحديد بصمتين متطابقتين:" & vbCrLf & vbCrLf & "نعم: حذف بصمة الطالب الثاني" & vbCrLf & secondStudentName & " — " & secondFinger & vbCrLf & vbCrLf & "لا: حذف بصمة الطالب الأول" & vbCrLf & firstStudentName & " — " & firstFinger & vbCrLf & vbCrLf & "إلغاء: عدم الحذف", "تحديد البصمة المراد حذفها", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button3, MessageBoxOptions.RightAlign Or MessageBoxOptions.RtlReading)

        If result = DialogResult.Cancel Then Exit Sub

        Dim fingerprintIDToDelete As Integer
        Dim studentNameToDelete As String
        Dim fingerToDelete As String

        ' Any result other than Cancel or Yes lands in the Else branch, which picks the first
        ' student's template.
        If result = DialogResult.Yes Then
            fingerprintIDToDelete = secondFingerprintID
            studentNameToDelete = secondStudentName
            fingerToDelete = secondFinger
        Else
            fingerprintIDToDelete = firstFingerprintID
            studentNameToDelete = firstStudentName
            fingerToDelete = firstFinger
        End If

        Try
            Using cn As New SqlClient.SqlConnection(ModuleConnection.ConnectionString)
                cn.Open()

                ' The id is passed as a parameter, and since it is the record key the statement
                ' targets a single row.
                Using cmd As New SqlClient.SqlCommand("DELETE FROM StudentFingerprints " & "WHERE StudentFingerprintID = @ID", cn)

                    cmd.Parameters.AddWithValue("@ID", fingerprintIDToDelete)

                    Dim deletedRows As Integer = cmd.ExecuteNonQuery()
                    ' Zero affected rows means the template is no longer there; the grid row is
                    ' left in place, and Exit Sub still disposes the command and connection.
                    If deletedRows <= 0 Then
                        AppMsg.Warning("لم يتم العثور على البصمة المحددة في قاعدة البيانات.")
                        Exit Sub
                    End If

                End Using
            End Using

            ' The grid row is removed only after the database confirmed the delete.
            dgv.Rows.Remove(selectedRow)

            btnDeleteDuplicate.Enabled = dgv.Rows.Count > 0 AndAlso dgv.SelectedRows.Count > 0

            lblStatus.ForeColor = Color.FromArgb(46, 125, 50)
            lblStatus.Text = "تم حذف بصمة " & studentNameToDelete & " — " & fingerToDelete & " بنجاح"

            AppMsg.Success("تم حذف البصمة المحددة بنجاح." & vbCrLf & studentNameToDelete & " — " & fingerToDelete)

        Catch ex As Exception
            ' Connection and SQL errors leave the grid unchanged and are reported with the
            ' exception message.
            AppMsg.Error("تعذر حذف البصمة المحددة:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the pairwise comparison off the UI thread. Buttons are disabled first so a second scan
    ''' or a delete cannot start mid-run. The worker loads the engine and templates, compares each
    ''' template with each later one, and queues every UI update through BeginInvoke on the grid.
    ''' Matches are collected in a list and added to the grid in one UI call at the end, so the grid
    ''' stays empty until the scan finishes.
    ''' </summary>
    Private Sub RunDuplicateFingerprintScan(dgv As DataGridView, _
                                        progress As ProgressBar, _
                                        lblStatus As Label, _
                                        btnScan As Button, _
                                        btnRefresh As Button, _
                                        btnDeleteDuplicate As Button)

        btnScan.Enabled = False
        btnRefresh.Enabled = False
        btnDeleteDuplicate.Enabled = False

        dgv.Rows.Clear()

        progress.Minimum = 0
        progress.Maximum = 1
        progress.Value = 0

        lblStatus.ForeColor = Color.FromArgb(35, 105, 190)
        lblStatus.Text = "جارٍ تحميل قوالب البصمات من قاعدة البيانات..."

        ' The grid is the control used to marshal back to the UI thread, so its handle must still
        ' exist when the queued calls run.
        Dim currentControl As Control = dgv

        Task.Factory.StartNew(
            Sub()
                Dim duplicateItems As New List(Of DuplicateFingerprintResultItem)
                Dim compareBuffer As IntPtr = Nothing
                Dim createdDbHandle As Boolean = False
                Dim templateList As List(Of DuplicateFingerprintTemplateItem)
                Dim totalComparisons As Integer
                Dim duplicateCount As Integer = 0
                Dim comparisonNumber As Integer = 0
                Dim resultRow As DuplicateFingerprintResultItem

                Try
                    ' createdDbHandle records whether this scan opened the comparison handle,
                    ' which decides in Finally whether to free it.
                    EnsureZk9500MatchEngine(createdDbHandle)

                    templateList = LoadDuplicateFingerprintTemplates()

                    ' Fewer than two templates means there is no pair to compare. Exit Sub inside
                    ' Try still runs Finally, so a handle opened for this scan is freed.
                    If templateList.Count < 2 Then
                        currentControl.BeginInvoke(New MethodInvoker(
                            Sub()
                                progress.Maximum = 1
                                progress.Value = 1
                                btnScan.Enabled = True
                                btnRefresh.Enabled = True
                                btnDeleteDuplicate.Enabled = dgv.Rows.Count > 0
                                lblStatus.ForeColor = Color.FromArgb(46, 125, 50)
                                lblStatus.Text = "لا يوجد عدد كافٍ من البصمات للمقارنة."
                                AppMsg.Info("لا يوجد عدد كافٍ من البصمات للمقارنة.")
                            End Sub))
                        Exit Sub
                    End If

                    ' Number of unordered pairs, n times (n minus 1) divided by 2: 5 templates
                    ' give 10 comparisons and 100 give 4,950. The integer division is exact
                    ' because one of n and n minus 1 is even.
                    totalComparisons = (templateList.Count * (templateList.Count - 1)) \ 2

                    currentControl.BeginInvoke(New MethodInvoker(
                        Sub()
                            progress.Maximum = totalComparisons
                            progress.Value = 0
                            lblStatus.ForeColor = Color.FromArgb(35, 105, 190)
                            lblStatus.Text = "جارٍ مقارنة " & templateList.Count.ToString("N0") & " بصمة داخل السيرفر..."
                        End Sub))

                    ' A 4096-byte unmanaged buffer is passed to each match call and released in
                    ' Finally whatever the outcome.
                    compareBuffer = Marshal.AllocHGlobal(4096)

                    For i As Integer = 0 To templateList.Count - 1
                        ' j starts after i, so each pair is compared once and no template is
                        ' compared with itself; templates of the same student on different fingers
                        ' are compared as well.
                        For j As Integer = i + 1 To templateList.Count - 1

                            comparisonNumber += 1

                            Dim score As Integer = 0

                            ' A Nothing result from the SDK call leaves the score at 0, which
                            ' never counts as a match.
                            If InvokeZk9500Sdk(
"DBMatch",
zk9500DbHandle,
templateList(i).TemplateBytes,
templateList(j).TemplateBytes,
compareBuffer,
4096
) IsNot Nothing Then

                                score = CInt(InvokeZk9500Sdk(
"DBMatch",
zk9500DbHandle,
templateList(i).TemplateBytes,
templateList(j).TemplateBytes,
compareBuffer,
4096
))

                            End If

                            ' Scores of 50 or more count as a duplicate. The first side is the
                            ' template earlier in load order, and the device shown is the first
                            ' side's device.
                            If score >= 50 Then
                                duplicateCount += 1

                                resultRow = New DuplicateFingerprintResultItem()
                                resultRow.FirstFingerprintID = templateList(i).StudentFingerprintID
                                resultRow.SecondFingerprintID = templateList(j).StudentFingerprintID
                                resultRow.FirstStudent = templateList(i).StudentName
                                resultRow.FirstNationalID = templateList(i).NationalID
                                resultRow.FirstFinger = GetStudentFingerName(templateList(i).FingerIndex)
                                resultRow.SecondStudent = templateList(j).StudentName
                                resultRow.SecondNationalID = templateList(j).NationalID
                                resultRow.SecondFinger = GetStudentFingerName(templateList(j).FingerIndex)
                                resultRow.Score = score
                                resultRow.DeviceID = templateList(i).DeviceID
                                duplicateItems.Add(resultRow)
                            End If

                            ' Called for every comparison; the reporter decides how often to touch
                            ' the UI.
                            ReportDuplicateFingerprintProgress(currentControl, progress, lblStatus, comparisonNumber, totalComparisons, duplicateCount)
                        Next
                    Next
                Catch ex As Exception
                    ' Any failure, such as a missing SDK file, a failed init or a database error,
                    ' re-enables the buttons and reports the message. Matches found before the
                    ' failure are not shown, since Exit Sub skips the final grid fill and the grid
                    ' was cleared at the start.
                    currentControl.BeginInvoke(New MethodInvoker(
                        Sub()
                            progress.Value = 0
                            btnScan.Enabled = True
                            btnRefresh.Enabled = True
                            btnDeleteDuplicate.Enabled = dgv.Rows.Count > 0
                            lblStatus.ForeColor = Color.FromArgb(211, 47, 47)
                            lblStatus.Text = "تعذر تشغيل فحص التكرار."
                            AppMsg.Error("تعذر تشغيل فحص التكرار بالكامل." & vbCrLf & "السبب: " & ex.Message)
                        End Sub))
                    Exit Sub
                Finally
                    ' Frees the buffer, and frees the comparison handle only if this scan created
                    ' it, resetting the shared field so the next scan opens a fresh one; a handle
                    ' that existed before the scan is left open.
                    If compareBuffer <> IntPtr.Zero Then Marshal.FreeHGlobal(compareBuffer)
                    If createdDbHandle AndAlso zk9500DbHandle <> IntPtr.Zero Then
                        InvokeZk9500Sdk("DBFree", zk9500DbHandle)
                        zk9500DbHandle = IntPtr.Zero
                    End If
                End Try

                ' Reached only after every comparison finished without error; this queued call
                ' fills the grid, selects the first row and restores the buttons.
                currentControl.BeginInvoke(New MethodInvoker(
                    Sub()
                        For Each item As DuplicateFingerprintResultItem In duplicateItems

                            ' Values are positional and must follow the column order set in
                            ' ShowDuplicateFingerprintScan, with the two hidden ids first.
                            dgv.Rows.Add(
item.FirstFingerprintID,
item.SecondFingerprintID,
item.FirstStudent,
item.FirstNationalID,
item.FirstFinger,
item.SecondStudent,
item.SecondNationalID,
item.SecondFinger,
item.Score.ToString("N0"),
item.DeviceID.ToString("N0")
)

                        Next

                        ' The first row is selected explicitly so delete has a target right away.
                        dgv.ClearSelection()

                        If dgv.Rows.Count > 0 Then
                            dgv.Rows(0).Selected = True
                        End If

                        progress.Value = progress.Maximum
                        btnScan.Enabled = True
                        btnRefresh.Enabled = True

                        btnDeleteDuplicate.Enabled = dgv.Rows.Count > 0

                        If duplicateItems.Count = 0 Then

                            lblStatus.ForeColor = Color.FromArgb(46, 125, 50)
                            lblStatus.Text = "تم الفحص ولم يتم العثور على بصمات مكررة."

                            AppMsg.Info("تم مقارنة جميع البصمات ولم يتم العثور على تكرار.")

                        Else

                            lblStatus.ForeColor = Color.FromArgb(46, 125, 50)
                            lblStatus.Text = "تم العثور على " & duplicateItems.Count.ToString("N0") & " حالة تكرار. حدد الصف ثم اضغط حذف التكرار المحدد."
                        End If
                    End Sub))
            End Sub)

    End Sub

    ''' <summary>
    ''' Throttles progress updates: the UI is touched only on every 25th comparison and on the last
    ''' one. With 4,950 comparisons that is 198 queued updates instead of 4,950.
    ''' </summary>
    Private Sub ReportDuplicateFingerprintProgress(uiControl As Control, _
                                               progress As ProgressBar, _
                                               lblStatus As Label, _
                                               comparisonNumber As Integer, _
                                               totalComparisons As Integer, _
                                               duplicateCount As Integer)

        If comparisonNumber <> totalComparisons AndAlso comparisonNumber Mod 25 <> 0 Then
            Exit Sub
        End If

        ' The counts are copied into locals captured by the queued delegate, so it shows the
        ' values from the moment of the call.
        Dim currentComparison As Integer = comparisonNumber
        Dim currentDuplicateCount As Integer = duplicateCount

        uiControl.BeginInvoke(New MethodInvoker(
            Sub()
                progress.Value = currentComparison
                lblStatus.ForeColor = Color.FromArgb(35, 105, 190)
                lblStatus.Text = "جارٍ الفحص... تمت مقارنة " & currentComparison.ToString("N0") & " من أصل " & totalComparisons.ToString("N0") & " | البصمات المكررة: " & currentDuplicateCount.ToString("N0")
            End Sub))

    End Sub


    ''' <summary>
    ''' Loads the matching SDK on first use and makes sure a comparison handle is open. The assembly
    ''' is loaded by path through reflection, and its type and the handle are kept in form fields,
    ''' so later calls skip loading and Init. A handle is created only when none exists, and
    ''' createdDbHandle tells the caller it owns that handle; every failure is thrown as an
    ''' exception for the caller to report.
    ''' </summary>
    Private Sub EnsureZk9500MatchEngine(ByRef createdDbHandle As Boolean)
        ' Reset first so an exception raised before a handle is created leaves the caller nothing
        ' to free.
        createdDbHandle = False

        If zk9500SdkType Is Nothing Then
            Dim sdkPath As String = FindZk9500ManagedSdkFile()

            If sdkPath = "" Then
                Throw New FileNotFoundException("لم يتم العثور على ملف libzkfpcsharp.dll")
            End If

            zk9500SdkAssembly = System.Reflection.Assembly.LoadFrom(sdkPath)
            ' GetType with throwOnError True raises an error when the assembly lacks the expected
            ' type instead of returning Nothing.
            zk9500SdkType = zk9500SdkAssembly.GetType("libzkfpcsharp.zkfp2", True, False)

            Dim initResult As Integer = Convert.ToInt32(InvokeZk9500Sdk("Init"))

            ' Init returns 0 on success here; any other code aborts, with the code included in the
            ' message.
            If initResult <> 0 Then
                Throw New InvalidOperationException("فشلت تهيئة محرك البصمة. رمز الخطأ: " & initResult.ToString())
            End If
        End If

        If zk9500DbHandle = IntPtr.Zero Then
            zk9500DbHandle = CType(InvokeZk9500Sdk("DBInit"), IntPtr)
            createdDbHandle = True
        End If

        ' A zero handle after DBInit means the engine could not open a comparison context.
        If zk9500DbHandle = IntPtr.Zero Then
            Throw New InvalidOperationException("تعذر تشغيل محرك مقارنة البصمات.")
        End If

    End Sub

    ''' <summary>
    ''' Reads every active fingerprint that has template data, joined to its contact for a display
    ''' name, ordered by contact and finger index. Rows whose stored bytes are empty, blank or not
    ''' valid Base64 text are skipped without notice, so the scan runs only on templates that
    ''' decode.
    ''' </summary>
    Private Function LoadDuplicateFingerprintTemplates() As List(Of DuplicateFingerprintTemplateItem)
        Dim result As New List(Of DuplicateFingerprintTemplateItem)

        Using cn As New SqlClient.SqlConnection(ModuleConnection.ConnectionString)
            cn.Open()

            ' A NULL IsActive counts as active; only explicit values other than 1 are excluded.
            ' The LEFT JOIN keeps templates whose contact is missing, giving them an empty name.
            Dim sql As String =
        "SELECT SF.StudentFingerprintID, " &
        "SF.ContactID, SF.NationalID, " &
        "SF.DeviceID, SF.FingerIndex, " &
        "SF.TemplateData, " &
        "ISNULL(C.FullName, N'') AS StudentName " &
        "FROM StudentFingerprints SF " &
        "LEFT JOIN WhatsAppContacts C ON C.ContactID = SF.ContactID " &
        "WHERE ISNULL(SF.IsActive, 1) = 1 " &
        "AND SF.TemplateData IS NOT NULL " &
        "AND DATALENGTH(SF.TemplateData) > 0 " &
        "ORDER BY SF.ContactID, SF.FingerIndex"

            Using cmd As New SqlClient.SqlCommand(sql, cn)
                Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()

                    While dr.Read()

                        Dim rawTemplate As Byte() = CType(dr("TemplateData"), Byte())
                        If rawTemplate Is Nothing OrElse rawTemplate.Length = 0 Then Continue While

                        ' TemplateData holds Base64 text stored as UTF-8 bytes; the text is
                        ' decoded back into the raw template bytes that the match engine compares.
                        Dim templateText As String = System.Text.Encoding.UTF8.GetString(rawTemplate).Trim()
                        If templateText = "" Then Continue While

                        Dim templateBytes As Byte()
                        Try
                            templateBytes = Convert.FromBase64String(templateText)
                        Catch
                            Continue While
                        End Try

                        Dim item As New DuplicateFingerprintTemplateItem()
                        item.StudentFingerprintID = Convert.ToInt32(dr("StudentFingerprintID"))
                        item.ContactID = Convert.ToInt32(dr("ContactID"))
                        item.StudentName = dr("StudentName").ToString()

                        ' A student without a name is shown by national id so grid rows never show
                        ' a blank student.
                        If item.StudentName.Trim() = "" Then
                            item.StudentName = dr("NationalID").ToString()
                        End If

                        item.NationalID = dr("NationalID").ToString()
                        item.DeviceID = Convert.ToInt32(dr("DeviceID"))
                        item.FingerIndex = Convert.ToInt32(dr("FingerIndex"))
                        item.TemplateBytes = templateBytes

                        result.Add(item)

                    End While

                End Using
            End Using
        End Using

        Return result

    End Function

End Class
