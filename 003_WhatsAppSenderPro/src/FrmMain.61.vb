' Builds and drives the fingerprint-device settings tab of the main form. Factory helpers create
' styled title bars, labelled field cells, placeholder text boxes, numeric and owner-drawn combo
' editors and buttons, and a recursive pass sets right-to-left layout across the tab. Database
' routines fill the device list from the FingerprintDevices table, load the selected row into the
' form, clear the form and delete the current row, all keyed by currentFingerprintDeviceId.
' Network helpers read the address box, resolve it to IPv4 and ping it. The SDK section creates
' the COM object, calls its methods by late binding and keeps the shared fields fingerprintSdk,
' fingerprintSdkConnected, fingerprintSdkAddress and fingerprintSdkPort in step, while device
' operations call EnsureFingerprintDeviceConnected first.
Imports System.Data.SqlClient
Imports ClosedXML.Excel
Imports ZXing
Imports System.Drawing
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Windows.Forms

Partial Public Class FrmMain
    Inherits Form

#Region "Tab 11: Fingerprint Device Art Form Palette"
    ' ===== بيانات الواجهة المرسومة بالكود لتبويب إعدادات الجهاز =====
#End Region

#Region "Tab 11: Fingerprint Device Art Form Builder"
    ''' <summary>
    ''' Returns a docked panel painted in titleColor whose single label shows the title in white
    ''' bold text, right-aligned with 14 pixels of right padding so it does not touch the edge.
    ''' </summary>
    Private Function CreateFingerprintCardTitle(titleText As String, titleColor As Color) As Panel
        Dim titlePanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .BackColor = titleColor,
            .RightToLeft = RightToLeft.Yes
        }

        Dim titleLabel As New Label With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Text = titleText,
            .Font = New Font("Cairo", 10.5, FontStyle.Bold),
            .ForeColor = Color.White,
            .BackColor = Color.Transparent,
            .RightToLeft = RightToLeft.Yes,
            .TextAlign = ContentAlignment.MiddleRight,
            .Padding = New Padding(0, 0, 14, 0),
            .AutoSize = False
        }
        titlePanel.Controls.Add(titleLabel)
        Return titlePanel
    End Function

    ''' <summary>
    ''' Stacks a bold caption over the given editor in a one-column grid: the first row is a fixed
    ''' 18 pixels for the caption and the second takes all remaining height, so the editor grows
    ''' with the cell.
    ''' </summary>
    Private Function CreateFingerprintFieldPanel(labelText As String, editorControl As Control) As TableLayoutPanel
        Dim fieldPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(5, 3, 5, 2),
            .Padding = New Padding(0),
            .BackColor = Color.White,
            .RightToLeft = RightToLeft.No,
            .ColumnCount = 1,
            .RowCount = 2
        }
        fieldPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        fieldPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 18))
        fieldPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim fieldLabel As New Label With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Text = labelText,
            .Font = New Font("Cairo", 8.0, FontStyle.Bold),
            .ForeColor = Color.FromArgb(35, 45, 65),
            .RightToLeft = RightToLeft.No,
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleRight,
            .Padding = New Padding(0, 0, 3, 0)
        }
        ' The editor is re-docked and its margin reset here, so any Dock or Margin the caller set
        ' before passing it in is overwritten.
        editorControl.Dock = DockStyle.Fill
        editorControl.Margin = New Padding(0)

        fieldPanel.Controls.Add(fieldLabel, 0, 0)
        fieldPanel.Controls.Add(editorControl, 0, 1)
        Return fieldPanel
    End Function

    ''' <summary>
    ''' Text box that shows the placeholder in grey until real text is entered; the three handlers
    ''' together keep the colour in step with whether the box holds real text. Readers must strip
    ''' the placeholder, which GetFingerprintArtText does by comparing against the same string.
    ''' </summary>
    Private Function CreateFingerprintArtTextBox(placeholder As String, rtlValue As RightToLeft, alignmentValue As HorizontalAlignment) As TextBox
        Dim txt As New TextBox With {
            .Font = New Font("Cairo", 8.5, FontStyle.Regular),
            .RightToLeft = rtlValue,
            .TextAlign = alignmentValue,
            .ForeColor = Color.FromArgb(120, 128, 142),
            .Text = placeholder,
            .BorderStyle = BorderStyle.FixedSingle
        }
        ' On focus the placeholder is removed only when the text still equals it exactly, so typed
        ' text is never cleared.
        AddHandler txt.GotFocus, Sub(sender, e)
                                     If txt.Text = placeholder Then
                                         txt.Text = ""
                                         txt.ForeColor = Color.FromArgb(35, 45, 65)
                                     End If
                                 End Sub
        ' On leaving, empty or whitespace-only text is replaced by the placeholder and turned grey
        ' again; for example three spaces become the placeholder.
        AddHandler txt.LostFocus, Sub(sender, e)
                                      If String.IsNullOrWhiteSpace(txt.Text) Then
                                          txt.Text = placeholder
                                          txt.ForeColor = Color.FromArgb(120, 128, 142)
                                      End If
                                  End Sub
        ' Any text other than the placeholder switches to the dark colour, which also covers text
        ' assigned from code.
        AddHandler txt.TextChanged, Sub(sender, e)
                                        If txt.Text <> placeholder Then
                                            txt.ForeColor = Color.FromArgb(35, 45, 65)
                                        End If
                                    End Sub
        Return txt
    End Function

    ''' <summary>
    ''' Minimum and Maximum are assigned before Value in the initializer, so valueNumber must lie
    ''' within minValue and maxValue or NumericUpDown throws ArgumentOutOfRangeException.
    ''' </summary>
    Private Function CreateFingerprintArtNumber(valueNumber As Decimal, minValue As Decimal, maxValue As Decimal) As NumericUpDown
        Return New NumericUpDown With {
            .Font = New Font("Cairo", 8.5, FontStyle.Regular),
            .Minimum = minValue,
            .Maximum = maxValue,
            .Value = valueNumber,
            .BorderStyle = BorderStyle.FixedSingle,
            .RightToLeft = RightToLeft.No,
            .TextAlign = HorizontalAlignment.Center,
            .UpDownAlign = LeftRightAlignment.Right
        }
    End Function

    ''' <summary>
    ''' Read-only drop-down list whose items are drawn by the handler below at 24 pixels high, so
    ''' item text can be centred and laid out right-to-left.
    ''' </summary>
    Private Function CreateFingerprintArtCombo() As ComboBox
        Dim cmb As New ComboBox With {
            .Font = New Font("Cairo", 8.5, FontStyle.Regular),
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .FlatStyle = FlatStyle.Standard,
            .RightToLeft = RightToLeft.Yes,
            .DrawMode = DrawMode.OwnerDrawFixed,
            .ItemHeight = 24
        }
        ' DrawItem also fires with Index -1 when there is no item to draw; in that case only the
        ' background is painted.
        AddHandler cmb.DrawItem, Sub(sender, e)
                                     e.DrawBackground()
                                     If e.Index >= 0 Then
                                         Dim combo As ComboBox = CType(sender, ComboBox)
                                         Dim txt As String = combo.Items(e.Index).ToString()
                                         Dim sf As New StringFormat()
                                         sf.Alignment = StringAlignment.Center
                                         sf.LineAlignment = StringAlignment.Center
                                         sf.FormatFlags = StringFormatFlags.DirectionRightToLeft
                                         ' A selected item is drawn in the system highlight text
                                         ' colour over the highlight background that
                                         ' DrawBackground painted; unselected items use the
                                         ' combo's own fore colour.
                                         Using b As New SolidBrush(If((e.State And DrawItemState.Selected) = DrawItemState.Selected, SystemColors.HighlightText, combo.ForeColor))
                                             e.Graphics.DrawString(txt, combo.Font, b, e.Bounds, sf)
                                         End Using
                                         sf.Dispose()
                                         e.DrawFocusRectangle()
                                     End If
                                 End Sub
        Return cmb
    End Function

    ''' <summary>
    ''' Flat coloured button with no border, fixed at 34 pixels high and widthValue wide; the
    ''' 2-pixel left margin spaces buttons placed side by side.
    ''' </summary>
    Private Function CreateFingerprintArtButton(buttonText As String, backColorValue As Color, widthValue As Integer) As Button
        Dim btn As New Button With {
            .Text = buttonText,
            .Font = New Font("Cairo", 8.5, FontStyle.Bold),
            .Size = New Size(widthValue, 34),
            .Margin = New Padding(2, 0, 0, 0),
            .BackColor = backColorValue,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand,
            .RightToLeft = RightToLeft.Yes,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        btn.FlatAppearance.BorderSize = 0
        Return btn
    End Function

    ''' <summary>
    ''' White flat button with a thin grey border that fills its cell with a 4-pixel margin, a
    ''' lighter counterpart to the coloured buttons above.
    ''' </summary>
    Private Function CreateFingerprintWhiteActionButton(buttonText As String) As Button
        Dim btn As New Button With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(4),
            .Text = buttonText,
            .Font = New Font("Cairo", 8.5, FontStyle.Bold),
            .BackColor = Color.White,
            .ForeColor = Color.FromArgb(35, 45, 65),
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand,
            .RightToLeft = RightToLeft.Yes,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        btn.FlatAppearance.BorderColor = Color.FromArgb(210, 216, 225)
        btn.FlatAppearance.BorderSize = 1
        Return btn
    End Function

    ''' <summary>
    ''' Walks the whole control tree under parentControl depth first and sets right-to-left
    ''' properties by control type; labels keep left-to-right layout but align their text to the
    ''' right. A Nothing parent is ignored.
    ''' </summary>
    Private Sub ApplyFingerprintArabicAlignment(parentControl As Control)
        If parentControl Is Nothing Then Return

        For Each ctrl As Control In parentControl.Controls
            Dim lbl As Label = TryCast(ctrl, Label)
            If lbl IsNot Nothing Then
                lbl.RightToLeft = RightToLeft.No
                lbl.TextAlign = ContentAlignment.MiddleRight
            End If

            Dim txt As TextBox = TryCast(ctrl, TextBox)
            If txt IsNot Nothing Then
                ' The address box stays left-to-right because it holds IP addresses or host names;
                ' every other text box becomes right-to-left, and all of them are right-aligned.
                If txt Is txtFpAddress Then
                    txt.RightToLeft = RightToLeft.No
                Else
                    txt.RightToLeft = RightToLeft.Yes
                End If
                txt.TextAlign = HorizontalAlignment.Right
            End If

            Dim combo As ComboBox = TryCast(ctrl, ComboBox)
            If combo IsNot Nothing Then
                combo.RightToLeft = RightToLeft.Yes
            End If

            ' With RightToLeft off and FlowDirection set to RightToLeft, children are laid out
            ' starting from the right edge.
            Dim flow As FlowLayoutPanel = TryCast(ctrl, FlowLayoutPanel)
            If flow IsNot Nothing Then
                flow.RightToLeft = RightToLeft.No
                flow.FlowDirection = FlowDirection.RightToLeft
            End If

            ' Recursion descends into every container, so controls nested at any depth get the
            ' same treatment; a control matching none of the types above is only descended into.
            If ctrl.HasChildren Then
                ApplyFingerprintArabicAlignment(ctrl)
            End If
        Next
    End Sub
#End Region

#Region "Tab 11: Fingerprint Device Database Operations"
    Private Sub LoadFingerprintDevicesArtList()
        If lstFingerprintDevices Is Nothing Then Return
        lstFingerprintDevices.Items.Clear()
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim query As String = "SELECT DeviceID, DeviceName, IPAddress, PortNumber FROM FingerprintDevices ORDER BY DeviceName"
            Using cmd As New SqlCommand(query, conn)
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim item As New FingerprintDeviceListItem()
                        item.DeviceID = Convert.ToInt32(reader("DeviceID"))
                        item.DisplayText = reader("DeviceName").ToString() & "   -   " & reader("IPAddress").ToString() & ":" & reader("PortNumber").ToString()
                        lstFingerprintDevices.Items.Add(item)
                    End While
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Copies the selected device's row into the form and records its id in
    ''' currentFingerprintDeviceId, which delete and connection-status updates rely on. Nothing
    ''' changes when there is no selection or the selected item is not a FingerprintDeviceListItem.
    ''' </summary>
    Private Sub LoadSelectedFingerprintDeviceIntoArtForm()
        If lstFingerprintDevices Is Nothing OrElse lstFingerprintDevices.SelectedItem Is Nothing Then Return
        Dim item As FingerprintDeviceListItem = TryCast(lstFingerprintDevices.SelectedItem, FingerprintDeviceListItem)
        If item Is Nothing Then Return

        currentFingerprintDeviceId = item.DeviceID
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim query As String = "SELECT TOP 1 * FROM FingerprintDevices WHERE DeviceID = @DeviceID"
            Using cmd As New SqlCommand(query, conn)
                cmd.Parameters.AddWithValue("@DeviceID", currentFingerprintDeviceId)
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    If reader.Read() Then
                        SetFingerprintArtText(txtFpDeviceName, reader("DeviceName").ToString())
                        Dim savedAddress As String = reader("IPAddress").ToString()
                        SetFingerprintArtText(txtFpAddress, savedAddress)
                        ' The IP/DNS choice is inferred from the stored address: a valid IPv4
                        ' string checks IP and anything else, such as a host name, checks DNS, and
                        ' that choice later decides how ResolveFingerprintDeviceAddress treats the
                        ' text.
                        If IsValidIPv4Address(savedAddress) Then
                            rbFpIp.Checked = True
                        Else
                            rbFpDns.Checked = True
                        End If
                        ' The stored port is clamped into the control's range before assignment,
                        ' since an out-of-range Value would throw; with a Maximum of 65535, a
                        ' stored 70000 would show as 65535.
                        nudFpPort.Value = Math.Min(nudFpPort.Maximum, Math.Max(nudFpPort.Minimum, Convert.ToDecimal(reader("PortNumber"))))

                        ' تحميل نوع الجهاز
                        Dim devType As String = reader("DeviceType").ToString()
                        ' Type text maps to combo positions: "Fingerprint" to 0, "Face" to 1, and
                        ' any other value, including an empty or null column, to 2, so the combo
                        ' must already hold at least three items.
                        If devType = "Fingerprint" Then
                            cmbFpType.SelectedIndex = 0
                        ElseIf devType = "Face" Then
                            cmbFpType.SelectedIndex = 1
                        Else
                            cmbFpType.SelectedIndex = 2
                        End If

                        chkFpActive.Checked = Convert.ToBoolean(reader("IsActive"))
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Sets real text in the dark colour; ClearFingerprintArtForm also uses it for placeholders and
    ''' then recolours them grey.
    ''' </summary>
    Private Sub SetFingerprintArtText(txt As TextBox, valueText As String)
        txt.Text = valueText
        txt.ForeColor = Color.FromArgb(35, 45, 65)
    End Sub

    ''' <summary>
    ''' Returns the trimmed text, or an empty string when it equals the placeholder, so an untouched
    ''' box reads as empty.
    ''' </summary>
    Private Function GetFingerprintArtText(txt As TextBox, placeholder As String) As String
        Dim value As String = txt.Text.Trim()
        If value = placeholder Then Return ""
        Return value
    End Function

    ''' <summary>
    ''' Resets the form to new-device defaults: id 0 means no stored device is selected, with port
    ''' 4370, type index 2, active checked and IP mode.
    ''' </summary>
    Private Sub ClearFingerprintArtForm()
        currentFingerprintDeviceId = 0
        SetFingerprintArtText(txtFpDeviceName, "أدخل اسم الجهاز")
        txtFpDeviceName.ForeColor = Color.FromArgb(120, 128, 142)
        SetFingerprintArtText(txtFpAddress, "أدخل عنوان IP أو اسم النطاق")
        txtFpAddress.ForeColor = Color.FromArgb(120, 128, 142)
        nudFpPort.Value = 4370
        cmbFpType.SelectedIndex = 2
        chkFpActive.Checked = True
        rbFpIp.Checked = True
        If lstFingerprintDevices IsNot Nothing Then lstFingerprintDevices.ClearSelected()
    End Sub

    ''' <summary>
    ''' Deletes the row for currentFingerprintDeviceId after confirmation; an id of zero or less
    ''' means no device is loaded, so it only warns.
    ''' </summary>
    Private Sub DeleteFingerprintDeviceFromArtForm()
        If currentFingerprintDeviceId <= 0 Then
            AppMsg.Warning("اختر جهازًا من القائمة للحذف")
            Return
        End If
        ' Any answer other than Yes cancels without touching the database.
        If AppMsg.Confirm("هل تريد حذف جهاز البصمة المحدد؟") <> DialogResult.Yes Then Return

        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Dim query As String = "DELETE FROM FingerprintDevices WHERE DeviceID = @DeviceID"
            Using cmd As New SqlCommand(query, conn)
                cmd.Parameters.AddWithValue("@DeviceID", currentFingerprintDeviceId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Reloading the list and then clearing the form drops the deleted entry and resets the id
        ' to 0, so a second delete only warns.
        LoadFingerprintDevicesArtList()
        ClearFingerprintArtForm()
        AppMsg.Success("تم حذف الجهاز")
    End Sub
#End Region

#Region "Tab 11: Fingerprint Device Network Helpers"
    ''' <summary>
    ''' Reads the address box with its placeholder removed; an empty result means nothing was typed.
    ''' </summary>
    Private Function GetFingerprintDeviceAddress() As String
        Return GetFingerprintArtText(txtFpAddress, "أدخل عنوان IP أو اسم النطاق").Trim()
    End Function

    ''' <summary>
    ''' Returns an IPv4 string to connect to. In IP mode the text must already be a valid IPv4
    ''' address and is returned unchanged; otherwise it is looked up through DNS and the first IPv4
    ''' result wins, so a name resolving only to IPv6 raises an exception. DNS lookup errors
    ''' propagate to the caller.
    ''' </summary>
    Private Function ResolveFingerprintDeviceAddress(addressText As String) As String
        If addressText.Trim() = "" Then Return ""

        ' إذا كان الخيار IP مقصود، يتم التحقق فقط من صحة الصيغة وعدم إجراء فحص DNS
        If rbFpIp IsNot Nothing AndAlso rbFpIp.Checked Then
            If Not IsValidIPv4Address(addressText) Then Throw New Exception("عنوان IP غير صحيح")
            Return addressText
        End If

        ' إذا كان الخيار DNS مقصود أو عام، يتم عمل فحص الأسماء إن لزم الأمر
        Dim addresses As System.Net.IPAddress() = System.Net.Dns.GetHostAddresses(addressText)
        For Each addr As System.Net.IPAddress In addresses
            If addr.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then Return addr.ToString()
        Next
        Throw New Exception("تعذر الحصول على عنوان IPv4 من اسم DNS")
    End Function

    ''' <summary>
    ''' Sends one ICMP echo with a 3-second timeout to the typed address, name or IP, without the
    ''' IP/DNS validation. It reports the replying address and round-trip time on success, the reply
    ''' status otherwise, and any exception, such as an unresolvable host, as an error.
    ''' </summary>
    Private Sub PingFingerprintDevice()
        Dim targetAddress As String = GetFingerprintDeviceAddress()
        If targetAddress = "" Then
            AppMsg.Warning("اكتب عنوان الجهاز أولًا")
            Return
        End If

        ' The wait cursor is restored in Finally, so it resets on every path, including
        ' exceptions.
        Cursor.Current = Cursors.WaitCursor
        Try
            Using ping As New Net.NetworkInformation.Ping()
                Dim reply As Net.NetworkInformation.PingReply = ping.Send(targetAddress, 3000)
                If reply IsNot Nothing AndAlso reply.Status = Net.NetworkInformation.IPStatus.Success Then
                    AppMsg.Success("الجهاز متصل بالشبكة" & vbCrLf & _
                                   "العنوان: " & reply.Address.ToString() & vbCrLf & _
                                   "زمن الاستجابة: " & reply.RoundtripTime.ToString() & " ms")
                Else
                    Dim status As String = "لا توجد استجابة"
                    If reply IsNot Nothing Then status = reply.Status.ToString()
                    AppMsg.Warning("لم يستجب الجهاز لأمر Ping" & vbCrLf & _
                                   "العنوان: " & targetAddress & vbCrLf & _
                                   "الحالة: " & status & vbCrLf & vbCrLf & _
                                   "قد يكون الجهاز متصلًا ولكن Ping محظورًا.")
                End If
            End Using
        Catch ex As Exception
            AppMsg.Error("فشل اختبار Ping:" & vbCrLf & ex.Message)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub
#End Region

#Region "Tab 11: Fingerprint Device ZK SDK Late Binding"

    ''' <summary>
    ''' Creating the COM object fails when the component cannot be started; the exception is
    ''' rethrown with its HResult in the message and the original kept as the inner exception.
    ''' </summary>
    Private Function CreateFingerprintSdkObject() As zkemkeeper.CZKEM
        Try
            Return New zkemkeeper.CZKEM()
        Catch ex As Exception
            Throw New Exception("تعذر إنشاء كائن ZKTeco SDK." & vbCrLf & _
                                "تم العثور على المكتبة، لكن تعذر تشغيل مكوّن COM." & vbCrLf & _
                                "HResult: " & ex.HResult.ToString() & vbCrLf & _
                                "التفاصيل: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Calls a method by name through reflection, so the SDK can be driven with plain Object
    ''' arguments; no parameter modifiers are passed, and methods that return values through
    ''' arguments go through InvokeFingerprintSdkMethodByRef instead.
    ''' </summary>
    Private Function InvokeFingerprintSdkMethod(sdkObject As Object, methodName As String, ParamArray methodArguments() As Object) As Object
        If sdkObject Is Nothing Then Throw New Exception("كائن الاتصال بجهاز البصمة غير جاهز")
        Return sdkObject.GetType().InvokeMember(methodName, System.Reflection.BindingFlags.InvokeMethod, Nothing, sdkObject, methodArguments)
    End Function

    ''' <summary>
    ''' Like the plain invoke, but marks every argument from firstByRefIndex to the end as
    ''' by-reference, so values written by the COM method come back in methodArguments. For
    ''' GetDeviceTime with 7 arguments and index 1, slots 1 to 6 are ByRef and slot 0 is input. An
    ''' out-of-range index leaves modifiers as Nothing.
    ''' </summary>
    Private Function InvokeFingerprintSdkMethodByRef(sdkObject As Object, methodName As String, firstByRefIndex As Integer, ByRef methodArguments() As Object) As Object
        If sdkObject Is Nothing Then Throw New Exception("كائن الاتصال بجهاز البصمة غير جاهز")
        ' A null array becomes empty, and no modifiers are built for an empty array.
        If methodArguments Is Nothing Then methodArguments = New Object() {}

        Dim modifiers As System.Reflection.ParameterModifier() = Nothing
        If methodArguments.Length > 0 AndAlso firstByRefIndex >= 0 AndAlso firstByRefIndex < methodArguments.Length Then
            modifiers = New System.Reflection.ParameterModifier(0) {}
            modifiers(0) = New System.Reflection.ParameterModifier(methodArguments.Length)
            For i As Integer = firstByRefIndex To methodArguments.Length - 1
                modifiers(0)(i) = True
            Next
        End If

        Return sdkObject.GetType().InvokeMember(methodName, System.Reflection.BindingFlags.InvokeMethod, Nothing, sdkObject, methodArguments, modifiers, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Reads the SDK's last error code through a single ByRef argument; returns 0 when no SDK
    ''' object exists or the call fails, and callers treat 0 as no code.
    ''' </summary>
    Private Function GetFingerprintSdkLastError() As Integer
        If fingerprintSdk Is Nothing Then Return 0

        Try
            Dim args(0) As Object
            args(0) = 0
            InvokeFingerprintSdkMethodByRef(fingerprintSdk, "GetLastError", 0, args)
            Return Convert.ToInt32(args(0))
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Produces a new line plus the device error code for appending to messages, or an empty string
    ''' when the code is 0.
    ''' </summary>
    Private Function GetFingerprintSdkErrorSuffix() As String
        Dim errCode As Integer = GetFingerprintSdkLastError()
        If errCode = 0 Then Return ""
        Return vbCrLf & "رمز خطأ الجهاز: " & errCode.ToString()
    End Function

    Private Sub TrySetFingerprintDeviceEnabled(enabled As Boolean)
        If fingerprintSdk Is Nothing Then Return
        ' Any failure is swallowed, so callers keep working on models without this call.
        Try
            ' 1 = ZK_MACHINE في نماذج SDK القديمة، لذلك المعامل الأول محجوز
            InvokeFingerprintSdkMethod(fingerprintSdk, "EnableDevice", 1, enabled)
        Catch
            ' بعض الموديلات لا تدعم إيقاف/تشغيل الواجهة، لذلك لا نمنع القراءة بسبب هذه الدالة
        End Try
    End Sub

    ''' <summary>
    ''' Calls RefreshData with the same leading value as EnableDevice and ignores any failure.
    ''' </summary>
    Private Sub TryRefreshFingerprintDevice()
        If fingerprintSdk Is Nothing Then Return
        Try
            InvokeFingerprintSdkMethod(fingerprintSdk, "RefreshData", 1)
        Catch
            ' التحديث غير متاح أو غير ضروري على هذا الموديل
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the enrollment event first, while fingerprintSdk still refers to the object, then
    ''' clears all four shared connection fields before talking to the old object. The form
    ''' therefore sees a disconnected state even if Disconnect or the release throws.
    ''' </summary>
    Private Sub DisconnectFingerprintDevice()
        DetachStudentFingerprintEnrollmentEvent()

        Dim oldSdk As Object = fingerprintSdk
        fingerprintSdk = Nothing
        fingerprintSdkConnected = False
        fingerprintSdkAddress = ""
        fingerprintSdkPort = 0

        If oldSdk IsNot Nothing Then
            Try
                InvokeFingerprintSdkMethod(oldSdk, "Disconnect")
            Catch
            End Try
            Try
                ' FinalReleaseComObject drops every runtime reference to the COM object at once,
                ' so oldSdk and any other reference to the same object must not be used
                ' afterwards.
                If System.Runtime.InteropServices.Marshal.IsComObject(oldSdk) Then
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oldSdk)
                End If
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Connects to the address and port in the form and returns whether the device is connected. A
    ''' live connection to the same resolved address (case-insensitive) and port is reused without
    ''' reconnecting. Otherwise any old connection is dropped, a new SDK object is created and
    ''' Connect_Net is called. On success the shared fields record the endpoint. On failure or
    ''' exception, a loaded device is marked disconnected, the SDK is torn down and an error is
    ''' shown. showSuccessMessage only controls the success messages.
    ''' </summary>
    Private Function ConnectFingerprintDevice(showSuccessMessage As Boolean) As Boolean
        Dim targetAddress As String = GetFingerprintDeviceAddress()
        If targetAddress = "" Then
            AppMsg.Warning("اكتب عنوان الجهاز أولًا")
            Return False
        End If

        Dim resolvedAddress As String = ""
        ' Convert.ToInt32 rounds the decimal control value, and the control's range bounds what
        ' can arrive here.
        Dim resolvedPort As Integer = Convert.ToInt32(nudFpPort.Value)
        Cursor.Current = Cursors.WaitCursor
        Try
            resolvedAddress = ResolveFingerprintDeviceAddress(targetAddress)
            If fingerprintSdkConnected AndAlso fingerprintSdk IsNot Nothing AndAlso String.Equals(fingerprintSdkAddress, resolvedAddress, StringComparison.OrdinalIgnoreCase) AndAlso fingerprintSdkPort = resolvedPort Then
                If showSuccessMessage Then
                    AppMsg.Success("الجهاز متصل بالفعل" & vbCrLf & resolvedAddress & ":" & resolvedPort.ToString())
                End If
                Return True
            End If

            DisconnectFingerprintDevice()
            fingerprintSdk = CreateFingerprintSdkObject()
            ' Connect_Net is called directly on the typed object, unlike the other SDK calls,
            ' which go through reflection; its result sets the shared connected flag.
            fingerprintSdkConnected = fingerprintSdk.Connect_Net(resolvedAddress, resolvedPort)

            If fingerprintSdkConnected Then
                fingerprintSdkAddress = resolvedAddress
                fingerprintSdkPort = resolvedPort
                If currentFingerprintDeviceId > 0 Then UpdateFingerprintDeviceConnectionStatus(currentFingerprintDeviceId, True)
                If showSuccessMessage Then
                    PlayFingerprintThankYou()
                    AppMsg.Success("تم الاتصال بالجهاز بنجاح" & vbCrLf & _
                                   "العنوان: " & resolvedAddress & ":" & resolvedPort.ToString())
                End If
                Return True
            Else
                ' The SDK error is read before DisconnectFingerprintDevice clears fingerprintSdk,
                ' because afterwards GetFingerprintSdkLastError would return 0.
                Dim sdkErrorSuffix As String = GetFingerprintSdkErrorSuffix()
                If currentFingerprintDeviceId > 0 Then UpdateFingerprintDeviceConnectionStatus(currentFingerprintDeviceId, False)
                DisconnectFingerprintDevice()
                AppMsg.Error("فشل الاتصال بجهاز البصمة" & vbCrLf & _
                             "تأكد من تشغيل الجهاز واتصاله بالشبكة، وأن المنفذ 4370 غير محجوب." & vbCrLf & _
                             "العنوان: " & resolvedAddress & ":" & resolvedPort.ToString() & _
                             sdkErrorSuffix)
                Return False
            End If
        Catch ex As Exception
            ' The status update has its own Try, so a database failure cannot stop the teardown
            ' and error message that follow.
            If currentFingerprintDeviceId > 0 Then
                Try
                    UpdateFingerprintDeviceConnectionStatus(currentFingerprintDeviceId, False)
                Catch
                End Try
            End If
            DisconnectFingerprintDevice()
            AppMsg.Error("تعذر الاتصال بجهاز البصمة:" & vbCrLf & ex.Message)
            Return False
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Function

    ''' <summary>
    ''' When the connected flag is set and an object exists, it returns at once without comparing
    ''' endpoints; otherwise it connects with no success message.
    ''' </summary>
    Private Function EnsureFingerprintDeviceConnected() As Boolean
        If fingerprintSdkConnected AndAlso fingerprintSdk IsNot Nothing Then Return True
        Return ConnectFingerprintDevice(False)
    End Function

    ''' <summary>
    ''' Reads the clock through GetDeviceTime: the first argument is passed in, and the next six
    ''' come back by reference as year, month, day, hour, minute and second.
    ''' </summary>
    Private Sub ReadFingerprintDeviceTime()
        If Not EnsureFingerprintDeviceConnected() Then Return

        Cursor.Current = Cursors.WaitCursor
        Try
            Dim args(6) As Object
            args(0) = 1
            args(1) = 0
            args(2) = 0
            args(3) = 0
            args(4) = 0
            args(5) = 0
            args(6) = 0

            ' A Nothing result or one converting to False counts as failure and is reported with
            ' the device error code.
            Dim success As Object = InvokeFingerprintSdkMethodByRef(fingerprintSdk, "GetDeviceTime", 1, args)
            If success Is Nothing OrElse Not Convert.ToBoolean(success) Then
                AppMsg.Error("تعذر قراءة وقت وتاريخ الجهاز" & GetFingerprintSdkErrorSuffix())
                Return
            End If

            Dim yearValue As Integer = Convert.ToInt32(args(1))
            Dim monthValue As Integer = Convert.ToInt32(args(2))
            Dim dayValue As Integer = Convert.ToInt32(args(3))
            Dim hourValue As Integer = Convert.ToInt32(args(4))
            Dim minuteValue As Integer = Convert.ToInt32(args(5))
            Dim secondValue As Integer = Convert.ToInt32(args(6))

            Dim deviceDateTime As DateTime
            ' Building the DateTime validates the returned parts; for example, month 13 or day 0
            ' throws and is reported as an invalid device time.
            Try
                deviceDateTime = New DateTime(yearValue, monthValue, dayValue, hourValue, minuteValue, secondValue)
            Catch
                AppMsg.Error("أعاد الجهاز تاريخًا أو وقتًا غير صالح")
                Return
            End Try

            ' The picker is updated only when it exists; the message shows the date as
            ' year/month/day and the time in 12-hour form with an AM/PM marker.
            If dtpFpDeviceTime IsNot Nothing Then dtpFpDeviceTime.Value = deviceDateTime
            AppMsg.Success("تمت قراءة وقت وتاريخ الجهاز بنجاح" & vbCrLf & _
                           deviceDateTime.ToString("yyyy/MM/dd  hh:mm:ss tt"))
        Catch ex As Exception
            AppMsg.Error("فشل قراءة وقت وتاريخ الجهاز:" & vbCrLf & ex.Message)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub
#End Region

End Class
