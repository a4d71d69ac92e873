' Helper classes nested in the main form each hold the controls and state that one group of event
' handlers needs, so every handler is a method on a small object whose public fields are filled
' before it is wired to an event. Painters draw rounded borders, and layout helpers reposition
' labels, accent bars and panel groups. Dialog helpers check input, call into the main form or a
' service, and close their dialog with a result. The attendance print context keeps a row cursor
' across PrintPage calls so a long grid report can span pages, and BeginPrint resets it. The
' activation classes share an ActivationState that records whether activation succeeded and gives
' access to the main form.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Globalization
Imports System.Text.RegularExpressions

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    Partial Friend NotInheritable Class RoundedPanelBorderPainter
        ''' <summary>
        ''' Panel whose size defines the border. PaintBorder reads this field's Width and Height,
        ''' not the sender's, so it must be set before the first paint.
        ''' </summary>
        Public TargetPanel As Panel
        ''' <summary>
        ''' Passed to AddArc as both the width and height of each corner's ellipse bounds, so it is
        ''' the corner diameter and the visible rounding is half this value.
        ''' </summary>
        Public Radius As Integer
        Public BorderColor As Color

        ''' <summary>
        ''' Draws a rounded outline inset 2 pixels from the panel edge. Any exception raised while
        ''' painting is caught and ignored, so it does not escape the Paint handler.
        ''' </summary>
        Friend Sub PaintBorder(sender As Object, e As PaintEventArgs)
            Try
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                ' The 2-pixel offset plus Width - 5 leaves about 3 pixels on the right and bottom
                ' for the 1.6-pixel anti-aliased pen. For example, a 200x100 panel gives a 195x95
                ' rectangle running from (2,2) to (197,97).
                Dim rect As New Rectangle(2, 2, TargetPanel.Width - 5, TargetPanel.Height - 5)
                ' Panels 5 pixels or smaller on a side give a non-positive rectangle, and nothing
                ' is drawn.
                If rect.Width <= 0 OrElse rect.Height <= 0 Then
                    Return
                End If

                Using path As New GraphicsPath()
                ' Corners are added clockwise from the top-left at 180 degrees. GraphicsPath joins
                ' consecutive arcs with straight edges, and CloseFigure adds the final left edge
                ' back to the start.
                path.AddArc(rect.X, rect.Y, Radius, Radius, 180.0F, 90.0F)
                path.AddArc(rect.Right - Radius, rect.Y, Radius, Radius, 270.0F, 90.0F)
                path.AddArc(rect.Right - Radius, rect.Bottom - Radius, Radius, Radius, 0.0F, 90.0F)
                path.AddArc(rect.X, rect.Bottom - Radius, Radius, Radius, 90.0F, 90.0F)
                path.CloseFigure()

                Using borderPen As New Pen(BorderColor, 1.6F)
                    e.Graphics.DrawPath(borderPen, path)
                End Using
                End Using
            Catch
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Moves all child Panels of HostPanel sideways as one group, keeping their spacing, so the
    ''' group's left edge lands where content ContentWidth wide would be centred.
    ''' </summary>
    Friend NotInheritable Class PanelGroupCenterer
        Public HostPanel As Panel
        Public ContentWidth As Integer

        ''' <summary>
        ''' Copy constructor. A Nothing argument leaves both fields at their defaults, so HostPanel
        ''' must then be assigned before CenterPanels runs.
        ''' </summary>
        Public Sub New(other As PanelGroupCenterer)
            If other IsNot Nothing Then
                HostPanel = other.HostPanel
                ContentWidth = other.ContentWidth
            End If
        End Sub

        Friend Sub OnCenterPanels(sender As Object, e As EventArgs)
            CenterPanels()
        End Sub

        Friend Sub CenterPanels()
            Dim minLeft, offset As Integer

            ' Does nothing while the host has no width yet or has no child controls.
            If HostPanel.ClientSize.Width > 0 AndAlso HostPanel.Controls.Count <> 0 Then
                minLeft = Integer.MaxValue

                For Each ctl As Control In HostPanel.Controls
                    ' Only Panel children count here. Other controls neither set the group's left
                    ' edge nor get moved.
                    If TypeOf ctl Is Panel AndAlso ctl.Left < minLeft Then
                        minLeft = ctl.Left
                    End If
                Next

                ' If the value is still MaxValue, no Panel child exists and there is nothing to
                ' move.
                If minLeft <> Integer.MaxValue Then
                    ' The target left edge is the centring offset, but never less than 20. For
                    ' example, client width 1000 and ContentWidth 600 give 200; with the leftmost
                    ' panel at 50, every panel moves right by 150. Content wider than the host
                    ' pins the group at 20.
                    offset = Math.Max(20, (HostPanel.ClientSize.Width - ContentWidth) \ 2) - minLeft

                    ' A zero offset skips the loop, so repeated triggers that change nothing leave
                    ' every Left untouched.
                    If offset <> 0 Then
                        For Each ctl As Control In HostPanel.Controls
                            If TypeOf ctl Is Panel Then
                                ctl.Left += offset
                            End If
                        Next
                    End If
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Gathers the seven school info text boxes and the fingerprint check box so a click can pass
    ''' their trimmed values to the main form.
    ''' </summary>
    Friend NotInheritable Class SchoolInfoSaver
        Public txtSchoolInfo1 As TextBox
        Public txtSchoolInfo2 As TextBox
        Public txtSchoolInfo3 As TextBox
        Public txtSchoolInfo4 As TextBox
        Public txtSchoolInfo5 As TextBox
        Public txtSchoolInfo6 As TextBox
        Public txtSchoolInfo7 As TextBox
        Public chkEnableFingerprintDevices As CheckBox
        Public MainForm As FrmMain

        Public Sub New()
        End Sub

        Friend Sub OnSaveClick(sender As Object, e As EventArgs)
            SaveSchoolInfo()
        End Sub

        Friend Sub SaveSchoolInfo()
            ' The fingerprint setting and the confirmation message follow only when the main
            ' form's save returns True, so a failed save leaves that setting unchanged.
            If MainForm.SaveSchoolInfo(txtSchoolInfo1.Text.Trim(), txtSchoolInfo2.Text.Trim(), txtSchoolInfo3.Text.Trim(), txtSchoolInfo4.Text.Trim(), txtSchoolInfo5.Text.Trim(), txtSchoolInfo6.Text.Trim(), txtSchoolInfo7.Text.Trim(), MainForm.GetSchoolLogoPathForSave()) Then
                ' Stored as the string "1" or "0", not as a Boolean.
                MainForm.SaveSystemSetting("EnableFingerprintDevices", If(chkEnableFingerprintDevices.Checked, "1", "0"))
                AppMsg.Success("تم حفظ بيانات المدرسة بنجاح")
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Restores the rows selected in the archive grid, then redisplays the archive.
    ''' </summary>
    Friend NotInheritable Class DeletedStudentsRestorer
        Public ArchiveGrid As DataGridView
        Public MainForm As FrmMain

        ''' <summary>
        ''' Copies only ArchiveGrid. MainForm must be set separately before RestoreSelected is
        ''' called.
        ''' </summary>
        Public Sub New(other As DeletedStudentsRestorer)
            If other IsNot Nothing Then
                ArchiveGrid = other.ArchiveGrid
            End If
        End Sub

        Friend Sub OnRestoreClick(sender As Object, e As EventArgs)
            RestoreSelected()
        End Sub

        Friend Sub RestoreSelected()
            MainForm.RestoreSelectedDeletedStudents(ArchiveGrid)
            ' Runs after the restore, so the redisplayed archive reflects the change.
            MainForm.ShowDeletedStudentsArchive()
        End Sub
    End Class

    ''' <summary>
    ''' Right-aligns a title and subtitle pair in the main form's header panel. LayoutAction is the
    ''' hook that layout triggers invoke, so the caller decides what runs.
    ''' </summary>
    Friend NotInheritable Class HeaderLabelsLayout
        Public TitleLabel As Label
        Public SubtitleLabel As Label
        Public LayoutAction As Action
        Public MainForm As FrmMain

        Public Sub New()
        End Sub

        Friend Sub ArrangeLabels()
            Dim rightMargin As Integer = 58
            Dim labelWidth As Integer = 285
            ' The labels sit 58 pixels from the right edge. For example, a 600-wide header gives
            ' 600 - 58 - 285 = 257. Below 353 pixels of width the result would fall under 10, so
            ' it is clamped to 10 and the labels then run past the right margin.
            Dim labelLeft As Integer = MainForm.pnlHeader.ClientSize.Width - rightMargin - labelWidth
            If labelLeft < 10 Then
                labelLeft = 10
            End If

            ' The title spans y 2 to 32 and the subtitle starts at 30, so they overlap by 2
            ' pixels. BringToFront then lifts both above sibling header controls.
            TitleLabel.SetBounds(labelLeft, 2, labelWidth, 30)
            SubtitleLabel.SetBounds(labelLeft, 30, labelWidth, 25)
            TitleLabel.BringToFront()
            SubtitleLabel.BringToFront()
        End Sub

        Friend Sub OnLayoutTrigger(sender As Object, e As EventArgs)
            RunLayout()
        End Sub

        Friend Sub RunLayout()
            ' Invoked without a null check, so LayoutAction must be assigned before any trigger
            ' fires.
            LayoutAction.Invoke()
        End Sub
    End Class

    ''' <summary>
    ''' Sizes a card's title and body labels to fill the card, and tints the card background on
    ''' mouse enter and leave.
    ''' </summary>
    Friend NotInheritable Class CardHoverLayout
        Public CardPanel As Panel
        Public TitleLabel As Label
        Public BodyLabel As Label

        Public Sub New()
        End Sub

        Friend Sub OnCardResize(sender As Object, e As EventArgs)
            ArrangeLabels()
        End Sub

        Friend Sub ArrangeLabels()
            ' Leaves 34 pixels of horizontal padding, with a floor of 80. For example, a 300-wide
            ' card gives 266, and a 100-wide card gives 80.
            Dim labelWidth As Integer = Math.Max(80, CardPanel.ClientSize.Width - 34)
            TitleLabel.SetBounds(14, 7, labelWidth, 30)
            ' The body starts below the title at y 36 and takes the height less 42, at least 34.
            ' For example, a card 150 high gives 108.
            BodyLabel.SetBounds(14, 36, labelWidth, Math.Max(34, CardPanel.ClientSize.Height - 42))
        End Sub

        Friend Sub OnMouseEnterCard(sender As Object, e As EventArgs)
            HighlightCard()
        End Sub

        Friend Sub HighlightCard()
            ' Hover tint. ResetCard sets plain white, so a card with any other base colour turns
            ' white after the first hover.
            CardPanel.BackColor = Color.FromArgb(248, 251, 255)
        End Sub

        Friend Sub OnMouseLeaveCard(sender As Object, e As EventArgs)
            ResetCard()
        End Sub

        Friend Sub ResetCard()
            CardPanel.BackColor = Color.White
        End Sub
    End Class

    ''' <summary>
    ''' Print state for the attendance report. RowIndex is a cursor into the report grid that lasts
    ''' across PrintPage calls, and VisibleColumns lists the printed columns, drawn from right to
    ''' left.
    ''' </summary>
    Friend NotInheritable Class AttendancePrintContext
        Public RowIndex As Integer
        Public VisibleColumns As List(Of DataGridViewColumn)
        Public MainForm As FrmMain

        ''' <summary>
        ''' Copies RowIndex and shares the same VisibleColumns list. MainForm is not copied and must
        ''' be set before printing.
        ''' </summary>
        Public Sub New(other As AttendancePrintContext)
            If other IsNot Nothing Then
                RowIndex = other.RowIndex
                VisibleColumns = other.VisibleColumns
            End If
        End Sub

        ''' <summary>
        ''' Resets the cursor at the start of each print job, so printing again, or printing after a
        ''' preview, starts from the first grid row.
        ''' </summary>
        Friend Sub OnBeginPrint(sender As Object, e As PrintEventArgs)
            RowIndex = 0
        End Sub

        ''' <summary>
        ''' Draws one page: a title band, a period-and-time band, rotated column headers, then as
        ''' many rows as fit, starting at RowIndex. The title, info and header bands repeat on every
        ''' page.
        ''' </summary>
        Friend Sub OnPrintPage(sender As Object, e As PrintPageEventArgs)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            Dim titleFont As New Font("Cairo", 15.0F, FontStyle.Bold)
            Dim infoFont As New Font("Cairo", 8.5F, FontStyle.Bold)
            Dim headerFont As New Font("Cairo", 7.4F, FontStyle.Bold)
            Dim rowFont As New Font("Cairo", 7.0F, FontStyle.Regular)
            Dim percentFont As New Font("Cairo", 7.0F, FontStyle.Bold)

            Dim side As Integer = 8
            Dim bottomMargin As Integer = 22

            Dim x As Integer = e.MarginBounds.Left + side
            Dim y As Integer = e.MarginBounds.Top
            ' Subtracts the side offset and bottomMargin from the margin width, with a floor of
            ' 100 pixels.
            Dim usableWidth As Integer = e.MarginBounds.Width - side - bottomMargin
            If usableWidth < 100 Then usableWidth = 100

            Dim sf As New StringFormat()
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center
            ' This one right-to-left, centred, ellipsis-trimmed format is shared by the title, the
            ' info band and every cell.
            sf.FormatFlags = StringFormatFlags.DirectionRightToLeft
            sf.Trimming = StringTrimming.EllipsisCharacter

            Dim titleHeight As Integer = 42
            Dim titleRect = New Rectangle(x, y, usableWidth, titleHeight)

            Using titleBrush As New SolidBrush(Color.FromArgb(8, 31, 78))
                e.Graphics.FillRectangle(titleBrush, titleRect)
            End Using

            e.Graphics.DrawString(MainForm.GetAttendanceReportTitle(), titleFont, Brushes.White, titleRect, sf)
            y += titleHeight

            Dim infoHeight As Integer = 25
            ' The dates use a fixed yyyy/MM/dd pattern. The time uses the ar-SA culture's hour
            ' format and AM/PM designators.
            Dim infoText As String = "الفترة: " & MainForm.dtpAttendanceReportFrom.Value.ToString("yyyy/MM/dd") & " إلى " & MainForm.dtpAttendanceReportTo.Value.ToString("yyyy/MM/dd") & "    |    وقت التقرير: " & DateTime.Now.ToString("hh:mm tt", New CultureInfo("ar-SA"))
            Dim infoRect = New Rectangle(x, y, usableWidth, infoHeight)

            Using infoBrush As New SolidBrush(Color.FromArgb(234, 241, 251))
                e.Graphics.FillRectangle(infoBrush, infoRect)
            End Using

            Using infoTextBrush As New SolidBrush(Color.FromArgb(8, 31, 78))
                e.Graphics.DrawString(infoText, infoFont, infoTextBrush, infoRect, sf)
            End Using
            y += infoHeight

            Dim totalWeight As Single = 0
            For Each col As DataGridViewColumn In VisibleColumns
                totalWeight += MainForm.GetAttendancePrintColumnWeight(col)
            Next

            ' Guards the division below: when there are no columns or all weights are zero, the
            ' divisor becomes 1.
            If totalWeight <= 0 Then totalWeight = 1

            Dim colWidths As New List(Of Integer)()
            Dim usedWidth As Integer = 0

            For i As Integer = 0 To VisibleColumns.Count - 1
                Dim colWidth As Integer

                ' The last column takes whatever width remains, so CInt rounding does not leave a
                ' gap on the left. For example, usable width 500 with weights 1, 1, 1 gives 167,
                ' 167 and 166.
                If i = VisibleColumns.Count - 1 Then
                    colWidth = usableWidth - usedWidth
                Else
                    colWidth = CInt(usableWidth * (MainForm.GetAttendancePrintColumnWeight(VisibleColumns(i)) / totalWeight))
                End If

                ' Every column is at least 32 pixels wide, so the widths can add up to more than
                ' usableWidth when many columns are narrow.
                colWidth = Math.Max(32, colWidth)
                colWidths.Add(colWidth)
                usedWidth += colWidth
            Next

            Dim headerHeight As Integer = 82
            Dim rowHeight As Integer = 25
            ' Columns are laid out from right to left. currentX starts at the right edge and each
            ' width is subtracted before drawing, so VisibleColumns(0) is the rightmost column.
            Dim currentX As Integer = x + usableWidth

            For i As Integer = 0 To VisibleColumns.Count - 1
                Dim colWidth As Integer = colWidths(i)
                currentX -= colWidth

                Dim headerRect = New Rectangle(currentX, y, colWidth, headerHeight)

                Using headerFill As New SolidBrush(Color.FromArgb(8, 31, 78))
                    e.Graphics.FillRectangle(headerFill, headerRect)
                End Using

                Using borderPen As New Pen(Color.FromArgb(205, 213, 225))
                    e.Graphics.DrawRectangle(borderPen, headerRect)
                End Using

                ' The header text goes through the main form's rotated-text helper, which draws
                ' inside headerRect.
                MainForm.DrawAttendanceRotatedHeader(e.Graphics, VisibleColumns(i).HeaderText, headerFont, Brushes.White, headerRect)
            Next

            y += headerHeight

            ' Reads grid rows by RowIndex until the page is full or the grid runs out, skipping
            ' the new-row placeholder and hidden rows.
            While RowIndex < MainForm.dgvAttendanceReport.Rows.Count
                Dim r As DataGridViewRow = MainForm.dgvAttendanceReport.Rows(RowIndex)
                RowIndex += 1

                If r.IsNewRow Then Continue While
                If r.Visible = False Then Continue While

                ' When the next row would cross the bottom margin, the page ends. HasMorePages
                ' asks the print document for another PrintPage call, which continues from the
                ' current RowIndex.
                If y + rowHeight > e.MarginBounds.Bottom Then
                    e.HasMorePages = True
                    Exit While
                End If

                currentX = x + usableWidth

                For i As Integer = 0 To VisibleColumns.Count - 1
                    Dim col As DataGridViewColumn = VisibleColumns(i)
                    Dim colWidth As Integer = colWidths(i)

                    currentX -= colWidth

                    Dim cellRect = New Rectangle(currentX, y, colWidth, rowHeight)
                    Dim backColor As Color = Color.White

                    ' Striping uses RowIndex after the increment, so it counts grid rows including
                    ' skipped ones. Grid row 0 (cursor 1) is white and grid row 1 is tinted.
                    If RowIndex Mod 2 = 0 Then
                        backColor = Color.FromArgb(247, 249, 252)
                    End If

                    Using bgBrush As New SolidBrush(backColor)
                        e.Graphics.FillRectangle(bgBrush, cellRect)
                    End Using

                    ' Both the raw cell value and its displayed text are passed to the percentage
                    ' parser.
                    Dim rawValue As Object = r.Cells(col.Index).Value
                    Dim value As String = Convert.ToString(r.Cells(col.Index).FormattedValue)

                    If MainForm.IsAttendancePercentageColumn(col.Name, col.HeaderText) Then
                        Dim percentage As Double = MainForm.ParseAttendancePercentage(rawValue, value)
                        ' The bar width and colour thresholds below treat the clamped value as a
                        ' fraction, where 1.0 fills the cell.
                        percentage = MainForm.ClampAttendancePercentage(percentage)

                        ' The bar area is inset 3 pixels on each side and 4 pixels top and bottom,
                        ' and is never smaller than 1x1.
                        Dim barInnerRect = New Rectangle(
                            cellRect.Left + 3,
                            cellRect.Top + 4,
                            Math.Max(1, cellRect.Width - 6),
                            Math.Max(1, cellRect.Height - 8)
                        )

                        ' For example, a 60-pixel cell gives a 54-pixel bar area, and 0.8 fills
                        ' CInt(43.2) = 43 pixels. A zero width skips the fill, because a gradient
                        ' brush cannot be built on an empty rectangle.
                        Dim barWidth As Integer = CInt(barInnerRect.Width * percentage)

                        If barWidth > 0 Then
                            Dim barRect = New Rectangle(barInnerRect.Left, barInnerRect.Top, barWidth, barInnerRect.Height)
                            Dim baseBarColor As Color = Color.FromArgb(239, 248, 224)
                            Dim barColor As Color

                            ' Three bands: 0.75 and above is green, 0.5 up to 0.75 is yellow, and
                            ' below 0.5 is orange. The gradient runs from a pale base on the left
                            ' to the band colour on the right.
                            If percentage >= 0.75 Then
                                barColor = Color.FromArgb(67, 190, 89)
                            ElseIf percentage >= 0.5 Then
                                barColor = Color.FromArgb(224, 231, 52)
                            Else
                                barColor = Color.FromArgb(255, 183, 77)
                            End If

                            Using barBrush As New LinearGradientBrush(barRect, baseBarColor, barColor, LinearGradientMode.Horizontal)
                                e.Graphics.FillRectangle(barBrush, barRect)
                            End Using
                        End If

                        Dim percentTextBrush As Brush

                        ' The text colour follows the same thresholds as the bar, in darker
                        ' shades.
                        If percentage >= 0.75 Then
                            percentTextBrush = New SolidBrush(Color.FromArgb(20, 83, 45))
                        ElseIf percentage >= 0.5 Then
                            percentTextBrush = New SolidBrush(Color.FromArgb(133, 77, 14))
                        Else
                            percentTextBrush = New SolidBrush(Color.FromArgb(185, 28, 28))
                        End If

                        e.Graphics.DrawString(value, percentFont, percentTextBrush, cellRect, sf)
                        ' The brush is created in one of three branches rather than in a Using
                        ' block, so it is disposed explicitly here.
                        percentTextBrush.Dispose()
                    Else
                        e.Graphics.DrawString(value, rowFont, Brushes.Black, cellRect, sf)
                    End If

                    ' The border is drawn after the background and bar, so it sits on top of them.
                    Using borderPen As New Pen(Color.FromArgb(205, 213, 225))
                        e.Graphics.DrawRectangle(borderPen, cellRect)
                    End Using
                Next

                y += rowHeight
            End While

            ' HasMorePages starts False on every page, and the loop sets it only when rows remain.
            titleFont.Dispose()
            infoFont.Dispose()
            headerFont.Dispose()
            rowFont.Dispose()
            percentFont.Dispose()
            sf.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Checks a code entered in the link dialog and uses it to open a session through the service
    ''' class. On success the dialog closes with OK.
    ''' </summary>
    Friend NotInheritable Class ServiceLinkHandler
        Public txtCode As TextBox
        Public lblStatus As Label
        Public btnLink As Button
        Public btnCancel As Button
        Public DialogScope As ServiceLinkDialogScope

        Public Sub New()
        End Sub

        Friend Sub OnLinkClick(sender As Object, e As EventArgs)
            LinkService()
        End Sub

        Friend Sub LinkService()
            Dim code As String = txtCode.Text.Trim()
            ' Codes shorter than 12 characters after trimming are rejected locally, without
            ' calling the service.
            If code.Length < 12 Then
                lblStatus.Text = "كود التفعيل يجب ألا يقل عن 12 حرفًا."
                txtCode.Focus()
                Return
            End If

            ' The buttons are disabled and DoEvents lets the changed caption and status repaint
            ' before the service call, which runs on the UI thread.
            btnLink.Enabled = False
            btnCancel.Enabled = False
            btnLink.Text = "جاري الربط..."
            lblStatus.Text = ""
            Application.DoEvents()

            Try
                ' The session name comes from the dialog scope. A failed result shows the
                ' service's message and keeps the dialog open for another try.
                Dim result As Zenletra7SchoolSessionResult = Zenletra7WhatsAppService.OpenAndRememberSchoolSession(DialogScope.Session.SessionName, code)
                If result.Success Then
                    DialogScope.Dialog.DialogResult = System.Windows.Forms.DialogResult.OK
                    DialogScope.Dialog.Close()
                Else
                    lblStatus.Text = result.Message
                End If
                Return
            Catch ex As Exception
                lblStatus.Text = "تعذر ربط الخدمة: " & ex.Message
                Return
            Finally
                ' Runs on every path, including after Close, so the buttons are re-enabled and the
                ' caption restored whatever the outcome.
                btnLink.Enabled = True
                btnCancel.Enabled = True
                btnLink.Text = "ربط الخدمة"
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Holds the session name shared by the link dialog scope and its handler.
    ''' </summary>
    Friend NotInheritable Class ServiceSessionScope
        Public SessionName As String

        Public Sub New()
        End Sub
    End Class

    Friend NotInheritable Class ServiceLinkDialogScope
        Public Dialog As Form
        Public Session As ServiceSessionScope

        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Ties an activation dialog to the shared ActivationState. It reapplies the rounded window
    ''' region on load and on resize, and maps both the close and cancel buttons to a Cancel result.
    ''' </summary>
    Friend NotInheritable Class ActivationDialogScope
        Public Dialog As Form
        Public State As ActivationState

        Public Sub New()
        End Sub

        Friend Sub OnDialogLoad(sender As Object, e As EventArgs)
            ApplyRegionOnLoad()
        End Sub

        Friend Sub ApplyRegionOnLoad()
            ' Radius 22 matches the radius used when painting the dialog border.
            State.MainForm.ApplyActivationRoundedRegion(Dialog, 22)
        End Sub

        Friend Sub OnDialogResize(sender As Object, e As EventArgs)
            ApplyRegionOnResize()
        End Sub

        Friend Sub ApplyRegionOnResize()
            State.MainForm.ApplyActivationRoundedRegion(Dialog, 22)
        End Sub

        Friend Sub OnCloseButtonClick(sender As Object, e As EventArgs)
            CancelFromCloseButton()
        End Sub

        Friend Sub CancelFromCloseButton()
            ' Setting DialogResult before Close makes ShowDialog return Cancel.
            Dialog.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Dialog.Close()
        End Sub

        Friend Sub OnCancelButtonClick(sender As Object, e As EventArgs)
            CancelFromCancelButton()
        End Sub

        Friend Sub CancelFromCancelButton()
            Dialog.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Dialog.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Paints the rounded borders of the activation dialog and its two panels, and runs activation
    ''' when the button is clicked.
    ''' </summary>
    Friend NotInheritable Class ActivationDialogHandler
        Public DialogBorderColor As Color
        Public InputBorderColor As Color
        Public InputPanel As Panel
        Public InfoPanel As Panel
        Public txtSchoolCode As TextBox
        Public txtActivationCode As TextBox
        Public btnActivate As Button
        Public btnCancel As Button
        Public btnClose As Button
        Public DialogScope As ActivationDialogScope

        Public Sub New()
        End Sub

        Friend Sub PaintDialogBorder(sender As Object, e As PaintEventArgs)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            Using borderPen As New Pen(DialogBorderColor, 2.0F)
                ' The 1-pixel inset and Width - 3 keep the 2-pixel pen inside the client area.
                ' Radius 22 matches the window region.
                Dim rect As New Rectangle(1, 1, DialogScope.Dialog.ClientSize.Width - 3, DialogScope.Dialog.ClientSize.Height - 3)
                Using path As GraphicsPath = DialogScope.State.MainForm.CreateActivationRoundedPath(rect, 22)
                    e.Graphics.DrawPath(borderPen, path)
                    Return
                End Using
            End Using
        End Sub

        Friend Sub PaintInputPanelBorder(sender As Object, e As PaintEventArgs)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            Using borderPen As New Pen(InputBorderColor, 1.0F)
                ' Width - 1 and Height - 1 put the outline on the last pixel column and row, so
                ' the 1-pixel pen stays visible.
                Dim rect As New Rectangle(0, 0, InputPanel.ClientSize.Width - 1, InputPanel.ClientSize.Height - 1)
                Using path As GraphicsPath = DialogScope.State.MainForm.CreateActivationRoundedPath(rect, 14)
                    e.Graphics.DrawPath(borderPen, path)
                    Return
                End Using
            End Using
        End Sub

        Friend Sub PaintInfoPanelBorder(sender As Object, e As PaintEventArgs)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            Using borderPen As New Pen(Color.FromArgb(190, 205, 225), 1.0F)
                Dim rect As New Rectangle(0, 0, InfoPanel.ClientSize.Width - 1, InfoPanel.ClientSize.Height - 1)
                Using path As GraphicsPath = DialogScope.State.MainForm.CreateActivationRoundedPath(rect, 10)
                    e.Graphics.DrawPath(borderPen, path)
                    Return
                End Using
            End Using
        End Sub

        Friend Sub OnActivateClick(sender As Object, e As EventArgs)
            ActivatePlatform()
        End Sub

        Friend Sub ActivatePlatform()
            ' The school code is only trimmed. The activation code is also upper-cased before it
            ' is checked and sent.
            Dim schoolCode As String = txtSchoolCode.Text.Trim()
            Dim activationCode As String = txtActivationCode.Text.Trim().ToUpperInvariant()

            If schoolCode = "" Then
                AppMsg.Warning("أدخل الرقم الوزاري.")
                txtSchoolCode.Focus()
                Return
            End If

            If activationCode = "" Then
                AppMsg.Warning("أدخل كود التفعيل.")
                txtActivationCode.Focus()
                Return
            End If

            ' The expected form is V7-, then the school code, then two groups of six characters
            ' from an alphabet without I, O, 0 and 1. Regex.Escape keeps any special characters in
            ' the school code literal. For example, school 12345 accepts V7-12345-ABCDEF-23456G.
            Dim pattern As String = "^V7-" & Regex.Escape(schoolCode) & "-[ABCDEFGHJKLMNPQRSTUVWXYZ23456789]{6}-[ABCDEFGHJKLMNPQRSTUVWXYZ23456789]{6}$"
            If Not Regex.IsMatch(activationCode, pattern, RegexOptions.IgnoreCase) Then
                AppMsg.Warning("صيغة كود التفعيل غير صحيحة." & vbCrLf & "يجب أن يكون مثل:" & vbCrLf & "V7-" & schoolCode & "-XXXXXX-XXXXXX")
                txtActivationCode.Focus()
                txtActivationCode.SelectAll()
                Return
            End If

            ' All three buttons are disabled and the wait cursor is set before DoEvents, so clicks
            ' processed during the call cannot close or resubmit the dialog.
            btnActivate.Enabled = False
            btnCancel.Enabled = False
            btnClose.Enabled = False
            btnActivate.Text = "جاري التفعيل..."
            btnActivate.Image = Nothing
            DialogScope.State.MainForm.Cursor = Cursors.WaitCursor
            Application.DoEvents()

            Try
                Dim schoolName As String = ""
                Dim message As String = ""
                ' On success every setting is saved before the success dialog appears.
                ' State.Activated then records the outcome for whoever holds the shared state.
                If DialogScope.State.MainForm.ActivatePlatformCopy(schoolCode, activationCode, schoolName, message) Then
                    DialogScope.State.MainForm.SaveSystemSetting("PlatformActivated", "1")
                    DialogScope.State.MainForm.SaveSystemSetting("PlatformActivationSchoolCode", schoolCode)
                    DialogScope.State.MainForm.SaveSystemSetting("PlatformActivationSchoolName", schoolName)
                    DialogScope.State.MainForm.SaveSystemSetting("PlatformActivationDeviceKey", DialogScope.State.MainForm.GetPlatformDeviceKey())
                    ' The invariant culture and a 24-hour pattern make the stored timestamp
                    ' independent of regional settings.
                    DialogScope.State.MainForm.SaveSystemSetting("PlatformActivationDate", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
                    DialogScope.State.MainForm.SaveActivatedSchoolIdentity(schoolCode, schoolName)
                    DialogScope.State.Activated = True
                    DialogScope.State.MainForm.ShowPlatformActivationSuccessDialog(schoolName, schoolCode)
                    DialogScope.Dialog.DialogResult = System.Windows.Forms.DialogResult.OK
                    DialogScope.Dialog.Close()
                Else
                    ' On failure the dialog stays open and shows the message returned by the
                    ' activation call.
                    AppMsg.Warning(message)
                End If
                Return
            Catch ex As Exception
                AppMsg.Error("تعذر الاتصال بخدمة التفعيل." & vbCrLf & ex.Message)
                Return
            Finally
                ' Restores the cursor and buttons on every path. The icon is rebuilt at 22x22, and
                ' the button falls back to no image if loading or scaling the resource throws.
                DialogScope.State.MainForm.Cursor = Cursors.Default
                btnActivate.Enabled = True
                btnCancel.Enabled = True
                btnClose.Enabled = True
                btnActivate.Text = "تفعيل المنصة"
                Try
                    btnActivate.Image = New Bitmap(My.Resources.ActivationCheckIcon, New Size(22, 22))
                Catch
                    btnActivate.Image = Nothing
                End Try
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Shared by the activation dialog scope and its handler. Activated is set only after the
    ''' activation settings have been saved.
    ''' </summary>
    Friend NotInheritable Class ActivationState
        Public Activated As Boolean
        Public MainForm As FrmMain

        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' The close and OK buttons both just call Close; no DialogResult is set here.
    ''' </summary>
    Friend NotInheritable Class DialogCloser
        Public Dialog As Form

        Public Sub New()
        End Sub

        Friend Sub OnCloseButtonClick(sender As Object, e As EventArgs)
            CloseFromCloseButton()
        End Sub

        Friend Sub CloseFromCloseButton()
            Dialog.Close()
        End Sub

        Friend Sub OnOkButtonClick(sender As Object, e As EventArgs)
            CloseFromOkButton()
        End Sub

        Friend Sub CloseFromOkButton()
            Dialog.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Keeps a 5x52 accent bar 46 pixels from the host's right edge, above its siblings.
    ''' LayoutAction is the hook invoked by layout triggers.
    ''' </summary>
    Friend NotInheritable Class AccentBarLayout
        Public AccentBar As Panel
        Public LayoutAction As Action
        Public HostScope As AccentHostScope

        ''' <summary>
        ''' Copies the bar and the action but not HostScope, which must be assigned before
        ''' ArrangeAccentBar runs.
        ''' </summary>
        Public Sub New(other As AccentBarLayout)
            If other IsNot Nothing Then
                AccentBar = other.AccentBar
                LayoutAction = other.LayoutAction
            End If
        End Sub

        Friend Sub ArrangeAccentBar()
            If AccentBar IsNot Nothing Then
                ' For example, a host 400 wide places the bar from x 354 to 359 and from y 10 to
                ' 62.
                AccentBar.SetBounds(HostScope.Host.ClientSize.Width - 46, 10, 5, 52)
                AccentBar.BringToFront()
            End If
        End Sub

        Friend Sub OnLayoutTrigger(sender As Object, e As EventArgs)
            RunLayout()
        End Sub

        Friend Sub RunLayout()
            LayoutAction.Invoke()
        End Sub
    End Class

    ''' <summary>
    ''' Holds the control the accent bar is positioned against. The copy constructor copies only
    ''' Host, not MainForm.
    ''' </summary>
    Friend NotInheritable Class AccentHostScope
        Public Host As Control
        Public MainForm As FrmMain

        Public Sub New(other As AccentHostScope)
            If other IsNot Nothing Then
                Host = other.Host
            End If
        End Sub
    End Class

    Partial Friend NotInheritable Class GridCellMouseScope
        ''' <summary>
        ''' Keeps a cell mouse event's arguments together with the main form. The copy constructor
        ''' copies only the arguments.
        ''' </summary>
        Public CellEventArgs As DataGridViewCellMouseEventArgs
        Public MainForm As FrmMain

        Public Sub New(other As GridCellMouseScope)
            If other IsNot Nothing Then
                CellEventArgs = other.CellEventArgs
            End If
        End Sub
    End Class

End Class
