' Sends approved WhatsApp message templates, either to one typed or picked phone number or to
' every opted-in contact of a group, and records every attempt in the database. On load the form
' fills three combo boxes from SQL Server (approved templates, synced contacts, group names), then
' rebuilds its layout by moving the designer controls into four card panels. Both send buttons
' share one pipeline: NormalizePhone, then SendWhatsAppTemplateMessage, which hands back the
' response or error text, then IsWhatsAppAccepted to classify that text, ExtractMessageID and
' SaveMessageLog to record it, and ShowSendResult to report it. Each database call opens its own
' connection from ConnectionString, and HTTP requests run synchronously on the UI thread, with
' Application.DoEvents keeping the status label repainted.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text

Public Class FrmSendTemplate
    ''' <summary>
    ''' Data is bound before the layout is rebuilt; FormatSendTemplateProfessional only re-parents
    ''' and restyles the already-bound combo boxes, so this order leaves their DataSource intact.
    ''' </summary>
    Private Sub FrmSendTemplate_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadApprovedTemplates()
        LoadContacts()
        LoadGroups()

        ' Repeats the autocomplete setup from LoadContacts, so the combo accepts typed partial
        ' names even when LoadContacts failed before reaching its own setup.
        cmbContacts.DropDownStyle = ComboBoxStyle.DropDown
        cmbContacts.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        cmbContacts.AutoCompleteSource = AutoCompleteSource.ListItems

        lblResult.Text = ""
        FormatSendTemplateProfessional()

        txtPhone.Focus()
    End Sub

    ''' <summary>
    ''' Replaces the designer layout with four bordered cards: single send and group send side by
    ''' side, then template choice and send status below, each spanning both columns.
    ''' </summary>
    Private Sub FormatSendTemplateProfessional()
        BackColor = Color.White
        RightToLeft = RightToLeft.Yes
        RightToLeftLayout = True
        FormBorderStyle = FormBorderStyle.None
        ' Clearing removes every control from the form; only the controls added back into the
        ' panels below remain visible, so a new designer control must also be placed here or it
        ' disappears.
        Controls.Clear()

        Dim cardWidth As Integer = 390
        Dim cardHeight As Integer = 145
        Dim gap As Integer = 18
        Dim rowWidth As Integer = cardWidth * 2 + gap
        ' Centres the two-card row, for example a client width of 900 gives (900 - 798) \ 2 = 51,
        ' while any width below 838 falls back to the 20-pixel minimum.
        Dim leftMargin As Integer = Math.Max(20, (ClientSize.Width - rowWidth) \ 2)
        Dim topStart As Integer = 10

        ' The single-send card sits one card width plus the gap to the right of the group card, so
        ' the two fill the 798-pixel row exactly.
        Dim singlePanel As Panel = CreateCardPanel("autoPanel_single", leftMargin + cardWidth + gap, topStart, cardWidth, cardHeight)
        Dim singleTitle As Label = CreateCardTitle("إرسال فردي")
        singlePanel.Controls.Add(singleTitle)

        Dim groupPanel As Panel = CreateCardPanel("autoPanel_group", leftMargin, topStart, cardWidth, cardHeight)
        Dim groupTitle As Label = CreateCardTitle("إرسال جماعي")
        groupPanel.Controls.Add(groupTitle)

        ' Top is 10 + 145 + 18 = 173, directly under the two top cards with the same 18-pixel gap.
        Dim templatePanel As Panel = CreateCardPanel("autoPanel_template", leftMargin, topStart + cardHeight + gap, rowWidth, 105)
        Dim templateTitle As Label = CreateCardTitle("اختيار القالب")
        templatePanel.Controls.Add(templateTitle)

        ' Top is 173 + 120 = 293; with the template card 105 high this leaves a 15-pixel gap
        ' between the two lower cards.
        Dim statusPanel As Panel = CreateCardPanel("autoPanel_status", leftMargin, topStart + cardHeight + gap + 120, rowWidth, 95)
        Dim statusTitle As Label = CreateCardTitle("حالة الإرسال")
        statusPanel.Controls.Add(statusTitle)

        Controls.Add(singlePanel)
        Controls.Add(groupPanel)
        Controls.Add(templatePanel)
        Controls.Add(statusPanel)

        singlePanel.Controls.Add(cmbContacts)
        singlePanel.Controls.Add(txtPhone)
        singlePanel.Controls.Add(btnSend)

        ' Each card title is docked at the top and is 38 pixels high, so inner controls start at
        ' about 55 to clear it.
        cmbContacts.Top = 55
        cmbContacts.Left = 20
        cmbContacts.Width = 350
        cmbContacts.Height = 30
        cmbContacts.Font = New Font("Cairo", 9, FontStyle.Regular)

        ' The phone box (20 to 235) plus a 10-pixel gap plus the send button (245 to 370) spans
        ' the same 350 pixels as the contacts combo above it.
        txtPhone.Top = 95
        txtPhone.Left = 20
        txtPhone.Width = 215
        txtPhone.Height = 30
        txtPhone.Font = New Font("Cairo", 9, FontStyle.Regular)

        btnSend.Top = 93
        btnSend.Left = 245
        btnSend.Width = 125
        btnSend.Height = 34
        StyleMainButton(btnSend, Color.FromArgb(0, 150, 90))

        groupPanel.Controls.Add(cmbGroups)
        groupPanel.Controls.Add(btnSendGroup)

        cmbGroups.Top = 55
        cmbGroups.Left = 20
        cmbGroups.Width = 350
        cmbGroups.Height = 30
        cmbGroups.Font = New Font("Cairo", 9, FontStyle.Regular)

        btnSendGroup.Top = 95
        btnSendGroup.Left = 20
        btnSendGroup.Width = 350
        btnSendGroup.Height = 34
        StyleMainButton(btnSendGroup, Color.FromArgb(0, 130, 170))

        templatePanel.Controls.Add(cmbSendTemplate)
        templatePanel.Controls.Add(btnCancel)

        cmbSendTemplate.Top = 58
        cmbSendTemplate.Left = 20
        ' With rowWidth 798 the template combo spans 20 to 628, leaving 15 pixels before the
        ' cancel button.
        cmbSendTemplate.Width = rowWidth - 190
        cmbSendTemplate.Height = 30
        cmbSendTemplate.Font = New Font("Cairo", 9, FontStyle.Regular)

        btnCancel.Top = 56
        ' The button runs from 643 to 778, keeping the same 20-pixel right margin as the left one.
        btnCancel.Left = rowWidth - 155
        btnCancel.Width = 135
        btnCancel.Height = 34
        StyleMainButton(btnCancel, Color.FromArgb(180, 50, 50))

        statusPanel.Controls.Add(lblResult)
        statusPanel.Controls.Add(prgSendGroup)

        ' AutoSize is turned off so the label keeps the full card width and the centred alignment
        ' works for long status text.
        lblResult.AutoSize = False
        lblResult.Top = 45
        lblResult.Left = 20
        lblResult.Width = rowWidth - 40
        lblResult.Height = 24
        lblResult.TextAlign = ContentAlignment.MiddleCenter
        lblResult.Font = New Font("Cairo", 9, FontStyle.Bold)
        lblResult.ForeColor = Color.FromArgb(35, 45, 65)

        ' The progress bar ends at 87 inside the 95-pixel status card and stays hidden until a
        ' group send starts.
        prgSendGroup.Top = 72
        prgSendGroup.Left = 20
        prgSendGroup.Width = rowWidth - 40
        prgSendGroup.Height = 15
        prgSendGroup.Visible = False

        ' Brings the cards to the front in the order they were added, so each card draws above
        ' anything else left on the form.
        singlePanel.BringToFront()
        groupPanel.BringToFront()
        templatePanel.BringToFront()
        statusPanel.BringToFront()
    End Sub

    ''' <summary>
    ''' Builds one white bordered card at absolute coordinates; callers compute every position from
    ''' the shared card width, height and gap.
    ''' </summary>
    Private Function CreateCardPanel(panelName As String, leftPos As Integer, topPos As Integer, panelWidth As Integer, panelHeight As Integer) As Panel
        Return New Panel() With {
            .Name = panelName,
            .Left = leftPos,
            .Top = topPos,
            .Width = panelWidth,
            .Height = panelHeight,
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle
        }
    End Function

    ''' <summary>
    ''' The title label docks to the top of its card, so its width follows the card and only its
    ''' 38-pixel height affects where the inner controls can go.
    ''' </summary>
    Private Function CreateCardTitle(titleText As String) As Label
        Return New Label() With {
            .Text = titleText,
            .Dock = DockStyle.Top,
            .Height = 38,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Cairo", 11, FontStyle.Bold),
            .ForeColor = Color.White,
            .BackColor = Color.FromArgb(35, 45, 65)
        }
    End Function

    ''' <summary>
    ''' Gives the action buttons a flat borderless look; the caller passes the background colour,
    ''' which is the only style that differs between them.
    ''' </summary>
    Private Sub StyleMainButton(btn As Button, backColorValue As Color)
        btn.FlatStyle = FlatStyle.Flat
        btn.BackColor = backColorValue
        btn.ForeColor = Color.White
        btn.Font = New Font("Cairo", 10, FontStyle.Bold)
        btn.Cursor = Cursors.Hand
        btn.FlatAppearance.BorderSize = 0
    End Sub

    ''' <summary>
    ''' Copies the chosen contact's phone number into the phone box so the single send uses it; the
    ''' phone box stays editable for numbers not in the list.
    ''' </summary>
    Private Sub cmbContacts_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbContacts.SelectedIndexChanged
        Try
            If cmbContacts.SelectedItem Is Nothing Then Exit Sub

            ' With DataSource bound, list items are DataRowView; when SelectedItem is not a row
            ' view the handler leaves the phone box unchanged.
            Dim rowView As DataRowView = TryCast(cmbContacts.SelectedItem, DataRowView)

            If rowView Is Nothing Then Exit Sub

            Dim contactId As Integer = Convert.ToInt32(rowView("ContactID"))

            ' ContactID 0 is the prompt row that LoadContacts inserts at the top, so choosing it
            ' clears the phone box rather than copying its empty number.
            If contactId = 0 Then
                txtPhone.Text = ""
                Exit Sub
            End If

            txtPhone.Text = rowView("PhoneNumber").ToString()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only templates flagged both approved and active are offered; TemplateName and LanguageCode
    ''' are read back from the selected row by both send handlers.
    ''' </summary>
    Private Sub LoadApprovedTemplates()
        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()

                Dim query As String = "SELECT TemplateID, DisplayName, TemplateName, LanguageCode " &
                                      "FROM WhatsAppTemplates " &
                                      "WHERE IsApproved = 1 AND IsActive = 1 " &
                                      "ORDER BY DisplayName"

                Dim adapter As New SqlDataAdapter(query, conn)
                Dim dt As New DataTable()
                adapter.Fill(dt)

                ' If the query fails this binding never happens, the combo stays empty, and the
                ' send handlers stop at their template-selection check.
                cmbSendTemplate.DataSource = dt
                cmbSendTemplate.DisplayMember = "DisplayName"
                cmbSendTemplate.ValueMember = "TemplateID"
            End Using
        Catch ex As Exception
            AppMsg.Error("خطأ في تحميل القوالب المعتمدة:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the chosen template to the single number in the phone box and logs the outcome as
    ''' accepted or failed.
    ''' </summary>
    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        If txtPhone.Text.Trim() = "" Then
            AppMsg.Warning("فضلاً أدخل رقم الجوال")
            txtPhone.Focus()
            Exit Sub
        End If

        If cmbSendTemplate.SelectedItem Is Nothing Then
            AppMsg.Warning("فضلاً اختر القالب")
            cmbSendTemplate.Focus()
            Exit Sub
        End If

        ' Normalising before sending means the same formatted number is used for both the request
        ' and the log row.
        Dim phoneNumber As String = NormalizePhone(txtPhone.Text.Trim())
        Dim selectedRow As DataRowView = CType(cmbSendTemplate.SelectedItem, DataRowView)

        Dim templateName As String = selectedRow("TemplateName").ToString().Trim()
        Dim languageCode As String = selectedRow("LanguageCode").ToString().Trim()

        ' Empty or "arabic" (in any case) becomes "ar"; SendWhatsAppTemplateMessage applies the
        ' same rule, so the value logged matches the value sent.
        If languageCode = "" OrElse languageCode.ToLower() = "arabic" Then
            languageCode = "ar"
        End If

        ' Both send buttons are disabled so DoEvents cannot start a second send while this one is
        ' running; the Finally block re-enables them.
        btnSend.Enabled = False
        btnSendGroup.Enabled = False
        lblResult.Text = "جاري إرسال الطلب إلى واتساب..."
        Application.DoEvents()

        Try
            ' Problems such as missing settings or HTTP errors come back as text, not exceptions,
            ' so they go through the failure branch below.
            Dim result As String = SendWhatsAppTemplateMessage(phoneNumber, templateName, languageCode)

            ' Acceptance is decided only by marker substrings in the returned text; see
            ' IsWhatsAppAccepted.
            If IsWhatsAppAccepted(result) Then
                Dim messageID As String = ExtractMessageID(result)

                SaveMessageLog(
                    phoneNumber:=phoneNumber,
                    templateName:=templateName,
                    languageCode:=languageCode,
                    messageID:=messageID,
                    messageStatus:="accepted",
                    metaResponse:=result
                )

                lblResult.Text = "تم قبول طلب الإرسال من واتساب"

                ShowSendResult(
                    "تم قبول طلب الإرسال",
                    "تم قبول الطلب من واتساب بنجاح." & vbCrLf &
                    "الحالة: في انتظار التسليم." & vbCrLf &
                    "المستلم: " & phoneNumber,
                    result,
                    FrmSendResult.SendResultType.Success
                )
            Else
                ' Failed attempts are logged too, with an empty MessageID and the full error text
                ' kept in MetaResponse for later diagnosis.
                SaveMessageLog(
                    phoneNumber:=phoneNumber,
                    templateName:=templateName,
                    languageCode:=languageCode,
                    messageID:="",
                    messageStatus:="failed",
                    metaResponse:=result
                )

                lblResult.Text = "فشل إرسال الرسالة"

                ShowSendResult(
                    GetSendErrorTitle(result),
                    GetSendErrorMessage(result),
                    result,
                    FrmSendResult.SendResultType.Error
                )
            End If

        Catch ex As Exception
            ' Reached only for exceptions not absorbed by the called methods; the exception text
            ' is shown as the technical details.
            lblResult.Text = "حدث خطأ أثناء الإرسال"

            ShowSendResult(
                "خطأ أثناء الإرسال",
                "حدث خطأ غير متوقع أثناء الإرسال." & vbCrLf &
                "راجع التفاصيل التقنية لمعرفة السبب.",
                ex.Message,
                FrmSendResult.SendResultType.Error
            )
        Finally
            btnSend.Enabled = True
            btnSendGroup.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Posts one template message and returns the response body on success, the error body when the
    ''' server answers with an HTTP error, or a locally produced message text otherwise.
    ''' </summary>
    Private Function SendWhatsAppTemplateMessage(phoneNumber As String, templateName As String, languageCode As String) As String
        Try
            Dim settings As DataTable = GetWhatsAppSettingsForSending()

            ' A missing settings row returns explanatory text, which IsWhatsAppAccepted then
            ' treats as a failed send.
            If settings Is Nothing OrElse settings.Rows.Count = 0 Then
                Return "لم يتم العثور على إعدادات واتساب. فضلاً أدخل الإعدادات من شاشة إعدادات واتساب API."
            End If

            Dim row As DataRow = settings.Rows(0)

            ' The newest settings row supplies the phone-number ID, the base URL and the bearer
            ' token used for the request.
            Dim phoneNumberID As String = row("PhoneNumberID").ToString().Trim()
            Dim apiUrl As String = row("ApiUrl").ToString().Trim()
            Dim accessToken As String = row("AccessToken").ToString().Trim()

            If phoneNumberID = "" Then
                Return "Phone Number ID غير موجود في الإعدادات."
            End If

            ' An empty ApiUrl falls back to the built-in Graph API base, so only the phone-number
            ' ID and token are required.
            If apiUrl = "" Then
                apiUrl = "https://graph.facebook.com/v19.0"
            End If

            If accessToken = "" Then
                Return "Access Token غير موجود في الإعدادات."
            End If

            ' The endpoint is base + "/" + phone-number ID + "/messages", for example a base
            ' ending in "/v19.0" with ID 123 gives ".../v19.0/123/messages".
            Dim url As String = apiUrl & "/" & phoneNumberID & "/messages"

            phoneNumber = phoneNumber.Trim()
            templateName = templateName.Trim()
            languageCode = languageCode.Trim()

            ' Repeats the caller's language default so this method gives the same result when
            ' called with raw values.
            If languageCode = "" OrElse languageCode.ToLower() = "arabic" Then
                languageCode = "ar"
            End If

            ' Chr(34) is a double quote; the result is
            ' {"messaging_product":"whatsapp","to":phone,"type":"template","template":{"name":name,"language":{"code":code}}}
            ' with no components, so the template is sent without any parameter values.
            Dim jsonBody As String =
                "{" &
                Chr(34) & "messaging_product" & Chr(34) & ":" & Chr(34) & "whatsapp" & Chr(34) & "," &
                Chr(34) & "to" & Chr(34) & ":" & Chr(34) & phoneNumber & Chr(34) & "," &
                Chr(34) & "type" & Chr(34) & ":" & Chr(34) & "template" & Chr(34) & "," &
                Chr(34) & "template" & Chr(34) & ":{" &
                Chr(34) & "name" & Chr(34) & ":" & Chr(34) & templateName & Chr(34) & "," &
                Chr(34) & "language" & Chr(34) & ":{" &
                Chr(34) & "code" & Chr(34) & ":" & Chr(34) & languageCode & Chr(34) & "}" &
                "}" &
                "}"

            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json"
            request.Headers.Add("Authorization", "Bearer " & accessToken)

            ' ContentLength must be the UTF-8 byte count, not the character count, because Arabic
            ' template names take more than one byte per character.
            Dim data As Byte() = Encoding.UTF8.GetBytes(jsonBody)
            request.ContentLength = data.Length

            Using stream As Stream = request.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using

            ' GetResponse throws a WebException for non-success status codes, so this path only
            ' returns success bodies.
            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream())
                    Return reader.ReadToEnd()
                End Using
            End Using

        Catch ex As WebException
            ' For HTTP errors the server's JSON error body is returned, so GetSendErrorTitle and
            ' GetSendErrorMessage can match its wording.
            If ex.Response IsNot Nothing Then
                Using reader As New StreamReader(ex.Response.GetResponseStream())
                    Return reader.ReadToEnd()
                End Using
            End If

            ' Without a response, for example on a connection failure, only the exception message
            ' is returned and the send counts as failed.
            Return ex.Message
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty table rather than Nothing when the query fails, after showing the error,
    ''' which the caller treats as missing settings.
    ''' </summary>
    Private Function GetWhatsAppSettingsForSending() As DataTable
        Dim dt As New DataTable()

        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()

                ' TOP 1 with a descending SettingID picks the most recently inserted settings row,
                ' so adding a new row replaces the active configuration.
                Dim query As String = "SELECT TOP 1 PhoneNumberID, BusinessAccountID, AccessToken, ApiUrl " &
                                      "FROM WhatsAppSettings " &
                                      "ORDER BY SettingID DESC"

                Using adapter As New SqlDataAdapter(query, conn)
                    adapter.Fill(dt)
                End Using
            End Using
        Catch ex As Exception
            AppMsg.Error("خطأ في قراءة إعدادات واتساب:" & vbCrLf & ex.Message)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Removes the plus sign, spaces, hyphens and parentheses, then converts local mobile forms to
    ''' the 966 country prefix; any other format is returned with only those characters removed.
    ''' </summary>
    Private Function NormalizePhone(phone As String) As String
        phone = phone.Replace("+", "")
        phone = phone.Replace(" ", "")
        phone = phone.Replace("-", "")
        phone = phone.Replace("(", "")
        phone = phone.Replace(")", "")

        ' Drops the leading zero and prefixes 966, for example "050 123-4567" becomes "0501234567"
        ' and then "966501234567".
        If phone.StartsWith("05") Then
            phone = "966" & phone.Substring(1)
        End If

        ' A bare nine-digit number starting with 5, such as "501234567", becomes "966501234567";
        ' numbers from the previous step already start with 966 and are not changed again.
        If phone.StartsWith("5") AndAlso phone.Length = 9 Then
            phone = "966" & phone
        End If

        Return phone
    End Function

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Writes one attempt to WhatsAppMessageLogs using parameterised values; MetaResponse keeps the
    ''' raw response or error text.
    ''' </summary>
    Private Sub SaveMessageLog(phoneNumber As String, templateName As String, languageCode As String, messageID As String, messageStatus As String, metaResponse As String)
        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()

                Dim query As String = "INSERT INTO WhatsAppMessageLogs " &
                                      "(PhoneNumber, TemplateName, LanguageCode, MessageID, MessageStatus, MetaResponse) " &
                                      "VALUES (@PhoneNumber, @TemplateName, @LanguageCode, @MessageID, @MessageStatus, @MetaResponse)"

                Using cmd As New SqlCommand(query, conn)
                    cmd.Parameters.AddWithValue("@PhoneNumber", phoneNumber)
                    cmd.Parameters.AddWithValue("@TemplateName", templateName)
                    cmd.Parameters.AddWithValue("@LanguageCode", languageCode)
                    cmd.Parameters.AddWithValue("@MessageID", messageID)
                    cmd.Parameters.AddWithValue("@MessageStatus", messageStatus)
                    cmd.Parameters.AddWithValue("@MetaResponse", metaResponse)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            ' A logging failure only shows a warning and does not propagate, so a group send
            ' continues with the next contact.
            AppMsg.Warning("تم الإرسال، لكن حدث خطأ أثناء حفظ السجل:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the value of the first "id":"..." pair found in the response text, or an empty
    ''' string when there is none.
    ''' </summary>
    Private Function ExtractMessageID(metaResponse As String) As String
        Try
            ' The key is the text "id":" with its quotes, six characters long; a key written with
            ' a space after the colon is not matched and yields an empty ID.
            Dim key As String = Chr(34) & "id" & Chr(34) & ":" & Chr(34)
            Dim startIndex As Integer = metaResponse.IndexOf(key)

            If startIndex = -1 Then
                Return ""
            End If

            startIndex += key.Length

            ' The ID ends at the next double quote after the key, for example
            ' {"messages":[{"id":"abc"}]} gives "abc".
            Dim endIndex As Integer = metaResponse.IndexOf(Chr(34), startIndex)

            If endIndex = -1 Then
                Return ""
            End If

            Return metaResponse.Substring(startIndex, endIndex - startIndex)
        Catch
            ' A Nothing response makes IndexOf throw, and that case ends here with an empty ID.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Loads contacts that count as active (NULL is treated as active), are synced (NULL is treated
    ''' as not synced) and have a positive ServerStudentId.
    ''' </summary>
    Private Sub LoadContacts()
        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()

                Dim query As String = "SELECT ContactID, FullName, PhoneNumber, ServerStudentId " &
                                      "FROM WhatsAppContacts " &
                                      "WHERE ISNULL(IsActive, 1) = 1 " &
                                      "AND ISNULL(IsSynced, 0) = 1 " &
                                      "AND ISNULL(ServerStudentId, 0) > 0 " &
                                      "ORDER BY FullName"


                Dim adapter As New SqlDataAdapter(query, conn)
                Dim dt As New DataTable()
                adapter.Fill(dt)
                ' Shows the number of loaded contacts as an information message on every load,
                ' before the prompt row is added, so the count excludes that row.
                AppMsg.Info("عدد الطلاب المتزامنين في شاشة الإرسال: " & dt.Rows.Count.ToString())

                ' The prompt row with ContactID 0 is inserted at index 0 before binding, so it is
                ' the first item shown and cmbContacts_SelectedIndexChanged recognises it by that
                ' ID.
                Dim emptyRow As DataRow = dt.NewRow()
                emptyRow("ContactID") = 0
                emptyRow("FullName") = "اكتب جزء من اسم الطالب أو اختر من القائمة"
                emptyRow("PhoneNumber") = ""
                emptyRow("ServerStudentId") = 0
                dt.Rows.InsertAt(emptyRow, 0)

                cmbContacts.DataSource = dt
                cmbContacts.DisplayMember = "FullName"
                cmbContacts.ValueMember = "ContactID"

                cmbContacts.DropDownStyle = ComboBoxStyle.DropDown
                cmbContacts.AutoCompleteMode = AutoCompleteMode.SuggestAppend
                cmbContacts.AutoCompleteSource = AutoCompleteSource.ListItems
            End Using
        Catch ex As Exception
            AppMsg.Error("خطأ في تحميل الطلاب المتزامنين:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the group list with the distinct non-blank group names of contacts that pass the same
    ''' active, synced and ServerStudentId filters used by LoadContacts.
    ''' </summary>
    Private Sub LoadGroups()
        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()

                Dim query As String = "SELECT DISTINCT GroupName " &
                                      "FROM WhatsAppContacts " &
                                      "WHERE ISNULL(IsActive, 1) = 1 " &
                                      "AND ISNULL(IsSynced, 0) = 1 " &
                                      "AND ISNULL(ServerStudentId, 0) > 0 " &
                                      "AND GroupName IS NOT NULL AND LTRIM(RTRIM(GroupName)) <> '' " &
                                      "ORDER BY GroupName"


                Dim adapter As New SqlDataAdapter(query, conn)
                Dim dt As New DataTable()
                adapter.Fill(dt)

                ' The prompt row is only text; btnSendGroup_Click rejects it by comparing the
                ' combo text with the same wording.
                Dim emptyRow As DataRow = dt.NewRow()
                emptyRow("GroupName") = "اختر المجموعة"
                dt.Rows.InsertAt(emptyRow, 0)

                cmbGroups.DataSource = dt
                cmbGroups.DisplayMember = "GroupName"
                cmbGroups.ValueMember = "GroupName"
            End Using
        Catch ex As Exception
            AppMsg.Error("خطأ في تحميل مجموعات الطلاب المتزامنين:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the selected template to every eligible contact in the chosen group, one request at a
    ''' time, logging each attempt and reporting a combined result.
    ''' </summary>
    Private Sub btnSendGroup_Click(sender As Object, e As EventArgs) Handles btnSendGroup.Click
        If cmbGroups.SelectedItem Is Nothing Then
            AppMsg.Warning("فضلاً اختر المجموعة")
            cmbGroups.Focus()
            Exit Sub
        End If

        If cmbSendTemplate.SelectedItem Is Nothing Then
            AppMsg.Warning("فضلاً اختر القالب")
            cmbSendTemplate.Focus()
            Exit Sub
        End If

        ' The combo text is used rather than SelectedValue, so the name can also be typed; the
        ' prompt wording and blank text are rejected below.
        Dim groupName As String = cmbGroups.Text.Trim()

        If groupName = "" OrElse groupName = "اختر المجموعة" Then
            AppMsg.Warning("فضلاً اختر المجموعة")
            cmbGroups.Focus()
            Exit Sub
        End If

        Dim selectedRow As DataRowView = CType(cmbSendTemplate.SelectedItem, DataRowView)
        Dim templateName As String = selectedRow("TemplateName").ToString().Trim()
        Dim languageCode As String = selectedRow("LanguageCode").ToString().Trim()

        If languageCode = "" OrElse languageCode.ToLower() = "arabic" Then
            languageCode = "ar"
        End If

        ' GetContactsByGroup additionally requires HasOptIn = 1 and a non-blank phone number, so
        ' this count can be smaller than the group's full membership.
        Dim dt As DataTable = GetContactsByGroup(groupName)

        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            AppMsg.Warning("لا يوجد عملاء داخل هذه المجموعة")
            Exit Sub
        End If

        ' Confirmation shows the exact number of rows that will be sent, and anything other than
        ' Yes aborts before any request is made.
        Dim confirm As DialogResult = AppMsg.Confirm(
            "سيتم إرسال القالب إلى عدد: " & dt.Rows.Count.ToString() & " عميل." & vbCrLf &
            "المجموعة: " & groupName & vbCrLf & vbCrLf &
            "هل تريد المتابعة؟"
        )

        If confirm <> DialogResult.Yes Then
            Exit Sub
        End If

        ' Cancel is disabled as well, so the form cannot be closed through DoEvents while the loop
        ' is still sending.
        btnSendGroup.Enabled = False
        btnSend.Enabled = False
        btnCancel.Enabled = False

        Dim acceptedCount As Integer = 0
        Dim failedCount As Integer = 0
        Dim processedCount As Integer = 0
        Dim totalCount As Integer = dt.Rows.Count
        Dim lastFailedResult As String = ""

        ' Maximum equals the row count, so each processed contact advances the bar by one step.
        prgSendGroup.Minimum = 0
        prgSendGroup.Maximum = totalCount
        prgSendGroup.Value = 0
        prgSendGroup.Visible = True

        Try
            For Each row As DataRow In dt.Rows
                processedCount += 1

                ' Each stored number goes through the same normalisation as the single send before
                ' it is sent and logged.
                Dim phoneNumber As String = NormalizePhone(row("PhoneNumber").ToString())

                lblResult.Text =
                    "جاري الإرسال " &
                    processedCount.ToString() &
                    " من " &
                    totalCount.ToString() &
                    " إلى: " &
                    phoneNumber
                ' Lets the status label repaint before the blocking HTTP call for this contact.
                Application.DoEvents()

                Dim result As String = SendWhatsAppTemplateMessage(phoneNumber, templateName, languageCode)

                If IsWhatsAppAccepted(result) Then
                    Dim messageID As String = ExtractMessageID(result)

                    SaveMessageLog(
                        phoneNumber:=phoneNumber,
                        templateName:=templateName,
                        languageCode:=languageCode,
                        messageID:=messageID,
                        messageStatus:="accepted",
                        metaResponse:=result
                    )

                    acceptedCount += 1
                Else
                    SaveMessageLog(
                        phoneNumber:=phoneNumber,
                        templateName:=templateName,
                        languageCode:=languageCode,
                        messageID:="",
                        messageStatus:="failed",
                        metaResponse:=result
                    )

                    failedCount += 1
                    ' Only the most recent failure body is kept; it becomes the technical detail
                    ' of the summary dialog.
                    lastFailedResult = result
                End If

                ' The guard keeps Value from passing Maximum, which the ProgressBar would reject
                ' with an exception.
                If prgSendGroup.Value < prgSendGroup.Maximum Then
                    prgSendGroup.Value += 1
                End If

                Application.DoEvents()

                ' Pauses 700 ms between contacts while blocking the UI thread, so 100 contacts add
                ' at least 70 seconds on top of the request time.
                System.Threading.Thread.Sleep(700)
            Next

            lblResult.Text = "انتهى الإرسال الجماعي - تم: " & acceptedCount.ToString() & " / فشل: " & failedCount.ToString()

            ' Shows a full bar when the loop ends; with totalCount at zero the method would
            ' already have returned earlier.
            If prgSendGroup.Maximum > 0 Then
                prgSendGroup.Value = prgSendGroup.Maximum
            End If

            ' Three outcomes: no failures gives success, a mix gives a warning with the last error
            ' body, and no accepted sends gives an error.
            If failedCount = 0 Then
                ShowSendResult(
                    "تم قبول الإرسال الجماعي",
                    "تم قبول جميع طلبات الإرسال من واتساب بنجاح." & vbCrLf &
                    "عدد الرسائل المقبولة: " & acceptedCount.ToString() & vbCrLf &
                    "الحالة: في انتظار التسليم.",
                    "تم القبول: " & acceptedCount.ToString() & vbCrLf &
                    "فشل: " & failedCount.ToString(),
                    FrmSendResult.SendResultType.Success
                )
            ElseIf acceptedCount > 0 Then
                ShowSendResult(
                    "اكتمل الإرسال مع وجود أخطاء",
                    "تم قبول بعض الرسائل وفشل بعضها." & vbCrLf &
                    "تم القبول: " & acceptedCount.ToString() & vbCrLf &
                    "فشل: " & failedCount.ToString(),
                    lastFailedResult,
                    FrmSendResult.SendResultType.Warning
                )
            Else
                ShowSendResult(
                    "فشل الإرسال الجماعي",
                    "لم يتم قبول أي رسالة من واتساب." & vbCrLf &
                    "عدد الرسائل الفاشلة: " & failedCount.ToString(),
                    lastFailedResult,
                    FrmSendResult.SendResultType.Error
                )
            End If

        Catch ex As Exception
            lblResult.Text = "حدث خطأ أثناء الإرسال الجماعي"

            ShowSendResult(
                "خطأ أثناء الإرسال الجماعي",
                "حدث خطأ غير متوقع أثناء الإرسال الجماعي." & vbCrLf &
                "راجع التفاصيل التقنية لمعرفة السبب.",
                ex.Message,
                FrmSendResult.SendResultType.Error
            )
        Finally
            ' Runs after success or an exception, restoring all three buttons and hiding the
            ' progress bar again for the next send.
            btnSendGroup.Enabled = True
            btnSend.Enabled = True
            btnCancel.Enabled = True
            prgSendGroup.Value = 0
            prgSendGroup.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns the contacts that can receive a group send; on a query error it shows the message
    ''' and returns an empty table, which the caller reports as an empty group.
    ''' </summary>
    Private Function GetContactsByGroup(groupName As String) As DataTable
        Dim dt As New DataTable()

        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()

                ' The group name is passed as a parameter and matched exactly, so it must equal
                ' the stored GroupName apart from the trimming done by the caller.
                Dim query As String = "SELECT ContactID, FullName, PhoneNumber, GroupName, ServerStudentId " &
                                      "FROM WhatsAppContacts " &
                                      "WHERE ISNULL(IsActive, 1) = 1 " &
                                      "AND ISNULL(IsSynced, 0) = 1 " &
                                      "AND ISNULL(ServerStudentId, 0) > 0 " &
                                      "AND HasOptIn = 1 " &
                                      "AND GroupName = @GroupName " &
                                      "AND PhoneNumber IS NOT NULL AND LTRIM(RTRIM(PhoneNumber)) <> '' " &
                                      "ORDER BY FullName"


                Using cmd As New SqlCommand(query, conn)
                    cmd.Parameters.AddWithValue("@GroupName", groupName)

                    Using adapter As New SqlDataAdapter(cmd)
                        adapter.Fill(dt)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            AppMsg.Error("خطأ في جلب طلاب المجموعة المتزامنين:" & vbCrLf & ex.Message)
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Uses the containing form as the dialog owner when this form is hosted inside another,
    ''' otherwise this form itself.
    ''' </summary>
    Private Sub ShowSendResult(resultTitle As String, resultMessage As String, resultDetails As String, resultType As FrmSendResult.SendResultType)
        Dim owner As Form = Me.ParentForm

        If owner Is Nothing Then
            owner = Me
        End If

        FrmSendResult.ShowResult(owner, resultTitle, resultMessage, resultDetails, resultType)
    End Sub
    ''' <summary>
    ''' Treats the send as accepted when the text contains any of three quoted markers; the locally
    ''' produced failure texts contain none of them, so they count as failures.
    ''' </summary>
    Private Function IsWhatsAppAccepted(result As String) As Boolean
        If result Is Nothing Then Return False

        Return result.Contains("""messages""") OrElse
               result.Contains("""wamid""") OrElse
               result.Contains("""message_status"":""accepted""")
    End Function
    ''' <summary>
    ''' Picks a short Arabic title by lower-cased substring tests in a fixed order, with the first
    ''' match winning; the locally produced missing-token text also contains "access token" and gets
    ''' the token title.
    ''' </summary>
    Private Function GetSendErrorTitle(result As String) As String
        If result Is Nothing Then Return "فشل الإرسال"

        Dim lowerResult As String = result.ToLower()

        If lowerResult.Contains("template name does not exist") Then
            Return "خطأ في القالب"
        ElseIf lowerResult.Contains("access token") OrElse lowerResult.Contains("error validating access token") Then
            Return "خطأ في التوكن"
        ElseIf lowerResult.Contains("unsupported post request") Then
            Return "خطأ في Phone Number ID"
        ElseIf lowerResult.Contains("recipient") OrElse lowerResult.Contains("phone number") Then
            Return "خطأ في رقم المستلم"
        End If

        Return "فشل الإرسال"
    End Function

    ''' <summary>
    ''' Uses the same tests in the same order as GetSendErrorTitle, so the title and message always
    ''' describe the same cause; changing one list means changing both.
    ''' </summary>
    Private Function GetSendErrorMessage(result As String) As String
        If result Is Nothing Then
            Return "لم يتم الإرسال." & vbCrLf &
                   "راجع التفاصيل التقنية لمعرفة السبب."
        End If

        Dim lowerResult As String = result.ToLower()

        If lowerResult.Contains("template name does not exist") Then
            Return "لم يتم الإرسال." & vbCrLf &
                   "اسم القالب أو كود اللغة غير صحيح." & vbCrLf &
                   "تأكد من اسم القالب الرسمي في Meta."
        ElseIf lowerResult.Contains("access token") OrElse lowerResult.Contains("error validating access token") Then
            Return "لم يتم الإرسال." & vbCrLf &
                   "Access Token غير صالح أو انتهت صلاحيته." & vbCrLf &
                   "يرجى تحديث التوكن من شاشة الإعدادات."
        ElseIf lowerResult.Contains("unsupported post request") Then
            Return "لم يتم الإرسال." & vbCrLf &
                   "Phone Number ID غير صحيح أو لا يملك صلاحية الإرسال."
        ElseIf lowerResult.Contains("recipient") OrElse lowerResult.Contains("phone number") Then
            Return "لم يتم الإرسال." & vbCrLf &
                   "تأكد من رقم المستلم وصيغة الرقم." & vbCrLf &
                   "الصيغة الصحيحة مثل: 9665xxxxxxxx"
        End If

        ' Generic text for any failure that matches none of the known phrases, including local
        ' connection errors.
        Return "لم يتم إرسال الرسالة." & vbCrLf &
               "راجع التفاصيل التقنية لمعرفة سبب المشكلة."
    End Function
End Class
