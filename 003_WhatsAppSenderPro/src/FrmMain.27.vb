' Handles the form's update-related screens: a what's-new dialog shown once per version, a web
' check that fills the sidebarUpdate fields from a JSON reply, a dashboard banner built from those
' fields, and the launch of an external updater before the application exits.
' CheckForDesktopUpdate stores a positive result through ShowSidebarUpdateCard. That method
' rebuilds the welcome screen when it is showing, so that AddDashboardUpdateAlert can read the new
' fields. The later helpers build a hidden sidebar subscription card, lay out the sidebar's bottom
' controls, choose the code used for subscription lookups, and fill the dashboard subscription
' fields for secondary devices.
Imports System.IO
Imports WhatsAppSenderPro.Design
Imports WhatsAppSenderPro.DesignSystem
Imports WhatsAppSenderPro.UI.Icons
Imports WhatsAppSenderPro.UI.Fonts
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Text
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports ClosedXML.Excel
Imports WhatsAppSenderPro.FrmUIEngine
Imports System.Threading
Imports System.ComponentModel

Partial Public Class FrmMain
    Inherits Form


    ''' <summary>
    ''' Stops the delayed-show timer, unhooks its Tick handler and disposes it, then clears the
    ''' field. Clearing the field makes a second call do nothing, and no tick can reach the handler
    ''' once the dialog has closed.
    ''' </summary>
    Private Sub StopZenletra7ReleaseNotesAfterLoadingTimer()
        If zenletra7ReleaseNotesAfterLoadingTimer IsNot Nothing Then
            zenletra7ReleaseNotesAfterLoadingTimer.Stop()
            RemoveHandler zenletra7ReleaseNotesAfterLoadingTimer.Tick, AddressOf Zenletra7ReleaseNotesAfterLoading_Tick
            zenletra7ReleaseNotesAfterLoadingTimer.Dispose()
            zenletra7ReleaseNotesAfterLoadingTimer = Nothing
        End If
    End Sub

    Private Sub ShowZenletra7ReleaseNotesOnce()
        Try
            If IsDisposed OrElse Disposing OrElse Not Visible Then Exit Sub

            Dim currentVersion As Version = Nothing
            If Not Version.TryParse(Application.ProductVersion, currentVersion) Then Exit Sub

            If currentVersion.CompareTo(New Version(1, 0, 2, 0)) < 0 Then Exit Sub

            Dim versionText As String = currentVersion.ToString(3)
            Dim registryKeyPath As String = "Software\DRAVOVO\Desktop"
            Dim lastVersion As String = ""

            ' A missing key or a read error leaves lastVersion empty, which never equals a version
            ' text, so the dialog is shown.
            Try
                Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(registryKeyPath, False)
                    If key IsNot Nothing Then
                        lastVersion = Convert.ToString(key.GetValue("LastReleaseNotesVersion", ""))
                    End If
                End Using
            Catch
            End Try

            If String.Equals(lastVersion, versionText, StringComparison.OrdinalIgnoreCase) Then Exit Sub
            If zenletra7ReleaseNotesShownThisRun Then Exit Sub

            ' Set before the dialog is built, so any later call in this run stops at the check
            ' above, even if the registry write below fails.
            zenletra7ReleaseNotesShownThisRun = True

            ' Borderless, so the rounded outline drawn in the Paint handler is the only frame; the
            ' 1-pixel padding keeps docked children off that outline.
            Dim dialog As New Form With {
                .Text = "DRAVOVO - ما الجديد",
                .StartPosition = FormStartPosition.CenterScreen,
                .FormBorderStyle = FormBorderStyle.None,
                .MaximizeBox = False,
                .MinimizeBox = False,
                .ShowInTaskbar = False,
                .ClientSize = New Size(610, 415),
                .BackColor = Color.FromArgb(247, 249, 252),
                .Font = New Font("Cairo", 9.0!),
                .RightToLeft = RightToLeft.Yes,
                .RightToLeftLayout = False,
                .Padding = New Padding(1)
            }

            AddHandler dialog.Paint,
                Sub(sender As Object, e As PaintEventArgs)
                    Dim frmShape As Form = CType(sender, Form)
                    ' The path is rebuilt from the client rectangle on every paint, so the outline
                    ' follows the dialog's current size.
                    Dim gBorder As System.Drawing.Drawing2D.GraphicsPath = CreateRoundedPath(frmShape.ClientRectangle, 14)
                    Using pen As New Pen(Color.FromArgb(216, 226, 240), 1)
                        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                        e.Graphics.DrawPath(pen, gBorder)
                    End Using
                End Sub

            Dim headerPanel As New Panel With {
                .Dock = DockStyle.Top,
                .Height = 105,
                .BackColor = Color.FromArgb(12, 36, 78)
            }

            Dim lblTitle As New Label With {
                .Text = "ما الجديد في DRAVOVO؟",
                .Font = New Font("Cairo", 15.0!, FontStyle.Bold),
                .ForeColor = Color.White,
                .TextAlign = ContentAlignment.MiddleCenter,
                .Dock = DockStyle.Top,
                .Height = 56
            }
            headerPanel.Controls.Add(lblTitle)

            Dim lblVer As New Label With {
                .Text = "تم تحديث المنصة إلى الإصدار " & versionText,
                .Font = New Font("Cairo", 9.0!),
                .ForeColor = Color.FromArgb(208, 223, 242),
                .TextAlign = ContentAlignment.MiddleCenter,
                .Dock = DockStyle.Bottom,
                .Height = 41
            }
            headerPanel.Controls.Add(lblVer)

            dialog.Controls.Add(headerPanel)

            Dim lblBody As New Label With {
                .Text = "أبرز التحسينات في هذا الإصدار",
                .Font = New Font("Cairo", 10.0!, FontStyle.Bold),
                .ForeColor = Color.FromArgb(12, 36, 78),
                .TextAlign = ContentAlignment.MiddleRight,
                .RightToLeft = RightToLeft.No
            }
            ' The header panel is 105 pixels tall, so starting at y 118 leaves a small gap below
            ' it.
            lblBody.SetBounds(34, 118, 540, 34)
            dialog.Controls.Add(lblBody)

            Dim rtbNotes As New RichTextBox With {
                .ReadOnly = True,
                .TabStop = False,
                .BorderStyle = System.Windows.Forms.BorderStyle.None,
                .BackColor = Color.White,
                .ForeColor = Color.FromArgb(44, 57, 78),
                .Font = New Font("Cairo", 9.0!),
                .RightToLeft = RightToLeft.Yes,
                .ScrollBars = RichTextBoxScrollBars.Vertical,
                .DetectUrls = False
            }
            rtbNotes.SetBounds(26, 160, 558, 185)
            rtbNotes.Text = "• إضافة عبارات المناسبات والتوجيهات لإذن الدخول، مع إمكانية الاختيار والتعديل." & vbCrLf & vbCrLf &
                "• تحسين طباعة الأذونات: الشعارات والمسافات ووضوح بيانات الطالب والتاريخ." & vbCrLf & vbCrLf &
                "• تحسين شكل القائمة الجانبية وفتح الأقسام وإغلاقها." & vbCrLf & vbCrLf &
                "• تحسينات في عرض بيانات التحضير ومدد التأخر."

            ' Selects all the text to right-align every paragraph at once, then collapses the
            ' selection so nothing is shown highlighted.
            rtbNotes.SelectionStart = 0
            rtbNotes.SelectionLength = rtbNotes.TextLength
            rtbNotes.SelectionAlignment = HorizontalAlignment.Right
            rtbNotes.SelectionLength = 0
            dialog.Controls.Add(rtbNotes)

            Dim btnOk As New Button With {
                .Name = "btnCloseReleaseNotes",
                .Text = "بدء الاستخدام",
                .Font = New Font("Cairo", 9.0!, FontStyle.Bold),
                .BackColor = Color.FromArgb(11, 48, 105),
                .ForeColor = Color.White,
                .FlatStyle = System.Windows.Forms.FlatStyle.Flat
            }
            btnOk.FlatAppearance.BorderSize = 0
            btnOk.Cursor = System.Windows.Forms.Cursors.Hand
            ' An x of 196 and a width of 218 leave 196 pixels on each side of the 610-pixel client
            ' area, which centres the button.
            btnOk.SetBounds(196, 362, 218, 40)
            btnOk.DialogResult = DialogResult.OK
            dialog.AcceptButton = btnOk
            dialog.Controls.Add(btnOk)

            ' The dialog is opened with Show rather than ShowDialog, so the Click handler closes
            ' it explicitly.
            AddHandler btnOk.Click,
                Sub(sender As Object, e As EventArgs)
                    dialog.Close()
                End Sub

            ' Closing the dialog also stops the delayed-show timer, so the timer cannot open the
            ' dialog again.
            AddHandler dialog.FormClosed,
                Sub(sender As Object, e As FormClosedEventArgs)
                    StopZenletra7ReleaseNotesAfterLoadingTimer()
                End Sub

            ' Modeless with the main form as owner, so this call returns at once. The version is
            ' then recorded below while the dialog is still open, which means it counts as seen
            ' even if the button is never pressed.
            dialog.Show(Me)

            Try
                ' CreateSubKey opens the key or creates it. A failed write is ignored, and then
                ' only the in-run flag stops the dialog from appearing again.
                Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(registryKeyPath)
                    If key IsNot Nothing Then
                        key.SetValue("LastReleaseNotesVersion", versionText, RegistryValueKind.String)
                    End If
                End Using
            Catch
            End Try

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Asks the update service about the current three-part version and caches the reply in the
    ''' sidebarUpdate fields. A failed or negative reply, or any exception such as a timeout after
    ''' 6.5 seconds, clears every field. A positive reply stores the download data here and passes
    ''' the version, notes and mandatory flag to ShowSidebarUpdateCard. The request is synchronous
    ''' and blocks the caller until a response or timeout.
    ''' </summary>
    Private Sub CheckForDesktopUpdate()
        Try
            ' Sets TLS 1.2 process-wide, for this request and for every later request that goes
            ' through ServicePointManager.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' New Version throws on a product version it cannot parse; that lands in the Catch,
            ' which clears the update state.
            Dim currentVersion As String = New Version(Application.ProductVersion).ToString(3)
            Dim apiUrl As String = "https://api.dravovo.example/api/desktop-update/latest?currentVersion=" & Uri.EscapeDataString(currentVersion)

            Dim request As HttpWebRequest = CType(WebRequest.Create(apiUrl), HttpWebRequest)
            request.Method = "GET"
            request.Timeout = 6500
            request.ReadWriteTimeout = 6500
            request.UserAgent = "DRAVOVO-Desktop-Updater"
            request.Proxy = WebRequest.DefaultWebProxy
            ' Uses the system proxy with the logged-on user's credentials.
            If request.Proxy IsNot Nothing Then request.Proxy.Credentials = CredentialCache.DefaultCredentials

            Dim responseText As String = ""
            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    responseText = reader.ReadToEnd()
                End Using
            End Using

            ' Both flags default to False when absent or malformed, so an update card follows only
            ' when both are explicitly true.
            Dim success As Boolean = ExtractUpdateJsonBoolean(responseText, "success")
            Dim updateAvailable As Boolean = ExtractUpdateJsonBoolean(responseText, "updateAvailable")

            If Not success OrElse Not updateAvailable Then
                sidebarUpdateAvailable = False
                sidebarUpdateVersion = ""
                sidebarUpdateDetailsText = ""
                sidebarUpdateMandatory = False
                sidebarUpdateDownloadUrl = ""
                sidebarUpdateFileExists = False
                sidebarUpdateSha256 = ""
                Exit Sub
            End If

            Dim latestVersion As String = ExtractUpdateJsonString(responseText, "latestVersion")
            Dim updateNotesText As String = ExtractUpdateJsonString(responseText, "notes")
            Dim isMandatory As Boolean = ExtractUpdateJsonBoolean(responseText, "isMandatory")
            sidebarUpdateDownloadUrl = ExtractUpdateJsonString(responseText, "downloadUrl")
            sidebarUpdateFileExists = ExtractUpdateJsonBoolean(responseText, "fileExists")
            sidebarUpdateSha256 = ExtractUpdateJsonString(responseText, "sha256")

            ShowSidebarUpdateCard(latestVersion, updateNotesText, isMandatory)

        Catch ex As Exception
            sidebarUpdateAvailable = False
            sidebarUpdateVersion = ""
            sidebarUpdateDetailsText = ""
            sidebarUpdateMandatory = False
            sidebarUpdateDownloadUrl = ""
            sidebarUpdateFileExists = False
            sidebarUpdateSha256 = ""
        End Try
    End Sub

    ''' <summary>
    ''' Reads a string field with a regex instead of a JSON parser. The first matching "name":
    ''' "value" pair anywhere in the text wins, at any nesting level, and the name is matched
    ''' case-insensitively. The capture allows escaped characters, so a value written as say \"hi\"
    ''' comes back as say "hi" after Regex.Unescape. A missing field, a non-string value or blank
    ''' input gives an empty string, never Nothing.
    ''' </summary>
    Private Function ExtractUpdateJsonString(json As String, fieldName As String) As String
        If String.IsNullOrWhiteSpace(json) Then Return ""
        Dim pattern As String = """" & Regex.Escape(fieldName) & """\s*:\s*""((?:\\.|[^""\\])*)"""
        Dim m As Match = Regex.Match(json, pattern, RegexOptions.IgnoreCase)
        If Not m.Success Then Return ""
        Return Regex.Unescape(m.Groups(1).Value)
    End Function

    ''' <summary>
    ''' Accepts only an unquoted true or false after the field name, in any letter case. So
    ''' "fileExists": TRUE gives True, while "fileExists": "true" or a value of 1 gives False, as
    ''' does a missing field or blank input.
    ''' </summary>
    Private Function ExtractUpdateJsonBoolean(json As String, fieldName As String) As Boolean
        If String.IsNullOrWhiteSpace(json) Then Return False
        Dim pattern As String = """" & Regex.Escape(fieldName) & """\s*:\s*(true|false)"
        Dim m As Match = Regex.Match(json, pattern, RegexOptions.IgnoreCase)
        If Not m.Success Then Return False
        Return String.Equals(m.Groups(1).Value, "true", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Records the update details and rebuilds the welcome dashboard only when that page is present
    ''' in the main content, so AddDashboardUpdateAlert reads the new values. When another page is
    ''' showing, nothing is redrawn. Trim needs non-Nothing text; the shown caller passes
    ''' ExtractUpdateJsonString results, which are never Nothing.
    ''' </summary>
    Private Sub ShowSidebarUpdateCard(versionNumber As String, updateDetails As String, isMandatory As Boolean)
        sidebarUpdateAvailable = True
        sidebarUpdateVersion = versionNumber.Trim()
        sidebarUpdateDetailsText = updateDetails.Trim()
        sidebarUpdateMandatory = isMandatory
        If pnlMainContent IsNot Nothing AndAlso pnlMainContent.Controls.ContainsKey("pnlWelcomeDashboard") Then
            ShowWelcomeScreen()
        End If
    End Sub
    ''' <summary>
    ''' Builds the update banner at (x, y) with width w inside parent, and does nothing unless an
    ''' update is cached. One accent colour, red when the update is mandatory and orange otherwise,
    ''' is shared by the strip, the title and the main button. Buttons are placed from the right:
    ''' with w = 400 the update button sits at x 281 and the later button at 281 - 78 - 8 = 195. The
    ''' later button is left out for mandatory updates.
    ''' </summary>
    Private Sub AddDashboardUpdateAlert(parent As Panel, x As Integer, y As Integer, w As Integer)
        If Not sidebarUpdateAvailable Then Exit Sub

        Dim accentColor As Color = If(sidebarUpdateMandatory, Color.FromArgb(205, 55, 55), Color.FromArgb(245, 124, 0))

        Dim pnlAlert As New Panel With {
            .Name = "pnlDashboardUpdateAlert",
            .Location = New Point(x, y),
            .Size = New Size(w, 108),
            .BackColor = Color.FromArgb(255, 249, 239)
        }
        parent.Controls.Add(pnlAlert)

        Dim pnlAccent As New Panel With {
            .Dock = DockStyle.Right,
            .Width = 6,
            .BackColor = accentColor
        }
        pnlAlert.Controls.Add(pnlAccent)

        ' The labels run from x 12 to w - 20, which keeps them clear of the 6-pixel accent strip
        ' docked on the right.
        Dim lblTitle As New Label With {
            .Text = If(sidebarUpdateMandatory, "تحديث مهم ومطلوب", "يتوفر إصدار جديد من DRAVOVO"),
            .Location = New Point(12, 5),
            .Size = New Size(w - 32, 26),
            .Font = New Font("Cairo", 9.5!, FontStyle.Bold),
            .ForeColor = accentColor,
            .TextAlign = ContentAlignment.MiddleRight,
            .RightToLeft = RightToLeft.No
        }
        pnlAlert.Controls.Add(lblTitle)

        Dim lblVersion As New Label With {
            .Text = "الإصدار الجديد: " & sidebarUpdateVersion,
            .Location = New Point(12, 31),
            .Size = New Size(w - 32, 22),
            .Font = New Font("Cairo", 8.0!, FontStyle.Bold),
            .ForeColor = Color.FromArgb(45, 55, 70),
            .TextAlign = ContentAlignment.MiddleRight,
            .RightToLeft = RightToLeft.No
        }
        pnlAlert.Controls.Add(lblVersion)

        Dim lblDetails As New Label With {
            .Text = "أبرز التحسينات: " & sidebarUpdateDetailsText,
            .Location = New Point(12, 51),
            .Size = New Size(w - 32, 22),
            .Font = New Font("Cairo", 7.5!, FontStyle.Regular),
            .ForeColor = Color.FromArgb(80, 85, 95),
            .TextAlign = ContentAlignment.MiddleRight,
            .RightToLeft = RightToLeft.No
        }
        pnlAlert.Controls.Add(lblDetails)

        Dim btnUpdate As New Button With {
            .Name = "btnDashboardUpdateNow",
            .Text = "تحديث الآن",
            .Size = New Size(105, 28),
            .Location = New Point(w - 105 - 14, 78),
            .Font = New Font("Cairo", 8.0!, FontStyle.Bold),
            .BackColor = accentColor,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand
        }
        btnUpdate.FlatAppearance.BorderSize = 0
        AddHandler btnUpdate.Click, AddressOf btnSidebarUpdateNow_Click
        pnlAlert.Controls.Add(btnUpdate)

        If Not sidebarUpdateMandatory Then
            Dim btnLater As New Button With {
                .Name = "btnDashboardUpdateLater",
                .Text = "لاحقًا",
                .Size = New Size(78, 28),
                .Location = New Point(btnUpdate.Left - 78 - 8, 78),
                .Font = New Font("Cairo", 8.0!, FontStyle.Bold),
                .BackColor = Color.FromArgb(83, 96, 118),
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat,
                .Cursor = Cursors.Hand
            }
            btnLater.FlatAppearance.BorderSize = 0
            AddHandler btnLater.Click, AddressOf btnSidebarUpdateLater_Click
            pnlAlert.Controls.Add(btnLater)
        End If

        ' Moves the docked accent strip to the top of the z-order so the other children cannot
        ' cover it.
        pnlAccent.BringToFront()
    End Sub
    ''' <summary>
    ''' Hides an optional banner for the rest of the run by clearing only the availability flag; the
    ''' download fields stay set. Mandatory updates cannot be dismissed here. The dashboard is
    ''' redrawn only when it is present.
    ''' </summary>
    Private Sub btnSidebarUpdateLater_Click(sender As Object, e As EventArgs)
        If sidebarUpdateMandatory Then Exit Sub
        sidebarUpdateAvailable = False
        If pnlMainContent IsNot Nothing AndAlso pnlMainContent.Controls.ContainsKey("pnlWelcomeDashboard") Then
            ShowWelcomeScreen()
        End If
    End Sub

    ''' <summary>
    ''' Hands the cached update to the external updater in the startup folder and then quits. It
    ''' checks, in order, that the server reported a file and a URL, that the updater exists
    ''' locally, and that the user confirms. Any answer other than Yes stops here.
    ''' </summary>
    Private Sub btnSidebarUpdateNow_Click(sender As Object, e As EventArgs)
        If Not sidebarUpdateFileExists OrElse sidebarUpdateDownloadUrl.Trim() = "" Then
            AppMsg.Warning("ملف التحديث غير متوفر على السيرفر حاليًا.")
            Exit Sub
        End If

        Dim updaterPath As String = Path.Combine(Application.StartupPath, "IxteNex.exe")
        If Not File.Exists(updaterPath) Then
            AppMsg.Warning("لم يتم العثور على برنامج التحديث:" & vbCrLf & updaterPath)
            Exit Sub
        End If

        Dim answer As DialogResult = AppMsg.Confirm("سيتم إغلاق DRAVOVO وتثبيت الإصدار " & sidebarUpdateVersion & vbCrLf & "هل تريد المتابعة؟")
        If answer <> DialogResult.Yes Then Exit Sub

        Try
            Dim q As String = ChrW(34)
            Dim psi As New ProcessStartInfo()
            psi.FileName = updaterPath
            psi.WorkingDirectory = Application.StartupPath
            psi.UseShellExecute = True
            ' The arguments are, in order: the quoted URL, the quoted hash, the quoted path of
            ' this executable, the unquoted process id, the quoted version and the quoted notes.
            ' Double quotes inside the values become apostrophes, so each value stays a single
            ' argument.
            psi.Arguments = q & sidebarUpdateDownloadUrl.Replace(q, "'") & q & " " & q & sidebarUpdateSha256.Replace(q, "'") & q & " " & q & Application.ExecutablePath & q & " " & Process.GetCurrentProcess().Id.ToString() & " " & q & sidebarUpdateVersion.Replace(q, "'") & q & " " & q & sidebarUpdateDetailsText.Replace(q, "'") & q

            Process.Start(psi)
            ' The application exits only if Start did not throw. A failed launch shows the error
            ' and leaves the application running.
            Application.Exit()
        Catch ex As Exception
            AppMsg.Error("تعذر تشغيل برنامج التحديث:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the subscription card once and attaches it to the sidebar. A missing sidebar or a
    ''' live card makes this do nothing, while a disposed card is rebuilt. The label tops of 5, 27,
    ''' 51 and 77, with heights of 21 to 24, stack inside the 112-pixel panel, and the last one ends
    ''' at 101. The labels are kept in fields even though the card is left hidden.
    ''' </summary>
    Private Sub EnsureSidebarSubscriptionCard()
        If pnlSidebar Is Nothing Then Exit Sub
        If pnlSidebarSubscription IsNot Nothing AndAlso Not pnlSidebarSubscription.IsDisposed Then Exit Sub

        pnlSidebarSubscription = New Panel With {
            .Name = "pnlSidebarSubscription",
            .Height = 112,
            .BackColor = Color.FromArgb(25, 39, 68),
            .RightToLeft = RightToLeft.No,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }

        Dim pnlAccent As New Panel With {
            .Name = "pnlSidebarSubscriptionAccent",
            .Width = 4,
            .Dock = DockStyle.Right,
            .BackColor = Color.FromArgb(20, 190, 170)
        }
        pnlSidebarSubscription.Controls.Add(pnlAccent)

        lblSidebarSubscriptionHeader = CreateSidebarSubscriptionLabel("lblSidebarSubscriptionHeader", 5, 21, 8.0F, FontStyle.Bold, Color.FromArgb(125, 196, 212))
        lblSidebarSubscriptionHeader.Text = "بيانات الاشتراك  |  الإصدار " & Application.ProductVersion
        lblSidebarSubscriptionPlan = CreateSidebarSubscriptionLabel("lblSidebarSubscriptionPlan", 27, 23, 9.0F, FontStyle.Bold, Color.White)
        lblSidebarSubscriptionPlan.Text = "جاري تحميل الاشتراك..."
        lblSidebarSubscriptionStatus = CreateSidebarSubscriptionLabel("lblSidebarSubscriptionStatus", 51, 23, 8.0F, FontStyle.Bold, Color.FromArgb(120, 210, 150))
        lblSidebarSubscriptionStatus.Text = "جاري التحقق..."
        lblSidebarSubscriptionLimits = CreateSidebarSubscriptionLabel("lblSidebarSubscriptionLimits", 77, 24, 7.5F, FontStyle.Regular, Color.FromArgb(205, 215, 230))
        lblSidebarSubscriptionLimits.Text = ""

        pnlSidebarSubscription.Controls.Add(lblSidebarSubscriptionHeader)
        pnlSidebarSubscription.Controls.Add(lblSidebarSubscriptionPlan)
        pnlSidebarSubscription.Controls.Add(lblSidebarSubscriptionStatus)
        pnlSidebarSubscription.Controls.Add(lblSidebarSubscriptionLimits)
        pnlSidebar.Controls.Add(pnlSidebarSubscription)
        pnlSidebarSubscription.BringToFront()
        pnlAccent.BringToFront()

        ' Subscription details are hidden from the main sidebar intentionally.
        pnlSidebarSubscription.Visible = False

    End Sub

    ''' <summary>
    ''' Shared factory for the card's labels: left at 8, no autosizing, right-aligned text, and
    ''' anchored top, left and right so their width follows the panel when it resizes.
    ''' </summary>
    Private Function CreateSidebarSubscriptionLabel(controlName As String, topValue As Integer, heightValue As Integer, fontSize As Single, fontStyleValue As FontStyle, textColor As Color) As Label
        Return New Label() With {
            .Name = controlName,
            .Left = 8,
            .Top = topValue,
            .Height = heightValue,
            .AutoSize = False,
            .Font = New Font("Cairo", fontSize, fontStyleValue),
            .ForeColor = textColor,
            .BackColor = Color.Transparent,
            .TextAlign = ContentAlignment.MiddleRight,
            .RightToLeft = RightToLeft.No,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
    End Function

    ''' <summary>
    ''' Recomputes the bottom of the sidebar. The switch button, shown only for complex activations,
    ''' sits 8 pixels above the close button but never higher than y 110. The accordion fills from y
    ''' 105 down to 8 pixels above the highest action control. Example: a close button at 600 and a
    ''' switch height of 36 put the switch at 556, giving the accordion 556 - 105 - 8 = 443, and
    ''' never less than 100.
    ''' </summary>
    Private Sub ArrangeSidebarSubscriptionArea()
        ' The main sidebar must not show subscription details.
        If pnlSidebarSubscription IsNot Nothing Then pnlSidebarSubscription.Visible = False

        ' Without a close button, a point 12 pixels above the sidebar's bottom is used as the
        ' lower limit.
        Dim actionTop As Integer = If(btnCloseApp IsNot Nothing, btnCloseApp.Top, pnlSidebar.ClientSize.Height - 12)

        If btnSidebarSchoolSwitch IsNot Nothing AndAlso Not btnSidebarSchoolSwitch.IsDisposed Then
            btnSidebarSchoolSwitch.Visible = IsComplexActivation()
            If btnSidebarSchoolSwitch.Visible Then
                btnSidebarSchoolSwitch.Left = 6
                btnSidebarSchoolSwitch.Width = Math.Max(80, pnlSidebar.ClientSize.Width - 12)
                btnSidebarSchoolSwitch.Top = Math.Max(110, btnCloseApp.Top - btnSidebarSchoolSwitch.Height - 8)
                btnSidebarSchoolSwitch.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
                actionTop = btnSidebarSchoolSwitch.Top
                btnSidebarSchoolSwitch.BringToFront()
            End If
        End If

        If sidebarAccordionHost IsNot Nothing AndAlso Not sidebarAccordionHost.IsDisposed Then
            sidebarAccordionHost.Top = 105
            sidebarAccordionHost.Height = Math.Max(100, actionTop - sidebarAccordionHost.Top - 8)
        End If

        ' The close button is raised last so it stays above the accordion and the switch wherever
        ' they overlap.
        If btnCloseApp IsNot Nothing Then btnCloseApp.BringToFront()
    End Sub

    ''' <summary>
    ''' Chooses the code used to look up the subscription. A secondary device returns its main
    ''' activation code, or empty when there is none. Otherwise a saved main activation wins when
    ''' its flag is "1", it has a code, and its stored ministry-number value equals the platform
    ''' device key. Failing that, the settings code is used if it has the complex prefix. If it
    ''' lacks the prefix, the ComplexCode line of the schools file can replace it, but only when the
    ''' active school matches an entry in that file.
    ''' </summary>
    Private Function GetCurrentSubscriptionLookupCode() As String
        If ModuleConnection.IsSecondaryDevice Then
            Dim secondaryCode As String = ""
            Dim secondaryMinistryNumber As String = ""
            Dim secondaryDeviceKey As String = ""
            If TryGetSecondaryMainComplexActivation(secondaryCode, secondaryMinistryNumber, secondaryDeviceKey) Then
                Return secondaryCode
            End If
            Return ""
        End If

        Dim platformEnabled As String = ""
        Dim savedPlatformCode As String = ""
        Dim savedDeviceKey As String = ""
        Dim savedMinistryNumber As String = ""

        If TryReadMainComplexActivation(platformEnabled, savedPlatformCode, savedDeviceKey, savedMinistryNumber) Then
            If String.Equals(platformEnabled, "1", StringComparison.Ordinal) AndAlso
               Not String.IsNullOrWhiteSpace(savedPlatformCode) AndAlso
               Not String.IsNullOrWhiteSpace(savedMinistryNumber) AndAlso
               String.Equals(savedMinistryNumber, GetPlatformDeviceKey(), StringComparison.OrdinalIgnoreCase) Then
                Return savedPlatformCode.Trim()
            End If

            If String.Equals(platformEnabled, "1", StringComparison.Ordinal) AndAlso
               Not String.IsNullOrWhiteSpace(savedPlatformCode) AndAlso
               Not savedPlatformCode.StartsWith(COMPLEX_CODE_PREFIX, StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.IsNullOrWhiteSpace(savedMinistryNumber) AndAlso
               String.Equals(savedMinistryNumber, GetPlatformDeviceKey(), StringComparison.OrdinalIgnoreCase) Then
                Return savedPlatformCode.Trim()
            End If
        End If

        Dim activationCode As String = GetSystemSetting("PlatformActivationSchoolCode", "").Trim()
        If activationCode.StartsWith(COMPLEX_CODE_PREFIX, StringComparison.OrdinalIgnoreCase) Then
            Return activationCode
        Else
            Try
                Dim activeDatabase As String = If(ModuleConnection.ActiveSchoolDatabase, "").Trim()
                Dim activeMinistryNumber As String = If(ModuleConnection.ActiveSchoolMinistryNumber, "").Trim()
                Dim activeDeviceKey As String = GetPlatformDeviceKey()
                ' With no active school or no schools file there is nothing to match, so the
                ' settings code is returned as it is.
                If activeDatabase = "" OrElse activeMinistryNumber = "" OrElse Not File.Exists(ComplexSchoolsFile) Then Return activationCode

                Dim activeSchools As List(Of ComplexSchoolEntry) = LoadComplexSchools()
                If Not activeSchools.Any(Function(s) MatchesComplexSchoolEntry(s, activeDatabase, activeMinistryNumber, activeDeviceKey)) Then Return activationCode

                ' Only the first ComplexCode= line counts. If its value lacks the prefix, the loop
                ' stops and the settings code is returned.
                Dim lines() As String = File.ReadAllLines(ComplexSchoolsFile, Encoding.UTF8)
                For Each rawLine As String In lines
                    Dim line As String = rawLine.Trim()
                    If line.StartsWith("ComplexCode=", StringComparison.OrdinalIgnoreCase) Then
                        Dim cachedCode As String = line.Substring("ComplexCode=".Length).Trim()
                        If cachedCode.StartsWith(COMPLEX_CODE_PREFIX, StringComparison.OrdinalIgnoreCase) Then
                            Return cachedCode
                        End If
                        Exit For
                    End If
                Next
            Catch
            End Try
            Return activationCode
        End If

    End Function


    ''' <summary>
    ''' On secondary devices only, fills the dashboard subscription fields with the active school's
    ''' identity instead of plan data. Blank warning text gives a green status naming the current
    ''' stage; any other warning text is shown in orange instead. The plan falls back to a generic
    ''' label when the school name is empty, and the limits line stays empty when no ministry number
    ''' is known.
    ''' </summary>
    Private Sub ShowSecondarySchoolIdentity(warningText As String)
        If Not ModuleConnection.IsSecondaryDevice Then Exit Sub
        dashboardSubscriptionAvailable = True
        dashboardSubscriptionPlan = If(ModuleConnection.ActiveSchoolName, "").Trim()
        If dashboardSubscriptionPlan = "" Then dashboardSubscriptionPlan = "بيانات المدرسة"
        Dim ministryText As String = If(ModuleConnection.ActiveSchoolMinistryNumber, "").Trim()
        dashboardSubscriptionLimits = If(ministryText = "", "", "الرقم الوزاري: " & ministryText)
        If String.IsNullOrWhiteSpace(warningText) Then
            dashboardSubscriptionStatus = "● المدرسة الحالية: " & GetActiveComplexStageDisplayName()
            dashboardSubscriptionStatusColor = Color.FromArgb(0, 145, 95)
        Else
            dashboardSubscriptionStatus = "● " & warningText
            dashboardSubscriptionStatusColor = Color.FromArgb(245, 124, 0)
        End If
        dashboardSubscriptionLimitsColor = Color.FromArgb(90, 100, 115)

    End Sub

End Class
