' Builds and drives the WhatsApp settings page and the status-bar clock, and handles the template
' and contact actions wired to this form. UpdateStatusBar runs on every clock tick and formats the
' date and time from stored settings. ShowSettings builds the settings card in code, creates the
' text boxes that LoadWhatsAppSettingsToScreen and btnSaveSettings_Click read and write, and
' probes the local WhatsApp Web service once. The template buttons open FrmTemplateEditor or call
' DbHelper, then reload the list with ShowTemplates. Contacts are soft-deleted by DeleteContact,
' and GetContactsTable returns only rows whose IsActive is null or 1.
Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    Private Sub UpdateStatusBar()

        lblStatusUser.Text = "المستخدم: " & Environment.UserName

        ' Each flag is on only when GetSystemSetting returns exactly "1"; any other stored value
        ' turns that part off.
        Dim showHijri As Boolean = (GetSystemSetting("ShowHijriDate", "1") = "1")
        Dim showGregorian As Boolean = (GetSystemSetting("ShowGregorianDate", "1") = "1")
        Dim useEnglishNumbers As Boolean = (GetSystemSetting("UseEnglishNumbers", "1") = "1")

        Dim dateParts As New List(Of String)

        If showHijri Then
            ' UmAlQuraCalendar throws ArgumentOutOfRangeException for dates outside its supported
            ' range, so the Hijri part relies on the system clock being within it.
            Dim umAlQura As New System.Globalization.UmAlQuraCalendar()
            Dim now As DateTime = DateTime.Now
            Dim hijriText As String =
            umAlQura.GetYear(now).ToString("0000") & "/" &
            umAlQura.GetMonth(now).ToString("00") & "/" &
            umAlQura.GetDayOfMonth(now).ToString("00")

            dateParts.Add("هجري: " & hijriText)
        End If

        If showGregorian Then
            dateParts.Add("ميلادي: " & DateTime.Now.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture))
        End If

        ' When both date formats are switched off, a bare Gregorian date with no prefix is shown,
        ' so the date label is never empty.
        If dateParts.Count = 0 Then
            dateParts.Add(DateTime.Now.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture))
        End If

        ' With both formats on, the result looks like "هجري: 1446/01/05   |   ميلادي: 2024/07/11",
        ' joined by a spaced bar.
        Dim dateText As String = String.Join("   |   ", dateParts.ToArray())
        ' The invariant culture keeps the 12-hour time and the AM/PM marker in Latin form whatever
        ' the Windows locale is.
        Dim timeText As String = DateTime.Now.ToString("hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture)

        ' Digit conversion runs after joining and formatting, so it only swaps the digits. The
        ' Arabic prefixes contain no ASCII digits, and "AM"/"PM" stay in Latin letters.
        If Not useEnglishNumbers Then
            dateText = ConvertToArabicDigits(dateText)
            timeText = ConvertToArabicDigits(timeText)
        End If

        lblStatusDate.Text = "التاريخ: " & dateText
        lblStatusTime.Text = "الوقت: " & timeText

    End Sub

    ''' <summary>
    ''' Maps each ASCII digit to the character at the same index in the second string, so the two
    ''' strings must stay aligned index for index. For example, "10:05" becomes "١٠:٠٥". Null or
    ''' empty input is returned unchanged.
    ''' </summary>
    Private Function ConvertToArabicDigits(ByVal textValue As String) As String
        If String.IsNullOrEmpty(textValue) Then Return textValue

        Dim englishDigits As String = "0123456789"
        Dim arabicDigits As String = "٠١٢٣٤٥٦٧٨٩"

        For i As Integer = 0 To 9
            textValue = textValue.Replace(englishDigits(i), arabicDigits(i))
        Next

        Return textValue
    End Function

    ''' <summary>
    ''' Recomputes the whole status bar on each tick, so a changed display setting shows up on the
    ''' next tick without a restart.
    ''' </summary>
    Private Sub tmrClock_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrClock.Tick
        UpdateStatusBar()
    End Sub


    Private Sub ShowSettings()
        ' SuspendLayout here and ResumeLayout at the end batch the many child additions into a
        ' single layout pass.
        Dim pnlBase As Panel = CreatePageContainer("إعدادات واتساب", "إعداد WhatsApp Cloud API وربط جهاز WhatsApp Web")
        pnlBase.SuspendLayout()

        Dim pnlWhatsAppSettings As New Panel With {
        .Name = "pnlWhatsAppSettingsCard",
        .Left = 35,
        .Top = 125,
        .Width = pnlBase.Width - 70,
        .Height = 430,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
        .BackColor = Color.White
    }

        ' A Region is fixed to the size it was built for, so it is rebuilt on every resize;
        ' otherwise the anchored card would stay clipped to its first width.
        AddHandler pnlWhatsAppSettings.Resize, Sub()
                                                   SetRoundedRegion(pnlWhatsAppSettings, 14)
                                               End Sub

        SetRoundedRegion(pnlWhatsAppSettings, 14)

        Dim accent As New Panel With {
        .Dock = DockStyle.Right,
        .Width = 6,
        .BackColor = Color.FromArgb(0, 150, 136)
    }
        pnlWhatsAppSettings.Controls.Add(accent)

        Dim lblCloudTitle As New Label With {
        .Text = "WhatsApp Cloud API",
        .Font = New Font("Cairo", 12, FontStyle.Bold),
        .ForeColor = Color.FromArgb(11, 42, 92),
        .TextAlign = ContentAlignment.MiddleRight
    }
        lblCloudTitle.SetBounds(pnlWhatsAppSettings.Width - 300, 16, 250, 34)
        lblCloudTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlWhatsAppSettings.Controls.Add(lblCloudTitle)

        Dim leftX As Integer = 520
        Dim boxH As Integer = 34
        Dim labelW As Integer = 180
        ' Despite their names, boxW is used as the text-box X position and leftX as the text-box
        ' width. With a card 1000 px wide, boxW = 1000 - 520 - 180 - 55 = 245, so the boxes span
        ' 245 to 765 and the labels span 780 to 960.
        Dim boxW As Integer = pnlWhatsAppSettings.Width - leftX - labelW - 55
        Dim startY As Integer = 58
        Dim gapY As Integer = 57

        Dim lblPhoneNumberID As New Label With {
        .Text = "Phone Number ID",
        .Font = New Font("Cairo", 9.5, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleRight
    }
        ' Each label sits 15 px right of its box, on the same row. Rows start at startY and step
        ' by gapY: 58, 115, 172 and 229. Boxes are offset 2 px lower.
        lblPhoneNumberID.SetBounds(boxW + leftX + 15, startY, labelW, boxH)

        ' These text boxes are form-level fields, so the load and save methods below work only
        ' after ShowSettings has created them.
        txtPhoneNumberID = New TextBox With {
        .Font = New Font("Cairo", 9.5),
        .TextAlign = HorizontalAlignment.Left,
        .BorderStyle = BorderStyle.FixedSingle
    }
        txtPhoneNumberID.SetBounds(boxW, startY + 2, leftX, boxH)

        Dim lblBusinessAccountID As New Label With {
        .Text = "Business Account ID",
        .Font = New Font("Cairo", 9.5, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleRight
    }
        lblBusinessAccountID.SetBounds(boxW + leftX + 15, startY + gapY, labelW, boxH)

        txtBusinessAccountID = New TextBox With {
        .Font = New Font("Cairo", 9.5),
        .TextAlign = HorizontalAlignment.Left,
        .BorderStyle = BorderStyle.FixedSingle
    }
        txtBusinessAccountID.SetBounds(boxW, startY + gapY + 2, leftX, boxH)

        Dim lblAccessToken As New Label With {
        .Text = "Access Token",
        .Font = New Font("Cairo", 9.5, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleRight
    }
        lblAccessToken.SetBounds(boxW + leftX + 15, startY + gapY * 2, labelW, boxH)

        ' The token is masked on screen only; the Text property still holds the full value for
        ' saving.
        txtAccessToken = New TextBox With {
        .Font = New Font("Cairo", 9.5),
        .TextAlign = HorizontalAlignment.Left,
        .PasswordChar = "*"c,
        .BorderStyle = BorderStyle.FixedSingle
    }
        txtAccessToken.SetBounds(boxW, startY + gapY * 2 + 2, leftX, boxH)

        Dim lblApiUrl As New Label With {
        .Text = "API URL",
        .Font = New Font("Cairo", 9.5, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleRight
    }
        lblApiUrl.SetBounds(boxW + leftX + 15, startY + gapY * 3, labelW, boxH)

        txtApiUrl = New TextBox With {
        .Font = New Font("Cairo", 9.5),
        .TextAlign = HorizontalAlignment.Left,
        .BorderStyle = BorderStyle.FixedSingle,
        .Text = "https://graph.facebook.com/v19.0"
    }
        txtApiUrl.SetBounds(boxW, startY + gapY * 3 + 2, leftX, boxH)

        pnlWhatsAppSettings.Controls.Add(lblPhoneNumberID)
        pnlWhatsAppSettings.Controls.Add(txtPhoneNumberID)
        pnlWhatsAppSettings.Controls.Add(lblBusinessAccountID)
        pnlWhatsAppSettings.Controls.Add(txtBusinessAccountID)
        pnlWhatsAppSettings.Controls.Add(lblAccessToken)
        pnlWhatsAppSettings.Controls.Add(txtAccessToken)
        pnlWhatsAppSettings.Controls.Add(lblApiUrl)
        pnlWhatsAppSettings.Controls.Add(txtApiUrl)

        ' Placed at Y 290, just below the last input row, which ends at 229 + 34 = 263.
        Dim sepSettings As New Panel With {
        .Left = 35,
        .Top = 290,
        .Width = pnlWhatsAppSettings.Width - 75,
        .Height = 1,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
        .BackColor = Color.FromArgb(225, 230, 235)
    }
        pnlWhatsAppSettings.Controls.Add(sepSettings)

        Dim lblWhatsAppWebTitle As New Label With {
        .Text = "WhatsApp Web",
        .Font = New Font("Cairo", 11, FontStyle.Bold),
        .ForeColor = Color.FromArgb(11, 42, 92),
        .TextAlign = ContentAlignment.MiddleRight
    }
        ' The title and the panels inside the card are right-anchored and positioned from the
        ' current card width, so they stay aligned to the right edge as the card resizes.
        lblWhatsAppWebTitle.SetBounds(pnlWhatsAppSettings.Width - 280, 305, 230, 34)
        lblWhatsAppWebTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlWhatsAppSettings.Controls.Add(lblWhatsAppWebTitle)

        ' Named controls here and below can be found by Name elsewhere; their bounds are computed
        ' from this panel's width at creation time.
        Dim pnlWhatsAppWeb As New Panel With {
           .Name = "pnlWhatsAppWeb",
           .Left = 35,
           .Top = 342,
           .Width = pnlWhatsAppSettings.Width - 75,
           .Height = 68,
           .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
           .BackColor = Color.FromArgb(249, 251, 253)
       }

        AddHandler pnlWhatsAppWeb.Resize, Sub()
                                              SetRoundedRegion(pnlWhatsAppWeb, 10)
                                          End Sub

        SetRoundedRegion(pnlWhatsAppWeb, 10)
        pnlWhatsAppSettings.Controls.Add(pnlWhatsAppWeb)

        Dim lblWhatsAppWebStatus As New Label With {
           .Name = "lblWhatsAppWebStatus",
           .Text = "● " & "جاري فحص الاتصال...",
           .Font = New Font("Cairo", 9.5, FontStyle.Bold),
           .TextAlign = ContentAlignment.MiddleRight,
           .ForeColor = Color.FromArgb(110, 110, 110)
       }

        ' The status starts as a neutral grey "checking" text and is replaced by
        ' UpdateWhatsAppWebStatus before the page is laid out.
        lblWhatsAppWebStatus.SetBounds(pnlWhatsAppWeb.Width - 420, 12, 370, 26)
        lblWhatsAppWebStatus.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlWhatsAppWeb.Controls.Add(lblWhatsAppWebStatus)

        Dim lblQuestionnaireInfo As New Label With {
           .Text = "أضف جهاز واتساب لتمكين الإرسال من داخل منصة DRAVOVO.",
           .Font = New Font("Cairo", 8.5),
           .ForeColor = Color.FromArgb(110, 120, 135),
           .TextAlign = ContentAlignment.MiddleRight
       }

        lblQuestionnaireInfo.SetBounds(pnlWhatsAppWeb.Width - 570, 37, 520, 22)
        lblQuestionnaireInfo.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlWhatsAppWeb.Controls.Add(lblQuestionnaireInfo)

        Dim btnWhatsAppWebDevice As New Button With {
           .Name = "btnWhatsAppWebDevice",
           .Text = "إضافة / إدارة جهاز",
           .Font = New Font("Cairo", 9, FontStyle.Bold)
       }

        btnWhatsAppWebDevice.SetBounds(20, 14, 185, 40)
        btnWhatsAppWebDevice.BackColor = Color.White
        btnWhatsAppWebDevice.ForeColor = Color.FromArgb(15, 115, 205)
        btnWhatsAppWebDevice.FlatStyle = FlatStyle.Flat
        btnWhatsAppWebDevice.FlatAppearance.BorderColor = Color.FromArgb(15, 135, 230)
        btnWhatsAppWebDevice.FlatAppearance.BorderSize = 1

        AddHandler btnWhatsAppWebDevice.Resize, Sub()
                                                    SetRoundedRegion(btnWhatsAppWebDevice, 8)
                                                End Sub

        SetRoundedRegion(btnWhatsAppWebDevice, 8)

        AddHandler btnWhatsAppWebDevice.Click, Sub()
                                               End Sub

        pnlWhatsAppWeb.Controls.Add(btnWhatsAppWebDevice)

        pnlBase.Controls.Add(pnlWhatsAppSettings)

        ' The action row sits 76 px above the bottom of the page container. Save is placed 35 px
        ' from the right edge, and Test sits one button width plus a 12 px gap to its left.
        Dim ActionButtonY As Integer = pnlBase.Height - 76
        Dim actionBtnH As Integer = 42
        Dim actionBtnW1 As Integer = 155
        Dim actionBtnW2 As Integer = 12

        Dim btnSaveSettings As New Button With {
    .Name = "btnSaveSettings",
    .Text = "حفظ الإعدادات"
}
        btnSaveSettings.SetBounds(pnlBase.Width - actionBtnW1 - 35, ActionButtonY, actionBtnW1, actionBtnH)
        btnSaveSettings.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        StyleActionButton(btnSaveSettings, Color.FromArgb(0, 155, 92))
        AddHandler btnSaveSettings.Click, AddressOf btnSaveSettings_Click

        Dim btnTestWhatsApp As New Button With {
    .Name = "btnTestWhatsApp",
    .Text = "اختبار Cloud API"
}
        btnTestWhatsApp.SetBounds(btnSaveSettings.Left - actionBtnW1 - actionBtnW2, ActionButtonY, actionBtnW1, actionBtnH)
        btnTestWhatsApp.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        StyleActionButton(btnTestWhatsApp, Color.FromArgb(0, 130, 170))
        AddHandler btnTestWhatsApp.Click, AddressOf btnTestWhatsApp_Click

        Dim btnBackWhatsAppSettings As New Button With {
    .Name = "btnBackWhatsAppSettings",
    .Text = "↩"
}
        btnBackWhatsAppSettings.SetBounds(35, ActionButtonY, 48, actionBtnH)
        btnBackWhatsAppSettings.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        ApplyStandardBackButtonStyle(btnBackWhatsAppSettings)
        AddHandler btnBackWhatsAppSettings.Click, AddressOf btnBackToDashboard_Click

        pnlBase.Controls.Add(btnSaveSettings)
        pnlBase.Controls.Add(btnTestWhatsApp)
        pnlBase.Controls.Add(btnBackWhatsAppSettings)

        ' Brought to front so the bottom-anchored buttons draw above the card if a small window
        ' makes them overlap.
        btnSaveSettings.BringToFront()
        btnTestWhatsApp.BringToFront()
        btnBackWhatsAppSettings.BringToFront()

        ' Must run after the text boxes exist: it writes into those fields and would fail on null
        ' controls if called earlier.
        LoadWhatsAppSettingsToScreen()
        ' The probe is synchronous, so showing the page can wait up to the request's 2500 ms
        ' timeout when the local service does not answer.
        UpdateWhatsAppWebStatus(lblWhatsAppWebStatus)

        pnlBase.ResumeLayout()
    End Sub


    ''' <summary>
    ''' Clips a control to a rounded rectangle by joining four quarter arcs of diameter 2 × radius.
    ''' With radius 14 on a 700×430 panel, the arc boxes sit at (0,0), (672,0), (672,402) and
    ''' (0,402). Controls with zero size are skipped, because the arcs would have negative offsets.
    ''' </summary>
    Private Sub SetRoundedRegion(ByVal ctrl As Control, ByVal radius As Integer)

        If ctrl Is Nothing Then Return
        If ctrl.Width <= 0 OrElse ctrl.Height <= 0 Then Return

        Dim d As Integer = radius * 2
        Dim path As New GraphicsPath()

        path.StartFigure()

        path.AddArc(0, 0, d, d, 180, 90)
        path.AddArc(ctrl.Width - d, 0, d, d, 270, 90)
        path.AddArc(ctrl.Width - d, ctrl.Height - d, d, d, 0, 90)
        path.AddArc(0, ctrl.Height - d, d, d, 90, 90)

        path.CloseFigure()

        ' The old region is disposed before it is replaced, because this runs on every resize and
        ' would otherwise leave GDI objects behind.
        If ctrl.Region IsNot Nothing Then
            ctrl.Region.Dispose()
        End If

        ctrl.Region = New Region(path)
        ' Region copies the path data when it is built, so the path can be disposed right away.
        path.Dispose()
    End Sub

    Private Sub UpdateWhatsAppWebStatus(lblStatus As Label)
        Try
            ' Asks a local HTTP service for its state and maps the reply to one of three labels;
            ' the status endpoint is hard-coded here.
            Dim request = DirectCast(System.Net.WebRequest.Create("http://localhost:7078/api/status"), System.Net.HttpWebRequest)
            request.Method = "GET"
            request.Timeout = 2500

            Using response As System.Net.HttpWebResponse = DirectCast(request.GetResponse(), System.Net.HttpWebResponse)
                Using reader As New IO.StreamReader(response.GetResponseStream())
                    Dim text As String = reader.ReadToEnd()

                    ' Matches raw JSON text instead of parsing it, so the keys must appear exactly
                    ' with no spaces around the colon. "connected" is tested first and wins when
                    ' both flags are true.
                    If text.Contains("""connected"":true") Then
                        lblStatus.Text = "● متصل"
                        lblStatus.ForeColor = Color.FromArgb(0, 145, 100)
                    ElseIf text.Contains("""qrRequired"":true") Then
                        lblStatus.Text = "● يحتاج ربط جهاز"
                        lblStatus.ForeColor = Color.FromArgb(220, 140, 0)
                    Else
                        lblStatus.Text = "● غير متصل"
                        lblStatus.ForeColor = Color.Firebrick
                    End If
                End Using
            End Using
        Catch
            lblStatus.Text = "● خدمة واتساب غير مشغلة"
            lblStatus.ForeColor = Color.Firebrick
        End Try
    End Sub

    Private Sub btnTestWhatsApp_Click(sender As Object, e As EventArgs)
        ' InputBox returns an empty string when the user cancels, so cancelling at either of the
        ' first two prompts ends the test.
        Dim testPhone As String = InputBox("أدخل رقم الجوال للتجربة بصيغة 05 أو 9665", "اختبار إرسال واتساب")

        If testPhone.Trim() = "" Then Exit Sub

        Dim templateName As String = InputBox("أدخل اسم القالب الرسمي المعتمد في واتساب", "اسم القالب")

        If templateName.Trim() = "" Then Exit Sub

        Dim languageCode As String = InputBox("أدخل كود اللغة", "اللغة", "en_US")

        If languageCode.Trim() = "" Then
            languageCode = "en_US"
        End If

        ' The raw typed number is sent as entered; NormalizeSaudiPhone below is used only to show
        ' the recipient in the result dialog.
        Dim apiResponse As String = DbHelper.SendWhatsAppTemplateMessage(testPhone, templateName, languageCode)

        ' The response is classified by substring, in order. Success is checked first, so a body
        ' containing "messages" counts as accepted even if it also mentions an error phrase.
        If apiResponse.Contains("""message_status"":""accepted""") OrElse
   apiResponse.Contains("""messages""") Then

            FrmSendResult.ShowResult(Me, "تم قبول طلب الإرسال",
        "تم قبول طلب الإرسال من واتساب بنجاح." & vbCrLf &
        "الحالة الحالية: في انتظار التسليم." & vbCrLf &
        "رقم المستلم: " & NormalizeSaudiPhone(testPhone),
        apiResponse,
        FrmSendResult.SendResultType.Success)

        ElseIf apiResponse.Contains("Template name does not exist") Then

            FrmSendResult.ShowResult(Me, "خطأ في القالب",
        "لم يتم الإرسال." & vbCrLf &
        "اسم القالب أو كود اللغة غير صحيح." & vbCrLf &
        "تأكد من اسم القالب الرسمي في Meta.",
        apiResponse,
        FrmSendResult.SendResultType.Warning)

        ElseIf apiResponse.Contains("Error validating access token") OrElse
       apiResponse.ToLower().Contains("access token") Then

            FrmSendResult.ShowResult(Me, "خطأ في التوكن",
        "لم يتم الإرسال." & vbCrLf &
        "التوكن غير صالح أو انتهت صلاحيته." & vbCrLf &
        "يرجى تحديث Access Token من الإعدادات.",
        apiResponse,
        FrmSendResult.SendResultType.Error)

        Else

            FrmSendResult.ShowResult(Me, "فشل الإرسال",
        "لم يتم إرسال الرسالة." & vbCrLf &
        "راجع التفاصيل التقنية لمعرفة سبب المشكلة.",
        apiResponse,
        FrmSendResult.SendResultType.Error)

        End If

    End Sub

    ''' <summary>
    ''' Strips "+", spaces and dashes, then turns a leading local "05" into the 966 country prefix
    ''' by dropping the 0. For example, "05 1234 5678" becomes "0512345678", then "966512345678".
    ''' Numbers already starting with 966 pass through unchanged.
    ''' </summary>
    Private Function NormalizeSaudiPhone(phone As String) As String
        Dim p As String = phone.Trim()

        p = p.Replace("+", "")
        p = p.Replace(" ", "")
        p = p.Replace("-", "")

        If p.StartsWith("05") Then
            p = "966" & p.Substring(1)
        End If

        Return p
    End Function

    Private Sub LoadWhatsAppSettingsToScreen()
        Dim dt = DbHelper.GetWhatsAppSettings()

        ' With no stored row, the boxes keep their defaults, including the prefilled API URL.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Exit Sub

        ' Only the first row is used, and all four column names must exist in the returned table
        ' or the indexer throws.
        Dim row = dt.Rows(0)

        txtPhoneNumberID.Text = row("PhoneNumberID").ToString()
        txtBusinessAccountID.Text = row("BusinessAccountID").ToString()
        txtAccessToken.Text = row("AccessToken").ToString()
        txtApiUrl.Text = row("ApiUrl").ToString()
    End Sub

    Private Sub btnSaveSettings_Click(sender As Object, e As EventArgs)
        ' Phone Number ID and token are required; Business Account ID may be saved empty.
        If txtPhoneNumberID.Text.Trim() = "" Then
            AppMsg.Warning("فضلاً أدخل Phone Number ID")
            txtPhoneNumberID.Focus()
            Exit Sub
        End If

        If txtAccessToken.Text.Trim() = "" Then
            AppMsg.Warning("فضلاً أدخل Access Token")
            txtAccessToken.Focus()
            Exit Sub
        End If

        ' A blank URL is refilled with the default before saving, so an empty URL is never stored
        ' from this screen.
        If txtApiUrl.Text.Trim() = "" Then
            txtApiUrl.Text = "https://graph.facebook.com/v19.0"
        End If

        Dim saved As Boolean = DbHelper.SaveWhatsAppSettings(
        txtPhoneNumberID.Text.Trim(),
        txtBusinessAccountID.Text.Trim(),
        txtAccessToken.Text.Trim(),
        txtApiUrl.Text.Trim()
    )

        ' Only success is reported here; on failure the method just returns without a message of
        ' its own.
        If saved Then
            AppMsg.Success("تم حفظ إعدادات واتساب بنجاح")
        End If
    End Sub

    Private Sub btnAddTemplate_Click(sender As Object, e As EventArgs)
        ' The Using block disposes the modal editor, and the template list reloads only when the
        ' editor closes with OK.
        Using editor As New FrmTemplateEditor()
            If editor.ShowDialog(Me) = DialogResult.OK Then
                ShowTemplates()
            End If
        End Using
    End Sub

    Private Sub btnEditTemplate_Click(sender As Object, e As EventArgs)
        If dgvTemplatesMain Is Nothing Then
            AppMsg.Warning("جدول القوالب غير جاهز")
            Return
        End If

        If dgvTemplatesMain.CurrentRow Is Nothing Then
            AppMsg.Warning("فضلاً اختر القالب المراد تعديله")
            Return
        End If

        ' The grid's placeholder new row has no template, so it is ignored without a warning.
        If dgvTemplatesMain.CurrentRow.IsNewRow Then
            Return
        End If

        Try
            Dim templateId As Integer = Convert.ToInt32(dgvTemplatesMain.CurrentRow.Cells("TemplateID").Value)

            Dim templateName As String = ""
            Dim displayName As String = ""
            Dim messageBody As String = ""
            Dim languageCode As String = ""
            Dim isApproved As Boolean = False

            ' DBNull cells become empty strings so the editor always receives non-null text.
            If Not IsDBNull(dgvTemplatesMain.CurrentRow.Cells("TemplateName").Value) Then
                templateName = dgvTemplatesMain.CurrentRow.Cells("TemplateName").Value.ToString()
            End If

            If Not IsDBNull(dgvTemplatesMain.CurrentRow.Cells("DisplayName").Value) Then
                displayName = dgvTemplatesMain.CurrentRow.Cells("DisplayName").Value.ToString()
            End If

            If Not IsDBNull(dgvTemplatesMain.CurrentRow.Cells("MessageBody").Value) Then
                messageBody = dgvTemplatesMain.CurrentRow.Cells("MessageBody").Value.ToString()
            End If

            If Not IsDBNull(dgvTemplatesMain.CurrentRow.Cells("LanguageCode").Value) Then
                languageCode = dgvTemplatesMain.CurrentRow.Cells("LanguageCode").Value.ToString()
            End If

            ' IsApproved is optional: when the grid has no such column, or the cell is null, the
            ' template is passed as not approved.
            If dgvTemplatesMain.Columns.Contains("IsApproved") Then
                If Not IsDBNull(dgvTemplatesMain.CurrentRow.Cells("IsApproved").Value) Then
                    isApproved = Convert.ToBoolean(dgvTemplatesMain.CurrentRow.Cells("IsApproved").Value)
                End If
            End If

            Using editor As New FrmTemplateEditor()
                editor.LoadTemplateForEdit(
                templateId,
                templateName,
                displayName,
                messageBody,
                languageCode,
                isApproved
            )

                If editor.ShowDialog(Me) = DialogResult.OK Then
                    ShowTemplates()
                End If
            End Using

        Catch ex As Exception
            AppMsg.Error("حدث خطأ أثناء فتح تعديل القالب:" & vbCrLf & ex.Message)
        End Try
    End Sub


    Private Sub btnDeleteTemplate_Click(sender As Object, e As EventArgs)
        If dgvTemplatesMain Is Nothing OrElse dgvTemplatesMain.CurrentRow Is Nothing Then
            AppMsg.Warning("فضلاً اختر القالب المراد حذفه")
            Exit Sub
        End If

        Dim TemplateID As Integer = Convert.ToInt32(dgvTemplatesMain.CurrentRow.Cells("TemplateID").Value)
        Dim templateText As String = ""

        ' DisplayName is preferred over TemplateName for the confirmation text; when neither
        ' column exists, the prompt shows no name.
        If dgvTemplatesMain.Columns.Contains("DisplayName") Then
            templateText = dgvTemplatesMain.CurrentRow.Cells("DisplayName").Value.ToString()
        ElseIf dgvTemplatesMain.Columns.Contains("TemplateName") Then
            templateText = dgvTemplatesMain.CurrentRow.Cells("TemplateName").Value.ToString()
        End If

        Dim result As DialogResult = AppMsg.Confirm("هل تريد حذف القالب التالي؟" & vbCrLf & templateText)
        ' The template is deleted only on an explicit Yes, and the list reloads only when DbHelper
        ' reports success.
        If result = DialogResult.Yes Then
            If DbHelper.DeleteTemplate(TemplateID) Then
                AppMsg.Success("تم حذف القالب بنجاح")
                ShowTemplates()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Soft delete: the row stays in WhatsAppContacts with IsActive set to 0, which
    ''' GetContactsTable then filters out. True means the statement ran, not that a matching
    ''' ContactID existed.
    ''' </summary>
    Private Function DeleteContact(ByVal contactID As Integer) As Boolean
        Try
            Using conn As New SqlClient.SqlConnection(ConnectionString)
                conn.Open()
                Dim sql As String = "UPDATE WhatsAppContacts SET IsActive = 0 WHERE ContactID = @ContactID"

                Using cmd As New SqlClient.SqlCommand(sql, conn)
                    ' The ID is passed as a parameter rather than joined into the SQL text.
                    cmd.Parameters.AddWithValue("@ContactID", contactID)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            Return True

        Catch ex As Exception
            AppMsg.Error("خطأ في حذف الطالب:" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    Private Sub btnRefreshTemplates_Click(sender As Object, e As EventArgs)
        ShowTemplates()
    End Sub

    Private Function GetContactsTable() As DataTable
        ' The schema is built before the query, so callers get the same eight columns even when
        ' loading fails and the table comes back empty.
        Dim dtContacts As New DataTable()

        dtContacts.Columns.Add("ContactID", GetType(Integer))
        dtContacts.Columns.Add("StudentName", GetType(String))
        dtContacts.Columns.Add("NationalID", GetType(String))
        dtContacts.Columns.Add("GuardianName", GetType(String))
        dtContacts.Columns.Add("MobileNumber", GetType(String))
        dtContacts.Columns.Add("GradeName", GetType(String))
        dtContacts.Columns.Add("ClassName", GetType(String))
        dtContacts.Columns.Add("SourceName", GetType(String))

        Try
            Using conn As New SqlClient.SqlConnection(ConnectionString)
                conn.Open()
                ' ISNULL(IsActive, 1) = 1 treats contacts with no flag as active, so only rows set
                ' to 0 by DeleteContact are hidden. GuardianName and SourceName are always empty
                ' strings from this query.
                Dim sql As String = "SELECT ContactID, ISNULL(NationalID, '') AS NationalID, FullName AS StudentName, ISNULL(GradeName, '') AS GradeName, ISNULL(ClassName, '') AS ClassName, PhoneNumber AS MobileNumber, '' AS GuardianName, '' AS SourceName FROM WhatsAppContacts WHERE ISNULL(IsActive, 1) = 1 ORDER BY FullName"

                Using cmd As New SqlClient.SqlCommand(sql, conn)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            Dim newRow = dtContacts.NewRow()
                            ' A null ContactID becomes 0 and null text columns become empty
                            ' strings, so the typed columns never hold DBNull.
                            newRow("ContactID") = If(IsDBNull(reader("ContactID")), 0, reader("ContactID"))
                            newRow("StudentName") = If(IsDBNull(reader("StudentName")), "", reader("StudentName").ToString())
                            newRow("NationalID") = If(IsDBNull(reader("NationalID")), "", reader("NationalID").ToString())
                            newRow("GuardianName") = If(IsDBNull(reader("GuardianName")), "", reader("GuardianName").ToString())
                            newRow("MobileNumber") = If(IsDBNull(reader("MobileNumber")), "", reader("MobileNumber").ToString())
                            newRow("GradeName") = If(IsDBNull(reader("GradeName")), "", reader("GradeName").ToString())
                            newRow("ClassName") = If(IsDBNull(reader("ClassName")), "", reader("ClassName").ToString())
                            newRow("SourceName") = If(IsDBNull(reader("SourceName")), "", reader("SourceName").ToString())
                            dtContacts.Rows.Add(newRow)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            AppMsg.Error("حدث خطأ أثناء تحميل بيانات العملاء:" & vbCrLf & ex.Message)
        End Try

        Return dtContacts
    End Function


End Class
