' Builds the location-and-systems step and the review step of the first-run setup wizard, along
' with helpers that turn location data into a city name and a coordinate pair, and the final steps
' that persist activation and mark setup complete. Saved settings are read into the step controls
' and into SavedLatitude/SavedLongitude, and UpdateLocationControlsState derives visibility and
' status text from the check box and those fields. Helpers read fields from JSON text,
' reverse-geocode coordinates through the OpenStreetMap Nominatim service, or pull a city and
' coordinates from map links. Each result is cleaned by CleanDetectedCityName, range-checked by
' IsValidCoordinates, and confirmed by the user in a modal dialog. FinishWizard needs
' EnsureFinalActivationPersisted to succeed before it writes the completion flag and timestamp and
' closes with OK.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class FrmFirstSetupWizard
    Inherits Form

    ''' <summary>
    ''' Builds the location-and-systems card from saved settings and adds it to pnlContent. The
    ''' controls it assigns are form-level fields, so UpdateLocationControlsState, ShowReviewStep
    ''' and the handlers can reach them after this method returns.
    ''' </summary>
    Private Sub ShowLocationAndSystemsStep()

        Dim card As Panel = CreateCard()

        Dim lblTitle As New Label() With {
            .Text = "الموقع والأنظمة",
            .Location = New Point(110, 8),
            .Size = New Size(504, 30),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = Navy,
            .Font = New Font("Cairo", 12.0F, FontStyle.Bold)
        }

        Dim lblSub As New Label() With {
            .Text = "حدّد موقع المدرسة تلقائيًا ثم اختر الأنظمة المستخدمة في المدرسة",
            .Location = New Point(110, 38),
            .Size = New Size(504, 24),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = MutedText,
            .Font = New Font("Cairo", 6.9F, FontStyle.Regular)
        }

        picUseSchoolLocation = New PictureBox() With {
            .Location = New Point(595, 73),
            .Size = New Size(26, 26),
            .BackColor = Color.Transparent,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .Cursor = Cursors.Hand,
            .Image = CreateLocationPinImage()
        }
        AddHandler picUseSchoolLocation.Click, AddressOf ToggleSchoolLocation_Click

        chkUseSchoolLocation = New CheckBox() With {
            .Text = "تحديد موقع المدرسة تلقائيًا",
            .Location = New Point(365, 70),
            .Size = New Size(220, 32),
            .CheckAlign = ContentAlignment.MiddleRight,
            .TextAlign = ContentAlignment.MiddleRight,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = Navy,
            .Font = New Font("Cairo", 8.1F, FontStyle.Bold),
            .Cursor = Cursors.Hand
        }
        ' The handler is attached before Checked is set from settings below, so turning the box on
        ' there raises CheckedChanged while the card is still being built.
        AddHandler chkUseSchoolLocation.CheckedChanged, AddressOf chkUseSchoolLocation_CheckedChanged

        lblWeatherLocationHint = New Label() With {
            .Text = "سيتم تحديد المدينة والإحداثيات تلقائيًا دون فتح الخرائط",
            .Location = New Point(155, 103),
            .Size = New Size(414, 25),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = MutedText,
            .Font = New Font("Cairo", 6.6F, FontStyle.Regular)
        }

        lblCityTitle = CreateSetupLabel("المدينة", 257, 133, 210)
        lblCityTitle.TextAlign = ContentAlignment.MiddleCenter

        ' The city box is read-only and out of the tab order; it is filled from saved settings
        ' here rather than typed by the user.
        txtDefaultCity = CreateSetupTextBox(247, 156, 230, False)
        txtDefaultCity.ReadOnly = True
        txtDefaultCity.TabStop = False
        txtDefaultCity.BackColor = Color.White

        ' The map-link label and box are created hidden and disabled, and
        ' UpdateLocationControlsState keeps them that way; txtSchoolMapUrl still carries the saved
        ' SchoolMapUrl value.
        lblMapUrlTitle = CreateSetupLabel("", 120, 52, 300)
        lblMapUrlTitle.Visible = False

        txtSchoolMapUrl = CreateSetupTextBox(120, 74, 300, False)
        txtSchoolMapUrl.RightToLeft = RightToLeft.No
        txtSchoolMapUrl.Visible = False
        txtSchoolMapUrl.Enabled = False

        lblLocationStatus = New Label() With {
            .Location = New Point(110, 195),
            .Size = New Size(504, 42),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = MutedText,
            .Font = New Font("Cairo", 6.9F, FontStyle.Regular)
        }

        Dim pnlDivider As New Panel() With {
            .Location = New Point(140, 244),
            .Size = New Size(444, 1),
            .BackColor = CardBorder
        }

        chkEnableFingerprint = New CheckBox() With {
            .Text = "يوجد في المدرسة أجهزة بصمة",
            .Location = New Point(350, 252),
            .Size = New Size(270, 34),
            .CheckAlign = ContentAlignment.MiddleRight,
            .TextAlign = ContentAlignment.MiddleRight,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = Navy,
            .Font = New Font("Cairo", 8.0F, FontStyle.Bold),
            .Cursor = Cursors.Hand
        }

        ' Coordinates count as present only when both the latitude and longitude settings are
        ' non-blank after trimming; one without the other leaves hasManualLocation False.
        Dim hasManualLocation As Boolean = GetSystemSettingValue("SchoolLatitude", "").Trim() <> "" AndAlso GetSystemSettingValue("SchoolLongitude", "").Trim() <> ""
        chkUseSchoolLocation.Checked = hasManualLocation OrElse LocationCompleted
        ' The saved city is shown only when a location exists; otherwise the box is cleared so a
        ' stale DefaultCity is not displayed.
        If LocationCompleted OrElse hasManualLocation Then
            txtDefaultCity.Text = GetSystemSettingValue("DefaultCity", "")
        Else
            txtDefaultCity.Text = ""
        End If
        txtSchoolMapUrl.Text = GetSystemSettingValue("SchoolMapUrl", "")
        ' Fingerprint support is stored as the string "1"; any other value, including a missing
        ' setting (default "0"), leaves the box unchecked.
        chkEnableFingerprint.Checked = GetSystemSettingValue("EnableFingerprintDevices", "0") = "1"

        ' These fields feed the status text in UpdateLocationControlsState and the review summary
        ' in ShowReviewStep; they hold the raw, untrimmed setting values.
        SavedLatitude = GetSystemSettingValue("SchoolLatitude", "")
        SavedLongitude = GetSystemSettingValue("SchoolLongitude", "")

        card.Controls.Add(lblTitle)
        card.Controls.Add(lblSub)
        card.Controls.Add(picUseSchoolLocation)
        card.Controls.Add(chkUseSchoolLocation)
        card.Controls.Add(lblWeatherLocationHint)
        card.Controls.Add(lblCityTitle)
        card.Controls.Add(txtDefaultCity)
        card.Controls.Add(lblMapUrlTitle)
        card.Controls.Add(txtSchoolMapUrl)
        card.Controls.Add(lblLocationStatus)
        card.Controls.Add(pnlDivider)
        card.Controls.Add(chkEnableFingerprint)

        pnlContent.Controls.Add(card)

        ' Called after all controls are added, so visibility and the status line match the
        ' restored check state.
        UpdateLocationControlsState()

    End Sub

    ''' <summary>
    ''' Derives control visibility and status text from the check box and
    ''' SavedLatitude/SavedLongitude. Each control is tested for Nothing before use.
    ''' </summary>
    Private Sub UpdateLocationControlsState()

        Dim useSchoolLocation As Boolean = chkUseSchoolLocation IsNot Nothing AndAlso chkUseSchoolLocation.Checked

        ' Map-link controls are hidden and disabled whatever the check state.
        If lblMapUrlTitle IsNot Nothing Then
            lblMapUrlTitle.Visible = False
        End If
        If txtSchoolMapUrl IsNot Nothing Then
            txtSchoolMapUrl.Visible = False
            txtSchoolMapUrl.Enabled = False
        End If
        If lblCityTitle IsNot Nothing Then
            lblCityTitle.Visible = useSchoolLocation
        End If
        If txtDefaultCity IsNot Nothing Then
            txtDefaultCity.Visible = useSchoolLocation
            txtDefaultCity.Enabled = useSchoolLocation
            txtDefaultCity.ReadOnly = True
        End If
        If lblWeatherLocationHint IsNot Nothing Then
            lblWeatherLocationHint.Visible = True
        End If

        ' There are three status cases. Unchecked shows the prompt to enable detection. Checked
        ' with both saved coordinates shows the green saved message, with the city appended when
        ' the box holds one. Checked without coordinates shows the detecting message.
        If lblLocationStatus IsNot Nothing Then
            If Not useSchoolLocation Then
                lblLocationStatus.Text = "فعّل تحديد الموقع ليتم حفظ المدينة والإحداثيات تلقائيًا."
                lblLocationStatus.ForeColor = MutedText
            ElseIf SavedLatitude.Trim() <> "" AndAlso SavedLongitude.Trim() <> "" Then
                lblLocationStatus.Text = "✓ الموقع محفوظ" & If(txtDefaultCity IsNot Nothing AndAlso txtDefaultCity.Text.Trim() <> "", " — المدينة: " & txtDefaultCity.Text.Trim(), "")
                lblLocationStatus.ForeColor = Green
            Else
                lblLocationStatus.Text = "جارٍ تحديد موقع المدرسة..."
                lblLocationStatus.ForeColor = MutedText
            End If
        End If

    End Sub

    ''' <summary>
    ''' Shows a modal dialog pre-filled with a detected city and coordinates, which the user may
    ''' edit. It returns True and writes the trimmed values back through the ByRef parameters only
    ''' when OK is accepted, so on cancel or close the caller's values are untouched. approximate
    ''' picks the warning text for an internet-address estimate versus a Windows location.
    ''' </summary>
    Private Function ConfirmDetectedWeatherLocation(ByRef city As String, ByRef latitude As String, ByRef longitude As String, approximate As Boolean) As Boolean

        Using confirmForm As New Form()
            Dim cityBox As TextBox, latBox As TextBox, lngBox As TextBox, lblInvalid As Label
            confirmForm.Text = "تأكيد موقع الطقس - DRAVOVO"
            confirmForm.Size = New Size(490, 330)
            confirmForm.FormBorderStyle = FormBorderStyle.FixedDialog
            confirmForm.StartPosition = FormStartPosition.CenterParent
            confirmForm.MaximizeBox = False
            confirmForm.MinimizeBox = False
            confirmForm.ShowInTaskbar = False
            confirmForm.RightToLeft = RightToLeft.Yes
            confirmForm.RightToLeftLayout = True
            confirmForm.Font = New Font("Cairo", 9.0F)

            Dim lblMessage As New Label() With {
                .Text = If(approximate, "تم تقدير الموقع من عنوان الإنترنت وقد يكون بعيدًا عن مدينتك. تحقق من البيانات قبل اعتماد الطقس.", "تم تحديد موقع الجهاز من Windows. تحقق من المدينة والإحداثيات قبل اعتماد الطقس."),
                .Location = New Point(20, 15),
                .Size = New Size(440, 47),
                .TextAlign = ContentAlignment.MiddleRight
            }

            Dim lblCity As New Label() With {
                .Text = "المدينة",
                .Location = New Point(350, 74),
                .Size = New Size(110, 25),
                .TextAlign = ContentAlignment.MiddleRight
            }
            cityBox = New TextBox() With {
                .Text = city,
                .Location = New Point(30, 74),
                .Size = New Size(310, 26)
            }

            Dim lblLat As New Label() With {
                .Text = "خط العرض",
                .Location = New Point(350, 117),
                .Size = New Size(110, 25),
                .TextAlign = ContentAlignment.MiddleRight
            }
            latBox = New TextBox() With {
                .Text = latitude,
                .Location = New Point(30, 117),
                .Size = New Size(310, 26),
                .RightToLeft = RightToLeft.No
            }

            Dim lblLng As New Label() With {
                .Text = "خط الطول",
                .Location = New Point(350, 160),
                .Size = New Size(110, 25),
                .TextAlign = ContentAlignment.MiddleRight
            }
            lngBox = New TextBox() With {
                .Text = longitude,
                .Location = New Point(30, 160),
                .Size = New Size(310, 26),
                .RightToLeft = RightToLeft.No
            }

            lblInvalid = New Label() With {
                .Text = "",
                .ForeColor = Color.Firebrick,
                .Location = New Point(30, 197),
                .Size = New Size(430, 25),
                .TextAlign = ContentAlignment.MiddleCenter
            }

            ' Unlike btnCancel, btnOk has no DialogResult of its own, so the dialog stays open
            ' until the Click handler's validation passes and sets the result itself.
            Dim btnOk As New Button() With {
                .Text = "اعتماد الموقع",
                .Location = New Point(245, 230),
                .Size = New Size(115, 34)
            }
            Dim btnCancel As New Button() With {
                .Text = "إلغاء",
                .Location = New Point(120, 230),
                .Size = New Size(115, 34),
                .DialogResult = DialogResult.Cancel
            }

            AddHandler btnOk.Click,
                Sub(btnSender, btnArgs)
                    ' Validation needs a non-blank city and a parsable pair inside range; for
                    ' example, latitude "95" fails the ±90 check and only the error label changes.
                    If cityBox.Text.Trim() = "" OrElse Not IsValidCoordinates(latBox.Text.Trim(), lngBox.Text.Trim()) Then
                        lblInvalid.Text = "تأكد من إدخال مدينة وخط طول/عرض صحيح."
                        Return
                    End If
                    confirmForm.DialogResult = DialogResult.OK
                    confirmForm.Close()
                End Sub

            confirmForm.Controls.AddRange(New Control() {lblMessage, lblCity, cityBox, lblLat, latBox, lblLng, lngBox, lblInvalid, btnOk, btnCancel})
            ' AcceptButton routes Enter through the same validating handler, and CancelButton lets
            ' Escape close the dialog with Cancel.
            confirmForm.AcceptButton = btnOk
            confirmForm.CancelButton = btnCancel

            If confirmForm.ShowDialog(Me) <> DialogResult.OK Then
                Return False
            End If

            city = cityBox.Text.Trim()
            latitude = latBox.Text.Trim()
            longitude = lngBox.Text.Trim()
            Return True
        End Using

    End Function

    ''' <summary>
    ''' Returns the first "name": true/false value found anywhere in the text, lower-cased, or ""
    ''' when the text is blank or nothing matches. The search ignores nesting level, and IgnoreCase
    ''' applies to the property name too.
    ''' </summary>
    Private Function ReadJsonBooleanText(ByVal json As String, ByVal propertyName As String) As String

        If String.IsNullOrWhiteSpace(json) Then Return ""

        Dim quote As String = ChrW(34)
        ' Regex.Escape keeps characters in the property name from being read as pattern syntax.
        Dim pattern As String = quote & Regex.Escape(propertyName) & quote & "\s*:\s*(true|false)"
        Dim match As Match = Regex.Match(json, pattern, RegexOptions.IgnoreCase)
        If Not match.Success Then
            Return ""
        End If

        Return match.Groups(1).Value.Trim().ToLowerInvariant()

    End Function

    ''' <summary>
    ''' Returns the first numeric value for the property as text; for example, "lat": -24.5 gives
    ''' "-24.5". The pattern takes an optional minus, digits and an optional fraction, so a leading
    ''' plus sign or an exponent part is not captured.
    ''' </summary>
    Private Function ReadJsonNumberText(ByVal json As String, ByVal propertyName As String) As String

        If String.IsNullOrWhiteSpace(json) Then Return ""

        Dim quote As String = ChrW(34)
        Dim pattern As String = quote & Regex.Escape(propertyName) & quote & "\s*:\s*(-?\d+(?:\.\d+)?)"
        Dim match As Match = Regex.Match(json, pattern, RegexOptions.IgnoreCase)
        If Not match.Success Then
            Return ""
        End If

        Return match.Groups(1).Value.Trim()

    End Function

    ''' <summary>
    ''' Captures a quoted string value and allows backslash escapes, so an escaped quote does not
    ''' end the capture. It then hands each escape to UnescapeJsonToken and trims the result,
    ''' returning "" for blank input or no match.
    ''' </summary>
    Private Function ReadJsonTextValue(ByVal json As String, ByVal propertyName As String) As String

        If String.IsNullOrWhiteSpace(json) Then Return ""

        Dim quote As String = ChrW(34)
        Dim pattern As String = quote & Regex.Escape(propertyName) & quote & "\s*:\s*" & quote & "((?:\\.|[^" & quote & "])*)" & quote
        Dim match As Match = Regex.Match(json, pattern, RegexOptions.IgnoreCase)
        If Not match.Success Then
            Return ""
        End If

        ' Each token passed on is a backslash followed either by u and four hex digits or by any
        ' single character.
        Return Regex.Replace(match.Groups(1).Value, "\\(u[0-9A-Fa-f]{4}|.)", AddressOf UnescapeJsonToken).Trim()

    End Function

    ''' <summary>
    ''' Asks the Nominatim reverse endpoint for an Arabic-language address at zoom 10. It returns
    ''' the first non-empty cleaned name among city, town, village, municipality, county,
    ''' state_district and state, in that order. Any exception, including the 12-second timeout,
    ''' yields "".
    ''' </summary>
    Private Function ReverseGeocodeCity(ByVal latitude As String, ByVal longitude As String) As String

        Try
            ' Sets TLS 1.2 process-wide through ServicePointManager before the HTTPS call.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim request As HttpWebRequest = CType(WebRequest.Create("https://nominatim.openstreetmap.org/reverse?format=jsonv2&lat=" & latitude & "&lon=" & longitude & "&zoom=10&accept-language=ar"), HttpWebRequest)
            request.Method = "GET"
            request.Timeout = 12000
            request.UserAgent = "DRAVOVO/1.0"
            request.Headers(HttpRequestHeader.AcceptLanguage) = "ar"

            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)

                    Dim responseText As String = reader.ReadToEnd()
                    ' The order runs from the most to the least specific place type, so a village
                    ' is preferred over its county or state when both appear.
                    Dim propertyNames() As String = {"city", "town", "village", "municipality", "county", "state_district", "state"}

                    For Each propertyName As String In propertyNames
                        ' Only the first occurrence of each name in the raw response is used. A
                        ' value that cleans to empty, such as one holding only the country name,
                        ' moves on to the next property.
                        Dim pattern As String = ChrW(34) & propertyName & ChrW(34) & "\s*:\s*" & ChrW(34) & "([^" & ChrW(34) & "]+)" & ChrW(34)
                        Dim match As Match = Regex.Match(responseText, pattern, RegexOptions.IgnoreCase)
                        If match.Success Then
                            Dim detectedCity As String = CleanDetectedCityName(match.Groups(1).Value)
                            If detectedCity <> "" Then
                                Return detectedCity
                            End If
                        End If
                    Next

                End Using
            End Using

        Catch
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Pulls a place name from a map link by decoding it, then trying the /place/, /search/, query=
    ''' and q= captures in order. When a capture holds a separator, its parts are tried from last to
    ''' first, so "/place/Old+Town,+Springfield" decodes to "Old Town, Springfield" and returns
    ''' "Springfield". If splitting yields nothing, the whole capture is cleaned. Failures return
    ''' "".
    ''' </summary>
    Private Function TryExtractCityFromGoogleMapsUrl(ByVal mapUrl As String) As String

        Try
            ' Plus signs become spaces before percent-decoding, matching query-string encoding; a
            ' Nothing link is treated as "".
            Dim decodedUrl As String = Uri.UnescapeDataString((If(mapUrl, "")).Replace("+", " "))
            Dim patterns() As String = {"/place/([^/?]+)", "/search/([^/?]+)", "query=([^&]+)", "q=([^&]+)"}

            For Each pattern As String In patterns
                Dim match As Match = Regex.Match(decodedUrl, pattern, RegexOptions.IgnoreCase)
                If match.Success Then
                    Dim rawValue As String = match.Groups(1).Value
                    ' Separators are tried in this order, and the first one present whose parts
                    ' give a non-empty name wins.
                    Dim separators() As String = {",", "،", "-", "|"}

                    For Each separator As String In separators
                        If rawValue.Contains(separator) Then
                            Dim parts() As String = rawValue.Split(New String() {separator}, StringSplitOptions.RemoveEmptyEntries)
                            For i As Integer = parts.Length - 1 To 0 Step -1
                                Dim candidateCity As String = CleanDetectedCityName(parts(i))
                                If candidateCity <> "" Then
                                    Return candidateCity
                                End If
                            Next
                        End If
                    Next

                    Dim directCity As String = CleanDetectedCityName(rawValue)
                    If directCity <> "" Then
                        Return directCity
                    End If
                End If
            Next

        Catch
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Normalises a candidate name: plus signs become spaces, the text is percent-decoded and its
    ''' whitespace collapsed, and the country name is removed in English (any case) or Arabic.
    ''' Separators and spaces are then trimmed, so "Springfield,+Saudi+Arabia" becomes "Springfield,
    ''' " and then "Springfield". Nothing or blank input returns "".
    ''' </summary>
    Private Function CleanDetectedCityName(ByVal rawValue As String) As String

        Dim cityName As String = (If(rawValue, "")).Trim()
        If cityName = "" Then
            Return ""
        End If

        cityName = cityName.Replace("+", " ")
        cityName = Uri.UnescapeDataString(cityName)
        cityName = Regex.Replace(cityName, "\s+", " ").Trim()
        cityName = Regex.Replace(cityName, "(?i)saudi arabia|السعودية|kingdom of saudi arabia", "").Trim()
        cityName = cityName.Trim(","c, "،"c, "-"c, "|"c, " "c)

        Return cityName

    End Function

    Private Function TryExtractMapCoordinates(ByVal mapUrl As String, ByRef latitude As String, ByRef longitude As String) As Boolean

        latitude = ""
        longitude = ""

        If String.IsNullOrWhiteSpace(mapUrl) Then Return False

        Dim patterns() As String = {
            "@(-?\d+(?:\.\d+)?),\s*(-?\d+(?:\.\d+)?)",
            "!3d(-?\d+(?:\.\d+)?)!4d(-?\d+(?:\.\d+)?)",
            "query=(-?\d+(?:\.\d+)?),\s*(-?\d+(?:\.\d+)?)",
            "q=(-?\d+(?:\.\d+)?),\s*(-?\d+(?:\.\d+)?)"
        }

        For Each pattern As String In patterns
            Dim match As Match = Regex.Match(mapUrl, pattern, RegexOptions.IgnoreCase)
            If match.Success Then
                latitude = match.Groups(1).Value
                longitude = match.Groups(2).Value
                If IsValidCoordinates(latitude, longitude) Then
                    Return True
                End If
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Both strings must parse under the invariant culture and fall inside the inclusive ranges
    ''' -90..90 and -180..180; blank or Nothing input fails. NumberStyles.Any also accepts forms
    ''' such as thousands separators, so "1,000" parses to 1000 and is rejected only by the range
    ''' test.
    ''' </summary>
    Private Function IsValidCoordinates(ByVal latitude As String, ByVal longitude As String) As Boolean

        Dim latValue As Double
        If Not Double.TryParse(latitude, NumberStyles.Any, CultureInfo.InvariantCulture, latValue) Then Return False

        Dim lngValue As Double
        If Not Double.TryParse(longitude, NumberStyles.Any, CultureInfo.InvariantCulture, lngValue) Then Return False

        Return latValue >= -90 AndAlso latValue <= 90 AndAlso lngValue >= -180 AndAlso lngValue <= 180

    End Function

    ''' <summary>
    ''' Writes the link to the SchoolInfo row with the highest SchoolID; with no rows the subquery
    ''' is NULL and nothing is updated. Any exception is discarded, so the caller gets no signal
    ''' when the write does not happen.
    ''' </summary>
    Private Sub UpdateSchoolMapUrl(ByVal mapUrl As String)

        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()
                Using cmd As New SqlCommand("UPDATE SchoolInfo SET SchoolMapUrl=@SchoolMapUrl WHERE SchoolID=(SELECT TOP 1 SchoolID FROM SchoolInfo ORDER BY SchoolID DESC);", conn)
                    cmd.Parameters.AddWithValue("@SchoolMapUrl", mapUrl)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Builds the final summary card. The fingerprint line is read from the saved setting rather
    ''' than from chkEnableFingerprint, and the location line from SavedLatitude/SavedLongitude, so
    ''' both reflect what has been stored.
    ''' </summary>
    Private Sub ShowReviewStep()

        Dim card As Panel = CreateCard()

        Dim lblTitle As New Label() With {
            .Text = "المراجعة والبدء",
            .Location = New Point(110, 10),
            .Size = New Size(504, 32),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = Navy,
            .Font = New Font("Cairo", 12.0F, FontStyle.Bold)
        }

        Dim fingerprintEnabled As Boolean = GetSystemSettingValue("EnableFingerprintDevices", "0") = "1"
        Dim fingerprintText As String = If(fingerprintEnabled, "مفعلة", "غير مفعلة")
        Dim locationText As String = If(SavedLatitude <> "" AndAlso SavedLongitude <> "", "مثبت", "غير مثبت")

        Dim summaryText As String
        ' Complex activations list the upper-cased code and the selected stages. Single schools
        ' list the name, or a fixed phrase when it is blank, followed by the code as entered.
        If IsComplexActivationForSetup() Then
            ' ChrW(13) & ChrW(10) is a CR/LF pair, giving one summary item per label line.
            summaryText = "التفعيل: مكتمل ✓" & ChrW(13) & ChrW(10) &
                          "كود المجمع: " & ActivatedSchoolCode.Trim().ToUpperInvariant() & " ✓" & ChrW(13) & ChrW(10) &
                          "مدير المجمع: جاهز ✓" & ChrW(13) & ChrW(10) &
                          "المراحل:" & ChrW(13) & ChrW(10) & GetSelectedComplexStagesReviewText() & ChrW(13) & ChrW(10) &
                          "الموقع: " & locationText & " ✓" & ChrW(13) & ChrW(10) &
                          "أجهزة البصمة: " & fingerprintText & " ✓"
        Else
            summaryText = "التفعيل: مكتمل ✓" & ChrW(13) & ChrW(10) &
                          "المدرسة: " & If(ActivatedSchoolName.Trim() = "", "تم إدخال البيانات", ActivatedSchoolName) & " ✓" & ChrW(13) & ChrW(10) &
                          "الرقم الوزاري: " & ActivatedSchoolCode & " ✓" & ChrW(13) & ChrW(10) &
                          "حساب المدير: جاهز ✓" & ChrW(13) & ChrW(10) &
                          "الموقع: " & locationText & " ✓" & ChrW(13) & ChrW(10) &
                          "أجهزة البصمة: " & fingerprintText & " ✓"
        End If

        Dim lblSummary As New Label() With {
            .Text = summaryText,
            .Location = New Point(155, 48),
            .Size = New Size(415, 178),
            .TextAlign = ContentAlignment.MiddleRight,
            .RightToLeft = RightToLeft.No,
            .ForeColor = Color.FromArgb(55, 65, 80),
            .Font = New Font("Cairo", 8.4F, FontStyle.Regular)
        }

        Dim lblReady As New Label() With {
            .Text = "أصبحت DRAVOVO جاهزة للاستخدام",
            .Location = New Point(110, 225),
            .Size = New Size(504, 30),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = Green,
            .Font = New Font("Cairo", 8.2F, FontStyle.Bold)
        }

        card.Controls.Add(lblTitle)
        card.Controls.Add(lblSummary)
        card.Controls.Add(lblReady)
        pnlContent.Controls.Add(card)

    End Sub

    ''' <summary>
    ''' The click is ignored while IsBusy is set. The lowest reachable step is 1 once activation is
    ''' complete and 0 before, so step 0 cannot be revisited after activation.
    ''' </summary>
    Private Sub BtnBack_Click(sender As Object, e As EventArgs)

        If IsBusy OrElse CurrentStep <= If(ActivationCompleted, 1, 0) Then Return
        CurrentStep -= 1
        ShowCurrentStep()

    End Sub

    ''' <summary>
    ''' Completion order matters: activation is persisted first, then the completion flag, then the
    ''' timestamp. A failure at any point shows the message and leaves the wizard open without
    ''' setting DialogResult.
    ''' </summary>
    Private Sub FinishWizard()

        Try
            EnsureFinalActivationPersisted()
            ' SaveSettingValue reports failure by returning False, which is turned into an
            ' exception here so the single Catch handles it.
            If Not SaveSettingValue(SETTING_FIRST_SETUP_COMPLETED, "1") Then
                Throw New Exception("تعذر حفظ حالة اكتمال الإعداد في قاعدة البيانات.")
            End If
            ' The invariant culture keeps the year Gregorian whatever the machine's regional
            ' settings.
            If Not SaveSettingValue("FirstSetupCompletedAt", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)) Then
                Throw New Exception("تعذر حفظ وقت اكتمال الإعداد في قاعدة البيانات.")
            End If
            DialogResult = System.Windows.Forms.DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show("تعذر إنهاء الإعداد." & vbCrLf & ex.Message, "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Makes activation durable before setup is marked finished. It takes the code from memory or
    ''' the saved setting and writes five activation settings in one transaction on the
    ''' ComplexDirectoryConnectionString database. It reads them back inside that transaction before
    ''' committing, then mirrors them to the activation file and updates the in-memory fields,
    ''' throwing on any failure.
    ''' </summary>
    Private Sub EnsureFinalActivationPersisted()

        Dim schoolCode As String = (If(ActivatedSchoolCode, "")).Trim()
        If schoolCode = "" Then
            schoolCode = GetSystemSettingValue(SETTING_ACTIVATION_SCHOOL_CODE, "").Trim()
        End If
        ' With no code in memory or settings there is nothing to activate, so the method stops
        ' before opening a connection.
        If schoolCode = "" Then
            Throw New Exception("لم يتم العثور على رقم التفعيل الخاص بالمدرسة أو المجمع.")
        End If

        Dim schoolName As String = (If(ActivatedSchoolName, "")).Trim()
        Dim deviceKey As String = GetPlatformDeviceKey()
        Dim activationDate As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)

        Using conn As New SqlConnection(ComplexDirectoryConnectionString)
            conn.Open()

            Using tran As SqlTransaction = conn.BeginTransaction()
                Try
                    UpsertSettingInTransaction(conn, tran, SETTING_PLATFORM_ACTIVATED, "1")
                    UpsertSettingInTransaction(conn, tran, SETTING_ACTIVATION_SCHOOL_CODE, schoolCode)
                    UpsertSettingInTransaction(conn, tran, SETTING_ACTIVATION_SCHOOL_NAME, schoolName)
                    UpsertSettingInTransaction(conn, tran, SETTING_ACTIVATION_DEVICE_KEY, deviceKey)
                    UpsertSettingInTransaction(conn, tran, SETTING_ACTIVATION_DATE, activationDate)

                    ' MAX(CASE ...) folds the two setting rows into one result row. As an
                    ' aggregate without GROUP BY it yields a row even when neither setting exists;
                    ' its NULLs become "" and fail the check below.
                    Using verifyCmd As New SqlCommand(
                        "SELECT " &
                        "MAX(CASE WHEN SettingName=@ActivatedName THEN SettingValue END), " &
                        "MAX(CASE WHEN SettingName=@SchoolCodeName THEN SettingValue END) " &
                        "FROM dbo.SystemSettings WHERE SettingName IN (@ActivatedName,@SchoolCodeName);", conn, tran)
                        verifyCmd.Parameters.AddWithValue("@ActivatedName", SETTING_PLATFORM_ACTIVATED)
                        verifyCmd.Parameters.AddWithValue("@SchoolCodeName", SETTING_ACTIVATION_SCHOOL_CODE)
                        Using reader As SqlDataReader = verifyCmd.ExecuteReader()
                            If Not reader.Read() Then
                                Throw New Exception("تعذر التحقق من حفظ بيانات التفعيل.")
                            End If
                            Dim activatedValue As String = If(reader.IsDBNull(0), "", reader.GetValue(0).ToString().Trim())
                            Dim savedCode As String = If(reader.IsDBNull(1), "", reader.GetValue(1).ToString().Trim())
                            ' The stored flag must be exactly "1" and the code must equal the one
                            ' written, ignoring case; otherwise the transaction is rolled back.
                            If activatedValue <> "1" OrElse Not String.Equals(savedCode, schoolCode, StringComparison.OrdinalIgnoreCase) Then
                                Throw New Exception("لم يتم اعتماد بيانات التفعيل في قاعدة البيانات.")
                            End If
                        End Using
                    End Using

                    tran.Commit()
                Catch
                    ' The rollback is wrapped so an error while rolling back does not replace the
                    ' original exception, which Throw then rethrows.
                    Try : tran.Rollback() : Catch : End Try
                    Throw
                End Try
            End Using
        End Using

        ' File mirroring happens only after the commit. If one of these calls throws, the database
        ' already holds the activation but the in-memory fields below stay unchanged.
        SavePlatformActivationFileSetting(SETTING_PLATFORM_ACTIVATED, "1")
        SavePlatformActivationFileSetting(SETTING_ACTIVATION_SCHOOL_CODE, schoolCode)
        SavePlatformActivationFileSetting(SETTING_ACTIVATION_SCHOOL_NAME, schoolName)
        SavePlatformActivationFileSetting(SETTING_ACTIVATION_DEVICE_KEY, deviceKey)
        SavePlatformActivationFileSetting(SETTING_ACTIVATION_DATE, activationDate)
        ' Storing the trimmed values keeps later reads consistent with what was persisted.
        ActivatedSchoolCode = schoolCode
        ActivatedSchoolName = schoolName
        ActivationCompleted = True

    End Sub

End Class
