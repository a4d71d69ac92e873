' Drives the student fingerprint enrollment screen and its supporting setup. It recolours the
' numbered finger hotspots and maps finger indices to display names. When the enrollment window
' closes, it resets the shared studentFingerprint* state and reloads the grid. It also shows a
' wait dialog while another screen loads, and creates the device sync table if it is missing. The
' hotspot labels, the selected and pending finger indices, and the set of registered fingers are
' shared with other parts of the form, and the close handler clears them.
Imports System.Data.SqlClient

Partial Public Class FrmMain
    Inherits Form

    Private Sub UpdateStudentFingerHotspots()
        ' The labels dictionary may not exist yet when no enrollment window has been built, so
        ' nothing is drawn.
        If studentFingerprintFingerLabels Is Nothing Then Exit Sub

        For Each kv As KeyValuePair(Of Integer, Label) In studentFingerprintFingerLabels
            Dim fingerIndex As Integer = kv.Key
            Dim dot As Label = kv.Value
            dot.Text = fingerIndex.ToString()
            dot.BorderStyle = BorderStyle.None

            ' Selection is tested before registration, so a finger that is both selected and
            ' already registered shows the teal selected colour instead of green.
            If fingerIndex = studentFingerprintSelectedFingerIndex Then
                dot.BackColor = Color.FromArgb(0, 137, 123)
                dot.ForeColor = Color.White
            ElseIf studentFingerprintRegisteredFingers.Contains(fingerIndex) Then
                dot.BackColor = Color.FromArgb(46, 125, 50)
                dot.ForeColor = Color.White
            Else
                dot.BackColor = Color.White
                dot.ForeColor = Color.FromArgb(35, 105, 190)
            End If

            ApplyStudentFingerprintCircularRegion(dot)
        Next
    End Sub

    Private Function GetStudentFingerName(ByVal fingerIndex As Integer) As String
        Select Case fingerIndex
            ' Indices 0–4 run across the left hand from little finger to thumb, and 5–9 run across
            ' the right hand from thumb to little finger.
            Case 0 : Return "الخنصر الأيسر"
            Case 1 : Return "البنصر الأيسر"
            Case 2 : Return "الوسطى اليسرى"
            Case 3 : Return "السبابة اليسرى"
            Case 4 : Return "الإبهام الأيسر"
            Case 5 : Return "الإبهام الأيمن"
            Case 6 : Return "السبابة اليمنى"
            Case 7 : Return "الوسطى اليمنى"
            Case 8 : Return "البنصر الأيمن"
            Case 9 : Return "الخنصر الأيمن"
            ' Any other index gets a generic numbered name, so 12 yields the prefix followed by
            ' "12".
            Case Else : Return "الإصبع رقم " & fingerIndex.ToString()
        End Select
    End Function

    Private Sub StudentFingerprintEnrollForm_FormClosed(sender As Object, e As FormClosedEventArgs)
        If studentFingerprintUseUsbReader Then
            StopStudentUsbFingerprintEnrollment()
        End If

        If studentFingerprintTemplateTimer IsNot Nothing Then
            studentFingerprintTemplateTimer.Stop()
        End If
        HideStudentFingerprintInlineActionPanel()

        ' The contact id is captured before the reset so the same row can be reselected after the
        ' grid reloads.
        Dim contactIdToRestore As Integer = studentFingerprintModalContactId
        studentFingerprintEnrollmentBusy = False
        studentFingerprintReplacingExisting = False
        ' A value of -1 means no finger is chosen, so no hotspot matches the selected branch on
        ' the next redraw.
        studentFingerprintSelectedFingerIndex = -1
        studentFingerprintPendingFingerIndex = -1
        studentFingerprintPendingEnrollNumber = ""

        DetachStudentFingerprintEnrollmentEvent()

        studentFingerprintFingerLabels.Clear()
        studentFingerprintRegisteredFingers.Clear()
        studentFingerprintEnrollStatus = Nothing

        LoadStudentFingerprintsGrid(GetStudentFingerprintSearchText())
        RestoreStudentFingerprintGridSelection(contactIdToRestore)
        UpdateStudentFingerprintSendButtonState()
        UpdateStudentFingerprintActionButtonState()
    End Sub

    Private Sub OpenScreenWithWait(ByVal waitMessage As String, ByVal screenAction As Action)
        ' A call made while another screen is still loading, or one with no action, returns
        ' immediately, so loads never overlap.
        If isScreenLoading OrElse screenAction Is Nothing Then Exit Sub

        isScreenLoading = True
        Dim waitForm As FrmPleaseWait = Nothing
        Dim errorMessage As String = ""

        Try
            ' افتح شاشة الانتظار أولاً وقبل إخفاء أي عنصر أو بدء الفتح.
            waitForm = FrmPleaseWait.ShowWait(Me, waitMessage, "فضلاً انتظر")
            ' Pumps messages so the wait form can paint before the action blocks the UI thread.
            Application.DoEvents()

            screenAction.Invoke()

            ' Layout or refresh failures are ignored so they are not reported as load errors.
            Try
                If pnlMainContent IsNot Nothing Then
                    pnlMainContent.PerformLayout()
                    pnlMainContent.Refresh()
                End If
                Application.DoEvents()
            Catch
            End Try
        Catch ex As Exception
            ' The message is only stored here, so it is shown after the Finally block has closed
            ' the wait form and restored this form.
            errorMessage = "حدث خطأ أثناء تحميل الشاشة:" & vbCrLf & ex.Message
        Finally
            ' أغلق شاشة الانتظار بعد انتهاء تحميل الفورم.
            FrmPleaseWait.CloseWait(waitForm)
            ' The loading flag is reset in Finally, so a failed load does not block later calls.
            isScreenLoading = False
            Me.UseWaitCursor = False
            Me.Cursor = Cursors.Default
            If Me.Opacity < 1 Then Me.Opacity = 1
            Try
                Me.Invalidate(True)
                Me.Update()
                Me.Activate()
                Me.BringToFront()
            Catch
            End Try
        End Try

        If errorMessage <> "" Then AppMsg.Error(errorMessage)

    End Sub

    Private Sub EnsureFingerprintDeviceSyncTable()
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            ' The existence check makes repeated calls harmless, and the unique constraint allows
            ' one sync row per national id on each device.
            Dim cmdText As String =
                "IF OBJECT_ID(N'dbo.FingerprintDeviceSync', N'U') IS NULL " &
                "BEGIN " &
                "CREATE TABLE dbo.FingerprintDeviceSync (" &
                "SyncID INT IDENTITY(1,1) NOT NULL PRIMARY KEY, " &
                "ContactID INT NULL, " &
                "NationalID NVARCHAR(20) NOT NULL, " &
                "DeviceID INT NOT NULL, " &
                "DeviceEnrollNumber NVARCHAR(30) NULL, " &
                "ServerFingerprintCount INT NOT NULL DEFAULT(0), " &
                "DeviceFingerprintCount INT NOT NULL DEFAULT(0), " &
                "LastSyncStatus NVARCHAR(60) NULL, " &
                "LastSyncError NVARCHAR(1000) NULL, " &
                "LastSyncAt DATETIME NULL, " &
                "CONSTRAINT UQ_FingerprintDeviceSync UNIQUE(DeviceID, NationalID)" &
                "); " &
                "END"

            Using cmd As New SqlCommand(cmdText, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
