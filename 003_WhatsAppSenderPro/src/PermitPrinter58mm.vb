Imports System.Drawing.Printing

''' <summary>
''' Prints one student permit as a 58 mm receipt ticket on the printer named by the caller: school
''' name, permit type and number, student, grade and class, date, time and period, reason, guardian,
''' issuer, and the ticket message saved in PermitTicketMessageStore. Errors reach the caller.
''' The ticket is drawn on a 300 dpi picture that is then printed, so text is measured and drawn on
''' the same surface whatever the printer driver does with text.
''' </summary>
Public Class PermitPrinter58mm

    ' 58 mm paper in hundredths of an inch; the printable width leaves 2 mm on each side.
    Private Const PaperWidth As Integer = 228
    Private Const SideMargin As Integer = 8
    ' Picture pixels per hundredth of an inch (300 dpi).
    Private Const PixelsPerUnit As Integer = 3

    Public Sub PrintPermit(record As StudentPermitRecord, printerName As String)
        If record Is Nothing Then Throw New ArgumentNullException(NameOf(record))

        Dim lines = BuildLines(record, PermitTicketMessageStore.LoadMessage())
        Dim paperHeight As Integer = 120 + lines.Sum(Function(l) 1 + l.Item1.Length \ 30) * 24

        Using doc As New PrintDocument()
            doc.DocumentName = "Permit " & record.PermitNumber
            doc.PrintController = New StandardPrintController()
            If Not String.IsNullOrWhiteSpace(printerName) Then doc.PrinterSettings.PrinterName = printerName
            doc.DefaultPageSettings.Margins = New Margins(SideMargin, SideMargin, 10, 10)
            doc.DefaultPageSettings.PaperSize = New PaperSize("58mm", PaperWidth, paperHeight)

            AddHandler doc.PrintPage,
                Sub(sender As Object, e As PrintPageEventArgs)
                    Dim area As Rectangle = e.MarginBounds
                    Using ticket As New Bitmap(area.Width * PixelsPerUnit, area.Height * PixelsPerUnit)
                        ticket.SetResolution(100 * PixelsPerUnit, 100 * PixelsPerUnit)
                        ' Drawn in pixels; the fonts are scaled from the resolution the picture's
                        ' graphics reports to 300 dpi.
                        Dim usedPixels As Single
                        Using g As Graphics = Graphics.FromImage(ticket)
                            g.Clear(Color.White)
                            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
                            usedPixels = DrawTicket(g, 0, 0, ticket.Width, lines, 100.0F * PixelsPerUnit / g.DpiY)
                        End Using
                        Dim height As Integer = Math.Min(area.Height, CInt(Math.Ceiling(usedPixels / PixelsPerUnit)) + 2)
                        e.Graphics.DrawImage(ticket, New Rectangle(area.Left, area.Top, area.Width, height),
                                             New Rectangle(0, 0, ticket.Width, height * PixelsPerUnit), GraphicsUnit.Pixel)
                    End Using
                    e.HasMorePages = False
                End Sub

            doc.Print()
        End Using
    End Sub

    ''' <summary>
    ''' Each line is (text, bold). Empty optional fields are left out.
    ''' </summary>
    Private Shared Function BuildLines(record As StudentPermitRecord, ticketMessage As String) As List(Of Tuple(Of String, Boolean))
        Dim lines As New List(Of Tuple(Of String, Boolean))
        Dim add = Sub(text As String, bold As Boolean)
                      If Not String.IsNullOrWhiteSpace(text) Then lines.Add(Tuple.Create(text.Trim(), bold))
                  End Sub

        add(record.SchoolName, True)
        add("إذن " & If(record.PermitType, ""), True)
        add("رقم الإذن: " & record.PermitNumber, True)
        add("الطالب: " & record.StudentName, False)
        add("الصف: " & record.GradeName & "   الفصل: " & record.ClassName, False)
        add("التاريخ: " & record.PermitDate.ToString("yyyy/MM/dd") & "   الوقت: " & record.PermitTime.ToString("hh:mm tt"), False)
        If record.PeriodNumber > 0 OrElse Not String.IsNullOrWhiteSpace(record.PeriodName) Then add("الحصة: " & record.PeriodName, False)
        If Not String.IsNullOrWhiteSpace(record.Reason) Then add("السبب: " & record.Reason, False)
        If Not String.IsNullOrWhiteSpace(record.GuardianName) Then
            add("ولي الأمر: " & record.GuardianName & If(String.IsNullOrWhiteSpace(record.GuardianRelation), "", " (" & record.GuardianRelation.Trim() & ")"), False)
        End If
        If Not String.IsNullOrWhiteSpace(record.GuardianMobile) Then add("الجوال: " & record.GuardianMobile, False)
        If Not String.IsNullOrWhiteSpace(record.IssuedBy) Then add("أصدره: " & record.IssuedBy, False)
        If Not String.IsNullOrWhiteSpace(record.Notes) Then add("ملاحظات: " & record.Notes, False)
        If Not String.IsNullOrWhiteSpace(ticketMessage) Then add(ticketMessage, True)
        Return lines
    End Function

    ''' <summary>
    ''' Draws the lines centred, right to left, wrapping each at spaces into rows no wider than the
    ''' ticket; fontScale enlarges the point sizes for a picture finer than the screen. Returns the
    ''' height used.
    ''' </summary>
    Private Shared Function DrawTicket(g As Graphics, left As Integer, top As Integer, width As Integer, lines As List(Of Tuple(Of String, Boolean)), fontScale As Single) As Single
        Using regular As New Font("Cairo", 8.0F * fontScale, FontStyle.Regular),
              bold As New Font("Cairo", 9.0F * fontScale, FontStyle.Bold),
              format As New StringFormat(StringFormatFlags.DirectionRightToLeft) With {.Alignment = StringAlignment.Center}
            Dim y As Single = top
            For Each line In lines
                Dim font = If(line.Item2, bold, regular)
                For Each row In WrapToWidth(g, line.Item1, font, width)
                    Dim size = g.MeasureString(row, font, width, format)
                    g.DrawString(row, font, Brushes.Black, New RectangleF(left, y, width, size.Height), format)
                    y += size.Height
                Next
                y += 4 * fontScale
            Next
            g.DrawLine(Pens.Black, left, y, left + width, y)
            Return y
        End Using
    End Function

    Private Shared Function WrapToWidth(g As Graphics, text As String, font As Font, width As Integer) As List(Of String)
        Dim rows As New List(Of String)
        Dim current As String = ""
        For Each word In text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim candidate = If(current = "", word, current & " " & word)
            If current <> "" AndAlso g.MeasureString(candidate, font).Width > width Then
                rows.Add(current)
                current = word
            Else
                current = candidate
            End If
        Next
        If current <> "" Then rows.Add(current)
        Return rows
    End Function
End Class
