Imports System.Drawing.Printing

''' <summary>
''' Prints one student permit as a 58 mm receipt ticket on the printer named by the caller: school
''' name, permit type and number, student, grade and class, date, time and period, reason, guardian,
''' issuer, and the ticket message saved in PermitTicketMessageStore. Errors reach the caller.
''' </summary>
Public Class PermitPrinter58mm

    ' 58 mm paper in hundredths of an inch; the printable width leaves 2 mm on each side.
    Private Const PaperWidth As Integer = 228
    Private Const SideMargin As Integer = 8
    ' The QR code of the permit number, in points (one inch), centred under the lines.
    Private Const QrSize As Single = 72.0F

    Public Sub PrintPermit(record As StudentPermitRecord, printerName As String)
        If record Is Nothing Then Throw New ArgumentNullException(NameOf(record))

        Dim lines = BuildLines(record, PermitTicketMessageStore.LoadMessage())

        Using doc As New PrintDocument()
            doc.DocumentName = "Permit " & record.PermitNumber
            doc.PrintController = New StandardPrintController()
            If Not String.IsNullOrWhiteSpace(printerName) Then doc.PrinterSettings.PrinterName = printerName
            doc.DefaultPageSettings.Margins = New Margins(SideMargin, SideMargin, 10, 10)
            doc.DefaultPageSettings.PaperSize = New PaperSize("58mm", PaperWidth, 120 + CInt(QrSize / 0.72F) + lines.Sum(Function(l) 1 + l.Item1.Length \ 30) * 24)

            AddHandler doc.PrintPage,
                Sub(sender As Object, e As PrintPageEventArgs)
                    ' Drawn in points, with the margins converted from hundredths of an inch: Mono's
                    ' printer surface places text laid out in a rectangle right only in points.
                    e.Graphics.PageUnit = GraphicsUnit.Point
                    DrawTicket(e.Graphics, e.MarginBounds.Left * 0.72F, e.MarginBounds.Top * 0.72F, e.MarginBounds.Width * 0.72F, lines, record.PermitNumber)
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

    Private Shared Sub DrawTicket(g As Graphics, left As Single, top As Single, width As Single, lines As List(Of Tuple(Of String, Boolean)), permitNumber As String)
        Using regular As New Font("Cairo", 8.0F, FontStyle.Regular),
              bold As New Font("Cairo", 9.0F, FontStyle.Bold),
              format As New StringFormat(StringFormatFlags.DirectionRightToLeft) With {.Alignment = StringAlignment.Center}
            Dim y As Single = top
            For Each line In lines
                Dim font = If(line.Item2, bold, regular)
                Dim size = g.MeasureString(line.Item1, font, CInt(width), format)
                g.DrawString(line.Item1, font, Brushes.Black, New RectangleF(left, y, width, size.Height), format)
                y += size.Height + 4
            Next
            ' The matrix carries its own quiet zone of four modules on each side.
            Dim matrix = New ZXing.QrCode.QRCodeWriter().encode(permitNumber, ZXing.BarcodeFormat.QR_CODE, 0, 0)
            Dim moduleSize = QrSize / matrix.Width
            Dim qrLeft = left + (width - QrSize) / 2
            Dim modules As New List(Of RectangleF)
            For row = 0 To matrix.Height - 1
                For col = 0 To matrix.Width - 1
                    If matrix(col, row) Then modules.Add(New RectangleF(qrLeft + col * moduleSize, y + row * moduleSize, moduleSize, moduleSize))
                Next
            Next
            g.FillRectangles(Brushes.Black, modules.ToArray())
            y += QrSize + 4
            g.DrawLine(Pens.Black, left, y, left + width, y)
        End Using
    End Sub
End Class
