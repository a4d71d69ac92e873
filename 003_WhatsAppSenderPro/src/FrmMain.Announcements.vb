' Publishes school announcements into dbo.SchoolAnnouncements and drives the announcement dialog's
' inputs, date pickers and live preview. The handlers get the controls and delegates they act on
' as parameters rather than reading form fields, so the caller decides which controls and
' callbacks each one uses. There are two publish paths: BtnPublishAnnouncementToApp_Click uploads
' the image and calls the injected remote-create callback before its local INSERT, while
' BtnPublishAnnouncement_Click only inserts and then closes the dialog.
' AnnouncementEditorClosure.PublishAnnouncement forwards to the second path. Times come from a
' 15-minute slot index in a combo, and every preview handler funnels into one updatePreview
' delegate.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Net

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Validates the inputs, resolves the school, works out the target, uploads the image, calls
    ''' createInAzure and then inserts the local row, in that order. The remote call runs before the
    ''' INSERT, so an INSERT failure leaves the remote announcement in place and reports an error.
    ''' annImagePath is ByRef so that clearing it after success reaches the caller's variable.
    ''' </summary>
    Private Sub BtnPublishAnnouncementToApp_Click(cmbAnnClass As ComboBox, cmbAnnGrade As ComboBox, txtAnnTitle As TextBox, txtAnnMessage As TextBox, dtAnnTime As DateTimePicker, cmbAnnPublishTime As ComboBox, ByRef annImagePath As String, picAnnImage As PictureBox, picAnnMessagePreview As PictureBox, cmbAnnTarget As ComboBox, dtAnnNoExpiry As DateTimePicker, chkAnnNoExpiry As CheckBox, cmbAnnExpiryTime As ComboBox, refreshPreview As Action, btnPublishAnnouncement As Button, uploadImage As Func(Of String, String), createInAzure As Func(Of String, String, String, String, String, String, String, String, DateTime, DateTime?, Boolean), sender As Object, e As EventArgs)
        If txtAnnTitle.Text.Trim() = "" Then
            AppMsg.Warning("اكتب عنوان الخبر.") : txtAnnTitle.Focus() : Return
        End If
        If txtAnnMessage.Text.Trim() = "" Then
            AppMsg.Warning("اكتب نص الخبر.") : txtAnnMessage.Focus() : Return
        End If

        If cmbAnnTarget.SelectedItem Is Nothing Then
            AppMsg.Warning("اختر المستهدفين.") : Return
        End If

        ' The target is decided by comparing the selected item's text with a literal. Any other
        ' text, including reworded combo items, falls through to the "All" target.
        Dim targetText As String = cmbAnnTarget.SelectedItem.ToString()

        If targetText = "صف محدد" AndAlso cmbAnnGrade.SelectedItem Is Nothing Then
            AppMsg.Warning("اختر الصف.") : Return
        End If

        ' Time of day comes from the slot index times 15 minutes, not from the item text: index 34
        ' gives 510 minutes, which is 08:30, and no selection (-1) gives midnight.
        Dim getTimeSpanFromCombo As Func(Of ComboBox, TimeSpan) =
            Function(cmb As ComboBox) If(cmb.SelectedIndex < 0, TimeSpan.Zero, TimeSpan.FromMinutes(cmb.SelectedIndex * 15))

        ' دمج التاريخ (من dtAnnTime) مع الوقت (من cmbAnnPublishTime)
        Dim publishAt As DateTime = dtAnnTime.Value.Date.Add(getTimeSpanFromCombo(cmbAnnPublishTime))
        Dim expiresAt As DateTime? = Nothing

        ' An expiry is built only while this checkbox is checked. Otherwise expiresAt stays
        ' Nothing and is later stored as NULL.
        If chkAnnNoExpiry.Checked Then
            expiresAt = dtAnnNoExpiry.Value.Date.Add(getTimeSpanFromCombo(cmbAnnExpiryTime))

            ' An expiry equal to the publish moment is rejected as well as an earlier one.
            If expiresAt.Value <= publishAt Then
                AppMsg.Warning("تاريخ ووقت الانتهاء يجب أن يكونا بعد تاريخ ووقت النشر.")
                Return
            End If
        End If

        Try
            ' The button is disabled inside the Try so that Finally re-enables it on every exit,
            ' including the early Return when the school lookup fails.
            btnPublishAnnouncement.Enabled = False
            btnPublishAnnouncement.Text = "جاري النشر..."

            ' ✅ تحديد المدرسة الحالية تلقائيًا
            Dim schoolId As Integer = 0
            Dim schoolCode As String = ""
            Dim schoolName As String = ""

            Using cn As New SqlConnection(ConnectionString)
                cn.Open()
                ' Takes the row with the lowest SchoolID. ISNULL turns missing code or name into
                ' an empty string, so the reads below never meet DBNull for those columns.
                Using cmd As New SqlCommand("SELECT TOP 1 SchoolID, ISNULL(SchoolCode,N'') AS SchoolCode, ISNULL(SchoolName,N'') AS SchoolName FROM dbo.SchoolInfo ORDER BY SchoolID", cn)
                    Using dr = cmd.ExecuteReader()
                        If dr.Read Then
                            schoolId = Convert.ToInt32(dr("SchoolID"))
                            schoolCode = dr("SchoolCode").ToString().Trim()
                            schoolName = dr("SchoolName").ToString().Trim()
                        End If
                    End Using
                End Using
            End Using

            ' All three values are required because the remote call needs the school code and
            ' name, and the INSERT needs the id.
            If schoolId <= 0 OrElse String.IsNullOrWhiteSpace(schoolCode) OrElse String.IsNullOrWhiteSpace(schoolName) Then
                AppMsg.Error("تعذر تحديد بيانات المدرسة الحالية.")
                Return
            End If

            Dim targetType As String = "All"
            Dim gradeForApi As String = ""
            Dim classForApi As String = ""

            ' For a specific grade, choosing the "all classes" entry (which UpdateAnnClassCombo
            ' adds first), a blank entry or no class gives the Grade target with classForApi left
            ' empty. Any other class name gives the Class target.
            If targetText = "صف محدد" Then
                gradeForApi = cmbAnnGrade.SelectedItem.ToString().Trim()

                If cmbAnnClass.SelectedItem IsNot Nothing AndAlso
                   cmbAnnClass.SelectedItem.ToString().Trim() <> "" AndAlso
                   cmbAnnClass.SelectedItem.ToString().Trim() <> "كل فصول الصف" Then

                    targetType = "Class"
                    classForApi = cmbAnnClass.SelectedItem.ToString().Trim()
                Else
                    targetType = "Grade"
                End If
            End If

            ' With no image picked, imageUrl stays empty and is stored as NULL. Otherwise the
            ' upload callback's returned string is both sent remotely and saved.
            Dim imageUrl As String = ""
            If Not String.IsNullOrWhiteSpace(annImagePath) Then
                imageUrl = uploadImage(annImagePath)
            End If

            ' The Boolean result is ignored, so a failure only stops the flow if the callback
            ' throws. A WebException goes to the dedicated handler below.
            createInAzure(
                schoolCode,
                schoolName,
                txtAnnTitle.Text.Trim(),
                txtAnnMessage.Text.Trim(),
                imageUrl,
                targetType,
                gradeForApi,
                classForApi,
                publishAt,
                expiresAt
            )

            Using cn As New SqlConnection(ConnectionString)
                cn.Open()

                ' The fallback author is used when there is no current user. Any exception while
                ' reading the user is swallowed so that publishing still completes.
                Dim createdBy As String = "SchoolAdmin"
                Try
                    If SecurityManager.CurrentUser IsNot Nothing Then
                        createdBy = SecurityManager.CurrentUser.FullName
                    End If
                Catch
                End Try

                Using cmd As New SqlCommand("INSERT INTO dbo.SchoolAnnouncements (SchoolID,Title,Body,ImageUrl,TargetType,GradeName,ClassName,PublishedAt,ExpiresAt,IsActive,CreatedBy,CreatedAt) VALUES (@SchoolID,@Title,@Body,@ImageUrl,@TargetType,@GradeName,@ClassName,@PublishedAt,@ExpiresAt,1,@CreatedBy,SYSDATETIME())", cn)

                    cmd.Parameters.AddWithValue("@SchoolID", schoolId)
                    cmd.Parameters.AddWithValue("@Title", txtAnnTitle.Text.Trim())
                    cmd.Parameters.AddWithValue("@Body", txtAnnMessage.Text.Trim())

                    ' Empty strings become DBNull here and for grade and class, so an "All"
                    ' announcement stores NULL grade and class columns.
                    If String.IsNullOrWhiteSpace(imageUrl) Then
                        cmd.Parameters.AddWithValue("@ImageUrl", DBNull.Value)
                    Else
                        cmd.Parameters.AddWithValue("@ImageUrl", imageUrl)
                    End If

                    cmd.Parameters.AddWithValue("@TargetType", targetType)

                    If gradeForApi = "" Then
                        cmd.Parameters.AddWithValue("@GradeName", DBNull.Value)
                    Else
                        cmd.Parameters.AddWithValue("@GradeName", gradeForApi)
                    End If

                    If classForApi = "" Then
                        cmd.Parameters.AddWithValue("@ClassName", DBNull.Value)
                    Else
                        cmd.Parameters.AddWithValue("@ClassName", classForApi)
                    End If

                    cmd.Parameters.AddWithValue("@PublishedAt", publishAt)

                    If expiresAt.HasValue Then
                        cmd.Parameters.AddWithValue("@ExpiresAt", expiresAt.Value)
                    Else
                        cmd.Parameters.AddWithValue("@ExpiresAt", DBNull.Value)
                    End If

                    cmd.Parameters.AddWithValue("@CreatedBy", createdBy)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            AppMsg.Success("تم نشر الخبر ومزامنته مع تطبيق ولي الأمر بنجاح.")

            ' Resets the form only after both the remote call and the INSERT succeed. On failure
            ' the user's input stays for a retry.
            txtAnnTitle.Clear()
            txtAnnMessage.Clear()
            cmbAnnTarget.SelectedIndex = 0
            cmbAnnGrade.SelectedIndex = -1
            cmbAnnGrade.Enabled = False
            cmbAnnClass.Items.Clear()
            cmbAnnClass.Enabled = False

            dtAnnTime.Value = Date.Today
            ' The defaults after a reset are publishing today, expiry enabled, and expiry seven
            ' days ahead.
            dtAnnNoExpiry.Value = Date.Today.AddDays(7)
            chkAnnNoExpiry.Checked = True

            ' إعادة تعيين مسار الصورة وإزالة العرض
            annImagePath = ""
            ' Both preview images are disposed before being cleared so their bitmap resources are
            ' released immediately rather than left to finalization.
            If picAnnImage.Image IsNot Nothing Then
                picAnnImage.Image.Dispose()
                picAnnImage.Image = Nothing
            End If
            If picAnnMessagePreview.Image IsNot Nothing Then
                picAnnMessagePreview.Image.Dispose()
                picAnnMessagePreview.Image = Nothing
            End If

            ' Redraws the preview so it shows placeholders for the now-empty title and body.
            refreshPreview()

        Catch ex As WebException
            ' Prefers the HTTP response body, read as UTF-8, over the generic exception text when
            ' the server sent one. Any error while reading it is swallowed and the original
            ' message is kept.
            Dim msg As String = ex.Message
            Try
                If ex.Response IsNot Nothing Then
                    Using resp = ex.Response
                        Using reader As New StreamReader(resp.GetResponseStream(), System.Text.Encoding.UTF8)
                            Dim apiMessage = reader.ReadToEnd()
                            If Not String.IsNullOrWhiteSpace(apiMessage) Then
                                msg = apiMessage
                            End If
                        End Using
                    End Using
                End If
            Catch
            End Try

            AppMsg.Error("تعذر نشر الخبر إلى تطبيق ولي الأمر." & vbCrLf & msg)
        Catch ex As Exception
            AppMsg.Error("تعذر نشر الخبر." & vbCrLf & ex.Message)
        Finally
            btnPublishAnnouncement.Enabled = True
            btnPublishAnnouncement.Text = "نشر الإعلان"
        End Try
    End Sub

#Region "Helpers"
    ' ===== Announcement Dialog Helpers =====

    Private Function ConvertGregorianToUmAlQuraText(umAlQura As UmAlQuraCalendar, value As DateTime) As String
        ' Formats the date as day / month / year in the Um Al-Qura calendar, zero-padded, so day 5
        ' of month 9 shows as "05 / 09 / " followed by the four-digit year. The calendar throws
        ' for dates outside its supported range, and the catch then falls back to a Gregorian
        ' yyyy/MM/dd string.
        Try
            Dim y As Integer = umAlQura.GetYear(value)
            Dim m As Integer = umAlQura.GetMonth(value)
            Dim d As Integer = umAlQura.GetDayOfMonth(value)
            Return $"{d:00} / {m:00} / {y:0000} هـ"
        Catch
            Return value.ToString("yyyy/MM/dd")
        End Try
    End Function

    Private Sub UpdateAnnClassCombo(annClassCmb As ComboBox, annGradeCmb As ComboBox)
        ' Clearing first means classes from a previous grade never linger. With no grade selected,
        ' the combo is left empty.
        annClassCmb.Items.Clear()

        If annGradeCmb.SelectedItem Is Nothing Then
            Return
        End If

        ' The "all classes" entry is always index 0, so after loading it is the default selection,
        ' and the publish code reads it as the grade-wide target.
        annClassCmb.Items.Add("كل فصول الصف")

        Try
            Using cn As New SqlConnection(ConnectionString)
                cn.Open()

                ' DISTINCT removes duplicate class names across contacts, and the ISNULL filter
                ' drops NULL or empty class names.
                Using cmd As New SqlCommand("SELECT DISTINCT ClassName FROM dbo.Contacts WHERE GradeName=@GradeName AND ISNULL(ClassName,'') <> '' ORDER BY ClassName", cn)

                    cmd.Parameters.AddWithValue("@GradeName", annGradeCmb.SelectedItem.ToString())

                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            annClassCmb.Items.Add(dr("ClassName").ToString())
                        End While
                    End Using
                End Using
            End Using

            If annClassCmb.Items.Count > 0 Then
                annClassCmb.SelectedIndex = 0
            End If

        Catch ex As Exception
            ' If loading fails, the "all classes" entry is still present, so a grade-wide
            ' announcement can still be published.
            AppMsg.Warning("تعذر تحميل الفصول:" & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Sub AnnGradeCmb_SelectedIndexChanged(updateClassCombo As Action, sender As Object, e As EventArgs)
        updateClassCombo()
    End Sub

    Private Sub AnnTargetCmb_SelectedIndexChanged(cmbTarget As ComboBox, cmbGrade As ComboBox, classLblMain As Label, classLblSub As Label, cmbClass As ComboBox, sender As Object, e As EventArgs)
        ' Index 1 of the target combo is the grade-specific option. Both the grade and class
        ' controls are shown and enabled only while it is selected.
        Dim isGradeSelected = cmbTarget.SelectedIndex = 1
        classLblMain.Visible = isGradeSelected
        cmbGrade.Visible = isGradeSelected
        cmbGrade.Enabled = isGradeSelected
        cmbClass.Enabled = isGradeSelected
        classLblSub.Visible = isGradeSelected
        cmbClass.Visible = isGradeSelected
        ' When switching away, the grade selection is reset and the classes are cleared so that no
        ' hidden choice can be carried into a later publish.
        If Not isGradeSelected Then
            cmbGrade.SelectedIndex = -1
            cmbClass.Items.Clear()
        End If
    End Sub

    Private Sub AnnNoExpiryChk_Checked(expiryPanel As Panel, chkAnnNoExpiry As CheckBox, sender As Object, e As EventArgs)
        ' The expiry inputs are editable only while the checkbox is checked, which matches when
        ' the publish code reads an expiry.
        expiryPanel.Enabled = chkAnnNoExpiry.Checked
    End Sub

    ''' <summary>
    ''' Shows a modal calendar for either the publish date or the expiry date, chosen by isExpiry.
    ''' Both ByRef dates are copied into locals because VB lambdas cannot capture ByRef parameters.
    ''' Both are written back at the end, so the date that was not edited keeps its value, and
    ''' closing without pressing the button changes neither.
    ''' </summary>
    Private Sub ShowAnnDatePicker(isExpiry As Boolean, ByRef expiryDate As DateTime, ByRef publishDate As DateTime, formatDate As Func(Of DateTime, String), annDialogForm As Form, txtExpiryDate As TextBox, txtPublishDate As TextBox)
        Dim selectedExpiry As DateTime = expiryDate
        Dim selectedPublish As DateTime = publishDate
        Dim initialDate As DateTime = If(isExpiry, expiryDate, publishDate)

        Dim pickerForm As New Form()
        pickerForm.Text = "اختيار التاريخ"
        pickerForm.StartPosition = FormStartPosition.CenterParent
        pickerForm.Size = New Size(285, 270)
        pickerForm.FormBorderStyle = FormBorderStyle.FixedDialog
        pickerForm.MaximizeBox = False
        pickerForm.MinimizeBox = False
        pickerForm.ShowIcon = False
        pickerForm.RightToLeft = RightToLeft.Yes
        pickerForm.RightToLeftLayout = True
        pickerForm.BackColor = Color.White

        Dim calendar As New MonthCalendar()
        calendar.MaxSelectionCount = 1
        calendar.Location = New Point(20, 15)
        calendar.SetDate(initialDate)

        Dim lblSelectedDate As New Label()
        lblSelectedDate.SetBounds(20, 185, 235, 25)
        lblSelectedDate.Text = formatDate(initialDate)
        lblSelectedDate.Font = New Font("Cairo", 9.0F, FontStyle.Bold)
        lblSelectedDate.ForeColor = Color.FromArgb(8, 37, 88)
        lblSelectedDate.TextAlign = ContentAlignment.MiddleCenter

        ' The label follows the calendar live, but the caller's text boxes and dates change only
        ' when the choose button is pressed.
        AddHandler calendar.DateChanged,
            Sub()
                lblSelectedDate.Text = formatDate(calendar.SelectionStart)
            End Sub

        Dim btnChoose As New Button()
        btnChoose.Text = "اختيار"
        btnChoose.Size = New Size(90, 32)
        btnChoose.Location = New Point(165, 215)
        btnChoose.BackColor = Color.FromArgb(24, 119, 242)
        btnChoose.ForeColor = Color.White
        btnChoose.FlatStyle = FlatStyle.Flat
        btnChoose.FlatAppearance.BorderSize = 0
        btnChoose.Font = New Font("Cairo", 8.5F, FontStyle.Bold)

        AddHandler btnChoose.Click,
            Sub()
                If isExpiry Then
                    selectedExpiry = calendar.SelectionStart.Date
                    txtExpiryDate.Text = formatDate(selectedExpiry)
                Else
                    selectedPublish = calendar.SelectionStart.Date
                    txtPublishDate.Text = formatDate(selectedPublish)
                End If
                pickerForm.Close()
            End Sub

        pickerForm.Controls.Add(calendar)
        pickerForm.Controls.Add(lblSelectedDate)
        pickerForm.Controls.Add(btnChoose)
        pickerForm.ShowDialog(annDialogForm)
        ' The Font objects created above are kept in locals before the form is disposed so they
        ' can be disposed explicitly afterwards.
        Dim labelFont As Font = lblSelectedDate.Font
        Dim buttonFont As Font = btnChoose.Font
        pickerForm.Dispose()
        labelFont.Dispose()
        buttonFont.Dispose()

        ' Writes the locals back to the caller's ByRef variables. Because they were seeded from
        ' the inputs, a cancelled picker leaves the caller's dates as they were.
        expiryDate = selectedExpiry
        publishDate = selectedPublish
    End Sub

    Private Sub TxtAnnPublishDate_Click(showDatePicker As Action(Of Boolean), sender As Object, e As EventArgs)
        ' The publish-date text box and its button both open the picker in publish mode (False).
        showDatePicker(False)
    End Sub

    Private Sub BtnAnnPublishDate_Click(showDatePicker As Action(Of Boolean), sender As Object, e As EventArgs)
        showDatePicker(False)
    End Sub

    Private Sub TxtAnnExpiryDate_Click(showDatePicker As Action(Of Boolean), sender As Object, e As EventArgs)
        ' The expiry text box and its button both open the picker in expiry mode (True).
        showDatePicker(True)
    End Sub

    Private Sub BtnAnnExpiryDate_Click(showDatePicker As Action(Of Boolean), sender As Object, e As EventArgs)
        showDatePicker(True)
    End Sub

    Private Sub BtnAnnImage_Click(annDialogForm As Form, ByRef annImagePath As String, lblImageHint As Label, picAnnImage As PictureBox, picAnnMessagePreview As PictureBox, sender As Object, e As EventArgs)
        ' Only .jpg, .jpeg and .png files are offered. Cancelling returns before the path or the
        ' images are touched.
        Using ofd As New OpenFileDialog()
            ofd.Title = "اختيار صورة الخبر"
            ofd.Filter = "ملفات الصور|*.jpg;*.jpeg;*.png"

            If ofd.ShowDialog(annDialogForm) <> DialogResult.OK Then Return

            annImagePath = ofd.FileName
            lblImageHint.Text = Path.GetFileName(annImagePath)

            Try
                ' The old preview images are disposed before the new file is loaded, so a load
                ' failure leaves both picture boxes empty.
                If picAnnImage.Image IsNot Nothing Then picAnnImage.Image.Dispose() : picAnnImage.Image = Nothing
                If picAnnMessagePreview.Image IsNot Nothing Then picAnnMessagePreview.Image.Dispose() : picAnnMessagePreview.Image = Nothing

                ' Image.FromFile keeps the file locked while the image is alive, so each picture
                ' box gets its own Bitmap copy and the source image is disposed at the end of the
                ' Using.
                Using srcImg = Image.FromFile(annImagePath)
                    picAnnImage.Image = New Bitmap(srcImg)
                    picAnnMessagePreview.Image = New Bitmap(srcImg)
                End Using
            Catch
                ' On a failed load the path is cleared, so publishing sends no image even though a
                ' file was chosen.
                annImagePath = ""
                lblImageHint.Text = "تعذر تحميل الصورة"
            End Try
        End Using
    End Sub

    Private Function GetFinalPublishDate(publishDate As DateTime, cmbAnnPublishTime As ComboBox, getTimeSpanFromCombo As Func(Of ComboBox, TimeSpan)) As DateTime
        ' Uses the same date plus slot-offset rule as the inline publish code: the date's time
        ' part is dropped and the slot's TimeSpan is added.
        Return publishDate.Date.Add(getTimeSpanFromCombo(cmbAnnPublishTime))
    End Function

    Private Function GetFinalExpiryDate(expiryDate As DateTime, cmbAnnExpiryTime As ComboBox, getTimeSpanFromCombo As Func(Of ComboBox, TimeSpan)) As DateTime
        Return expiryDate.Date.Add(getTimeSpanFromCombo(cmbAnnExpiryTime))
    End Function

    Private Sub UpdateAnnouncementPreview(lblMsgPreviewTitle As Label, annTitle As TextBox, lblMsgPreviewBody As Label, annMessage As TextBox, cmbAnnPublishTime As ComboBox, lblMsgPreviewMeta As Label, formatDate As Func(Of DateTime, String), publishDate As DateTime)
        ' Empty title or body fields show placeholder text so the preview never collapses to blank
        ' labels.
        lblMsgPreviewTitle.Text = If(annTitle.Text.Trim() = "", "عنوان الخبر", annTitle.Text.Trim())
        lblMsgPreviewBody.Text = If(annMessage.Text.Trim() = "", "سيظهر نص الخبر هنا...", annMessage.Text.Trim())

        Dim timeText As String = ""
        If cmbAnnPublishTime.SelectedItem IsNot Nothing Then
            timeText = cmbAnnPublishTime.SelectedItem.ToString()
        End If

        ' The meta line shows the time combo's item text as-is, not the slot-derived TimeSpan that
        ' is used for publishing.
        lblMsgPreviewMeta.Text = formatDate(publishDate) & "   •   " & timeText
    End Sub

    Private Sub AnnMessage_TextChanged(updatePreview As Action, sender As Object, e As EventArgs)
        updatePreview()
    End Sub

    Private Sub AnnTargetCmb_SelectedIndexChanged_Preview(updatePreview As Action, sender As Object, e As EventArgs)
        updatePreview()
    End Sub

    Private Sub DateOrTimeCmb_Changed_Preview(updatePreview As Action, sender As Object, e As EventArgs)
        updatePreview()
    End Sub

    Private Sub AnnPreview_UpdateLater(annDialogForm As Form, updatePreview As Action, sender As Object, e As EventArgs)
        ' BeginInvoke queues the refresh to run after the current event handler returns, instead
        ' of updating in the middle of the event.
        annDialogForm.BeginInvoke(New MethodInvoker(Sub() updatePreview()))
    End Sub

    ''' <summary>
    ''' A lighter publish path that does no upload and no remote call. It inserts only, then closes
    ''' the dialog with an OK result. The grade branch is chosen by SelectedIndex = 1 rather than by
    ''' comparing item text, and annImagePath goes into ImageUrl exactly as given.
    ''' </summary>
    Private Sub BtnPublishAnnouncement_Click(txtAnnTitle As TextBox, txtAnnMessage As TextBox, cmbAnnTarget As ComboBox, cmbAnnGrade As ComboBox, cmbAnnClass As ComboBox, getPublishDate As Func(Of DateTime), getExpiryDate As Func(Of DateTime), chkAnnNoExpiry As CheckBox, annImagePath As String, annDialogForm As Form, sender As Object, e As EventArgs)
        If txtAnnTitle.Text.Trim() = "" Then
            AppMsg.Warning("أدخل عنوان الخبر.") : txtAnnTitle.Focus() : Return
        End If
        If txtAnnMessage.Text.Trim() = "" Then
            AppMsg.Warning("أدخل نص الخبر.") : txtAnnMessage.Focus() : Return
        End If
        If cmbAnnTarget.SelectedIndex = 1 AndAlso cmbAnnGrade.SelectedItem Is Nothing Then
            AppMsg.Warning("اختر الصف المستهدف.") : Return
        End If

        ' The dates come from the caller's delegates at the moment of the click, so the latest
        ' picker values are used.
        Dim publishAt As DateTime = getPublishDate()
        Dim expiresAt As DateTime? = Nothing
        If chkAnnNoExpiry.Checked Then
            expiresAt = getExpiryDate()

            If expiresAt.Value <= publishAt Then
                AppMsg.Warning("تاريخ ووقت الانتهاء يجب أن يكونا بعد تاريخ ووقت النشر.")
                Return
            End If
        End If

        Try
            Dim schoolId As Integer = 0

            Using cn As New SqlConnection(ConnectionString)
                cn.Open()

                Using cmd As New SqlCommand("SELECT TOP 1 SchoolID FROM dbo.SchoolInfo ORDER BY SchoolID", cn)

                    ' ExecuteScalar returns Nothing when there are no rows and DBNull when
                    ' SchoolID is NULL. Both leave schoolId at 0.
                    Dim result = cmd.ExecuteScalar()

                    If result IsNot Nothing AndAlso result IsNot DBNull.Value Then
                        schoolId = Convert.ToInt32(result)
                    End If
                End Using

                ' Returning inside the Using still closes the connection.
                If schoolId <= 0 Then
                    AppMsg.Error("تعذر تحديد المدرسة الحالية.")
                    Return
                End If

                Dim targetType As String = "All"
                Dim gradeName As Object = DBNull.Value
                Dim className As Object = DBNull.Value

                If cmbAnnTarget.SelectedIndex = 1 Then
                    gradeName = cmbAnnGrade.SelectedItem.ToString()

                    ' Grade and class names are not trimmed here. Any selected item other than the
                    ' "all classes" entry, including an empty one, gives the Class target.
                    If cmbAnnClass.SelectedItem IsNot Nothing AndAlso cmbAnnClass.SelectedItem.ToString() <> "كل فصول الصف" Then
                        targetType = "Class"
                        className = cmbAnnClass.SelectedItem.ToString()
                    Else
                        targetType = "Grade"
                    End If
                End If

                Dim createdBy = "SchoolAdmin"

                Try
                    If SecurityManager.CurrentUser IsNot Nothing Then
                        createdBy = SecurityManager.CurrentUser.FullName
                    End If
                Catch
                End Try

                Using cmd As New SqlCommand("INSERT INTO dbo.SchoolAnnouncements (SchoolID, Title, Body, ImageUrl, TargetType, GradeName, ClassName, PublishedAt, ExpiresAt, IsActive, CreatedBy, CreatedAt) VALUES (@SchoolID, @Title, @Body, @ImageUrl, @TargetType, @GradeName, @ClassName, @PublishedAt, @ExpiresAt, 1, @CreatedBy, SYSDATETIME())", cn)

                    cmd.Parameters.AddWithValue("@SchoolID", schoolId)
                    cmd.Parameters.AddWithValue("@Title", txtAnnTitle.Text.Trim())
                    cmd.Parameters.AddWithValue("@Body", txtAnnMessage.Text.Trim())

                    ' Expects a non-Nothing string; the editor closure guarantees this by passing
                    ' If(imagePath, "").
                    If annImagePath.Trim() = "" Then
                        cmd.Parameters.AddWithValue("@ImageUrl", DBNull.Value)
                    Else
                        cmd.Parameters.AddWithValue("@ImageUrl", annImagePath)
                    End If

                    cmd.Parameters.AddWithValue("@TargetType", targetType)
                    cmd.Parameters.AddWithValue("@GradeName", gradeName)
                    cmd.Parameters.AddWithValue("@ClassName", className)
                    cmd.Parameters.AddWithValue("@PublishedAt", publishAt)

                    If expiresAt.HasValue Then
                        cmd.Parameters.AddWithValue("@ExpiresAt", expiresAt.Value)
                    Else
                        cmd.Parameters.AddWithValue("@ExpiresAt", DBNull.Value)
                    End If

                    cmd.Parameters.AddWithValue("@CreatedBy", createdBy)

                    cmd.ExecuteNonQuery()
                End Using
            End Using

            AppMsg.Success("تم نشر الخبر بنجاح.")

            ' Setting DialogResult to OK lets whoever opened the dialog with ShowDialog tell a
            ' successful publish apart from a plain close.
            annDialogForm.DialogResult = System.Windows.Forms.DialogResult.OK
            annDialogForm.Close()
        Catch ex As Exception
            ' Errors keep the dialog open with its inputs intact so the user can correct them and
            ' retry.
            AppMsg.Error("تعذر حفظ الإعلان:" & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Sub BtnClosePublishAnnouncement_Click(annDialogForm As Form, sender As Object, e As EventArgs)
        annDialogForm.Close()
    End Sub

    Private Sub AnnInputTxt_GotFocus(inputCard As RoundedPanel, inputTxt As TextBox, focusBorderColor As Color, sender As Object, e As EventArgs)
        ' Highlights the card around the focused text box. Invalidate forces a repaint so the new
        ' border color shows immediately, and SelectAll makes typing replace the existing text.
        inputCard.BorderColor = focusBorderColor
        inputCard.Invalidate()
        inputTxt.SelectAll()
    End Sub

    Private Sub AnnInputTxt_LostFocus(inputCard As RoundedPanel, normalBorderColor As Color, sender As Object, e As EventArgs)
        ' Restores the normal border color when focus leaves, again repainting at once.
        inputCard.BorderColor = normalBorderColor
        inputCard.Invalidate()
    End Sub

    Partial Friend NotInheritable Class AnnouncementEditorClosure
        ''' <summary>
        ''' Publish button of this editor: the same checks and INSERT as the announcements dialog.
        ''' </summary>
        Friend Sub PublishAnnouncement()
            ' The date lambdas read the pickers' Value only when the publish handler calls them.
            ' publishButton.FindForm() supplies the hosting form that the handler closes on
            ' success, and publishButton stands in as the event sender.
            Me.mainForm.BtnPublishAnnouncement_Click(Me.titleTextBox, Me.bodyTextBox, Me.targetCombo, Me.gradeCombo, Me.classCombo, Function() Me.publishDatePicker.Value, Function() Me.expiryDatePicker.Value, Me.hasExpiryCheckBox, If(Me.imagePath, ""), Me.publishButton.FindForm(), Me.publishButton, EventArgs.Empty)
        End Sub
    End Class

#End Region

End Class
