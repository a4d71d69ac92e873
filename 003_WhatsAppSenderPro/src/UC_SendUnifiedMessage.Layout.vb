Imports System.Drawing.Drawing2D

Partial Public Class UC_SendUnifiedMessage
    Inherits UserControl

    ' The general message variables offered in cmbMessageVariable (UC_SendUnifiedMessage.2.vb).
    Private Shared ReadOnly GeneralVariableTokens As String() = {
        "{اسم_الطالب}", "{الاسم_الأول}", "{الاسم_الأول_والثاني}", "{الاسم_الأول_والعائلة}", "{رقم_الهوية}", "{الصف}",
        "{الفصل}", "{جوال_ولي_الأمر}", "{اسم_المدرسة}", "{اليوم}", "{التاريخ}", "{الوقت}"}

    ''' <summary>
    ''' The control holds no timers of its own; the screen calls this before it is closed.
    ''' </summary>
    Public Sub StopAllTimers()
    End Sub

#Region "Message variables"

    ''' <summary>
    ''' Replaces the general variables for one student, in the same way ReplaceAttendanceVariables
    ''' does for attendance notices. Date, day and time are those of the moment of sending.
    ''' </summary>
    Private Function ApplyMessageVariables(templateText As String, student As SelectedStudentInfo) As String
        ' A Nothing template becomes "". Without a student, the template comes back with its
        ' tokens left in place.
        Dim text As String = If(templateText, "")
        If student Is Nothing Then Return text

        ' Read once, so the day, date and time in one message all describe the same moment.
        Dim now As DateTime = DateTime.Now
        ' Splitting on spaces with empty entries removed keeps double spaces from producing empty
        ' names. For example, "Ali Hasan Omar" gives first "Ali", first two "Ali Hasan" and first
        ' with family "Ali Omar". A single name fills all three with that name, and an empty name
        ' fills them with "".
        Dim names As String() = If(student.StudentName, "").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim firstName As String = If(names.Length > 0, names(0), "")
        Dim firstTwo As String = String.Join(" ", names.Take(2))
        Dim firstAndFamily As String = If(names.Length > 1, firstName & " " & names(names.Length - 1), firstName)

        text = text.Replace("{اسم_الطالب}", If(student.StudentName, ""))
        text = text.Replace("{الاسم_الأول_والثاني}", firstTwo)
        text = text.Replace("{الاسم_الأول_والعائلة}", firstAndFamily)
        text = text.Replace("{الاسم_الأول}", firstName)
        text = text.Replace("{رقم_الهوية}", If(student.NationalID, ""))
        text = text.Replace("{الصف}", If(student.GradeName, ""))
        text = text.Replace("{الفصل}", If(student.ClassName, ""))
        text = text.Replace("{جوال_ولي_الأمر}", If(student.MobileNumber, ""))
        text = text.Replace("{اسم_المدرسة}", If(student.SchoolName, ""))
        ' Only the day name is fixed to ar-SA. The date and time patterns take their separators
        ' and AM/PM designators from the current culture.
        text = text.Replace("{اليوم}", now.ToString("dddd", New Globalization.CultureInfo("ar-SA")))
        text = text.Replace("{التاريخ}", now.ToString("yyyy/MM/dd"))
        text = text.Replace("{الوقت}", now.ToString("hh:mm tt"))
        Return text
    End Function

    ''' <summary>
    ''' Returns True as soon as any one of the twelve tokens in GeneralVariableTokens occurs in the
    ''' text. Nothing or "" gives False.
    ''' </summary>
    Private Function ContainsGeneralVariables(text As String) As Boolean
        If String.IsNullOrEmpty(text) Then Return False
        Return GeneralVariableTokens.Any(Function(token) text.Contains(token))
    End Function

    ''' <summary>
    ''' The name given by the attendance workflow, else the newest SchoolInfo row's name.
    ''' </summary>
    Private Function GetUnifiedSendSchoolName() As String
        ' A name that is empty or whitespace falls through to the SchoolInfo lookup.
        If Not String.IsNullOrWhiteSpace(attendanceSchoolName) Then Return attendanceSchoolName
        Return New StudentPermitsRepository().GetSchoolName()
    End Function

#End Region

#Region "Message editor handlers"

    Private Sub MessagePreviewInputChanged(sender As Object, e As EventArgs)
        UpdateMessagePreview()
    End Sub

    Private Sub OnTitleEnter(sender As Object, e As EventArgs)
        ' Remembers which editor had the focus last, so btnInsertVariable_Click inserts into the
        ' title or the body accordingly. Until either editor is entered, it falls back to the
        ' body.
        lastMessageEditor = txtTitle
    End Sub

    Private Sub OnBodyEnter(sender As Object, e As EventArgs)
        lastMessageEditor = txtBody
    End Sub

    ''' <summary>
    ''' Inserts the chosen variable at the caret of the editor used last (the body by default).
    ''' </summary>
    Private Sub btnInsertVariable_Click(sender As Object, e As EventArgs)
        If cmbMessageVariable Is Nothing OrElse cmbMessageVariable.SelectedItem Is Nothing Then Exit Sub
        Dim editor As TextBox = If(lastMessageEditor, txtBody)
        ' A read-only editor is left untouched, so a variable cannot be typed into text the screen
        ' has locked.
        If editor Is Nothing OrElse editor.ReadOnly Then Exit Sub

        Dim token As String = cmbMessageVariable.SelectedItem.ToString()
        Dim caret As Integer = editor.SelectionStart
        ' SelectedText replaces any highlighted text, and the token starts at the old
        ' SelectionStart. Moving the caret to caret plus the token length puts it just after the
        ' token; for example, caret 5 and a 12-character token leave the caret at 17.
        editor.SelectedText = token
        editor.SelectionStart = caret + token.Length
        editor.Focus()
    End Sub

    Private Sub PaintMessagePreviewFrame(sender As Object, e As PaintEventArgs)
        Dim frame = TryCast(sender, Control)
        If frame Is Nothing Then Exit Sub
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        ' The rectangle is one pixel smaller than the frame so the right and bottom edges of the
        ' outline fall inside the control.
        Using path = GetRoundPath(New Rectangle(0, 0, frame.Width - 1, frame.Height - 1), 10),
              pen As New Pen(Color.FromArgb(150, 210, 185), 1.2F)
            e.Graphics.DrawPath(pen, path)
        End Using
    End Sub

    ''' <summary>
    ''' Styles a sending-method or option checkbox as a toggle button following its checked state.
    ''' </summary>
    Private Sub StyleOptionCheck(chk As CheckBox)
        ' Checks other than the three sending methods, such as chkRequireAck and chkRequireReply,
        ' keep the green tick icon.
        Dim iconName As String = "ic_check_green"
        If chk Is chkApp Then
            iconName = "ic_bell_blue"
        ElseIf chk Is chkWhatsApp Then
            iconName = "ic_whatsapp_green"
        ElseIf chk Is chkSms Then
            iconName = "ic_sms_blue"
        End If
        StyleMethodCheck(chk, chk.Checked, iconName)
    End Sub

#End Region

#Region "Layout of the two steps"

    Private Sub LayoutStudentsCard()
        If pnlStudentsCard Is Nothing OrElse dgvStudents Is Nothing Then Exit Sub
        Dim w As Integer = pnlStudentsCard.ClientSize.Width
        Dim h As Integer = pnlStudentsCard.ClientSize.Height
        Dim m As Integer = 14

        LayoutCardTitle(pnlStudentsCard, "picStudentsTitle", "lblStudentsTitle", "lblStudentsHint")

        ' Search, grade and class share one row below the title, right to left.
        Dim rowY As Integer = 74
        ' For a width of 600: the search box gets max(120, 572\2) = 286 and each combo gets
        ' max(60, (572-286-16)\2) = 135. The class combo then starts at 300-8-135-8-135 = 14,
        ' exactly the margin.
        Dim searchWidth As Integer = Math.Max(120, (w - m * 2) \ 2)
        Dim comboWidth As Integer = Math.Max(60, (w - m * 2 - searchWidth - 16) \ 2)
        ' The box is 28 narrower than its slot, leaving the strip at its right edge for the
        ' 20-pixel search icon placed at w-40.
        txtSearch.SetBounds(w - m - searchWidth, rowY, searchWidth - 28, 30)
        pnlStudentsCard.Controls("picSearch").SetBounds(w - m - 26, rowY + 5, 20, 20)
        cmbGrade.SetBounds(txtSearch.Left - 8 - comboWidth, rowY, comboWidth, 30)
        cmbClass.SetBounds(cmbGrade.Left - 8 - comboWidth, rowY, comboWidth, 30)

        lblStudentsCount.SetBounds(m, rowY + 36, w - m * 2, 22)
        ' The grid starts 62 below the search row, under the count label, and fills the rest of
        ' the card down to the bottom margin. It is never shorter than 60.
        dgvStudents.SetBounds(m, rowY + 62, w - m * 2, Math.Max(60, h - rowY - 62 - m))
        ' Called only after the grid has its final bounds for this pass.
        RepositionHeaderSelectAll(Nothing, Nothing)
    End Sub

    Private Sub LayoutSelectedCard()
        If pnlSelectedCard Is Nothing OrElse dgvSelected Is Nothing Then Exit Sub
        Dim w As Integer = pnlSelectedCard.ClientSize.Width
        Dim h As Integer = pnlSelectedCard.ClientSize.Height
        Dim m As Integer = 14

        LayoutCardTitle(pnlSelectedCard, "picSelectedTitle", "lblSelectedTitle", "lblSelectedHint")
        ' The badge sits at the left of the title row, inside the 110 pixels that LayoutCardTitle
        ' leaves free on that side.
        lblSelectedBadge.SetBounds(m, 18, 80, 26)
        ApplyRounded(lblSelectedBadge, 10)

        ' 40 pixels plus the margin are held back under the grid for the count label. With h =
        ' 500, the grid runs from 74 to 446, and the count label spans 454 to 486.
        dgvSelected.SetBounds(m, 74, w - m * 2, Math.Max(60, h - 74 - 40 - m))
        lblSelectedCount.SetBounds(m, h - m - 32, w - m * 2, 32)
    End Sub

    Private Sub LayoutTransferButtons()
        If pnlTransferCard Is Nothing OrElse btnAddSelected Is Nothing Then Exit Sub
        Dim w As Integer = pnlTransferCard.ClientSize.Width
        Dim buttonHeight As Integer = 32
        Dim gap As Integer = 8
        Dim y As Integer = 0
        ' The buttons stack downward from the top of the card at tops 0, 40, 80 and 120, with a
        ' 2-pixel inset on both sides. Each is rounded only after it has its final size.
        For Each btn As Button In {btnAddSelected, btnAddAll, btnRemoveSelected, btnRemoveAll}
            btn.SetBounds(2, y, w - 4, buttonHeight)
            ApplyRounded(btn, 8)
            y += buttonHeight + gap
        Next
    End Sub

    ''' <summary>
    ''' The message card takes the right part of the content and the summary card the left part.
    ''' </summary>
    Private Sub LayoutStepMessage()
        If pnlMessageCard Is Nothing OrElse pnlSummaryCard Is Nothing Then Exit Sub
        Dim margin As Integer = 10
        Dim gap As Integer = 10
        Dim w As Integer = pnlContent.ClientSize.Width
        Dim h As Integer = pnlContent.ClientSize.Height
        ' The summary gets 32 percent of the usable width, but at least 260. With w = 1000, it is
        ' 970*32\100 = 310 wide at x = 10, and the message card is 660 wide from x = 330.
        Dim summaryWidth As Integer = Math.Max(260, (w - margin * 2 - gap) * 32 \ 100)

        pnlSummaryCard.SetBounds(margin, margin, summaryWidth, h - margin * 2)
        pnlMessageCard.SetBounds(pnlSummaryCard.Right + gap, margin, w - margin * 2 - gap - summaryWidth, h - margin * 2)

        LayoutMessageCard()
        LayoutSummaryCard()
    End Sub

    Private Sub LayoutMessageCard()
        Dim card As Panel = pnlMessageCard
        Dim w As Integer = card.ClientSize.Width
        Dim m As Integer = 14
        Dim labelWidth As Integer = 130
        ' Labels take the 130 pixels at the right and fields end 8 pixels before them. With w =
        ' 660, labels span 516 to 646 and fields span 14 to 508, 494 wide.
        Dim fieldRight As Integer = w - m - labelWidth - 8
        Dim fieldWidth As Integer = Math.Max(120, fieldRight - m)
        Dim rowHeight As Integer = 30
        Dim y As Integer = 12

        card.Controls("lblMessageTitle").SetBounds(m, y, w - m * 2, 30)
        card.Controls("lblMessageHint").SetBounds(m, y + 30, w - m * 2, 22)
        y += 58

        If pnlAttendanceModeBanner.Visible Then
            pnlAttendanceModeBanner.SetBounds(m, y, w - m * 2, 48)
            lblAttendanceModeBannerTitle.SetBounds(10, 4, pnlAttendanceModeBanner.Width - 20, 22)
            lblAttendanceModeBannerHint.SetBounds(10, 25, pnlAttendanceModeBanner.Width - 20, 20)
            y += 54
        End If

        ' The lambda captures y, so each call advances the same running position that the rest of
        ' the method continues from.
        Dim placeRow = Sub(labelName As String, field As Control, height As Integer)
                           card.Controls(labelName).SetBounds(w - m - labelWidth, y, labelWidth, rowHeight)
                           field.SetBounds(m, y, fieldWidth, height)
                           y += height + 8
                       End Sub

        placeRow("lblTemplate", cmbTemplate, rowHeight)
        ' The combo is moved 78 pixels right, leaving a 70-pixel button plus an 8-pixel gap at the
        ' left of the field.
        cmbTemplate.Width = fieldWidth - 78
        cmbTemplate.Left = m + 78
        btnSaveTemplate.SetBounds(m, cmbTemplate.Top, 70, rowHeight)

        placeRow("lblTitle", txtTitle, rowHeight)
        placeRow("lblBody", txtBody, 110)

        placeRow("lblVariables", cmbMessageVariable, rowHeight)
        cmbMessageVariable.Width = fieldWidth - 78
        cmbMessageVariable.Left = m + 78
        btnInsertVariable.SetBounds(m, cmbMessageVariable.Top, 70, rowHeight)

        ' Hidden rows are skipped entirely, so they leave no empty gap between the visible ones.
        If cmbImportance.Visible Then placeRow("lblImportance", cmbImportance, rowHeight)
        If cmbContentType.Visible Then placeRow("lblContentType", cmbContentType, rowHeight)
        If pnlAttachmentBox.Visible Then
            placeRow("lblAttachment", pnlAttachmentBox, 84)
            Dim bw As Integer = pnlAttachmentBox.ClientSize.Width
            btnAttachment.SetBounds(8, 8, 120, 30)
            ' The text box starts after the 120-pixel button and its 8-pixel margins, and ends 8
            ' pixels from the right edge of the box.
            txtAttachment.SetBounds(136, 10, Math.Max(60, bw - 144), 26)
            pnlAttachmentBox.Controls("lblAttachHint").SetBounds(8, 42, bw - 16, 18)
            pnlAttachmentBox.Controls("lblAttachHint2").SetBounds(8, 60, bw - 16, 18)
        End If

        placeRow("lblSendVia", pnlSendMethods, 36)
        For Each chk As Control In pnlSendMethods.Controls
            chk.Size = New Size(110, 30)
            chk.Margin = New Padding(4, 2, 4, 2)
        Next
        ' The rounded region is cut from the size a check has when it is styled, so it is cut again.
        StyleSendingMethodChecks()

        ' Both option checks share one row ending at fieldRight, with the reply check 178 to the
        ' left (170 plus an 8-pixel gap). This row is not placed through placeRow, so y is
        ' advanced by hand below.
        chkRequireAck.SetBounds(fieldRight - 170, y, 170, rowHeight)
        chkRequireReply.SetBounds(chkRequireAck.Left - 178, y, 170, rowHeight)
        For Each chk In {chkRequireAck, chkRequireReply}
            ' Only checks already drawn as toggle buttons are restyled, which cuts their rounded
            ' shape again at the new size.
            If chk.Appearance = Appearance.Button Then StyleOptionCheck(chk)
        Next
        y += rowHeight + 8

        ' The result label fills whatever height remains in the card, but at least 24.
        lblResult.SetBounds(m, y, w - m * 2, Math.Max(24, card.ClientSize.Height - y - m))
    End Sub

    Private Sub LayoutSummaryCard()
        Dim card As Panel = pnlSummaryCard
        Dim w As Integer = card.ClientSize.Width
        Dim h As Integer = card.ClientSize.Height
        Dim m As Integer = 14
        ' Titles take 55 percent of the inner width at the right; values take the rest at the
        ' left. With w = 310, titles span 141 to 296 and values are 127 wide from 14.
        Dim titleWidth As Integer = (w - m * 2) * 55 \ 100
        Dim y As Integer = 12

        card.Controls("lblSummaryTitle").SetBounds(m, y, w - m * 2, 36)
        y += 44

        For Each pair In {Tuple.Create(lblSummaryStudentsTitle, lblSummaryStudentsValue),
                          Tuple.Create(lblSummaryImportanceTitle, lblSummaryImportanceValue),
                          Tuple.Create(lblSummaryContentTitle, lblSummaryContentValue),
                          Tuple.Create(lblSummaryAckTitle, lblSummaryAckValue),
                          Tuple.Create(lblSummaryMethodTitle, lblSummaryMethodValue)}
            pair.Item1.SetBounds(w - m - titleWidth, y, titleWidth, 26)
            pair.Item2.SetBounds(m, y, w - m * 2 - titleWidth, 26)
            ' The five rows start at 56 and sit 30 apart, so the preview title lands at 212 and
            ' its frame starts at 240, filling the card below.
            y += 30
        Next

        lblMessagePreviewTitle.SetBounds(m, y + 6, w - m * 2, 24)
        y += 34
        pnlMessagePreviewFrame.SetBounds(m, y, w - m * 2, Math.Max(60, h - y - m))
    End Sub

    ''' <summary>
    ''' Icon at the top right, the title beside it and the hint under the title.
    ''' </summary>
    Private Sub LayoutCardTitle(card As Panel, iconName As String, titleName As String, hintName As String)
        Dim w As Integer = card.ClientSize.Width
        ' The icon is 36 square, 14 from the right edge. The title and hint run from x = 110 to 8
        ' pixels short of the icon; with w = 400, that is 110 to 342.
        card.Controls(iconName).SetBounds(w - 14 - 36, 16, 36, 36)
        card.Controls(titleName).SetBounds(110, 12, Math.Max(60, w - 14 - 36 - 8 - 110), 30)
        card.Controls(hintName).SetBounds(110, 42, Math.Max(60, w - 14 - 36 - 8 - 110), 24)
    End Sub

#End Region

End Class
