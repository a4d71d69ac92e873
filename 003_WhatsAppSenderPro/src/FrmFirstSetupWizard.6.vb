' Works out and saves the school's location, then drives the wizard's Next button. Coordinates
' come first from the Windows location service on a pool thread, and only if that fails from an
' approximate internet lookup. Both are formatted with six decimals in the invariant culture and
' checked. A city is resolved when the lookup gave none, and the user must confirm. Only then are
' five settings saved and the SavedLatitude, SavedLongitude and LocationCompleted state set. The
' Next handler runs each step's validation and moves CurrentStep forward only on success.
Imports System.IO
Imports ClosedXML.Excel

Partial Public Class FrmFirstSetupWizard
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when coordinates were found, confirmed by the user and every setting was
    ''' saved; each other path shows a message and returns False.
    ''' </summary>
    Private Async Function DetectAndSaveCurrentLocationAsync() As Task(Of Boolean)
        SetBusy(True, "جارٍ تحديد الموقع...")
        lblLocationStatus.Text = "جارٍ تحديد موقع المدرسة..."
        lblLocationStatus.ForeColor = MutedText
        ' Refresh paints the status text at once, before the first await starts the location read.
        lblLocationStatus.Refresh()

        Try
            ' First read the coordinates from Windows; the internet lookup
            ' is used only when Windows cannot provide a location.
            Dim windowsLocation = Await GetWindowsCurrentLocationAsync()

            Dim latitude As Double = 0
            Dim longitude As Double = 0
            Dim windowsSearchCity As String = ""
            Dim usedWindowsLocation As Boolean = False

            ' The Windows tuple is laid out as success flag, latitude, longitude and failure text.
            If windowsLocation IsNot Nothing AndAlso windowsLocation.Item1 Then
                latitude = windowsLocation.Item2
                longitude = windowsLocation.Item3
            Else
                lblLocationStatus.Text = "جارٍ تحديد الموقع تلقائيًا عبر الإنترنت..."
                lblLocationStatus.ForeColor = MutedText
                lblLocationStatus.Refresh()

                Dim internetLocation = Await GetApproximateInternetLocationAsync()
                ' The internet tuple adds one field: success, latitude, longitude, city, then
                ' failure text in Item5.
                If internetLocation Is Nothing OrElse Not internetLocation.Item1 Then
                    Dim windowsFailureText = If(windowsLocation Is Nothing, "", windowsLocation.Item4)
                    Dim internetFailureText = If(internetLocation Is Nothing, "", internetLocation.Item5)
                    ShowStepError(lblLocationStatus, "تعذر تحديد الموقع تلقائيًا. تأكد من اتصال الإنترنت ثم أعد المحاولة.")
                    Return False
                End If

                latitude = internetLocation.Item2
                longitude = internetLocation.Item3
                windowsSearchCity = internetLocation.Item4
                ' This flag is set True only in the internet branch; it picks the success wording
                ' and is passed to the confirmation dialog.
                usedWindowsLocation = True
            End If

            ' The invariant culture keeps a dot as the decimal separator on any locale, so the
            ' comma-joined map query stays unambiguous; for example 24.7136 becomes "24.713600".
            Dim lat = latitude.ToString("0.000000", Globalization.CultureInfo.InvariantCulture)
            Dim lon = longitude.ToString("0.000000", Globalization.CultureInfo.InvariantCulture)

            If Not IsValidCoordinates(lat, lon) Then
                ShowStepError(lblLocationStatus, "تعذر اعتماد الإحداثيات التي أعادها Windows.")
                Return False
            End If

            Dim city = windowsSearchCity.Trim()
            ' The Windows path never supplies a city, so an empty city is resolved from the
            ' coordinates with an empty map URL.
            If city = "" Then city = Await ResolveCityFromMapAsync(lat, lon, "")
            ' If the user declines, LocationCompleted and the saved coordinates keep their
            ' previous values.
            If Not ConfirmDetectedWeatherLocation(city, lat, lon, usedWindowsLocation) Then
                lblLocationStatus.Text = "لم يتم اعتماد الموقع. يمكنك إعادة تحديده."
                lblLocationStatus.ForeColor = MutedText
                Return False
            End If

            If txtDefaultCity IsNot Nothing Then txtDefaultCity.Text = city

            Dim mapUrl = $"https://www.google.com/maps?q={lat},{lon}"

            ' AndAlso stops at the first failed save, so the settings before it stay written while
            ' the ones after it are never attempted.
            Dim settingsSaved As Boolean =
                SaveSettingValue("DefaultCity", city) AndAlso
                SaveSettingValue("SchoolMapUrl", mapUrl) AndAlso
                SaveSettingValue("SchoolLatitude", lat) AndAlso
                SaveSettingValue("SchoolLongitude", lon) AndAlso
                SaveSettingValue("ShowWeatherInDashboard", "1")

            If Not settingsSaved Then
                ShowStepError(lblLocationStatus, "تعذر حفظ موقع المدرسة في الإعدادات.")
                Return False
            End If

            UpdateSchoolMapUrl(mapUrl)

            ' LocationCompleted is set only after every setting is saved. A failing save shows
            ' an error and returns False.
            SavedLatitude = lat
            SavedLongitude = lon
            LocationCompleted = True

            lblLocationStatus.Text = $"{If(usedWindowsLocation, "✓ تم تحديد المدينة والموقع التقريبي تلقائيًا", "✓ تم تحديد وحفظ موقع المدرسة تلقائيًا")}{If(city.Trim() <> "", " — المدينة: " & city, "")}"
            lblLocationStatus.ForeColor = Green

            Return True

        Catch ex As Exception
            ShowStepError(lblLocationStatus, "تعذر تحديد الموقع: " & ex.Message)
            Return False
        Finally
            ' Finally clears the busy state on every exit, including the early Returns and the
            ' Catch.
            SetBusy(False, "")
        End Try

    End Function

    ''' <summary>
    ''' Runs the blocking watcher on a pool thread; TryStart waits up to 12 seconds and does not
    ''' suppress the permission prompt. Every failure comes back as a False tuple with a message
    ''' instead of an exception.
    ''' </summary>
    Private Async Function GetWindowsCurrentLocationAsync() As Task(Of Tuple(Of Boolean, Double, Double, String))
        Dim result = Await Task.Run(
            Function() As Tuple(Of Boolean, Double, Double, String)

                Dim watcher As Device.Location.GeoCoordinateWatcher = Nothing

                Try
                    watcher = New Device.Location.GeoCoordinateWatcher(Device.Location.GeoPositionAccuracy.High)

                    If Not watcher.TryStart(False, TimeSpan.FromSeconds(12)) Then
                        Return Tuple.Create(False, 0.0, 0.0, "تعذر تشغيل خدمة الموقع في Windows. فعّل «خدمات الموقع» من إعدادات Windows ثم حاول مرة أخرى.")
                    End If

                    ' A started watcher can still report an unknown position, so the coordinate is
                    ' checked before use.
                    Dim coordinate As Device.Location.GeoCoordinate = watcher.Position.Location

                    If coordinate Is Nothing OrElse coordinate.IsUnknown Then
                        Return Tuple.Create(False, 0.0, 0.0, "لم يتمكن Windows من تحديد الموقع الحالي. تأكد من تفعيل خدمة الموقع والسماح لتطبيقات سطح المكتب باستخدامها.")
                    End If

                    Return Tuple.Create(True, coordinate.Latitude, coordinate.Longitude, "")

                Catch exUnauthorized As UnauthorizedAccessException
                    Return Tuple.Create(False, 0.0, 0.0, "صلاحية الموقع مرفوضة في Windows. فعّل الموقع واسمح لتطبيقات سطح المكتب باستخدامه.")
                Catch ex As Exception
                    Return Tuple.Create(False, 0.0, 0.0, "تعذر قراءة الموقع من Windows: " & ex.Message)
                Finally
                    ' Errors from Stop or Dispose are swallowed so that cleanup cannot replace the
                    ' tuple already chosen.
                    Try
                        If watcher IsNot Nothing Then
                            watcher.Stop()
                            watcher.Dispose()
                        End If
                    Catch
                    End Try
                End Try

            End Function)
        Return result
    End Function

    Private Async Function GetApproximateInternetLocationAsync() As Task(Of Tuple(Of Boolean, Double, Double, String, String))
        ' Moves the synchronous internet lookup off the UI thread.
        Dim result = Await Task.Run(AddressOf DetectApproximateInternetLocation)
        Return result
    End Function

    Private Async Function ResolveCityFromMapAsync(latitude As String, longitude As String, mapUrl As String) As Task(Of String)
        Dim result = Await Task.Run(
            Function()
                ' A city found in the map URL is preferred; reverse geocoding is used only when
                ' that yields an empty string.
                Dim city = TryExtractCityFromGoogleMapsUrl(mapUrl)
                If city = "" Then city = ReverseGeocodeCity(latitude, longitude)
                Return city
            End Function)
        Return result
    End Function

    Private Async Function ExpandMapUrlAsync(originalUrl As String) As Task(Of String)
        Dim result = Await Task.Run(
            Function()
                ' The shared FrmMain helper may block, so it runs on a pool thread.
                Return FrmMain.ExpandShortMapUrl(originalUrl)
            End Function)
        Return result
    End Function

    ' -------------------- Navigation --------------------

    Private Async Sub BtnNext_Click(sender As Object, e As EventArgs)
        ' Async Sub returns at its first await, so this guard stops a second click from starting a
        ' step while one is still running.
        If IsBusy Then Return
        ' On the first step in standalone recovery mode, before activation and with no complex
        ' entity selected, Next starts subscription recovery instead of activation.
        If CurrentStep = 0 AndAlso standaloneRecoveryMode AndAlso Not ActivationCompleted AndAlso Not selectedEntityComplex Then
            RecoverStandaloneSubscription_Click(Nothing, Nothing)
            Return
        End If

        Dim canMove As Boolean = False

        ' Steps 0 to 3 validate and save, and step 4 finishes. Any other value matches no case and
        ' leaves canMove False.
        Select Case CurrentStep
            Case 0
                canMove = Await ValidateAndActivateAsync()
            Case 1
                canMove = Await ValidateAndCreateAdministratorAsync()
            Case 2
                canMove = ValidateAndSaveSchoolInfo()
            Case 3
                canMove = Await ValidateAndSaveLocationAsync()
            Case 4
                FinishWizard()
                Return
        End Select

        ' The step advances only after its validation succeeds; a failed step stays on screen with
        ' its own error shown.
        If canMove Then
            CurrentStep += 1
            ShowCurrentStep()
        End If
    End Sub

End Class
