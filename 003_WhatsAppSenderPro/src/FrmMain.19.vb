' Extends the main form with location lookup, settings storage and a backup page. A map link is
' searched for a latitude/longitude pair with three regex patterns in turn, or a typed address is
' sent to the OpenStreetMap Nominatim search service; both paths accept a pair only after
' IsValidCoordinates checks its ranges. Settings live in the SystemSettings table, except a fixed
' group of activation names. Those are also kept in a per-user file of Name=Base64 lines, which is
' read first and refilled from the database when a value comes from there. The backup page builds
' its card and buttons in code and wires them to handlers, and ShowStyledMessage is the modal
' dialog used for the notices raised here.
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Net

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

#Region "إحداثيات الموقع - Google Maps"

    ''' <summary>
    ''' Returns True only when one of the three patterns gives a pair that passes
    ''' IsValidCoordinates. The outputs are cleared first, but a match that then fails validation
    ''' leaves its text in them, so callers should trust the Boolean and not the outputs when it is
    ''' False.
    ''' </summary>
    Private Function TryExtractMapCoordinates(mapUrl As String, ByRef latitude As String, ByRef longitude As String) As Boolean
        Try
            latitude = ""
            longitude = ""

            If mapUrl Is Nothing Then Return False

            Dim value As String = mapUrl.Trim()

            If value = "" Then Return False

            ' Decoding turns escaped separators such as %2C and %40 back into commas and @, so the
            ' patterns below also work on links copied from a browser address bar.
            value = Uri.UnescapeDataString(value)

            ' 1) النمط الطبيعي في Google Maps: @24.7136,46.6753,17z
            Dim match As Match = Regex.Match(value, "@(-?\d+(?:\.\d+)?),\s*(-?\d+(?:\.\d+)?)")

            ' For a link like .../place/@24.7136,46.6753,17z the groups are 24.7136 and 46.6753;
            ' the zoom part 17z is not captured because the pattern stops after the second number.
            If match.Success Then
                latitude = match.Groups(1).Value
                longitude = match.Groups(2).Value

                If IsValidCoordinates(latitude, longitude) Then
                    Return True
                End If
            End If

            ' 2) نمط آخر مفيد أحيانًا داخل الروابط:
            ' !3d24.7136!4d46.6753
            match = Regex.Match(value, "!3d(-?\d+(?:\.\d+)?)!4d(-?\d+(?:\.\d+)?)")

            ' Tried only when the @ form is absent or out of range; in this form the !3d marker
            ' carries latitude and !4d carries longitude.
            If match.Success Then
                latitude = match.Groups(1).Value
                longitude = match.Groups(2).Value

                If IsValidCoordinates(latitude, longitude) Then
                    Return True
                End If
            End If

            ' 3) كود مباشر داخل الرابط: 24.7136,46.6753
            match = Regex.Match(value, "(-?\d+(?:\.\d+)?)\s*,\s*(-?\d+(?:\.\d+)?)")

            ' The loosest pattern takes the first comma-separated pair of numbers anywhere in the
            ' text, so it also accepts a bare pasted pair like 24.7136 , 46.6753 with spaces
            ' around the comma.
            If match.Success Then
                latitude = match.Groups(1).Value
                longitude = match.Groups(2).Value

                If IsValidCoordinates(latitude, longitude) Then
                    Return True
                End If
            End If

        Catch
        End Try

        ' Reached when no pattern gives a valid pair, or when an exception above was swallowed by
        ' the empty Catch.
        Return False
    End Function

    ''' <summary>
    ''' Parsing uses the invariant culture so a dot is the decimal separator whatever the Windows
    ''' locale; text that Decimal.Parse rejects, including empty text or Nothing, lands in the Catch
    ''' and gives False. The bounds are inclusive: 90 and -180 pass, while 95 as latitude or -181 as
    ''' longitude fail.
    ''' </summary>
    Private Function IsValidCoordinates(latText As String, lngText As String) As Boolean
        Try
            Dim latValue As Decimal = Decimal.Parse(latText, Globalization.CultureInfo.InvariantCulture)
            Dim lngValue As Decimal = Decimal.Parse(lngText, Globalization.CultureInfo.InvariantCulture)

            If latValue < -90 OrElse latValue > 90 Then
                Return False
            End If

            If lngValue < -180 OrElse lngValue > 180 Then
                Return False
            End If

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks the Nominatim search endpoint for at most one match and reads lat and lon from the JSON
    ''' reply. Unlike TryExtractMapCoordinates, every False path here first shows the user a
    ''' message, so callers only need to act on the Boolean. The download is synchronous, so the
    ''' form is blocked until the reply arrives or fails.
    ''' </summary>
    Private Function GeocodeAddressByOpenStreetMap(addressText As String, ByRef latitude As String, ByRef longitude As String) As Boolean
        Try
            latitude = ""
            longitude = ""

            If addressText Is Nothing OrElse addressText.Trim() = "" Then
                ShowStyledMessage("تنبيه", "لم يتم إدخال عنوان للبحث.", "warning")
                Return False
            End If

            Try
                ' Sets TLS 1.2 on the process-wide ServicePointManager, which also applies to
                ' later web requests elsewhere in the application; if setting it fails, the
                ' request still goes ahead with the earlier protocol setting.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Catch
            End Try

            Dim value As String = addressText.Trim()

            ' لو المستخدم لم يكتب السعودية، نضيفها تلقائيًا
            If Not value.Contains("السعودية") AndAlso Not value.ToLower().Contains("saudi") Then
                ' Either the Arabic country name or "saudi" in any letter case counts as present,
                ' so "Saudi Arabia" is left alone while a bare district name gets the country
                ' appended after an Arabic comma.
                value = value & "، السعودية"
            End If

            ' EscapeDataString percent-encodes Arabic text, spaces and commas so the whole address
            ' stays one q parameter; limit=1 means the reply is either an empty array or a single
            ' result.
            Dim url As String = "https://nominatim.openstreetmap.org/search?format=json&limit=1&q=" & Uri.EscapeDataString(value)

            Using client As New WebClient()
                client.Encoding = Encoding.UTF8

                ' مهم لأن سياسة Nominatim تطلب User-Agent واضح
                client.Headers.Add("User-Agent", "WaslSchoolPlatform/1.0")
                ' Prefers Arabic with English as fallback; this only affects the place names in
                ' the reply, not the coordinates read below.
                client.Headers.Add("Accept-Language", "ar,en")

                Dim json As String = client.DownloadString(url)

                If json Is Nothing OrElse json.Trim() = "" Then
                    ShowStyledMessage("لم يتم العثور", "لم يرجع الموقع أي نتيجة." & vbCrLf & "جرّب كتابة العنوان بشكل أوضح.", "warning")
                    Return False
                End If

                ' An empty JSON array means the search ran but found nothing, which gets its own
                ' hint with an example address, separate from an empty body above.
                If json.Trim() = "[]" Then
                    ShowStyledMessage("لم يتم العثور", "لم يتم العثور على الموقع حسب العنوان المدخل." & vbCrLf & "جرّب مثلًا: مدرسة السعودية، البدائع، السعودية", "warning")
                    Return False
                End If

                ' The reply is scanned with regexes instead of a JSON parser. The patterns require
                ' the value in quotes, as in "lat":"24.7136", and capture everything between them;
                ' with limit=1 the first lat and lon belong to the one result.
                Dim latMatch As Match = Regex.Match(json, """lat""\s*:\s*""([^""]+)""")
                Dim lonMatch As Match = Regex.Match(json, """lon""\s*:\s*""([^""]+)""")

                If latMatch.Success AndAlso lonMatch.Success Then
                    latitude = latMatch.Groups(1).Value
                    longitude = lonMatch.Groups(1).Value

                    If IsValidCoordinates(latitude, longitude) Then
                        Return True
                    End If
                End If

                ' Reached when either field is missing or the pair is out of range; the outputs
                ' may already hold the rejected text at this point.
                ShowStyledMessage("تنبيه", "تم الوصول للموقع لكن لم نستطع قراءة الإحداثيات.", "warning")
            End Using
        Catch ex As Exception
            ' Network failures, HTTP error statuses and timeouts thrown by DownloadString all end
            ' here, with the exception text shown in the dialog.
            ShowStyledMessage("خطأ الاتصال", "تعذر جلب الإحداثيات تلقائيًا." & vbCrLf & ex.Message, "error")
        End Try

        Return False
    End Function

#End Region

#Region "أجهزة البصمة - التفعيل"

    ''' <summary>
    ''' Enabled only for the exact stored text 1. A missing row, a database failure
    ''' (GetSystemSetting then returns the default 0) or any other value such as "true" counts as
    ''' disabled.
    ''' </summary>
    Private Function IsFingerprintEnabled() As Boolean
        Return GetSystemSetting("EnableFingerprintDevices", "0") = "1"
    End Function

    Private Sub ShowFingerprintDisabledMessage()
        ShowStyledMessage("أجهزة البصمة غير مفعلة", "لم يتم تفعيل أجهزة البصمة في إعدادات النظام." & vbCrLf & "لتفعيلها انتقل إلى: الإعدادات > إعدادات النظام.", "warning")
    End Sub

#End Region


    ''' <summary>
    ''' Activation names are written to the local file first, and the database copy is best effort,
    ''' so an activation save succeeds even when the database write throws. Every other setting goes
    ''' only to the database and lets its exceptions reach the caller.
    ''' </summary>
    Friend Shared Sub SaveSystemSetting(settingName As String, settingValue As String)
        If IsPlatformActivationSetting(settingName) Then
            SavePlatformActivationFileSetting(settingName, settingValue)

            Try
                SaveSystemSettingToDatabase(settingName, settingValue)
            Catch
            End Try
        Else
            SaveSystemSettingToDatabase(settingName, settingValue)
        End If
    End Sub

    Private Shared Sub SaveSystemSettingToDatabase(settingName As String, settingValue As String)
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()

            ' The IF EXISTS / UPDATE / INSERT batch makes the save an upsert in one round trip, so
            ' saving the same name twice updates one row instead of adding a second.
            Dim query As String = "IF EXISTS (SELECT 1 FROM SystemSettings WHERE SettingName = @SettingName) " &
                                  "BEGIN" &
                                  "    UPDATE SystemSettings SET SettingValue = @SettingValue WHERE SettingName = @SettingName " &
                                  "END " &
                                  "ELSE " &
                                  "BEGIN" &
                                  "    INSERT INTO SystemSettings (SettingName, SettingValue) VALUES (@SettingName, @SettingValue) " &
                                  "END"

            Using cmd As New SqlCommand(query, conn)
                ' AddWithValue infers the parameter type from the .NET String, so both values are
                ' sent as nvarchar and stay out of the SQL text.
                cmd.Parameters.AddWithValue("@SettingName", settingName)
                cmd.Parameters.AddWithValue("@SettingValue", settingValue)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Looks in order at the activation file (activation names only), then the SystemSettings
    ''' table, then defaultValue. Any database error, including a failed connection, is swallowed
    ''' and gives defaultValue, so callers can't tell a missing row from an unreachable server.
    ''' </summary>
    Friend Shared Function GetSystemSetting(settingName As String, defaultValue As String) As String
        If IsPlatformActivationSetting(settingName) Then
            Dim fileValue As String = ""
            Dim foundInFile As Boolean = False

            ReadPlatformActivationFileSetting(settingName, fileValue, foundInFile)

            ' A name found in the file wins even if the database holds a different value; the
            ' database is not queried at all in that case.
            If foundInFile Then
                Return fileValue
            End If
        End If

        Dim result As String = defaultValue

        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()

                Dim query As String =
                        "SELECT SettingValue FROM SystemSettings WHERE SettingName = @SettingName"

                Using cmd As New SqlCommand(query, conn)
                    cmd.Parameters.AddWithValue("@SettingName", settingName)

                    Dim resultValue = cmd.ExecuteScalar()

                    ' Nothing means no row matched and DBNull means the row exists with a NULL
                    ' value; both fall through to defaultValue.
                    If resultValue IsNot Nothing AndAlso resultValue IsNot DBNull.Value Then
                        Dim dbValue As String = resultValue.ToString()

                        ' Copies an activation value that was missing from the file back into it,
                        ' so the next read is served from the file; a failed file write does not
                        ' stop the value being returned.
                        If IsPlatformActivationSetting(settingName) Then
                            Try
                                SavePlatformActivationFileSetting(settingName, dbValue)
                            Catch
                            End Try
                        End If

                        Return dbValue
                    End If
                End Using
            End Using
        Catch
        End Try

        Return result
    End Function

    ''' <summary>
    ''' The comparison is case-sensitive after trimming, so " PlatformActivated " qualifies but
    ''' "platformactivated" does not, even though the file lookups themselves ignore case.
    ''' </summary>
    Private Shared Function IsPlatformActivationSetting(settingName As String) As Boolean
        If settingName Is Nothing Then Return False

        Dim cleanName As String = settingName.Trim()

        If cleanName = "PlatformActivated" OrElse
           cleanName = "PlatformActivationSchoolCode" OrElse
           cleanName = "PlatformActivationSchoolName" OrElse
           cleanName = "PlatformActivationDeviceKey" OrElse
           cleanName = "PlatformActivationDate" Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The folder under the user's local application data is created on demand, so every caller can
    ''' write at once; this also makes the file belong to the Windows user, not the machine.
    ''' </summary>
    Private Shared Function GetPlatformActivationSettingsFilePath() As String
        Dim folderPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DRAVOVO")

        If Not Directory.Exists(folderPath) Then
            Directory.CreateDirectory(folderPath)
        End If

        Return Path.Combine(folderPath, "activation.settings")
    End Function

    ''' <summary>
    ''' Rewrites the whole file on each save. Existing lines go into a case-insensitive dictionary,
    ''' the one name is replaced or added, and all entries are written back. Each value is stored as
    ''' Base64 of its UTF-8 bytes, so values may contain = signs or line breaks without breaking the
    ''' one-line-per-setting format.
    ''' </summary>
    Friend Shared Sub SavePlatformActivationFileSetting(settingName As String, settingValue As String)
        Dim settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim filePath As String = GetPlatformActivationSettingsFilePath()

        If File.Exists(filePath) Then
            Dim currentLines() As String = File.ReadAllLines(filePath, Encoding.UTF8)

            For Each line As String In currentLines
                If String.IsNullOrWhiteSpace(line) Then Continue For

                Dim separatorIndex As Integer = line.IndexOf("="c)

                ' A line with no = or with an empty name is skipped; splitting at the first =
                ' keeps Base64 padding such as == inside the value.
                If separatorIndex > 0 Then
                    Dim encodedName As String = line.Substring(0, separatorIndex).Trim()
                    Dim encodedValue As String = line.Substring(separatorIndex + 1).Trim()

                    ' A value that is not valid Base64 is skipped here, so that line is dropped
                    ' when the file is written back below.
                    Try
                        Dim bytes() As Byte = Convert.FromBase64String(encodedValue)
                        Dim decodedValue As String = Encoding.UTF8.GetString(bytes)
                        settings(encodedName) = decodedValue
                    Catch
                    End Try
                End If
            Next
        End If

        ' settingName must not be Nothing, since it is trimmed without a check. Because keys
        ' ignore case, saving "platformactivated" updates an existing "PlatformActivated" entry
        ' and keeps its old spelling; a Nothing value is stored as an empty string.
        settings(settingName.Trim()) = If(settingValue, "")

        Dim newLines As New List(Of String)()

        For Each item In settings
            ' For example the value 1 encodes to MQ==, giving the line PlatformActivated=MQ==.
            Dim valueBytes() As Byte = Encoding.UTF8.GetBytes(If(item.Value, ""))
            Dim encodedValue As String = Convert.ToBase64String(valueBytes)
            newLines.Add(item.Key & "=" & encodedValue)
        Next

        ' Encoding.UTF8 writes a byte-order mark, which ReadAllLines with the same encoding strips
        ' on the next read, so the first name still compares cleanly.
        File.WriteAllLines(filePath, newLines.ToArray(), Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Returns the first line whose name matches ignoring case. A missing file leaves found False,
    ''' and any read or Base64 error resets to not found, which makes GetSystemSetting fall back to
    ''' the database.
    ''' </summary>
    Private Shared Sub ReadPlatformActivationFileSetting(settingName As String, ByRef settingValue As String, ByRef found As Boolean)
        settingValue = ""
        found = False

        Try
            Dim filePath As String = GetPlatformActivationSettingsFilePath()

            If Not File.Exists(filePath) Then Return

            Dim lines() As String = File.ReadAllLines(filePath, Encoding.UTF8)

            For Each line As String In lines
                If String.IsNullOrWhiteSpace(line) Then Continue For

                Dim separatorIndex As Integer = line.IndexOf("="c)

                If separatorIndex > 0 AndAlso String.Equals(line.Substring(0, separatorIndex).Trim(), settingName.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    Dim bytes() As Byte = Convert.FromBase64String(line.Substring(separatorIndex + 1).Trim())
                    settingValue = Encoding.UTF8.GetString(bytes)
                    found = True
                    Return
                End If
            Next
        Catch
            settingValue = ""
            found = False
        End Try
    End Sub


#Region "النسخ الاحتياطي القياسي"

    ''' <summary>
    ''' Builds the page in code. CreatePageContainer supplies the page panel, a white card with a
    ''' coloured accent strip and three labels goes on top, and five buttons are laid along the
    ''' bottom, each wired to its handler. Layout is suspended while controls are added, so the page
    ''' is laid out once at ResumeLayout.
    ''' </summary>
    Private Sub ShowBackupPage()
        Dim pnlPage As Panel = CreatePageContainer("النسخ الاحتياطي", "إنشاء نسخة احتياطية من قاعدة بيانات منصة DRAVOVO وحفظها بأمان")

        pnlPage.SuspendLayout()

        Dim pnlCard As New Panel()
        pnlCard.Name = "pnlBackupCard"
        pnlCard.Left = 35
        pnlCard.Top = 145
        pnlCard.Width = pnlPage.Width - 70
        pnlCard.Height = 260
        pnlCard.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlCard.BackColor = Color.White
        pnlCard.RightToLeft = RightToLeft.Yes

        Dim pnlAccent As New Panel()
        pnlAccent.Name = "pnlBackupAccent"
        pnlAccent.Width = 7
        pnlAccent.Height = pnlCard.Height - 40
        ' The strip sits 25 px inside the card's right edge, where right-to-left text starts, and
        ' its right anchor keeps it there when the card widens.
        pnlAccent.Left = pnlCard.Width - pnlAccent.Width - 25
        pnlAccent.Top = 20
        pnlAccent.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        pnlAccent.BackColor = Color.FromArgb(123, 31, 162)

        Dim textLeft As Integer = 35
        ' Text runs from 35 px to 25 px short of the strip. On a 1000 px page the card is 930 px
        ' wide and the strip starts at 930 - 7 - 25 = 898, so textWidth is 898 - 25 - 35 = 838.
        Dim textWidth As Integer = pnlAccent.Left - 25 - textLeft

        Dim lblTitle As New Label()
        lblTitle.Text = "نسخة احتياطية آمنة"
        lblTitle.AutoSize = False
        lblTitle.Left = textLeft
        lblTitle.Top = 35
        lblTitle.Width = textWidth
        lblTitle.Height = 40
        lblTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblTitle.Font = New Font("Cairo", 14, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(35, 45, 65)
        ' WinForms mirrors the alignment of controls set to RightToLeft.Yes, so MiddleLeft on the
        ' other labels and MiddleRight on this left-to-right title all put the text against the
        ' right edge.
        lblTitle.RightToLeft = RightToLeft.No
        lblTitle.TextAlign = ContentAlignment.MiddleRight

        Dim lblInfo As New Label()
        lblInfo.Text = "سيتم إنشاء نسخة احتياطية أساسية في قسم مستقل من الهارد، مثل D:\zenletra7Backups." & vbCrLf &
                       "ثم سيتم نسخها تلقائيًا إلى OneDrive و Google Drive إذا كانت مفعلة على الجهاز."
        lblInfo.AutoSize = False
        lblInfo.Left = textLeft
        lblInfo.Top = 90
        lblInfo.Width = textWidth
        lblInfo.Height = 80
        lblInfo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblInfo.Font = New Font("Cairo", 10, FontStyle.Regular)
        lblInfo.ForeColor = Color.FromArgb(100, 110, 125)
        lblInfo.TextAlign = ContentAlignment.MiddleLeft
        lblInfo.RightToLeft = RightToLeft.Yes

        Dim lblFolder As New Label()
        ' The folder path is read once when the page is built and is not refreshed while the page
        ' stays open.
        lblFolder.Text = "مجلد النسخ الأساسي: " & GetBestLocalBackupFolder()
        lblFolder.AutoSize = False
        lblFolder.Left = textLeft
        lblFolder.Top = 190
        lblFolder.Width = textWidth
        lblFolder.Height = 35
        lblFolder.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblFolder.Font = New Font("Cairo", 9, FontStyle.Regular)
        lblFolder.ForeColor = Color.FromArgb(120, 130, 145)
        lblFolder.TextAlign = ContentAlignment.MiddleLeft
        lblFolder.RightToLeft = RightToLeft.Yes

        pnlCard.Controls.Add(pnlAccent)
        pnlCard.Controls.Add(lblTitle)
        pnlCard.Controls.Add(lblInfo)
        pnlCard.Controls.Add(lblFolder)

        pnlPage.Controls.Add(pnlCard)

        ' =========================
        ' أزرار أسفل الصفحة
        ' =========================
        Dim buttonY As Integer = pnlPage.Height - 85
        Dim btnHeight As Integer = 44
        Dim btnWidth As Integer = 155
        Dim gap As Integer = 10

        Dim btnCreateBackup As New Button()
        btnCreateBackup.Name = "btnCreateBackup"
        btnCreateBackup.Text = "إنشاء نسخة"
        btnCreateBackup.Width = btnWidth
        btnCreateBackup.Height = btnHeight
        ' Buttons run right to left: the first sits 68 px from the page's right edge, and each
        ' next one is btnWidth + gap further left. On a 1000 px page the lefts are 777, 612, 447
        ' and 282.
        btnCreateBackup.Left = pnlPage.Width - btnWidth - 68
        btnCreateBackup.Top = buttonY
        btnCreateBackup.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        StyleActionButton(btnCreateBackup, Color.FromArgb(123, 31, 162))
        AddHandler btnCreateBackup.Click, AddressOf btnCreateBackup_Click

        Dim btnRestoreBackup As New Button()
        btnRestoreBackup.Name = "btnRestoreBackup"
        btnRestoreBackup.Text = "استرجاع نسخة"
        btnRestoreBackup.Width = btnWidth
        btnRestoreBackup.Height = btnHeight
        btnRestoreBackup.Left = btnCreateBackup.Left - btnWidth - gap
        btnRestoreBackup.Top = buttonY
        btnRestoreBackup.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        StyleActionButton(btnRestoreBackup, Color.FromArgb(192, 57, 43))
        AddHandler btnRestoreBackup.Click, AddressOf btnRestoreBackup_Click

        Dim btnOpenFolder As New Button()
        btnOpenFolder.Name = "btnOpenBackupFolder"
        btnOpenFolder.Text = "فتح المجلد"
        btnOpenFolder.Width = btnWidth
        btnOpenFolder.Height = btnHeight
        btnOpenFolder.Left = btnRestoreBackup.Left - btnWidth - gap
        btnOpenFolder.Top = buttonY
        btnOpenFolder.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        StyleActionButton(btnOpenFolder, Color.FromArgb(80, 120, 180))
        AddHandler btnOpenFolder.Click, AddressOf btnOpenBackupFolder_Click

        Dim btnCheckFolders As New Button()
        btnCheckFolders.Name = "btnCheckFolders"
        btnCheckFolders.Text = "فحص المسارات"
        btnCheckFolders.Width = btnWidth
        btnCheckFolders.Height = btnHeight
        btnCheckFolders.Left = btnOpenFolder.Left - btnWidth - gap
        btnCheckFolders.Top = buttonY
        btnCheckFolders.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        StyleActionButton(btnCheckFolders, Color.FromArgb(35, 45, 65))
        AddHandler btnCheckFolders.Click, AddressOf CheckBackupFolders

        Dim btnBackBackup As New Button()
        btnBackBackup.Name = "btnBackBackup"
        btnBackBackup.Text = "↩"
        btnBackBackup.Width = 52
        btnBackBackup.Height = btnHeight
        btnBackBackup.Left = 35
        btnBackBackup.Top = buttonY
        btnBackBackup.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        ApplyStandardBackButtonStyle(btnBackBackup)
        ' The lambda ignores the sender and event arguments and calls btnSettingsMenu_Click with
        ' none.
        AddHandler btnBackBackup.Click, Sub() btnSettingsMenu_Click()

        pnlPage.Controls.Add(btnCreateBackup)
        pnlPage.Controls.Add(btnRestoreBackup)
        pnlPage.Controls.Add(btnOpenFolder)
        pnlPage.Controls.Add(btnCheckFolders)
        pnlPage.Controls.Add(btnBackBackup)

        ' Raising the buttons keeps them above any controls CreatePageContainer already placed on
        ' the page.
        btnCreateBackup.BringToFront()
        btnRestoreBackup.BringToFront()
        btnOpenFolder.BringToFront()
        btnCheckFolders.BringToFront()
        btnBackBackup.BringToFront()

        pnlPage.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order: pick a .bak file, confirm the overwrite, restore, announce, then
    ''' restart. Cancelling either dialog returns before anything changes, and an exception from the
    ''' restore is shown instead of restarting.
    ''' </summary>
    Private Sub btnRestoreBackup_Click(sender As Object, e As EventArgs)
        Try
            Using dlg As New OpenFileDialog()
            dlg.Title = "اختيار نسخة احتياطية للاسترجاع"
            dlg.Filter = "SQL Backup (*.bak)|*.bak"
            dlg.InitialDirectory = GetBestLocalBackupFolder()

            If dlg.ShowDialog() <> DialogResult.OK Then Return

            Dim bakFile As String = dlg.FileName

            Dim msg As String =
            "سيتم استبدال قاعدة البيانات الحالية بالنسخة المحددة." & vbCrLf &
            "قد تفقد البيانات التي أضيفت بعد تاريخ النسخة." & vbCrLf & vbCrLf &
            "هل تريد المتابعة؟"

            If Not ShowStyledConfirm("تأكيد استرجاع النسخة", msg) Then Return

            RestoreDatabaseBackup(bakFile)

            ShowStyledMessage("تم الاسترجاع",
                          "تم استرجاع النسخة الاحتياطية بنجاح." & vbCrLf &
                          "سيتم إعادة تشغيل البرنامج الآن.",
                          "success")

            ' Application.Restart closes this instance and starts a new one, so nothing built
            ' before the restore is reused.
            Application.Restart()
            End Using

        Catch ex As Exception
            ShowStyledMessage("خطأ",
                          "تعذر استرجاع النسخة الاحتياطية:" & vbCrLf & ex.Message,
                          "error")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new borderless modal dialog on each call. messageType picks the header and button
    ''' colour, and an unknown type keeps the default blue; it must not be Nothing, because it is
    ''' lowered without a check. The text sits in a read-only TextBox instead of a Label, so the
    ''' user can select and copy it, such as an exception message.
    ''' </summary>
    Private Sub ShowStyledMessage(title As String, messageText As String, messageType As String)
        Dim msgForm As New Form()
        msgForm.Text = title
        msgForm.StartPosition = FormStartPosition.CenterParent
        msgForm.FormBorderStyle = FormBorderStyle.None
        msgForm.Size = New Size(440, 250)
        msgForm.BackColor = Color.White
        msgForm.RightToLeft = RightToLeft.Yes
        msgForm.RightToLeftLayout = True
        msgForm.ShowInTaskbar = False

        Dim headerColor As Color = Color.FromArgb(52, 152, 219)

        Select Case messageType.ToLower()
            Case "success"
                headerColor = Color.FromArgb(0, 150, 90)
            Case "warning"
                headerColor = Color.FromArgb(245, 124, 0)
            Case "error"
                headerColor = Color.FromArgb(192, 57, 43)
            Case "info"
                headerColor = Color.FromArgb(52, 152, 219)
        End Select

        ' A form with no border style has no frame, so a 1 px grey outline is painted on each
        ' repaint; the rectangle is one pixel smaller than the form so the right and bottom edges
        ' stay visible.
        AddHandler msgForm.Paint, Sub(s, e)
                                      Dim rect As New Rectangle(0, 0, msgForm.Width - 1, msgForm.Height - 1)
                                      ControlPaint.DrawBorder(e.Graphics, rect, Color.FromArgb(200, 210, 220), ButtonBorderStyle.Solid)
                                  End Sub

        Dim pnlHeader As New Panel()
        pnlHeader.Dock = DockStyle.Top
        pnlHeader.Height = 52
        pnlHeader.BackColor = headerColor

        Dim lblTitle As New Label()
        lblTitle.Text = title
        lblTitle.Dock = DockStyle.Fill
        lblTitle.Font = New Font("Cairo", 12, FontStyle.Bold)
        lblTitle.ForeColor = Color.White
        lblTitle.RightToLeft = RightToLeft.Yes
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        pnlHeader.Controls.Add(lblTitle)

        Dim txtMessage As New TextBox()
        txtMessage.Text = messageText
        txtMessage.Left = 25
        txtMessage.Top = 67
        txtMessage.Width = msgForm.ClientSize.Width - 50
        txtMessage.Height = 120
        txtMessage.Multiline = True
        txtMessage.WordWrap = True
        txtMessage.ReadOnly = True
        txtMessage.TabStop = False
        txtMessage.BorderStyle = BorderStyle.None
        txtMessage.ScrollBars = ScrollBars.None
        txtMessage.BackColor = Color.White
        txtMessage.ForeColor = Color.FromArgb(35, 45, 65)
        txtMessage.Font = New Font("Cairo", 9, FontStyle.Regular)
        txtMessage.RightToLeft = RightToLeft.No
        txtMessage.TextAlign = HorizontalAlignment.Right

        Dim btnOK As New Button()
        btnOK.Text = "موافق"
        btnOK.Width = 120
        btnOK.Height = 40
        ' With no border, the client area equals the 440 x 250 form size, so the button's left is
        ' (440 - 120) \ 2 = 160 and its top is 250 - 40 - 10 = 200.
        btnOK.Left = (msgForm.ClientSize.Width - btnOK.Width) \ 2
        btnOK.Top = msgForm.ClientSize.Height - btnOK.Height - 10
        btnOK.FlatStyle = FlatStyle.Flat
        btnOK.FlatAppearance.BorderSize = 0
        btnOK.BackColor = headerColor
        btnOK.ForeColor = Color.White
        btnOK.Font = New Font("Cairo", 10, FontStyle.Bold)
        btnOK.Cursor = Cursors.Hand
        AddHandler btnOK.Click, Sub() msgForm.Close()

        msgForm.Controls.Add(pnlHeader)
        msgForm.Controls.Add(txtMessage)
        msgForm.Controls.Add(btnOK)
        btnOK.BringToFront()
        ' ShowDialog(Me) centres the dialog over this form and blocks until OK closes it.
        ' Disposing the form does not dispose the Font objects given to its controls, which is why
        ' the three fonts are disposed separately afterwards.
        msgForm.ShowDialog(Me)
        msgForm.Dispose()
        lblTitle.Font.Dispose()
        txtMessage.Font.Dispose()
        btnOK.Font.Dispose()
    End Sub


#End Region

End Class
