' Checks the typed activation number and code, then activates the device against the server and
' records the result locally. It rejects the entry before any network call if recovery mode is on,
' a field is empty, the number differs from a complex code set by the installer, or the number
' does not match the chosen entity type. It then prepares local storage and verifies on a
' background thread. Only a server success with saved device credentials is accepted. It then
' stores the activated flag and details and updates the form's activation fields. Every failure
' shows its message on the status label and returns False.
Imports System.Runtime.CompilerServices
Imports System.Drawing.Drawing2D

Partial Public Class FrmFirstSetupWizard
    Inherits Form

    Private Async Function ValidateAndActivateAsync() As Task(Of Boolean)
        If standaloneRecoveryMode Then
            ShowStepError(lblActivationStatus, "استخدم استعادة الاشتراك عبر OTP، وليس كود التفعيل.")
            Return False
        End If

        ' Once activation has succeeded, later calls return at once, so going back through this
        ' step does not contact the server again.
        If ActivationCompleted Then
            Return True
        End If

        Dim ministryNumber = NormalizeSchoolCodeInput(txtMinistryNumber.Text)
        ' The code is trimmed and upper-cased, so the case it was typed in never matters.
        Dim activationCode = txtActivationCode.Text.Trim().ToUpperInvariant()

        If ministryNumber = "" Then
            ShowStepError(lblActivationStatus, "يرجى إدخال رقم التفعيل.")
            txtMinistryNumber.Focus()
            Return False
        End If

        If activationCode = "" Then
            ShowStepError(lblActivationStatus, "يرجى إدخال كود التفعيل.")
            txtActivationCode.Focus()
            Return False
        End If

        Dim isComplexCode = ministryNumber.StartsWith("CMP", StringComparison.OrdinalIgnoreCase)
        Dim installerComplexCode = GetInstallerComplexCode()
        ' An empty installer code puts no restriction here. Otherwise the entered number must
        ' match it, ignoring case: with the installer code "CMP12", "cmp12" passes and "CMP13" is
        ' rejected.
        If installerComplexCode <> "" AndAlso Not String.Equals(ministryNumber, installerComplexCode, StringComparison.OrdinalIgnoreCase) Then
            ShowStepError(lblActivationStatus, "رمز المجمع المثبت على الجهاز هو: " & installerComplexCode & ". استخدم الرمز نفسه للتفعيل.")
            Return False
        End If

        ' A code set by the installer forces the complex entity type, so the next check then
        ' requires the CMP prefix.
        If installerComplexCode <> "" Then selectedEntityComplex = True

        ' The chosen entity type and the number's prefix must agree: with a school chosen, "CMP5"
        ' is rejected, and with a complex chosen, "1234" is rejected.
        If selectedEntityComplex <> isComplexCode Then
            ShowStepError(lblActivationStatus, If(selectedEntityComplex, "رقم تفعيل المجمع يجب أن يبدأ بـ CMP وفق نظام التفعيل الحالي.", "هذا الرقم مخصص لمجمع. اختر مجمع مدرسي."))
            Return False
        End If

        Dim storageError = ""
        If Not EnsureActivationStorageReady(storageError) Then
            ShowStepError(lblActivationStatus, "تعذر تجهيز التخزين المحلي للتفعيل." & If(storageError.Trim() <> "", " " & storageError, ""))
            Return False
        End If

        Try
            SetBusy(True, "جارٍ التحقق...")
            lblActivationStatus.Text = "جارٍ الاتصال بخادم DRAVOVO والتحقق من التفعيل..."
            lblActivationStatus.ForeColor = MutedText
            lblActivationStatus.Refresh()

            ' The server call runs on the thread pool so the form stays responsive, and the code
            ' after Await continues on the UI thread.
            Dim serverResult = Await Task.Run(Function() Zenletra7WhatsAppService.OpenAndRememberSchoolSession(ministryNumber, activationCode))
            Dim result As New ActivationApiResult With {
                .Success = serverResult.Success,
                .Message = serverResult.Message,
                .SchoolName = serverResult.SchoolName
            }

            ' A server success still counts as a failure unless device credentials were actually
            ' saved.
            If result.Success AndAlso Not Zenletra7WhatsAppService.HasSavedSchoolCredentials Then
                result.Success = False
                result.Message = "تم التحقق من المدرسة، لكن تعذر حفظ بيانات الجهاز الآمنة."
            End If

            If Not result.Success Then
                Dim message = result.Message
                If message.Trim() = "" Then message = "رقم التفعيل أو كود التفعيل غير صحيح."
                ShowStepError(lblActivationStatus, message)
                Return False
            End If

            ' Only a failure to save the activated flag throws, which sends control to Catch. The
            ' return values of the saves that follow are not checked.
            If Not SaveSettingValue(SETTING_PLATFORM_ACTIVATED, "1") Then
                Throw New Exception("تعذر تثبيت حالة التفعيل محليًا.")
            End If

            SaveSettingValue(SETTING_ACTIVATION_SCHOOL_CODE, ministryNumber)
            SaveSettingValue(SETTING_ACTIVATION_SCHOOL_NAME, result.SchoolName)
            SaveSettingValue(SETTING_ACTIVATION_DEVICE_KEY, GetPlatformDeviceKey())
            SaveSettingValue(SETTING_ACTIVATION_DATE, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture))

            ResetPrincipalOtpProof()
            ActivatedSchoolCode = ministryNumber
            ' The complex flag is derived again from the accepted number itself.
            selectedEntityComplex = ministryNumber.StartsWith("CMP", StringComparison.OrdinalIgnoreCase)
            ActivatedSchoolName = result.SchoolName
            ActivationCompleted = True
            Return True
        Catch ex As Exception
            ShowStepError(lblActivationStatus, "تعذر التفعيل: " & ex.Message)
            Return False
        Finally
            ' Finally clears the busy state on every path out of Try, including the early Return
            ' after a rejected result.
            SetBusy(False, "")
        End Try
    End Function

End Class
