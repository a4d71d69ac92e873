' Builds the attendance-upload review screen inside pnlMainContent as a six-row layout: header,
' step notice, filter toolbar, four counters, grid card and footer. ShowNoorUpload stops the
' result timer and clears the panel. It then assembles the parts through the Create helpers, which
' also assign the form-level fields used elsewhere: the date picker, the grade and class combos,
' the grid, the review checkbox, the prepare button and the counter labels. Only after that does
' it load the grid and restart the timer. The toolbar and footer wire the handlers: a date change
' clears currentNoorBatchId and the review tick before reloading, grade and class changes refilter
' unless noorUpdatingFilters is set, and the prepare button is enabled only while the review box
' is ticked. The remaining helpers size buttons or centre an item inside a host panel.
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Guid.Empty means no current batch. The date handler resets it to this value, so a batch id
    ''' is never carried over to a different date.
    ''' </summary>
    Dim currentNoorBatchId As Guid = Guid.Empty
    ''' <summary>
    ''' Guard read by the grade and class handlers. While it is True their SelectedIndexChanged
    ''' events are ignored, so code can refill or reselect the combos without triggering
    ''' RefreshNoorClassFilter or ApplyNoorViewFilter.
    ''' </summary>
    Dim noorUpdatingFilters As Boolean = False

    ''' <summary>
    ''' InitializeComponent runs first so designer-created controls exist before the fields below
    ''' are set.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' Each cache entry pairs a DateTime with a WeatherInfo under a string key; it starts empty
        ' for every new form.
        zenletraWeatherCache = New Dictionary(Of String, Tuple(Of DateTime, WeatherInfo))()
        ' The path sits under the machine-wide common application data folder. Path.Combine only
        ' builds the string and neither creates the folder nor checks that the file exists.
        ComplexSchoolsFile = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "DRAVOVO", "complex-schools.ini")
    End Sub

    Private Sub ShowNoorUpload()
        ' Stopped before anything else so no tick runs against controls that ClearMainContent is
        ' about to remove. It is restarted only at the end of the Try, so a failed build leaves it
        ' stopped.
        StopNoorResultTimer()

        Try
            ' Called inside the Try so that a failure here ends in the error box rather than an
            ' unhandled exception.
            EnsureNoorUploadTables()
            ' Layout is suspended while dozens of controls are added. Because ResumeLayout sits in
            ' Finally, layout resumes even when building throws, although the panel may then be
            ' left partly filled.
            pnlMainContent.SuspendLayout()

            ClearMainContent()
            pnlMainContent.BackColor = Color.FromArgb(242, 247, 247)
            pnlMainContent.Padding = New Padding(16, 10, 16, 10)
            pnlMainContent.RightToLeft = RightToLeft.Yes

            ' Five rows are fixed (62, 32, 72, 44 and 76, which sum to 286) and the grid row takes
            ' the rest. For example, a 700-pixel panel minus its 20 pixels of vertical padding
            ' gives the grid 680 − 286 = 394 pixels.
            Dim mainLayout As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 6,
                .BackColor = Color.Transparent,
                .RightToLeft = RightToLeft.Yes
            }

            mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 62.0F))
            mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32.0F))
            mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 72.0F))
            mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))
            mainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 76.0F))

            mainLayout.Controls.Add(CreateNoorUploadHeader(), 0, 0)

            Dim workflowNotice As New Label() With {
                .Dock = DockStyle.Fill,
                .Text = "١  مراجعة التحضير     ←     ٢  تعبئة الغياب والتأخر في نور     ←     ٣  المراجعة والحفظ في نور",
                .Font = New Font("Cairo", 8.0F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(15, 111, 88),
                .TextAlign = ContentAlignment.MiddleCenter
            }

            mainLayout.Controls.Add(workflowNotice, 0, 1)

            mainLayout.Controls.Add(CreateNoorUploadToolbar(), 0, 2)

            ' Four equal 25% columns, one for each counter label.
            Dim statusBar As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 4,
                .RowCount = 1
            }

            For index As Integer = 1 To 4
                statusBar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
            Next

            ' The counters are kept in form fields so other code can rewrite their text; each
            ' starts at zero.
            lblNoorAbsence = CreateNoorCounterLabel("غياب: 0", Color.FromArgb(155, 77, 55))
            lblNoorLate = CreateNoorCounterLabel("تأخر: 0", Color.FromArgb(160, 111, 28))
            lblNoorReadyCount = CreateNoorCounterLabel("بانتظار الرفع: 0", Color.FromArgb(0, 130, 95))
            lblNoorSavedCount = CreateNoorCounterLabel("حُفظ بتأكيد المستخدم: 0", Color.FromArgb(40, 107, 156))

            statusBar.Controls.Add(lblNoorAbsence, 0, 0)
            statusBar.Controls.Add(lblNoorLate, 1, 0)
            statusBar.Controls.Add(lblNoorReadyCount, 2, 0)
            statusBar.Controls.Add(lblNoorSavedCount, 3, 0)
            mainLayout.Controls.Add(statusBar, 0, 3)
            mainLayout.Controls.Add(CreateNoorUploadGridCard(), 0, 4)
            mainLayout.Controls.Add(CreateNoorUploadFooter(), 0, 5)
            ' The finished layout is attached only after every child exists, so it is laid out
            ' once when layout resumes.
            pnlMainContent.Controls.Add(mainLayout)

            ' Loading comes after construction because the loader and the handlers read the fields
            ' the Create helpers just assigned.
            LoadNoorUploadGrid()
            StartNoorResultTimer()

        Catch ex As Exception
            ' The exception text is appended to the caption line so the user sees the cause; the
            ' screen stays as far as it was built.
            MessageBox.Show("تعذر فتح مراجعة الغياب والتأخر:" & Environment.NewLine & ex.Message, "الرفع إلى نور", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            pnlMainContent.ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' Title and subtitle stacked on a white card.
    ''' </summary>
    Private Function CreateNoorUploadHeader() As Control
        Dim host As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Padding = New Padding(16, 4, 16, 4),
            .Margin = New Padding(0, 0, 0, 6)
        }
        Dim title As New Label() With {
            .Dock = DockStyle.Top,
            .Height = 28,
            .Text = "رفع الغياب والتأخر إلى نور",
            .Font = New Font("Cairo", 12.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(18, 67, 59),
            .RightToLeft = RightToLeft.No,
            .TextAlign = ContentAlignment.MiddleRight
        }
        Dim subtitle As New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "راجع التحضير هنا، ثم تابع كل صف وفصل من لوحة DRAVOVO داخل نور.",
            .Font = New Font("Cairo", 8.0F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(100, 120, 125),
            .RightToLeft = RightToLeft.No,
            .TextAlign = ContentAlignment.MiddleRight
        }
        ' Subtitle is added before title on purpose. Docking is processed in reverse z-order, so
        ' the title docks to the top first and takes its 28 pixels, and the Fill subtitle gets
        ' what remains instead of covering it.
        host.Controls.Add(subtitle)
        host.Controls.Add(title)
        Return host
    End Function

    ''' <summary>
    ''' The first row (22 pixels) holds captions and the second row holds the matching inputs, one
    ''' column each.
    ''' </summary>
    Private Function CreateNoorUploadToolbar() As Control
        Dim toolbar As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 2,
            .BackColor = Color.White,
            .Padding = New Padding(12, 5, 12, 5),
            .Margin = New Padding(0, 0, 0, 5),
            .RightToLeft = RightToLeft.Yes
        }

        For index As Integer = 1 To 4
            toolbar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        Next
        toolbar.RowStyles.Add(New RowStyle(SizeType.Absolute, 22.0F))
        toolbar.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' Caption index equals column index, so each caption sits above its control in row 1.
        Dim labels = New String() {"تاريخ التحضير", "تصفية الصف", "تصفية الفصل", "متابعة العمل"}
        For index As Integer = 0 To 3
            Dim lbl As New Label() With {
                .Text = labels(index),
                .Dock = DockStyle.Fill,
                .Font = New Font("Cairo", 8.5F, FontStyle.Regular),
                .ForeColor = Color.FromArgb(91, 116, 119),
                .TextAlign = ContentAlignment.MiddleRight
            }
            toolbar.Controls.Add(lbl, index, 0)
        Next

        ' Value is set in the initializer, before the ValueChanged handler is attached, so the
        ' initial today date does not trigger a reload.
        dtpNoorUploadDate = New DateTimePicker() With {
            .Dock = DockStyle.Fill,
            .Format = DateTimePickerFormat.Custom,
            .CustomFormat = "dd/MM/yyyy",
            .Font = New Font("Cairo", 8.5F),
            .Value = Date.Today,
            .Margin = New Padding(5, 4, 5, 4)
        }

        cboNoorGrade = New ComboBox() With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Cairo", 8.5F),
            .Margin = New Padding(5, 4, 5, 4)
        }

        cboNoorClass = New ComboBox() With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Cairo", 8.5F),
            .Margin = New Padding(5, 4, 5, 4)
        }

        btnNoorRefresh = CreateNoorActionButton("تحديث البيانات", Color.FromArgb(237, 245, 244), Color.FromArgb(18, 91, 79))
        toolbar.Controls.Add(dtpNoorUploadDate, 0, 1)
        toolbar.Controls.Add(cboNoorGrade, 1, 1)
        toolbar.Controls.Add(cboNoorClass, 2, 1)
        toolbar.Controls.Add(btnNoorRefresh, 3, 1)

        ' A new date invalidates the earlier batch and the review confirmation. Unticking
        ' chkNoorReviewed also disables the prepare button through the footer's CheckedChanged
        ' handler, so the user must confirm again.
        AddHandler dtpNoorUploadDate.ValueChanged,
            Sub(sender, e)
                currentNoorBatchId = Guid.Empty
                chkNoorReviewed.Checked = False
                LoadNoorUploadGrid()
            End Sub
        ' The class list is refreshed before the filter runs so the filter sees classes that
        ' belong to the newly chosen grade.
        AddHandler cboNoorGrade.SelectedIndexChanged,
            Sub(sender, e)
                If noorUpdatingFilters = False Then
                    RefreshNoorClassFilter()
                    ApplyNoorViewFilter()
                End If
            End Sub
        AddHandler cboNoorClass.SelectedIndexChanged,
            Sub(sender, e)
                If noorUpdatingFilters = False Then
                    ApplyNoorViewFilter()
                End If
            End Sub
        ' Results are imported before the reload so the grid shows them straight away.
        AddHandler btnNoorRefresh.Click,
            Sub(sender, e)
                ImportNoorBridgeResults()
                LoadNoorUploadGrid()
            End Sub

        Return toolbar
    End Function

    ''' <summary>
    ''' Columns are created by hand because AutoGenerateColumns is False. Each column's Name is the
    ''' key by which cells are addressed.
    ''' </summary>
    Private Function CreateNoorUploadGridCard() As Control
        Dim host As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Margin = New Padding(0),
            .Padding = New Padding(8)
        }

        dgvNoorUpload = New DataGridView()
        dgvNoorUpload.Name = "dgvNoorUpload"
        dgvNoorUpload.Dock = DockStyle.Fill
        dgvNoorUpload.BackgroundColor = Color.White
        dgvNoorUpload.BorderStyle = BorderStyle.None
        dgvNoorUpload.AllowUserToAddRows = False
        dgvNoorUpload.AllowUserToDeleteRows = False
        dgvNoorUpload.AllowUserToResizeRows = False
        dgvNoorUpload.MultiSelect = False
        dgvNoorUpload.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvNoorUpload.AutoGenerateColumns = False
        dgvNoorUpload.RowHeadersVisible = False
        dgvNoorUpload.RightToLeft = RightToLeft.Yes
        dgvNoorUpload.EnableHeadersVisualStyles = False
        dgvNoorUpload.ColumnHeadersHeight = 30
        dgvNoorUpload.RowTemplate.Height = 28
        dgvNoorUpload.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        dgvNoorUpload.Font = New Font("Cairo", 8.0F, FontStyle.Regular)
        dgvNoorUpload.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(8, 37, 88)
        dgvNoorUpload.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgvNoorUpload.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
        dgvNoorUpload.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dgvNoorUpload.DefaultCellStyle.SelectionBackColor = Color.FromArgb(225, 239, 252)
        dgvNoorUpload.DefaultCellStyle.SelectionForeColor = Color.FromArgb(25, 45, 75)
        dgvNoorUpload.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 250, 253)
        dgvNoorUpload.AllowUserToResizeRows = False
        dgvNoorUpload.AllowUserToResizeColumns = False
        dgvNoorUpload.AllowUserToOrderColumns = False
        dgvNoorUpload.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgvNoorUpload.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing

        ' Selection checkbox column, explicitly left editable so rows can be ticked.
        Dim selectedColumn As New DataGridViewCheckBoxColumn()
        selectedColumn.Name = "Selected"
        selectedColumn.HeaderText = "تحديد"
        selectedColumn.Width = 40
        selectedColumn.ReadOnly = False
        dgvNoorUpload.Columns.Add(selectedColumn)

        AddNoorGridTextColumn("NationalID", "رقم الطالب", 105)
        AddNoorGridTextColumn("StudentName", "اسم الطالب", 210)
        AddNoorGridTextColumn("GradeName", "الصف", 65)
        AddNoorGridTextColumn("ClassName", "الفصل", 80)
        AddNoorGridTextColumn("AttendanceStatus", "حالة DRAVOVO", 70)
        AddNoorGridTextColumn("NoorStatus", "حالة نور", 105)
        AddNoorGridTextColumn("UploadState", "حالة الرفع", 65)

        ' Fill makes this column absorb the leftover width with a minimum of 110 pixels. The fixed
        ' columns sum to 740 pixels, so a grid about 900 pixels wide leaves it roughly 160 pixels,
        ' less borders and scrollbar.
        Dim resultColumn As New DataGridViewTextBoxColumn()
        resultColumn.Name = "ResultMessage"
        resultColumn.HeaderText = "النتيجة"
        resultColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        resultColumn.MinimumWidth = 110
        resultColumn.ReadOnly = True
        dgvNoorUpload.Columns.Add(resultColumn)

        ' Each row carries these keys without showing them to the user.
        AddNoorHiddenColumn("AttendanceID")
        AddNoorHiddenColumn("ContactID")

        ' Cell display is adjusted per cell at paint time rather than by changing the stored
        ' values.
        AddHandler dgvNoorUpload.CellFormatting, AddressOf NoorUploadGrid_CellFormatting
        host.Controls.Add(dgvNoorUpload)
        Return host
    End Function

    ''' <summary>
    ''' Status text takes the flexible width, and the two buttons get fixed widths of 245 and 90
    ''' pixels. The 26-pixel first row holds the review checkbox.
    ''' </summary>
    Private Function CreateNoorUploadFooter() As Control
        Dim footer As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 2,
            .BackColor = Color.White,
            .Margin = New Padding(0, 8, 0, 0),
            .Padding = New Padding(10, 5, 10, 5),
            .RightToLeft = RightToLeft.Yes
        }
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 245.0F))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90.0F))
        footer.RowStyles.Add(New RowStyle(SizeType.Absolute, 26.0F))
        footer.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        chkNoorReviewed = New CheckBox() With {
            .Dock = DockStyle.Fill,
            .Text = "راجعت التحضير وحالات الغياب والتأخر والمدرسة جاهزة للرفع",
            .Font = New Font("Cairo", 8.0F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(34, 94, 78)
        }
        footer.Controls.Add(chkNoorReviewed, 0, 0)
        ' Spanning all three columns gives the long confirmation text the full footer width.
        footer.SetColumnSpan(chkNoorReviewed, 3)

        lblNoorStatus = New Label() With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Cairo", 8.5F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(85, 111, 119),
            .TextAlign = ContentAlignment.MiddleRight,
            .AutoEllipsis = True,
            .Text = "جهّز القائمة ثم اختر الصف والفصل داخل نور."
        }

        btnNoorPrepare = CreateNoorActionButton("تجهيز القائمة وفتح نور", Color.FromArgb(8, 126, 101), Color.White)
        ' Starts disabled; only ticking the review box enables it.
        btnNoorPrepare.Enabled = False
        Dim btnReturn As Button = CreateNoorActionButton("رجوع", Color.FromArgb(238, 244, 244), Color.FromArgb(32, 75, 70))
        ' Enabled always mirrors the checkbox, so unticking it, by hand or through a date change,
        ' disables preparation again.
        AddHandler chkNoorReviewed.CheckedChanged, Sub() btnNoorPrepare.Enabled = chkNoorReviewed.Checked
        AddHandler btnNoorPrepare.Click, Sub() PrepareNoorUploadBatch()
        ' The timer is stopped before leaving, matching the stop that ShowNoorUpload does on
        ' entry, so it does not keep running behind the dashboard.
        AddHandler btnReturn.Click, Sub()
                                        StopNoorResultTimer()
                                        ShowDashboard()
                                    End Sub

        footer.Controls.Add(lblNoorStatus, 0, 1)
        footer.Controls.Add(btnNoorPrepare, 1, 1)
        footer.Controls.Add(btnReturn, 2, 1)
        Return footer
    End Function

    ''' <summary>
    ''' UseVisualStyleBackColor is False and the border size is zero so the flat button shows the
    ''' given colours without an outline. AutoEllipsis trims text that does not fit.
    ''' </summary>
    Private Function CreateNoorActionButton(textValue As String, backgroundColor As Color, foregroundColor As Color) As Button
        Dim actionButton As New Button() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(5, 2, 5, 2),
            .Text = textValue,
            .Font = New Font("Cairo", 8.5F, FontStyle.Regular),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = backgroundColor,
            .ForeColor = foregroundColor,
            .Cursor = Cursors.Hand,
            .UseVisualStyleBackColor = False,
            .UseCompatibleTextRendering = False,
            .Padding = New Padding(5, 0, 5, 0),
            .TextAlign = ContentAlignment.MiddleCenter,
            .AutoEllipsis = True
        }
        actionButton.FlatAppearance.BorderSize = 0
        Return actionButton
    End Function

    ''' <summary>
    ''' Docking and anchoring are cleared so the container does not override the explicit Size.
    ''' </summary>
    Private Sub SetNoorCompactButton(button As Button, buttonWidth As Integer, buttonHeight As Integer)
        button.Dock = DockStyle.None
        button.Anchor = AnchorStyles.None
        button.Size = New Size(buttonWidth, buttonHeight)
        button.Margin = New Padding(4)
    End Sub

    ''' <summary>
    ''' Same as SetNoorCompactButton but with zero margin, for non-button toolbar items.
    ''' </summary>
    Private Sub SetNoorToolbarItemSize(item As Control, itemWidth As Integer, itemHeight As Integer)
        item.Dock = DockStyle.None
        item.Anchor = AnchorStyles.None
        item.Size = New Size(itemWidth, itemHeight)
        item.Margin = New Padding(0)
    End Sub

    ''' <summary>
    ''' Wraps the item in a filling panel so the item keeps its own size. The Resize and Layout
    ''' handlers re-centre it whenever the host changes, and the direct call positions it once
    ''' immediately.
    ''' </summary>
    Private Function CreateNoorToolbarHost(item As Control) As Panel
        Dim host As New Panel()
        host.Dock = DockStyle.Fill
        host.Margin = New Padding(3, 0, 3, 0)
        host.BackColor = Color.Transparent

        item.Dock = DockStyle.None
        item.Anchor = AnchorStyles.None
        host.Controls.Add(item)

        AddHandler host.Resize, Sub() CenterNoorToolbarItem(host, item)
        AddHandler host.Layout, Sub() CenterNoorToolbarItem(host, item)
        CenterNoorToolbarItem(host, item)

        Return host
    End Function

    ''' <summary>
    ''' Integer division centres the item, and Math.Max pins it to the top-left when it is larger
    ''' than the host. For example, a 200×40 host with a 120×30 item gives Left 40 and Top 5, while
    ''' a 100-wide host with the same item gives −10, which is clamped to 0.
    ''' </summary>
    Private Sub CenterNoorToolbarItem(host As Panel, item As Control)
        item.Left = Math.Max(0, (host.ClientSize.Width - item.Width) \ 2)
        item.Top = Math.Max(0, (host.ClientSize.Height - item.Height) \ 2)
    End Sub

End Class
