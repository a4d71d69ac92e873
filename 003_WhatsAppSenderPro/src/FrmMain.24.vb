' Builds the parent-announcements screen inside the main form: an editor for the title, body,
' audience, image and publish/expiry schedule, a live preview card, and Publish, Cancel and Back
' buttons. All controls, helpers and handlers are locals and lambdas inside ShowAnnouncementsPage,
' and they share state only through captured variables such as the chosen image path. Publishing
' validates the input, then uploads the image as a multipart HTTP POST to get a URL, then inserts
' one row into a SQL Server table that the same batch creates if it is missing. Handlers are
' attached before the initial selection and preview run, so those first calls set up the starting
' state.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel
Imports System.IO
Imports System.Text

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Rebuilds the whole page each time it is called. A successful publish calls it again, which
    ''' leaves a fresh, empty editor.
    ''' </summary>
    Private Sub ShowAnnouncementsPage()
        ' CreatePageContainer gets a title and subtitle. Scrolling is then turned off on both the
        ' page and pnlMainContent, so the absolute coordinates used below are not shifted by
        ' scrollbars.
        Dim page = CreatePageContainer("الأخبار والإعلانات", "إنشاء ونشر الأخبار والإعلانات لأولياء الأمور")
        page.SuspendLayout()
        page.AutoScroll = False
        pnlMainContent.AutoScroll = False

        ' Shared palette. Each control below takes its heading, accent, muted, border or soft
        ' background colour from these five values.
        Dim headingColor = Color.FromArgb(35, 45, 65)
        Dim greenColor = Color.FromArgb(0, 150, 90)
        Dim mutedColor = Color.FromArgb(120, 130, 145)
        Dim borderColor = Color.FromArgb(218, 223, 230)
        Dim softColor = Color.FromArgb(247, 249, 252)

        ' One Um Al-Qura calendar instance is reused by the preview to turn both Gregorian dates
        ' into Hijri day and year numbers.
        Dim umAlQuraCalendar As New Globalization.UmAlQuraCalendar
        ' Formats a time as hh:mm in 12-hour form plus an Arabic morning or evening marker. For
        ' example, 00:00 gives hour12 0, which becomes 12, so the result is "12:00 ص". 13:15 gives
        ' "01:15 م".
        Dim formatTicksTo12Hour As Func(Of Date, String) =
            Function(value)
                Dim hour12 = value.Hour Mod 12
                If hour12 = 0 Then hour12 = 12
                Return hour12.ToString("00") & ":" & value.Minute.ToString("00") & " " & If(value.Hour < 12, "ص", "م")
            End Function

        Dim pnlAnnouncementsEditor As New Panel With {
            .Name = "pnlAnnouncementsEditor",
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .Left = 35,
            .Top = 100
        }
        ' The editor spans the page minus a 35-pixel margin on each side and stretches with it.
        ' The child controls are not anchored, so they keep the positions computed from this first
        ' width.
        pnlAnnouncementsEditor.Width = page.ClientSize.Width - 70
        pnlAnnouncementsEditor.Height = 255
        pnlAnnouncementsEditor.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' Left-to-right is forced on the panel so that every SetBounds X below is measured from
        ' the left edge. Arabic alignment is set on each child control instead.
        pnlAnnouncementsEditor.RightToLeft = RightToLeft.No

        ' Splits the editor into a right text column and a left image/schedule column. The "image"
        ' width is really the width of the text column. With a width of 930: text width =
        ' CInt(520.8) = 521, image column width = 930 - 521 - 75 = 334, and text X = 930 - 521 -
        ' 30 = 379.
        Dim announcementImageW = CInt(pnlAnnouncementsEditor.Width * 0.56)
        Dim announcementImageX = pnlAnnouncementsEditor.Width - announcementImageW - 75
        Dim announcementContentX = pnlAnnouncementsEditor.Width - announcementImageW - 30
        Dim announcementImageContentGap = 30
        Dim announcementVerticalDivider As New Panel With {.Width = 1, .Height = 220, .Top = 18, .Left = announcementContentX - 30, .BackColor = Color.FromArgb(235, 238, 243)}
        pnlAnnouncementsEditor.Controls.Add(announcementVerticalDivider)
        Dim lblAnnouncementTitleHeading As New Label With {.AutoSize = False, .Text = "عنوان الخبر", .Font = New Font("Cairo", 8.5!, FontStyle.Bold), .ForeColor = headingColor, .TextAlign = ContentAlignment.MiddleRight}
        lblAnnouncementTitleHeading.SetBounds(announcementContentX, 10, announcementImageW, 22)
        Dim txtAnnouncementTitle As New TextBox With {.Name = "txtAnnouncementTitle", .Font = New Font("Cairo", 8.5!), .RightToLeft = RightToLeft.Yes, .TextAlign = HorizontalAlignment.Right, .BorderStyle = BorderStyle.FixedSingle}
        txtAnnouncementTitle.SetBounds(announcementContentX, 34, announcementImageW, 29)
        Dim lblAnnouncementBodyHeading As New Label With {.AutoSize = False, .Text = "نص الخبر", .Font = New Font("Cairo", 8.5!, FontStyle.Bold), .ForeColor = headingColor, .TextAlign = ContentAlignment.MiddleRight}
        lblAnnouncementBodyHeading.SetBounds(announcementContentX, 70, announcementImageW, 22)
        Dim txtAnnouncementBody As New TextBox With {.Name = "txtAnnouncementBody", .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Font = New Font("Cairo", 8.5!), .RightToLeft = RightToLeft.Yes, .TextAlign = HorizontalAlignment.Right, .BorderStyle = BorderStyle.FixedSingle}
        txtAnnouncementBody.SetBounds(announcementContentX, 94, announcementImageW, 70)
        Dim targetGap = 6
        ' Splits the text column into three dropdown columns with two 6-pixel gaps. With 521 the
        ' width is CInt(509 / 3) = 170, giving X values of 379, 555 and 731.
        Dim targetColumnWidth = CInt((announcementImageW - targetGap * 2) / 3.0)
        Dim audienceX = announcementContentX
        Dim gradeX = audienceX + targetColumnWidth + targetGap
        Dim classX = gradeX + targetColumnWidth + targetGap
        Dim studentX = announcementContentX
        ' The target dropdown takes the rightmost column, grade the middle one and class the
        ' leftmost, so they read right to left. The hidden student heading and combo share the
        ' leftmost column.
        Dim lblAnnouncementAudienceHeading As New Label With {.AutoSize = False, .Text = "المستهدفون", .Font = New Font("Cairo", 7.7!, FontStyle.Bold), .ForeColor = headingColor, .TextAlign = ContentAlignment.MiddleRight}
        lblAnnouncementAudienceHeading.SetBounds(classX, 174, targetColumnWidth, 20)
        Dim cmbAnnouncementTarget As New ComboBox With {.Name = "cmbAnnouncementTarget", .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Cairo", 7.7!), .RightToLeft = RightToLeft.Yes}
        ' Index 0 means the whole school and index 1 means a specific class. The audience action
        ' and the publish handler test only SelectedIndex = 1, not the text.
        cmbAnnouncementTarget.Items.AddRange(New Object() {"كل المدرسة", "صف محدد"})
        cmbAnnouncementTarget.SetBounds(classX, 197, targetColumnWidth, 28)
        Dim lblAnnouncementGradeHeading As New Label With {.AutoSize = False, .Text = "الصف", .Font = New Font("Cairo", 7.7!, FontStyle.Bold), .ForeColor = headingColor, .TextAlign = ContentAlignment.MiddleRight}
        lblAnnouncementGradeHeading.SetBounds(gradeX, 174, targetColumnWidth, 20)
        lblAnnouncementGradeHeading.Visible = True
        Dim cmbAnnouncementGrade As New ComboBox With {.Name = "cmbAnnouncementGrade", .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Cairo", 7.7!), .RightToLeft = RightToLeft.Yes}
        cmbAnnouncementGrade.SetBounds(gradeX, 197, targetColumnWidth, 28)
        cmbAnnouncementGrade.Visible = True
        ' Grade and class start disabled. The audience action enables them only while the target
        ' is index 1.
        cmbAnnouncementGrade.Enabled = False
        Dim lblAnnouncementClassHeading As New Label With {.AutoSize = False, .Text = "الفصل", .Font = New Font("Cairo", 7.7!, FontStyle.Bold), .ForeColor = headingColor, .TextAlign = ContentAlignment.MiddleRight}
        lblAnnouncementClassHeading.SetBounds(audienceX, 174, targetColumnWidth, 20)
        lblAnnouncementClassHeading.Visible = True
        Dim cmbAnnouncementClass As New ComboBox With {.Name = "cmbAnnouncementClass", .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Cairo", 7.7!), .RightToLeft = RightToLeft.Yes}
        cmbAnnouncementClass.SetBounds(audienceX, 197, targetColumnWidth, 28)
        cmbAnnouncementClass.Visible = True
        cmbAnnouncementClass.Enabled = False
        Dim lblAnnouncementStudentHeading As New Label With {.AutoSize = False, .Text = "الطالب", .Font = New Font("Cairo", 7.7!, FontStyle.Bold), .ForeColor = headingColor, .TextAlign = ContentAlignment.MiddleRight}
        lblAnnouncementStudentHeading.SetBounds(studentX, 174, targetColumnWidth, 20)
        lblAnnouncementStudentHeading.Visible = False
        Dim cmbAnnouncementStudent As New ComboBox With {.Name = "cmbAnnouncementStudent", .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Cairo", 7.7!), .RightToLeft = RightToLeft.Yes}
        cmbAnnouncementStudent.SetBounds(studentX, 197, targetColumnWidth, 28)
        cmbAnnouncementStudent.Visible = False
        Dim lblAnnouncementImageHeading As New Label With {.AutoSize = False, .Text = "صورة الخبر", .Font = New Font("Cairo", 8.5!, FontStyle.Bold), .ForeColor = headingColor, .TextAlign = ContentAlignment.MiddleRight}
        ' The image column starts at X 30 (announcementImageContentGap) and is announcementImageX
        ' pixels wide. The picture box is pinned to its right edge: with 334, its X is 30 + 334 -
        ' 108 = 256.
        lblAnnouncementImageHeading.SetBounds(announcementImageContentGap, 10, announcementImageX, 22)
        Dim picAnnouncementImage As New PictureBox With {.Name = "picAnnouncementImage", .BackColor = softColor, .BorderStyle = BorderStyle.None, .SizeMode = PictureBoxSizeMode.Zoom}
        picAnnouncementImage.SetBounds(announcementImageContentGap + announcementImageX - 108, 34, 108, 78)
        Dim btnChooseAnnouncementImage As New Button With {.Name = "btnChooseAnnouncementImage", .Text = "اختيار صورة", .Font = New Font("Cairo", 7.8!, FontStyle.Bold)}
        btnChooseAnnouncementImage.SetBounds(announcementImageContentGap, 34, 115, 30)
        btnChooseAnnouncementImage.BackColor = Color.White
        btnChooseAnnouncementImage.ForeColor = headingColor
        btnChooseAnnouncementImage.FlatStyle = FlatStyle.Flat
        btnChooseAnnouncementImage.FlatAppearance.BorderColor = borderColor
        btnChooseAnnouncementImage.Cursor = Cursors.Hand
        Dim lblAnnouncementImageNote As New Label With {.AutoSize = False, .Text = "JPG أو PNG", .Font = New Font("Cairo", 6.8!), .ForeColor = mutedColor, .TextAlign = ContentAlignment.MiddleRight}
        lblAnnouncementImageNote.SetBounds(announcementImageContentGap, 67, 115, 18)
        Dim announcementDateTimeWidth = 155
        Dim announcementTimeWidth = 105
        ' The date column is right-aligned inside the image column (30 + 334 - 155 = 209 in the
        ' example). The time column sits at its left edge, X 30.
        Dim announcementDateColumnX = announcementImageContentGap + announcementImageX - announcementDateTimeWidth
        Dim announcementTimeColumnX = announcementImageContentGap
        Dim lblAnnouncementPublishDateHeading As New Label With {.AutoSize = False, .Text = "تاريخ النشر", .Font = New Font("Cairo", 7.8!, FontStyle.Bold), .ForeColor = headingColor, .TextAlign = ContentAlignment.MiddleRight}
        lblAnnouncementPublishDateHeading.SetBounds(announcementDateColumnX, 125, announcementDateTimeWidth, 20)
        ' Publishing defaults to today. The expiry checkbox starts checked, and the expiry date
        ' defaults to seven days ahead.
        Dim dtpAnnouncementPublishDate As New DateTimePicker With {.Name = "dtpAnnouncementPublishDate", .Font = New Font("Cairo", 7.8!), .RightToLeft = RightToLeft.Yes, .RightToLeftLayout = True, .Format = DateTimePickerFormat.Short, .Value = Date.Today}
        dtpAnnouncementPublishDate.SetBounds(announcementDateColumnX, 147, announcementDateTimeWidth, 27)
        Dim lblAnnouncementPublishTimeHeading As New Label With {.AutoSize = False, .Text = "وقت النشر", .Font = New Font("Cairo", 7.8!, FontStyle.Bold), .ForeColor = headingColor, .TextAlign = ContentAlignment.MiddleRight}
        lblAnnouncementPublishTimeHeading.SetBounds(announcementTimeColumnX, 125, announcementTimeWidth, 20)
        Dim cmbAnnouncementPublishTime As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Cairo", 7.8!), .RightToLeft = RightToLeft.Yes}
        cmbAnnouncementPublishTime.SetBounds(announcementTimeColumnX, 147, announcementTimeWidth, 27)
        Dim chkAnnouncementHasExpiry As New CheckBox With {.Text = "تحديد تاريخ انتهاء", .Checked = True, .Font = New Font("Cairo", 7.6!, FontStyle.Bold), .ForeColor = headingColor, .RightToLeft = RightToLeft.Yes}
        chkAnnouncementHasExpiry.SetBounds(announcementDateColumnX, 184, 155, 22)
        Dim dtpAnnouncementExpiryDate As New DateTimePicker With {.Font = New Font("Cairo", 7.8!), .RightToLeft = RightToLeft.Yes, .RightToLeftLayout = True, .Format = DateTimePickerFormat.Short, .Value = Date.Today.AddDays(7)}
        dtpAnnouncementExpiryDate.SetBounds(announcementDateColumnX, 208, announcementDateTimeWidth, 27)
        Dim lblAnnouncementExpiryTimeHeading As New Label With {.AutoSize = False, .Text = "وقت الانتهاء", .Font = New Font("Cairo", 7.6!, FontStyle.Bold), .ForeColor = headingColor, .TextAlign = ContentAlignment.MiddleRight}
        lblAnnouncementExpiryTimeHeading.SetBounds(announcementTimeColumnX, 184, announcementTimeWidth, 22)
        Dim cmbAnnouncementExpiryTime As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Cairo", 7.8!), .RightToLeft = RightToLeft.Yes}
        cmbAnnouncementExpiryTime.SetBounds(announcementTimeColumnX, 208, announcementTimeWidth, 27)
        ' Fills both time lists with the same 96 entries, four per hour at 0, 15, 30 and 45
        ' minutes. Index = hour * 4 + minute / 15, which the publish handler relies on when it
        ' turns an index back into index * 15 minutes.
        For h = 0 To 23
            For m = 0 To 45 Step 15
                Dim itemTime = New Date(2000, 1, 1, h, m, 0)
                Dim txt = formatTicksTo12Hour(itemTime)
                cmbAnnouncementPublishTime.Items.Add(txt)
                cmbAnnouncementExpiryTime.Items.Add(txt)
            Next
        Next
        ' Rounds the current time down to its quarter hour and selects that entry in both lists.
        ' At 14:37, TotalMinutes is 877, so nowSlot = floor(58.47) * 15 = 870 and nowIndex is 58,
        ' which is "02:30 م". A slot of 1440 or more wraps to midnight.
        Dim nowSlot As Integer = CInt(Math.Floor(Date.Now.TimeOfDay.TotalMinutes / 15) * 15)
        If nowSlot >= 1440 Then nowSlot = 0
        Dim nowIndex = nowSlot \ 15
        If nowIndex >= 0 AndAlso nowIndex < cmbAnnouncementPublishTime.Items.Count Then
            cmbAnnouncementPublishTime.SelectedIndex = nowIndex
            cmbAnnouncementExpiryTime.SelectedIndex = nowIndex
        End If
        ' Loads the distinct trimmed, non-blank grade names of active contacts in sorted order. A
        ' NULL IsActive counts as active. On failure an error is shown and the page still builds,
        ' with an empty grade list.
        Try
            Using cn As New SqlClient.SqlConnection(ModuleConnection.ConnectionString)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand("SELECT DISTINCT LTRIM(RTRIM(ISNULL(GradeName,N''))) AS GradeName FROM dbo.WhatsAppContacts WHERE ISNULL(IsActive,1)=1 AND LTRIM(RTRIM(ISNULL(GradeName,N'')))<>N'' ORDER BY GradeName", cn), rdr = cmd.ExecuteReader
                    While rdr.Read() : cmbAnnouncementGrade.Items.Add(rdr("GradeName").ToString()) : End While
                End Using
            End Using
        Catch ex As Exception
            AppMsg.Error("تعذر تحميل الصفوف." & vbCrLf & ex.Message)
        End Try
        ' Enables grade and class only for the specific-class target. On every call it also hides,
        ' disables and empties the student combo, so its text is blank after any target or grade
        ' change.
        Dim UpdateAnnouncementAudienceControls As Action = Sub()
                                                               If cmbAnnouncementTarget Is Nothing Then Return
                                                               If cmbAnnouncementTarget.SelectedIndex = 1 Then
                                                                   cmbAnnouncementGrade.Enabled = True
                                                                   cmbAnnouncementClass.Enabled = True
                                                               Else
                                                                   cmbAnnouncementGrade.Enabled = False
                                                                   cmbAnnouncementClass.Enabled = False
                                                               End If
                                                               cmbAnnouncementStudent.Visible = False
                                                               cmbAnnouncementStudent.Enabled = False
                                                               cmbAnnouncementStudent.Items.Clear()
                                                               cmbAnnouncementStudent.Text = ""
                                                           End Sub
        ' Adds every editor control in one call. The divider was added earlier, and all positions
        ' are already set.
        pnlAnnouncementsEditor.Controls.AddRange(New Control() {lblAnnouncementTitleHeading, txtAnnouncementTitle, lblAnnouncementBodyHeading, txtAnnouncementBody, lblAnnouncementAudienceHeading, cmbAnnouncementTarget, lblAnnouncementGradeHeading, cmbAnnouncementGrade, lblAnnouncementClassHeading, cmbAnnouncementClass, lblAnnouncementStudentHeading, cmbAnnouncementStudent, lblAnnouncementImageHeading, picAnnouncementImage, btnChooseAnnouncementImage, lblAnnouncementImageNote, lblAnnouncementPublishDateHeading, dtpAnnouncementPublishDate, lblAnnouncementPublishTimeHeading, cmbAnnouncementPublishTime, chkAnnouncementHasExpiry, dtpAnnouncementExpiryDate, lblAnnouncementExpiryTimeHeading, cmbAnnouncementExpiryTime})

        Dim lblAnnouncementPreviewHeading As New Label With {.AutoSize = False, .Text = "معاينة الخبر في تطبيق ولي الأمر", .Font = New Font("Cairo", 9.3!, FontStyle.Bold), .ForeColor = headingColor, .TextAlign = ContentAlignment.MiddleRight}
        ' The preview heading and card sit below the editor, which ends at 100 + 255 = 355. They
        ' use the same 35-pixel margins and stretch to the right.
        lblAnnouncementPreviewHeading.SetBounds(35, 365, page.ClientSize.Width - 70, 26)
        lblAnnouncementPreviewHeading.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Dim pnlAnnouncementPreview As New Panel With {.BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle, .Left = 35, .Top = 394}
        pnlAnnouncementPreview.Width = page.ClientSize.Width - 70
        pnlAnnouncementPreview.Height = 86
        pnlAnnouncementPreview.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlAnnouncementPreview.RightToLeft = RightToLeft.No
        ' The green accent is docked to the card's right edge. Everything else on the card uses
        ' absolute positions.
        Dim pnlPreviewGreenBar As New Panel With {.Dock = DockStyle.Right, .Width = 4, .BackColor = greenColor}
        Dim picAnnouncementPreviewImage As New PictureBox With {.BackColor = softColor, .SizeMode = PictureBoxSizeMode.Zoom}
        picAnnouncementPreviewImage.SetBounds(14, 10, 64, 64)
        Dim previewTextX = 92
        ' The text column runs from X 92 to 26 pixels short of the right edge, clear of the accent
        ' bar. With a card width of 930 it is 930 - 92 - 26 = 812 wide.
        Dim previewTextW = pnlAnnouncementPreview.Width - previewTextX - 26
        Dim lblPreviewSchoolHeading As New Label With {.AutoSize = False, .Text = "إعلان المدرسة", .Font = New Font("Cairo", 6.8!, FontStyle.Bold), .ForeColor = greenColor, .TextAlign = ContentAlignment.MiddleRight}
        lblPreviewSchoolHeading.SetBounds(previewTextX, 4, previewTextW, 17)
        Dim lblAnnouncementPreviewTitle As New Label With {.AutoSize = False, .Text = "عنوان الخبر", .Font = New Font("Cairo", 9.5!, FontStyle.Bold), .ForeColor = headingColor, .TextAlign = ContentAlignment.MiddleRight}
        lblAnnouncementPreviewTitle.SetBounds(previewTextX, 21, previewTextW, 23)
        Dim lblAnnouncementPreviewBody As New Label With {.AutoSize = False, .Text = "سيظهر نص الخبر هنا...", .Font = New Font("Cairo", 7.5!), .ForeColor = mutedColor, .TextAlign = ContentAlignment.MiddleRight, .AutoEllipsis = True}
        lblAnnouncementPreviewBody.SetBounds(previewTextX, 44, previewTextW, 21)
        Dim lblAnnouncementPreviewDate As New Label With {.AutoSize = False, .Font = New Font("Cairo", 6.6!), .ForeColor = Color.FromArgb(145, 153, 165), .TextAlign = ContentAlignment.MiddleRight}
        lblAnnouncementPreviewDate.SetBounds(previewTextX, 65, previewTextW, 16)
        pnlAnnouncementPreview.Controls.AddRange(New Control() {pnlPreviewGreenBar, picAnnouncementPreviewImage, lblPreviewSchoolHeading, lblAnnouncementPreviewTitle, lblAnnouncementPreviewBody, lblAnnouncementPreviewDate})
        ' Refreshes the preview from the editor. A blank title or body falls back to placeholder
        ' text, and line breaks in the body become spaces so the single-line, ellipsised label
        ' shows it. If expiry is on and the publish date is after the expiry date, only the date
        ' line is blanked. The time lists trigger this action, but the text uses dates only.
        Dim UpdateAnnouncementPreview As Action = Sub()
                                                      lblAnnouncementPreviewTitle.Text = If(String.IsNullOrWhiteSpace(txtAnnouncementTitle.Text), "عنوان الخبر", txtAnnouncementTitle.Text.Trim())
                                                      lblAnnouncementPreviewBody.Text = If(String.IsNullOrWhiteSpace(txtAnnouncementBody.Text), "سيظهر نص الخبر هنا...", txtAnnouncementBody.Text.Replace(vbCrLf, " "))
                                                      If chkAnnouncementHasExpiry.Checked AndAlso dtpAnnouncementPublishDate.Value.Date > dtpAnnouncementExpiryDate.Value.Date Then
                                                          lblAnnouncementPreviewDate.Text = ""
                                                          Return
                                                      End If
                                                      Dim startText = dtpAnnouncementPublishDate.Value.ToString("dd/MM/yyyy")
                                                      Dim endText = dtpAnnouncementExpiryDate.Value.ToString("dd/MM/yyyy")
                                                      ' With expiry on, shows both Gregorian dates as
                                                      ' dd/MM/yyyy, then the Hijri day and year from the
                                                      ' Um Al-Qura calendar with month names formatted by
                                                      ' the ar-SA culture. Without expiry it shows only
                                                      ' the start date.
                                                      lblAnnouncementPreviewDate.Text = If(chkAnnouncementHasExpiry.Checked, "من " & startText & " إلى " & endText & ", وفق " & umAlQuraCalendar.GetDayOfMonth(dtpAnnouncementPublishDate.Value) & " " & dtpAnnouncementPublishDate.Value.ToString("MMMM", New Globalization.CultureInfo("ar-SA")) & " " & umAlQuraCalendar.GetYear(dtpAnnouncementPublishDate.Value) & " هـ إلى " & umAlQuraCalendar.GetDayOfMonth(dtpAnnouncementExpiryDate.Value) & " " & dtpAnnouncementExpiryDate.Value.ToString("MMMM", New Globalization.CultureInfo("ar-SA")) & " " & umAlQuraCalendar.GetYear(dtpAnnouncementExpiryDate.Value) & " هـ", "منذ " & startText)
                                                  End Sub
        ' Captured by the image handler, which writes it, and the publish handler, which reads it.
        ' An empty value means no image was chosen.
        Dim selectedAnnouncementImageLocalPath As String = ""
        ' Lets the user pick one JPG or PNG. The file is read once, and each picture box gets its
        ' own result from CreateImageFromBytes for the same bytes. Read or decode errors are shown
        ' as an error message.
        AddHandler btnChooseAnnouncementImage.Click, Sub()
                                                         Using dlg As New OpenFileDialog With {.Filter = "JPG/PNG|*.jpg;*.jpeg;*.png", .Multiselect = False}
                                                             If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                                                             Try
                                                                 selectedAnnouncementImageLocalPath = dlg.FileName
                                                                 Dim selectedAnnouncementImageBytes As Byte() = File.ReadAllBytes(selectedAnnouncementImageLocalPath)
                                                                 picAnnouncementImage.Image = CreateImageFromBytes(selectedAnnouncementImageBytes)
                                                                 picAnnouncementPreviewImage.Image = CreateImageFromBytes(selectedAnnouncementImageBytes)
                                                             Catch ex As Exception
                                                                 AppMsg.Error("تعذر تحميل صورة الإعلان." & vbCrLf & ex.Message)
                                                             End Try
                                                         End Using
                                                     End Sub
        ' Changing the target only updates which audience controls are enabled. It does not reload
        ' grades.
        AddHandler cmbAnnouncementTarget.SelectedIndexChanged, Sub() UpdateAnnouncementAudienceControls()
        ' A grade change first resets the student combo and clears the class list, then reloads
        ' the classes. With no selected grade it stops there.
        AddHandler cmbAnnouncementGrade.SelectedIndexChanged, Sub()
                                                                  UpdateAnnouncementAudienceControls()
                                                                  cmbAnnouncementClass.Items.Clear()
                                                                  If cmbAnnouncementGrade.SelectedItem Is Nothing Then Return
                                                                  Try
                                                                      Using cn As New SqlClient.SqlConnection(ModuleConnection.ConnectionString)
                                                                          cn.Open()
                                                                          ' The grade parameter is compared against the
                                                                          ' trimmed stored grade, the same form the grade list
                                                                          ' was filled with, so a selected grade matches its
                                                                          ' rows. Classes are distinct, trimmed, non-blank and
                                                                          ' sorted.
                                                                          Using cmd As New SqlClient.SqlCommand("SELECT DISTINCT LTRIM(RTRIM(ClassName)) AS ClassName FROM dbo.WhatsAppContacts WHERE ISNULL(IsActive,1)=1 AND LTRIM(RTRIM(ISNULL(GradeName,N'')))=@GradeName AND LTRIM(RTRIM(ISNULL(ClassName,N'')))<>N'' ORDER BY ClassName", cn)
                                                                              cmd.Parameters.AddWithValue("@GradeName", cmbAnnouncementGrade.SelectedItem.ToString())
                                                                              Using rdr = cmd.ExecuteReader
                                                                                  While rdr.Read() : cmbAnnouncementClass.Items.Add(rdr("ClassName").ToString()) : End While
                                                                              End Using
                                                                          End Using
                                                                      End Using
                                                                  Catch ex As Exception
                                                                      ' A failed class query shows only a warning. The
                                                                      ' class list stays empty, so a class-targeted
                                                                      ' publish will be stopped by validation.
                                                                      AppMsg.Warning("تعذر تحميل الفصول:" & vbCrLf & ex.Message)
                                                                  End Try
                                                              End Sub
        ' Every editor input that can change the preview re-runs it.
        AddHandler chkAnnouncementHasExpiry.CheckedChanged, Sub() UpdateAnnouncementPreview()
        AddHandler txtAnnouncementTitle.TextChanged, Sub() UpdateAnnouncementPreview()
        AddHandler txtAnnouncementBody.TextChanged, Sub() UpdateAnnouncementPreview()
        AddHandler dtpAnnouncementPublishDate.ValueChanged, Sub() UpdateAnnouncementPreview()
        AddHandler cmbAnnouncementPublishTime.SelectedIndexChanged, Sub() UpdateAnnouncementPreview()
        AddHandler dtpAnnouncementExpiryDate.ValueChanged, Sub() UpdateAnnouncementPreview()
        AddHandler cmbAnnouncementExpiryTime.SelectedIndexChanged, Sub() UpdateAnnouncementPreview()
        Dim JsonString As Func(Of String, String) = Function(value As String) If(value, "").Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t")

        ' Uploads the chosen image and returns its public URL, or "" when no path is set. A
        ' missing file or one over 3 * 1024 * 1024 = 3,145,728 bytes throws before any network
        ' call. The publish handler catches these exceptions.
        Dim UploadAnnouncementImageLocal As Func(Of String, String) =
                                       Function(localFilePath As String) As String
                                           If String.IsNullOrWhiteSpace(localFilePath) Then Return ""
                                           If Not File.Exists(localFilePath) Then Throw New Exception("ملف صورة الإعلان غير موجود.")
                                           Dim fi As New FileInfo(localFilePath)
                                           If fi.Length > 3 * 1024 * 1024 Then Throw New Exception("حجم صورة الإعلان أكبر من 3 MB.")
                                           ' Sets TLS 1.2 on ServicePointManager. This is a
                                           ' process-wide setting, so it also affects later HTTP
                                           ' requests from this application.
                                           Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                                           Dim uploadUrl As String = "https://api.dravovo.example/api/upload-attachment"
                                           ' A fresh random boundary makes it very unlikely to
                                           ' appear inside the image bytes. The same value must be
                                           ' used in the Content-Type header and in both
                                           ' delimiters.
                                           Dim boundary As String = "----ZENLETRA7Announcement" & Guid.NewGuid().ToString("N")
                                           Dim ext As String = Path.GetExtension(localFilePath).ToLowerInvariant()
                                           Dim contentType As String = "image/jpeg"
                                           ' The MIME type is PNG only for a .png extension. Every
                                           ' other extension, including .jpg and .jpeg, is sent as
                                           ' JPEG.
                                           If ext = ".png" Then contentType = "image/png"
                                           ' Double quotes are removed because the file name is
                                           ' written inside a quoted filename parameter.
                                           Dim fileName As String = Path.GetFileName(localFilePath).Replace(Chr(34), "")
                                           ' Builds the multipart body by hand: an opening
                                           ' delimiter and part headers, then the raw file bytes,
                                           ' then a closing delimiter ending in "--".
                                           Dim header As String = "--" & boundary & vbCrLf & "Content-Disposition: form-data; name=" & Chr(34) & "file" & Chr(34) & "; filename=" & Chr(34) & fileName & Chr(34) & vbCrLf & "Content-Type: " & contentType & vbCrLf & vbCrLf
                                           Dim footer As String = vbCrLf & "--" & boundary & "--" & vbCrLf
                                           Dim headerBytes As Byte() = Encoding.UTF8.GetBytes(header)
                                           Dim fileBytes As Byte() = File.ReadAllBytes(localFilePath)
                                           Dim footerBytes As Byte() = Encoding.UTF8.GetBytes(footer)
                                           Dim req As Net.HttpWebRequest = DirectCast(Net.WebRequest.Create(uploadUrl), Net.HttpWebRequest)
                                           req.Method = "POST"
                                           req.Accept = "application/json"
                                           req.UserAgent = "DRAVOVO-Desktop/1.0"
                                           req.ContentType = "multipart/form-data; boundary=" & boundary
                                           req.Timeout = 30000
                                           req.ReadWriteTimeout = 30000
                                           req.KeepAlive = False
                                           ' ContentLength must equal the exact total of the three
                                           ' byte arrays, because they are written in that order
                                           ' to the request stream below.
                                           req.ContentLength = headerBytes.Length + fileBytes.Length + footerBytes.Length
                                           Using stream As Stream = req.GetRequestStream()
                                               stream.Write(headerBytes, 0, headerBytes.Length)
                                               stream.Write(fileBytes, 0, fileBytes.Length)
                                               stream.Write(footerBytes, 0, footerBytes.Length)
                                           End Using
                                           Dim responseText As String = ""
                                           ' HttpWebRequest already throws a WebException for most
                                           ' error statuses. The explicit check also rejects any
                                           ' other non-2xx status that reaches this point.
                                           Using resp As Net.HttpWebResponse = DirectCast(req.GetResponse(), Net.HttpWebResponse)
                                               Using reader As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                                                   responseText = reader.ReadToEnd()
                                               End Using
                                               If CInt(resp.StatusCode) < 200 OrElse CInt(resp.StatusCode) >= 300 Then Throw New Exception("فشل رفع صورة الإعلان إلى السيرفر.")
                                           End Using
                                           ' Reads the URL with a regex instead of a JSON parser:
                                           ' the first "fileUrl" string value, matched
                                           ' case-insensitively. Escaped slashes are then undone,
                                           ' so "a\/b.png" becomes "a/b.png". A response without
                                           ' the field throws.
                                           Dim m = Regex.Match(responseText, """fileUrl""\s*:\s*""(?<url>[^""]+)""", RegexOptions.IgnoreCase)
                                           If Not m.Success Then Throw New Exception("تم رفع الصورة لكن السيرفر لم يُعد رابطها.")
                                           Return m.Groups("url").Value.Replace("\/", "/")
                                       End Function

        ' Saves one announcement. A single batch creates the table and its
        ' IsActive/ExpiryDate/PublishDate index if they are missing, then inserts the row.
        ' IsActive and CreatedAt take their column defaults, and database errors propagate to the
        ' caller.
        Dim InsertParentAnnouncement As Func(Of String, String, String, String, String, String, String, Date, Date?, Boolean) =
                                   Function(title As String, body As String, target As String, gradeName As String, className As String, studentId As String, imageUrl As String, publishDate As Date, expiryDate As Date?) As Boolean
                                       Using cn As New SqlClient.SqlConnection(ModuleConnection.ConnectionString)
                                           cn.Open()
                                           Using cmd As New SqlClient.SqlCommand("IF OBJECT_ID(N'dbo.DRAVOVO_ParentAnnouncements') IS NULL BEGIN CREATE TABLE dbo.DRAVOVO_ParentAnnouncements(Id INT IDENTITY(1,1) PRIMARY KEY, Title NVARCHAR(250) NOT NULL, Body NVARCHAR(MAX) NULL, TargetType NVARCHAR(50) NOT NULL, GradeName NVARCHAR(200) NULL, ClassName NVARCHAR(100) NULL, StudentId NVARCHAR(100) NULL, ImageUrl NVARCHAR(500) NULL, PublishDate DATETIME NOT NULL, ExpiryDate DATETIME NULL, IsActive BIT NOT NULL DEFAULT(1), CreatedAt DATETIME NOT NULL DEFAULT(GETDATE())); END IF NOT EXISTS(SELECT 1 FROM sys.indexes WHERE name=N'IX_DRAVOVO_ParentAnnouncements_Active' AND object_id=OBJECT_ID(N'dbo.DRAVOVO_ParentAnnouncements')) BEGIN CREATE INDEX IX_DRAVOVO_ParentAnnouncements_Active ON dbo.DRAVOVO_ParentAnnouncements(IsActive, ExpiryDate, PublishDate); END INSERT INTO dbo.DRAVOVO_ParentAnnouncements(Title, Body, TargetType, GradeName, ClassName, StudentId, ImageUrl, PublishDate, ExpiryDate) VALUES(@t,@body,@target,@grade,@class,@student,@img,@pub,@exp)", cn)
                                               cmd.Parameters.AddWithValue("@t", title)
                                               cmd.Parameters.AddWithValue("@body", body)
                                               cmd.Parameters.AddWithValue("@target", target)
                                               ' Blank grade, class, student or image values are
                                               ' stored as NULL rather than empty strings. A
                                               ' missing expiry date is also stored as NULL.
                                               cmd.Parameters.AddWithValue("@grade", If(String.IsNullOrWhiteSpace(gradeName), DBNull.Value, CObj(gradeName)))
                                               cmd.Parameters.AddWithValue("@class", If(String.IsNullOrWhiteSpace(className), DBNull.Value, CObj(className)))
                                               cmd.Parameters.AddWithValue("@student", If(String.IsNullOrWhiteSpace(studentId), DBNull.Value, CObj(studentId)))
                                               cmd.Parameters.AddWithValue("@img", If(String.IsNullOrWhiteSpace(imageUrl), DBNull.Value, CObj(imageUrl)))
                                               cmd.Parameters.AddWithValue("@pub", publishDate)
                                               cmd.Parameters.AddWithValue("@exp", If(expiryDate.HasValue, CObj(expiryDate.Value), DBNull.Value))
                                               ' True when the insert reports at least one affected
                                               ' row.
                                               Return cmd.ExecuteNonQuery() > 0
                                           End Using
                                       End Using
                                   End Function

        Dim btnPublishAnnouncement As New Button With {.Name = "btnPublishAnnouncement", .Text = "نشر الإعلان"}
        ' The publish button is pinned 35 pixels from the bottom-right corner. The cancel button
        ' is placed 105 pixels to its left.
        btnPublishAnnouncement.SetBounds(page.Width - 170, page.Height - 43, 135, 34)
        btnPublishAnnouncement.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnPublishAnnouncement.Font = New Font("Cairo", 8.5!, FontStyle.Bold)
        btnPublishAnnouncement.BackColor = greenColor
        btnPublishAnnouncement.ForeColor = Color.White
        btnPublishAnnouncement.FlatStyle = FlatStyle.Flat
        btnPublishAnnouncement.FlatAppearance.BorderSize = 0
        ' Validates the input in order: schedule, then class target, then title and body. Only
        ' then does it upload the image and insert the row, and a failure at any step re-enables
        ' the button and shows a message.
        AddHandler btnPublishAnnouncement.Click, Sub()
                                                     Dim selectedTarget = If(cmbAnnouncementTarget.SelectedIndex = 1, "class", "all")
                                                     Dim selectedGrade = If(cmbAnnouncementGrade IsNot Nothing, cmbAnnouncementGrade.Text.Trim(), "")
                                                     Dim selectedClass = If(cmbAnnouncementClass IsNot Nothing, cmbAnnouncementClass.Text.Trim(), "")
                                                     Dim selectedStudent = If(cmbAnnouncementStudent IsNot Nothing, cmbAnnouncementStudent.Text.Trim(), "")
                                                     Dim announcementImageUrl As String = ""
                                                     Dim publishDate = dtpAnnouncementPublishDate.Value.Date
                                                     Dim publishTime As TimeSpan = TimeSpan.Zero, expiryTime As TimeSpan = TimeSpan.Zero
                                                     ' Turns a time-list index back into a time of day.
                                                     ' Index 58 gives 870 minutes, which is 14:30. With
                                                     ' no selection the time stays at midnight.
                                                     If cmbAnnouncementPublishTime.SelectedIndex >= 0 Then publishTime = TimeSpan.FromMinutes(cmbAnnouncementPublishTime.SelectedIndex * 15)
                                                     If cmbAnnouncementExpiryTime.SelectedIndex >= 0 Then expiryTime = TimeSpan.FromMinutes(cmbAnnouncementExpiryTime.SelectedIndex * 15)
                                                     Dim publishDateTime = publishDate.Add(publishTime)
                                                     Dim expiryDateTime = dtpAnnouncementExpiryDate.Value.Date.Add(expiryTime)
                                                     ' Expiry must be strictly after publishing,
                                                     ' comparing full date and time. This check applies
                                                     ' only while the expiry checkbox is checked.
                                                     If chkAnnouncementHasExpiry.Checked AndAlso expiryDateTime <= publishDateTime Then
                                                         AppMsg.Warning("تاريخ ووقت الانتهاء يجب أن يكون بعد تاريخ ووقت النشر.")
                                                         Return
                                                     End If
                                                     If selectedTarget = "class" AndAlso (String.IsNullOrWhiteSpace(selectedGrade) OrElse String.IsNullOrWhiteSpace(selectedClass)) Then
                                                         AppMsg.Warning("اختر الصف والفصل.")
                                                     ElseIf String.IsNullOrWhiteSpace(txtAnnouncementTitle.Text) OrElse String.IsNullOrWhiteSpace(txtAnnouncementBody.Text) Then
                                                         AppMsg.Warning("أدخل عنوان الخبر ونصه.")
                                                     Else
                                                         Try
                                                             ' Disabling the button inside the handler ignores
                                                             ' repeated clicks while the upload and insert run.
                                                             If btnPublishAnnouncement IsNot Nothing AndAlso btnPublishAnnouncement.Enabled = False Then Return
                                                             If btnPublishAnnouncement IsNot Nothing Then
                                                                 btnPublishAnnouncement.Enabled = False
                                                             End If

                                                             ' The image is uploaded before the insert so that
                                                             ' its URL can be stored in the row.
                                                             announcementImageUrl = UploadAnnouncementImageLocal(selectedAnnouncementImageLocalPath)
                                                             ' The expiry is passed only when its checkbox is
                                                             ' checked. Otherwise Nothing becomes a NULL
                                                             ' ExpiryDate.
                                                             Dim ok As Boolean = InsertParentAnnouncement(txtAnnouncementTitle.Text.Trim(), txtAnnouncementBody.Text.Trim(), selectedTarget, selectedGrade, selectedClass, selectedStudent, announcementImageUrl, publishDateTime, If(chkAnnouncementHasExpiry.Checked, CType(expiryDateTime, Date?), Nothing))
                                                             If Not ok Then
                                                                 If btnPublishAnnouncement IsNot Nothing Then
                                                                     btnPublishAnnouncement.Enabled = True
                                                                 End If
                                                                 AppMsg.Warning("لم يتم حفظ الإعلان. يرجى المحاولة مرة أخرى.")
                                                                 Return
                                                             End If
                                                             AppMsg.Info("تم حفظ الإعلان في قاعدة البيانات بنجاح.")
                                                             ' After a successful save the page is rebuilt, which
                                                             ' clears the editor and the captured image path.
                                                             ShowAnnouncementsPage()
                                                         Catch ex As Exception
                                                             If btnPublishAnnouncement IsNot Nothing Then
                                                                 btnPublishAnnouncement.Enabled = True
                                                             End If
                                                             AppMsg.Error("تعذر حفظ الإعلان." & vbCrLf & ex.Message)
                                                         End Try
                                                     End If
                                                 End Sub
        Dim btnCancelAnnouncement As New Button With {.Text = "إلغاء"}
        btnCancelAnnouncement.SetBounds(btnPublishAnnouncement.Left - 105, page.Height - 43, 95, 34)
        btnCancelAnnouncement.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCancelAnnouncement.Font = New Font("Cairo", 8.3!, FontStyle.Bold)
        btnCancelAnnouncement.BackColor = Color.White
        btnCancelAnnouncement.ForeColor = headingColor
        btnCancelAnnouncement.FlatStyle = FlatStyle.Flat
        btnCancelAnnouncement.FlatAppearance.BorderColor = borderColor
        ' Cancel saves nothing and goes straight to the welcome screen.
        AddHandler btnCancelAnnouncement.Click, Sub() ShowWelcomeScreen()
        ' The standard back button is pinned bottom-left and goes to the dashboard.
        Dim btnBackAnnouncements As Button = CreateStandardScreenBackButton("btnBackAnnouncements")
        btnBackAnnouncements.Left = 35
        btnBackAnnouncements.Top = page.Height - 46
        btnBackAnnouncements.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnBackAnnouncements.Click, Sub() btnBackToDashboard_Click()

        page.Controls.AddRange(New Control() {pnlAnnouncementsEditor, lblAnnouncementPreviewHeading, pnlAnnouncementPreview, btnPublishAnnouncement, btnCancelAnnouncement, btnBackAnnouncements})
        ' Set after the handlers are attached, so SelectedIndexChanged runs the audience action
        ' and disables grade and class. The next line fills the preview for the first time.
        cmbAnnouncementTarget.SelectedIndex = 0
        UpdateAnnouncementPreview()
        ' Brings the new controls to the top of the z-order. Anything CreatePageContainer already
        ' placed on the page therefore cannot cover them.
        pnlAnnouncementsEditor.BringToFront()
        lblAnnouncementPreviewHeading.BringToFront()
        pnlAnnouncementPreview.BringToFront()
        btnPublishAnnouncement.BringToFront()
        btnCancelAnnouncement.BringToFront()
        btnBackAnnouncements.BringToFront()
        ' Ends the SuspendLayout started at the top of the method and performs one layout pass for
        ' all the controls that were added.
        page.ResumeLayout(True)
    End Sub

End Class
