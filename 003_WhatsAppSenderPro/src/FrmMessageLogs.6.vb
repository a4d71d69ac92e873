' Code-behind for a message-log window: it filters and reloads the logs grid, reads cell text from
' it, and syncs app-notification read status from a server into the WhatsAppMessageLogs table.
' Filter inputs (phone, status, dates) restart tmrLiveSearch, whose tick runs ApplyCurrentFilters,
' so one reload follows a pause in typing. Read-status syncing runs in three steps: collect unread
' notification ids, send them to the server, then write back the rows the reply marks as read. It
' also includes helpers for rounding a form's window shape, closing a form on any click, and
' bringing the host form back to the front.
Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Text.RegularExpressions

Partial Public Class FrmMessageLogs
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the region from the form's current width and height, so it must be called again after
    ''' a resize. The old region is disposed before it is replaced so it does not leak.
    ''' </summary>
    Friend Shared Sub ApplyRoundedWindow(frm As Form, radius As Integer)
        If frm Is Nothing Then Exit Sub

        Dim rc As New Rectangle(0, 0, frm.Width, frm.Height)
        Using gp As GraphicsPath = CreateRoundedRectanglePath(rc, radius)
            If frm.Region IsNot Nothing Then frm.Region.Dispose()
            frm.Region = New Region(gp)
        End Using
    End Sub

    ''' <summary>
    ''' Recursively attaches a click handler to parent and every descendant, so a click anywhere in
    ''' the tree closes rootForm. Only controls present at call time are covered, and each call adds
    ''' another set of handlers.
    ''' </summary>
    Private Sub AddCloseOnClick(rootForm As Form, parent As Control)
        If rootForm Is Nothing OrElse parent Is Nothing Then Exit Sub

        ' The disposed check keeps a late click from calling Close on a form that is already gone.
        AddHandler parent.Click, Sub()
                                     If Not rootForm.IsDisposed Then rootForm.Close()
                                 End Sub

        For Each child As Control In parent.Controls
            AddCloseOnClick(rootForm, child)
        Next
    End Sub

    ''' <summary>
    ''' Returns the raw cell value trimmed, or "" when the row or column is missing, the value is
    ''' null or DBNull, or any access throws. Checking the column first avoids the exception
    ''' Cells(name) raises for an unknown column.
    ''' </summary>
    Private Function GetGridCellText(row As DataGridViewRow, columnName As String) As String
        Try
            If row Is Nothing Then Return ""
            If dgvLogs Is Nothing Then Return ""
            If Not dgvLogs.Columns.Contains(columnName) Then Return ""
            If row.Cells(columnName).Value Is Nothing OrElse row.Cells(columnName).Value Is DBNull.Value Then Return ""
            Return row.Cells(columnName).Value.ToString().Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same guards as GetGridCellText, but returns what the user sees rather than the stored value.
    ''' </summary>
    Private Function GetGridCellDisplayText(row As DataGridViewRow, columnName As String) As String
        Try
            If row Is Nothing Then Return ""
            If dgvLogs Is Nothing Then Return ""
            If Not dgvLogs.Columns.Contains(columnName) Then Return ""
            If row.Cells(columnName).Value Is Nothing OrElse row.Cells(columnName).Value Is DBNull.Value Then Return ""

            ' For the four timestamp columns, any value DateTime.TryParse accepts is shown in
            ' 12-hour form. For example, 14:05 on the first of a month shows as "…/01 02:05 PM"
            ' (AM/PM per culture). Text that fails to parse falls through to FormattedValue.
            If columnName.Equals("SentAt", StringComparison.OrdinalIgnoreCase) OrElse
           columnName.Equals("DeliveredAt", StringComparison.OrdinalIgnoreCase) OrElse
           columnName.Equals("ReadAt", StringComparison.OrdinalIgnoreCase) OrElse
           columnName.Equals("AppReadAt", StringComparison.OrdinalIgnoreCase) Then

                Dim parsedDateTime As DateTime
                If DateTime.TryParse(row.Cells(columnName).Value.ToString(), parsedDateTime) Then
                    Return parsedDateTime.ToString("yyyy/MM/dd hh:mm tt")
                End If
            End If

            Return row.Cells(columnName).FormattedValue.ToString().Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Maps the status combo text to the status codes "accepted" or "failed". Any other choice
    ''' leaves the filter empty.
    ''' </summary>
    Private Sub ApplyCurrentFilters()
        Dim searchText As String = NormalizeSearchPhone(txtSearchPhone.Text.Trim())
        Dim statusFilter As String = ""

        If cmbStatusFilter.Text = "تم الإرسال" Then
            statusFilter = "accepted"
        ElseIf cmbStatusFilter.Text = "فشل الإرسال" Then
            statusFilter = "failed"
        End If

        ' When the from date is after the to date, nothing reloads and no message appears. Only
        ' the search button warns the user.
        If dtpFromDate.Value.Date <= dtpToDate.Value.Date Then
            If searchText.Trim() = "" AndAlso cmbStatusFilter.Text = "الكل" Then
                LoadMessageLogs("", "", True)
            Else
                LoadMessageLogs(searchText, statusFilter, True)
            End If
            FormatLogsGridColumns()
        End If
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        ApplyCurrentFilters()
    End Sub

    ''' <summary>
    ''' The three steps run in order, and each one stops the chain when it has no data: no pending
    ''' ids, or a blank reply.
    ''' </summary>
    Private Sub RefreshAppReadStatusFromServer()
        Dim pendingIds As List(Of Integer) = GetPendingReadStatusNotificationIds()
        If pendingIds Is Nothing OrElse pendingIds.Count = 0 Then Return

        Dim responseText As String = RequestReadStatusFromServer(pendingIds)
        If responseText.Trim() = "" Then Return

        UpdateLocalReadStatusFromResponse(responseText)
    End Sub

    ''' <summary>
    ''' Returns at most 300 distinct positive ids whose AppReadStatus is not yet the "read" text
    ''' (NULL counts as unread), newest first. Missing columns or any database error yield an empty
    ''' list.
    ''' </summary>
    Private Function GetPendingReadStatusNotificationIds() As List(Of Integer)
        Dim result As New List(Of Integer)

        Try
            Using cn As New SqlConnection(ConnectionString)
                cn.Open()

                If Not SqlColumnExists(cn, "WhatsAppMessageLogs", "ServerNotificationId") Then Return result
                If Not SqlColumnExists(cn, "WhatsAppMessageLogs", "AppReadStatus") Then Return result

                Dim sql As String =
                "SELECT DISTINCT TOP 300 ServerNotificationId FROM WhatsAppMessageLogs " &
                "WHERE ISNULL(ServerNotificationId, 0) > 0 AND ISNULL(AppReadStatus, N'لم يتم الاطلاع') <> N'تم الاطلاع' " &
                "ORDER BY ServerNotificationId DESC"

                Using cmd As New SqlCommand(sql, cn)
                    Using rd As SqlDataReader = cmd.ExecuteReader()
                        While rd.Read()
                            If Not rd.IsDBNull(0) Then
                                result.Add(Convert.ToInt32(rd(0)))
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch
        End Try

        Return result
    End Function

    Private Sub UpdateLocalReadStatusFromResponse(responseText As String)
        Dim responseMatches As MatchCollection

        Try
            If responseText Is Nothing OrElse responseText.Trim() = "" Then Return

            ' Each match is one flat JSON object with no nested braces, whose keys come in the
            ' order notificationId, isRead, readAt, with readAt quoted. For example
            ' {"notificationId":42,"isRead":true,"readAt":"…"} captures 42, true and the time
            ' text. Objects with other key orders or an unquoted null readAt are skipped.
            responseMatches = Regex.Matches(
            responseText,
            "\{[^{}]*""notificationId""\s*:\s*(\d+)[^{}]*""isRead""\s*:\s*(true|false)[^{}]*""readAt""\s*:\s*""([^""]*)""[^{}]*\}",
            RegexOptions.IgnoreCase
        )

            If responseMatches Is Nothing OrElse responseMatches.Count = 0 Then Exit Sub

            Using cn As New SqlConnection(ConnectionString)
                cn.Open()

                If Not SqlColumnExists(cn, "WhatsAppMessageLogs", "ServerNotificationId") Then Return
                If Not SqlColumnExists(cn, "WhatsAppMessageLogs", "AppReadStatus") Then Return
                If Not SqlColumnExists(cn, "WhatsAppMessageLogs", "AppReadAt") Then Return

                For Each responseMatch As Match In responseMatches
                    Dim notificationId As Integer = 0
                    ' An id that fails to parse stays 0 and is skipped by the check below.
                    Integer.TryParse(responseMatch.Groups(1).Value, notificationId)

                    Dim isReadValue As Boolean = (responseMatch.Groups(2).Value.Trim().ToLower() = "true")

                    Dim readAtText As String = responseMatch.Groups(3).Value.Trim()

                    If notificationId > 0 Then
                        If isReadValue Then
                            Dim parsedReadAt As DateTime
                            ' Tries the exact invariant "yyyy-MM-dd HH:mm:ss" first, then
                            ' current-culture parsing, and finally uses the local time now, so a
                            ' read row is always stamped.
                            If Not DateTime.TryParseExact(readAtText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, parsedReadAt) Then
                                If Not DateTime.TryParse(readAtText, parsedReadAt) Then
                                    parsedReadAt = DateTime.Now
                                End If
                            End If

                            ' The status condition keeps rows already marked read from getting a
                            ' new AppReadAt, so repeated syncs keep the first read time.
                            Dim sql As String =
                            "UPDATE WhatsAppMessageLogs SET AppReadStatus = N'تم الاطلاع', AppReadAt = @AppReadAt " &
                            "WHERE ServerNotificationId = @ServerNotificationId AND ISNULL(AppReadStatus, N'لم يتم الاطلاع') <> N'تم الاطلاع'"

                            Using cmd As New SqlCommand(sql, cn)
                                cmd.Parameters.AddWithValue("@AppReadAt", parsedReadAt)
                                cmd.Parameters.AddWithValue("@ServerNotificationId", notificationId)
                                ' All updates share one open connection. An exception ends the
                                ' loop silently, and updates already executed remain applied.
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                    End If
                Next

            End Using
        Catch
        End Try
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnSearchLogs_Click(sender As Object, e As EventArgs) Handles btnSearchLogs.Click
        If dtpFromDate.Value.Date > dtpToDate.Value.Date Then
            AppMsg.Warning("تاريخ البداية لا يمكن أن يكون أكبر من تاريخ النهاية")
            Exit Sub
        End If

        ApplyCurrentFilters()
    End Sub

    Private Sub btnClearFilters_Click(sender As Object, e As EventArgs) Handles btnClearFilters.Click
        txtSearchPhone.Text = ""

        If cmbStatusFilter.Items.Count > 0 Then
            cmbStatusFilter.SelectedIndex = 0
        End If

        ' Resets the range to the last month through today. These property changes raise the
        ' change handlers, so a debounced ApplyCurrentFilters reload may follow this immediate
        ' one.
        dtpFromDate.Value = DateTime.Today.AddMonths(-1)
        dtpToDate.Value = DateTime.Today
        If chkFilterWhatsApp IsNot Nothing Then chkFilterWhatsApp.Checked = True
        If chkFilterSMS IsNot Nothing Then chkFilterSMS.Checked = True
        If chkFilterAppNotification IsNot Nothing Then chkFilterAppNotification.Checked = True

        ' Passes False as the third argument, unlike ApplyCurrentFilters, which passes True.
        LoadMessageLogs("", "", False)
        FormatLogsGridColumns()
    End Sub

    Private Sub txtSearchPhone_TextChanged(sender As Object, e As EventArgs) Handles txtSearchPhone.TextChanged
        ' Stop then Start restarts the timer interval, so rapid typing delays the reload until
        ' input pauses.
        tmrLiveSearch.Stop()
        tmrLiveSearch.Start()
    End Sub

    Private Sub tmrLiveSearch_Tick(sender As Object, e As EventArgs) Handles tmrLiveSearch.Tick
        ' Stopping first makes each restart produce a single reload rather than a repeating one.
        tmrLiveSearch.Stop()
        ApplyCurrentFilters()
    End Sub

    Private Sub cmbStatusFilter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbStatusFilter.SelectedIndexChanged
        tmrLiveSearch.Stop()
        tmrLiveSearch.Start()
    End Sub

    Private Sub dtpFromDate_ValueChanged(sender As Object, e As EventArgs) Handles dtpFromDate.ValueChanged
        tmrLiveSearch.Stop()
        tmrLiveSearch.Start()
    End Sub

    Private Sub dtpToDate_ValueChanged(sender As Object, e As EventArgs) Handles dtpToDate.ValueChanged
        tmrLiveSearch.Stop()
        tmrLiveSearch.Start()
    End Sub

    Private Sub RestoreHostFormFocus()
        Try
            Dim hostForm As Form = Me.FindForm()
            If hostForm Is Nothing Then Exit Sub
            ' A minimized form ignores activation, so it is restored before being shown and
            ' activated.
            If hostForm.WindowState = FormWindowState.Minimized Then
                hostForm.WindowState = FormWindowState.Normal
            End If
            hostForm.Show()
            hostForm.BringToFront()
            hostForm.Activate()
            ' Processes pending window messages so the activation takes effect before the caller
            ' continues. Any failure is ignored.
            Application.DoEvents()
        Catch
        End Try
    End Sub

End Class
