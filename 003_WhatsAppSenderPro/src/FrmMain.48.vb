' Drives a USB fingerprint reader through an SDK type reached by reflection. A timer polls the
' reader, shows each captured image and keeps the latest template as Base64. In student capture
' mode, each tick also checks the template against stored prints, saves it and resets the finger
' picker. Every SDK call goes through InvokeZk9500Sdk, which needs zk9500SdkType set.
' CloseZk9500Reader stops the timer, closes the device, frees the database handle, terminates the
' SDK and clears the shared fields that the tick and the UI helpers check before use. The file
' also hosts the student actions form inside the main panel.
Imports System.Threading
Imports System.Net.Mail
Imports System.IO
Imports System.Data.SqlClient
Imports System.Media
Imports System.Drawing.Drawing2D
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices.WindowsRuntime
Imports ClosedXML.Excel
Imports System.ComponentModel
Imports zxing
Imports zxing.common

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs on every timer tick while a device is open. It returns quietly on a zero handle, which
    ''' CloseZk9500Reader sets, so a tick that fires after teardown does nothing.
    ''' </summary>
    Private Sub Zk9500CaptureTimer_Tick(sender As Object, e As EventArgs)
        If zk9500DeviceHandle = IntPtr.Zero Then
            Return
        End If

        Try
            Dim templateBufferSize As Integer = zk9500TemplateBuffer.Length

            Dim sdkArguments As Object() = {
        zk9500DeviceHandle,
        zk9500CaptureBuffer,
        zk9500TemplateBuffer,
        templateBufferSize
    }

            Dim invokeResult As Integer = Convert.ToInt32(
        InvokeZk9500Sdk("AcquireFingerprint", sdkArguments)
    )

            templateBufferSize = Convert.ToInt32(sdkArguments(3))

            ' A non-zero result is treated as no finger captured on this tick. Polling simply
            ' continues on the next tick.
            If invokeResult <> 0 Then
                Return
            End If

            Dim fingerprintImage As Bitmap = CreateZk9500FingerprintBitmap(
            zk9500CaptureBuffer,
            zk9500ImageWidth,
            zk9500ImageHeight
        )

            ' The viewer may already be gone after its form closed. In that case the new bitmap is
            ' disposed here, because nothing else would own it.
            If picZk9500Fingerprint IsNot Nothing Then
                If picZk9500Fingerprint.Image IsNot Nothing Then
                    ' The picture box is detached from the old image before it is disposed. This
                    ' keeps the control from painting a disposed image.
                    Dim oldImage As Image = picZk9500Fingerprint.Image
                    picZk9500Fingerprint.Image = Nothing
                    oldImage.Dispose()
                End If

                picZk9500Fingerprint.Image = fingerprintImage
            Else
                fingerprintImage.Dispose()
            End If

            ' Copies only the bytes the SDK reported, and only when that count fits the buffer.
            ' For example, a reported size of 512 gives a 512-byte array (indices 0 to 511) for
            ' the Base64 conversion.
            If templateBufferSize > 0 AndAlso templateBufferSize <= zk9500TemplateBuffer.Length Then
                Dim templateBytes(templateBufferSize - 1) As Byte
                Array.Copy(zk9500TemplateBuffer, templateBytes, templateBufferSize)
                zk9500LastTemplateBase64 = Convert.ToBase64String(templateBytes)

                If btnZk9500CompareHaifa IsNot Nothing Then
                    btnZk9500CompareHaifa.Enabled = True
                End If

                If lblZk9500TemplateInfo IsNot Nothing Then
                    lblZk9500TemplateInfo.Text =
                    "تم التقاط البصمة بنجاح." & vbCrLf &
                    "حجم القالب: " & templateBufferSize.ToString() & " بايت" & vbCrLf &
                    "أبعاد الصورة: " & zk9500ImageWidth.ToString() & " × " & zk9500ImageHeight.ToString()
                End If
            End If

            ' zk9500CaptureSaved blocks a second save if another tick fires before the timer
            ' stops. Enrollment needs a positive contact id, a non-empty national id, a positive
            ' device id and a finger index of zero or more.
            If zk9500StudentCaptureMode AndAlso Not zk9500CaptureSaved Then
                If zk9500CaptureContactId <= 0 OrElse zk9500CaptureNationalId = "" OrElse zk9500CaptureDeviceId <= 0 OrElse zk9500CaptureFingerIndex < 0 Then
                    Throw New InvalidOperationException("بيانات الطالب أو الإصبع أو الجهاز غير مكتملة.")
                End If

                Dim duplicateStudentName As String = ""
                Dim duplicateNationalId As String = ""
                Dim duplicateFingerIndex As Integer = -1
                Dim duplicateContactId As Integer = 0

                ' On a duplicate, the reader is closed and the picker is reset before the warning
                ' is shown. The template is not saved. The out values name the student and finger
                ' that already hold this print.
                If TryFindDuplicateStudentFingerprint(
                zk9500LastTemplateBase64,
                zk9500CaptureContactId,
                zk9500CaptureDeviceId,
                zk9500CaptureFingerIndex,
                duplicateStudentName,
                duplicateNationalId,
                duplicateFingerIndex,
                duplicateContactId
            ) Then
                    If zk9500CaptureTimer IsNot Nothing Then
                        zk9500CaptureTimer.Stop()
                    End If

                    CloseZk9500Reader()

                    studentFingerprintEnrollmentBusy = False
                    studentFingerprintSelectedFingerIndex = -1
                    UpdateStudentFingerHotspots()

                    studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(210, 55, 65)
                    studentFingerprintEnrollStatus.Text = "لم يتم الحفظ — البصمة مسجلة مسبقًا"

                    EnsureStudentFingerprintEnrollFormVisible()

                    AppMsg.Warning(
                    "لا يمكن حفظ البصمة." & vbCrLf & vbCrLf &
                    "هذه البصمة مسجلة مسبقًا للطالب: " &
                    If(duplicateStudentName.Trim() = "", duplicateNationalId, duplicateStudentName) & vbCrLf &
                    "رقم الهوية: " & duplicateNationalId & vbCrLf &
                    "الإصبع المسجل: " & GetStudentFingerName(duplicateFingerIndex)
                )

                    EnsureStudentFingerprintEnrollFormVisible()

                    Return
                End If

                Dim savedSuccessfully As Boolean = SaveStudentFingerprintTemplate(
                zk9500CaptureContactId,
                zk9500CaptureNationalId,
                zk9500CaptureDeviceId,
                zk9500CaptureFingerIndex,
                zk9500LastTemplateBase64
            )

                ' If the save fails, the timer keeps running, so the next tick tries to capture
                ' and save again.
                If Not savedSuccessfully Then
                    Return
                End If

                zk9500CaptureSaved = True

                If zk9500CaptureTimer IsNot Nothing Then
                    zk9500CaptureTimer.Stop()
                End If

                If lblZk9500TemplateInfo IsNot Nothing Then
                    lblZk9500TemplateInfo.Text =
                    "تم حفظ البصمة بنجاح." & vbCrLf &
                    "الطالب: " & zk9500CaptureStudentName & vbCrLf &
                    "الإصبع: " & GetStudentFingerName(zk9500CaptureFingerIndex) & vbCrLf &
                    "حجم القالب: " & templateBufferSize.ToString() & " بايت"
                End If

                SetZk9500Status("تم حفظ بصمة الطالب في قاعدة البيانات", Color.FromArgb(0, 150, 90))

                If btnZk9500Start IsNot Nothing Then
                    btnZk9500Start.Enabled = False
                End If
                If btnZk9500Stop IsNot Nothing Then
                    btnZk9500Stop.Enabled = False
                End If

                ' Records the saved finger and updates the count. Clearing the selection and the
                ' busy flag lets the user pick another finger after the hotspots are redrawn.
                studentFingerprintRegisteredFingers.Add(zk9500CaptureFingerIndex)
                selectedStudentFingerprintCount = studentFingerprintRegisteredFingers.Count
                studentFingerprintSelectedFingerIndex = -1
                studentFingerprintEnrollmentBusy = False
                CloseZk9500Reader()
                UpdateStudentFingerHotspots()

                studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(46, 125, 50)
                studentFingerprintEnrollStatus.Text =
                "تم حفظ " & GetStudentFingerName(zk9500CaptureFingerIndex) & " بنجاح — اختر إصبعًا آخر"

                EnsureStudentFingerprintEnrollFormVisible()
                Return
            End If

            SetZk9500Status("تم التقاط البصمة بنجاح", Color.FromArgb(0, 150, 90))

        Catch ex As Exception
            ' Any failure stops polling. In student mode, the reader is torn down and the error is
            ' shown on the enrollment form. Otherwise a message box is shown.
            If zk9500CaptureTimer IsNot Nothing Then
                zk9500CaptureTimer.Stop()
            End If
            SetZk9500Status("حدث خطأ أثناء قراءة البصمة", Color.FromArgb(220, 70, 70))

            If zk9500StudentCaptureMode AndAlso studentFingerprintEnrollStatus IsNot Nothing Then
                CloseZk9500Reader()

                studentFingerprintEnrollmentBusy = False
                studentFingerprintSelectedFingerIndex = -1
                UpdateStudentFingerHotspots()

                studentFingerprintEnrollStatus.ForeColor = Color.FromArgb(210, 55, 65)
                studentFingerprintEnrollStatus.Text = "تعذر قراءة البصمة بواسطة قارئ USB: " & ex.Message

                EnsureStudentFingerprintEnrollFormVisible()
            Else
                AppMsg.Error("خطأ قراءة قارئ بصمة USB:" & vbCrLf & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Calls the first public static method, in the order GetMethods returns them, that matches the
    ''' name exactly and takes as many parameters as were given. Overloads are matched by count
    ''' only. The same array is passed to Invoke, so ByRef outputs land back in the caller's array.
    ''' </summary>
    Private Function InvokeZk9500Sdk(methodName As String, ParamArray arguments As Object()) As Object
        If zk9500SdkType Is Nothing Then
            Throw New InvalidOperationException("لم تتم تهيئة مكتبة ZKFinger.")
        End If

        Dim methods As System.Reflection.MethodInfo() = zk9500SdkType.GetMethods(
            Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static
        )

        For Each sdkMethod As System.Reflection.MethodInfo In methods
            If String.Equals(sdkMethod.Name, methodName, StringComparison.Ordinal) _
                AndAlso sdkMethod.GetParameters().Length = arguments.Length Then

                Return sdkMethod.Invoke(Nothing, arguments)
            End If
        Next

        Throw New MissingMethodException("لم يتم العثور على الدالة " & methodName & " داخل مكتبة ZKFinger.")
    End Function

    ''' <summary>
    ''' Parameter code 1 is read into the width and code 2 into the height. A failed read leaves
    ''' that dimension at 0.
    ''' </summary>
    Private Sub LoadZk9500ImageDimensions()
        zk9500ImageWidth = GetZk9500DeviceParameterInteger(1)
        zk9500ImageHeight = GetZk9500DeviceParameterInteger(2)
    End Sub

    ''' <summary>
    ''' Reads a 4-byte value into a buffer and converts it to Int32 in machine byte order. It
    ''' returns 0 whenever the SDK reports a non-zero result.
    ''' </summary>
    Private Function GetZk9500DeviceParameterInteger(parameterCode As Integer) As Integer
        Dim parameterBuffer(3) As Byte
        Dim bufferSize As Integer = 4
        Dim result As Integer = Convert.ToInt32(
            InvokeZk9500Sdk(
                "GetParameters",
                {
                    zk9500DeviceHandle,
                    parameterCode,
                    parameterBuffer,
                    bufferSize
                }
            )
        )

        If result <> 0 Then
            Return 0
        End If

        Return BitConverter.ToInt32(parameterBuffer, 0)
    End Function

    ''' <summary>
    ''' Builds an 8-bit indexed bitmap with a grey ramp palette, where entry n is RGB(n, n, n). Raw
    ''' sensor bytes therefore display directly as grey levels.
    ''' </summary>
    Private Function CreateZk9500FingerprintBitmap(imageBytes As Byte(), imageWidth As Integer, imageHeight As Integer) As Bitmap
        Dim fingerprintBitmap As New Bitmap(imageWidth, imageHeight, Imaging.PixelFormat.Format8bppIndexed)
        Dim imagePalette As Imaging.ColorPalette = fingerprintBitmap.Palette

        For colorIndex As Integer = 0 To 255
            imagePalette.Entries(colorIndex) = Color.FromArgb(
                colorIndex,
                colorIndex,
                colorIndex
            )
        Next

        fingerprintBitmap.Palette = imagePalette

        Dim bitmapData As Imaging.BitmapData = fingerprintBitmap.LockBits(
            New Rectangle(0, 0, imageWidth, imageHeight),
            Imaging.ImageLockMode.WriteOnly,
            Imaging.PixelFormat.Format8bppIndexed
        )

        Try
            ' Copies one row at a time because Stride is padded to a multiple of 4 bytes. For
            ' example, a width of 257 gives a stride of 260, so row 1 starts at source offset 257
            ' but at destination offset 260.
            For rowIndex As Integer = 0 To imageHeight - 1
                Runtime.InteropServices.Marshal.Copy(
                    imageBytes,
                    rowIndex * imageWidth,
                    IntPtr.Add(bitmapData.Scan0, rowIndex * bitmapData.Stride),
                    imageWidth
                )
            Next
        Finally
            fingerprintBitmap.UnlockBits(bitmapData)
        End Try

        Return fingerprintBitmap
    End Function

    ''' <summary>
    ''' Probes the startup folder, then the ZKFingerSDK subfolder, then the lib subfolder, and
    ''' returns the first file that exists. It returns an empty string when none exists.
    ''' </summary>
    Private Function FindZk9500ManagedSdkFile() As String
        Dim searchLocations As New List(Of String)
        searchLocations.Add(System.IO.Path.Combine(Application.StartupPath, "libzkfpcsharp.dll"))
        searchLocations.Add(System.IO.Path.Combine(Application.StartupPath, "ZKFingerSDK", "libzkfpcsharp.dll"))
        searchLocations.Add(System.IO.Path.Combine(Application.StartupPath, "lib", "libzkfpcsharp.dll"))

        For Each candidateFile As String In searchLocations
            If System.IO.File.Exists(candidateFile) Then
                Return candidateFile
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Does nothing when the status label has not been built or was cleared after its form closed.
    ''' </summary>
    Private Sub SetZk9500Status(statusText As String, statusColor As Color)
        If lblZk9500Status Is Nothing Then
            Return
        End If

        lblZk9500Status.Text = "الحالة: " & statusText
        lblZk9500Status.ForeColor = statusColor
    End Sub

    ''' <summary>
    ''' Releases the reader and the shown image, then clears every control field. The tick and the
    ''' status helpers then skip the controls through their Nothing checks.
    ''' </summary>
    Private Sub Zk9500ReaderForm_FormClosed(sender As Object, e As FormClosedEventArgs)
        CloseZk9500Reader()

        If picZk9500Fingerprint IsNot Nothing AndAlso picZk9500Fingerprint.Image IsNot Nothing Then
            picZk9500Fingerprint.Image.Dispose()
            picZk9500Fingerprint.Image = Nothing
        End If

        zk9500ReaderForm = Nothing
        picZk9500Fingerprint = Nothing
        lblZk9500Status = Nothing
        lblZk9500TemplateInfo = Nothing
        btnZk9500Start = Nothing
        btnZk9500Stop = Nothing
        btnZk9500CompareHaifa = Nothing
    End Sub

    ''' <summary>
    ''' The timer is stopped and unhooked first, so no tick runs against handles that are being
    ''' freed. Each SDK call swallows errors so that later steps still run. Handles are zeroed so a
    ''' repeated call skips them.
    ''' </summary>
    Private Sub CloseZk9500Reader()
        If zk9500CaptureTimer IsNot Nothing Then
            zk9500CaptureTimer.Stop()
            RemoveHandler zk9500CaptureTimer.Tick, AddressOf Zk9500CaptureTimer_Tick
            zk9500CaptureTimer.Dispose()
            zk9500CaptureTimer = Nothing
        End If

        If zk9500DeviceHandle <> IntPtr.Zero Then
            Try
                InvokeZk9500Sdk(
                    "CloseDevice",
                    {zk9500DeviceHandle}
                )
            Catch
            End Try

            zk9500DeviceHandle = IntPtr.Zero
        End If

        If zk9500DbHandle <> IntPtr.Zero Then
            Try
                InvokeZk9500Sdk(
                    "DBFree",
                    {zk9500DbHandle}
                )
            Catch
            End Try

            zk9500DbHandle = IntPtr.Zero
        End If

        ' Must run before zk9500SdkType is cleared below, because SafeTerminateZk9500Sdk returns
        ' early when the type is Nothing.
        SafeTerminateZk9500Sdk()

        zk9500CaptureBuffer = Nothing
        zk9500TemplateBuffer = Nothing
        zk9500ImageWidth = 0
        zk9500ImageHeight = 0
        zk9500LastTemplateBase64 = ""
        zk9500SdkType = Nothing
        zk9500SdkAssembly = Nothing
    End Sub

    ''' <summary>
    ''' Terminate is called with an empty argument array, so only an overload with no parameters
    ''' matches. Errors are ignored so that teardown can finish.
    ''' </summary>
    Private Sub SafeTerminateZk9500Sdk()
        If zk9500SdkType Is Nothing Then
            Return
        End If

        Try
            InvokeZk9500Sdk("Terminate", New Object() {})
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Clears the main panel and embeds a new student actions form in it. The form's host panel is
    ''' set before it is shown.
    ''' </summary>
    Private Sub OpenStudentActionsInsideMain()
        ClearMainContent()

        Dim form As New FrmStudentActions()

        form.SetMainHost(pnlMainContent)   ' أهم سطر

        ' A form must stop being top-level before it can be added to another control's Controls
        ' collection.
        form.TopLevel = False
        form.FormBorderStyle = FormBorderStyle.None
        form.Dock = DockStyle.Fill

        pnlMainContent.Controls.Add(form)
        form.Show()
        form.BringToFront()
    End Sub

    ''' <summary>
    ''' The designer's dispose pattern releases the component container before the base form
    ''' dispose. The Finally block ensures the base call runs even if that release throws.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
