' Handles two steps of the first-run wizard: verifying the principal's WhatsApp code and creating
' the principal, then saving the location, weather and fingerprint settings. A successful code
' check stores a proof, its mobile, school, expiry and a new operation id in form fields.
' ValidateAndCreateAdministratorAsync requires that proof before it asks the server to complete
' creation, then confirms that the principal exists locally. The location step either clears the
' location keys and turns weather off, or makes sure coordinates exist and turns weather on. The
' checkbox handler refreshes the controls and starts location detection when coordinates are
' missing.
Option Strict On

Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.Threading.Tasks
Imports ClosedXML.Excel
Imports WhatsAppSenderPro.FrmFirstSetupWizard.WhatsAppStatusCheckResult
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Partial Public Class FrmFirstSetupWizard
    Inherits Form

    ''' <summary>
    ''' يتحقق من رمز واتساب المرسل إلى جوال المدير، ويحفظ إثبات الإنشاء مؤقتاً لاستخدامه عند إنشاء الحساب.
    ''' </summary>
    Private Async Sub VerifyPrincipalOtp_Click(sender As Object, e As EventArgs)
        ' Clicks are ignored while another operation runs or once the principal exists, so the
        ' stored proof fields are not overwritten after the step is finished.
        If IsBusy OrElse AdministratorCompleted Then Return
        If Not EnsurePrincipalOtpSchool() Then Return

        Dim adminMobile = NormalizeSaudiMobile(txtAdminMobile.Text)
        ' If() turns a Nothing Text into an empty string. The code must be exactly six ASCII
        ' digits: "012345" passes, while "12345" or "12 345" fails.
        Dim code = (If(txtPrincipalOtpCode.Text, "")).Trim()
        If Not IsValidSaudiMobile(adminMobile) OrElse Not Regex.IsMatch(code, "^[0-9]{6}$") Then
            ShowStepError(lblAdminStatus, "تحقق من رقم الجوال ورمز التحقق المكون من 6 أرقام.")
            Return
        End If

        ' The reset runs before the server request, so on failure none of the assignments below
        ' run for this attempt.
        ResetPrincipalOtpProof()
        Try
            SetBusy(True, "جارٍ التحقق...")
            ' The server call runs off the UI thread. A Nothing or unsuccessful result becomes an
            ' exception, so the Catch block shows one message.
            Dim verify = Await Task.Run(Function() Zenletra7WhatsAppService.VerifyPrincipalOtpForCurrentSchool(adminMobile, code))
            If verify Is Nothing OrElse Not verify.Success Then
                Throw New InvalidOperationException("تعذر توثيق رمز المدير.")
            End If

            ' Each successful verification gets a fresh operation id. The creation step copies it
            ' and refuses to continue while it is empty.
            principalCreationOperationId = Guid.NewGuid().ToString("D")
            principalProof = verify.CreationProof
            principalProofMobile = adminMobile
            principalProofSchool = verify.SchoolCode
            ' The expiry is cut 5 seconds short as a margin. For example, 300 seconds gives 295
            ' seconds from now, while 3 seconds is clamped by Math.Max to 0, which means it
            ' expires now.
            principalProofExpiresUtc = DateTime.UtcNow.AddSeconds(Math.Max(0, verify.ProofExpiresInSeconds - 5))
            lblAdminStatus.ForeColor = Green
            lblAdminStatus.Text = "تم توثيق الجوال. اضغط التالي لإكمال إنشاء الحساب عبر الخادم."
        Catch ex As Exception
            ShowStepError(lblAdminStatus, ex.Message)
        Finally
            SetBusy(False, "")
        End Try
    End Sub

    ''' <summary>
    ''' يتحقق من بيانات المدير، ثم يطلب من الخادم إنشاءه بالرمز الذي تم التحقق منه، ويتأكد من حفظه محلياً.
    ''' </summary>
    Private Async Function ValidateAndCreateAdministratorAsync() As Task(Of Boolean)
        ' Returning to this step after it succeeded skips all of the work below.
        If AdministratorCompleted Then Return True

        Try
            SecurityManager.InitializeSecurity()
            ' A pending confirmation is finalized before the existing-user check, so a principal
            ' finished here counts as present and the form is not used again.
            If SecurityManager.HasPendingPrincipalConfirmation(ActivatedSchoolCode) Then
                Await Task.Run(Sub() SecurityManager.FinalizePendingPrincipalCreation(ActivatedSchoolCode))
            End If

            If HasPrincipalSetupUser() Then
                AdministratorCompleted = True
                Return True
            End If

            Dim fullName = txtAdminFullName.Text.Trim()
            Dim username = txtAdminUserName.Text.Trim()
            Dim mobile = NormalizeSaudiMobile(txtAdminMobile.Text)
            Dim pwd = txtAdminPassword.Text
            Dim confirm = txtAdminPasswordConfirm.Text

            ' Checks run in form order and stop at the first failure, with focus moved to the
            ' field that failed.
            If fullName = "" Then
                ShowStepError(lblAdminStatus, "يرجى إدخال اسم المدير.") : txtAdminFullName.Focus() : Return False
            End If
            If username = "" Then
                ShowStepError(lblAdminStatus, "يرجى إدخال اسم المستخدم.") : txtAdminUserName.Focus() : Return False
            End If
            If mobile = "" Then
                ShowStepError(lblAdminStatus, "يرجى إدخال رقم جوال المدير.") : txtAdminMobile.Focus() : Return False
            ElseIf Not IsValidSaudiMobile(mobile) Then
                ShowStepError(lblAdminStatus, "رقم جوال المدير يجب أن يبدأ بـ 05 ويتكون من 10 أرقام.")
                txtAdminMobile.Focus() : txtAdminMobile.SelectAll() : Return False
            Else
                ' The normalized mobile is written back to the field, so the user sees the value
                ' that is checked against the proof.
                txtAdminMobile.Text = mobile
            End If
            If pwd = "" Then
                ShowStepError(lblAdminStatus, "يرجى إدخال كلمة المرور.") : txtAdminPassword.Focus() : Return False
            End If
            If pwd <> confirm Then
                ShowStepError(lblAdminStatus, "كلمتا المرور غير متطابقتين.")
                txtAdminPasswordConfirm.Focus() : Return False
            End If

            ' Any exception raised here goes to the outer Catch, which shows its message and
            ' returns False.
            SecurityManager.ValidatePasswordStrength(pwd)
            ' The proof is matched against the mobile being submitted now, not the one that was
            ' typed when the code was verified.
            If Not HasMatchingPrincipalProof(mobile) Then
                ShowStepError(lblAdminStatus, "يجب التحقق من رمز واتساب لجلسة المدرسة الحالية أولاً.")
                Return False
            End If

            Dim localTargetError = ""
            If Not CheckFirstAdminLocalDatabase(localTargetError) Then
                ShowStepError(lblAdminStatus, localTargetError)
                Return False
            End If

            If String.IsNullOrWhiteSpace(principalCreationOperationId) Then
                ShowStepError(lblAdminStatus, "رمز تحقق المدير لم يعد صالحاً. أعد إرسال الرمز والتحقق منه.")
                Return False
            End If

            ' The fields are copied into locals, so the lambda captures their values at this
            ' moment rather than fields that could change while the task runs.
            Dim creationOperationId = principalCreationOperationId
            Dim creationProof = principalProof
            Try
                SetBusy(True, "جارٍ تفويض إنشاء المدير وحفظه محلياً...")
                Dim completion = Await Task.Run(Function() Zenletra7WhatsAppService.CompletePendingPrincipalCreation(creationOperationId, mobile, creationProof, fullName, username, pwd))
                ' Success alone is not enough: the school code must equal the current one,
                ' ignoring case, so "abc1" matches "ABC1".
                If completion Is Nothing OrElse Not completion.Success OrElse
                    Not String.Equals(completion.SchoolCode, Zenletra7WhatsAppService.CurrentSchoolCode, StringComparison.OrdinalIgnoreCase) Then
                    ShowStepError(lblAdminStatus, "الخادم لم يسمح بإنشاء المدير.")
                    Return False
                End If

                ' After the server reports success, the principal must also be found by the local
                ' check before the step counts as done.
                If Not Await Task.Run(Function() HasPrincipalSetupUser()) Then
                    ShowStepError(lblAdminStatus, "لم يتم حفظ المدير في قاعدة SQL.")
                    Return False
                End If

                Await Task.Run(Sub() SecurityManager.SyncCurrentUserByIdentityToDatabase())
            Finally
                SetBusy(False, "")
            End Try

            AdministratorCompleted = True
            Return True
        Catch ex As Exception
            ShowStepError(lblAdminStatus, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' يحفظ إعدادات الموقع والطقس والبصمة. عند عدم استخدام موقع المدرسة تُمسح إعدادات الموقع
    ''' ويُعطل الطقس في اللوحة.
    ''' </summary>
    Private Async Function ValidateAndSaveLocationAsync() As Task(Of Boolean)
        Try
            ' A Nothing checkbox is treated as a choice to use the school location.
            If chkUseSchoolLocation IsNot Nothing AndAlso Not chkUseSchoolLocation.Checked Then
                ' AndAlso stops at the first failed save, so earlier keys may already be cleared
                ' when the error appears. The fingerprint flag is saved in both branches.
                If Not (SaveSettingValue("DefaultCity", "") AndAlso
                        SaveSettingValue("SchoolMapUrl", "") AndAlso
                        SaveSettingValue("SchoolLatitude", "") AndAlso
                        SaveSettingValue("SchoolLongitude", "") AndAlso
                        SaveSettingValue("ShowWeatherInDashboard", "0") AndAlso
                        SaveSettingValue("EnableFingerprintDevices", If(chkEnableFingerprint.Checked, "1", "0"))) Then
                    ShowStepError(lblLocationStatus, "تعذر حفظ موقع المدرسة في الإعدادات.")
                    Return False
                End If
                ' The in-memory coordinates are cleared too, so turning the location back on later
                ' finds them empty and starts detection.
                UpdateSchoolMapUrl("")
                If txtDefaultCity IsNot Nothing Then txtDefaultCity.Text = ""
                SavedLatitude = ""
                SavedLongitude = ""
                LocationCompleted = True
                lblLocationStatus.Text = "✓ تم حفظ الإعدادات بدون استخدام الموقع"
                lblLocationStatus.ForeColor = Green
                Return True
            End If

            ' Detection runs only when a coordinate is blank, so coordinates saved earlier are
            ' reused.
            If SavedLatitude.Trim() = "" OrElse SavedLongitude.Trim() = "" Then
                Dim ok = Await DetectAndSaveCurrentLocationAsync()
                If Not ok Then Return False
            End If

            ' Weather is switched on only when the location is used.
            If Not (SaveSettingValue("EnableFingerprintDevices", If(chkEnableFingerprint.Checked, "1", "0")) AndAlso
                    SaveSettingValue("ShowWeatherInDashboard", "1")) Then
                ShowStepError(lblLocationStatus, "تعذر حفظ موقع المدرسة في الإعدادات.")
                Return False
            End If
            LocationCompleted = True
            Return True
        Catch ex As Exception
            ShowStepError(lblLocationStatus, "تعذر حفظ الموقع: " & ex.Message)
            Return False
        Finally
            ' This runs on every path, including the early returns.
            SetBusy(False, "")
        End Try
    End Function

    ''' <summary>
    ''' Checking the box shows the saved coordinates with the city if present, and otherwise starts
    ''' detection. Unchecking only updates the controls: the settings are cleared when the step is
    ''' saved.
    ''' </summary>
    Private Async Sub chkUseSchoolLocation_CheckedChanged(sender As Object, e As EventArgs)
        UpdateLocationControlsState()
        If chkUseSchoolLocation IsNot Nothing AndAlso chkUseSchoolLocation.Checked Then
            If SavedLatitude.Trim() <> "" AndAlso SavedLongitude.Trim() <> "" Then
                lblLocationStatus.Text = "✓ موقع المدرسة محفوظ" &
                    If(txtDefaultCity IsNot Nothing AndAlso txtDefaultCity.Text.Trim() <> "", " — المدينة: " & txtDefaultCity.Text.Trim(), "")
                lblLocationStatus.ForeColor = Green
            Else
                Await DetectAndSaveCurrentLocationAsync()
            End If
        End If
    End Sub
End Class
