' Sends locally stored student contacts to a remote platform over HTTP and records the server's
' student IDs back in the local SQL Server table. It also builds the clickable feature tiles and a
' styled result popup. SyncSelectedStudents collects the checked grid rows and passes each one to
' SyncOneStudentToServer, which reads grade, class and school details from the database, builds a
' JSON body with JsonEscape, posts it, and reads studentId with ExtractJsonInt. A positive ID goes
' to UpdateLocalStudentSyncStatus, which gives that server ID to exactly one contact.
' LoadStudentsSyncGrid puts each ContactID in the row Tag, and the sync later reads it back from
' there. CreateFeatureTile gives every control in a tile the same action name, which
' AttendanceTile_Click uses to pick a handler.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ' ==========================================
    ' ميزة جديدة: مزامنة حقيقية مع المنصة
    ' ==========================================
    Private Sub SyncSelectedStudents()
        ' Any exception ends the whole batch, including one rethrown by
        ' UpdateLocalStudentSyncStatus. Rows after the failing one are not processed, and the grid
        ' reload at the end is skipped.
        Try
            If dgvStudentsSync Is Nothing Then Return

            ' The selection is gathered in its own pass so that an empty selection is rejected
            ' before any database or network work starts.
            Dim selectedRows As New List(Of DataGridViewRow)()

            For Each row As DataGridViewRow In dgvStudentsSync.Rows
                Dim isSelected As Boolean = False

                If row.Cells("colSelect").Value IsNot Nothing Then
                    ' The check is read through its string form, so both a Boolean True and the
                    ' text "True" count. A value that cannot be parsed leaves isSelected False.
                    Boolean.TryParse(row.Cells("colSelect").Value.ToString(), isSelected)
                End If

                If isSelected Then
                    selectedRows.Add(row)
                End If
            Next

            If selectedRows.Count = 0 Then
                AppMsg.Warning("فضلاً اختر طالباً واحداً على الأقل للمزامنة")
                Return
            End If

            Dim syncedCount As Integer = 0
            Dim failedCount As Integer = 0
            Dim skippedCount As Integer = 0

            For Each row As DataGridViewRow In selectedRows
                ' The Tag holds the ContactID set by LoadStudentsSyncGrid. A missing Tag converts
                ' to 0, and UpdateLocalStudentSyncStatus ignores 0.
                Dim contactId As Integer = Convert.ToInt32(row.Tag)
                Dim nationalId As String = (If(row.Cells("NationalID").Value, "")).ToString().Trim()
                Dim studentName As String = (If(row.Cells("StudentName").Value, "")).ToString()
                Dim parentMobile As String = (If(row.Cells("MobileNumber").Value, "")).ToString()

                ' A row without a national ID is marked amber, unchecked and counted as skipped.
                ' It is never sent to the server.
                If String.IsNullOrWhiteSpace(nationalId) Then
                    row.Cells("SyncStatus").Value = "●"
                    row.Cells("SyncStatus").Style.ForeColor = Color.FromArgb(245, 166, 35)
                    row.Cells("colSelect").Value = False
                    skippedCount += 1
                    Continue For
                End If

                ' This returns the server's studentId, or 0 on any error. Because showError keeps
                ' its default of True, each failing row also shows its own message box before the
                ' summary.
                Dim serverStudentId As Integer = SyncOneStudentToServer(nationalId, studentName, parentMobile)

                ' A successful row gets a green dot and is unchecked. A failed row gets a red dot
                ' and stays checked, so running the sync again on the same selection retries it.
                If serverStudentId > 0 Then
                    UpdateLocalStudentSyncStatus(contactId, serverStudentId)

                    row.Cells("SyncStatus").Value = "●"
                    row.Cells("SyncStatus").Style.ForeColor = Color.FromArgb(0, 150, 90)
                    row.Cells("colSelect").Value = False
                    syncedCount += 1
                Else
                    row.Cells("SyncStatus").Value = "●"
                    row.Cells("SyncStatus").Style.ForeColor = Color.FromArgb(220, 70, 70)
                    failedCount += 1
                End If
            Next

            ' The summary depends on the three counts. Synced 3, failed 0, skipped 1 gives a
            ' success message with a skipped line. 0/0/2 gives the "nothing syncable" warning. 0
            ' synced with 2 failed gives an error. 2 synced with 1 failed gives the partial
            ' warning. A 0/0/0 result cannot reach this point, because the selection was not
            ' empty.
            If failedCount = 0 AndAlso syncedCount > 0 Then
                Dim successText As String = "تمت المزامنة بنجاح" & vbCrLf &
                                            "الناجحة: " & syncedCount.ToString()

                If skippedCount > 0 Then
                    successText &= vbCrLf & "تم التجاوز لعدم وجود سجل مدني: " & skippedCount.ToString()
                End If

                AppMsg.Success(successText)

            ElseIf syncedCount = 0 AndAlso failedCount = 0 AndAlso skippedCount > 0 Then
                AppMsg.Warning("لا يوجد طالب قابل للمزامنة" & vbCrLf &
                                "تم التجاوز لعدم وجود سجل مدني: " & skippedCount.ToString())

            ElseIf syncedCount = 0 Then
                AppMsg.Error("لم تتم مزامنة أي طالب" & vbCrLf &
                             "الفاشلة: " & failedCount.ToString())

            Else
                Dim warningText As String = "تمت المزامنة جزئياً" & vbCrLf &
                                            "الناجحة: " & syncedCount.ToString() & vbCrLf &
                                            "الفاشلة: " & failedCount.ToString()

                If skippedCount > 0 Then
                    warningText &= vbCrLf & "تم التجاوز لعدم وجود سجل مدني: " & skippedCount.ToString()
                End If

                AppMsg.Warning(warningText)
            End If
            ' The reload rebuilds every row from the database, so dot colours then show only the
            ' stored IsSynced. The amber and red marks set above are replaced.
            LoadStudentsSyncGrid(txtStudentsSyncSearch.Text)

        Catch ex As Exception
            AppMsg.Error("فشل تنفيذ المزامنة: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the border colour from the counts: green when nothing failed and something synced, red
    ''' when nothing synced, orange otherwise. For example, (0, 0) is red because the syncedCount =
    ''' 0 branch is checked before the else.
    ''' </summary>
    Private Sub ShowSyncResultMessage(syncedCount As Integer, failedCount As Integer)
        Dim bodyText As String = "الناجحة: " & syncedCount.ToString() & "   |   الفاشلة: " & failedCount.ToString()

        Dim borderColor As Color
        If failedCount = 0 AndAlso syncedCount > 0 Then
            borderColor = Color.FromArgb(0, 150, 90)
        ElseIf syncedCount = 0 Then
            borderColor = Color.FromArgb(220, 70, 70)
        Else
            borderColor = Color.FromArgb(245, 124, 0)
        End If

        ShowStyledSyncMessage("المزامنة", bodyText, borderColor)
    End Sub

    ''' <summary>
    ''' Error popups always use the red border with a fixed title.
    ''' </summary>
    Private Sub ShowSyncErrorMessage(messageText As String)
        ShowStyledSyncMessage("مزامنة الطلاب", messageText, Color.FromArgb(220, 70, 70))
    End Sub

    Private Sub ShowStyledSyncMessage(titleText As String, bodyText As String, borderColor As Color)
        ' The modal dialog is built entirely in code. It has no control box, so it can only be
        ' closed with the OK button or Enter.
        Dim popup As New Form()
        popup.Text = titleText
        popup.Size = New Size(410, 190)
        popup.StartPosition = FormStartPosition.CenterParent
        popup.FormBorderStyle = FormBorderStyle.FixedDialog
        popup.MaximizeBox = False
        popup.MinimizeBox = False
        popup.ControlBox = False
        popup.RightToLeft = RightToLeft.Yes
        ' Text is right-to-left, but RightToLeftLayout is off. The pixel positions below therefore
        ' still count from the left edge.
        popup.RightToLeftLayout = False
        popup.BackColor = Color.White
        popup.ShowInTaskbar = False

        Dim rightBorder As New Panel()
        rightBorder.Width = 8
        ' The strip is sized from ClientSize after Size has been set, and is anchored top, bottom
        ' and right so it stays on the right edge.
        rightBorder.Height = popup.ClientSize.Height
        rightBorder.Location = New Point(popup.ClientSize.Width - rightBorder.Width, 0)
        rightBorder.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        rightBorder.BackColor = borderColor

        Dim lblTitle As New Label()
        lblTitle.Text = titleText
        lblTitle.Font = New Font("Cairo", 14, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(35, 45, 65)
        lblTitle.TextAlign = ContentAlignment.MiddleRight
        lblTitle.RightToLeft = RightToLeft.No
        lblTitle.Location = New Point(25, 20)
        lblTitle.Size = New Size(350, 34)

        Dim lblBody As New Label()
        lblBody.Text = bodyText
        lblBody.Font = New Font("Cairo", 9, FontStyle.Regular)
        lblBody.ForeColor = Color.FromArgb(85, 90, 100)
        lblBody.TextAlign = ContentAlignment.MiddleRight
        lblBody.RightToLeft = RightToLeft.No
        lblBody.Location = New Point(25, 58)
        lblBody.Size = New Size(350, 32)

        Dim btnOk As New Button()
        btnOk.Text = "موافق"
        btnOk.Font = New Font("Cairo", 10, FontStyle.Bold)
        btnOk.Size = New Size(115, 36)
        btnOk.Location = New Point(145, 100)
        btnOk.BackColor = borderColor
        btnOk.ForeColor = Color.White
        btnOk.FlatStyle = FlatStyle.Flat
        btnOk.FlatAppearance.BorderSize = 0
        ' With DialogResult set and AcceptButton assigned below, both a click and Enter close
        ' ShowDialog with OK.
        btnOk.DialogResult = DialogResult.OK

        popup.Controls.Add(rightBorder)
        popup.Controls.Add(lblTitle)
        popup.Controls.Add(lblBody)
        popup.Controls.Add(btnOk)

        popup.AcceptButton = btnOk
        Try
            popup.ShowDialog(Me)
        Finally
            popup.Dispose()
            lblTitle.Font.Dispose()
            lblBody.Font.Dispose()
            btnOk.Font.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the server's positive student ID, or 0 on any failure. showError decides whether a
    ''' failure also shows a message box; the Excel import passes False to stay silent.
    ''' </summary>
    Private Function SyncOneStudentToServer(nationalId As String, studentName As String, parentMobile As String, Optional showError As Boolean = True) As Integer
        Try
            Dim gradeName As String = ""
            Dim className As String = ""
            ' This default school name is sent when SchoolInfo has no row or has an empty
            ' SchoolName.
            Dim schoolName As String = "منصة DRAVOVO"
            Dim schoolCode As String = ""
            Dim schoolPhone As String = ""
            Dim schoolMobile As String = ""
            Dim schoolMapUrl As String = ""

            Using con As New SqlConnection(ConnectionString)
                con.Open()

                ' Grade and class come from a contact with the same national ID. If no contact
                ' matches, both stay empty strings in the payload.
                Dim qContact As String =
"SELECT TOP 1
    ISNULL(GradeName, N'') AS GradeName,
    ISNULL(ClassName, N'') AS ClassName
FROM WhatsAppContacts
WHERE ISNULL(NationalID, N'') = @NationalID"

                Using cmd As New SqlCommand(qContact, con)
                    cmd.Parameters.AddWithValue("@NationalID", nationalId)

                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        If dr.Read() Then
                            gradeName = dr("GradeName").ToString().Trim()
                            className = dr("ClassName").ToString().Trim()
                        End If
                    End Using
                End Using

                ' The school details come from the SchoolInfo row with the highest SchoolID.
                Dim qSchool As String =
"SELECT TOP 1
    ISNULL(SchoolCode, N'') AS SchoolCode,
    ISNULL(SchoolName, N'') AS SchoolName,
    ISNULL(SchoolPhone, N'') AS SchoolPhone,
    ISNULL(SchoolMobile, N'') AS SchoolMobile,
    ISNULL(SchoolMapUrl, N'') AS SchoolMapUrl
FROM SchoolInfo
ORDER BY SchoolID DESC"

                Using cmdSchool As New SqlCommand(qSchool, con)
                    Using dr As SqlDataReader = cmdSchool.ExecuteReader()
                        If dr.Read() Then
                            schoolCode = dr("SchoolCode").ToString().Trim()

                            ' A blank name in the table keeps the default set above rather than
                            ' sending an empty schoolName.
                            If dr("SchoolName").ToString().Trim() <> "" Then
                                schoolName = dr("SchoolName").ToString().Trim()
                            End If

                            schoolPhone = dr("SchoolPhone").ToString().Trim()
                            schoolMobile = dr("SchoolMobile").ToString().Trim()
                            schoolMapUrl = dr("SchoolMapUrl").ToString().Trim()
                        End If
                    End Using
                End Using

            End Using

            Dim apiUrl As String = "https://api.dravovo.example/api/sync-student-from-platform"
            ' Chr(34) is the double quote, used to build the JSON keys and values by
            ' concatenation.
            Dim q As String = Chr(34)

            ' Every one of the ten fields is sent as a quoted JSON string after escaping. For
            ' example, a name containing a quote character is sent as \" inside the string.
            Dim json As String =
"{" &
q & "nationalId" & q & ":" & q & JsonEscape(nationalId) & q & "," &
q & "studentName" & q & ":" & q & JsonEscape(studentName) & q & "," &
q & "parentMobile" & q & ":" & q & JsonEscape(parentMobile) & q & "," &
q & "schoolName" & q & ":" & q & JsonEscape(schoolName) & q & "," &
q & "schoolCode" & q & ":" & q & JsonEscape(schoolCode) & q & "," &
q & "gradeName" & q & ":" & q & JsonEscape(gradeName) & q & "," &
q & "className" & q & ":" & q & JsonEscape(className) & q & "," &
q & "schoolPhone" & q & ":" & q & JsonEscape(schoolPhone) & q & "," &
q & "schoolMobile" & q & ":" & q & JsonEscape(schoolMobile) & q & "," &
q & "schoolMapUrl" & q & ":" & q & JsonEscape(schoolMapUrl) & q &
"}"

            Dim request As System.Net.HttpWebRequest =
                CType(System.Net.WebRequest.Create(apiUrl), System.Net.HttpWebRequest)

            request.Method = "POST"
            request.ContentType = "application/json; charset=utf-8"
            ' The timeout is 15000 ms, which is 15 seconds. It applies to getting the request
            ' stream and the response; a timeout throws and is caught below, returning 0.
            request.Timeout = 15000

            ' ContentLength must be the UTF-8 byte count, not the character count. Arabic letters
            ' take two bytes each, so a 3-letter name adds 6 bytes.
            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(json)

            request.ContentLength = data.Length

            Using stream As System.IO.Stream = request.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using

            ' On a non-success HTTP status, GetResponse throws a WebException. It lands in the
            ' Catch and the method returns 0.
            Using response As System.Net.HttpWebResponse =
                CType(request.GetResponse(), System.Net.HttpWebResponse)

                Using reader As New System.IO.StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8)
                    Dim responseText As String = reader.ReadToEnd()
                    ' If the body has no studentId, or its value does not start with a digit, 0
                    ' comes back and callers treat it as a failure.
                    Return ExtractJsonInt(responseText, "studentId")
                End Using
            End Using

        Catch ex As Exception
            If showError Then
                MessageBox.Show(
                    "فشل مزامنة الطالب: " & ex.Message,
                    "مزامنة الطلاب",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
            End If

            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Runs the same server sync for an imported row, with no message boxes. Returns True only when
    ''' the server gave a positive ID and an active local contact was found and updated.
    ''' </summary>
    Public Function SyncImportedStudentFromExcel(
    nationalId As String,
    studentName As String,
    parentMobile As String) As Boolean

        Try
            Dim serverStudentId As Integer = SyncOneStudentToServer(
            nationalId,
            studentName,
            parentMobile,
            False)

            If serverStudentId <= 0 Then
                Return False
            End If

            Dim localContactId As Integer = 0

            Using con As New SqlConnection(ConnectionString)
                con.Open()

                ' Matches on national ID when one is given, or on exact full name plus phone. The
                ' newest ContactID wins. With an empty national ID the first clause is always
                ' false, so only the name and phone pair can match.
                Dim q As String =
"SELECT TOP 1 ContactID
FROM WhatsAppContacts
WHERE ISNULL(IsActive, 1) = 1
  AND (
      (ISNULL(@NationalID, N'') <> N''
       AND ISNULL(NationalID, N'') = @NationalID)
      OR 
      (ISNULL(FullName, N'') = @FullName
       AND ISNULL(PhoneNumber, N'') = @PhoneNumber)
  )
ORDER BY ContactID DESC"

                Using cmd As New SqlCommand(q, con)
                    cmd.Parameters.AddWithValue("@NationalID", (If(nationalId, "")).Trim())
                    cmd.Parameters.AddWithValue("@FullName", (If(studentName, "")).Trim())
                    cmd.Parameters.AddWithValue("@PhoneNumber", (If(parentMobile, "")).Trim())

                    Dim oContactId As Object = cmd.ExecuteScalar()

                    ' ExecuteScalar returns Nothing when no row matches, so localContactId stays 0
                    ' and the method returns False.
                    If oContactId IsNot Nothing AndAlso oContactId IsNot DBNull.Value Then
                        localContactId = Convert.ToInt32(oContactId)
                    End If
                End Using
            End Using

            If localContactId <= 0 Then
                Return False
            End If

            UpdateLocalStudentSyncStatus(localContactId, serverStudentId)

            Return True

        Catch
            Return False
        End Try

    End Function

    Private Function NormalizeGoogleMapUrl(mapUrl As String) As String
        If String.IsNullOrWhiteSpace(mapUrl) Then Return ""
        mapUrl = mapUrl.Trim()

        Try
            Dim atIndex As Integer = mapUrl.IndexOf("@")

            If atIndex >= 0 Then
                Dim coordsText As String = mapUrl.Substring(atIndex + 1)
                Dim parts = coordsText.Split(","c)

                If parts.Length >= 2 Then
                    Dim lat As String = parts(0).Trim()
                    Dim lon As String = parts(1).Trim()
                    ' Only the first two comma parts after the first "@" are used. Any zoom or
                    ' extra segments are dropped.
                    Return "https://www.google.com/maps/search/?api=1&query=" & lat & "," & lon
                End If
            End If

            If mapUrl.Contains("google.com/maps/search") Then
                Return mapUrl
            End If

            If mapUrl.StartsWith("geo:", StringComparison.OrdinalIgnoreCase) Then
                Return mapUrl
            End If

            Return mapUrl
        Catch
            Return mapUrl
        End Try
    End Function

    ''' <summary>
    ''' Keeps each server ID on at most one local contact. It clears the ID from every other
    ''' contact, then sets it on this one, in a single transaction. A non-positive contact or server
    ''' ID does nothing.
    ''' </summary>
    Private Sub UpdateLocalStudentSyncStatus(contactId As Integer, serverStudentId As Integer)
        If contactId <= 0 OrElse serverStudentId <= 0 Then Return

        Using con As New SqlConnection(ConnectionString)
            con.Open()

            Using tran As SqlTransaction = con.BeginTransaction()
                Try
                    ' The reset runs first so two contacts never end up sharing an ID. For
                    ' example, if contact 5 holds server ID 900 and contact 8 is synced to 900,
                    ' contact 5 loses it and contact 8 gets it.
                    Dim qReset As String =
"UPDATE dbo.WhatsAppContacts
SET ServerStudentId = NULL,
    IsSynced = 0,
    LastSyncAt = NULL
WHERE ContactID <> @ContactID
  AND ServerStudentId = @ServerStudentId;"

                    Using cmdReset As New SqlCommand(qReset, con, tran)
                        cmdReset.Parameters.AddWithValue("@ContactID", contactId)
                        cmdReset.Parameters.AddWithValue("@ServerStudentId", serverStudentId)
                        cmdReset.ExecuteNonQuery()
                    End Using

                    Dim qUpdate As String =
"UPDATE dbo.WhatsAppContacts
SET ServerStudentId = @ServerStudentId,
    IsSynced = 1,
    LastSyncAt = GETDATE()
WHERE ContactID = @ContactID;"

                    Using cmdUpdate As New SqlCommand(qUpdate, con, tran)
                        cmdUpdate.Parameters.AddWithValue("@ServerStudentId", serverStudentId)
                        cmdUpdate.Parameters.AddWithValue("@ContactID", contactId)

                        ' Exactly one row must change. If the ContactID does not exist, the
                        ' exception rolls back the reset as well, so other contacts keep their
                        ' IDs.
                        If cmdUpdate.ExecuteNonQuery() <> 1 Then
                            Throw New Exception("تعذر تحديث حالة مزامنة الطالب المحلي.")
                        End If
                    End Using

                    tran.Commit()

                Catch
                    ' Rollback errors are swallowed so the bare Throw can rethrow the original
                    ' exception to the caller.
                    Try
                        tran.Rollback()
                    Catch
                    End Try
                    Throw
                End Try
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Backslashes are escaped first; otherwise the backslashes added for quotes would be doubled
    ''' again. CRLF is replaced before a lone CR or LF, so one Windows line break becomes a single
    ''' \n rather than two. Nothing becomes an empty string.
    ''' </summary>
    Private Function JsonEscape(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("\", "\\") _
                    .Replace("""", "\""") _
                    .Replace(vbCrLf, "\n") _
                    .Replace(vbCr, "\n") _
                    .Replace(vbLf, "\n")
    End Function

    ''' <summary>
    ''' Finds the first quoted key, the next colon after it, skips whitespace, then collects
    ''' consecutive digits. For example, {"ok":true,"studentId": 42} gives "42", which becomes 42.
    ''' </summary>
    Private Function ExtractJsonInt(json As String, fieldName As String) As Integer
        Try
            Dim q As String = Chr(34)
            Dim key As String = q & fieldName & q

            Dim keyPos As Integer = json.IndexOf(key)
            If keyPos < 0 Then Return 0

            Dim colonPos As Integer = json.IndexOf(":", keyPos)
            If colonPos < 0 Then Return 0

            Dim pos As Integer = colonPos + 1

            While pos < json.Length AndAlso Char.IsWhiteSpace(json.Chars(pos))
                pos += 1
            End While

            Dim numberText As String = ""

            ' Only plain digits are collected. A quoted value such as "42" or a negative number
            ' starts with a non-digit and yields 0.
            While pos < json.Length AndAlso Char.IsDigit(json.Chars(pos))
                numberText &= json.Chars(pos)
                pos += 1
            End While

            If numberText = "" Then Return 0

            ' A digit run too large for Int32 makes Convert throw. The Catch then returns 0.
            Return Convert.ToInt32(numberText)

        Catch
            Return 0
        End Try
    End Function


    ' ==========================================
    ' ميزة جديدة: AddClickHandlerToAllControls
    ' ==========================================
    Private Sub AddClickHandlerToAllControls(parent As Control, handler As EventHandler)
        ' Attaches the handler to the control and, recursively, to every descendant, so clicks on
        ' nested labels also trigger it. Calling this twice on the same tree attaches the handler
        ' twice.
        AddHandler parent.Click, handler
        For Each child As Control In parent.Controls
            AddClickHandlerToAllControls(child, handler)
        Next
    End Sub

    ' ==========================================
    ' ميزة جديدة: CreateFeatureTile
    ' ==========================================
    Private Function CreateFeatureTile(title As String, subTitle As String, tileColor As Color, actionName As String) As Panel
        ' إنشاء البانل الخارجي
        Dim tile As New Panel() With {
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .Cursor = Cursors.Hand,
            .Tag = actionName
        }

        ' إنشاء الشريط اللوني على اليمين
        Dim colorStrip As New Panel()
        ' Width 8 with Dock Right keeps the coloured strip on the right edge whatever size the
        ' tile is given.
        colorStrip.Width = 8
        colorStrip.Dock = DockStyle.Right
        colorStrip.BackColor = tileColor
        colorStrip.Cursor = Cursors.Hand
        ' Every control in the tile carries the same Tag. AttendanceTile_Click can then read the
        ' action from whichever control was clicked.
        colorStrip.Tag = actionName

        ' إنشاء العنوان
        Dim lblTitle As New Label()
        lblTitle.Text = title
        lblTitle.AutoSize = False
        lblTitle.Left = 15
        lblTitle.Top = 18
        lblTitle.Width = 200
        lblTitle.Height = 32
        lblTitle.Font = New Font("Cairo", 13, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(35, 45, 65)
        lblTitle.TextAlign = ContentAlignment.MiddleRight
        lblTitle.Cursor = Cursors.Hand
        lblTitle.Tag = actionName

        ' إنشاء العنوان الفرعي
        Dim lblSubTitle As New Label()
        lblSubTitle.Text = subTitle
        lblSubTitle.AutoSize = False
        lblSubTitle.Left = 15
        lblSubTitle.Top = 52
        lblSubTitle.Width = 200
        lblSubTitle.Height = 32
        lblSubTitle.Font = New Font("Cairo", 9, FontStyle.Regular)
        lblSubTitle.ForeColor = Color.FromArgb(120, 130, 145)
        lblSubTitle.TextAlign = ContentAlignment.MiddleRight
        lblSubTitle.Cursor = Cursors.Hand
        lblSubTitle.Tag = actionName

        tile.Controls.Add(lblSubTitle)
        tile.Controls.Add(lblTitle)
        tile.Controls.Add(colorStrip)

        ' Each child gets its own Click handler because a click on a Label or inner Panel does not
        ' reach the parent Panel's Click event.
        AddHandler tile.Click, AddressOf AttendanceTile_Click
        AddHandler lblTitle.Click, AddressOf AttendanceTile_Click
        AddHandler lblSubTitle.Click, AddressOf AttendanceTile_Click
        AddHandler colorStrip.Click, AddressOf AttendanceTile_Click

        ' Enter and Leave are wired on each child as well. GetAttendanceTilePanel then maps a
        ' label back to its tile, so moving the mouse onto a label still highlights the tile.
        AddHandler tile.MouseEnter, AddressOf AttendanceTile_MouseEnter
        AddHandler tile.MouseLeave, AddressOf AttendanceTile_MouseLeave
        AddHandler lblTitle.MouseEnter, AddressOf AttendanceTile_MouseEnter
        AddHandler lblTitle.MouseLeave, AddressOf AttendanceTile_MouseLeave
        AddHandler lblSubTitle.MouseEnter, AddressOf AttendanceTile_MouseEnter
        AddHandler lblSubTitle.MouseLeave, AddressOf AttendanceTile_MouseLeave
        AddHandler colorStrip.MouseEnter, AddressOf AttendanceTile_MouseEnter
        AddHandler colorStrip.MouseLeave, AddressOf AttendanceTile_MouseLeave

        Return tile
    End Function

    ''' <summary>
    ''' The action name comes from the sender's Tag. An empty or unrecognised name matches no case
    ''' and does nothing. The button handlers are called with a Nothing sender.
    ''' </summary>
    Private Sub AttendanceTile_Click(sender As Object, e As EventArgs)
        Dim actionName As String = ""
        If TypeOf sender Is Panel Then
            actionName = CType(sender, Panel).Tag.ToString()
        ElseIf TypeOf sender Is Label Then
            actionName = CType(sender, Label).Tag.ToString()
        End If
        Select Case actionName
            Case "ADD_FINGER"
                btnAddFingerprint_Click(Nothing, EventArgs.Empty)
            Case "DEVICES"
                btnFingerprintDevices_Click(Nothing, EventArgs.Empty)
            Case "PULL_LOGS"
                btnPullAttendanceLogs_Click(Nothing, EventArgs.Empty)
            Case "REPORT"
                btnAttendanceReport_Click(Nothing, EventArgs.Empty)
            Case "SHIFT_SETTINGS"
                btnShiftSettings_Click(Nothing, EventArgs.Empty)
        End Select
    End Sub

    Private Sub AttendanceTile_MouseEnter(sender As Object, e As EventArgs)
        Dim tilePanel As Panel = GetAttendanceTilePanel(sender)
        If tilePanel IsNot Nothing Then tilePanel.BackColor = Color.FromArgb(248, 251, 255)
    End Sub

    ''' <summary>
    ''' A Panel with a Tag is returned as is, an untagged Panel returns its parent Panel, and a
    ''' Label returns its parent Panel. Anything else gives Nothing, and the callers then skip the
    ''' colour change.
    ''' </summary>
    Private Function GetAttendanceTilePanel(sender As Object) As Panel
        If sender Is Nothing Then Return Nothing
        If TypeOf sender Is Panel Then
            Dim pnl As Panel = CType(sender, Panel)
            If pnl.Tag IsNot Nothing Then Return pnl
            If TypeOf pnl.Parent Is Panel Then Return CType(pnl.Parent, Panel)
        End If
        If TypeOf sender Is Label Then
            Dim lbl As Label = CType(sender, Label)
            If TypeOf lbl.Parent Is Panel Then Return CType(lbl.Parent, Panel)
        End If
        Return Nothing
    End Function

    Private Sub AttendanceTile_MouseLeave(sender As Object, e As EventArgs)
        Dim tilePanel As Panel = GetAttendanceTilePanel(sender)
        If tilePanel IsNot Nothing Then tilePanel.BackColor = Color.White
    End Sub

    ' ==========================================
    ' ميزة جديدة: LoadTotalStudents
    ' ==========================================
    Private Sub LoadTotalStudents()
        ' Counts contacts whose IsActive is exactly 1; rows with a NULL IsActive are not counted.
        ' Any error is ignored silently.
        Try
            Dim count As Integer = 0

            Using con As New SqlConnection(ConnectionString)
                con.Open()

                Dim q As String = "SELECT COUNT(*) FROM WhatsAppContacts WHERE IsActive = 1"

                Using cmd As New SqlCommand(q, con)
                    count = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clears and refills the sync grid from active contacts, where a NULL IsActive counts as
    ''' active, filtered by the search text.
    ''' </summary>
    Private Sub LoadStudentsSyncGrid(Optional searchText As String = "")
        Try
            If dgvStudentsSync Is Nothing Then Return

            dgvStudentsSync.Rows.Clear()

            Dim q As String = searchText.Trim()
            ' The search box's placeholder text is treated as an empty search, so a box that still
            ' shows the hint lists every student.
            If q = "بحث برقم الهوية أو جوال ولي الأمر" Then q = ""

            Using con As New SqlConnection(ConnectionString)
                con.Open()

                ' @q = '' returns all active contacts. Otherwise the text must appear in national
                ' ID, phone or name. For example, "055" becomes the pattern %055%.
                Dim sql As String =
                    "SELECT ContactID, " &
                    "       ISNULL(NationalID, '') AS NationalID, " &
                    "       ISNULL(FullName, '') AS StudentName, " &
                    "       ISNULL(PhoneNumber, '') AS MobileNumber, " &
                    "       ISNULL(IsSynced, 0) AS IsSynced " &
                    "FROM WhatsAppContacts " &
                    "WHERE ISNULL(IsActive, 1) = 1 " &
                    "  AND (   @q = '' " &
                    "       OR ISNULL(NationalID, '') LIKE @search " &
                    "       OR ISNULL(PhoneNumber, '') LIKE @search " &
                    "       OR ISNULL(FullName, '') LIKE @search ) " &
                    "ORDER BY FullName"

                Using cmd As New SqlCommand(sql, con)
                    cmd.Parameters.AddWithValue("@q", q)
                    cmd.Parameters.AddWithValue("@search", "%" & q & "%")

                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        Do While dr.Read()
                            Dim isSynced As Boolean = Convert.ToBoolean(dr("IsSynced"))

                            ' The values follow the grid's column order: the unchecked select box,
                            ' national ID, name, mobile, and the status dot.
                            Dim idx As Integer = dgvStudentsSync.Rows.Add(
                            False,
                            dr("NationalID").ToString(),
                            dr("StudentName").ToString(),
                            dr("MobileNumber").ToString(),
                            "●")

                            ' The ContactID is kept in the row Tag. SyncSelectedStudents reads it
                            ' back to update the right local contact.
                            dgvStudentsSync.Rows(idx).Tag = dr("ContactID")

                            If isSynced Then
                                ' The dot is green when IsSynced is set and red otherwise. A NULL
                                ' IsSynced counts as not synced because of the ISNULL in the
                                ' query.
                                dgvStudentsSync.Rows(idx).Cells("SyncStatus").Style.ForeColor = Color.FromArgb(0, 150, 90)
                            Else
                                dgvStudentsSync.Rows(idx).Cells("SyncStatus").Style.ForeColor = Color.FromArgb(220, 70, 70)
                            End If

                            dgvStudentsSync.Rows(idx).Cells("SyncStatus").Style.Font = New Font("Cairo", 11, FontStyle.Bold)
                            dgvStudentsSync.Rows(idx).Cells("SyncStatus").Style.Alignment = DataGridViewContentAlignment.MiddleCenter

                            dgvStudentsSync.Rows(idx).DefaultCellStyle.SelectionBackColor = Color.FromArgb(225, 240, 255)
                            dgvStudentsSync.Rows(idx).DefaultCellStyle.SelectionForeColor = Color.FromArgb(35, 45, 65)
                        Loop
                    End Using
                End Using
            End Using

        Catch ex As Exception
            MessageBox.Show("فشل تحميل الطلاب: " & ex.Message, "مزامنة الطلاب", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
