Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text

Partial Public Class FrmFirstSetupWizard
    Inherits Form

    ' -------------------- Footer and window --------------------

    ''' <summary>
    ''' The footer holds Next, Back and Cancel below the content area (content ends at 455). Their
    ''' texts and enabled states are set by UpdateSteps.
    ''' </summary>
    Private Sub BuildFooter()
        pnlFooter = New Panel With {
            .Location = New Point(0, 455),
            .Size = New Size(780, 45),
            .BackColor = PageBack
        }

        btnNext = New ZenletraRoundedButton With {
            .Text = "التالي",
            .Location = New Point(28, 6),
            .Size = New Size(130, 32),
            .Font = New Font("Cairo", 8.0!, FontStyle.Bold),
            .BorderColor = Navy,
            .NormalBackColor = Navy,
            .HoverBackColor = Color.FromArgb(20, 62, 120),
            .NormalForeColor = Color.White
        }
        AddHandler btnNext.Click, AddressOf BtnNext_Click

        btnBack = CreateSecondaryButton("السابق", 168, 6, 110)
        btnBack.Height = 32
        AddHandler btnBack.Click, AddressOf BtnBack_Click

        btnCancel = CreateSecondaryButton("إلغاء", 642, 6, 110)
        btnCancel.Height = 32
        AddHandler btnCancel.Click, AddressOf SetupCloseButton_Click

        pnlFooter.Controls.Add(btnNext)
        pnlFooter.Controls.Add(btnBack)
        pnlFooter.Controls.Add(btnCancel)
        Controls.Add(pnlFooter)
    End Sub

    Private Function CreateSecondaryButton(text As String, x As Integer, y As Integer, width As Integer) As ZenletraRoundedButton
        Return New ZenletraRoundedButton With {
            .Text = text,
            .Location = New Point(x, y),
            .Size = New Size(width, 28),
            .Font = New Font("Cairo", 7.5!, FontStyle.Bold),
            .BorderColor = CardBorder,
            .NormalForeColor = Navy
        }
    End Function

    Private Function CreateRoundedRectPath(rect As RectangleF, radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        ' The corner squares are clamped to the rectangle, so a large radius still gives a closed
        ' shape.
        Dim d As Single = Math.Min(radius * 2.0F, Math.Min(rect.Width, rect.Height))
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>
    ''' The form has no border, so its corners are cut by a rounded region of the whole window.
    ''' </summary>
    Private Sub RoundForm()
        Using path = CreateRoundedRectPath(New RectangleF(0, 0, Width, Height), 14)
            Region = New Region(path)
        End Using
    End Sub

    Private Sub SetupCloseButton_Click(sender As Object, e As EventArgs)
        ' A running step still owns the controls, so the window closes only between steps.
        If IsBusy Then Return
        Close()
    End Sub

    Private Sub SetupMinimizeButton_Click(sender As Object, e As EventArgs)
        WindowState = FormWindowState.Minimized
    End Sub

    ''' <summary>
    ''' While busy, Next shows busyText and every footer button is disabled. Leaving the busy state
    ''' lets UpdateSteps restore the texts and the Back rule of the current step.
    ''' </summary>
    Private Sub SetBusy(value As Boolean, busyText As String)
        IsBusy = value
        UseWaitCursor = value
        If btnNext IsNot Nothing Then btnNext.Enabled = Not value
        If btnCancel IsNot Nothing Then btnCancel.Enabled = Not value
        If value Then
            If btnBack IsNot Nothing Then btnBack.Enabled = False
            If btnNext IsNot Nothing AndAlso busyText <> "" Then btnNext.Text = busyText
        Else
            UpdateSteps()
        End If
    End Sub

    Private Sub ShowStepError(statusLabel As Label, message As String)
        If statusLabel Is Nothing Then Return
        statusLabel.Text = If(message, "").Trim()
        statusLabel.ForeColor = Color.FromArgb(190, 55, 55)
    End Sub

    ' -------------------- Settings --------------------

    ''' <summary>
    ''' The wizard reads and writes SystemSettings through the main window's helpers, so activation
    ''' settings also go to the local activation file the main window reads.
    ''' </summary>
    Private Function GetSystemSettingValue(settingName As String, defaultValue As String) As String
        Return FrmMain.GetSystemSetting(settingName, defaultValue)
    End Function

    Private Function SaveSettingValue(settingName As String, settingValue As String) As Boolean
        Try
            FrmMain.SaveSystemSetting(settingName, settingValue)
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Sub SavePlatformActivationFileSetting(settingName As String, settingValue As String)
        FrmMain.SavePlatformActivationFileSetting(settingName, settingValue)
    End Sub

    Private Sub UpsertSettingInTransaction(conn As SqlConnection, tran As SqlTransaction, settingName As String, settingValue As String)
        Using cmd As New SqlCommand("IF EXISTS (SELECT 1 FROM dbo.SystemSettings WITH (UPDLOCK,HOLDLOCK) WHERE SettingName=@n) UPDATE dbo.SystemSettings SET SettingValue=@v WHERE SettingName=@n ELSE INSERT INTO dbo.SystemSettings (SettingName, SettingValue) VALUES (@n, @v);", conn, tran)
            cmd.Parameters.Add("@n", SqlDbType.NVarChar, 100).Value = settingName
            cmd.Parameters.Add("@v", SqlDbType.NVarChar, 300).Value = If(settingValue, "")
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Activation writes SystemSettings in the directory database and files under the user's
    ''' DRAVOVO folder (activation settings, encrypted session). Both must be reachable before the
    ''' server is asked, so a success is never lost for want of storage.
    ''' </summary>
    Private Function EnsureActivationStorageReady(ByRef errorMessage As String) As Boolean
        errorMessage = ""
        Try
            Using conn As New SqlConnection(ComplexDirectoryConnectionString)
                conn.Open()
                Using cmd As New SqlCommand("SELECT CASE WHEN OBJECT_ID(N'dbo.SystemSettings', N'U') IS NULL THEN 0 ELSE 1 END;", conn)
                    If Convert.ToInt32(cmd.ExecuteScalar()) <> 1 Then
                        errorMessage = "جدول إعدادات النظام غير موجود."
                        Return False
                    End If
                End Using
            End Using
            Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DRAVOVO"))
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restores the state of an earlier run from SQL: an activation saved there resumes after the
    ''' activation step. A standalone code that only this user's activation file still holds is an
    ''' earlier subscription of this device; it is recovered by OTP, not activated again.
    ''' </summary>
    Private Sub LoadExistingSetupData()
        Dim activated As String = "", schoolCode As String = "", schoolName As String = ""
        Using conn As New SqlConnection(ComplexDirectoryConnectionString)
            conn.Open()
            Using cmd As New SqlCommand("SELECT MAX(CASE WHEN SettingName=@a THEN SettingValue END), MAX(CASE WHEN SettingName=@c THEN SettingValue END), MAX(CASE WHEN SettingName=@n THEN SettingValue END) FROM dbo.SystemSettings WHERE SettingName IN (@a,@c,@n);", conn)
                cmd.Parameters.AddWithValue("@a", SETTING_PLATFORM_ACTIVATED)
                cmd.Parameters.AddWithValue("@c", SETTING_ACTIVATION_SCHOOL_CODE)
                cmd.Parameters.AddWithValue("@n", SETTING_ACTIVATION_SCHOOL_NAME)
                Using reader = cmd.ExecuteReader()
                    If reader.Read() Then
                        If Not reader.IsDBNull(0) Then activated = Convert.ToString(reader.GetValue(0)).Trim()
                        If Not reader.IsDBNull(1) Then schoolCode = Convert.ToString(reader.GetValue(1)).Trim()
                        If Not reader.IsDBNull(2) Then schoolName = Convert.ToString(reader.GetValue(2)).Trim()
                    End If
                End Using
            End Using
        End Using

        If activated = "1" AndAlso schoolCode <> "" Then
            ActivatedSchoolCode = schoolCode
            ActivatedSchoolName = schoolName
            ActivationCompleted = True
            selectedEntityComplex = schoolCode.StartsWith("CMP", StringComparison.OrdinalIgnoreCase)
            AdministratorCompleted = HasPrincipalSetupUser() AndAlso Not SecurityManager.HasPendingPrincipalConfirmation(schoolCode)
            Return
        End If

        Dim earlierCode = GetSystemSettingValue(SETTING_ACTIVATION_SCHOOL_CODE, "").Trim()
        standaloneRecoveryMode = earlierCode <> "" AndAlso Not earlierCode.StartsWith("CMP", StringComparison.OrdinalIgnoreCase)
        If standaloneRecoveryMode Then ActivatedSchoolCode = earlierCode
    End Sub

    ''' <summary>
    ''' For a user who already has an account: the login window replaces the hidden wizard (it opens
    ''' the main window itself), and the wizard ends when the login window closes.
    ''' </summary>
    Private Sub ShowStandaloneLoginForm()
        If IsBusy Then Return
        Dim login As New FrmLogin()
        AddHandler login.FormClosed, Sub() Close()
        Hide()
        login.Show()
    End Sub

    ' -------------------- Principal code --------------------

    Private Async Sub RequestPrincipalOtp_Click(sender As Object, e As EventArgs)
        If IsBusy OrElse AdministratorCompleted Then Return
        If Not EnsurePrincipalOtpSchool() Then Return

        Dim adminMobile = NormalizeSaudiMobile(txtAdminMobile.Text)
        If Not IsValidSaudiMobile(adminMobile) Then
            ShowStepError(lblAdminStatus, "رقم جوال المدير يجب أن يبدأ بـ 05 ويتكون من 10 أرقام.")
            txtAdminMobile.Focus()
            Return
        End If

        ' A new code makes any earlier proof useless, so it is dropped before the request.
        ResetPrincipalOtpProof()
        Try
            SetBusy(True, "جارٍ إرسال الرمز...")
            Dim response = Await Task.Run(Function() Zenletra7WhatsAppService.RequestPrincipalOtp(adminMobile))
            If Not ReadJsonBoolean(response, "success") Then
                Dim serverMessage = ReadJsonString(response, "message")
                ShowStepError(lblAdminStatus, If(serverMessage.Trim() <> "", serverMessage, "تعذر إرسال رمز التحقق."))
                Return
            End If
            lblAdminStatus.ForeColor = Green
            lblAdminStatus.Text = "تم إرسال رمز التحقق إلى جوال المدير عبر واتساب."
            txtPrincipalOtpCode.Focus()
        Catch ex As Exception
            ShowStepError(lblAdminStatus, ex.Message)
        Finally
            SetBusy(False, "")
        End Try
    End Sub

    ' -------------------- Location --------------------

    ''' <summary>
    ''' Approximate position of this connection's public address (Item1 found, Item2 latitude,
    ''' Item3 longitude, Item4 city, Item5 failure text). Any failure returns Item1 False.
    ''' </summary>
    Private Function DetectApproximateInternetLocation() As Tuple(Of Boolean, Double, Double, String, String)
        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim request As HttpWebRequest = CType(WebRequest.Create("https://ipwho.is/?lang=ar"), HttpWebRequest)
            request.Method = "GET"
            request.Timeout = 12000
            request.UserAgent = "DRAVOVO/1.0"

            Dim responseText As String
            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    responseText = reader.ReadToEnd()
                End Using
            End Using

            Dim latitude As Double, longitude As Double
            If ReadJsonBooleanText(responseText, "success") <> "true" OrElse
               Not Double.TryParse(ReadJsonNumberText(responseText, "latitude"), NumberStyles.Float, CultureInfo.InvariantCulture, latitude) OrElse
               Not Double.TryParse(ReadJsonNumberText(responseText, "longitude"), NumberStyles.Float, CultureInfo.InvariantCulture, longitude) Then
                Return Tuple.Create(False, 0.0, 0.0, "", ReadJsonTextValue(responseText, "message"))
            End If

            Return Tuple.Create(True, latitude, longitude, CleanDetectedCityName(ReadJsonTextValue(responseText, "city")), "")
        Catch ex As Exception
            Return Tuple.Create(False, 0.0, 0.0, "", ex.Message)
        End Try
    End Function

End Class
