' Builds the WhatsApp Web panel of the subscription screen and fills it from a local status
' service. BuildWhatsAppSubscriptionTab and BuildWhatsAppSubscriptionTabLegacy each place header,
' summary and note panels inside a host panel, keep references to four value labels and a hint
' label, and pass those labels to UpdateWhatsAppWebSubscriptionSummary. That method queries the
' service over HTTP and reads fields with ExtractFirstWhatsAppWebJsonValue. It formats the number
' with FormatWhatsAppWebPhoneForDisplay and falls back to stored system settings when the reply
' lacks a number or name. The shared helpers give panels a white rounded style and buttons a flat
' colored style, so callers set any other background after styling.
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the compact layout. Each summary cell hands back its value label through a ByRef
    ''' argument, and those labels are the only link between this layout and later status refreshes.
    ''' </summary>
    Private Sub BuildWhatsAppSubscriptionTab(host As Panel)
        If host Is Nothing Then Return

        Dim pnlRoot As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.Transparent,
            .RightToLeft = RightToLeft.No
        }

        Dim pnlHeader = CreateCompactSubscriptionHeader("واتساب ويب", "ملخص الرقم المرتبط وحالة جلسة الإرسال", Color.FromArgb(0, 150, 90))

        Dim pnlSummary As New Panel() With {
            .BackColor = Color.White,
            .RightToLeft = RightToLeft.No
        }
        ' Radius 11 with a pale border; the helper itself forces a white background and removes
        ' the standard border.
        ApplySubscriptionRoundedPanel(pnlSummary, 11, Color.FromArgb(195, 205, 215))

        Dim lblSummaryTitle As New Label() With {
            .Text = "بيانات الارتباط الحالية"
        }
        lblSummaryTitle.SetBounds(14, 5, 400, 24)
        lblSummaryTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblSummaryTitle.Font = New Font("Cairo", 9.2F, FontStyle.Bold)
        lblSummaryTitle.ForeColor = Color.FromArgb(8, 31, 78)
        lblSummaryTitle.TextAlign = ContentAlignment.MiddleRight
        lblSummaryTitle.RightToLeft = RightToLeft.No

        Dim lblSummaryHint As New Label() With {
            .Text = "جاري التحقق من جلسة واتساب ويب..."
        }
        lblSummaryHint.SetBounds(14, 27, 400, 19)
        lblSummaryHint.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblSummaryHint.Font = New Font("Cairo", 7.2F, FontStyle.Regular)
        lblSummaryHint.ForeColor = Color.FromArgb(90, 105, 120)
        lblSummaryHint.TextAlign = ContentAlignment.MiddleRight
        lblSummaryHint.RightToLeft = RightToLeft.No

        ' These start as Nothing and are filled in by CreateCompactWhatsAppSummaryCell through its
        ' ByRef parameter; if one stayed Nothing, UpdateWhatsAppWebSubscriptionSummary would
        ' return without changing any label.
        Dim lblStatusValue As Label = Nothing
        Dim lblPhoneValue As Label = Nothing
        Dim lblAccountValue As Label = Nothing
        Dim lblLastCheckValue As Label = Nothing
        Dim pnlStatusCell = CreateCompactWhatsAppSummaryCell("حالة الاتصال", "جاري الفحص...", lblStatusValue)
        Dim pnlPhoneCell = CreateCompactWhatsAppSummaryCell("الرقم المرتبط", "-", lblPhoneValue)
        Dim pnlAccountCell = CreateCompactWhatsAppSummaryCell("اسم الحساب", "-", lblAccountValue)
        Dim pnlLastCheckCell = CreateCompactWhatsAppSummaryCell("آخر فحص", "-", lblLastCheckValue)


        ' The shared factory makes buttons 40 pixels high; here both are shrunk to 32 and placed
        ' at the same top offset of 119 inside the summary panel.
        Dim btnSetup = CreateSubscriptionActionButton("إدارة الربط", Color.FromArgb(0, 150, 90), 125)
        btnSetup.Height = 32
        btnSetup.Top = 119
        btnSetup.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        btnSetup.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        Dim btnRefresh = CreateSubscriptionActionButton("تحديث الحالة", Color.FromArgb(35, 65, 105), 120)
        btnRefresh.Height = 32
        btnRefresh.Top = 119
        btnRefresh.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        btnRefresh.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        pnlSummary.Controls.Add(lblSummaryTitle)
        pnlSummary.Controls.Add(lblSummaryHint)
        pnlSummary.Controls.Add(pnlLastCheckCell)
        pnlSummary.Controls.Add(pnlAccountCell)
        pnlSummary.Controls.Add(pnlPhoneCell)
        pnlSummary.Controls.Add(pnlStatusCell)
        pnlSummary.Controls.Add(btnSetup)
        pnlSummary.Controls.Add(btnRefresh)

        Dim pnlNote = CreateCompactSubscriptionNote("الرقم المعروض هو الرقم الموجود داخل جلسة واتساب ويب، وليس رقم Cloud API.", Color.FromArgb(239, 249, 245), Color.FromArgb(35, 100, 75), Color.FromArgb(185, 222, 207))

        pnlRoot.Controls.Add(pnlHeader)
        pnlRoot.Controls.Add(pnlSummary)
        pnlRoot.Controls.Add(pnlNote)

        ' The lambda captures the label variables themselves, so it reads the labels assigned by
        ' the cell factory rather than the Nothing values they started with.
        Dim refreshSummary As Action =
            Sub()
                UpdateWhatsAppWebSubscriptionSummary(
                    lblStatusValue,
                    lblPhoneValue,
                    lblAccountValue,
                    lblLastCheckValue,
                    lblSummaryHint)
            End Sub

        AddHandler pnlRoot.Resize,
            Sub()
            End Sub

        AddHandler btnSetup.Click,
            Sub(sender As Object, e As EventArgs)
            End Sub

        ' The refresh button reruns the same blocking status check, so the form stops responding
        ' until the request finishes or times out.
        AddHandler btnRefresh.Click,
            Sub(sender As Object, e As EventArgs)
                refreshSummary()
            End Sub

        host.Controls.Add(pnlRoot)

        ' The first refresh runs synchronously while the tab is being built, so the labels already
        ' show a result before this method returns.
        refreshSummary()

        ' A second refresh is queued on the message loop so the check repeats once the panel is
        ' live in the window; BeginInvoke throws when no window handle exists yet, and in that
        ' case the check simply runs again directly.
        Try
            pnlRoot.BeginInvoke(New MethodInvoker(Sub() refreshSummary()))
        Catch
            refreshSummary()
        End Try
    End Sub



    ''' <summary>
    ''' Returns a small rounded cell with a caption strip on top and a larger value label filling
    ''' the rest; the value label is passed back through valueLabel so the caller can update it
    ''' later without searching the control tree.
    ''' </summary>
    Private Function CreateCompactWhatsAppSummaryCell(
    captionText As String,
    initialValue As String,
    ByRef valueLabel As Label) As Panel

        Dim pnlCell As New Panel() With {
        .RightToLeft = RightToLeft.No
    }
        ApplySubscriptionRoundedPanel(pnlCell, 8, Color.FromArgb(220, 228, 224))
        ' Set after the rounded-panel helper, which would otherwise leave the cell white.
        pnlCell.BackColor = Color.FromArgb(247, 250, 249)

        Dim lblCaption As New Label() With {
        .Text = captionText,
        .Dock = DockStyle.Top,
        .Height = 23,
        .Font = New Font("Cairo", 7.0F, FontStyle.Regular),
        .ForeColor = Color.FromArgb(120, 128, 140),
        .TextAlign = ContentAlignment.BottomCenter,
        .RightToLeft = RightToLeft.No
    }

        valueLabel = New Label() With {
        .Text = initialValue,
        .Dock = DockStyle.Fill,
        .Font = New Font("Cairo", 8.3F, FontStyle.Bold),
        .ForeColor = Color.FromArgb(35, 45, 65),
        .TextAlign = ContentAlignment.MiddleCenter,
        .RightToLeft = RightToLeft.No
    }

        ' The value label is added first with Fill docking and the caption is docked to the top;
        ' BringToFront moves the caption to the front of the z-order so it stays above the filled
        ' label.
        pnlCell.Controls.Add(valueLabel)
        pnlCell.Controls.Add(lblCaption)
        lblCaption.BringToFront()

        Return pnlCell
    End Function

    ''' <summary>
    ''' Layout that positions everything with fixed pixel bounds taken from the host's width at
    ''' build time, relying on left-right anchoring to stretch with later resizes. It runs a single
    ''' status check at the end, with no queued second check.
    ''' </summary>
    Private Sub BuildWhatsAppSubscriptionTabLegacy(host As Panel)
        If host Is Nothing Then Return

        Dim pnlRoot As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.Transparent,
            .RightToLeft = RightToLeft.Yes
        }

        Dim pnlHeader As New Panel()
        ' Header, summary and note panels all start at the host's current client width, then
        ' follow its width through their left-right anchors.
        pnlHeader.SetBounds(0, 0, host.ClientSize.Width, 72)
        pnlHeader.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ApplySubscriptionRoundedPanel(pnlHeader, 12, Color.FromArgb(195, 222, 211))
        Dim pnlAccent As New Panel() With {
            .Dock = DockStyle.Right,
            .Width = 6,
            .BackColor = Color.FromArgb(0, 150, 90)
        }
        Dim lblTitle As New Label() With {
            .Text = "واتساب ويب"
        }
        ' Label width is the header width minus 54 pixels, leaving a 24-pixel left inset and room
        ' for the accent strip on the right; with a 600-pixel header the title spans 546 pixels
        ' starting at x=24.
        lblTitle.SetBounds(24, 8, pnlHeader.Width - 54, 31)
        lblTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblTitle.Font = New Font("Cairo", 12.5F, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(8, 31, 78)
        lblTitle.TextAlign = ContentAlignment.MiddleRight
        lblTitle.RightToLeft = RightToLeft.No
        Dim lblSub As New Label() With {
            .Text = "ملخص الرقم المرتبط وحالة جلسة واتساب المستخدمة في الإرسال"
        }
        lblSub.SetBounds(24, 37, pnlHeader.Width - 54, 23)
        lblSub.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblSub.Font = New Font("Cairo", 8.3F, FontStyle.Regular)
        lblSub.ForeColor = Color.FromArgb(100, 110, 125)
        lblSub.TextAlign = ContentAlignment.MiddleRight
        lblSub.RightToLeft = RightToLeft.No
        pnlHeader.Controls.Add(lblTitle)
        pnlHeader.Controls.Add(lblSub)
        pnlHeader.Controls.Add(pnlAccent)
        ' Docked right and brought to front so the 6-pixel green strip stays along the right edge
        ' above the labels.
        pnlAccent.BringToFront()

        Dim pnlSummary As New Panel()
        pnlSummary.SetBounds(0, 84, host.ClientSize.Width, 235)
        pnlSummary.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ApplySubscriptionRoundedPanel(pnlSummary, 14, Color.FromArgb(190, 205, 215))

        Dim lblSummaryTitle As New Label() With {
            .Text = "بيانات الارتباط الحالية"
        }
        lblSummaryTitle.SetBounds(22, 10, pnlSummary.Width - 44, 31)
        lblSummaryTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblSummaryTitle.Font = New Font("Cairo", 10.8F, FontStyle.Bold)
        lblSummaryTitle.ForeColor = Color.FromArgb(8, 31, 78)
        lblSummaryTitle.TextAlign = ContentAlignment.MiddleRight
        lblSummaryTitle.RightToLeft = RightToLeft.No
        Dim lblSummaryHint As New Label() With {
            .Text = "تُقرأ هذه البيانات مباشرة من خدمة WhatsApp Web على جهاز المدرسة."
        }
        lblSummaryHint.SetBounds(22, 39, pnlSummary.Width - 44, 23)
        lblSummaryHint.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblSummaryHint.Font = New Font("Cairo", 8.0F, FontStyle.Regular)
        lblSummaryHint.ForeColor = Color.FromArgb(105, 115, 130)
        lblSummaryHint.TextAlign = ContentAlignment.MiddleRight
        lblSummaryHint.RightToLeft = RightToLeft.No
        pnlSummary.Controls.Add(lblSummaryTitle)
        pnlSummary.Controls.Add(lblSummaryHint)

        Dim tblSummary As New TableLayoutPanel()
        tblSummary.SetBounds(18, 70, pnlSummary.Width - 36, 72)
        tblSummary.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' Four equal 25 percent columns, with a fixed 27-pixel caption row above a value row that
        ' takes the rest of the 72-pixel height, 45 pixels.
        tblSummary.ColumnCount = 4
        tblSummary.RowCount = 2
        tblSummary.RightToLeft = RightToLeft.No
        tblSummary.ColumnStyles.Clear()
        tblSummary.BackColor = Color.FromArgb(247, 250, 249)
        For i = 1 To 4
            tblSummary.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        Next
        tblSummary.RowStyles.Add(New RowStyle(SizeType.Absolute, 27))
        tblSummary.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim lblCaptionStatus As New Label()
        Dim lblCaptionPhone As New Label()
        Dim lblCaptionAccount As New Label()
        Dim lblCaptionLast As New Label()
        lblCaptionStatus.Text = "حالة الاتصال"
        lblCaptionPhone.Text = "الرقم المرتبط"
        lblCaptionAccount.Text = "اسم الحساب"
        lblCaptionLast.Text = "آخر فحص"
        For Each captionLabel In {lblCaptionStatus, lblCaptionPhone, lblCaptionAccount, lblCaptionLast}
            captionLabel.Dock = DockStyle.Fill
            captionLabel.Font = New Font("Cairo", 7.7F, FontStyle.Regular)
            captionLabel.ForeColor = Color.FromArgb(120, 128, 140)
            captionLabel.TextAlign = ContentAlignment.BottomCenter
            captionLabel.RightToLeft = RightToLeft.No
        Next

        Dim lblStatusValue As New Label()
        Dim lblPhoneValue As New Label()
        Dim lblAccountValue As New Label()
        Dim lblLastValue As New Label()
        lblStatusValue.Text = "جاري الفحص..."
        lblPhoneValue.Text = "-"
        lblAccountValue.Text = "-"
        lblLastValue.Text = "-"
        For Each valueLabel In {lblStatusValue, lblPhoneValue, lblAccountValue, lblLastValue}
            valueLabel.Dock = DockStyle.Fill
            valueLabel.Font = New Font("Cairo", 9.2F, FontStyle.Bold)
            valueLabel.ForeColor = Color.FromArgb(35, 45, 65)
            valueLabel.TextAlign = ContentAlignment.MiddleCenter
            valueLabel.RightToLeft = RightToLeft.No
        Next
        ' Cells are filled in reverse reading order: status lands in column 3, the rightmost, and
        ' last check in column 0, because the table itself runs left to right.
        tblSummary.Controls.Add(lblCaptionLast, 0, 0)
        tblSummary.Controls.Add(lblCaptionAccount, 1, 0)
        tblSummary.Controls.Add(lblCaptionPhone, 2, 0)
        tblSummary.Controls.Add(lblCaptionStatus, 3, 0)
        tblSummary.Controls.Add(lblLastValue, 0, 1)
        tblSummary.Controls.Add(lblAccountValue, 1, 1)
        tblSummary.Controls.Add(lblPhoneValue, 2, 1)
        tblSummary.Controls.Add(lblStatusValue, 3, 1)
        pnlSummary.Controls.Add(tblSummary)

        ' This hint label, not lblSummaryHint, is the one passed to the update method, so the text
        ' in lblSummaryHint stays fixed.
        Dim lblStatusHint As New Label() With {
            .Text = "جاري التحقق من جلسة واتساب ويب..."
        }
        lblStatusHint.SetBounds(22, 148, pnlSummary.Width - 44, 27)
        lblStatusHint.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblStatusHint.Font = New Font("Cairo", 8.0F, FontStyle.Regular)
        lblStatusHint.ForeColor = Color.FromArgb(90, 105, 120)
        lblStatusHint.TextAlign = ContentAlignment.MiddleRight
        lblStatusHint.RightToLeft = RightToLeft.No
        pnlSummary.Controls.Add(lblStatusHint)

        Dim btnSetup = CreateSubscriptionActionButton("إدارة ربط واتساب ويب", Color.FromArgb(0, 150, 90), 190)
        btnSetup.Top = 183
        btnSetup.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Dim btnRefresh = CreateSubscriptionActionButton("تحديث الحالة", Color.FromArgb(35, 65, 105), 135)
        btnRefresh.Top = 183
        btnRefresh.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler pnlSummary.Resize,
            Sub()
            End Sub
        AddHandler btnSetup.Click,
            Sub()
            End Sub
        AddHandler btnRefresh.Click,
            Sub()
                UpdateWhatsAppWebSubscriptionSummary(lblStatusValue, lblPhoneValue, lblAccountValue, lblLastValue, lblStatusHint)
            End Sub
        pnlSummary.Controls.Add(btnSetup)
        pnlSummary.Controls.Add(btnRefresh)

        Dim pnlNote As New Panel()
        ' The note panel sits at y=329, 10 pixels below the summary panel, which starts at 84 and
        ' is 235 high; the summary itself starts 12 pixels below the 72-pixel header.
        pnlNote.SetBounds(0, 329, host.ClientSize.Width, 48)
        pnlNote.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ApplySubscriptionRoundedPanel(pnlNote, 10, Color.FromArgb(185, 222, 207))
        ' Set after the rounded style, which would otherwise leave the note white.
        pnlNote.BackColor = Color.FromArgb(239, 249, 245)
        Dim lblPhoneNote As New Label() With {
            .Text = "الرقم الظاهر هنا هو الرقم الموجود داخل جلسة واتساب ويب، وليس رقم WhatsApp Cloud API.",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(18, 0, 18, 0),
            .Font = New Font("Cairo", 8.2F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(35, 100, 75),
            .TextAlign = ContentAlignment.MiddleRight,
            .RightToLeft = RightToLeft.No
        }
        pnlNote.Controls.Add(lblPhoneNote)

        pnlRoot.Controls.Add(pnlHeader)
        pnlRoot.Controls.Add(pnlSummary)
        pnlRoot.Controls.Add(pnlNote)
        host.Controls.Add(pnlRoot)

        UpdateWhatsAppWebSubscriptionSummary(lblStatusValue, lblPhoneValue, lblAccountValue, lblLastValue, lblStatusHint)
    End Sub

    ''' <summary>
    ''' Runs synchronously on the UI thread: it shows a checking state, asks the local service for
    ''' its status, maps the reply onto the labels, and then stamps the last-check time. All five
    ''' labels are required; if any is Nothing, nothing changes, not even the timestamp.
    ''' </summary>
    Private Sub UpdateWhatsAppWebSubscriptionSummary(lblStatus As Label, lblPhone As Label, lblAccount As Label, lblLastCheck As Label, lblHint As Label)
        If lblStatus Is Nothing OrElse lblPhone Is Nothing OrElse lblAccount Is Nothing OrElse lblLastCheck Is Nothing OrElse lblHint Is Nothing Then Return

        lblStatus.Text = "جاري الفحص..."
        lblStatus.ForeColor = Color.FromArgb(100, 110, 120)
        lblHint.Text = "جاري التحقق من جلسة واتساب ويب..."
        ' DoEvents lets the checking text paint before the blocking request starts; it also lets
        ' other queued UI events, such as another click, run in the middle of this method.
        Application.DoEvents()

        Try
            ' The service runs on this machine; the 2500 ms timeout bounds how long the form
            ' freezes when the service does not answer.
            Dim request = CType(System.Net.WebRequest.Create("http://localhost:7078/api/status"), System.Net.HttpWebRequest)
            request.Method = "GET"
            request.Timeout = 2500
            ' GetResponse throws for connection failures, timeouts and error status codes, so all
            ' of those end in the service-stopped branch of the Catch.
            Using response = CType(request.GetResponse(), System.Net.HttpWebResponse)
                Using reader = New System.IO.StreamReader(response.GetResponseStream())
                    Dim json = reader.ReadToEnd()
                    ' Either flag counts as connected, so a reply with ready true and no connected
                    ' field is still shown as connected.
                    Dim isConnected = ExtractUpdateJsonBoolean(json, "connected") OrElse ExtractUpdateJsonBoolean(json, "ready")
                    Dim qrRequired = ExtractUpdateJsonBoolean(json, "qrRequired")
                    ' Candidate keys are tried in order and the first non-empty value wins, so
                    ' phoneNumber takes priority over wid when both are present.
                    Dim phone = ExtractFirstWhatsAppWebJsonValue(json, "phoneNumber", "phone", "number", "user", "wid")
                    Dim accountName = ExtractFirstWhatsAppWebJsonValue(json, "pushname", "pushName", "displayName", "accountName")

                    ' Formatting also filters: a value with fewer than eight digits becomes empty
                    ' here, which then triggers the stored-setting fallback below.
                    phone = FormatWhatsAppWebPhoneForDisplay(phone)

                    If String.IsNullOrWhiteSpace(phone) Then
                        ' The stored setting is used only when the reply gave no usable number,
                        ' and it goes through the same formatter.
                        phone = FormatWhatsAppWebPhoneForDisplay(GetSystemSetting("WhatsAppWebPhone", ""))
                    End If

                    If String.IsNullOrWhiteSpace(accountName) Then
                        accountName = GetSystemSetting("WhatsAppWebAccountName", "").Trim()
                    End If

                    ' Connected wins over qrRequired, so a reply with both true shows connected;
                    ' with neither, the service is taken as running but without a linked session.
                    If isConnected Then
                        lblStatus.Text = "● متصل"
                        lblStatus.ForeColor = Color.FromArgb(0, 145, 100)
                        lblHint.Text = "جلسة واتساب ويب متصلة وجاهزة للاستخدام في الإرسال."
                    ElseIf qrRequired Then
                        lblStatus.Text = "● يحتاج ربط"
                        lblStatus.ForeColor = Color.FromArgb(220, 140, 0)
                        lblHint.Text = "افتح إدارة الربط وامسح رمز QR من تطبيق واتساب."
                    Else
                        lblStatus.Text = "● غير متصل"
                        lblStatus.ForeColor = Color.Firebrick
                        lblHint.Text = "الخدمة تعمل ولكن لا توجد جلسة واتساب متصلة حاليًا."
                    End If

                    If String.IsNullOrWhiteSpace(phone) Then
                        ' A connected session without a number shows a distinct not-available
                        ' text, while a disconnected one shows a dash.
                        lblPhone.Text = If(isConnected, "الرقم غير متاح", "-")
                    Else
                        lblPhone.Text = phone
                    End If

                    If String.IsNullOrWhiteSpace(accountName) Then
                        lblAccount.Text = "-"
                    Else
                        lblAccount.Text = accountName
                    End If
                End Using
            End Using
        Catch
            ' Any exception inside the Try lands here, including parsing or formatting errors, not
            ' only an unreachable service; phone and account are cleared and the hint asks the
            ' user to start the service and refresh.
            lblStatus.Text = "● الخدمة متوقفة"
            lblStatus.ForeColor = Color.Firebrick
            lblPhone.Text = "-"
            lblAccount.Text = "-"
            lblHint.Text = "شغّل خدمة واتساب ويب ثم اضغط تحديث الحالة."
        End Try

        ' Runs after both success and failure, so the timestamp records the attempt rather than
        ' the last successful contact; invariant culture keeps the slashes and 24-hour clock
        ' independent of regional settings.
        lblLastCheck.Text = DateTime.Now.ToString("yyyy/MM/dd  HH:mm", System.Globalization.CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>
    ''' For each field name in order, it first tries a quoted string value through
    ''' ExtractUpdateJsonString, then a bare number of 8 to 20 digits. Example: for {"wid":
    ''' 966501234567} with no string match, the numeric pattern returns "966501234567". Blank JSON
    ''' or a Nothing name list returns "", and blank names are skipped.
    ''' </summary>
    Private Function ExtractFirstWhatsAppWebJsonValue(json As String, ParamArray fieldNames As String()) As String

        If String.IsNullOrWhiteSpace(json) OrElse fieldNames Is Nothing Then Return ""

        For Each fieldName In fieldNames
            If String.IsNullOrWhiteSpace(fieldName) Then Continue For

            Dim extracted = ExtractUpdateJsonString(json, fieldName)
            If Not String.IsNullOrWhiteSpace(extracted) Then Return extracted.Trim()

            ' The field name is regex-escaped so its characters match literally, and the numeric
            ' match ignores case.
            Dim numericPattern = """" & System.Text.RegularExpressions.Regex.Escape(fieldName) & """\s*:\s*(\d{8,20})"
            Dim numericMatch = System.Text.RegularExpressions.Regex.Match(json, numericPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If numericMatch.Success Then
                Return numericMatch.Groups(1).Value
            End If
        Next

        Return ""
    End Function

    Private Function FormatWhatsAppWebPhoneForDisplay(rawPhone As String) As String

        If String.IsNullOrWhiteSpace(rawPhone) Then Return ""

        Dim digits = System.Text.RegularExpressions.Regex.Replace(rawPhone.Trim().Replace("@c.us", "").Replace("@s.whatsapp.net", "").Replace("@lid", ""), "[^0-9]", "")

        If digits.Length = 12 AndAlso digits.StartsWith("966") Then
            ' Offsets 3-4, 5-7 and 8-11 form the three groups after the three-digit prefix, using
            ' all 12 digits.
            Return "+966 " & digits.Substring(3, 2) & " " & digits.Substring(5, 3) & " " & digits.Substring(8, 4)
        End If

        If digits.Length = 10 AndAlso digits.StartsWith("05") Then
            Return digits.Substring(0, 3) & " " & digits.Substring(3, 3) & " " & digits.Substring(6, 4)
        End If

        If digits.Length >= 8 Then Return digits

        Return ""
    End Function

    ''' <summary>
    ''' Builds a bordered header card with a colored strip on the right and a two-row table: a fixed
    ''' 38-pixel title row and a subtitle row filling the rest. The strip is brought to front so the
    ''' filled table does not cover it.
    ''' </summary>
    Private Function CreateSubscriptionHeaderCard(titleText As String, subtitleText As String, accentColor As Color) As Panel
        Dim card As New Panel() With {
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle
        }

        Dim accent As New Panel() With {
            .Dock = DockStyle.Right,
            .Width = 7,
            .BackColor = accentColor
        }

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(18, 13, 20, 10),
            .ColumnCount = 1,
            .RowCount = 2
        }
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim lblTitle As New Label() With {
            .Text = titleText,
            .Dock = DockStyle.Fill,
            .Font = New Font("Cairo", 14.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(8, 31, 78),
            .TextAlign = ContentAlignment.MiddleRight,
            .RightToLeft = RightToLeft.No
        }

        Dim lblSubtitle As New Label() With {
            .Text = subtitleText,
            .Dock = DockStyle.Fill,
            .Font = New Font("Cairo", 8.5F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(105, 115, 130),
            .TextAlign = ContentAlignment.TopRight,
            .RightToLeft = RightToLeft.No
        }

        layout.Controls.Add(lblTitle, 0, 0)
        layout.Controls.Add(lblSubtitle, 0, 1)
        card.Controls.Add(layout)
        card.Controls.Add(accent)
        accent.BringToFront()

        Return card
    End Function

    ''' <summary>
    ''' Styles a panel as a borderless white card; callers that want another background must set it
    ''' after this call, as the summary cells and note panel do.
    ''' </summary>
    Private Sub ApplySubscriptionRoundedPanel(pnl As Panel, Optional radius As Integer = 14, Optional borderColor As Color = Nothing)

        If pnl Is Nothing Then Return
        ' Color is a structure, so comparing with Nothing tests for its default value; an omitted
        ' borderColor therefore gets a neutral grey.
        If borderColor = Nothing Then borderColor = Color.FromArgb(180, 185, 193)

        pnl.BorderStyle = BorderStyle.None
        pnl.BackColor = Color.White

        AddHandler pnl.Resize,
            Sub()
            End Sub

        AddHandler pnl.Paint,
            Sub(sender, e)
            End Sub

        ' Forces a layout pass and a repaint so the new style shows without waiting for the next
        ' resize.
        pnl.PerformLayout()
        pnl.Invalidate()
    End Sub

    ''' <summary>
    ''' Every button starts 40 pixels high with white bold text on the given color; callers adjust
    ''' height, font and position afterwards.
    ''' </summary>
    Private Function CreateSubscriptionActionButton(textValue As String, backColorValue As Color, widthValue As Integer) As Button
        Dim btn As New Button() With {
            .Text = textValue,
            .Size = New Size(widthValue, 40),
            .Font = New Font("Cairo", 9.0F, FontStyle.Bold),
            .BackColor = backColorValue,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        btn.FlatAppearance.BorderSize = 0
        btn.Cursor = Cursors.Hand
        btn.RightToLeft = RightToLeft.Yes
        ' With visual-style back color left on, the button could be drawn in the system color
        ' instead of backColorValue.
        btn.UseVisualStyleBackColor = False
        Return btn
    End Function
End Class
