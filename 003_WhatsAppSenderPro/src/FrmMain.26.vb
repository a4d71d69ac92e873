' Adds three pieces of the main form's behaviour: a modal six-box code-entry dialog, a one-shot
' loopback web page that hands a payload and signature to the browser for posting to a configured
' HTTPS origin, and a collapsible sidebar menu built from existing buttons. The code dialog
' returns the digits through the form's Tag, or an empty string when cancelled. The handoff starts
' a listener, queues a pool worker that answers a single request for a random path, and then
' launches the default browser at that path. Sidebar sections keep their state in a
' SidebarAccordionSectionInfo stored in each panel's Tag, which the create, toggle, animate,
' resize and remove routines share. Removal returns the menu buttons to the sidebar before
' disposing the host. A polling timer holds back the release notes until startup loading is done
' and no other window is showing.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Partial Public Class FrmMain
    Inherits Form

#Region "DRAVOVO Support Login OTP"

    ''' <summary>
    ''' Builds and shows a borderless modal dialog with six single-digit boxes. It returns the six
    ''' digits as one string, or an empty string when the dialog closes any way other than through
    ''' the confirm button. The layout uses fixed pixel values that depend on each other.
    ''' </summary>
    Private Shared Function PromptSupportOtpSecurely() As String
        Dim colorAccent = Color.FromArgb(15, 42, 82)
        Dim colorCyan = Color.FromArgb(10, 122, 128)
        Dim colorBg = Color.FromArgb(242, 245, 250)
        Dim colorBorder = Color.FromArgb(223, 229, 236)
        Dim colorBorderFocus = Color.FromArgb(157, 174, 192)
        Dim colorFieldActive = Color.FromArgb(10, 122, 128)
        Dim colorMuted = Color.FromArgb(95, 108, 130)

        Using frm As New Form()
            frm.Text = "DRAVOVO - رمز التحقق"
            frm.StartPosition = FormStartPosition.CenterScreen
            frm.FormBorderStyle = FormBorderStyle.None
            frm.MaximizeBox = False
            frm.MinimizeBox = False
            frm.ShowInTaskbar = False
            frm.RightToLeft = RightToLeft.Yes
            frm.RightToLeftLayout = False
            frm.BackColor = colorBg
            frm.ClientSize = New Size(470, 285)
            ' The rounded clip is computed once from the size set just above, so ClientSize must
            ' be assigned before this call.
            ApplyRoundedRegion(frm, 18)
            frm.Font = New Font("Tahoma", 9.75F, FontStyle.Regular)

            Dim headerBar As New Panel() With {
                .BackColor = colorAccent,
                .Dock = DockStyle.Top,
                .Height = 56
            }
            frm.Controls.Add(headerBar)

            Dim lblHeader As New Label() With {
                .AutoSize = False,
                .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.MiddleRight,
                .Padding = New Padding(0, 0, 30, 0),
                .ForeColor = Color.White,
                .Font = New Font("Tahoma", 13.0F, FontStyle.Bold),
                .Text = "DRAVOVO | رمز التحقق"
            }
            headerBar.Controls.Add(lblHeader)

            Dim panelContent As New RoundedPanel() With {
                .FillColor = Color.White,
                .BorderColor = colorBorder,
                .BorderThickness = 1,
                .CornerRadius = 18
            }
            ' The 430 px panel at x 20 leaves a 20 px margin on each side of the 470 px form.
            panelContent.SetBounds(20, 74, 430, 185)
            frm.Controls.Add(panelContent)

            Dim lblTop As New Label() With {.AutoSize = False}
            lblTop.SetBounds(22, 14, 386, 28)
            lblTop.RightToLeft = RightToLeft.Yes
            lblTop.TextAlign = ContentAlignment.MiddleRight
            lblTop.Font = New Font("Tahoma", 11.5F, FontStyle.Bold)
            lblTop.ForeColor = colorAccent
            lblTop.Text = "أدخل رمز واتساب المكوّن من 6 أرقام"
            panelContent.Controls.Add(lblTop)

            Dim lblHint As New Label() With {.AutoSize = False}
            lblHint.SetBounds(22, 42, 386, 22)
            lblHint.RightToLeft = RightToLeft.Yes
            lblHint.TextAlign = ContentAlignment.MiddleRight
            lblHint.Font = New Font("Tahoma", 8.75F, FontStyle.Regular)
            lblHint.ForeColor = colorMuted
            lblHint.Text = "سيتم التحقق بعد إدخال الرمز كاملاً"
            panelContent.Controls.Add(lblHint)

            ' Both arrays are filled inside the loop. The handlers index into otpBoxes, and they
            ' only run once the dialog is shown, by which time every slot is set.
            Dim otpBoxes(5) As TextBox
            Dim otpWrappers(5) As RoundedPanel
            ' One flag is shared by all six boxes. Setting another box's Text inside a handler
            ' raises that box's TextChanged, and this flag makes those nested events return at
            ' once instead of redistributing the digits again.
            Dim isApplyingOtpInput As Boolean = False
            Dim startX As Integer = 40
            Dim startY As Integer = 78
            Dim spacing As Integer = 11
            Dim boxWidth As Integer = 49
            Dim boxHeight As Integer = 56

            For i As Integer = 0 To 5
                Dim index As Integer = i

                Dim wrapper As New RoundedPanel()
                wrapper.FillColor = Color.White
                wrapper.BorderColor = colorBorderFocus
                wrapper.BorderThickness = 2
                wrapper.CornerRadius = 12
                ' Each box is 60 px further right than the last (49 wide plus an 11 gap). Box 0
                ' starts at 40 and box 5 at 340, so box 5 ends at 389 inside the 430 px panel.
                wrapper.SetBounds(startX + (index * (boxWidth + spacing)), startY, boxWidth, boxHeight)

                Dim tb As New TextBox()
                tb.BorderStyle = BorderStyle.None
                ' MaxLength is 6 rather than 1, so a full pasted code fits in one box and the
                ' TextChanged handler can then spread it.
                tb.MaxLength = 6
                tb.TextAlign = HorizontalAlignment.Center
                tb.Font = New Font("Tahoma", 19.0F, FontStyle.Regular)
                tb.ForeColor = colorAccent
                tb.BackColor = Color.White
                tb.SetBounds(7, 14, boxWidth - 14, 27)
                tb.ShortcutsEnabled = True

                AddHandler tb.GotFocus,
                Sub()
                    wrapper.BorderColor = colorFieldActive
                    wrapper.BorderThickness = 2
                End Sub

                AddHandler tb.LostFocus,
                Sub()
                    wrapper.BorderColor = colorBorderFocus
                    wrapper.BorderThickness = 2
                End Sub

                AddHandler tb.KeyPress,
                Sub(sender As Object, e As KeyPressEventArgs)
                    ' Typing lets through only digits and control keys such as backspace and Ctrl
                    ' shortcuts. Pasted text bypasses KeyPress, so it is filtered in TextChanged
                    ' instead.
                    If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) Then
                        e.Handled = True
                    End If
                End Sub

                AddHandler tb.KeyDown,
                Sub(sender As Object, e As KeyEventArgs)
                    ' Backspace in an already empty box moves the caret to the end of the previous
                    ' box. Suppressing the key keeps it from also acting on the box it left.
                    If e.KeyCode = Keys.Back AndAlso tb.Text.Length = 0 AndAlso index > 0 Then
                        otpBoxes(index - 1).Focus()
                        otpBoxes(index - 1).SelectionStart = otpBoxes(index - 1).Text.Length
                        e.SuppressKeyPress = True
                        e.Handled = True
                    End If
                End Sub

                AddHandler tb.TextChanged,
                Sub()
                    If isApplyingOtpInput Then
                        Return
                    End If
                    isApplyingOtpInput = True
                    Try
                        Dim current As String = tb.Text
                        Dim digits = KeepDigitsOnly(current)
                        ' If nothing numeric remains, for example after pasting letters, the box
                        ' is cleared. This Return still runs the Finally, so the shared flag is
                        ' reset.
                        If digits.Length = 0 Then
                            tb.Text = ""
                            Return
                        End If

                        ' Handle paste/multi-character burst
                        If digits.Length > 1 Then
                            ' Digits are spread one per box from the current box onward, and any
                            ' that don't fit are dropped. Example: pasting "123456" into box 2
                            ' gives maxParts = min(6, 4) = 4, so boxes 2 to 5 get 1, 2, 3 and 4,
                            ' and focus stays put because 2 + 4 is not below 6. Typing a second
                            ' digit into a filled box also lands here: "47" puts 4 in this box and
                            ' 7 in the next.
                            Dim maxParts As Integer = Math.Min(digits.Length, otpBoxes.Length - index)
                            For [step] As Integer = 0 To maxParts - 1
                                otpBoxes(index + [step]).Text = digits.Substring([step], 1)
                            Next
                            ' Focus moves to the box after the filled run only when such a box
                            ' exists.
                            If index + maxParts < otpBoxes.Length Then
                                otpBoxes(index + maxParts).Focus()
                                otpBoxes(index + maxParts).SelectionStart = otpBoxes(index + maxParts).Text.Length
                            End If
                            Return
                        End If

                        ' Single-digit typing
                        If digits <> current Then
                            tb.Text = digits
                        End If

                        ' Move focus to next box
                        If tb.Text.Length >= 1 AndAlso index < otpBoxes.Length - 1 Then
                            otpBoxes(index + 1).Focus()
                            otpBoxes(index + 1).SelectionStart = 0
                        End If
                    Finally
                        isApplyingOtpInput = False
                    End Try
                End Sub

                wrapper.Controls.Add(tb)
                panelContent.Controls.Add(wrapper)
                otpBoxes(index) = tb
                otpWrappers(index) = wrapper
            Next

            Dim okButton As New Button()
            okButton.Text = "تحقق"
            okButton.Font = New Font("Tahoma", 10.5F, FontStyle.Bold)
            okButton.BackColor = colorAccent
            okButton.ForeColor = Color.White
            okButton.FlatStyle = FlatStyle.Flat
            okButton.FlatAppearance.BorderSize = 0
            ' The two buttons span x 90 to 340, centred on the panel's 215 px midpoint.
            okButton.SetBounds(90, 145, 120, 40)
            panelContent.Controls.Add(okButton)

            Dim cancelButton As New Button()
            cancelButton.Text = "إلغاء"
            cancelButton.Font = New Font("Tahoma", 10.0F, FontStyle.Bold)
            cancelButton.BackColor = Color.White
            cancelButton.ForeColor = colorAccent
            cancelButton.FlatStyle = FlatStyle.Flat
            cancelButton.FlatAppearance.BorderColor = colorBorder
            cancelButton.FlatAppearance.BorderSize = 1
            cancelButton.SetBounds(220, 145, 120, 40)
            panelContent.Controls.Add(cancelButton)
            ApplyRoundedRegion(okButton, 12)
            ApplyRoundedRegion(cancelButton, 12)

            AddHandler cancelButton.Click,
            Sub()
                frm.DialogResult = DialogResult.Cancel
                frm.Close()
            End Sub

            AddHandler okButton.Click,
            Sub()
                ' Each box is filtered again and the results are joined in box order. An empty box
                ' makes the total fall short of 6, which shows a warning and keeps the dialog
                ' open.
                Dim otp = String.Concat(otpBoxes.Select(Function(b) KeepDigitsOnly(b.Text))).Trim()
                If otp.Length <> 6 OrElse Not IsDigitsOnly(otp) Then
                    MessageBox.Show("رمز التحقق يجب أن يكون 6 أرقام.", "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, MessageBoxOptions.RightAlign Or MessageBoxOptions.RtlReading)
                    Return
                End If
                ' The handler has no return value, so the code is passed out through Tag and read
                ' after ShowDialog returns.
                frm.Tag = otp
                frm.DialogResult = DialogResult.OK
                frm.Close()
            End Sub

            ' Enter runs the confirm check and Escape cancels. These are the keyboard ways out,
            ' since the form has no title bar.
            frm.AcceptButton = okButton
            frm.CancelButton = cancelButton

            AddHandler frm.Shown,
            Sub()
                ' Focus is set on Shown because a control cannot take focus before its form is
                ' visible.
                If otpBoxes(0) IsNot Nothing Then
                    otpBoxes(0).Focus()
                End If
            End Sub

            Dim result As DialogResult = frm.ShowDialog()
            If result <> DialogResult.OK Then
                Return ""
            End If
            ' If the dialog closes with OK but Tag holds no string, the result is still an empty
            ' string, so callers only need to test for empty.
            Return If(TryCast(frm.Tag, String), "")
        End Using
    End Function

    ''' <summary>
    ''' Returns the input with every non-digit removed, or an empty string for null or empty input.
    ''' Char.IsDigit accepts any Unicode decimal digit, so Arabic-Indic digits are kept too.
    ''' </summary>
    Private Shared Function KeepDigitsOnly(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return ""

        Dim sb As New StringBuilder()
        For Each ch As Char In value
            If Char.IsDigit(ch) Then
                sb.Append(ch)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' True only when the string is non-blank and every character passes the same digit test as
    ''' above.
    ''' </summary>
    Private Shared Function IsDigitsOnly(ByVal value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False
        For Each ch As Char In value
            If Not Char.IsDigit(ch) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Clips the control to a rounded rectangle of its current size, and does nothing for Nothing.
    ''' The path is disposed once the Region has been built from it.
    ''' </summary>
    Private Shared Sub ApplyRoundedRegion(ByVal ctrl As Control, ByVal radius As Integer)
        If ctrl Is Nothing Then Exit Sub
        Using path As GraphicsPath = CreateRoundedPath(New Rectangle(0, 0, ctrl.Width, ctrl.Height), radius)
            ctrl.Region = New Region(path)
        End Using
    End Sub

    ''' <summary>
    ''' Builds a closed rounded rectangle from four corner arcs. The arc diameter is twice the
    ''' radius, capped at the rectangle's width and height. Example: radius 12 on a 120×40 button
    ''' gives d = 24; radius 30 on a 49×56 box would be capped at 49.
    ''' </summary>
    Private Shared Function CreateRoundedPath(ByVal rect As Rectangle, ByVal radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        Dim d As Integer = radius * 2
        If d > rect.Width Then d = rect.Width
        If d > rect.Height Then d = rect.Height

        path.StartFigure()
        ' The arcs run clockwise from top-left (180°) through top-right (270°), bottom-right (0°)
        ' and bottom-left (90°). AddArc and CloseFigure join them with straight edges.
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>
    ''' Serves one request on a free loopback port, after checking the target origin read from an
    ''' environment variable. It then opens the default browser at a random path, so the browser,
    ''' not this process, posts the payload and signature to that origin. Throws
    ''' InvalidOperationException when the origin is missing or not accepted.
    ''' </summary>
    Private Shared Sub OpenZenletra7SupportSsoHandoff(ByVal payload As String, ByVal signature As String)
        ' Port 0 lets the OS choose a free port, which is read back from LocalEndpoint after
        ' Start.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        ' The 32-hex-character GUID is the only path the server answers; a request for any other
        ' path gets no page.
        Dim nonce As String = Guid.NewGuid().ToString("N")
        Dim expectedOriginValue As String = Environment.GetEnvironmentVariable("DRAVOVO_SUPPORT_DEV_ORIGIN")
        Dim expectedOrigin As Uri = Nothing
        ' AndAlso binds tighter than OrElse, so the two host tests combine into one: the host must
        ' either end with the allowed suffix or equal the single allowed name. The origin must
        ' also be HTTPS on port 443 (Uri reports 443 when no port is written), with a bare root
        ' path and no query, fragment or user info. A null variable fails TryCreate.
        If Not Uri.TryCreate(expectedOriginValue, UriKind.Absolute, expectedOrigin) _
           OrElse expectedOrigin.Scheme <> Uri.UriSchemeHttps _
           OrElse expectedOrigin.Port <> 443 _
           OrElse Not expectedOrigin.Host.EndsWith(".support-portal.example", StringComparison.OrdinalIgnoreCase) _
               AndAlso Not String.Equals(expectedOrigin.Host, "support-dev-worker.example", StringComparison.OrdinalIgnoreCase) _
           OrElse expectedOrigin.AbsolutePath <> "/" _
           OrElse expectedOrigin.Query <> "" _
           OrElse expectedOrigin.Fragment <> "" _
           OrElse expectedOrigin.UserInfo <> "" Then
            ' The listener is stopped before throwing so the port is not left bound.
            listener.Stop()
            Throw New InvalidOperationException("حدد عنوان بوابة اختبار HTTPS عبر DRAVOVO_SUPPORT_DEV_ORIGIN قبل البدء. مثال: https://support-dev.support-portal.example")
        End If
        ' Reduces the origin to scheme and host. This one string serves as both the form action
        ' base and the CSP form-action source.
        Dim expectedOriginString As String = expectedOrigin.GetLeftPart(UriPartial.Authority)
        ' AcceptTcpClient blocks, so serving runs on a pool thread and the browser launch below
        ' does not wait on it.
        Threading.ThreadPool.QueueUserWorkItem(Sub() ServeZenletra7SupportSsoOnce(listener, nonce, payload, signature, expectedOriginString))

        Try
            ' Shell execution hands the loopback URL to the user's default browser.
            Process.Start(New ProcessStartInfo("http://127.0.0.1:" & port.ToString(CultureInfo.InvariantCulture) & "/" & nonce) With {
                .UseShellExecute = True
            })
        Catch
            ' If the launch fails, no request will arrive, so the listener is closed before the
            ' exception is rethrown to the caller.
            listener.Stop()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Accepts at most one connection, checks its request line, and answers with a self-submitting
    ''' HTML form. Every failure, including the timeout, is swallowed, and Finally always stops the
    ''' listener, so each call serves a single attempt.
    ''' </summary>
    Private Shared Sub ServeZenletra7SupportSsoOnce(ByVal listener As TcpListener, ByVal nonce As String, ByVal payload As String, ByVal signature As String, ByVal origin As String)
        Dim stopTimer As Threading.Timer = Nothing
        Try
            ' Thirty seconds after start the listener is stopped. A still-waiting AcceptTcpClient
            ' then throws, and the empty Catch below absorbs it.
            stopTimer = New Threading.Timer(
                Sub(state As Object)
                    Try
                        listener.Stop()
                    Catch
                    End Try
                End Sub, Nothing, 30000, Threading.Timeout.Infinite)
            Using client = listener.AcceptTcpClient()
                ' Ten-second send and receive limits keep a stalled client from holding this pool
                ' thread indefinitely.
                client.ReceiveTimeout = 10000
                client.SendTimeout = 10000
                Using stream = client.GetStream()
                    Dim requestLine As String
                    ' leaveOpen is True so the network stream can still carry the response after
                    ' the reader is disposed. Only the first line is read; headers are ignored.
                    Using reader As New StreamReader(stream, Encoding.ASCII, False, 1024, True)
                        requestLine = reader.ReadLine()
                    End Using
                    ' Method, nonce path and HTTP version must match exactly (ordinal). Anything
                    ' else, including an added query string, gets the connection closed with no
                    ' reply.
                    If Not String.Equals(requestLine, "GET /" & nonce & " HTTP/1.1", StringComparison.Ordinal) _
                       AndAlso Not String.Equals(requestLine, "GET /" & nonce & " HTTP/1.0", StringComparison.Ordinal) Then
                        Return
                    End If
                    ' SecurityElement.Escape turns &, <, >, " and ' into XML entities, so each
                    ' value stays inside its quoted attribute.
                    Dim safePayload As String = System.Security.SecurityElement.Escape(payload)
                    Dim safeSignature As String = System.Security.SecurityElement.Escape(signature)
                    ' The inline script submits the hidden form as a POST to the origin's bridge
                    ' login path as soon as the page loads.
                    Dim html As String = "<!doctype html><html lang=""ar"" dir=""rtl""><head><meta charset=""utf-8""></head><body><p>جارٍ فتح بوابة دعم DRAVOVO الآمنة...</p><form method=""post"" action=""" & origin & "/api/bridge/login""><input type=""hidden"" name=""payload"" value=""" & safePayload & """><input type=""hidden"" name=""signature"" value=""" & safeSignature & """></form><script>document.forms[0].submit();</script></body></html>"
                    ' Content-Length must count UTF-8 bytes, not characters, because the Arabic
                    ' text uses two bytes per letter.
                    Dim body = Encoding.UTF8.GetBytes(html)
                    ' The CSP allows only the inline script and form submission to the checked
                    ' origin. no-store keeps the page out of the cache, and no-referrer keeps the
                    ' loopback URL out of the Referer header.
                    Dim header = "HTTP/1.1 200 OK" & vbCrLf &
                                 "Content-Type: text/html; charset=utf-8" & vbCrLf &
                                 "Cache-Control: no-store" & vbCrLf &
                                 "Referrer-Policy: no-referrer" & vbCrLf &
                                 "Content-Security-Policy: default-src 'none'; script-src 'unsafe-inline'; form-action " & origin & "; base-uri 'none'" & vbCrLf &
                                 "X-Content-Type-Options: nosniff" & vbCrLf &
                                 "Content-Length: " & body.Length.ToString(CultureInfo.InvariantCulture) & vbCrLf &
                                 "Connection: close" & vbCrLf & vbCrLf
                    ' The header text is pure ASCII, so ASCII encoding gives the exact bytes.
                    Dim headerBytes = Encoding.ASCII.GetBytes(header)
                    stream.Write(headerBytes, 0, headerBytes.Length)
                    stream.Write(body, 0, body.Length)
                    stream.Flush()
                End Using
            End Using
        Catch
        Finally
            ' The timer is disposed so it stops scheduling callbacks. Stop is wrapped in Try
            ' because the timer may already have stopped the listener.
            If stopTimer IsNot Nothing Then stopTimer.Dispose()
            Try
                listener.Stop()
            Catch
            End Try
        End Try
    End Sub

#End Region

#Region "Left Sidebar Accordion / Slide Menu"

    ''' <summary>
    ''' Builds one collapsed accordion section with a header button and a content panel holding the
    ''' given buttons, then registers it in sidebarAccordionSections and the host. Does nothing when
    ''' the host does not exist.
    ''' </summary>
    Private Sub CreateSidebarAccordionSection(ByVal sectionTitle As String, ByVal childButtons As Button())
        If sidebarAccordionHost Is Nothing Then Exit Sub

        Dim headerHeight As Integer = 30
        Dim childHeight As Integer = 29
        Dim childGap As Integer = 1
        Dim contentPadding As Integer = 2
        ' Sections are 13 px narrower than the host's client width but never below 170 px.
        ' ResizeSidebarAccordion applies the same rule.
        Dim sectionWidth As Integer = Math.Max(170, sidebarAccordionHost.ClientSize.Width - 13)
        ' Each child takes 29 px plus a 1 px gap, with 2 px above and 2 px below. Example: four
        ' buttons give 2 + 4 × 30 + 2 = 124, so the open section is 154 px. Null entries still
        ' count toward this height, although they are skipped in layout.
        Dim contentHeight As Integer = contentPadding + childButtons.Length * (childHeight + childGap) + 2

        Dim sectionPanel As New Panel()
        sectionPanel.Name = "pnlSidebarAccordion_" & Guid.NewGuid().ToString("N")
        sectionPanel.Width = sectionWidth
        ' The section starts collapsed at header height, which clips the content panel placed
        ' below the header.
        sectionPanel.Height = headerHeight
        sectionPanel.Margin = New Padding(0, 0, 0, 3)
        sectionPanel.BackColor = Color.FromArgb(20, 31, 56)
        sectionPanel.RightToLeft = RightToLeft.No

        Dim headerButton As New Button()
        headerButton.Name = "btnSidebarAccordionHeader_" & Guid.NewGuid().ToString("N")
        headerButton.Text = sectionTitle
        headerButton.Left = 0
        headerButton.Top = 0
        headerButton.Width = sectionWidth
        headerButton.Height = headerHeight
        headerButton.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        headerButton.FlatStyle = FlatStyle.Flat
        headerButton.FlatAppearance.BorderSize = 0
        headerButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(27, 43, 74)
        headerButton.FlatAppearance.MouseDownBackColor = Color.FromArgb(33, 51, 85)
        headerButton.BackColor = Color.FromArgb(20, 31, 56)
        headerButton.ForeColor = Color.FromArgb(125, 196, 212)
        headerButton.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        headerButton.RightToLeft = RightToLeft.No
        headerButton.TextAlign = ContentAlignment.MiddleRight
        headerButton.Padding = New Padding(0, 0, 18, 0)
        headerButton.Cursor = Cursors.Hand
        headerButton.UseVisualStyleBackColor = False

        Dim accentPanel As New Panel()
        accentPanel.Dock = DockStyle.Right
        accentPanel.Width = 5
        accentPanel.BackColor = Color.FromArgb(0, 150, 136)
        accentPanel.Visible = False

        Dim dividerPanel As New Panel()
        dividerPanel.Dock = DockStyle.Bottom
        dividerPanel.Height = 1
        dividerPanel.BackColor = Color.FromArgb(42, 58, 88)
        dividerPanel.Visible = False

        Dim arrowLabel As New Label()
        arrowLabel.Text = "◀"
        arrowLabel.AutoSize = False
        arrowLabel.Width = 26
        arrowLabel.Height = headerHeight
        arrowLabel.Left = 5
        arrowLabel.Top = 0
        arrowLabel.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        arrowLabel.Font = New Font("Tahoma", 8.5F, FontStyle.Bold)
        arrowLabel.ForeColor = Color.FromArgb(125, 196, 212)
        arrowLabel.TextAlign = ContentAlignment.MiddleCenter
        arrowLabel.Cursor = Cursors.Hand
        arrowLabel.BackColor = Color.Transparent

        Dim contentPanel As New Panel()
        contentPanel.Name = "pnlSidebarAccordionContent"
        contentPanel.Left = 0
        contentPanel.Top = headerHeight
        contentPanel.Width = sectionWidth
        contentPanel.Height = contentHeight
        contentPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        contentPanel.BackColor = Color.FromArgb(20, 31, 56)
        contentPanel.RightToLeft = RightToLeft.No

        Dim nextTop As Integer = contentPadding
        For Each childButton As Button In childButtons
            If childButton IsNot Nothing Then
                StyleSidebarMenuButton(childButton, childHeight)
                ' Setting Parent moves each existing button out of its previous container into
                ' this section.
                childButton.Parent = contentPanel
                childButton.Left = 6
                childButton.Top = nextTop
                ' The width leaves a 6 px margin on each side of the content panel's client area.
                childButton.Width = contentPanel.ClientSize.Width - 12
                childButton.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
                childButton.Visible = True
                childButton.BringToFront()
                nextTop += childHeight + childGap
            End If
        Next

        sectionPanel.Controls.Add(contentPanel)
        sectionPanel.Controls.Add(headerButton)
        ' The accent strip, divider and arrow are children of the header button. The arrow covers
        ' part of the header, so it gets its own Click handler below.
        headerButton.Controls.Add(accentPanel)
        headerButton.Controls.Add(dividerPanel)
        headerButton.Controls.Add(arrowLabel)
        accentPanel.BringToFront()
        dividerPanel.BringToFront()
        arrowLabel.BringToFront()

        ' All per-section state lives in the panel's Tag. Toggle, animate and resize read it back
        ' with TryCast and skip panels without it.
        Dim info As New SidebarAccordionSectionInfo()
        info.HeaderButton = headerButton
        info.ArrowLabel = arrowLabel
        info.AccentPanel = accentPanel
        info.ContentPanel = contentPanel
        info.HeaderHeight = headerHeight
        info.ExpandedHeight = headerHeight + contentHeight
        info.TargetHeight = headerHeight
        info.IsExpanded = False
        info.AnimationTimer = New Timer()
        ' A 15 ms tick drives AnimateSidebarAccordionSection for this panel.
        info.AnimationTimer.Interval = 15
        AddHandler info.AnimationTimer.Tick,
        Sub(sender As Object, e As EventArgs)
            AnimateSidebarAccordionSection(sectionPanel)
        End Sub
        sectionPanel.Tag = info

        AddHandler headerButton.Click,
        Sub(sender As Object, e As EventArgs)
            ToggleSidebarAccordionSection(sectionPanel)
        End Sub
        AddHandler arrowLabel.Click,
        Sub(sender As Object, e As EventArgs)
            ToggleSidebarAccordionSection(sectionPanel)
        End Sub

        sidebarAccordionSections.Add(sectionPanel)
        sidebarAccordionHost.Controls.Add(sectionPanel)
    End Sub

    ''' <summary>
    ''' Gives accordion behaviour: every other section is collapsed and the chosen one flips. After
    ''' a click at most one section is open, and clicking an open section closes it.
    ''' </summary>
    Private Sub ToggleSidebarAccordionSection(ByVal selectedSection As Panel)
        If selectedSection Is Nothing Then Exit Sub
        Dim info = TryCast(selectedSection.Tag, SidebarAccordionSectionInfo)
        If info Is Nothing Then Exit Sub

        Dim expandSection As Boolean = Not info.IsExpanded

        If sidebarAccordionHost IsNot Nothing Then
            ' Layout is suspended so the host reflows once after all section heights change, not
            ' once per section.
            sidebarAccordionHost.SuspendLayout()
        End If

        For i As Integer = 0 To sidebarAccordionSections.Count - 1
            Dim sectionPanel As Panel = sidebarAccordionSections(i)
            If sectionPanel IsNot selectedSection Then
                StartSidebarAccordionAnimation(sectionPanel, False)
            End If
        Next

        StartSidebarAccordionAnimation(selectedSection, expandSection)

        If sidebarAccordionHost IsNot Nothing Then
            sidebarAccordionHost.ResumeLayout(True)
        End If
    End Sub

    ''' <summary>
    ''' Sets a section open or closed. It stops any running step timer, records the target, sets the
    ''' height directly to it, and updates the arrow glyph, header colour and accent strip to match.
    ''' </summary>
    Private Sub StartSidebarAccordionAnimation(ByVal sectionPanel As Panel, ByVal expandSection As Boolean)
        If sectionPanel Is Nothing OrElse sectionPanel.IsDisposed Then Exit Sub
        Dim info = TryCast(sectionPanel.Tag, SidebarAccordionSectionInfo)
        If info Is Nothing Then Exit Sub

        If info.AnimationTimer IsNot Nothing Then
            info.AnimationTimer.Stop()
        End If

        info.IsExpanded = expandSection
        info.TargetHeight = If(expandSection, info.ExpandedHeight, info.HeaderHeight)
        sectionPanel.Height = info.TargetHeight

        If info.ArrowLabel IsNot Nothing Then
            info.ArrowLabel.Text = If(expandSection, "▼", "◀")
        End If

        If info.HeaderButton IsNot Nothing Then
            info.HeaderButton.BackColor = If(expandSection, Color.FromArgb(31, 49, 81), Color.FromArgb(20, 31, 56))
        End If

        If info.AccentPanel IsNot Nothing Then
            info.AccentPanel.Visible = expandSection
        End If
    End Sub

    ''' <summary>
    ''' Moves the section 12 px toward TargetHeight per tick, clamping at the target, and stops the
    ''' timer on arrival. Example: going from 30 to 154 takes 11 ticks; ten reach 150 and the
    ''' eleventh is clamped to 154.
    ''' </summary>
    Private Sub AnimateSidebarAccordionSection(ByVal sectionPanel As Panel)
        If sectionPanel Is Nothing Then Exit Sub
        Dim info = TryCast(sectionPanel.Tag, SidebarAccordionSectionInfo)
        If info Is Nothing Then Exit Sub

        Dim stepSize As Integer = 12
        If sectionPanel.Height < info.TargetHeight Then
            sectionPanel.Height = Math.Min(info.TargetHeight, sectionPanel.Height + stepSize)
        ElseIf sectionPanel.Height > info.TargetHeight Then
            sectionPanel.Height = Math.Max(info.TargetHeight, sectionPanel.Height - stepSize)
        End If

        If sectionPanel.Height = info.TargetHeight Then
            info.AnimationTimer.Stop()
        End If

        If sidebarAccordionHost IsNot Nothing Then
            ' Makes the host re-place the following sections after this section's height changes.
            sidebarAccordionHost.PerformLayout()
        End If
    End Sub

    ''' <summary>
    ''' Refits the host to the sidebar, then resizes every section, header, content panel and child
    ''' button using the same width rules as at creation.
    ''' </summary>
    Private Sub ResizeSidebarAccordion()
        If sidebarAccordionHost Is Nothing OrElse sidebarAccordionHost.IsDisposed Then Exit Sub

        sidebarAccordionHost.Left = 0
        ' The host sits 105 px from the top and ends 60 px above the sidebar's bottom (165 px in
        ' total), never shorter than 100 px.
        sidebarAccordionHost.Top = 105
        sidebarAccordionHost.Width = pnlSidebar.ClientSize.Width
        sidebarAccordionHost.Height = Math.Max(100, pnlSidebar.ClientSize.Height - 165)

        Dim sectionWidth As Integer = Math.Max(170, sidebarAccordionHost.ClientSize.Width - 13)
        For i As Integer = 0 To sidebarAccordionSections.Count - 1
            Dim sectionPanel As Panel = sidebarAccordionSections(i)
            sectionPanel.Width = sectionWidth
            Dim info = TryCast(sectionPanel.Tag, SidebarAccordionSectionInfo)
            If info IsNot Nothing Then
                info.HeaderButton.Width = sectionWidth
                info.ContentPanel.Width = sectionWidth
                For Each ctrl As Control In info.ContentPanel.Controls
                    Dim btn = TryCast(ctrl, Button)
                    If btn IsNot Nothing Then
                        btn.Width = info.ContentPanel.ClientSize.Width - 12
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Tears the accordion down. It stops and disposes each section's timer and moves its buttons
    ''' back to pnlSidebar, hidden. Then it removes and disposes the host.
    ''' </summary>
    Private Sub RemoveSidebarAccordion()
        If sidebarAccordionSections IsNot Nothing Then
            For Each sectionPanel As Panel In sidebarAccordionSections
                Dim info = TryCast(sectionPanel.Tag, SidebarAccordionSectionInfo)
                If info IsNot Nothing Then
                    If info.AnimationTimer IsNot Nothing Then
                        info.AnimationTimer.Stop()
                        info.AnimationTimer.Dispose()
                        info.AnimationTimer = Nothing
                    End If

                    If info.ContentPanel IsNot Nothing Then
                        ' Iterates backwards because each Remove shifts the later indexes down.
                        For index As Integer = info.ContentPanel.Controls.Count - 1 To 0 Step -1
                            Dim btn = TryCast(info.ContentPanel.Controls(index), Button)
                            If btn IsNot Nothing Then
                                info.ContentPanel.Controls.Remove(btn)
                                ' Buttons are reparented before the host is disposed. Disposing a
                                ' container disposes its child controls, so buttons left in place
                                ' would be destroyed with it.
                                pnlSidebar.Controls.Add(btn)
                                btn.Visible = False
                            End If
                        Next
                    End If
                End If
            Next
            sidebarAccordionSections.Clear()
        End If

        If sidebarAccordionHost IsNot Nothing Then
            Try
                pnlSidebar.Controls.Remove(sidebarAccordionHost)
            Catch
            End Try
            sidebarAccordionHost.Dispose()
            sidebarAccordionHost = Nothing
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Starts a 500 ms polling timer that later shows the release notes. Returns early if the form
    ''' is disposing, the notes were already shown this run, or a timer already exists, so repeated
    ''' calls don't stack timers. Errors are swallowed.
    ''' </summary>
    Private Sub ScheduleZenletra7ReleaseNotesAfterLoading()
        Try
            If Me.IsDisposed OrElse Me.Disposing Then Exit Sub
            If zenletra7ReleaseNotesShownThisRun Then Exit Sub

            If zenletra7ReleaseNotesAfterLoadingTimer IsNot Nothing Then
                Exit Sub
            End If

            zenletra7ReleaseNotesAfterLoadingTimer = New Timer()
            zenletra7ReleaseNotesAfterLoadingTimer.Interval = 500
            AddHandler zenletra7ReleaseNotesAfterLoadingTimer.Tick, AddressOf Zenletra7ReleaseNotesAfterLoading_Tick
            zenletra7ReleaseNotesAfterLoadingTimer.Start()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each tick returns without action until startup loading has completed, this form is visible,
    ''' enabled and not minimized, and no other form is open and visible. Only then does it stop
    ''' polling and show the notes.
    ''' </summary>
    Private Sub Zenletra7ReleaseNotesAfterLoading_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Me.IsDisposed OrElse Me.Disposing Then
                StopZenletra7ReleaseNotesAfterLoadingTimer()
                Exit Sub
            End If

            If Not startupLoadingCompleted Then
                Exit Sub
            End If

            If Not Me.Visible OrElse Not Me.Enabled OrElse WindowState = FormWindowState.Minimized Then
                Exit Sub
            End If

            ' Any other visible window, such as a dialog, postpones the notes to a later tick.
            For Each openForm As Form In Application.OpenForms
                If Not ReferenceEquals(openForm, Me) AndAlso Not openForm.IsDisposed AndAlso openForm.Visible Then
                    Exit Sub
                End If
            Next

            StopZenletra7ReleaseNotesAfterLoadingTimer()
            ShowZenletra7ReleaseNotesOnce()
        Catch
        End Try
    End Sub
End Class
