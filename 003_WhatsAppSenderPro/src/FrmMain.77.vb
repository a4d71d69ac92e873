' Holds the state and event handlers for several FrmMain screens as small classes, each keeping
' references to the controls and forms it works on and exposing event-handler methods that forward
' to one worker method. Two classes choose the WhatsApp provider by storing WEB or META through
' SaveSystemSetting; the Meta one reaches both the main form and the host form through its
' WhatsAppWebButtonClosure reference. The settings class recomputes right-to-left control
' positions on resize and writes every option as a system setting, while the teachers, archive,
' message and log classes pass user actions on to FrmMain or other forms. The announcement editor
' loads classes and students from the WhatsAppContacts table, keeps a live preview in step with
' its inputs through delegates, and posts announcements to a web service as hand-built JSON.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    Partial Friend NotInheritable Class WhatsAppWebButtonClosure
        ''' <summary>
        ''' hostForm is the window hidden while a dialog is open and shown again afterward.
        ''' MetaSignupButtonClosure reaches this field and mainForm through its whatsAppWebClosure
        ''' reference, so both must be set before either closure's methods run.
        ''' </summary>
        Public hostForm As System.Windows.Forms.Form
        Public mainForm As FrmMain
        ''' <summary>
        ''' WEB is stored as the active provider before the dialog opens, so the setting changes
        ''' even if the user closes the device dialog without linking. Hiding the host form leaves
        ''' only the modal dialog, owned by mainForm, on screen; ShowDialog blocks until that dialog
        ''' closes, then the Using block disposes it and the host form is shown again.
        ''' </summary>
        Friend Sub OpenWhatsAppDeviceDialog()
            Me.mainForm.SaveSystemSetting("WhatsAppActiveProvider", "WEB")
            Me.hostForm.Hide()
            Using deviceForm As New FrmWhatsAppDevice()
                deviceForm.ShowDialog(Me.mainForm)
            End Using
            Me.hostForm.Show()
        End Sub
    End Class

    Friend NotInheritable Class MetaSignupButtonClosure
        Public metaButton As System.Windows.Forms.Button
        ''' <summary>
        ''' Supplies both mainForm and hostForm to this class, which holds no form references of its
        ''' own apart from the button.
        ''' </summary>
        Public whatsAppWebClosure As WhatsAppWebButtonClosure
        Friend Sub OnMetaButtonClick(ByVal sender As Object, ByVal e As EventArgs)
            Me.StartMetaSignup()
        End Sub
        ''' <summary>
        ''' Three stages run in order: make sure a school session exists, then ask the service for a
        ''' signup link, then open it in the browser and close the host form. Any stage that fails
        ''' ends the method without reaching the later ones.
        ''' </summary>
        Friend Sub StartMetaSignup()
            ' First attempt: when no session is valid but credentials are stored, the saved
            ' session is reopened silently before the user is asked for anything.
            If Not Zenletra7WhatsAppService.HasValidSchoolSession _
                AndAlso Zenletra7WhatsAppService.HasSavedSchoolCredentials Then
                Zenletra7WhatsAppService.OpenSavedSchoolSession()
            End If

            ' Still no session, so the user must link the school. That needs the school code
            ' stored in PlatformActivationSchoolCode, and a blank or whitespace-only setting stops
            ' here with a warning.
            If Not Zenletra7WhatsAppService.HasValidSchoolSession Then
                Dim schoolCode As String = Me.whatsAppWebClosure.mainForm.GetSystemSetting("PlatformActivationSchoolCode", "").Trim()
                If schoolCode = "" Then
                    AppMsg.Warning("تعذر تحديد الرقم الوزاري للمدرسة الحالية.")
                    Return
                End If

                ' The host form is hidden around the link dialog call and shown again as soon as
                ' that call returns.
                Me.whatsAppWebClosure.hostForm.Hide()
                Me.whatsAppWebClosure.mainForm.ShowWhatsAppSchoolLinkDialog(schoolCode)
                Me.whatsAppWebClosure.hostForm.Show()
                ' The link dialog can end without creating a session, so the check is repeated and
                ' the method returns quietly on failure. No signup link is ever requested without
                ' a valid session.
                If Not Zenletra7WhatsAppService.HasValidSchoolSession Then
                    Return
                End If
            End If

            ' The button is disabled and relabelled while CreateEmbeddedSignupLink runs on the UI
            ' thread, which keeps a second click from starting another request. The Finally block
            ' restores both on every path, including the early Return on failure and the path that
            ' closes the host form.
            Me.metaButton.Enabled = False
            Me.metaButton.Text = "جاري تجهيز الربط..."
            Try
                Dim result As Zenletra7EmbeddedSignupStartResult = Zenletra7WhatsAppService.CreateEmbeddedSignupLink()
                If Not result.Success Then
                    ' An empty or whitespace server message is replaced by a generic error text so
                    ' the user never sees a blank error.
                    AppMsg.Error(If(String.IsNullOrWhiteSpace(result.Message), "تعذر إنشاء رابط الربط مع Meta.", result.Message))
                    Return
                End If

                ' META is stored only after a link was created but before the browser starts. If
                ' Process.Start throws, the provider setting already reads META while the Catch
                ' reports the error and the host form stays open.
                Me.whatsAppWebClosure.mainForm.SaveSystemSetting("WhatsAppActiveProvider", "META")
                ' UseShellExecute True lets the operating system open the URL in the default
                ' browser; a URL is not an executable file name, so starting it without the shell
                ' fails. On .NET Core the default for this property is False, so the explicit
                ' setting matters there.
                Dim psi As New ProcessStartInfo() With {
                    .FileName = result.ConnectUrl,
                    .UseShellExecute = True
                }
                Process.Start(psi)
                ' The host form closes only after the browser launch succeeded; the Finally block
                ' still runs afterward and resets the button.
                Me.whatsAppWebClosure.hostForm.Close()
            Catch ex As Exception
                AppMsg.Error("تعذر فتح صفحة ربط Meta:" & vbCrLf & ex.Message)
            Finally
                Me.metaButton.Enabled = True
                Me.metaButton.Text = "واتساب الرسمي عبر Meta" & vbCrLf & "ربط حساب واتساب أعمال الخاص بالمدرسة"
            End Try
        End Sub
    End Class

    Friend NotInheritable Class SystemSettingsClosure
        ''' <summary>
        ''' The fields ending in ControlLeft and CheckBoxLeft, and cityTextBoxWidth, are outputs
        ''' overwritten by each layout pass. The pad, gap and width fields and cityTextBoxLeft are
        ''' inputs that must be set before the first layout runs.
        ''' </summary>
        Public regionalControlLeft As Integer
        Public regionalPanel As Panel
        Public regionalRightPad As Integer
        Public regionalControlWidth As Integer
        Public regionalCheckBoxLeft As Integer
        Public regionalCheckGap As Integer
        Public regionalCheckBoxWidth As Integer
        Public cityTextBoxWidth As Integer
        Public cityTextBoxLeft As Integer
        Public cityLabel As Label
        Public cityTextBox As TextBox
        Public hijriDateLabel As Label
        Public hijriDateCheckBox As CheckBox
        Public gregorianDateLabel As Label
        Public gregorianDateCheckBox As CheckBox
        Public englishNumbersLabel As Label
        Public englishNumbersCheckBox As CheckBox
        Public dashboardControlLeft As Integer
        Public dashboardPanel As Panel
        Public dashboardRightPad As Integer
        Public dashboardControlWidth As Integer
        Public dashboardCheckBoxLeft As Integer
        Public dashboardCheckGap As Integer
        Public dashboardCheckBoxWidth As Integer
        Public weatherLabel As Label
        Public weatherCheckBox As CheckBox
        Public statsTilesLabel As Label
        Public statsTilesCheckBox As CheckBox
        Public schoolCardLabel As Label
        Public schoolCardCheckBox As CheckBox
        Public autoRefreshLabel As Label
        Public autoRefreshCheckBox As CheckBox
        Public mapUrlTextBox As TextBox
        Public coordinatesLabel As Label
        Public saveButton As Button
        Public locationPanel As Panel
        Public openMapsButton As Button
        Public fixLocationButton As Button
        Public fingerprintCheckBox As CheckBox
        Public fingerprintPanel As Panel
        Public mainForm As FrmMain
        Friend Sub OnRegionalPanelResize(ByVal sender As Object, ByVal e As EventArgs)
            Me.LayoutRegionalPanel()
        End Sub
        Friend Sub LayoutRegionalPanel()
            ' Right-to-left layout: labels sit at column regionalControlLeft, and checkboxes sit at regionalCheckBoxLeft to their
            ' left. For example, width 800, regionalRightPad 20, regionalControlWidth 30 gives regionalControlLeft 750. Then regionalCheckGap 120, regionalCheckBoxWidth 10
            ' gives regionalCheckBoxLeft 620, and cityTextBoxLeft 20 gives text box width max(150, 620-120-20) = 480.
            Me.regionalControlLeft = Me.regionalPanel.ClientSize.Width - Me.regionalRightPad - Me.regionalControlWidth
            Me.regionalCheckBoxLeft = Me.regionalControlLeft - Me.regionalCheckGap - Me.regionalCheckBoxWidth
            Me.cityTextBoxWidth = Math.Max(150, Me.regionalCheckBoxLeft - Me.regionalCheckGap - Me.cityTextBoxLeft)
            Me.cityLabel.Left = Me.regionalControlLeft
            Me.cityTextBox.Left = Me.cityTextBoxLeft
            Me.cityTextBox.Width = Me.cityTextBoxWidth
            Me.hijriDateLabel.Left = Me.regionalControlLeft
            Me.hijriDateCheckBox.Left = Me.regionalCheckBoxLeft
            Me.gregorianDateLabel.Left = Me.regionalControlLeft
            Me.gregorianDateCheckBox.Left = Me.regionalCheckBoxLeft
            Me.englishNumbersLabel.Left = Me.regionalControlLeft
            Me.englishNumbersCheckBox.Left = Me.regionalCheckBoxLeft
        End Sub
        Friend Sub OnDashboardPanelResize(ByVal sender As Object, ByVal e As EventArgs)
            Me.LayoutDashboardPanel()
        End Sub
        Friend Sub LayoutDashboardPanel()
            ' Same two-column right-to-left layout as LayoutRegionalPanel: labels at dashboardControlLeft, checkboxes at dashboardCheckBoxLeft.
            Me.dashboardControlLeft = Me.dashboardPanel.ClientSize.Width - Me.dashboardRightPad - Me.dashboardControlWidth
            Me.dashboardCheckBoxLeft = Me.dashboardControlLeft - Me.dashboardCheckGap - Me.dashboardCheckBoxWidth
            Me.weatherLabel.Left = Me.dashboardControlLeft
            Me.weatherCheckBox.Left = Me.dashboardCheckBoxLeft
            Me.statsTilesLabel.Left = Me.dashboardControlLeft
            Me.statsTilesCheckBox.Left = Me.dashboardCheckBoxLeft
            Me.schoolCardLabel.Left = Me.dashboardControlLeft
            Me.schoolCardCheckBox.Left = Me.dashboardCheckBoxLeft
            Me.autoRefreshLabel.Left = Me.dashboardControlLeft
            Me.autoRefreshCheckBox.Left = Me.dashboardCheckBoxLeft
        End Sub
        Friend Sub OnSaveLocationClick(ByVal sender As Object, ByVal e As EventArgs)
            Me.SaveMapLocation()
        End Sub
        ''' <summary>
        ''' The URL is saved before extraction, so it is kept even when no coordinates are found.
        ''' Latitude and longitude start empty and are read back after TryExtractMapCoordinates.
        ''' They are written only when it returns True, so a failed extraction leaves previously
        ''' saved coordinates in the settings while the label reports that none were extracted.
        ''' </summary>
        Friend Sub SaveMapLocation()
            Dim mapUrl As String = Me.mapUrlTextBox.Text.Trim()
            ' Only an empty field after trimming is rejected; the URL's format is not checked
            ' before saving.
            If mapUrl = "" Then
                Me.mainForm.ShowStyledMessage("تنبيه", "الرجاء لصق رابط موقع المدرسة من Google Maps.", "warning")
                Return
            End If
            Dim latitude As String = ""
            Dim longitude As String = ""
            Me.mainForm.SaveSystemSetting("SchoolMapUrl", mapUrl)
            If Me.mainForm.TryExtractMapCoordinates(mapUrl, latitude, longitude) Then
                Me.mainForm.SaveSystemSetting("SchoolLatitude", latitude)
                Me.mainForm.SaveSystemSetting("SchoolLongitude", longitude)
                Me.coordinatesLabel.Text = "الإحداثيات: " & latitude & " , " & longitude
                Me.mainForm.ShowStyledMessage("تم تثبيت الموقع", "تم حفظ رابط الموقع والإحداثيات بنجاح.", "success")
            Else
                Me.coordinatesLabel.Text = "الإحداثيات: لم يتم استخراجها من الرابط"
                Me.mainForm.ShowStyledMessage("تم حفظ الرابط", "تم حفظ رابط الموقع، لكن لم يتم استخراج الإحداثيات من الرابط." & vbCrLf & "يفضل نسخ رابط يحتوي على إحداثيات واضحة من Google Maps.", "warning")
            End If
        End Sub
        Friend Sub OnLocationPanelResize(ByVal sender As Object, ByVal e As EventArgs)
            Me.LayoutLocationPanel()
        End Sub
        ''' <summary>
        ''' Buttons are placed from the right edge leftward: save 45 px in, then 10 px gaps. For
        ''' example, width 900 and buttons 120 px wide give save at 735, open-maps at 605 and
        ''' fix-location at 475. A text box at Left 20 then gets width max(220, 475-20-10) = 445.
        ''' </summary>
        Friend Sub LayoutLocationPanel()
            Me.saveButton.Left = Me.locationPanel.ClientSize.Width - Me.saveButton.Width - 45
            Me.openMapsButton.Left = Me.saveButton.Left - Me.openMapsButton.Width - 10
            Me.fixLocationButton.Left = Me.openMapsButton.Left - Me.fixLocationButton.Width - 10
            ' The text box keeps its own Left and stretches up to 10 px before fixLocationButton.
            ' On a narrow panel the 220 px minimum takes priority over that gap.
            Me.mapUrlTextBox.Width = Math.Max(220, Me.fixLocationButton.Left - Me.mapUrlTextBox.Left - 10)
        End Sub
        Friend Sub OnSaveClick(ByVal sender As Object, ByVal e As EventArgs)
            Me.SaveAllSettings()
        End Sub
        ''' <summary>
        ''' Every check box is stored as "1" or "0" and text values are trimmed. The status bar is
        ''' refreshed after all writes so it reflects the new values.
        ''' </summary>
        Friend Sub SaveAllSettings()
            Me.mainForm.SaveSystemSetting("DefaultCity", Me.cityTextBox.Text.Trim())
            Me.mainForm.SaveSystemSetting("ShowHijriDate", If(Me.hijriDateCheckBox.Checked, "1", "0"))
            Me.mainForm.SaveSystemSetting("ShowGregorianDate", If(Me.gregorianDateCheckBox.Checked, "1", "0"))
            Me.mainForm.SaveSystemSetting("UseEnglishNumbers", If(Me.englishNumbersCheckBox.Checked, "1", "0"))
            Me.mainForm.SaveSystemSetting("ShowWeatherInDashboard", If(Me.weatherCheckBox.Checked, "1", "0"))
            Me.mainForm.SaveSystemSetting("ShowStatsTiles", If(Me.statsTilesCheckBox.Checked, "1", "0"))
            Me.mainForm.SaveSystemSetting("ShowSchoolCard", If(Me.schoolCardCheckBox.Checked, "1", "0"))
            Me.mainForm.SaveSystemSetting("AutoRefreshStats", If(Me.autoRefreshCheckBox.Checked, "1", "0"))
            ' This overwrites SchoolMapUrl with the current text but does not re-extract
            ' coordinates. The saved latitude and longitude keep whatever SaveMapLocation last stored.
            Me.mainForm.SaveSystemSetting("SchoolMapUrl", Me.mapUrlTextBox.Text.Trim())
            Me.mainForm.SaveSystemSetting("EnableFingerprintDevices", If(Me.fingerprintCheckBox.Checked, "1", "0"))
            Me.mainForm.UpdateStatusBar()
            Me.mainForm.ShowStyledMessage("تم الحفظ", "تم حفظ إعدادات النظام بنجاح.", "success")
        End Sub
        Friend Sub OnFingerprintPanelResize(ByVal sender As Object, ByVal e As EventArgs)
            Me.LayoutFingerprintPanel()
        End Sub
        Friend Sub LayoutFingerprintPanel()
            ' Keeps the check box 35 px from the panel's right edge, the same right-side anchoring
            ' used by the other layout methods.
            Me.fingerprintCheckBox.Left = Me.fingerprintPanel.ClientSize.Width - Me.fingerprintCheckBox.Width - 35
        End Sub
    End Class

    Friend NotInheritable Class BorderedDialogClosure
        Public borderColor As Color
        Public dialogForm As Form
        ''' <summary>
        ''' Draws a 1 px outline on the dialog's outer edge. DrawRectangle with a 1 px pen covers
        ''' width+1 by height+1 pixels, so Width-1 and Height-1 keep the right and bottom lines
        ''' visible; a 400 by 300 form gets lines from (0,0) to (399,299). The size comes from the
        ''' form's outer Width and Height, which match the painted area only when the form has no
        ''' border.
        ''' </summary>
        Friend Sub OnDialogPaint(ByVal senderObj As Object, ByVal eArgs As PaintEventArgs)
            Using pen1 As New Pen(Me.borderColor, 1.0F)
                eArgs.Graphics.DrawRectangle(pen1, 0, 0, Me.dialogForm.Width - 1, Me.dialogForm.Height - 1)
            End Using
        End Sub
        Friend Sub OnCloseClick(ByVal sender As Object, ByVal e As EventArgs)
            Me.CloseDialog()
        End Sub
        Friend Sub CloseDialog()
            Me.dialogForm.Close()
        End Sub
    End Class

    Friend NotInheritable Class ConfirmDialogClosure
        Public borderColor As Color
        Public dialogForm As Form
        Public confirmed As Boolean
        ''' <summary>
        ''' Same 1 px border drawing as BorderedDialogClosure, sized from the form's outer Width and
        ''' Height.
        ''' </summary>
        Friend Sub OnDialogPaint(ByVal senderObj As Object, ByVal eArgs As PaintEventArgs)
            Using pen1 As New Pen(Me.borderColor, 1.0F)
                eArgs.Graphics.DrawRectangle(pen1, 0, 0, Me.dialogForm.Width - 1, Me.dialogForm.Height - 1)
            End Using
        End Sub
        Friend Sub OnConfirmClick(ByVal sender As Object, ByVal e As EventArgs)
            Me.ConfirmAndClose()
        End Sub
        Friend Sub ConfirmAndClose()
            ' confirmed records which button closed the form and is set before Close so closing handlers
            ' see it. It stays False if the form is closed any other way.
            Me.confirmed = True
            Me.dialogForm.Close()
        End Sub
        Friend Sub OnCancelClick(ByVal sender As Object, ByVal e As EventArgs)
            Me.CancelAndClose()
        End Sub
        Friend Sub CancelAndClose()
            ' Reset explicitly so that a closure whose dialog was confirmed earlier reads False
            ' after a cancel.
            Me.confirmed = False
            Me.dialogForm.Close()
        End Sub
    End Class

    Friend NotInheritable Class TeachersPageLayoutClosure
        Public searchTextBox As TextBox
        Public teachersGrid As DataGridView
        Public buttonsPanel As FlowLayoutPanel
        Public bottomBar As Panel
        Public searchPanel As Panel
        Public backButton As Button
        Public bodyPanel As Panel
        Public pageContainer As Panel
        Public mainForm As FrmMain
        ''' <summary>
        ''' Copies every control reference from source but not mainForm, which stays Nothing until
        ''' assigned separately. A Nothing source leaves all fields Nothing.
        ''' </summary>
        Public Sub New(ByVal source As TeachersPageLayoutClosure)
            If source Is Nothing Then Return
            Me.searchTextBox = source.searchTextBox
            Me.teachersGrid = source.teachersGrid
            Me.buttonsPanel = source.buttonsPanel
            Me.bottomBar = source.bottomBar
            Me.searchPanel = source.searchPanel
            Me.backButton = source.backButton
            Me.bodyPanel = source.bodyPanel
            Me.pageContainer = source.pageContainer
        End Sub
        Friend Sub OnSearchEnter(ByVal sender As Object, ByVal e As EventArgs)
            Me.ClearSearchPlaceholder()
        End Sub
        Friend Sub ClearSearchPlaceholder()
            ' This text must match the placeholder set in ShowSearchPlaceholder and checked in FilterTeachers exactly, or the
            ' placeholder will be treated as a real search.
            If Me.searchTextBox.Text = "البحث بالاسم أو الهوية أو رقم الجوال أو التخصص" Then
                Me.searchTextBox.Text = ""
                ' Dark text marks real input; ShowSearchPlaceholder switches back to the grey used
                ' for the placeholder.
                Me.searchTextBox.ForeColor = Color.FromArgb(35, 45, 65)
            End If
        End Sub
        Friend Sub OnSearchLeave(ByVal sender As Object, ByVal e As EventArgs)
            Me.ShowSearchPlaceholder()
        End Sub
        Friend Sub ShowSearchPlaceholder()
            ' The placeholder is restored on leaving only when the box is empty or whitespace, so
            ' typed search text stays in place.
            If Me.searchTextBox.Text.Trim() = "" Then
                Me.searchTextBox.Text = "البحث بالاسم أو الهوية أو رقم الجوال أو التخصص"
                Me.searchTextBox.ForeColor = Color.FromArgb(135, 145, 160)
            End If
        End Sub
        Friend Sub OnSearchTextChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.FilterTeachers()
        End Sub
        ''' <summary>
        ''' Setting or clearing the placeholder also raises TextChanged, so this runs on focus
        ''' changes too. Mapping the placeholder to an empty string keeps it from ever being used as
        ''' a search term. The filter covers the FullName, NationalID, PhoneNumber and
        ''' Specialization columns.
        ''' </summary>
        Friend Sub FilterTeachers()
            Dim text As String = Me.searchTextBox.Text
            If text = "البحث بالاسم أو الهوية أو رقم الجوال أو التخصص" Then text = ""
            Me.mainForm.FilterPremiumPeopleGrid(Me.teachersGrid, text, New String() {"FullName", "NationalID", "PhoneNumber", "Specialization"})
        End Sub
        Friend Sub OnBottomBarResize(ByVal sender As Object, ByVal e As EventArgs)
            Me.LayoutBottomBar()
        End Sub
        ''' <summary>
        ''' Buttons sit 18 px from the right edge and are centred vertically with integer division.
        ''' For example, a bar 1000 by 60 with a 400 by 40 buttons panel gives Left 582 and Top 10.
        ''' A 250 px search panel with a back button whose Right is 120 then gets Left max(136, 330)
        ''' = 330.
        ''' </summary>
        Friend Sub LayoutBottomBar()
            Me.buttonsPanel.Left = Me.bottomBar.ClientSize.Width - Me.buttonsPanel.Width - 18
            Me.buttonsPanel.Top = ((Me.bottomBar.Height - Me.buttonsPanel.Height) \ 2)
            ' Sits 2 px left of buttonsPanel but never closer than 16 px to the right edge of backButton.
            Me.searchPanel.Left = Math.Max(Me.backButton.Right + 16, Me.buttonsPanel.Left - Me.searchPanel.Width - 2)
            Me.searchPanel.Top = Me.buttonsPanel.Top
            Me.backButton.Top = ((Me.bottomBar.Height - Me.backButton.Height) \ 2)
        End Sub
        Friend Sub OnPageResize(ByVal sender As Object, ByVal e As EventArgs)
            Me.LayoutBodyPanel()
        End Sub
        ''' <summary>
        ''' The body fills the container's width, and its height is the container height minus 125
        ''' px and the bottom bar, never below 100. For example, 700 - 125 - 60 gives 515, while a
        ''' 250 px container gives 65, which is raised to 100.
        ''' </summary>
        Friend Sub LayoutBodyPanel()
            Me.bodyPanel.Width = Me.pageContainer.ClientSize.Width
            Me.bodyPanel.Height = Math.Max(100, Me.pageContainer.ClientSize.Height - 125 - Me.bottomBar.Height)
        End Sub
    End Class

    Friend NotInheritable Class DeletedTeachersRestoreClosure
        Public archiveGrid As DataGridView
        Public mainForm As FrmMain
        ''' <summary>
        ''' Copies only archiveGrid; mainForm stays Nothing and must be set before
        ''' RestoreSelectedTeachers runs.
        ''' </summary>
        Public Sub New(ByVal source As DeletedTeachersRestoreClosure)
            If source Is Nothing Then Return
            Me.archiveGrid = source.archiveGrid
        End Sub
        Friend Sub OnRestoreClick(ByVal sender As Object, ByVal e As EventArgs)
            Me.RestoreSelectedTeachers()
        End Sub
        ''' <summary>
        ''' Restores the rows selected in archiveGrid, then calls ShowDeletedTeachersArchive so the
        ''' archive is shown again after the change.
        ''' </summary>
        Friend Sub RestoreSelectedTeachers()
            Me.mainForm.RestoreSelectedDeletedTeachers(Me.archiveGrid)
            Me.mainForm.ShowDeletedTeachersArchive()
        End Sub
    End Class

    Friend NotInheritable Class SendMessageBackClosure
        Public sendMessageControl As UC_SendUnifiedMessage
        ''' <summary>
        ''' Back navigation is left entirely to the send-message control's own
        ''' HandleStandardBackButton.
        ''' </summary>
        Friend Sub OnBackClick(ByVal sender As Object, ByVal e As EventArgs)
            Me.GoBack()
        End Sub
        Friend Sub GoBack()
            Me.sendMessageControl.HandleStandardBackButton()
        End Sub
    End Class

    Friend NotInheritable Class MessageLogsExportClosure
        Public logsForm As FrmMessageLogs
        ''' <summary>
        ''' Both export buttons forward to FrmMessageLogs; this class holds no state beyond that
        ''' form reference.
        ''' </summary>
        Friend Sub OnExportExcelClick(ByVal sender As Object, ByVal e As EventArgs)
            Me.ExportToExcel()
        End Sub
        Friend Sub ExportToExcel()
            Me.logsForm.ExportLogsToExcel()
        End Sub
        Friend Sub OnExportPdfClick(ByVal sender As Object, ByVal e As EventArgs)
            Me.ExportToPdf()
        End Sub
        Friend Sub ExportToPdf()
            Me.logsForm.ExportLogsToPdf()
        End Sub
    End Class

    Partial Friend NotInheritable Class AnnouncementEditorClosure
        Public hijriCalendar As UmAlQuraCalendar
        Public classCombo As ComboBox
        Public gradeCombo As ComboBox
        Public studentCombo As ComboBox
        Public previewTitleLabel As Label
        Public titleTextBox As TextBox
        Public previewBodyLabel As Label
        Public bodyTextBox As TextBox
        Public previewDateLabel As Label
        ''' <summary>
        ''' formatDate, classLoader, refreshPreview, jsonString, uploadImage and syncAnnouncement
        ''' are delegates assigned from outside. The methods here call these delegates rather than
        ''' their own sibling methods, so behaviour depends on what was assigned.
        ''' </summary>
        Public formatDate As Func(Of Date, String)
        Public publishDatePicker As DateTimePicker
        Public publishTimeCombo As ComboBox
        ''' <summary>
        ''' Holds the chosen image file. ChooseImage sets it and clears it to an empty string when
        ''' loading fails.
        ''' </summary>
        Public imagePath As String
        Public imagePictureBox As PictureBox
        Public previewPictureBox As PictureBox
        Public targetCombo As ComboBox
        Public classLoader As Action
        Public expiryDatePicker As DateTimePicker
        Public hasExpiryCheckBox As CheckBox
        Public expiryTimeCombo As ComboBox
        Public expiryTimeLabel As Label
        Public refreshPreview As Action
        Public jsonString As Func(Of String, String)
        Public publishButton As Button
        Public uploadImage As Func(Of String, String)
        Public syncAnnouncement As Func(Of String, String, String, String, String, String, String, String, Date, Nullable(Of Date), Boolean)
        Public mainForm As FrmMain
        ''' <summary>
        ''' Copies every field from source except mainForm, which stays Nothing until assigned
        ''' separately; ChooseImage needs it as the dialog owner.
        ''' </summary>
        Public Sub New(ByVal source As AnnouncementEditorClosure)
            If source Is Nothing Then Return
            Me.hijriCalendar = source.hijriCalendar
            Me.classCombo = source.classCombo
            Me.gradeCombo = source.gradeCombo
            Me.studentCombo = source.studentCombo
            Me.previewTitleLabel = source.previewTitleLabel
            Me.titleTextBox = source.titleTextBox
            Me.previewBodyLabel = source.previewBodyLabel
            Me.bodyTextBox = source.bodyTextBox
            Me.previewDateLabel = source.previewDateLabel
            Me.formatDate = source.formatDate
            Me.publishDatePicker = source.publishDatePicker
            Me.publishTimeCombo = source.publishTimeCombo
            Me.imagePath = source.imagePath
            Me.imagePictureBox = source.imagePictureBox
            Me.previewPictureBox = source.previewPictureBox
            Me.targetCombo = source.targetCombo
            Me.classLoader = source.classLoader
            Me.expiryDatePicker = source.expiryDatePicker
            Me.hasExpiryCheckBox = source.hasExpiryCheckBox
            Me.expiryTimeCombo = source.expiryTimeCombo
            Me.expiryTimeLabel = source.expiryTimeLabel
            Me.refreshPreview = source.refreshPreview
            Me.jsonString = source.jsonString
            Me.publishButton = source.publishButton
            Me.uploadImage = source.uploadImage
            Me.syncAnnouncement = source.syncAnnouncement
        End Sub
        ''' <summary>
        ''' Formats in the Umm al-Qura calendar as a two-digit day and month and a four-digit year
        ''' followed by the Hijri suffix; day 5 of month 9 begins "05 / 09 / ". UmAlQuraCalendar
        ''' supports only a limited date range and throws outside it, and in that case the
        ''' yyyy/MM/dd form is returned instead.
        ''' </summary>
        Friend Function FormatHijriDate(ByVal value As Date) As String
            Try
                Return Me.hijriCalendar.GetDayOfMonth(value).ToString("00") & " / " & Me.hijriCalendar.GetMonth(value).ToString("00") & " / " & Me.hijriCalendar.GetYear(value).ToString("0000") & " هـ"
            Catch
                Return value.ToString("yyyy/MM/dd")
            End Try
        End Function
        Friend Sub LoadClasses()
            Me.classCombo.Items.Clear()
            Me.classCombo.Enabled = False
            ' With no grade selected, the combo is left empty and disabled.
            If Me.gradeCombo.SelectedItem Is Nothing Then Exit Sub
            ' The all-classes entry is always item 0, so the later SelectedIndex 0 selects the
            ' whole grade by default.
            Me.classCombo.Items.Add("كل فصول الصف")
            Try
                Using conn As New SqlClient.SqlConnection(ModuleConnection.ConnectionString)
                    conn.Open()
                    ' Classes come from active contacts of the selected grade, with a NULL
                    ' IsActive counted as active. Names are trimmed, blanks are dropped and
                    ' DISTINCT removes duplicates, so "A " and "A" appear once.
                    Using cmd As New SqlClient.SqlCommand("SELECT DISTINCT LTRIM(RTRIM(ISNULL(ClassName,N''))) AS ClassName FROM dbo.WhatsAppContacts WHERE ISNULL(IsActive,1)=1 AND LTRIM(RTRIM(ISNULL(GradeName,N'')))=@GradeName AND LTRIM(RTRIM(ISNULL(ClassName,N'')))<>N'' ORDER BY ClassName", conn)
                        cmd.Parameters.AddWithValue("@GradeName", Me.gradeCombo.SelectedItem.ToString().Trim())
                        Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
                            Do While reader.Read()
                                Me.classCombo.Items.Add(reader("ClassName").ToString())
                            Loop
                        End Using
                    End Using
                End Using
                ' Enabling and selecting happen only after the query succeeds. On an error the
                ' combo keeps whatever items were already added but stays disabled.
                Me.classCombo.Enabled = True
                Me.classCombo.SelectedIndex = 0
            Catch ex As Exception
                AppMsg.Error("تعذر تحميل الفصول." & vbCrLf & ex.Message)
            End Try
        End Sub
        Friend Sub LoadStudents()
            ' Cleared first so the previous class's students disappear even when the method exits
            ' early or the query fails.
            Me.studentCombo.DataSource = Nothing
            If Me.gradeCombo.SelectedItem Is Nothing OrElse Me.classCombo.SelectedItem Is Nothing Then Exit Sub
            Try
                Dim tbl As New DataTable()
                Using conn As New SqlClient.SqlConnection(ModuleConnection.ConnectionString)
                    conn.Open()
                    ' Returns only active contacts with a non-blank trimmed name in exactly the
                    ' chosen grade and class, ordered by name. ContactID becomes the combo's value
                    ' and FullName its displayed text.
                    Using cmd As New SqlClient.SqlCommand("SELECT ContactID, LTRIM(RTRIM(ISNULL(FullName,N''))) AS FullName FROM dbo.WhatsAppContacts WHERE ISNULL(IsActive,1)=1 AND LTRIM(RTRIM(ISNULL(GradeName,N'')))=@GradeName AND LTRIM(RTRIM(ISNULL(ClassName,N'')))=@ClassName AND LTRIM(RTRIM(ISNULL(FullName,N'')))<>N'' ORDER BY FullName", conn)
                        cmd.Parameters.AddWithValue("@GradeName", Me.gradeCombo.SelectedItem.ToString().Trim())
                        cmd.Parameters.AddWithValue("@ClassName", Me.classCombo.SelectedItem.ToString().Trim())
                        Using adp As New SqlClient.SqlDataAdapter(cmd)
                            adp.Fill(tbl)
                        End Using
                    End Using
                End Using
                Me.studentCombo.DisplayMember = "FullName"
                Me.studentCombo.ValueMember = "ContactID"
                Me.studentCombo.DataSource = tbl
                ' Binding a DataSource selects the first row automatically; resetting to -1 leaves
                ' no student chosen until the user picks one.
                Me.studentCombo.SelectedIndex = -1
            Catch ex As Exception
                AppMsg.Error("تعذر تحميل الطلاب." & vbCrLf & ex.Message)
            End Try
        End Sub
        Friend Sub UpdatePreview()
            ' An empty title or body shows placeholder text in the preview instead of a blank
            ' label.
            Dim title As String = If(Me.titleTextBox.Text.Trim() = "", "عنوان الخبر", Me.titleTextBox.Text.Trim())
            Dim body As String = If(Me.bodyTextBox.Text.Trim() = "", "سيظهر نص الخبر هنا...", Me.bodyTextBox.Text.Trim())
            Me.previewTitleLabel.Text = title
            Me.previewBodyLabel.Text = body
            ' Only the date part of the picker goes through the formatDate delegate, and the time
            ' combo's text is appended unchanged.
            Me.previewDateLabel.Text = Me.formatDate(Me.publishDatePicker.Value.Date) & "   •   " & Me.publishTimeCombo.Text
        End Sub
        Friend Sub OnChooseImageClick(ByVal sender As Object, ByVal e As EventArgs)
            Me.ChooseImage()
        End Sub
        Friend Sub ChooseImage()
            Using ofd As New OpenFileDialog()
                ofd.Title = "اختيار صورة الخبر"
                ofd.Filter = "ملفات الصور|*.jpg;*.jpeg;*.png|JPEG|*.jpg;*.jpeg|PNG|*.png"
                ofd.Multiselect = False
                ' Cancelling the dialog leaves the current image and imagePath untouched.
                If ofd.ShowDialog(Me.mainForm) <> System.Windows.Forms.DialogResult.OK Then Exit Sub
                Try
                    Me.imagePath = ofd.FileName
                    ' Image.FromFile keeps the file open while the image lives, so the loaded
                    ' image is disposed at the end of the Using block and each picture box gets
                    ' its own Bitmap copy, leaving the file unlocked. The previous images are
                    ' disposed before replacement to release their resources.
                    Using img As Image = Image.FromFile(Me.imagePath)
                        If Me.imagePictureBox.Image IsNot Nothing Then Me.imagePictureBox.Image.Dispose()
                        If Me.previewPictureBox.Image IsNot Nothing Then Me.previewPictureBox.Image.Dispose()
                        Me.imagePictureBox.Image = New Bitmap(img)
                        Me.previewPictureBox.Image = New Bitmap(img)
                    End Using
                Catch ex As Exception
                    ' imagePath was set before loading, so it is cleared here and never points at
                    ' a file that could not be read.
                    Me.imagePath = ""
                    AppMsg.Error("تعذر تحميل الصورة." & vbCrLf & ex.Message)
                End Try
            End Using
        End Sub
        Friend Sub OnTargetChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.ApplyTarget()
        End Sub
        ''' <summary>
        ''' Every target change resets the grade and clears the classes. Only target index 1 enables
        ''' the grade combo, and the class combo is disabled in every case here.
        ''' </summary>
        Friend Sub ApplyTarget()
            ' Clearing the grade selection can raise the grade's change event;
            ' ReloadClassesForGrade handles a missing grade by clearing and disabling the classes.
            Me.gradeCombo.SelectedIndex = -1
            Me.classCombo.Items.Clear()
            If Me.targetCombo.SelectedIndex = 1 Then
                Me.gradeCombo.Enabled = True
                Me.classCombo.Enabled = False
            Else
                Me.gradeCombo.Enabled = False
                Me.classCombo.Enabled = False
            End If
        End Sub
        Friend Sub OnGradeChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.ReloadClassesForGrade()
        End Sub
        ''' <summary>
        ''' Acts only when target index 1 is selected, so other targets ignore grade changes.
        ''' Loading goes through the classLoader delegate.
        ''' </summary>
        Friend Sub ReloadClassesForGrade()
            If Me.targetCombo.SelectedIndex = 1 Then
                If Me.gradeCombo.SelectedItem Is Nothing Then
                    Me.classCombo.Items.Clear()
                    Me.classCombo.Enabled = False
                Else
                    Me.classLoader.Invoke()
                End If
            End If
        End Sub
        Friend Sub OnHasExpiryChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.UpdateExpiryControls()
        End Sub
        Friend Sub UpdateExpiryControls()
            ' The expiry date, time and label are enabled and disabled together, following the
            ' check box.
            Me.expiryDatePicker.Enabled = Me.hasExpiryCheckBox.Checked
            Me.expiryTimeCombo.Enabled = Me.hasExpiryCheckBox.Checked
            Me.expiryTimeLabel.Enabled = Me.hasExpiryCheckBox.Checked
        End Sub
        Friend Sub OnTitleTextChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.RefreshPreviewForTitle()
        End Sub
        ''' <summary>
        ''' Title, body, publish date and publish time each have a handler that calls the same
        ''' refreshPreview delegate, so any of these changes rebuilds the whole preview.
        ''' </summary>
        Friend Sub RefreshPreviewForTitle()
            Me.refreshPreview.Invoke()
        End Sub
        Friend Sub OnBodyTextChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.RefreshPreviewForBody()
        End Sub
        Friend Sub RefreshPreviewForBody()
            Me.refreshPreview.Invoke()
        End Sub
        Friend Sub OnPublishDateChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.RefreshPreviewForPublishDate()
        End Sub
        Friend Sub RefreshPreviewForPublishDate()
            Me.refreshPreview.Invoke()
        End Sub
        Friend Sub OnPublishTimeChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.RefreshPreviewForPublishTime()
        End Sub
        Friend Sub RefreshPreviewForPublishTime()
            Me.refreshPreview.Invoke()
        End Sub
        ''' <summary>
        ''' Either returns True or throws; it never returns False. Every string value goes through
        ''' jsonString before being placed between quotes, and the dates use the round-trip "o" format with
        ''' the invariant culture.
        ''' </summary>
        Friend Function SyncAnnouncementToServer(ByVal schoolCodeValue As String, ByVal schoolNameValue As String, ByVal titleValue As String, ByVal bodyValue As String, ByVal imageUrlValue As String, ByVal targetTypeValue As String, ByVal gradeNameValue As String, ByVal classNameValue As String, ByVal publishedAtValue As Date, ByVal expiresAtValue As Nullable(Of Date)) As Boolean
            ' The SecurityProtocol assignment is process-wide and replaces the enabled set with
            ' TLS 1.2 only, so it also affects every later request in the application that goes
            ' through ServicePointManager.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            Dim url As String = "https://api.dravovo.com/api/sync-announcement"
            ' expiresAt is the JSON literal null when there is no expiry, otherwise a quoted
            ' round-trip date string. The "o" format adds an offset or Z only when the Date's Kind
            ' is Local or Utc.
            Dim expiresPart As String = "null"
            If expiresAtValue.HasValue Then expiresPart = """" & Me.jsonString(expiresAtValue.Value.ToString("o", CultureInfo.InvariantCulture)) & """"

            ' The body is concatenated by hand, with each field quoted after escaping;
            ' targetNationalId is always sent as an empty string.
            Dim json As String =
                "{""schoolCode"":""" & Me.jsonString(schoolCodeValue) & """," &
                """schoolName"":""" & Me.jsonString(schoolNameValue) & """," &
                """title"":""" & Me.jsonString(titleValue) & """," &
                """body"":""" & Me.jsonString(bodyValue) & """," &
                """imageUrl"":""" & Me.jsonString(imageUrlValue) & """," &
                """targetType"":""" & Me.jsonString(targetTypeValue) & """," &
                """gradeName"":""" & Me.jsonString(gradeNameValue) & """," &
                """className"":""" & Me.jsonString(classNameValue) & """," &
                """targetNationalId"":""""," &
                """publishedAt"":""" & Me.jsonString(publishedAtValue.ToString("o", CultureInfo.InvariantCulture)) & """," &
                """expiresAt"":" & expiresPart & "}"

            Dim request As HttpWebRequest = DirectCast(System.Net.WebRequest.Create(url), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json; charset=utf-8"
            request.Accept = "application/json"
            request.UserAgent = "DRAVOVO-Desktop/1.0"
            ' Both timeouts are in milliseconds, 20 seconds each. A stalled connection, upload or
            ' download therefore raises a WebException instead of waiting indefinitely.
            request.Timeout = 20000
            request.ReadWriteTimeout = 20000
            ' KeepAlive False closes the connection after this single request.
            request.KeepAlive = False

            Dim bytes As Byte() = Encoding.UTF8.GetBytes(json)
            ' ContentLength is the UTF-8 byte count, not the character count. A five-letter Arabic
            ' title takes ten bytes, so the string length would declare a body shorter than the
            ' bytes written.
            request.ContentLength = bytes.Length

            Using requestStream As Stream = request.GetRequestStream()
                requestStream.Write(bytes, 0, bytes.Length)
            End Using

            ' The body is read before the status check so its text can go into the exception
            ' message. GetResponse itself throws WebException for error statuses, so this check
            ' covers non-2xx responses that come back normally.
            Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                Dim responseText As String = ""
                Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    responseText = reader.ReadToEnd()
                End Using

                If CInt(response.StatusCode) < 200 OrElse CInt(response.StatusCode) >= 300 Then
                    Throw New Exception("فشل مزامنة الإعلان مع السيرفر." & vbCrLf & responseText)
                End If
            End Using

            Return True
        End Function
        Friend Sub OnPublishClick(ByVal sender As Object, ByVal e As EventArgs)
            ' Forwards the publish button to PublishAnnouncement.
            Me.PublishAnnouncement()
        End Sub
    End Class

End Class
