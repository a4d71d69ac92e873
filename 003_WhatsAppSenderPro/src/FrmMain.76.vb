' Builds the students report page and prints the students and teachers report grids through a
' print preview. LoadStudentsReportPage connects existing controls to one DataTable. Closures that
' refill the grade and class combo boxes share an isLoading flag with the event handlers, so
' refilling a list does not start a filter pass. applyFilter turns the search box and both combos
' into a DataView RowFilter. The two PDF methods draw each PrintDocument page as a title band, a
' filter info band, a right-to-left column header band, and then data rows down to the margin
' bottom. A captured row counter, reset in BeginPrint, carries the next grid row from page to
' page.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Text.RegularExpressions

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sets up the students report page once. It styles the grid and buttons and attaches handlers
    ''' that keep sharing the locals below. The closures capture dtReport and isLoading, so every
    ''' handler works on the same table instance and the same guard flag.
    ''' </summary>
    Private Sub LoadStudentsReportPage()
        Dim dgvReport = dgvStudentsReportGlobal
        ' Uses the dedicated outer host panel when it exists; otherwise it falls back to the
        ' grid's parent, but only when that parent is a Panel.
        Dim pnlOuter = If(pnlStudentsReportOuterHost, TryCast(dgvReport?.Parent, Panel))
        Dim pnlGrid As Panel = pnlStudentsReportGridHost
        Dim cmbClass = cmbStudentsReportClassFilterGlobal
        Dim cmbGroup = cmbStudentsReportGroupFilterGlobal
        Dim txtSearch = txtStudentsReportSearchGlobal
        Dim lblCount = lblStudentsReportCountGlobal
        Dim btnExcel = btnStudentsReportExcelGlobal
        Dim btnPdf = btnStudentsReportPdfGlobal
        Dim btnRefresh = btnStudentsReportRefreshGlobal
        ' The table's DefaultView is what applyFilter filters and what the refresh handler binds
        ' to the grid. The refresh refills this same instance rather than replacing it, so the
        ' captured references stay valid.
        Dim dtReport As DataTable = GetStudentsReportTable()
        ' True while a combo box is being refilled or reselected. SelectedIndexChanged still fires
        ' during those changes, and this flag makes the handlers and applyFilter ignore it.
        Dim isLoading As Boolean
        Dim loadGrades As Action
        Dim selectGrade As Action(Of String)

        ' If any required control is missing, the method returns before styling, suspending layout
        ' or attaching any handler, so nothing is left half-wired.
        If dgvReport Is Nothing OrElse pnlOuter Is Nothing OrElse pnlGrid Is Nothing OrElse
           cmbClass Is Nothing OrElse cmbGroup Is Nothing OrElse txtSearch Is Nothing OrElse
           lblCount Is Nothing OrElse btnExcel Is Nothing OrElse btnPdf Is Nothing OrElse
           btnRefresh Is Nothing Then
            Return
        End If

        ' Layout is suspended from the outside in and resumed from the inside out at the end of
        ' the method.
        pnlOuter.SuspendLayout()
        pnlGrid.SuspendLayout()
        dgvReport.SuspendLayout()

        StyleModernGrid(dgvReport)
        FormatStudentsReportGrid(dgvReport)
        BtnStyler(btnExcel, Color.FromArgb(86, 171, 47), Color.White)
        BtnStyler(btnPdf, Color.FromArgb(192, 57, 43), Color.White)

        ' Only a vertical scroll bar is allowed, so the columns must fit the grid width.
        dgvReport.ScrollBars = ScrollBars.Vertical
        dgvReport.ClearSelection()

        ' Refills the class combo with the distinct, non-empty ClassName values of rows whose
        ' GradeName matches the grade combo's current text. A grade text of "" or "الكل" means
        ' every row. It then reselects preferredClass if it is still present, or falls back to
        ' index 0 ("الكل").
        Dim loadClasses As Action(Of String) =
            Sub(preferredClass As String)
                isLoading = True

                ' Read before the class list is cleared. Any caller must therefore fill and select
                ' the grade combo first.
                Dim selectedGrade As String = cmbGroup.Text.Trim()

                cmbClass.Items.Clear()
                cmbClass.Items.Add("الكل")

                ' Values are trimmed before Distinct, so " A" and "A" collapse into one entry.
                ' OrderBy uses the default string comparison.
                For Each className As String In dtReport.AsEnumerable().
                    Where(Function(r) selectedGrade = "" OrElse selectedGrade = "الكل" OrElse r("GradeName").ToString().Trim() = selectedGrade).
                    Select(Function(r) r("ClassName").ToString().Trim()).
                    Where(Function(value) value <> "").
                    Distinct().
                    OrderBy(Function(value) value)
                    cmbClass.Items.Add(className)
                Next

                If preferredClass <> "" AndAlso cmbClass.Items.Contains(preferredClass) Then
                    cmbClass.SelectedItem = preferredClass
                Else
                    cmbClass.SelectedIndex = 0
                End If

                isLoading = False
            End Sub

        ' Refills the grade combo from every row's GradeName: trimmed, non-empty, distinct and
        ' sorted, with "الكل" first. It does not select anything; selectGrade does that.
        loadGrades =
            Sub()
                isLoading = True

                cmbGroup.Items.Clear()
                cmbGroup.Items.Add("الكل")

                For Each gradeName As String In dtReport.AsEnumerable().
                    Select(Function(r) r("GradeName").ToString().Trim()).
                    Where(Function(value) value <> "").
                    Distinct().
                    OrderBy(Function(value) value)
                    cmbGroup.Items.Add(gradeName)
                Next

                isLoading = False
            End Sub

        ' Selects preferredGrade if the refilled list still contains it, or else index 0 ("الكل").
        ' isLoading keeps the resulting SelectedIndexChanged from reloading the classes.
        selectGrade =
            Sub(preferredGrade As String)
                isLoading = True

                If preferredGrade <> "" AndAlso cmbGroup.Items.Contains(preferredGrade) Then
                    cmbGroup.SelectedItem = preferredGrade
                Else
                    cmbGroup.SelectedIndex = 0
                End If

                isLoading = False
            End Sub

        ' Builds one RowFilter from up to three conditions joined by AND. With no conditions the
        ' filter is the empty string and every row shows. For example, search "ab" with grade "G1"
        ' and class "الكل" gives "(StudentName LIKE '%ab%' OR NationalID LIKE '%ab%' OR
        ' MobileNumber LIKE '%ab%') AND GradeName = 'G1'".
        Dim applyFilter As Action =
            Sub()
                If isLoading Then Return

                Dim conditions As New List(Of String)
                ' A single quote is doubled to stay valid inside RowFilter string literals. "[" is
                ' wrapped as "[[]" because inside LIKE a bracket starts a literal group. "*" and "%"
                ' are wrapped the same way so they match literally.
                Dim searchText As String = txtSearch.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]")
                ' Grade and class are compared with "=", which has no wildcards, so only the
                ' single quote needs doubling here.
                Dim gradeFilter As String = cmbGroup.Text.Trim().Replace("'", "''")
                Dim classFilter As String = cmbClass.Text.Trim().Replace("'", "''")

                If searchText <> "" Then
                    conditions.Add(
                        "(StudentName LIKE '%" & searchText & "%' " &
                        "OR NationalID LIKE '%" & searchText & "%' " &
                        "OR MobileNumber LIKE '%" & searchText & "%')"
                    )
                End If

                If gradeFilter <> "" AndAlso gradeFilter <> "الكل" Then
                    conditions.Add("GradeName = '" & gradeFilter & "'")
                End If

                If classFilter <> "" AndAlso classFilter <> "الكل" Then
                    conditions.Add("ClassName = '" & classFilter & "'")
                End If

                dtReport.DefaultView.RowFilter =
                    String.Join(" AND ", conditions.ToArray())

                ' The count shown is the number of rows left in the filtered DefaultView, not the
                ' table's total.
                lblCount.Text =
                    "النتائج الظاهرة" & vbCrLf &
                    dtReport.DefaultView.Count.ToString()
            End Sub

        AddHandler txtSearch.TextChanged,
            Sub()
                applyFilter()
            End Sub

        ' Changing the grade narrows the class list to that grade and resets the class to "الكل"
        ' before filtering. Otherwise a class from another grade could stay selected and match
        ' nothing.
        AddHandler cmbGroup.SelectedIndexChanged,
            Sub()
                If Not isLoading Then
                    loadClasses("الكل")
                    applyFilter()
                End If
            End Sub

        AddHandler cmbClass.SelectedIndexChanged,
            Sub()
                If Not isLoading Then
                    applyFilter()
                End If
            End Sub

        ' Reloads the data without losing the user's grade and class choice where those values
        ' still exist in the new data.
        AddHandler btnRefresh.Click,
            Sub()
                Try
                    btnRefresh.Enabled = False
                    pnlGrid.SuspendLayout()
                    dgvReport.SuspendLayout()

                    ' The current texts are saved before the combos are cleared, because clearing
                    ' would erase them.
                    Dim selectedGrade As String = cmbGroup.Text
                    Dim selectedClass As String = cmbClass.Text

                    Dim freshTable As DataTable = GetStudentsReportTable()
                    ' Clear followed by Merge refills the same DataTable object. Its DefaultView,
                    ' and the RowFilter set on it, remain the ones the grid and closures use.
                    dtReport.Clear()
                    dtReport.Merge(freshTable)

                    ' This order is required. Grades must be listed before one can be selected,
                    ' and loadClasses reads the selected grade. applyFilter runs explicitly at the
                    ' end because isLoading suppressed the handler-driven passes.
                    loadGrades()
                    selectGrade(selectedGrade)
                    loadClasses(selectedClass)
                    applyFilter()

                    ' Setting DataSource to Nothing and then back to the view makes the grid
                    ' regenerate its columns from the refreshed table.
                    dgvReport.DataSource = Nothing
                    dgvReport.AutoGenerateColumns = True
                    dgvReport.DataSource = dtReport.DefaultView

                    StyleModernGrid(dgvReport)
                    FormatStudentsReportGrid(dgvReport)

                    ' Queues one more formatting pass on the grid's message loop. It runs after
                    ' this handler returns, so it applies to the columns as binding leaves them.
                    dgvReport.BeginInvoke(New MethodInvoker(Sub() FormatStudentsReportGrid(dgvReport)))

                    dgvReport.ClearSelection()
                    dgvReport.Refresh()
                Catch ex As Exception
                    AppMsg.Error("تعذر تحديث تقرير الطلاب:" & vbCrLf & ex.Message)
                Finally
                    dgvReport.ResumeLayout()
                    pnlGrid.ResumeLayout()
                    btnRefresh.Enabled = True
                End Try
            End Sub

        AddHandler btnExcel.Click,
            Sub()
                ' The grade combo text goes first and the class combo text second, matching the
                ' parameter order of the export call.
                ExportStudentsReportToExcel(dgvReport, cmbGroup.Text, cmbClass.Text)
            End Sub

        AddHandler btnPdf.Click,
            Sub()
                ExportStudentsReportToPdf(dgvReport, cmbGroup.Text, cmbClass.Text)
            End Sub

        dgvReport.ResumeLayout()
        pnlGrid.ResumeLayout()
        pnlOuter.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Shows a print preview of the grid's visible rows and columns. The PrintPage handler draws
    ''' one page per call and continues from the captured currentRow until all grid rows are
    ''' consumed.
    ''' </summary>
    Private Sub ExportStudentsReportToPdf(dgv As DataGridView, classFilter As String, groupFilter As String)
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 Then
            Return
        End If

        ' Columns are printed in their on-screen DisplayIndex order, not in collection order, and
        ' hidden columns are left out.
        Dim visibleColumns As List(Of DataGridViewColumn) = dgv.Columns.
        Cast(Of DataGridViewColumn)().
        Where(Function(c) c.Visible).
        OrderBy(Function(c) c.DisplayIndex).
        ToList()

        If visibleColumns.Count = 0 Then
            AppMsg.Info("لا توجد أعمدة مرئية للطباعة")
            Return
        End If

        ' The info band text is built from these two combo boxes, read once when the export
        ' starts. If(…, "") turns a Nothing Text into an empty string before Trim.
        Dim latestClassFilter As String = If(cmbStudentsReportClassFilter.Text, "").Trim()
        Dim latestGroupFilter As String = If(cmbStudentsReportGroupFilter.Text, "").Trim()

        Dim printDoc As New PrintDocument()

        With printDoc.DefaultPageSettings
            .Landscape = True
            .Margins = New Printing.Margins(25, 25, 25, 25)
        End With

        ' PaperSize dimensions are in hundredths of an inch. With Landscape set, the 1000 side
        ' becomes the page width, so MarginBounds is 950 wide and 777 tall after the 25-unit
        ' margins.
        printDoc.DefaultPageSettings.PaperSize = New PaperSize("A4", 827, 1000)

        Dim currentRow As Integer = 0

        ' The preview renders the document, and printing from the preview renders it again.
        ' Resetting here makes each run start at grid row 0 instead of where the last run stopped.
        AddHandler printDoc.BeginPrint,
        Sub(sender, e)
            currentRow = 0
        End Sub

        AddHandler printDoc.PrintPage,
        Sub(sender, e)

            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            e.Graphics.TextRenderingHint =
            System.Drawing.Text.TextRenderingHint.ClearTypeGridFit

            Dim fontTitle As New Font("Cairo", 15.0F, FontStyle.Bold)
            Dim fontInfo As New Font("Cairo", 8.5F, FontStyle.Bold)
            Dim fontHeader As New Font("Cairo", 7.6F, FontStyle.Bold)
            Dim fontCell As New Font("Cairo", 7.7F, FontStyle.Regular)
            Dim fontEnglish As New Font("Arial", 8.0F, FontStyle.Regular)

            Dim headerFormat As New StringFormat()
            headerFormat.Alignment = StringAlignment.Center
            headerFormat.LineAlignment = StringAlignment.Center
            headerFormat.FormatFlags =
            StringFormatFlags.DirectionRightToLeft
            headerFormat.Trimming =
            StringTrimming.EllipsisCharacter

            Dim cellFormat As New StringFormat()
            cellFormat.Alignment = StringAlignment.Center
            cellFormat.LineAlignment = StringAlignment.Center
            cellFormat.FormatFlags =
            StringFormatFlags.NoWrap
            cellFormat.Trimming =
            StringTrimming.EllipsisCharacter

            ' All positions are taken from MarginBounds, so the title, info band and table share
            ' the same left edge and width.
            Dim startX As Integer =
            e.MarginBounds.Left

            Dim startY As Integer =
            e.MarginBounds.Top

            Dim tableWidth As Integer =
            Math.Max(1, e.MarginBounds.Width - 2) ' منع التمدد وترك مسافة أمان بسيطة

            Dim titleHeight As Integer = 42

            Dim titleRect As New Rectangle(startX, startY, tableWidth, titleHeight)

            Using titleBg As New SolidBrush(Color.FromArgb(8, 31, 78))
                e.Graphics.FillRectangle(titleBg, titleRect)
            End Using

            e.Graphics.DrawString(
            "تقرير الطلاب",
            fontTitle,
            Brushes.White,
            titleRect,
            headerFormat
        )

            ' The title band is 42 tall and the info band 25. The column header band below them
            ' starts 67 units under the top margin.
            startY += titleHeight

            Dim infoHeight As Integer = 25

            Dim infoRect As New Rectangle(startX, startY, tableWidth, infoHeight)

            Using infoBg As New SolidBrush(Color.FromArgb(234, 241, 251))
                e.Graphics.FillRectangle(infoBg, infoRect)
            End Using

            Using infoTextBrush As New SolidBrush(Color.FromArgb(8, 31, 78))
                e.Graphics.DrawString(
                GetStudentsReportFilterText(latestClassFilter, latestGroupFilter),
                fontInfo,
                infoTextBrush,
                infoRect,
                headerFormat
            )
            End Using

            startY += infoHeight

            ' توسيع أعمدة الطلاب حسب أهميتها مع الحفاظ على عرض الصفحة
            Dim weights As New List(Of Single)

            ' Each visible column gets a relative width weight chosen by its Name; unknown columns
            ' get 1.0. The weights are then scaled to tableWidth.
            For Each col As DataGridViewColumn In visibleColumns
                Select Case col.Name
                    Case "NationalID"
                        weights.Add(1.25F)
                    Case "StudentName"
                        weights.Add(2.75F)
                    Case "GradeName"
                        weights.Add(1.35F)
                    Case "ClassName"
                        weights.Add(1.35F)
                    Case "MobileNumber"
                        weights.Add(1.45F)
                    Case Else
                        weights.Add(1.0F)
                End Select
            Next

            Dim totalWeight As Single = 0

            For Each w In weights
                totalWeight += w
            Next

            ' Every weight added above is positive and at least one column is visible, so the
            ' total is always above zero here.
            If totalWeight <= 0 Then totalWeight = 1

            Dim colWidths As New List(Of Integer)
            Dim accumulated As Integer = 0

            ' Each column except the last gets CInt(tableWidth × weight / total). With tableWidth
            ' 948 and only the five named columns (total 8.15), a StudentName column that is not
            ' last gets CInt(319.9) = 320. The last column takes whatever width remains.
            For i As Integer = 0 To visibleColumns.Count - 1

                Dim colWidth As Integer

                If i = visibleColumns.Count - 1 Then
                    colWidth = tableWidth - accumulated
                Else
                    colWidth =
                    CInt(tableWidth *
                    (weights(i) / totalWeight))
                End If

                ' Every column, including the last, is at least 55 wide even when its share or the
                ' remainder is smaller.
                colWidth = Math.Max(55, colWidth)

                colWidths.Add(colWidth)
                accumulated += colWidth

            Next

            Dim rowHeight As Integer =
            38

            Dim headerHeight As Integer =
            27

            ' Columns are placed from the right edge leftwards, so the first column in
            ' DisplayIndex order sits at the right, matching a right-to-left grid.
            Dim tempX As Integer =
            startX + tableWidth

            For i As Integer = 0 To visibleColumns.Count - 1

                Dim w As Integer =
                colWidths(i)

                tempX -= w

                ' The header cells use rowHeight (38), while the data rows below use headerHeight
                ' (27).
                Dim rect As New Rectangle(tempX, startY, w, rowHeight)

                Using headerBg As New SolidBrush(Color.FromArgb(91, 143, 204))
                    e.Graphics.FillRectangle(headerBg, rect)
                End Using

                e.Graphics.DrawString(
                visibleColumns(i).HeaderText,
                fontHeader,
                Brushes.White,
                rect,
                headerFormat
            )

                Using border As New Pen(Color.White)
                    e.Graphics.DrawRectangle(border, rect)
                End Using

            Next

            ' The column header band is redrawn at the top of every page because the PrintPage
            ' handler always draws it before the data rows.
            startY += rowHeight

            ' currentRow is an index into dgv.Rows, which includes hidden rows and the new-row
            ' placeholder. Those rows are skipped without taking any vertical space.
            While currentRow <
                  dgv.Rows.Count

                Dim r As DataGridViewRow =
                dgv.Rows(currentRow)

                If r.IsNewRow OrElse
                   Not r.Visible Then

                    currentRow += 1
                    Continue While

                End If

                ' A row is drawn only if its full 27-unit height fits above the bottom margin. For
                ' example, with data starting 105 below a top margin of 25 and a bottom of 802, 24
                ' rows fit per page.
                If startY + headerHeight >
                   e.MarginBounds.Bottom Then

                    e.HasMorePages = True
                    Exit While

                End If

                tempX =
                startX + tableWidth

                For i As Integer = 0 To visibleColumns.Count - 1

                    Dim col As DataGridViewColumn =
                    visibleColumns(i)

                    Dim w As Integer =
                    colWidths(i)

                    tempX -= w

                    Dim rect As New Rectangle(tempX, startY, w, headerHeight)

                    ' The shading follows the grid row index rather than the printed position, so
                    ' hidden rows can leave two neighbouring printed rows with the same shade.
                    If currentRow Mod 2 = 0 Then

                        Using altBg As New SolidBrush(Color.FromArgb(247, 249, 252))
                            e.Graphics.FillRectangle(altBg, rect)
                        End Using

                    Else

                        e.Graphics.FillRectangle(
                        Brushes.White,
                        rect
                        )

                    End If

                    ' FormattedValue is used, so the text matches what the grid displays after its
                    ' own formatting, not the raw cell value.
                    Dim cellValue As String =
                    Convert.ToString(
                r.Cells(col.Index).FormattedValue
                ).Trim()

                    Dim activeFont As Font =
                fontCell

                    Dim activeFormat As StringFormat =
                headerFormat

                    ' إصلاح النصوص الإنجليزية والأرقام
                    If col.Name = "MobileNumber" Then
                        ' Keeps only ASCII, Arabic-Indic and extended Arabic-Indic digits, so
                        ' "12-34 56" prints as "123456". The digits are drawn in Arial with the
                        ' non-right-to-left cellFormat.
                        cellValue = Regex.Replace(cellValue,
                                            "[^0-9٠-٩۰-۹]", "")
                        activeFont = fontEnglish
                        activeFormat = cellFormat
                    ElseIf col.Name = "NationalID" Then
                        cellValue = Regex.Replace(cellValue,
                                            "[^0-9٠-٩۰-۹]", "")
                        activeFont = fontEnglish
                        activeFormat = cellFormat
                    End If

                    e.Graphics.DrawString(
                    cellValue,
                    activeFont,
                    Brushes.Black,
                    rect,
                    activeFormat
                )

                    Using border As New Pen(Color.FromArgb(205, 213, 225))
                        e.Graphics.DrawRectangle(border, rect)
                    End Using

                Next

                currentRow += 1
                startY += headerHeight

            End While

            ' This overrides the flag set inside the loop. Pages continue exactly while unread
            ' grid rows remain, including rows that would later be skipped.
            e.HasMorePages = currentRow < dgv.Rows.Count

            ' These resources are created on every page, and every page reaches this cleanup.
            fontTitle.Dispose()
            fontInfo.Dispose()
            fontHeader.Dispose()
            fontCell.Dispose()
            fontEnglish.Dispose()
            headerFormat.Dispose()
            cellFormat.Dispose()

        End Sub

        ' ShowDialog drives the PrintPage calls. Any exception raised while opening or rendering
        ' the preview becomes a generic message.
        Try
            Using printPreview As New PrintPreviewDialog()
                printPreview.Document = printDoc
                printPreview.Width = 1200
                printPreview.Height = 800
                printPreview.StartPosition = FormStartPosition.CenterScreen
                printPreview.ShowDialog(Me)
            End Using

            ' Leaving through Return still runs Finally, so printDoc is disposed on both the
            ' normal path and the error path.
            Return

        Catch

            AppMsg.Error("تعذر فتح معاينة الطباعة.")

        Finally

            printDoc.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Mirrors the students export for the teachers grid. It differs in the title, in taking the
    ''' filter text from its own parameters, in the column weights, and in a 60-unit minimum column
    ''' width.
    ''' </summary>
    Private Sub ExportTeachersReportToPdf(dgv As DataGridView, classFilter As String, groupFilter As String)
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 Then
            Return
        End If

        Dim visibleColumns As List(Of DataGridViewColumn) = dgv.Columns.
        Cast(Of DataGridViewColumn)().
        Where(Function(c) c.Visible).
        OrderBy(Function(c) c.DisplayIndex).
        ToList()

        If visibleColumns.Count = 0 Then
            AppMsg.Info("لا توجد أعمدة مرئية للطباعة")
            Return
        End If

        ' The page setup matches the students export, so MarginBounds and tableWidth come out the
        ' same.
        Dim printDoc As New PrintDocument()

        With printDoc.DefaultPageSettings
            .Landscape = True
            .Margins = New Printing.Margins(25, 25, 25, 25)
        End With

        printDoc.DefaultPageSettings.PaperSize = New PaperSize("A4", 827, 1000)

        ' Shared between BeginPrint and PrintPage. It is the only state carried from one page to
        ' the next.
        Dim currentRow As Integer = 0

        AddHandler printDoc.BeginPrint,
        Sub(sender, e)
            currentRow = 0
        End Sub

        AddHandler printDoc.PrintPage,
        Sub(sender, e)

            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            e.Graphics.TextRenderingHint =
            System.Drawing.Text.TextRenderingHint.ClearTypeGridFit

            Dim fontTitle As New Font("Cairo", 15.0F, FontStyle.Bold)
            Dim fontInfo As New Font("Cairo", 8.5F, FontStyle.Bold)
            Dim fontHeader As New Font("Cairo", 7.5F, FontStyle.Bold)
            Dim fontCell As New Font("Cairo", 7.7F, FontStyle.Regular)
            Dim fontEnglish As New Font("Arial", 8.0F, FontStyle.Regular)

            Dim headerFormat As New StringFormat()
            headerFormat.Alignment = StringAlignment.Center
            headerFormat.LineAlignment = StringAlignment.Center
            headerFormat.FormatFlags =
            StringFormatFlags.DirectionRightToLeft
            headerFormat.Trimming =
            StringTrimming.EllipsisCharacter

            Dim cellFormat As New StringFormat()
            cellFormat.Alignment = StringAlignment.Center
            cellFormat.LineAlignment = StringAlignment.Center
            cellFormat.FormatFlags =
            StringFormatFlags.NoWrap
            cellFormat.Trimming =
            StringTrimming.EllipsisCharacter

            Dim startX As Integer =
            e.MarginBounds.Left

            Dim startY As Integer =
            e.MarginBounds.Top

            Dim tableWidth As Integer =
            Math.Max(1, e.MarginBounds.Width - 2) ' منع التمدد وترك مسافة أمان بسيطة

            Dim titleHeight As Integer = 42

            Dim titleRect As New Rectangle(startX, startY, tableWidth, titleHeight)

            Using titleBg As New SolidBrush(Color.FromArgb(8, 31, 78))
                e.Graphics.FillRectangle(titleBg, titleRect)
            End Using

            e.Graphics.DrawString(
            "تقرير المعلمين",
            fontTitle,
            Brushes.White,
            titleRect,
            headerFormat
        )

            startY += titleHeight

            Dim infoHeight As Integer = 25

            Dim infoRect As New Rectangle(startX, startY, tableWidth, infoHeight)

            Using infoBg As New SolidBrush(Color.FromArgb(234, 241, 251))
                e.Graphics.FillRectangle(infoBg, infoRect)
            End Using

            Using infoTextBrush As New SolidBrush(Color.FromArgb(8, 31, 78))
                e.Graphics.DrawString(
                GetTeachersReportFilterText(classFilter, groupFilter),
                fontInfo,
                infoTextBrush,
                infoRect,
                headerFormat
            )
            End Using

            startY += infoHeight

            ' توسيع أعمدة المعلمين حسب أهميتها مع الحفاظ على عرض الصفحة
            Dim weights As New List(Of Single)

            ' With only the four named columns the total weight is 7.85. A TeacherName column that
            ' is not last gets CInt(948 × 3 / 7.85) = CInt(362.3) = 362.
            For Each col As DataGridViewColumn In visibleColumns
                Select Case col.Name
                    Case "NationalID"
                        weights.Add(1.35F)
                    Case "TeacherName"
                        weights.Add(3.0F)
                    Case "MobileNumber"
                        weights.Add(1.5F)
                    Case "Specialization"
                        weights.Add(2.0F)
                    Case Else
                        weights.Add(1.0F)
                End Select
            Next

            Dim totalWeight As Single = 0

            For Each w In weights
                totalWeight += w
            Next

            If totalWeight <= 0 Then totalWeight = 1

            Dim colWidths As New List(Of Integer)
            Dim accumulated As Integer = 0

            For i As Integer = 0 To visibleColumns.Count - 1

                Dim colWidth As Integer

                If i = visibleColumns.Count - 1 Then
                    colWidth = tableWidth - accumulated
                Else
                    colWidth =
                    CInt(tableWidth *
                    (weights(i) / totalWeight))
                End If

                ' The floor here is 60, so narrow shares and a small final remainder are raised to
                ' 60.
                colWidth = Math.Max(60, colWidth)

                colWidths.Add(colWidth)
                accumulated += colWidth

            Next

            Dim rowHeight As Integer =
            38

            Dim headerHeight As Integer =
            27

            Dim tempX As Integer =
            startX + tableWidth

            For i As Integer = 0 To visibleColumns.Count - 1

                Dim w As Integer =
                colWidths(i)

                tempX -= w

                Dim rect As New Rectangle(tempX, startY, w, rowHeight)

                Using headerBg As New SolidBrush(Color.FromArgb(91, 143, 204))
                    e.Graphics.FillRectangle(headerBg, rect)
                End Using

                e.Graphics.DrawString(
                visibleColumns(i).HeaderText,
                fontHeader,
                Brushes.White,
                rect,
                headerFormat
            )

                Using border As New Pen(Color.White)
                    e.Graphics.DrawRectangle(border, rect)
                End Using

            Next

            startY += rowHeight

            ' As in the students export, hidden rows and the new-row placeholder are skipped, and
            ' rows stop once the next one would cross MarginBounds.Bottom.
            While currentRow <
                  dgv.Rows.Count

                Dim r As DataGridViewRow =
                dgv.Rows(currentRow)

                If r.IsNewRow OrElse
                   Not r.Visible Then

                    currentRow += 1
                    Continue While

                End If

                If startY + headerHeight >
                   e.MarginBounds.Bottom Then

                    e.HasMorePages = True
                    Exit While

                End If

                tempX =
                startX + tableWidth

                For i As Integer = 0 To visibleColumns.Count - 1

                    Dim col As DataGridViewColumn =
                    visibleColumns(i)

                    Dim w As Integer =
                    colWidths(i)

                    tempX -= w

                    Dim rect As New Rectangle(tempX, startY, w, headerHeight)

                    If currentRow Mod 2 = 0 Then

                        Using altBg As New SolidBrush(Color.FromArgb(247, 249, 252))
                            e.Graphics.FillRectangle(altBg, rect)
                        End Using

                    Else

                        e.Graphics.FillRectangle(
                        Brushes.White,
                        rect
                        )

                    End If

                    Dim cellValue As String =
                    Convert.ToString(
                r.Cells(col.Index).FormattedValue
                ).Trim()

                    Dim activeFont As Font =
                fontCell

                    Dim activeFormat As StringFormat =
                headerFormat

                    ' إصلاح النصوص الإنجليزية والأرقام
                    If col.Name = "MobileNumber" OrElse
                       col.Name = "NationalID" Then
                        cellValue = Regex.Replace(cellValue,
                                            "[^0-9٠-٩۰-۹]", "")
                        activeFont = fontEnglish
                        activeFormat = cellFormat
                    End If

                    e.Graphics.DrawString(
                    cellValue,
                    activeFont,
                    Brushes.Black,
                    rect,
                    activeFormat
                )

                    Using border As New Pen(Color.FromArgb(205, 213, 225))
                        e.Graphics.DrawRectangle(border, rect)
                    End Using

                Next

                currentRow += 1
                startY += headerHeight

            End While

            ' Final page decision: another page is requested whenever grid rows remain unread.
            e.HasMorePages = currentRow < dgv.Rows.Count

            fontTitle.Dispose()
            fontInfo.Dispose()
            fontHeader.Dispose()
            fontCell.Dispose()
            fontEnglish.Dispose()
            headerFormat.Dispose()
            cellFormat.Dispose()

        End Sub

        Try
            Using printPreview As New PrintPreviewDialog()
                printPreview.Document = printDoc
                printPreview.Width = 1200
                printPreview.Height = 800
                printPreview.StartPosition = FormStartPosition.CenterScreen
                printPreview.ShowDialog(Me)
            End Using

            ' Disposal is inside the Try after the dialog closes. It therefore runs only when
            ' ShowDialog returns without throwing.
            printDoc.Dispose()

            Return

        Catch

            AppMsg.Error("تعذر فتح معاينة الطباعة.")

        End Try

    End Sub
End Class
