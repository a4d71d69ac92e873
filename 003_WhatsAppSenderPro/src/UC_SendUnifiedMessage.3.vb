' Supports the message-sending control with template handling, construction of the summary card
' and footer, shared styling helpers and layout arithmetic. Templates are read from the
' WhatsAppTemplates table into cmbTemplate as TemplateComboItem objects behind a leading string
' placeholder, and the combo draws them itself so that approved non-local templates show in red.
' Saving a template inserts a row, reloads the combo and reselects the new row by its ID, and
' choosing a template copies its display name and body into txtTitle and txtBody. Layout code
' works on fixed pixel sizes and positions its children according to currentStep.
Imports ClosedXML.Excel
Imports System.Media
Imports WhatsAppSenderPro.ModuleConnection
Imports WhatsAppSenderPro.WhatsAppApiSender
Imports System.Data.SqlClient
Partial Public Class UC_SendUnifiedMessage
    Inherits UserControl




#Region "Theme"
#End Region

    ''' <summary>
    ''' Returns True only for an approved item with a non-blank name that lacks the TPL_ prefix.
    ''' btnSaveTemplate_Click gives that prefix to every template it creates, so locally saved
    ''' templates never count here, even once approved.
    ''' </summary>
    Private Function IsOfficialMetaTemplate(item As TemplateComboItem) As Boolean

        If item Is Nothing Then Return False
        If Not item.IsApproved Then Return False
        If String.IsNullOrWhiteSpace(item.TemplateName) Then Return False
        If item.TemplateName.StartsWith("TPL_", StringComparison.OrdinalIgnoreCase) Then Return False

        Return True

    End Function
    Private Sub cmbTemplate_DrawItem(sender As Object, e As DrawItemEventArgs)
        ' A negative index comes when there is no item to draw, for example while the list is
        ' empty.
        If e.Index < 0 OrElse cmbTemplate Is Nothing Then Return
        e.DrawBackground()
        Dim rawItem = cmbTemplate.Items(e.Index)
        Dim text As String = If(rawItem Is Nothing, "", rawItem.ToString())
        Dim textColor As Color = e.ForeColor
        Dim template As TemplateComboItem = TryCast(rawItem, TemplateComboItem)
        ' TryCast returns Nothing for the placeholder string, and IsOfficialMetaTemplate returns
        ' False for Nothing, so the placeholder keeps the default colour.
        If IsOfficialMetaTemplate(template) Then
            textColor = Color.FromArgb(198, 40, 40)
        End If
        Using brush As New SolidBrush(textColor)
            ' Text is inset 4 pixels on each side. Math.Max keeps the width from going below zero,
            ' so a 6-pixel-wide item gives 0 rather than -2.
            Dim bounds = New Rectangle(e.Bounds.Left + 4, e.Bounds.Top, Math.Max(0, e.Bounds.Width - 8), e.Bounds.Height)
            TextRenderer.DrawText(e.Graphics, text, e.Font, bounds, textColor, TextFormatFlags.Right Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        End Using
        e.DrawFocusRectangle()
    End Sub


    Private Sub LoadMessageTemplates()

        ' The placeholder is added before any database access, so on a query failure the combo
        ' still holds it and stays on index 0.
        If cmbTemplate Is Nothing Then Exit Sub

        Try
            cmbTemplate.Items.Clear()
            cmbTemplate.Items.Add("اختر قالب")
            ' The placeholder is a plain string, so cmbTemplate_SelectedIndexChanged treats it as
            ' "no template" and leaves the text boxes untouched.
            cmbTemplate.SelectedIndex = 0

            Using cn As SqlConnection = New SqlConnection(ModuleConnection.ConnectionString)
                cn.Open()

                ' Inactive rows and one fixed display name are excluded. NULLs are replaced with
                ' an empty name, the language 'ar' and not-approved, so the conversions below do
                ' not fail on those columns. Newest IDs come first.
                Dim sql As String =
        "SELECT TemplateID, ISNULL(TemplateName,N'') TemplateName, DisplayName, MessageBody, ISNULL(LanguageCode,N'ar') LanguageCode, ISNULL(IsApproved,0) IsApproved " &
        "FROM WhatsAppTemplates " &
        "WHERE ISNULL(IsActive, 1) = 1 " &
        "AND ISNULL(DisplayName,N'') <> N'اختبار واتساب الرسمي' " &
        "ORDER BY TemplateID DESC"

                Using cmd As SqlCommand = New SqlCommand(sql, cn)
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            ' The name and language are trimmed so the TPL_ prefix test and name
                            ' matching in SelectTemplateByName are not thrown off by stray spaces.
                            ' DisplayName and MessageBody are kept exactly as stored.
                            Dim item As New TemplateComboItem With {
                    .TemplateID = Convert.ToInt32(dr("TemplateID")),
                    .TemplateName = dr("TemplateName").ToString().Trim,
                    .DisplayName = dr("DisplayName").ToString(),
                    .MessageBody = dr("MessageBody").ToString(),
                    .LanguageCode = dr("LanguageCode").ToString().Trim,
                    .IsApproved = Convert.ToBoolean(dr("IsApproved"))
                }

                            cmbTemplate.Items.Add(item)
                        End While
                    End Using
                End Using

            End Using

        Catch ex As Exception
            AppMsg.Error("فشل تحميل القوالب:" & vbCrLf & ex.Message)
        End Try

    End Sub

    Private Sub btnSaveTemplate_Click(sender As Object, e As EventArgs)

        ' Either box may be absent, so each value defaults to empty and is caught by the checks
        ' that follow.
        Dim title As String = ""
        Dim body As String = ""

        If txtTitle IsNot Nothing Then title = txtTitle.Text.Trim()
        If txtBody IsNot Nothing Then body = txtBody.Text.Trim()

        If title = "" Then
            AppMsg.Warning("يرجى إدخال عنوان الرسالة قبل حفظ القالب.")
            txtTitle.Focus()
            Exit Sub
        End If

        If body = "" Then
            AppMsg.Warning("يرجى كتابة نص الرسالة قبل حفظ القالب.")
            txtBody.Focus()
            Exit Sub
        End If

        Try
            Dim newTemplateId As Integer = 0
            ' The generated name is "TPL_" plus the local time to the second, for example TPL_
            ' followed by 14 digits. The prefix is what IsOfficialMetaTemplate uses to exclude
            ' locally saved templates.
            Dim metaTemplateName As String = "TPL_" & DateTime.Now.ToString("yyyyMMddHHmmss")

            Using cn As SqlConnection = New SqlConnection(ModuleConnection.ConnectionString)
                cn.Open()

                ' The duplicate check compares the trimmed stored DisplayName with the
                ' already-trimmed title, so " Exam " and "Exam" collide. Only active rows count.
                ' Case sensitivity follows the column's SQL Server collation.
                Dim checkSql As String =
                "SELECT TOP 1 TemplateID " &
                "FROM WhatsAppTemplates " &
                "WHERE ISNULL(IsActive,1)=1 " &
                "AND LTRIM(RTRIM(ISNULL(DisplayName,N''))) = @DisplayName"

                Using checkCmd As New SqlCommand(checkSql, cn)
                    checkCmd.Parameters.AddWithValue("@DisplayName", title)

                    Dim existing = checkCmd.ExecuteScalar()

                    ' ExecuteScalar returns Nothing when no row matches. Leaving here inside the
                    ' Using blocks still closes the connection.
                    If existing IsNot Nothing AndAlso Not IsDBNull(existing) Then
                        AppMsg.Warning("يوجد قالب محفوظ مسبقًا بنفس الاسم." & vbCrLf & "اختر اسمًا مختلفًا للقالب.")
                        Exit Sub
                    End If
                End Using

                ' Both statements run in one batch, so SCOPE_IDENTITY returns the ID generated by
                ' this INSERT. Casting it to INT lets Convert.ToInt32 read the scalar directly.
                Dim sql As String =
                "INSERT INTO WhatsAppTemplates " &
                "(TemplateName, DisplayName, MessageBody, LanguageCode, IsApproved, IsActive) " &
                "VALUES (@TemplateName, @DisplayName, @MessageBody, @LanguageCode, @IsApproved, @IsActive); " &
                "SELECT CAST(SCOPE_IDENTITY() AS INT);"

                Using cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@TemplateName", metaTemplateName)
                    cmd.Parameters.AddWithValue("@DisplayName", title)
                    cmd.Parameters.AddWithValue("@MessageBody", body)
                    cmd.Parameters.AddWithValue("@LanguageCode", "ar")
                    ' New templates are stored as not approved and active, so they appear in the
                    ' reloaded list but are never drawn in the official colour.
                    cmd.Parameters.AddWithValue("@IsApproved", False)
                    cmd.Parameters.AddWithValue("@IsActive", True)

                    newTemplateId = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using

            ' Reloading rebuilds the item list from the database, so the new row becomes a
            ' TemplateComboItem that SelectTemplateById can find by the ID just returned.
            LoadMessageTemplates()
            SelectTemplateById(newTemplateId)

            AppMsg.Success("تم حفظ القالب بنجاح.")

        Catch ex As Exception
            AppMsg.Error("فشل حفظ القالب:" & vbCrLf & ex.Message)
        End Try

    End Sub

    Private Sub SelectTemplateById(templateId As Integer)

        If cmbTemplate Is Nothing Then Exit Sub

        ' Non-template entries such as the placeholder fail TryCast and are skipped. If no ID
        ' matches, the current selection stays as it is.
        For i As Integer = 0 To cmbTemplate.Items.Count - 1
            Dim item As TemplateComboItem = TryCast(cmbTemplate.Items(i), TemplateComboItem)

            If item IsNot Nothing AndAlso item.TemplateID = templateId Then
                cmbTemplate.SelectedIndex = i
                Exit Sub
            End If
        Next

    End Sub

    ''' <summary>
    ''' Matches TemplateName case-insensitively and selects the first hit. It returns False without
    ''' touching the selection when nothing matches, so callers can tell the two cases apart.
    ''' </summary>
    Private Function SelectTemplateByName(templateName As String) As Boolean

        If cmbTemplate Is Nothing Then Return False

        For i As Integer = 0 To cmbTemplate.Items.Count - 1
            Dim item As TemplateComboItem = TryCast(cmbTemplate.Items(i), TemplateComboItem)
            If item IsNot Nothing AndAlso String.Equals(item.TemplateName, templateName, StringComparison.OrdinalIgnoreCase) Then
                cmbTemplate.SelectedIndex = i
                Return True
            End If
        Next

        Return False

    End Function

    Private Sub cmbTemplate_SelectedIndexChanged(sender As Object, e As EventArgs)

        If cmbTemplate Is Nothing Then Exit Sub

        Dim item As TemplateComboItem = TryCast(cmbTemplate.SelectedItem, TemplateComboItem)
        ' For the placeholder, only the editing rules are reapplied, and the title and body keep
        ' whatever the user typed.
        If item Is Nothing Then
            ApplyMetaTemplateEditingRules()
            Exit Sub
        End If

        ' Selecting a template overwrites the title and body outright, so unsaved edits in those
        ' boxes are replaced.
        If txtTitle IsNot Nothing Then
            txtTitle.Text = item.DisplayName
        End If

        If txtBody IsNot Nothing Then
            txtBody.Text = item.MessageBody
        End If

        ' The text boxes are filled first so both rule methods see the selected template's
        ' content.
        ApplySendingMethodsAvailability()
        ApplyMetaTemplateEditingRules()

    End Sub


    Private Sub BuildSummaryCard()

        ' The card is rebuilt from scratch, and the new labels are stored in the lblSummary*
        ' fields that UpdateSummaryCardValues later updates. Each value label starts with
        ' placeholder text and its own colour.
        pnlSummaryCard.Controls.Clear()


        Dim lblSummaryTitle As Label = CreateBigTitle("lblSummaryTitle", "ملخص الإرسال")
        lblSummaryTitle.TextAlign = ContentAlignment.MiddleCenter
        lblSummaryTitle.Font = New Font("Cairo", 14, FontStyle.Bold)
        lblSummaryTitle.ForeColor = Navy

        lblSummaryStudentsTitle = CreateSummaryTitleLabel("عدد المستلمين :")
        lblSummaryStudentsValue = CreateSummaryValueLabel("0 طالب", Green)

        lblSummaryImportanceTitle = CreateSummaryTitleLabel("الأهمية :")
        lblSummaryImportanceValue = CreateSummaryValueLabel("عادي", Red)

        lblSummaryContentTitle = CreateSummaryTitleLabel("نوع المحتوى :")
        lblSummaryContentValue = CreateSummaryValueLabel("بدون مرفق", Blue)

        lblSummaryAckTitle = CreateSummaryTitleLabel("هل يتطلب الاطلاع :")
        lblSummaryAckValue = CreateSummaryValueLabel("لا", Red)

        lblSummaryMethodTitle = CreateSummaryTitleLabel("طريقة الإرسال :")
        lblSummaryMethodValue = CreateSummaryValueLabel("لم يتم الاختيار", Green)

        pnlSummaryCard.Controls.Add(lblSummaryTitle)
        pnlSummaryCard.Controls.Add(lblSummaryStudentsTitle)
        pnlSummaryCard.Controls.Add(lblSummaryStudentsValue)
        pnlSummaryCard.Controls.Add(lblSummaryImportanceTitle)
        pnlSummaryCard.Controls.Add(lblSummaryImportanceValue)
        pnlSummaryCard.Controls.Add(lblSummaryContentTitle)
        pnlSummaryCard.Controls.Add(lblSummaryContentValue)
        pnlSummaryCard.Controls.Add(lblSummaryAckTitle)
        pnlSummaryCard.Controls.Add(lblSummaryAckValue)
        pnlSummaryCard.Controls.Add(lblSummaryMethodTitle)
        pnlSummaryCard.Controls.Add(lblSummaryMethodValue)

        lblMessagePreviewTitle = New Label() With {
            .Name = "lblMessagePreviewTitle",
            .Text = "معاينة الرسالة",
            .Font = New Font("Cairo", 7.5, FontStyle.Bold),
            .ForeColor = Color.FromArgb(0, 119, 89),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes
        }

        ' Padding of 9 around the docked preview box leaves a white margin inside the frame, where
        ' PaintMessagePreviewFrame is hooked to draw.
        pnlMessagePreviewFrame = New Panel() With {
            .Name = "pnlMessagePreviewFrame",
            .BackColor = Color.White,
            .Padding = New Padding(9),
            .RightToLeft = RightToLeft.Yes
        }
        AddHandler pnlMessagePreviewFrame.Paint, AddressOf PaintMessagePreviewFrame

        txtMessagePreview = New TextBox() With {
            .Name = "txtMessagePreview",
            .ReadOnly = True,
            .Multiline = True,
            .WordWrap = True,
            .ScrollBars = ScrollBars.None,
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 8, FontStyle.Regular),
            .ForeColor = Color.FromArgb(0, 92, 60),
            .RightToLeft = RightToLeft.Yes,
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.None,
            .TabStop = False,
            .Text = "اختر طالبًا لعرض نص الرسالة."
        }

        pnlMessagePreviewFrame.Controls.Add(txtMessagePreview)

        pnlSummaryCard.Controls.Add(lblMessagePreviewTitle)
        pnlSummaryCard.Controls.Add(pnlMessagePreviewFrame)

        ' Called last so the initial placeholder texts are replaced by values reflecting the
        ' current state.
        UpdateSummaryCardValues()

    End Sub

    ''' <summary>
    ''' Title and value labels share font and RTL settings and differ only in alignment and colour:
    ''' titles are black and right-aligned, values take the caller's colour and are left-aligned.
    ''' </summary>
    Private Function CreateSummaryTitleLabel(textValue As String) As Label
        Return New Label() With {
            .Text = textValue,
            .Font = New Font("Cairo", 7.2, FontStyle.Bold),
            .ForeColor = Color.Black,
            .TextAlign = ContentAlignment.MiddleRight,
            .RightToLeft = RightToLeft.Yes,
            .BackColor = Color.Transparent
        }
    End Function

    Private Function CreateSummaryValueLabel(textValue As String, colorValue As Color) As Label
        Return New Label() With {
            .Text = textValue,
            .Font = New Font("Cairo", 7.2, FontStyle.Bold),
            .ForeColor = colorValue,
            .TextAlign = ContentAlignment.MiddleLeft,
            .RightToLeft = RightToLeft.Yes,
            .BackColor = Color.Transparent
        }
    End Function

    ''' <summary>
    ''' The title and value go into one label separated by eight spaces. The icon name is kept in
    ''' Tag rather than loaded as an image.
    ''' </summary>
    Private Function CreateSummaryLine(nameValue As String, titleText As String, valueText As String, iconName As String) As Label
        Return New Label() With {
            .Name = nameValue,
            .Text = titleText & "        " & valueText,
            .Tag = iconName,
            .Font = New Font("Cairo", 8, FontStyle.Bold),
            .ForeColor = Navy,
            .TextAlign = ContentAlignment.MiddleRight,
            .BackColor = Color.Transparent
        }
    End Function

    Private Sub BuildFooter()

        ' Clearing and recreating the buttons means each build wires its handlers to fresh Button
        ' instances.
        pnlFooter.Controls.Clear()

        btnCancel = CreateIconButton("btnCancel", "إلغاء", Color.White, Navy, "ic_close")
        btnCancel.FlatAppearance.BorderSize = 1
        btnCancel.FlatAppearance.BorderColor = Color.FromArgb(205, 215, 230)
        AddHandler btnCancel.Click, AddressOf btnCancel_Click

        btnNext = CreateIconButton("btnNext", "التالي", Blue, Color.White, "ic_arrow_next_white")
        AddHandler btnNext.Click, AddressOf btnNext_Click

        btnPrevious = CreateIconButton("btnPrevious", "السابق", Color.White, Navy, "ic_arrow_prev_blue")
        btnPrevious.FlatAppearance.BorderSize = 1
        btnPrevious.FlatAppearance.BorderColor = Color.FromArgb(205, 215, 230)
        AddHandler btnPrevious.Click, AddressOf btnPrevious_Click

        btnSend = CreateIconButton("btnSend", "إرسال الرسالة", Green, Color.White, "ic_send_white")
        AddHandler btnSend.Click, AddressOf btnSend_Click

        pnlFooter.Controls.Add(btnCancel)
        pnlFooter.Controls.Add(btnNext)
        pnlFooter.Controls.Add(btnPrevious)
        pnlFooter.Controls.Add(btnSend)

        UpdateFooterButtons()

    End Sub

    Private Sub UpdateFooterButtons()

        ' All four footer buttons are created together in BuildFooter, so checking btnNext alone
        ' tells whether the footer exists yet.
        If btnNext Is Nothing Then Exit Sub

        ' True only in attendance-notification mode, on step 2, with no students selected. For
        ' example, in that mode with 0 students on step 2 the cancel button reads as ending the
        ' wizard instead of plain cancel.
        Dim disableStudentSelection As Boolean =
            attendanceNotificationMode AndAlso currentStep = 2 AndAlso selectedStudents.Count = 0

        ' Cancel appears only in attendance-notification mode. Next shows on step 1, while
        ' Previous and Send show only on step 2.
        btnCancel.Visible = attendanceNotificationMode
        btnNext.Visible = currentStep = 1
        btnPrevious.Visible = currentStep = 2
        btnSend.Visible = currentStep = 2
        btnSend.Text = "إرسال الرسالة"

        If disableStudentSelection Then
            btnCancel.Text = "إنهاء المعالج"
        Else
            btnCancel.Text = "إلغاء"
        End If

    End Sub

    Private Function CreateBigTitle(nameValue As String, textValue As String) As Label
        Return New Label() With {
            .Name = nameValue,
            .Text = textValue,
            .Font = New Font("Cairo", 13, FontStyle.Bold),
            .ForeColor = Navy,
            .TextAlign = ContentAlignment.MiddleRight,
            .BackColor = Color.Transparent
        }
    End Function

    Private Function CreateSmallText(nameValue As String, textValue As String) As Label
        Return New Label() With {
            .Name = nameValue,
            .Text = textValue,
            .Font = New Font("Cairo", 8, FontStyle.Regular),
            .ForeColor = TextMuted,
            .TextAlign = ContentAlignment.MiddleRight,
            .BackColor = Color.Transparent
        }
    End Function

    Private Function CreateFieldLabel(nameValue As String, textValue As String) As Label
        Return New Label() With {
            .Name = nameValue,
            .Text = textValue,
            .Font = New Font("Cairo", 8, FontStyle.Bold),
            .ForeColor = Navy,
            .AutoSize = False,
            .RightToLeft = RightToLeft.Yes,
            .TextAlign = ContentAlignment.MiddleRight,
            .BackColor = Color.Transparent
        }
    End Function

    ''' <summary>
    ''' The placeholder is written into Text itself in the muted colour. Reading Text therefore
    ''' returns the placeholder until the user replaces it, and an empty placeholder gives black
    ''' text.
    ''' </summary>
    Private Function CreateTextBox(Optional placeholder As String = "") As TextBox
        Return New TextBox() With {
            .Font = New Font("Cairo", 8, FontStyle.Regular),
            .TextAlign = HorizontalAlignment.Right,
            .RightToLeft = RightToLeft.Yes,
            .BorderStyle = BorderStyle.FixedSingle,
            .Text = placeholder,
            .ForeColor = If(placeholder <> "", TextMuted, Color.Black),
            .BackColor = Color.White
        }
    End Function

    ''' <summary>
    ''' DropDownList stops free typing. A single default entry is added and selected so the combo
    ''' never starts with a blank selection.
    ''' </summary>
    Private Function CreateCombo() As ComboBox
        Dim cmb As New ComboBox() With {
            .Font = New Font("Cairo", 8, FontStyle.Regular),
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .RightToLeft = RightToLeft.Yes,
            .BackColor = Color.White,
            .ForeColor = Navy
        }
        cmb.Items.Add("الكل")
        cmb.SelectedIndex = 0
        Return cmb
    End Function

    Private Function CreateCheck(textValue As String, checkedValue As Boolean) As CheckBox
        Return New CheckBox() With {
            .Text = textValue,
            .Checked = checkedValue,
            .Font = New Font("Cairo", 8, FontStyle.Bold),
            .ForeColor = Navy,
            .RightToLeft = RightToLeft.Yes,
            .CheckAlign = ContentAlignment.MiddleRight,
            .TextAlign = ContentAlignment.MiddleRight,
            .AutoSize = False,
            .BackColor = Color.White
        }
    End Function

    Private Function CreateIconButton(nameValue As String, textValue As String, backColorValue As Color, foreColorValue As Color, iconName As String) As Button
        Dim btn As New Button() With {
            .Name = nameValue,
            .Text = textValue,
            .Font = New Font("Cairo", 8, FontStyle.Bold),
            .BackColor = backColorValue,
            .ForeColor = foreColorValue,
            .FlatStyle = FlatStyle.Flat
        }
        btn.FlatAppearance.BorderSize = 0
        btn.Cursor = Cursors.Hand
        btn.RightToLeft = RightToLeft.Yes
        btn.TextAlign = ContentAlignment.MiddleCenter
        btn.ImageAlign = ContentAlignment.MiddleRight
        btn.TextImageRelation = TextImageRelation.ImageBeforeText
        btn.Padding = New Padding(3, 0, 3, 0)

        ' A missing or non-image resource gives Nothing, and the button is then left with text
        ' only. Found images are copied into a new 16x16 bitmap so every icon has the same size.
        Dim img = GetResourceImage(iconName)
        If img IsNot Nothing Then
            btn.Image = New Bitmap(img, New Size(16, 16))
        End If

        Return btn
    End Function

    ''' <summary>
    ''' Restyles an existing button for the transfer card: the image is removed and the text shrinks
    ''' to 6.6 pt to fit the narrow column. The border is light red when the text colour is the Red
    ''' field and green otherwise.
    ''' </summary>
    Private Sub StyleTransferButton(btn As Button, foreColorValue As Color)
        If btn Is Nothing Then Exit Sub

        btn.ForeColor = foreColorValue
        btn.BackColor = Color.White
        btn.Cursor = Cursors.Hand
        btn.RightToLeft = RightToLeft.Yes
        btn.Image = Nothing
        btn.TextImageRelation = TextImageRelation.Overlay
        btn.ImageAlign = ContentAlignment.MiddleCenter
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderSize = 1
        If foreColorValue = Red Then
            btn.FlatAppearance.BorderColor = Color.FromArgb(255, 145, 145)
        Else
            btn.FlatAppearance.BorderColor = Color.FromArgb(75, 190, 130)
        End If
        btn.Font = New Font("Cairo", 6.6, FontStyle.Bold)
        btn.Padding = New Padding(0)
        btn.Margin = New Padding(0)
        btn.TextAlign = ContentAlignment.MiddleCenter
    End Sub

    ''' <summary>
    ''' Any failure, such as a null name or an object that is not an Image, is caught and turned
    ''' into Nothing, so callers only need a null check.
    ''' </summary>
    Private Function GetResourceImage(resourceName As String) As Image
        Try
            Dim obj = My.Resources.ResourceManager.GetObject(resourceName)
            If obj Is Nothing Then
                Return Nothing
            End If

            Return CType(obj, Image)
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub StyleGrid(dgv As DataGridView)
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.AllowUserToResizeRows = False
        dgv.AllowUserToResizeColumns = False
        dgv.RowHeadersVisible = False
        dgv.RightToLeft = RightToLeft.Yes
        dgv.BackgroundColor = Color.White
        dgv.BorderStyle = BorderStyle.None
        dgv.GridColor = Color.FromArgb(235, 238, 245)
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        ' Header colours and fonts set below are ignored while visual styles are on for headers,
        ' so this must be False for them to apply.
        dgv.EnableHeadersVisualStyles = False
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgv.ColumnHeadersHeight = 30
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgv.RowTemplate.Height = 28
        dgv.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(248, 250, 253)
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = Navy
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 7.25, FontStyle.Bold)
        dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgv.DefaultCellStyle.Font = New Font("Cairo", 7.25, FontStyle.Regular)
        dgv.DefaultCellStyle.ForeColor = Navy
        dgv.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgv.DefaultCellStyle.SelectionBackColor = LightBlue
        dgv.DefaultCellStyle.SelectionForeColor = Navy
        dgv.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(252, 253, 255)
    End Sub

#Region "Layout"
    Private Sub ArrangeLayout()
        If pnlRoot Is Nothing Then Exit Sub

        Dim margin As Integer = 8
        Dim w As Integer = pnlRoot.ClientSize.Width
        Dim h As Integer = pnlRoot.ClientSize.Height

        ' Below 700x400 the method returns early and children keep their previous bounds, which
        ' avoids negative or collapsed sizes.
        If w < 700 OrElse h < 400 Then Return

        ' At 1000x600 the content becomes (8, 8, 984, 530) and the footer (8, 554, 984, 42). That
        ' leaves 16 pixels between them, and the footer ends 4 pixels above the bottom.
        pnlContent.SetBounds(margin, margin, w - margin * 2, h - 54 - margin * 2)
        pnlFooter.SetBounds(margin, h - 46, w - margin * 2, 42)

        ' Any step other than 1 uses the message layout.
        If currentStep = 1 Then
            LayoutStepRecipients()
        Else
            LayoutStepMessage()
        End If

        LayoutFooter()
    End Sub

    Private Sub LayoutHeader()
        If pnlHeader Is Nothing Then Exit Sub

        Dim w As Integer = pnlHeader.ClientSize.Width
        Dim h As Integer = pnlHeader.ClientSize.Height
        Dim margin As Integer = 18
        Dim btnClose As Control = pnlHeader.Controls("btnHeaderClose")
        Dim title As Control = pnlHeader.Controls("lblHeaderTitle")
        Dim subTitle As Control = pnlHeader.Controls("lblHeaderSubTitle")
        Dim icon As Control = pnlHeader.Controls("picSend")

        ' The child controls are looked up by name, so those names must match the ones used when
        ' the header was built.
        btnClose.SetBounds(margin, 20, 44, 42)
        ApplyRounded(btnClose, 12)

        ' The title and subtitle are placed so that both end 20 pixels left of the icon. The title
        ' is 300 wide starting at icon.Left - 320, and the subtitle is 400 wide starting at
        ' icon.Left - 420.
        icon.SetBounds(w - margin - 58, 14, 58, 58)
        title.SetBounds(icon.Left - 320, 14, 300, 30)
        subTitle.SetBounds(icon.Left - 420, 44, 400, 24)

        ' The steps bar is centred. At w = 1200 it starts at (1200 - 460) / 2 = 370. For an odd
        ' width CInt rounds half to even, so 370.5 becomes 370.
        pnlSteps.SetBounds(CInt((w - 460) / 2), 10, 460, 68)
        LayoutStepsBar()
    End Sub

    Private Sub LayoutStepsBar()
        If pnlSteps Is Nothing OrElse pnlSteps.Controls.Count = 0 Then Exit Sub

        Dim W As Integer = pnlSteps.ClientSize.Width
        Dim yCircle As Integer = 22

        pnlSteps.Controls("lblStepLine").SetBounds(60, yCircle, W - 120, 1)

        ' Step 1 sits at 65% of the width and step 2 at 25%, so step 1 is on the right for
        ' right-to-left reading. At W = 460 the circles start at x = 299 and x = 115, and each
        ' caption starts 65 pixels left of its circle.
        pnlSteps.Controls("lblStep1Circle").SetBounds(CInt(W * 0.65), 8, 28, 28)
        pnlSteps.Controls("lblStep1Text").SetBounds(CInt(W * 0.65) - 65, 36, 160, 26)

        pnlSteps.Controls("lblStep2Circle").SetBounds(CInt(W * 0.25), 8, 28, 28)
        pnlSteps.Controls("lblStep2Text").SetBounds(CInt(W * 0.25) - 65, 36, 160, 26)

        ' The radius passed is 14, half of the 28-pixel circle size.
        ApplyRounded(pnlSteps.Controls("lblStep1Circle"), 14)
        ApplyRounded(pnlSteps.Controls("lblStep2Circle"), 14)
    End Sub


    Private Sub LayoutStepRecipients()
        If pnlStudentsCard Is Nothing Then Exit Sub

        Dim margin As Integer = 10
        Dim gap As Integer = 8
        Dim w As Integer = pnlContent.ClientSize.Width
        Dim h As Integer = pnlContent.ClientSize.Height
        ' The transfer column narrows from 78 to 66 pixels on content narrower than 900.
        Dim transferWidth As Integer = If(w < 900, 66, 78)

        ' At w = 1000 the available width is 1000 - 20 - 78 - 16 = 886, so each card is 443 wide.
        ' The selected card spans 10 to 453, transfer 461 to 539 and students 547 to 990, leaving
        ' an 8-pixel gap on both sides of the transfer card. Cards never go below 250 wide.
        Dim availableWidth As Integer = w - (margin * 2) - transferWidth - (gap * 2)
        Dim cardWidth As Integer = Math.Max(250, availableWidth \ 2)

        pnlSelectedCard.SetBounds(margin, margin, cardWidth, Math.Max(180, h - (margin * 2)))
        pnlStudentsCard.SetBounds(w - margin - cardWidth, margin, cardWidth, Math.Max(180, h - (margin * 2)))

        Dim xTransfer As Integer = pnlSelectedCard.Right + gap
        Dim transferHeight As Integer = 156
        ' The transfer card is centred vertically on the selected card. At a content height of 500
        ' the card is 480 high, so it starts at 10 + (480 - 156) \ 2 = 172.
        Dim transferTop As Integer = margin + Math.Max(0, (pnlSelectedCard.Height - transferHeight) \ 2)
        pnlTransferCard.SetBounds(xTransfer, transferTop, transferWidth, transferHeight)

        ' The cards are sized first so each inner layout works from its card's final bounds.
        LayoutStudentsCard()
        LayoutSelectedCard()
        LayoutTransferButtons()
    End Sub


#End Region

End Class
