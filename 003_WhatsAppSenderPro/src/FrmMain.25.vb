' Builds and shows a modal right-to-left dialog for composing a school announcement: title, body,
' optional image, publish and expiry day plus quarter-hour slot, a target scope, and a live
' preview. The days are shown in Umm al-Qura form by a local formatter. The actual day values live
' in the locals today and maxDate, and the time of day comes from the index of a 96-slot combo;
' getter lambdas combine the two only when the save handler asks for them. Grade names are read
' from the Contacts table before the dialog opens, and every event is wired to FrmMain handler
' methods only after all controls exist. Small helpers also create the sidebar student-actions and
' technical-support buttons and open the support page in the default browser.
Imports System.Data.SqlClient
Imports System.Device.Location
Imports System.Globalization
Imports System.IO
Imports System.IO.Ports
Imports ClosedXML.Excel
Imports WhatsAppSenderPro.AttachmentService
Imports System.Diagnostics.Eventing.Reader
Imports WhatsAppSenderPro.UlDirectLogin
Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' All dialog state (dates, image path, controls) lives in locals captured by the lambdas
    ''' below, so it exists only for this call. The dialog is shown modally and disposed once it
    ''' closes.
    ''' </summary>
    Private Sub ShowAnnouncementEditorDialog()
        ' Dates are converted through this calendar instance directly rather than through a
        ' culture, so the display does not depend on the thread's current culture.
        Dim hijriCalendar As New System.Globalization.UmAlQuraCalendar()
        ' Zero-pads year, month and day in the Umm al-Qura calendar. For example, a day falling on
        ' Hijri year 1446, month 9, day 5 is rendered as 1446/09/05.
        Dim formatDate As Func(Of DateTime, String) =
            Function(value As DateTime) As String
                Return hijriCalendar.GetYear(value).ToString("0000") & "/" &
                       hijriCalendar.GetMonth(value).ToString("00") & "/" &
                       hijriCalendar.GetDayOfMonth(value).ToString("00")
            End Function
        ' Converts a time to 12-hour form with a two-digit hour. For example, 13:30 gives 01:30
        ' with the afternoon marker, and 00:15 gives 12:15 with the morning marker.
        Dim formatTime As Func(Of DateTime, String) =
            Function(value As DateTime) As String
                ' Mod 12 maps both 0 and 12 to 0, and the next line turns that into 12. This means
                ' midnight and noon both display as 12 and differ only by the marker.
                Dim hour12 As Integer = value.Hour Mod 12
                If hour12 = 0 Then hour12 = 12

                ' Hours 0 to 11 get the first marker and hours 12 to 23 get the second.
                Dim ampm As String = If(value.Hour < 12, "ص", "م")
                Return hour12.ToString("00") & ":" & value.Minute.ToString("00") & " " & ampm
            End Function

        ' Both values are set here. The pending publish and expiry functions take their day
        ' part from these locals, not from the read-only text boxes.
        Dim today As Date = DateTime.Now
        ' The default expiry is seven days after now. Both this and today can still move forward
        ' one day below if the rounded start time wraps past midnight.
        Dim maxDate As Date = DateTime.Now.AddDays(7)

        ' The image picker sets this path, and it stays empty until a picture loads successfully.
        ' The save handler's lambda captures the variable itself, so it sees the latest pick at
        ' click time.
        Dim announceImagePath As String = ""
        Dim pickAnnouncementImage As Action
        Dim SetImageBox As Action(Of Boolean)
        Dim reloadGradeFilter As Func(Of ComboBox, TimeSpan)
        Dim dlgAnnouncement As Form = New Form()
        dlgAnnouncement.Text = "إضافة خبر أو إعلان"
        dlgAnnouncement.StartPosition = FormStartPosition.CenterParent
        dlgAnnouncement.Size = New Size(780, 560)
        dlgAnnouncement.MinimumSize = New Size(780, 560)
        dlgAnnouncement.MaximumSize = New Size(780, 560)
        dlgAnnouncement.FormBorderStyle = FormBorderStyle.FixedDialog
        dlgAnnouncement.MaximizeBox = False
        dlgAnnouncement.MinimizeBox = False
        dlgAnnouncement.ShowIcon = False
        dlgAnnouncement.BackColor = Color.FromArgb(246, 248, 251)
        dlgAnnouncement.Font = New System.Drawing.Font("Cairo", 9)
        dlgAnnouncement.RightToLeft = RightToLeft.Yes
        dlgAnnouncement.RightToLeftLayout = True

        Dim pnlHead As New Panel()
        pnlHead.Dock = DockStyle.Top
        pnlHead.Height = 58
        pnlHead.BackColor = Color.White

        Dim accent As New Panel()
        accent.Dock = DockStyle.Right
        accent.Width = 5
        accent.BackColor = Color.FromArgb(24, 119, 242)

        Dim lblTitle As New Label()
        lblTitle.Text = "إضافة خبر أو إعلان"
        lblTitle.SetBounds(420, 5, 310, 28)
        lblTitle.Font = New System.Drawing.Font("Cairo", 13, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(8, 37, 88)
        lblTitle.TextAlign = ContentAlignment.MiddleRight

        Dim lblSub As New Label()
        lblSub.Text = "أنشئ الخبر وحدد المستهدفين ووقت النشر"
        lblSub.SetBounds(350, 32, 380, 18)
        lblSub.Font = New System.Drawing.Font("Cairo", 7.5F)
        lblSub.ForeColor = Color.FromArgb(130, 140, 155)
        lblSub.TextAlign = ContentAlignment.MiddleRight

        pnlHead.Controls.Add(accent)
        pnlHead.Controls.Add(lblTitle)
        pnlHead.Controls.Add(lblSub)

        Dim pnlMain As New Panel()
        pnlMain.Dock = DockStyle.Fill
        pnlMain.BackColor = Color.FromArgb(246, 248, 251)

        Dim pnlForm As New Panel()
        pnlForm.SetBounds(18, 14, 730, 210)
        pnlForm.BackColor = Color.White
        pnlForm.BorderStyle = BorderStyle.FixedSingle

        Dim lblTitleText As New Label()
        lblTitleText.Text = "عنوان الخبر"
        lblTitleText.SetBounds(570, 13, 125, 20)
        lblTitleText.Font = New System.Drawing.Font("Cairo", 8.5F, FontStyle.Bold)
        lblTitleText.ForeColor = Color.FromArgb(8, 37, 88)
        lblTitleText.TextAlign = ContentAlignment.MiddleRight

        Dim txtTitle As New TextBox()
        txtTitle.SetBounds(375, 36, 320, 30)
        txtTitle.Font = New System.Drawing.Font("Cairo", 9)
        txtTitle.BorderStyle = BorderStyle.FixedSingle

        Dim lblBodyText As New Label()
        lblBodyText.Text = "نص الخبر"
        lblBodyText.SetBounds(570, 76, 125, 20)
        lblBodyText.Font = New System.Drawing.Font("Cairo", 8.5F, FontStyle.Bold)
        lblBodyText.ForeColor = Color.FromArgb(8, 37, 88)
        lblBodyText.TextAlign = ContentAlignment.MiddleRight

        Dim txtBody As New TextBox()
        txtBody.Multiline = True
        txtBody.ScrollBars = ScrollBars.Vertical
        txtBody.SetBounds(375, 99, 320, 82)
        txtBody.Font = New System.Drawing.Font("Cairo", 9)
        txtBody.BorderStyle = BorderStyle.FixedSingle

        Dim lblImageTitle As New Label()
        lblImageTitle.Text = "صورة الخبر"
        lblImageTitle.SetBounds(225, 13, 110, 20)
        lblImageTitle.Font = New System.Drawing.Font("Cairo", 8.5F, FontStyle.Bold)
        lblImageTitle.ForeColor = Color.FromArgb(8, 37, 88)
        lblImageTitle.TextAlign = ContentAlignment.MiddleLeft

        Dim picImage As New PictureBox()
        picImage.SetBounds(245, 36, 90, 78)
        picImage.BackColor = Color.FromArgb(239, 244, 250)
        picImage.BorderStyle = BorderStyle.FixedSingle
        picImage.SizeMode = PictureBoxSizeMode.Zoom

        Dim btnPickImage As New Button()
        btnPickImage.Text = "اختيار صورة"
        btnPickImage.SetBounds(120, 36, 112, 31)
        btnPickImage.Font = New System.Drawing.Font("Cairo", 8, FontStyle.Bold)
        btnPickImage.BackColor = Color.White
        btnPickImage.ForeColor = Color.FromArgb(8, 37, 88)
        btnPickImage.FlatStyle = FlatStyle.Flat
        btnPickImage.FlatAppearance.BorderColor = Color.FromArgb(205, 213, 224)
        btnPickImage.FlatAppearance.BorderSize = 1
        btnPickImage.Cursor = Cursors.Hand

        Dim lblImageState As New Label()
        lblImageState.Text = "بدون صورة"
        lblImageState.SetBounds(25, 75, 205, 28)
        lblImageState.Font = New System.Drawing.Font("Cairo", 7.2F)
        lblImageState.ForeColor = Color.FromArgb(135, 145, 158)
        lblImageState.TextAlign = ContentAlignment.MiddleRight
        lblImageState.AutoEllipsis = True

        Dim lblPublish As New Label()
        lblPublish.Text = "تاريخ النشر"
        lblPublish.SetBounds(230, 121, 105, 20)
        lblPublish.Font = New System.Drawing.Font("Cairo", 8.2F, FontStyle.Bold)
        lblPublish.ForeColor = Color.FromArgb(8, 37, 88)
        lblPublish.TextAlign = ContentAlignment.MiddleRight

        Dim datePanel As New Panel()
        datePanel.SetBounds(25, 144, 310, 30)
        datePanel.BackColor = Color.White
        datePanel.BorderStyle = BorderStyle.FixedSingle

        Dim dtmPickPublish As New TextBox()
        dtmPickPublish.ReadOnly = True
        dtmPickPublish.BorderStyle = BorderStyle.None
        dtmPickPublish.BackColor = Color.White
        dtmPickPublish.SetBounds(78, 5, 185, 22)
        dtmPickPublish.Font = New System.Drawing.Font("Cairo", 8.5F, FontStyle.Bold)
        dtmPickPublish.ForeColor = Color.FromArgb(35, 55, 80)
        dtmPickPublish.TextAlign = HorizontalAlignment.Center
        dtmPickPublish.Text = formatDate(today)

        Dim btncalendarPublish As New Button()
        btncalendarPublish.Text = "▣"
        btncalendarPublish.SetBounds(267, 1, 40, 26)
        btncalendarPublish.FlatStyle = FlatStyle.Flat
        btncalendarPublish.FlatAppearance.BorderSize = 0
        btncalendarPublish.BackColor = Color.White
        btncalendarPublish.ForeColor = Color.FromArgb(24, 119, 242)
        btncalendarPublish.Font = New System.Drawing.Font("Segoe UI", 10, FontStyle.Bold)
        btncalendarPublish.Cursor = Cursors.Hand

        Dim cmbPublishHour As New ComboBox()
        cmbPublishHour.DropDownStyle = ComboBoxStyle.DropDownList
        cmbPublishHour.SetBounds(3, 2, 72, 25)
        cmbPublishHour.Font = New System.Drawing.Font("Cairo", 7.5F)

        datePanel.Controls.Add(dtmPickPublish)
        datePanel.Controls.Add(btncalendarPublish)
        datePanel.Controls.Add(cmbPublishHour)

        Dim chkExpiry As New CheckBox()
        chkExpiry.Text = "تاريخ الانتهاء"
        chkExpiry.Checked = True
        chkExpiry.SetBounds(220, 178, 115, 24)
        chkExpiry.Font = New System.Drawing.Font("Cairo", 8, FontStyle.Bold)
        chkExpiry.ForeColor = Color.FromArgb(8, 37, 88)

        Dim datePanel2 As New Panel()
        datePanel2.SetBounds(25, 177, 185, 29)
        datePanel2.BackColor = Color.White
        datePanel2.BorderStyle = BorderStyle.FixedSingle

        Dim dtmPickExpiry As New TextBox()
        dtmPickExpiry.ReadOnly = True
        dtmPickExpiry.BorderStyle = BorderStyle.None
        dtmPickExpiry.BackColor = Color.White
        dtmPickExpiry.SetBounds(58, 4, 88, 21)
        dtmPickExpiry.Font = New System.Drawing.Font("Cairo", 7.5F, FontStyle.Bold)
        dtmPickExpiry.ForeColor = Color.FromArgb(35, 55, 80)
        dtmPickExpiry.TextAlign = HorizontalAlignment.Center
        dtmPickExpiry.Text = formatDate(maxDate)

        Dim btncalendarExpiry As New Button()
        btncalendarExpiry.Text = "▣"
        btncalendarExpiry.SetBounds(148, 1, 32, 24)
        btncalendarExpiry.FlatStyle = FlatStyle.Flat
        btncalendarExpiry.FlatAppearance.BorderSize = 0
        btncalendarExpiry.BackColor = Color.White
        btncalendarExpiry.ForeColor = Color.FromArgb(24, 119, 242)
        btncalendarExpiry.Cursor = Cursors.Hand

        Dim cmbExpiryHour As New ComboBox()
        cmbExpiryHour.DropDownStyle = ComboBoxStyle.DropDownList
        cmbExpiryHour.SetBounds(2, 1, 55, 24)
        cmbExpiryHour.Font = New System.Drawing.Font("Cairo", 7)

        datePanel2.Controls.Add(dtmPickExpiry)
        datePanel2.Controls.Add(btncalendarExpiry)
        datePanel2.Controls.Add(cmbExpiryHour)

        ' Produces 24 × 4 = 96 entries in both combos, so index i always means i × 15 minutes
        ' after midnight. For example, index 54 is 810 minutes, which is 13:30 and displays as
        ' 01:30. The fixed date only carries hour and minute into formatTime.
        For h As Integer = 0 To 23
            For m As Integer = 0 To 45 Step 15
                Dim timeValue As DateTime = New DateTime(2000, 1, 1, h, m, 0)
                Dim timeText As String = formatTime(timeValue)

                cmbPublishHour.Items.Add(timeText)
                cmbExpiryHour.Items.Add(timeText)
            Next
        Next

        Dim publishNow As DateTime = DateTime.Now
        ' Rounds the current time up to the next quarter hour, counting seconds. For example,
        ' 10:07 is 607 minutes, and 607 / 15 = 40.47 rounds up to 41, giving 615 (10:15). 10:15:00
        ' stays at 615, but 10:15:30 becomes 630.
        Dim defaultStartMinutes As Integer = CInt(Math.Ceiling(publishNow.TimeOfDay.TotalMinutes / 15.0) * 15)
        ' From 23:45:01 onward the rounding reaches 1440 minutes. That wraps to slot 0 (midnight),
        ' and both dates move forward one day.
        If defaultStartMinutes >= 24 * 60 Then
            defaultStartMinutes = 0
            today = today.AddDays(1)
            maxDate = maxDate.AddDays(1)
            ' The text boxes were filled from the old day values earlier, so they must be
            ' re-rendered after the shift to keep the display in step with the locals the getters
            ' read.
            dtmPickPublish.Text = formatDate(today)
            dtmPickExpiry.Text = formatDate(maxDate)
        End If
        ' Converts minutes back to a slot; for example, 615 \ 15 = 41. The largest possible value
        ' is 1425 \ 15 = 95, the last entry.
        Dim defaultStartIndex As Integer = defaultStartMinutes \ 15

        If defaultStartIndex >= 0 AndAlso defaultStartIndex < cmbPublishHour.Items.Count Then
            cmbPublishHour.SelectedIndex = defaultStartIndex
            ' The expiry slot starts at the same time of day as publishing, but on the later
            ' default day.
            cmbExpiryHour.SelectedIndex = defaultStartIndex
        End If

        pnlForm.Controls.Add(lblTitleText)
        pnlForm.Controls.Add(txtTitle)
        pnlForm.Controls.Add(lblBodyText)
        pnlForm.Controls.Add(txtBody)
        pnlForm.Controls.Add(lblImageTitle)
        pnlForm.Controls.Add(picImage)
        pnlForm.Controls.Add(btnPickImage)
        pnlForm.Controls.Add(lblImageState)
        pnlForm.Controls.Add(lblPublish)
        pnlForm.Controls.Add(datePanel)
        pnlForm.Controls.Add(chkExpiry)
        pnlForm.Controls.Add(datePanel2)

        Dim pnlTarget As New Panel()
        pnlTarget.SetBounds(18, 232, 730, 68)
        pnlTarget.BackColor = Color.White
        pnlTarget.BorderStyle = BorderStyle.FixedSingle

        Dim lblTarget As New Label()
        lblTarget.Text = "المستهدفون"
        lblTarget.SetBounds(605, 8, 90, 20)
        lblTarget.Font = New System.Drawing.Font("Cairo", 8.3F, FontStyle.Bold)
        lblTarget.ForeColor = Color.FromArgb(8, 37, 88)

        Dim cmbTargetScope As New ComboBox()
        cmbTargetScope.DropDownStyle = ComboBoxStyle.DropDownList
        ' Index 0 means the whole school and index 1 means a specific grade. The preview's meta
        ' line tests for index 0 to choose its wording.
        cmbTargetScope.Items.AddRange(New Object() {"كل المدرسة", "صف محدد"})
        cmbTargetScope.SelectedIndex = 0
        cmbTargetScope.SetBounds(530, 31, 165, 29)
        cmbTargetScope.Font = New System.Drawing.Font("Cairo", 8)

        Dim lblGrade As New Label()
        lblGrade.Text = "الصف"
        lblGrade.SetBounds(410, 8, 65, 20)
        lblGrade.Font = New System.Drawing.Font("Cairo", 8, FontStyle.Bold)
        lblGrade.ForeColor = Color.FromArgb(8, 37, 88)
        ' The grade and class controls start hidden; the target-scope handler toggles their
        ' visibility.
        lblGrade.Visible = False

        Dim cmbGrade As New ComboBox()
        cmbGrade.DropDownStyle = ComboBoxStyle.DropDownList
        cmbGrade.SetBounds(335, 31, 175, 29)
        cmbGrade.Font = New System.Drawing.Font("Cairo", 8)
        cmbGrade.Visible = False

        Dim lblClass As New Label()
        lblClass.Text = "الفصل"
        lblClass.SetBounds(210, 8, 70, 20)
        lblClass.Font = New System.Drawing.Font("Cairo", 8, FontStyle.Bold)
        lblClass.ForeColor = Color.FromArgb(8, 37, 88)
        lblClass.Visible = False

        Dim cmbClass As New ComboBox()
        cmbClass.DropDownStyle = ComboBoxStyle.DropDownList
        cmbClass.SetBounds(135, 31, 180, 29)
        cmbClass.Font = New System.Drawing.Font("Cairo", 8)
        cmbClass.Visible = False

        pnlTarget.Controls.Add(lblTarget)
        pnlTarget.Controls.Add(cmbTargetScope)
        pnlTarget.Controls.Add(lblGrade)
        pnlTarget.Controls.Add(cmbGrade)
        pnlTarget.Controls.Add(lblClass)
        pnlTarget.Controls.Add(cmbClass)

        Dim lblPreview As New Label()
        lblPreview.Text = "معاينة الخبر في تطبيق ولي الأمر"
        lblPreview.SetBounds(18, 309, 730, 28)
        lblPreview.Font = New System.Drawing.Font("Cairo", 9.5F, FontStyle.Bold)
        lblPreview.ForeColor = Color.FromArgb(8, 37, 88)
        lblPreview.TextAlign = ContentAlignment.MiddleRight

        Dim pnlPreview As New Panel()
        pnlPreview.SetBounds(18, 339, 730, 112)
        pnlPreview.BackColor = Color.White
        pnlPreview.BorderStyle = BorderStyle.FixedSingle

        Dim previewAccent As New Panel()
        previewAccent.Dock = DockStyle.Right
        previewAccent.Width = 5
        previewAccent.BackColor = Color.FromArgb(24, 119, 242)

        Dim picPreviewImage As New PictureBox()
        picPreviewImage.SetBounds(625, 15, 72, 72)
        picPreviewImage.BackColor = Color.FromArgb(235, 242, 250)
        picPreviewImage.SizeMode = PictureBoxSizeMode.Zoom

        Dim lblPreviewBrand As New Label()
        lblPreviewBrand.Text = "إعلان المدرسة"
        lblPreviewBrand.SetBounds(490, 10, 120, 18)
        lblPreviewBrand.Font = New System.Drawing.Font("Cairo", 7, FontStyle.Bold)
        lblPreviewBrand.ForeColor = Color.FromArgb(24, 119, 242)
        lblPreviewBrand.TextAlign = ContentAlignment.MiddleRight

        Dim lblPreviewTitle As New Label()
        lblPreviewTitle.Text = "عنوان الخبر"
        lblPreviewTitle.SetBounds(120, 28, 490, 26)
        lblPreviewTitle.Font = New System.Drawing.Font("Cairo", 10.2F, FontStyle.Bold)
        lblPreviewTitle.ForeColor = Color.FromArgb(8, 37, 88)
        lblPreviewTitle.TextAlign = ContentAlignment.MiddleRight

        Dim lblPreviewBody As New Label()
        lblPreviewBody.Text = "سيظهر نص الخبر هنا..."
        lblPreviewBody.SetBounds(120, 55, 490, 30)
        lblPreviewBody.Font = New System.Drawing.Font("Cairo", 8)
        lblPreviewBody.ForeColor = Color.FromArgb(105, 116, 130)
        lblPreviewBody.TextAlign = ContentAlignment.TopRight
        lblPreviewBody.AutoEllipsis = True

        Dim lblPreviewMeta As New Label()
        lblPreviewMeta.SetBounds(120, 86, 490, 18)
        lblPreviewMeta.Font = New System.Drawing.Font("Cairo", 7)
        lblPreviewMeta.ForeColor = Color.FromArgb(150, 155, 165)
        lblPreviewMeta.TextAlign = ContentAlignment.MiddleRight

        pnlPreview.Controls.Add(previewAccent)
        pnlPreview.Controls.Add(picPreviewImage)
        pnlPreview.Controls.Add(lblPreviewBrand)
        pnlPreview.Controls.Add(lblPreviewTitle)
        pnlPreview.Controls.Add(lblPreviewBody)
        pnlPreview.Controls.Add(lblPreviewMeta)

        pnlMain.Controls.Add(pnlForm)
        pnlMain.Controls.Add(pnlTarget)
        pnlMain.Controls.Add(lblPreview)
        pnlMain.Controls.Add(pnlPreview)

        Dim pnlFooter As New Panel()
        pnlFooter.Dock = DockStyle.Bottom
        pnlFooter.Height = 58
        pnlFooter.BackColor = Color.White

        Dim btnSave As New Button()
        btnSave.Text = "نشر الإعلان"
        btnSave.Size = New Size(125, 34)
        btnSave.Location = New Point(620, 11)
        btnSave.BackColor = Color.FromArgb(24, 119, 242)
        btnSave.ForeColor = Color.White
        btnSave.FlatStyle = FlatStyle.Flat
        btnSave.FlatAppearance.BorderSize = 0
        btnSave.Font = New System.Drawing.Font("Cairo", 8.8F, FontStyle.Bold)
        btnSave.Cursor = Cursors.Hand

        Dim btnCancel As New Button()
        btnCancel.Text = "إلغاء"
        btnCancel.Size = New Size(90, 34)
        btnCancel.Location = New Point(519, 11)
        btnCancel.BackColor = Color.FromArgb(99, 115, 129)
        btnCancel.ForeColor = Color.White
        btnCancel.FlatStyle = FlatStyle.Flat
        btnCancel.FlatAppearance.BorderSize = 0
        btnCancel.Font = New System.Drawing.Font("Cairo", 8.5F, FontStyle.Bold)
        btnCancel.Cursor = Cursors.Hand

        pnlFooter.Controls.Add(btnSave)
        pnlFooter.Controls.Add(btnCancel)
        ' Loads each distinct grade name once, sorted. If the query fails, a warning is shown, the
        ' grade combo stays empty and the dialog still opens.
        Try
            Using scn As New SqlConnection(ModuleConnection.ConnectionString)
                scn.Open()

                Const sql As String =
            "SELECT DISTINCT GradeName " &
            "FROM dbo.Contacts " &
            "WHERE ISNULL(GradeName,'') <> '' " &
            "ORDER BY GradeName"

                Using cmd As New SqlCommand(sql, scn)
                    Using rdr As SqlDataReader = cmd.ExecuteReader()
                        While rdr.Read()
                            cmbGrade.Items.Add(rdr("GradeName").ToString())
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            AppMsg.Warning("تعذر تحميل الصفوف:" & vbCrLf & ex.Message)
        End Try

        pickAnnouncementImage =
    Sub()
        ' Runs on each click of the pick button. Cancelling the file dialog leaves the current
        ' image and path unchanged.
        Using dlg As New OpenFileDialog()
            dlg.Title = "اختيار صورة الخبر"
            dlg.Filter = "ملفات الصور|*.jpg;*.jpeg;*.png;*.bmp;*.gif|كل الملفات|*.*"
            dlg.Multiselect = False

            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                Dim bmp As Bitmap = Nothing
                ' The image is copied out of the file-backed bitmap so that disposing the source
                ' releases the file. The boxes keep only the in-memory copy.
                Using bmpSource As New Bitmap(dlg.FileName)
                    bmp = New Bitmap(bmpSource)
                End Using

                ' The previous image is detached from the box before it is disposed, so the box
                ' never paints a disposed image.
                If picImage.Image IsNot Nothing Then
                    Dim oldImage As Image = picImage.Image
                    picImage.Image = Nothing
                    oldImage.Dispose()
                End If

                ' The editor box and the preview box share the same bitmap instance.
                picImage.Image = bmp
                picPreviewImage.Image = bmp
                announceImagePath = dlg.FileName
                lblImageState.Text = Path.GetFileName(dlg.FileName)
            Catch ex As Exception
                ' A file that cannot be loaded throws before the old image is touched, so the
                ' previous image, path and label remain.
                AppMsg.Warning("تعذر تحميل الصورة:" & vbCrLf & ex.Message)
            End Try
        End Using
    End Sub

        ' Colours the image-state label green when hasImage is true and grey otherwise.
        SetImageBox =
    Sub(hasImage As Boolean)
        lblImageState.ForeColor = If(hasImage, Color.FromArgb(4, 120, 87), Color.FromArgb(135, 145, 158))
    End Sub

        ' Turns a quarter-hour combo selection into a time offset, returning zero when nothing is
        ' selected; for example, index 41 gives 10:15.
        reloadGradeFilter =
    Function(targetCombo As ComboBox) As TimeSpan
        If targetCombo.SelectedIndex < 0 Then Return TimeSpan.Zero

        Return TimeSpan.FromMinutes(targetCombo.SelectedIndex * 15)
    End Function

        ' The time is read from the combo on each call. For example, slot 41 on today gives today
        ' at 00:00 plus 615 minutes, which is 10:15.
        Dim getPendingPublishDate As Func(Of DateTime) =
    Function() As DateTime
        Dim hourIndex As Integer = cmbPublishHour.SelectedIndex

        Return today.Date + TimeSpan.FromMinutes(hourIndex * 15)
    End Function

        ' Builds the expiry moment the same way from maxDate. It does not read the checkbox; the
        ' save handler receives chkExpiry separately and decides there.
        Dim getPendingExpirationDate As Func(Of DateTime) =
    Function() As DateTime
        Dim hourIndex As Integer = cmbExpiryHour.SelectedIndex

        Return maxDate.Date + TimeSpan.FromMinutes(hourIndex * 15)
    End Function

        ' Re-renders the preview from the current inputs and shows placeholder texts when the
        ' title or body is blank. The meta line joins the publish date text with either the
        ' whole-school wording or "grade / class".
        Dim updateAnnouncementPreview As Action =
    Sub()
        Dim titleText As String = txtTitle.Text.Trim()
        Dim bdyText As String = txtBody.Text.Trim()
        Dim hasImage As Boolean = picImage.Image IsNot Nothing
        Dim targetIdx As Integer = cmbTargetScope.SelectedIndex

        lblPreviewTitle.Text = If(titleText = "", "عنوان الخبر", titleText)
        lblPreviewBody.Text = If(bdyText = "", "سيظهر نص الخبر هنا...", bdyText)
        lblPreviewMeta.Text = dtmPickPublish.Text & " · " & If(targetIdx = 0, "كل المدرسة", cmbGrade.Text & " / " & cmbClass.Text)
        picPreviewImage.Image = picImage.Image
        picPreviewImage.Visible = hasImage
        ' With an image, the text column runs from x 120 to 610, leaving room for the 72-pixel
        ' picture at x 625. Without an image it widens to 680 and moves up a few pixels.
        lblPreviewBody.SetBounds(120, If(hasImage, 55, 46), If(hasImage, 490, 560), 29)
        lblPreviewTitle.SetBounds(120, If(hasImage, 28, 23), If(hasImage, 490, 560), 26)
        lblPreviewMeta.SetBounds(120, If(hasImage, 86, 83), If(hasImage, 490, 560), 18)
    End Sub

        ' Both date fields share one picker entry point. The flag selects the target, with true
        ' meaning the expiry field.
        Dim showDatePicker As Action(Of Boolean) = Sub(isExpiry) ShowAnnDatePicker(isExpiry, maxDate, today, formatDate, dlgAnnouncement, dtmPickExpiry, dtmPickPublish)
        ' When the grade changes, the handler receives a delegate that refills the class combo
        ' from the selected grade.
        AddHandler cmbGrade.SelectedIndexChanged, Sub(s, e) AnnGradeCmb_SelectedIndexChanged(Sub() UpdateAnnClassCombo(cmbClass, cmbGrade), s, e)
        AddHandler cmbTargetScope.SelectedIndexChanged, Sub(s, e) AnnTargetCmb_SelectedIndexChanged(cmbTargetScope, cmbGrade, lblGrade, lblClass, cmbClass, s, e)
        ' This is a second handler on the same event. Handlers run in the order they were
        ' attached, so scope visibility is updated before the preview is redrawn.
        AddHandler cmbTargetScope.SelectedIndexChanged, Sub() updateAnnouncementPreview.Invoke()
        AddHandler chkExpiry.CheckedChanged, Sub(s, e) AnnNoExpiryChk_Checked(datePanel2, chkExpiry, s, e)
        AddHandler btncalendarPublish.Click, Sub(s, e) BtnAnnPublishDate_Click(showDatePicker, s, e)
        AddHandler dtmPickPublish.Click, Sub(s, e) TxtAnnPublishDate_Click(showDatePicker, s, e)
        AddHandler btncalendarExpiry.Click, Sub(s, e) BtnAnnExpiryDate_Click(showDatePicker, s, e)
        AddHandler dtmPickExpiry.Click, Sub(s, e) TxtAnnExpiryDate_Click(showDatePicker, s, e)
        AddHandler btnPickImage.Click, Sub() pickAnnouncementImage()
        AddHandler txtTitle.TextChanged, Sub() updateAnnouncementPreview()
        AddHandler txtBody.TextChanged, Sub() updateAnnouncementPreview()
        AddHandler cmbPublishHour.SelectedIndexChanged, Sub() updateAnnouncementPreview()

        ' Attached after the picker handler on the same button, so the preview redraw runs after
        ' that handler returns.
        AddHandler btncalendarPublish.Click, Sub() updateAnnouncementPreview()

        ' Draws the preview once before the dialog is shown, so the meta line already carries the
        ' default publish date.
        updateAnnouncementPreview()

        ' Getter functions are passed instead of DateTime values, so the save handler computes the
        ' dates from the controls and day locals as they are at click time.
        AddHandler btnSave.Click, Sub(s, e) BtnPublishAnnouncement_Click(txtTitle, txtBody, cmbTargetScope, cmbGrade, cmbClass, getPendingPublishDate, getPendingExpirationDate, chkExpiry, announceImagePath, dlgAnnouncement, s, e)
        AddHandler btnCancel.Click, Sub(s, e) BtnClosePublishAnnouncement_Click(dlgAnnouncement, s, e)

        ' pnlMain is added first, so WinForms docks it last. Its Fill then takes only the space
        ' left after the header and footer are docked.
        dlgAnnouncement.Controls.Add(pnlMain)
        dlgAnnouncement.Controls.Add(pnlFooter)
        dlgAnnouncement.Controls.Add(pnlHead)

        dlgAnnouncement.ShowDialog(Me)
        ' ShowDialog does not dispose the form when it closes, so the form and its child controls
        ' are released here explicitly.
        dlgAnnouncement.Dispose()
    End Sub

    Private Sub EnsureSidebarStudentActionsButton()
        ' The method can be called repeatedly. A live button is reused, and the handler is
        ' attached only when a new button is created, so clicks never fire twice.
        If btnSidebarStudentActions IsNot Nothing AndAlso Not btnSidebarStudentActions.IsDisposed Then Return

        btnSidebarStudentActions = New Button()
        btnSidebarStudentActions.Name = "btnSidebarStudentActions"
        btnSidebarStudentActions.Text = "إجراءات الطالب"
        AddHandler btnSidebarStudentActions.Click, AddressOf btnSidebarStudentActions_Click
    End Sub

    Private Sub btnSidebarStudentActions_Click(sender As Object, e As EventArgs)
        OpenStudentActionsInsideMain()
    End Sub

    Private Sub EnsureZenletra7TechnicalSupportButton()
        ' The button is rebuilt only when missing or disposed, but its text and handler are
        ' applied on every call.
        If btnSidebarTechnicalSupport Is Nothing OrElse btnSidebarTechnicalSupport.IsDisposed Then
            btnSidebarTechnicalSupport = New Button() With {
                    .Name = "btnSidebarTechnicalSupport"
                }
        End If

        btnSidebarTechnicalSupport.Text = "الدعم الفني"
        ' Removing before adding keeps exactly one subscription even when this runs many times on
        ' the same button. RemoveHandler does nothing if the handler is not attached.
        RemoveHandler btnSidebarTechnicalSupport.Click, AddressOf OpenZenletra7TechnicalSupport
        AddHandler btnSidebarTechnicalSupport.Click, AddressOf OpenZenletra7TechnicalSupport
    End Sub

    Private Sub OpenZenletra7TechnicalSupport(sender As Object, e As EventArgs)
        Try
            ' The address is parsed into a Uri first, so a malformed value throws here and is
            ' caught below.
            Dim url As New Uri("https://support.dravovo.example/")

            ' UseShellExecute must be true for a URL to open in the default browser on .NET Core
            ' and later; on .NET Framework it is already the default.
            Process.Start(New ProcessStartInfo(url.AbsoluteUri) With {.UseShellExecute = True})
        Catch ex As Exception
            ' Any failure, such as having no browser associated with the scheme, produces the same
            ' fixed warning, and the exception message is not shown.
            AppMsg.Warning("تعذر فتح مركز الدعم الفني في المتصفح." & vbCrLf &
                                       "تحقق من اتصال الإنترنت ثم أعد المحاولة.")
        End Try
    End Sub
End Class
