Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The welcome cards size their contents from the width they are built with, so a new size
    ''' builds the welcome screen again while it is the one shown. The resize arrives inside the
    ''' layout of pnlMainContent, so the rebuild waits until that layout has ended.
    ''' </summary>
    Private Sub ArrangeWelcomeDashboard()
        If Not IsHandleCreated Then Exit Sub
        BeginInvoke(New MethodInvoker(
            Sub()
                If pnlMainContent IsNot Nothing AndAlso pnlMainContent.Controls.ContainsKey("pnlWelcomeDashboard") Then
                    ShowWelcomeScreen()
                End If
            End Sub))
    End Sub

    ''' <summary>
    ''' Removes the screen shown in pnlMainContent and disposes it, so its window handles and fonts
    ''' are released. With afterThisEvent the disposal waits until the event being handled has
    ''' finished, for a click whose button is part of that screen.
    ''' </summary>
    Private Sub ClearMainContent(Optional afterThisEvent As Boolean = False)
        Dim oldControls(pnlMainContent.Controls.Count - 1) As Control
        pnlMainContent.Controls.CopyTo(oldControls, 0)
        pnlMainContent.Controls.Clear()
        Dim disposeOld As Action = Sub()
                                       For Each oldControl As Control In oldControls
                                           oldControl.Dispose()
                                       Next
                                   End Sub
        If afterThisEvent Then BeginInvoke(disposeOld) Else disposeOld()
    End Sub

    ''' <summary>
    ''' The save written for these controls is SystemSettingsClosure.SaveAllSettings (FrmMain.77.vb); the eleventh argument is
    ''' passed as Nothing and not read.
    ''' </summary>
    Private Sub HandleSaveSystemSettings(txtDefaultCity As TextBox, chkShowHijriDate As CheckBox, chkShowGregorianDate As CheckBox,
                                         chkUseEnglishNumbers As CheckBox, chkShowWeather As CheckBox, chkShowStatsTiles As CheckBox,
                                         chkShowSchoolCard As CheckBox, chkAutoRefreshStats As CheckBox, txtMapUrl As TextBox,
                                         lblCoordinates As Label, unusedControl As Control, chkEnableFingerprintDevices As CheckBox)
        Dim settingsSaver As New SystemSettingsClosure With {
            .cityTextBox = txtDefaultCity, .hijriDateCheckBox = chkShowHijriDate, .gregorianDateCheckBox = chkShowGregorianDate, .englishNumbersCheckBox = chkUseEnglishNumbers,
            .weatherCheckBox = chkShowWeather, .statsTilesCheckBox = chkShowStatsTiles, .schoolCardCheckBox = chkShowSchoolCard, .autoRefreshCheckBox = chkAutoRefreshStats,
            .mapUrlTextBox = txtMapUrl, .coordinatesLabel = lblCoordinates, .fingerprintCheckBox = chkEnableFingerprintDevices, .mainForm = Me
        }
        settingsSaver.SaveAllSettings()
    End Sub

    ''' <summary>
    ''' Reads FIXED_COORDINATES=lat,lng from the CITIES_TIMES_WEATHER_CITIES_TIMES_WEATHER file in the
    ''' program's folder. A missing file or key returns "".
    ''' </summary>
    Private Function GetFixedCoordinatesFromConfig() As String
        Dim configPath As String = IO.Path.Combine(Application.StartupPath, "CITIES_TIMES_WEATHER_CITIES_TIMES_WEATHER")
        If Not IO.File.Exists(configPath) Then Return ""

        For Each line As String In IO.File.ReadAllLines(configPath, System.Text.Encoding.UTF8)
            Dim separatorIndex As Integer = line.IndexOf("="c)
            If separatorIndex > 0 AndAlso String.Equals(line.Substring(0, separatorIndex).Trim(), "FIXED_COORDINATES", StringComparison.OrdinalIgnoreCase) Then
                Return line.Substring(separatorIndex + 1).Trim()
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Fixed coordinates are saved as one "lat,lng" value (SchoolCoordinates); the weather and the
    ''' settings page read SchoolLatitude and SchoolLongitude, so the loaded pair is copied there.
    ''' </summary>
    Private Sub ApplySystemSettingsToLoadedData()
        Dim fixedEnabled As String = ""
        Dim coordinates As String = ""
        SystemSettingsManager.Settings.TryGetValue("FixedCoordinatesEnabled", fixedEnabled)
        SystemSettingsManager.Settings.TryGetValue("SchoolCoordinates", coordinates)

        Dim parts As String() = If(coordinates, "").Split(","c)
        If fixedEnabled = "1" AndAlso parts.Length = 2 Then
            SaveSystemSetting("SchoolLatitude", parts(0).Trim())
            SaveSystemSetting("SchoolLongitude", parts(1).Trim())
        End If
    End Sub

    Private Sub OpenGoogleMaps()
        Try
            ' UseShellExecute hands the address to the default browser.
            Process.Start(New ProcessStartInfo("https://www.google.com/maps") With {.UseShellExecute = True})
        Catch ex As Exception
            AppMsg.[Error]("تعذر فتح Google Maps." & vbCrLf & ex.Message)
        End Try
    End Sub

End Class
