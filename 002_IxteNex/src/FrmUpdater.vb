' Shows a fixed-size, borderless, always-on-top window that reports the progress of an update,
' with every control built in code from the constructor. A caller drives it by calling SetVersion,
' SetStatus and SetProgress as work advances, then either SetCompleted or SetError. Each of these
' public methods re-enters itself on the UI thread through Invoke when called from another thread.
' Most of them also call Application.DoEvents so the window repaints even when the update runs on
' the UI thread itself. Completion or failure reveals a button that closes the form, and a Paint
' handler draws the one-pixel frame the borderless window otherwise lacks.
Imports System.IO

Public Class FrmUpdater

    ''' <summary>
    ''' Last percentage applied by SetProgress, already clamped to 0–100.
    ''' </summary>
    Private progressValue As Integer = 0

    Public Sub New()
        BuildProfessionalInterface()
    End Sub

    Private Sub BuildProfessionalInterface()
        ' Layout is suspended while dozens of controls are added, so the form does not re-layout
        ' after each one. ResumeLayout(False) at the end resumes without forcing an immediate
        ' layout pass.
        Me.SuspendLayout()

        Me.Text = "IxteNex"
        ' With scaling off, the hard-coded pixel positions below stay exact regardless of system
        ' DPI or font size.
        Me.AutoScaleMode = AutoScaleMode.None
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(560, 320)
        ' With no border, window size equals client size, so equal minimum and maximum sizes lock
        ' the window at 560×320.
        Me.MinimumSize = New Size(560, 320)
        Me.MaximumSize = New Size(560, 320)
        Me.BackColor = Color.FromArgb(242, 245, 249)

        Me.RightToLeft = RightToLeft.No
        Me.RightToLeftLayout = False
        Me.ShowInTaskbar = True
        Me.TopMost = True
        Me.DoubleBuffered = True
        ' A one-pixel padding keeps the docked main panel inset, leaving the outer pixel ring
        ' visible for the border drawn in FrmUpdater_Paint.
        Me.Padding = New Padding(1)

        pnlMain = New Panel()
        pnlMain.Dock = DockStyle.Fill
        pnlMain.BackColor = Color.White
        pnlMain.RightToLeft = RightToLeft.No
        Me.Controls.Add(pnlMain)

        pnlTop = New Panel()
        ' Despite the field name, this is a 6-pixel accent strip docked to the right edge.
        pnlTop.Dock = DockStyle.Right
        pnlTop.Width = 6
        pnlTop.BackColor = Color.FromArgb(16, 45, 86)
        pnlMain.Controls.Add(pnlTop)

        picLogo = New PictureBox()
        picLogo.Name = "picZenletra7Logo"
        picLogo.Size = New Size(82, 82)
        picLogo.Location = New Point(18, 22)
        picLogo.SizeMode = PictureBoxSizeMode.Zoom
        picLogo.BackColor = Color.Transparent
        picLogo.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        pnlMain.Controls.Add(picLogo)

        ' The fallback label takes the picture box's exact bounds, so LoadLogo can show one or the
        ' other in the same spot.
        lblLogoFallback = New Label()
        lblLogoFallback.Text = "DRAVOVO"
        lblLogoFallback.Size = picLogo.Size
        lblLogoFallback.Location = picLogo.Location
        lblLogoFallback.Font = New Font("Arial", 15, FontStyle.Bold)
        lblLogoFallback.ForeColor = Color.FromArgb(24, 70, 130)
        lblLogoFallback.TextAlign = ContentAlignment.MiddleCenter
        lblLogoFallback.RightToLeft = RightToLeft.No
        lblLogoFallback.Visible = False
        pnlMain.Controls.Add(lblLogoFallback)

        ' This call must come after both picLogo and lblLogoFallback exist, because it sets the
        ' visibility of both.
        LoadLogo()

        pnlTitleLine = New Panel()
        pnlTitleLine.Location = New Point(45, 34)
        pnlTitleLine.Size = New Size(470, 38)
        pnlTitleLine.BackColor = Color.Transparent
        pnlTitleLine.RightToLeft = RightToLeft.No
        pnlMain.Controls.Add(pnlTitleLine)

        lblTitle = New Label()
        lblTitle.Text = "تحديث منصة"
        lblTitle.AutoSize = True
        lblTitle.Location = New Point(0, 6)
        lblTitle.Font = New Font("Cairo", 15, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(29, 43, 70)
        lblTitle.TextAlign = ContentAlignment.MiddleRight
        lblTitle.RightToLeft = RightToLeft.Yes
        pnlTitleLine.Controls.Add(lblTitle)

        lblTitleZenletra = New Label()
        lblTitleZenletra.Text = "DRAVOVO"
        lblTitleZenletra.AutoSize = True
        lblTitleZenletra.Location = New Point(0, 6)
        lblTitleZenletra.Font = New Font("Cairo", 15, FontStyle.Bold)
        lblTitleZenletra.ForeColor = Color.FromArgb(29, 43, 70)
        lblTitleZenletra.TextAlign = ContentAlignment.MiddleRight
        lblTitleZenletra.RightToLeft = RightToLeft.No
        pnlTitleLine.Controls.Add(lblTitleZenletra)

        ' Places the right-to-left title flush with the panel's right edge and the Latin label
        ' directly to its left. This relies on the AutoSize labels already holding their measured
        ' widths. Example: with a 470-wide panel, a 120-wide title and a 90-wide brand label, Left
        ' becomes 350 and 260.
        lblTitle.Left = pnlTitleLine.ClientSize.Width - lblTitle.Width
        lblTitleZenletra.Left = lblTitle.Left - lblTitleZenletra.Width - 0

        lblVersion = New Label()
        lblVersion.Text = "جاري تجهيز التحديث..."
        lblVersion.Location = New Point(45, 76)
        lblVersion.Size = New Size(470, 26)
        lblVersion.Font = New Font("Cairo", 8.5F, FontStyle.Regular)
        lblVersion.ForeColor = Color.FromArgb(115, 125, 140)
        lblVersion.TextAlign = ContentAlignment.MiddleRight
        lblVersion.RightToLeft = RightToLeft.No
        pnlMain.Controls.Add(lblVersion)

        lblStatus = New Label()
        lblStatus.Text = "جاري بدء عملية التحديث..."
        lblStatus.Location = New Point(45, 120)
        lblStatus.Size = New Size(470, 34)
        lblStatus.Font = New Font("Cairo", 10, FontStyle.Bold)
        lblStatus.ForeColor = Color.FromArgb(45, 58, 78)
        lblStatus.TextAlign = ContentAlignment.MiddleRight
        lblStatus.RightToLeft = RightToLeft.Yes
        pnlMain.Controls.Add(lblStatus)

        pnlProgressBack = New Panel()
        pnlProgressBack.Location = New Point(45, 165)
        pnlProgressBack.Size = New Size(470, 11)
        pnlProgressBack.BackColor = Color.FromArgb(225, 230, 237)
        pnlMain.Controls.Add(pnlProgressBack)

        pnlProgressValue = New Panel()
        ' The fill starts with zero width at the track's right edge, so the empty bar is anchored
        ' on the right and SetProgress grows it leftward.
        pnlProgressValue.Location = New Point(pnlProgressBack.Width, 0)
        pnlProgressValue.Size = New Size(0, 11)
        pnlProgressValue.BackColor = Color.FromArgb(20, 174, 155)
        pnlProgressBack.Controls.Add(pnlProgressValue)

        lblPercent = New Label()
        lblPercent.Text = "0%"
        lblPercent.Location = New Point(45, 181)
        lblPercent.Size = New Size(470, 24)
        lblPercent.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
        lblPercent.ForeColor = Color.FromArgb(20, 174, 155)
        lblPercent.TextAlign = ContentAlignment.MiddleRight
        lblPercent.RightToLeft = RightToLeft.No
        pnlMain.Controls.Add(lblPercent)

        lblHint = New Label()
        lblHint.Text = "يرجى عدم إغلاق الجهاز أثناء تثبيت التحديث"
        lblHint.Location = New Point(45, 216)
        lblHint.Size = New Size(470, 28)
        lblHint.Font = New Font("Cairo", 8, FontStyle.Regular)
        lblHint.ForeColor = Color.FromArgb(125, 135, 148)
        lblHint.TextAlign = ContentAlignment.MiddleRight
        lblHint.RightToLeft = RightToLeft.No
        pnlMain.Controls.Add(lblHint)

        btnClose = New Button()
        btnClose.Text = "موافق"
        btnClose.Size = New Size(125, 38)
        btnClose.Location = New Point(217, 264)
        btnClose.Font = New Font("Cairo", 9, FontStyle.Bold)
        btnClose.BackColor = Color.FromArgb(29, 43, 70)
        btnClose.ForeColor = Color.White
        btnClose.FlatStyle = FlatStyle.Flat
        btnClose.FlatAppearance.BorderSize = 0
        btnClose.Cursor = Cursors.Hand
        btnClose.Visible = False
        ' The button stays hidden and disabled until SetCompleted or SetError reveals it.
        btnClose.Enabled = False
        AddHandler btnClose.Click, AddressOf btnClose_Click
        pnlMain.Controls.Add(btnClose)

        AddHandler Me.Paint, AddressOf FrmUpdater_Paint

        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Tries the candidate file names in order in the application's startup folder and uses the
    ''' first one that exists. If no file is found, or any step throws, the text fallback is shown
    ''' instead.
    ''' </summary>
    Private Sub LoadLogo()
        Try
            Dim possibleNames() As String = {
                "ZENLETRA7Logo.png",
                "DRAVOVO_Logo.png",
                "LogoDRAVOVO.png",
                "zenletra7logo.png"
            }

            Dim logoPath As String = ""
            For Each fileName As String In possibleNames
                Dim candidate As String = Path.Combine(Application.StartupPath, fileName)
                If File.Exists(candidate) Then
                    logoPath = candidate
                    Exit For
                End If
            Next

            If logoPath <> "" Then
                ' Opening with FileShare.ReadWrite lets the file be read even if another process
                ' holds it open for writing.
                Using fs As New FileStream(logoPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Using img As Image = Image.FromStream(fs)
                        ' An image from FromStream depends on its stream, which the Using blocks
                        ' close. Copying it into a new Bitmap gives picLogo an independent image
                        ' and releases the file.
                        picLogo.Image = New Bitmap(img)
                    End Using
                End Using
                picLogo.Visible = True
                lblLogoFallback.Visible = False
            Else
                picLogo.Visible = False
                lblLogoFallback.Visible = True
            End If
        Catch
            picLogo.Visible = False
            lblLogoFallback.Visible = True
        End Try
    End Sub

    Public Sub SetVersion(versionNumber As String)
        ' Invoke is synchronous: the calling thread waits while the UI thread runs this same
        ' method again, and that second call finds InvokeRequired false.
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of String)(AddressOf SetVersion), versionNumber)
            Return
        End If

        lblVersion.Text = "الإصدار الجديد: " & versionNumber
        lblVersion.TextAlign = ContentAlignment.MiddleRight
        lblVersion.RightToLeft = RightToLeft.No
    End Sub

    Public Sub SetStatus(statusText As String)
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of String)(AddressOf SetStatus), statusText)
            Return
        End If

        lblStatus.Text = statusText
        lblStatus.TextAlign = ContentAlignment.MiddleRight
        lblStatus.RightToLeft = RightToLeft.No
        ' DoEvents pumps pending messages so the new text paints mid-update. It can also run other
        ' queued events, such as a button click, before returning.
        Application.DoEvents()
    End Sub

    Public Sub SetProgress(value As Integer)
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of Integer)(AddressOf SetProgress), value)
            Return
        End If

        ' Out-of-range input is clamped, so -5 shows 0% and 140 shows 100%.
        If value < 0 Then value = 0
        If value > 100 Then value = 100

        progressValue = value

        Dim totalWidth As Integer = pnlProgressBack.ClientSize.Width
        ' VB's "/" divides as floating point and CInt rounds to the nearest integer, ties to even.
        ' Example: a 470-wide track at 33% gives 155.1, which rounds to 155, and Left becomes 315.
        Dim newWidth As Integer = CInt(totalWidth * value / 100)

        pnlProgressValue.Width = newWidth
        ' Moving Left with the width keeps the fill's right edge fixed, so the bar grows from
        ' right to left.
        pnlProgressValue.Left = totalWidth - newWidth
        lblPercent.Text = value.ToString() & "%"
        lblPercent.TextAlign = ContentAlignment.MiddleRight

        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Sets the bar to 100%, hides the original status and hint labels, and lays new multi-label
    ''' panels over their positions. This mixes the right-to-left text and the Latin name on one
    ''' line in a controlled order.
    ''' </summary>
    Public Sub SetCompleted(versionNumber As String)
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of String)(AddressOf SetCompleted), versionNumber)
            Return
        End If

        ' This runs on the UI thread here, so SetProgress goes straight to its update without
        ' invoking.
        SetProgress(100)

        lblStatus.Visible = False
        lblHint.Visible = False

        ' Disposing any panels from an earlier call removes them from pnlMain, so repeated calls
        ' replace the overlays instead of stacking them.
        If pnlSuccessLine IsNot Nothing Then
            pnlSuccessLine.Dispose()
            pnlSuccessLine = Nothing
        End If

        If pnlHintLine IsNot Nothing Then
            pnlHintLine.Dispose()
            pnlHintLine = Nothing
        End If

        pnlSuccessLine = New Panel()
        pnlSuccessLine.Location = New Point(45, 120)
        pnlSuccessLine.Size = New Size(470, 34)
        pnlSuccessLine.BackColor = Color.Transparent
        pnlSuccessLine.RightToLeft = RightToLeft.No
        pnlMain.Controls.Add(pnlSuccessLine)

        lblSuccessArabic = New Label()
        lblSuccessArabic.Text = "تم تحديث منصة"
        lblSuccessArabic.AutoSize = True
        lblSuccessArabic.Location = New Point(0, 6)
        lblSuccessArabic.Font = New Font("Cairo", 10, FontStyle.Bold)
        lblSuccessArabic.ForeColor = Color.FromArgb(21, 150, 95)
        lblSuccessArabic.TextAlign = ContentAlignment.MiddleRight
        lblSuccessArabic.RightToLeft = RightToLeft.Yes
        pnlSuccessLine.Controls.Add(lblSuccessArabic)

        lblSuccessZenletra = New Label()
        lblSuccessZenletra.Text = "DRAVOVO"
        lblSuccessZenletra.AutoSize = True
        lblSuccessZenletra.Location = New Point(0, 6)
        lblSuccessZenletra.Font = New Font("Cairo", 10, FontStyle.Bold)
        lblSuccessZenletra.ForeColor = Color.FromArgb(21, 150, 95)
        lblSuccessZenletra.TextAlign = ContentAlignment.MiddleCenter
        lblSuccessZenletra.RightToLeft = RightToLeft.No
        pnlSuccessLine.Controls.Add(lblSuccessZenletra)

        lblSuccessEnd = New Label()
        lblSuccessEnd.Text = "بنجاح"
        lblSuccessEnd.AutoSize = True
        lblSuccessEnd.Location = New Point(0, 6)
        lblSuccessEnd.Font = New Font("Cairo", 10, FontStyle.Bold)
        lblSuccessEnd.ForeColor = Color.FromArgb(21, 150, 95)
        lblSuccessEnd.TextAlign = ContentAlignment.MiddleRight
        lblSuccessEnd.RightToLeft = RightToLeft.Yes
        pnlSuccessLine.Controls.Add(lblSuccessEnd)

        ' The three labels are chained from the right edge leftward, each placed just left of the
        ' previous one, using their auto-sized widths.
        lblSuccessArabic.Left = pnlSuccessLine.ClientSize.Width - lblSuccessArabic.Width
        lblSuccessZenletra.Left = lblSuccessArabic.Left - lblSuccessZenletra.Width - 0
        lblSuccessEnd.Left = lblSuccessZenletra.Left - lblSuccessEnd.Width - 0

        lblVersion.Text = "تم تثبيت الإصدار: " & versionNumber
        lblVersion.TextAlign = ContentAlignment.MiddleRight
        lblVersion.RightToLeft = RightToLeft.No

        pnlHintLine = New Panel()
        pnlHintLine.Location = New Point(45, 216)
        pnlHintLine.Size = New Size(470, 28)
        pnlHintLine.BackColor = Color.Transparent
        pnlHintLine.RightToLeft = RightToLeft.No
        pnlMain.Controls.Add(pnlHintLine)

        lblHintArabic = New Label()
        lblHintArabic.Text = "اضغط موافق لإغلاق نافذة التحديث وتشغيل منصة"
        lblHintArabic.AutoSize = True
        lblHintArabic.Location = New Point(0, 5)
        lblHintArabic.Font = New Font("Cairo", 8, FontStyle.Regular)
        lblHintArabic.ForeColor = Color.FromArgb(125, 135, 148)
        lblHintArabic.TextAlign = ContentAlignment.MiddleRight
        lblHintArabic.RightToLeft = RightToLeft.Yes
        pnlHintLine.Controls.Add(lblHintArabic)

        lblHintZenletra = New Label()
        lblHintZenletra.Text = "DRAVOVO"
        lblHintZenletra.AutoSize = True
        lblHintZenletra.Location = New Point(0, 5)
        lblHintZenletra.Font = New Font("Cairo", 8, FontStyle.Regular)
        lblHintZenletra.ForeColor = Color.FromArgb(125, 135, 148)
        lblHintZenletra.TextAlign = ContentAlignment.MiddleRight
        lblHintZenletra.RightToLeft = RightToLeft.No
        pnlHintLine.Controls.Add(lblHintZenletra)

        lblHintArabic.Left = pnlHintLine.ClientSize.Width - lblHintArabic.Width
        lblHintZenletra.Left = lblHintArabic.Left - lblHintZenletra.Width - 0

        lblStatus.ForeColor = Color.FromArgb(21, 150, 95)

        btnClose.Text = "موافق"
        btnClose.Visible = True
        btnClose.Enabled = True
        ' BringToFront puts the button on top of any overlapping control, and Focus lets Enter
        ' activate it at once.
        btnClose.BringToFront()
        btnClose.Focus()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Unlike SetCompleted, this reuses the existing labels. The error text replaces the version
    ''' line.
    ''' </summary>
    Public Sub SetError(errorMessage As String)
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of String)(AddressOf SetError), errorMessage)
            Return
        End If

        lblStatus.Text = "تعذر إكمال التحديث"
        lblStatus.TextAlign = ContentAlignment.MiddleRight
        lblStatus.RightToLeft = RightToLeft.No
        lblStatus.ForeColor = Color.FromArgb(205, 55, 55)

        lblVersion.Text = errorMessage
        lblVersion.TextAlign = ContentAlignment.MiddleRight
        lblVersion.RightToLeft = RightToLeft.No

        lblHint.Text = "لم يتم المساس بنسخة DRAVOVO الحالية"
        lblHint.TextAlign = ContentAlignment.MiddleRight
        lblHint.RightToLeft = RightToLeft.No

        ' The fill turns red but keeps the width from the last SetProgress call, so it shows how
        ' far the update got.
        pnlProgressValue.BackColor = Color.FromArgb(205, 55, 55)

        btnClose.Text = "إغلاق"
        btnClose.Visible = True
        btnClose.Enabled = True
        btnClose.BringToFront()
        btnClose.Focus()
        Application.DoEvents()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    Private Sub FrmUpdater_Paint(sender As Object, e As PaintEventArgs)
        Using pen As New Pen(Color.FromArgb(210, 216, 224), 1)
            ' A one-pixel pen draws across Width+1 pixels, so subtracting 1 keeps the right and
            ' bottom edges inside the 560×320 client area.
            e.Graphics.DrawRectangle(pen, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
        End Using
    End Sub

End Class
