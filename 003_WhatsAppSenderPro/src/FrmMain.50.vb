' Manages the manual-attendance screen of the main form: it works out late minutes for a row,
' opens a modal editor for a late row's punch time, formats and custom-paints the grid cells by
' status, builds the styled cards, filter fields, buttons and grid, and makes sure the day-mode
' table exists. All grid logic reads and writes the shared dgvManualAttendance cells named
' AttendanceStatus, FirstPunchTime and LateMinutes. FirstPunchTime is stored as HH:mm:ss text, and
' the editor writes that exact format. After an edit, late minutes are recomputed, the row is
' invalidated so the painting handler redraws its badge, and the summary is refreshed.
Option Strict Off

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Device.Location
Imports System.Globalization
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class FrmMain
    Inherits Form


    ''' <summary>
    ''' Recomputes LateMinutes from FirstPunchTime for one row. shiftStartOverride lets a caller
    ''' supply a shift start; otherwise the shift rule for the date in dtpManualAttendanceDate is
    ''' used. The method changes nothing when fingerprint mode is on, the grid is gone, or the index
    ''' is out of range.
    ''' </summary>
    Private Sub UpdateManualLateMinutesForRow(rowIndex As Integer, Optional shiftStartOverride As TimeSpan? = Nothing)
        If IsFingerprintEnabled() Then Return
        If dgvManualAttendance Is Nothing OrElse dgvManualAttendance.IsDisposed Then Return
        If rowIndex < 0 OrElse rowIndex >= dgvManualAttendance.Rows.Count Then Return

        Dim row As DataGridViewRow = dgvManualAttendance.Rows(rowIndex)
        Dim statusText As String = Convert.ToString(row.Cells("AttendanceStatus").Value).Trim()
        ' Only rows with the late status get a recomputed value; rows with other statuses keep
        ' whatever LateMinutes they already hold.
        If statusText <> "متأخر" Then Exit Sub

        Dim punchText As String = Convert.ToString(row.Cells("FirstPunchTime").Value).Trim()
        Dim parsedPunchTime As DateTime
        ' The punch must be exactly HH:mm:ss with two-digit hours. A value like "8:05" fails the
        ' parse and leaves LateMinutes unchanged.
        If Not DateTime.TryParseExact(punchText, "HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, parsedPunchTime) Then Exit Sub

        Dim attendanceDate As Date = dtpManualAttendanceDate.Value.Date
        Dim shiftStart As TimeSpan
        If shiftStartOverride.HasValue Then
            shiftStart = shiftStartOverride.Value
        Else
            shiftStart = GetAttendanceShiftRuleForDate(attendanceDate).StartTime
        End If

        ' Only times of day are compared, and partial minutes are floored. Example: a punch at
        ' 08:17:45 against a 08:00 start gives 17.75, which becomes 17. A punch at 07:55:00 gives
        ' -5, which is clamped to 0.
        Dim lateMinutes As Integer = CInt(Math.Max(0.0, Math.Floor((parsedPunchTime.TimeOfDay - shiftStart).TotalMinutes)))
        row.Cells("LateMinutes").Value = lateMinutes
    End Sub
    ''' <summary>
    ''' Opens a modal hour/minute/second picker for a late row. On OK it writes the chosen time back
    ''' to FirstPunchTime and refreshes the dependent values. It uses the same guards as
    ''' UpdateManualLateMinutesForRow.
    ''' </summary>
    Private Sub ShowManualLateTimeEditor(rowIndex As Integer)
        If IsFingerprintEnabled() Then Return
        If dgvManualAttendance Is Nothing OrElse dgvManualAttendance.IsDisposed Then Return
        If rowIndex < 0 OrElse rowIndex >= dgvManualAttendance.Rows.Count Then Return

        Dim row As DataGridViewRow = dgvManualAttendance.Rows(rowIndex)
        Dim statusText As String = Convert.ToString(row.Cells("AttendanceStatus").Value).Trim()
        If statusText <> "متأخر" Then Exit Sub

        ' Falls back to the current clock time when the stored punch text is missing or not in
        ' HH:mm:ss form, so the picker always opens on a valid time.
        Dim initialTime As DateTime = DateTime.Now
        Dim parsedPunchTime As DateTime
        If DateTime.TryParseExact(Convert.ToString(row.Cells("FirstPunchTime").Value).Trim(), "HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, parsedPunchTime) Then
            initialTime = DateTime.Today.Add(parsedPunchTime.TimeOfDay)
        End If

        Using editorDialog As New Form()
            Dim editorTitleLabel As Label
            Dim editorHintLabel As Label
            Dim hourInput As NumericUpDown
            Dim minuteInput As NumericUpDown
            Dim secondInput As NumericUpDown
            Dim selectedTimeLabel As Label
            Dim updateSelectedTimeLabel As Action

            editorDialog.Text = "تعديل وقت حضور المتأخر | DRAVOVO"
            editorDialog.ClientSize = New Size(470, 292)
            editorDialog.FormBorderStyle = FormBorderStyle.None
            editorDialog.MaximizeBox = False
            editorDialog.MinimizeBox = False
            editorDialog.ShowInTaskbar = False
            editorDialog.StartPosition = FormStartPosition.CenterParent
            editorDialog.RightToLeft = RightToLeft.Yes
            editorDialog.RightToLeftLayout = True
            editorDialog.BackColor = Color.FromArgb(247, 249, 252)
            editorDialog.Font = New Font("Cairo", 9.0!, FontStyle.Regular)

            Dim editorShell As New Panel() With {
            .Dock = DockStyle.Fill,
            .RightToLeft = RightToLeft.No
        }
            editorDialog.Controls.Add(editorShell)

            Dim editorHeader As New Panel() With {
            .BackColor = Color.FromArgb(8, 31, 78)
        }
            editorHeader.SetBounds(0, 0, 470, 58)
            editorShell.Controls.Add(editorHeader)

            editorTitleLabel = New Label() With {
            .Text = "تعديل وقت حضور الطالب",
            .Font = New Font("Cairo", 11.0!, FontStyle.Bold),
            .ForeColor = Color.White,
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes
        }
            editorTitleLabel.SetBounds(20, 10, 428, 37)
            editorHeader.Controls.Add(editorTitleLabel)

            editorHintLabel = New Label() With {
            .Text = "حدد الساعة والدقيقة والثانية، ثم اضغط اعتماد الوقت",
            .Font = New Font("Cairo", 8.0!, FontStyle.Regular),
            .ForeColor = Color.FromArgb(85, 100, 120),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes
        }
            editorHintLabel.SetBounds(24, 71, 422, 28)
            editorShell.Controls.Add(editorHintLabel)

            Dim hourHeaderLabel As New Label() With {
            .Text = "الساعة",
            .TextAlign = ContentAlignment.MiddleCenter
        }
            hourHeaderLabel.SetBounds(42, 105, 92, 23)
            editorShell.Controls.Add(hourHeaderLabel)

            Dim minuteHeaderLabel As New Label() With {
            .Text = "الدقيقة",
            .TextAlign = ContentAlignment.MiddleCenter
        }
            minuteHeaderLabel.SetBounds(190, 105, 92, 23)
            editorShell.Controls.Add(minuteHeaderLabel)

            Dim secondHeaderLabel As New Label() With {
            .Text = "الثانية",
            .TextAlign = ContentAlignment.MiddleCenter
        }
            secondHeaderLabel.SetBounds(338, 105, 92, 23)
            editorShell.Controls.Add(secondHeaderLabel)

            ' Minimum and Maximum come before Value in the initializer, so the value is checked
            ' against the 0–23 range. The minute and second pickers are limited to 0–59 in the
            ' same way, which keeps the TimeSpan built on OK valid.
            hourInput = New NumericUpDown() With {
            .Minimum = 0D,
            .Maximum = 23D,
            .Value = initialTime.Hour,
            .TextAlign = HorizontalAlignment.Center,
            .RightToLeft = RightToLeft.No,
            .Font = New Font("Segoe UI", 12.0!, FontStyle.Bold)
        }
            hourInput.SetBounds(40, 132, 96, 33)
            editorShell.Controls.Add(hourInput)

            minuteInput = New NumericUpDown() With {
            .Minimum = 0D,
            .Maximum = 59D,
            .Value = initialTime.Minute,
            .TextAlign = HorizontalAlignment.Center,
            .RightToLeft = RightToLeft.No,
            .Font = New Font("Segoe UI", 12.0!, FontStyle.Bold)
        }
            minuteInput.SetBounds(188, 132, 96, 33)
            editorShell.Controls.Add(minuteInput)

            secondInput = New NumericUpDown() With {
            .Minimum = 0D,
            .Maximum = 59D,
            .Value = initialTime.Second,
            .TextAlign = HorizontalAlignment.Center,
            .RightToLeft = RightToLeft.No,
            .Font = New Font("Segoe UI", 12.0!, FontStyle.Bold)
        }
            secondInput.SetBounds(336, 132, 96, 33)
            editorShell.Controls.Add(secondInput)

            ' The separators sit in the gaps between the three pickers: 145–179 lies between hour
            ' and minute, and 293–327 lies between minute and second.
            Dim firstSeparatorLabel As New Label() With {
            .Text = ":",
            .Font = New Font("Segoe UI", 15.0!, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter
        }
            firstSeparatorLabel.SetBounds(293, 132, 34, 33)
            editorShell.Controls.Add(firstSeparatorLabel)

            Dim secondSeparatorLabel As New Label() With {
            .Text = ":",
            .Font = New Font("Segoe UI", 15.0!, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter
        }
            secondSeparatorLabel.SetBounds(145, 132, 34, 33)
            editorShell.Controls.Add(secondSeparatorLabel)

            selectedTimeLabel = New Label() With {
            .Font = New Font("Segoe UI", 10.0!, FontStyle.Bold),
            .ForeColor = Color.FromArgb(8, 74, 145),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.No
        }
            selectedTimeLabel.SetBounds(125, 174, 220, 25)
            editorShell.Controls.Add(selectedTimeLabel)

            ' Rebuilds the preview text as zero-padded hh:mm:ss from the three pickers. For
            ' example, 8, 5 and 3 show as 08:05:03.
            updateSelectedTimeLabel = Sub()
                                          If selectedTimeLabel Is Nothing Then Exit Sub
                                          selectedTimeLabel.Text = "الوقت المحدد: " & hourInput.Value.ToString("00") & ":" & minuteInput.Value.ToString("00") & ":" & secondInput.Value.ToString("00")
                                      End Sub

            AddHandler hourInput.ValueChanged, Sub() updateSelectedTimeLabel()
            AddHandler minuteInput.ValueChanged, Sub() updateSelectedTimeLabel()
            AddHandler secondInput.ValueChanged, Sub() updateSelectedTimeLabel()
            ' The pickers were given their initial values before these handlers were attached, so
            ' the preview is filled once here. Without this call it would stay blank until the
            ' first change.
            updateSelectedTimeLabel()

            Dim editorFooter As New Panel()
            editorFooter.SetBounds(0, 202, 470, 90)
            editorFooter.BackColor = Color.White
            editorShell.Controls.Add(editorFooter)
            editorFooter.BringToFront()

            Dim saveTimeButton As New Button() With {
            .Text = "اعتماد الوقت",
            .DialogResult = DialogResult.OK,
            .Font = New Font("Cairo", 9.0!, FontStyle.Bold),
            .ForeColor = Color.White,
            .BackColor = Color.FromArgb(8, 74, 145),
            .FlatStyle = FlatStyle.Flat
        }
            saveTimeButton.FlatAppearance.BorderSize = 0
            saveTimeButton.SetBounds(252, 13, 173, 40)
            editorFooter.Controls.Add(saveTimeButton)

            Dim cancelEditButton As New Button() With {
            .Text = "إلغاء",
            .DialogResult = DialogResult.Cancel,
            .Font = New Font("Cairo", 9.0!, FontStyle.Regular),
            .ForeColor = Color.FromArgb(50, 65, 85),
            .BackColor = Color.FromArgb(239, 243, 249),
            .FlatStyle = FlatStyle.Flat
        }
            cancelEditButton.FlatAppearance.BorderColor = Color.FromArgb(205, 215, 227)
            cancelEditButton.SetBounds(45, 13, 173, 40)
            editorFooter.Controls.Add(cancelEditButton)

            ' Enter confirms and Escape cancels. Both buttons also set DialogResult directly, so
            ' either one closes the dialog.
            editorDialog.AcceptButton = saveTimeButton
            editorDialog.CancelButton = cancelEditButton

            If editorDialog.ShowDialog(Me) = DialogResult.OK Then
                ' Fingerprint mode is checked again after the modal dialog closes, so no cell is
                ' written if the mode is now on.
                If IsFingerprintEnabled() Then Return
                Dim selectedTime As New TimeSpan(Convert.ToInt32(hourInput.Value), Convert.ToInt32(minuteInput.Value), Convert.ToInt32(secondInput.Value))
                ' The value is written with the same invariant HH:mm:ss format that
                ' UpdateManualLateMinutesForRow parses. Changing this format would make that parse
                ' fail silently and leave LateMinutes stale.
                row.Cells("FirstPunchTime").Value = DateTime.Today.Add(selectedTime).ToString("HH:mm:ss", CultureInfo.InvariantCulture)
                ' No override is passed here, so the shift start comes from the rule for the
                ' currently selected attendance date.
                UpdateManualLateMinutesForRow(rowIndex)
                ' The row is invalidated so the custom LateMinutes painter redraws its badge with
                ' the new value.
                dgvManualAttendance.InvalidateRow(rowIndex)
                UpdateManualAttendanceSummary()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Turns a minute count into a short Arabic duration label. Negative input is treated as 0.
    ''' Examples: 45 gives "45 د", 120 gives "2 س", 135 gives "2 س و15 د", and -3 gives "0 د".
    ''' </summary>
    Private Function FormatManualLateDuration(totalMinutes As Integer) As String
        Dim safeMinutes As Integer = Math.Max(0, totalMinutes)
        If safeMinutes < 60 Then Return safeMinutes.ToString() + " د"

        ' Integer division and Mod split the total into whole hours and leftover minutes. For
        ' example, 135 splits into 2 and 15.
        Dim hours As Integer = safeMinutes \ 60
        Dim minutes As Integer = safeMinutes Mod 60
        If minutes = 0 Then Return hours.ToString() + " س"
        Return hours.ToString() + " س و" + minutes.ToString() + " د"
    End Function

    ''' <summary>
    ''' Draws the LateMinutes cell as a badge instead of the raw number. Late rows with a positive
    ''' count get a gradient fill and a formatted duration; every other row shows a plain "0".
    ''' </summary>
    Private Sub ManualAttendanceGrid_CellPaintingLateMinutes(sender As Object, e As DataGridViewCellPaintingEventArgs)
        If dgvManualAttendance Is Nothing Then Exit Sub
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub
        If dgvManualAttendance.Columns(e.ColumnIndex).Name <> "LateMinutes" Then Exit Sub

        ' Setting Handled stops the grid's default painting, so this handler must draw the
        ' background, border and text itself.
        e.Handled = True
        e.PaintBackground(e.CellBounds, True)
        e.Paint(e.CellBounds, DataGridViewPaintParts.Border)

        Dim totalMinutes As Integer = 0
        ' When the cell value is not an integer, TryParse leaves totalMinutes at 0, and the row is
        ' then drawn as not late.
        Integer.TryParse(Convert.ToString(e.Value), totalMinutes)

        Dim isLateRow As Boolean = (Convert.ToString(dgvManualAttendance.Rows(e.RowIndex).Cells("AttendanceStatus").Value).Trim() = "متأخر") AndAlso (totalMinutes > 0)
        ' Rows that do not have the late status always show "0", even if an older LateMinutes
        ' value is still stored in the cell.
        Dim badgeText As String = If(isLateRow, FormatManualLateDuration(totalMinutes), "0")

        Dim badgeRect As Rectangle = e.CellBounds
        ' The badge is shrunk by 1 pixel on each side horizontally and 2 pixels vertically. For
        ' example, an 80×24 cell gives a 78×20 badge.
        badgeRect.Inflate(-1, -2)
        ' If the badge would be under 5 pixels in either direction, painting stops with only the
        ' background and border drawn. Because Handled is already true, the cell then shows no
        ' text.
        If badgeRect.Width < 5 OrElse badgeRect.Height < 5 Then Exit Sub

        If isLateRow Then
            Using gradientBrush As New LinearGradientBrush(badgeRect, Color.FromArgb(218, 232, 248), Color.FromArgb(252, 221, 221), LinearGradientMode.Horizontal)
                e.Graphics.FillRectangle(gradientBrush, badgeRect)
            End Using
        End If

        Using textFont As New Font("Tahoma", 6.5F, FontStyle.Regular)
            ' NoPrefix keeps "&" characters literal. EndEllipsis truncates long durations that
            ' don't fit the narrow cell, and RightToLeft lays out the Arabic unit text correctly.
            TextRenderer.DrawText(e.Graphics, badgeText, textFont, badgeRect, If(isLateRow, Color.FromArgb(77, 34, 63), Color.FromArgb(90, 100, 115)), TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.RightToLeft)
        End Using
    End Sub
    ''' <summary>
    ''' Builds a rounded summary card with a small title and a large value. The value label is
    ''' returned through valueLabel, which lets the caller update the count later without searching
    ''' the card's children.
    ''' </summary>
    Private Function CreateManualAttendanceSummaryCard(titleText As String, accentColor As Color, ByRef valueLabel As Label) As Panel
        Dim card As New AttendanceSurfacePanel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(4, 0, 4, 0),
            .Padding = New Padding(4),
            .BackColor = Color.White,
            .BorderColor = accentColor,
            .BorderWidth = 0.65F,
            .AccentColor = accentColor,
            .ShowAccent = True,
            .CornerRadius = 10
        }

        Dim titleLabel As New Label() With {
            .Text = titleText,
            .Dock = DockStyle.Top,
            .Height = 22,
            .Font = New Font("Cairo", 7.4F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(85, 95, 110),
            .TextAlign = ContentAlignment.BottomCenter
        }

        valueLabel = New Label() With {
            .Text = "0",
            .Dock = DockStyle.Fill,
            .Font = New Font("Cairo", 14.5F, FontStyle.Bold),
            .ForeColor = accentColor,
            .TextAlign = ContentAlignment.TopCenter
        }

        ' The Fill label is added before the Top label. Docking is laid out from the last-added
        ' control first, so the title takes its 22-pixel strip and the value fills the rest.
        ' Swapping the two calls would put the title over the value.
        card.Controls.Add(valueLabel)
        card.Controls.Add(titleLabel)
        Return card
    End Function

    ''' <summary>
    ''' Makes a card and its direct child controls select the given status when clicked. Clicks on a
    ''' child label do not reach the parent, so every child needs its own handler. Grandchildren are
    ''' not wired.
    ''' </summary>
    Private Sub WireManualAttendanceStatusCard(cardControl As Control, statusText As String)
        ' The lambda captures statusText, so each wired card keeps its own status. Calling this
        ' twice on the same card attaches the handler twice, and one click then runs it twice.
        Dim changeStateForCard As EventHandler =
            Sub(sender As Object, e As EventArgs)
                ChangeSelectedManualAttendanceStatus(statusText)
            End Sub

        If cardControl Is Nothing Then Exit Sub
        cardControl.Cursor = Cursors.Hand
        AddHandler cardControl.Click, changeStateForCard
        For Each childControl As Control In cardControl.Controls
            childControl.Cursor = Cursors.Hand
            AddHandler childControl.Click, changeStateForCard
        Next
    End Sub

    ''' <summary>
    ''' DropDownList allows only values chosen from the list, so no free text is typed into the
    ''' filter.
    ''' </summary>
    Private Function CreateManualAttendanceComboBox() As ComboBox
        Return New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Cairo", 8.2F, FontStyle.Regular),
            .FlatStyle = FlatStyle.Flat,
            .RightToLeft = RightToLeft.Yes
        }
    End Function

    ''' <summary>
    ''' Wraps a filter control in a host panel with a small title above it. The control's Dock and
    ''' Margin are overwritten so it fills the space below the title.
    ''' </summary>
    Private Function CreateManualAttendanceFilterField(titleText As String, fieldControl As Control) As Panel
        Dim fieldHost As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(4, 0, 4, 0),
            .Padding = New Padding(0),
            .BackColor = Color.Transparent,
            .RightToLeft = RightToLeft.No
        }

        Dim titleLabel As New Label() With {
            .Text = titleText,
            .Dock = DockStyle.Top,
            .Height = 18,
            .Font = New Font("Cairo", 6.9F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(80, 90, 105),
            .TextAlign = ContentAlignment.MiddleRight,
            .Padding = New Padding(0, 0, 3, 0)
        }

        fieldControl.Dock = DockStyle.Fill
        fieldControl.Margin = New Padding(0)

        ' As in the summary card, the Fill control is added before the Top title so the title
        ' keeps its 18-pixel strip.
        fieldHost.Controls.Add(fieldControl)
        fieldHost.Controls.Add(titleLabel)
        Return fieldHost
    End Function

    ''' <summary>
    ''' Creates a flat, borderless action button whose hover and pressed colours are lighter and
    ''' darker shades of buttonColor. The button's corners are clipped to a rounded region.
    ''' </summary>
    Private Function CreateManualAttendanceActionButton(buttonText As String, buttonColor As Color, buttonWidth As Integer) As Button
        Dim actionButton As New Button() With {
            .Text = buttonText,
            .Width = buttonWidth,
            .Height = 34,
            .Font = New Font("Cairo", 8.0F, FontStyle.Bold),
            .BackColor = buttonColor,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand,
            .UseVisualStyleBackColor = False,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        actionButton.FlatAppearance.BorderSize = 0
        actionButton.FlatAppearance.MouseOverBackColor = ControlPaint.Light(buttonColor)
        actionButton.FlatAppearance.MouseDownBackColor = ControlPaint.Dark(buttonColor)
        ' The region is set right away using the given width and the fixed height of 34. If the
        ' width is 1 or less, this call does nothing and rounding waits for the first resize.
        ApplyManualAttendanceRoundedControl(actionButton, 8)
        ' A Region is a fixed shape, so it is rebuilt on every resize. Otherwise a wider button
        ' would keep its old clip and lose its right edge.
        AddHandler actionButton.Resize, Sub(sender, e) ApplyManualAttendanceRoundedControl(actionButton, 8)
        Return actionButton
    End Function

    ''' <summary>
    ''' Applies the shared look and behaviour to a grid: single full-row selection, no user editing
    ''' of rows or column layout, fill-width columns, fixed 24-pixel rows and a 36-pixel header.
    ''' </summary>
    Private Sub ConfigureManualAttendanceProfessionalGrid(dgv As DataGridView)
        dgv.Dock = DockStyle.Fill
        dgv.Margin = New Padding(0)
        dgv.RightToLeft = RightToLeft.Yes
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.AllowUserToResizeRows = False
        dgv.AllowUserToOrderColumns = False
        dgv.AllowUserToResizeColumns = False
        dgv.RowHeadersVisible = False
        dgv.MultiSelect = False
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgv.BackgroundColor = Color.White
        dgv.BorderStyle = BorderStyle.None
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.GridColor = Color.FromArgb(232, 236, 243)
        dgv.EnableHeadersVisualStyles = False

        dgv.ColumnHeadersHeight = 36
        dgv.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgv.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(8, 31, 78)
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 7.5F, FontStyle.Bold)
        dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        dgv.DefaultCellStyle.BackColor = Color.White
        dgv.DefaultCellStyle.ForeColor = Color.FromArgb(35, 45, 65)
        dgv.DefaultCellStyle.Font = New Font("Cairo", 7.3F, FontStyle.Regular)
        dgv.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgv.DefaultCellStyle.SelectionBackColor = Color.FromArgb(232, 242, 255)
        dgv.DefaultCellStyle.SelectionForeColor = Color.FromArgb(20, 38, 65)
        dgv.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(250, 252, 255)
        dgv.AlternatingRowsDefaultCellStyle.SelectionBackColor = Color.FromArgb(232, 242, 255)
        dgv.AlternatingRowsDefaultCellStyle.SelectionForeColor = Color.FromArgb(20, 38, 65)
        dgv.RowTemplate.Height = 24
        dgv.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None

        ' With AutoGenerateColumns off, binding a data source adds no columns. The caller must
        ' create the named columns (AttendanceStatus, FirstPunchTime, LateMinutes and so on) that
        ' the handlers here look up.
        dgv.AutoGenerateColumns = False
    End Sub

    ''' <summary>
    ''' Colours each cell by its row's status. The whole row gets a tinted background, the status
    ''' cell gets a stronger badge colour, and the punch-time cell uses the status colour for its
    ''' text. Statuses not listed keep the neutral grey defaults.
    ''' </summary>
    Private Sub ManualAttendanceGrid_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If dgvManualAttendance Is Nothing Then Exit Sub
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub

        Dim columnName As String = dgvManualAttendance.Columns(e.ColumnIndex).Name
        Dim statusText As String = Convert.ToString(dgvManualAttendance.Rows(e.RowIndex).Cells("AttendanceStatus").Value).Trim()
        Dim rowBack As Color = Color.White
        Dim statusBack As Color = Color.FromArgb(242, 245, 249)
        Dim statusFore As Color = Color.FromArgb(85, 95, 110)

        Select Case statusText
            Case "حاضر"
                rowBack = Color.FromArgb(244, 252, 248)
                statusBack = Color.FromArgb(226, 247, 237)
                statusFore = Color.FromArgb(0, 120, 72)
            Case "غائب"
                rowBack = Color.FromArgb(255, 246, 246)
                statusBack = Color.FromArgb(254, 233, 233)
                statusFore = Color.FromArgb(185, 45, 45)
            Case "متأخر"
                rowBack = Color.FromArgb(255, 249, 240)
                statusBack = Color.FromArgb(255, 242, 222)
                statusFore = Color.FromArgb(205, 95, 0)
            ' These two statuses share the same purple scheme.
            Case "مستأذن", "غياب بعذر"
                rowBack = Color.FromArgb(251, 247, 253)
                statusBack = Color.FromArgb(244, 234, 250)
                statusFore = Color.FromArgb(108, 34, 145)
        End Select

        e.CellStyle.BackColor = rowBack
        e.CellStyle.ForeColor = Color.FromArgb(35, 45, 65)
        ' Selection colours are set equal to the normal colours, so selecting a row does not hide
        ' its status tint.
        e.CellStyle.SelectionBackColor = rowBack
        e.CellStyle.SelectionForeColor = Color.FromArgb(35, 45, 65)

        If columnName = "AttendanceStatus" Then
            e.CellStyle.BackColor = statusBack
            e.CellStyle.ForeColor = statusFore
            e.CellStyle.SelectionBackColor = statusBack
            e.CellStyle.SelectionForeColor = statusFore
            e.CellStyle.Font = New Font("Cairo", 8.0!, FontStyle.Bold)
            e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            Exit Sub
        End If

        If columnName = "FirstPunchTime" Then
            e.CellStyle.Font = New Font("Cairo", 8.0!, FontStyle.Bold)
            e.CellStyle.ForeColor = statusFore
            e.CellStyle.SelectionForeColor = statusFore
            e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Puts the day-state label back to its neutral ready text and grey colour. It does nothing if
    ''' the label has not been created yet.
    ''' </summary>
    Private Sub ResetManualAttendanceDayState()
        If lblManualAttendanceDayState Is Nothing Then Exit Sub
        lblManualAttendanceDayState.Text = "جاهز للمراجعة"
        lblManualAttendanceDayState.ForeColor = Color.FromArgb(105, 115, 130)
    End Sub

    ''' <summary>
    ''' Clips a control to a rounded rectangle of its current size. Controls of 1 pixel or less in
    ''' either direction are left unchanged.
    ''' </summary>
    Private Sub ApplyManualAttendanceRoundedControl(targetControl As Control, radius As Integer)
        If targetControl Is Nothing Then Exit Sub
        If targetControl.Width <= 1 OrElse targetControl.Height <= 1 Then Exit Sub

        Dim rect As New Rectangle(0, 0, targetControl.Width, targetControl.Height)
        Using roundedPath As GraphicsPath = CreateManualAttendanceRoundedPath(rect, radius)
            ' The old region is disposed before it is replaced, so repeated resizes do not hold on
            ' to earlier regions. The path is needed only to build the new region and is disposed
            ' right after.
            If targetControl.Region IsNot Nothing Then targetControl.Region.Dispose()
            targetControl.Region = New Region(roundedPath)
        End Using
    End Sub

    ''' <summary>
    ''' Builds a closed rounded-rectangle path from four quarter arcs, going clockwise from the
    ''' top-left corner. The corner diameter is twice the radius, reduced to the rectangle's width
    ''' or height when either is smaller, and never below 2. For example, radius 8 on a 100×34
    ''' button gives 16, and on a 10×34 control it gives 10.
    ''' </summary>
    Private Function CreateManualAttendanceRoundedPath(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim roundedPath As New GraphicsPath()
        Dim diameter As Integer = Math.Max(2, radius * 2)
        If rect.Width < diameter Then diameter = Math.Max(2, rect.Width)
        If rect.Height < diameter Then diameter = Math.Max(2, rect.Height)

        roundedPath.StartFigure()
        roundedPath.AddArc(rect.Left, rect.Top, diameter, diameter, 180, 90)
        roundedPath.AddArc(rect.Right - diameter, rect.Top, diameter, diameter, 270, 90)
        roundedPath.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0, 90)
        roundedPath.AddArc(rect.Left, rect.Bottom - diameter, diameter, diameter, 90, 90)
        roundedPath.CloseFigure()
        Return roundedPath
    End Function

    ''' <summary>
    ''' Creates the day-mode table if it does not exist yet, so calling this again has no effect.
    ''' AttendanceDate is the primary key, so each date holds at most one mode. ModifiedAt defaults
    ''' to the server's UTC time when a row is inserted.
    ''' </summary>
    Private Sub EnsureManualAttendanceDayModeTable()
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Using cmd As New SqlCommand("IF OBJECT_ID(N'dbo.Zenletra7AttendanceDayModes', N'U') IS NULL BEGIN CREATE TABLE dbo.Zenletra7AttendanceDayModes(AttendanceDate DATE NOT NULL PRIMARY KEY, DayMode VARCHAR(24) NOT NULL, Notes NVARCHAR(300) NULL, ModifiedAt DATETIME2 NOT NULL DEFAULT SYSUTCDATETIME()) END", conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
