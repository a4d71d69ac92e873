' Lets the user pick an Excel workbook and preview one worksheet in a grid with a checkbox on each
' row. Five combo boxes map the grid's columns to teacher fields, and the ticked rows are imported
' one at a time through DbHelper.AddTeacherFromImport. Load rebuilds the designer controls into a
' layout made in code. Choosing a file runs LoadExcelPreview, which reads the sheet over OLE DB
' into excelData, binds it to dgvPreview, adds the selection column and fills the combos.
' excelData and the combo selections are the state the import button reads, so nothing is imported
' until a sheet has loaded, and the Clear button puts that state back to empty.
Imports System.Data.OleDb

Public Class FrmImportTeachersExcel
    ''' <summary>
    ''' Column header cell that draws a checkbox instead of text. A click on it ticks or clears the
    ''' ImportSelected cell of every row. IsChecked is its only state and starts as True, matching
    ''' ConfigureImportSelectionColumn, which ticks every row when it adds the column.
    ''' </summary>
    Private Class SelectAllCheckBoxHeaderCell
        Inherits DataGridViewColumnHeaderCell

        Public Property IsChecked As Boolean = True

        Protected Overrides Sub Paint(graphics As Graphics,
                                      clipBounds As Rectangle,
                                      cellBounds As Rectangle,
                                      rowIndex As Integer,
                                      cellState As DataGridViewElementStates,
                                      value As Object,
                                      formattedValue As Object,
                                      errorText As String,
                                      cellStyle As DataGridViewCellStyle,
                                      advancedBorderStyle As DataGridViewAdvancedBorderStyle,
                                      paintParts As DataGridViewPaintParts)
            ' Removing ContentForeground and passing an empty formatted value makes the base class
            ' paint the background and borders but no header text, which leaves the cell free for
            ' the checkbox glyph.
            Dim partsWithoutContent = paintParts And Not DataGridViewPaintParts.ContentForeground

            MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, "", errorText, cellStyle, advancedBorderStyle, partsWithoutContent)

            ' The glyph state follows IsChecked alone; the header never shows an indeterminate
            ' state, even when only some rows are ticked.
            Dim state = If(IsChecked, Windows.Forms.VisualStyles.CheckBoxState.CheckedNormal, Windows.Forms.VisualStyles.CheckBoxState.UncheckedNormal)
            Dim glyphSize = CheckBoxRenderer.GetGlyphSize(graphics, state)
            ' Centres the glyph using integer division. For example, a 46-pixel-wide header and a
            ' 13-pixel glyph give x = Left + (46 - 13) \ 2 = Left + 16.
            Dim x = cellBounds.Left + (cellBounds.Width - glyphSize.Width) \ 2
            Dim y = cellBounds.Top + (cellBounds.Height - glyphSize.Height) \ 2

            CheckBoxRenderer.DrawCheckBox(graphics, New Point(x, y), state)
        End Sub

        Protected Overrides Sub OnMouseClick(e As DataGridViewCellMouseEventArgs)
            MyBase.OnMouseClick(e)

            ' A header cell that is not attached to a grid has no rows to update.
            If Me.DataGridView Is Nothing Then Return

            Dim newValue = Not IsChecked
            IsChecked = newValue

            ' Each assignment raises the grid's CellValueChanged, whose handler recomputes
            ' IsChecked from the rows. Setting newValue again after the loop restores the toggled
            ' state; this matters when the grid has no rows, because the recompute then yields
            ' False.
            For Each row As DataGridViewRow In Me.DataGridView.Rows
                If row.IsNewRow Then Continue For
                row.Cells(ImportSelectColumnName).Value = newValue
            Next

            IsChecked = newValue
            ' EndEdit commits any checkbox edit still in progress, and InvalidateCell repaints the
            ' header glyph with its new state.
            Me.DataGridView.EndEdit()
            Me.DataGridView.InvalidateCell(Me)
        End Sub
    End Class

    ''' <summary>
    ''' Combo entry that pairs a DataTable column name (Value), used later to index DataRows, with a
    ''' caption (Display). A ComboBox shows ToString, so the user sees the caption while the code
    ''' reads Value through GetComboItemValue.
    ''' </summary>
    Private Class ComboColumnItem
        Public Property Value As String
        Public Property Display As String

        Public Sub New(rawValue As String, displayText As String)
            Value = rawValue
            Display = displayText
        End Sub

        Public Overrides Function ToString() As String
            Return Display
        End Function

    End Class
    ''' <summary>
    ''' Table filled by LoadExcelPreview and bound to dgvPreview. It is Nothing until a sheet loads
    ''' and again after Clear; btnImport_Click treats Nothing or zero rows as no file chosen.
    ''' </summary>
    Dim excelData As DataTable
    ''' <summary>
    ''' Path of the last file picked in the dialog; set by btnSelectExcel_Click and reset by the
    ''' Clear button.
    ''' </summary>
    Dim selectedExcelFile As String = ""

    ''' <summary>
    ''' Both labels are created in BuildModernTeachersImportLayout and stay Nothing before it runs,
    ''' which is why every caller tests them before use.
    ''' </summary>
    Private modernPreviewHint As Label
    Private modernPreviewCount As Label
    ''' <summary>
    ''' Name of the unbound checkbox column inserted at index 0 of dgvPreview. The header cell, the
    ''' edit handlers and GetSelectedImportRows all find the column by this name.
    ''' </summary>
    Private Const ImportSelectColumnName As String = "ImportSelected"

    Private Sub FrmImportTeachersExcel_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' With every button's DialogResult set to None, clicking a button never closes a modal
        ' form by itself; closing happens only through the Close calls in the handlers.
        Me.DialogResult = DialogResult.None
        btnSelectExcel.DialogResult = DialogResult.None
        btnImport.DialogResult = DialogResult.None
        btnClose.DialogResult = DialogResult.None

        ' Borderless and docked to fill. Dock only takes effect when the form is hosted as a child
        ' control rather than shown as a top-level window.
        FormBorderStyle = FormBorderStyle.None
        ControlBox = False
        ShowIcon = False
        ShowInTaskbar = False
        WindowState = FormWindowState.Normal
        Dock = DockStyle.Fill
        Padding = New Padding(0)
        Margin = New Padding(0)

        Text = "استيراد المعلمين من Excel"
        RightToLeft = RightToLeft.Yes
        RightToLeftLayout = True
        BackColor = Color.FromArgb(244, 247, 251)

        ' The layout must be built before the lines below, because it creates modernPreviewHint
        ' and re-parents the grid and labels that these lines set up.
        BuildModernTeachersImportLayout()
        dgvPreview.Visible = False
        If modernPreviewHint IsNot Nothing Then
            modernPreviewHint.Visible = True
            modernPreviewHint.BringToFront()
        End If
        ' Same starting texts that the Clear button restores, so Load and Clear leave the form in
        ' the same state.
        lblExcelPath.Text = "لم يتم اختيار ملف"
        lblProgress.Text = "جاهز للاستيراد"
        prgImport.Visible = False
    End Sub

    ''' <summary>
    ''' Rebuilds the whole form in code. The designer controls are kept as objects but moved into a
    ''' five-row TableLayoutPanel: header, file row, preview, column mapping and actions. Where the
    ''' new layout adds its own buttons, the designer ones are hidden or have their Enabled state
    ''' mirrored.
    ''' </summary>
    Private Sub BuildModernTeachersImportLayout()
        SuspendLayout()

        ' Each designer control is detached before Controls.Clear so it is not left inside a
        ' designer container that is discarded; it is then added to one of the new panels below.
        btnSelectExcel.Parent = Nothing
        btnImport.Parent = Nothing
        btnClose.Parent = Nothing
        lblExcelPath.Parent = Nothing
        lblProgress.Parent = Nothing
        prgImport.Parent = Nothing
        dgvPreview.Parent = Nothing
        cmbNationalIDColumn.Parent = Nothing
        cmbNameColumn.Parent = Nothing
        cmbPhoneColumn.Parent = Nothing
        cmbSpecializationColumn.Parent = Nothing
        cmbSubjectColumn.Parent = Nothing
        Controls.Clear()

        Dim rootLayout As New TableLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .Height = 500,
        .Margin = New Padding(0),
        .Padding = New Padding(10, 8, 10, 6),
        .BackColor = Color.FromArgb(244, 247, 251),
        .RightToLeft = RightToLeft.No,
        .ColumnCount = 1,
        .RowCount = 5
    }
        ' Row heights: 76 for the header, 56 for the file row, 104 for mapping and 60 for actions.
        ' The preview row takes the remaining 100 percent, so it is the only row that grows with
        ' the form.
        rootLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 76.0F))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 56.0F))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 104.0F))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 60.0F))
        Controls.Add(rootLayout)

        Dim headerPanel As New Panel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0, 0, 0, 5),
        .Padding = New Padding(18, 8, 18, 8),
        .BackColor = Color.White
    }
        Dim headerAccent As New Panel() With {
        .Dock = DockStyle.Right,
        .Width = 7,
        .BackColor = Color.FromArgb(22, 190, 178)
    }
        Dim headerTitle As New Label() With {
        .Text = "استيراد المعلمين من Excel",
        .Dock = DockStyle.Top,
        .Height = 34,
        .Margin = New Padding(0),
        .Font = New Font("Cairo", 11.5F, FontStyle.Bold),
        .ForeColor = Color.FromArgb(18, 38, 75),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.No
    }
        Dim headerSubtitle As New Label() With {
        .Text = "اختر الملف، راجع البيانات، اربط الأعمدة ثم نفّذ الاستيراد",
        .Dock = DockStyle.Bottom,
        .Margin = New Padding(0),
        .Font = New Font("Cairo", 7.8F),
        .ForeColor = Color.FromArgb(120, 130, 145),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.No
    }
        headerPanel.Controls.Add(headerSubtitle)
        headerPanel.Controls.Add(headerTitle)
        headerPanel.Controls.Add(headerAccent)
        rootLayout.Controls.Add(headerPanel, 0, 0)

        Dim fileLayout As New TableLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0, 0, 0, 5),
        .Padding = New Padding(8, 4, 8, 4),
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.No,
        .ColumnCount = 2,
        .RowCount = 1
    }
        fileLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' The path cell takes all the width left over after the fixed 210-pixel column that holds
        ' the choose button.
        fileLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 210.0F))

        ' A 1-pixel padding on a grey panel, with the label filling it, draws a thin border around
        ' the path text.
        Dim filePathBorder As New Panel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0, 0, 10, 0),
        .Padding = New Padding(1),
        .BackColor = Color.FromArgb(202, 210, 222)
    }
        lblExcelPath.Dock = DockStyle.Fill
        lblExcelPath.Margin = New Padding(0)
        lblExcelPath.Padding = New Padding(12, 0, 12, 0)
        lblExcelPath.BackColor = Color.FromArgb(249, 250, 252)
        lblExcelPath.ForeColor = Color.FromArgb(95, 105, 120)
        lblExcelPath.Font = New Font("Cairo", 8.0F)
        lblExcelPath.TextAlign = ContentAlignment.MiddleRight
        lblExcelPath.RightToLeft = RightToLeft.Yes
        filePathBorder.Controls.Add(lblExcelPath)

        ' The designer button stays hidden but keeps its Click handler and Enabled state. The
        ' visible replacement calls the same handler, and EnabledChanged copies Enabled across, so
        ' disabling btnSelectExcel during an import also disables the visible button.
        btnSelectExcel.Visible = False
        Dim btnChooseExcelVisible As New Button()

        btnChooseExcelVisible.Name = "btnChooseExcelVisible"
        btnChooseExcelVisible.Text = "اختيار ملف Excel"
        btnChooseExcelVisible.Dock = DockStyle.Fill
        btnChooseExcelVisible.Margin = New Padding(0)
        btnChooseExcelVisible.Padding = New Padding(0)
        btnChooseExcelVisible.AutoSize = False

        btnChooseExcelVisible.BackColor = Color.FromArgb(20, 78, 145)
        btnChooseExcelVisible.ForeColor = Color.White
        btnChooseExcelVisible.FlatStyle = FlatStyle.Flat
        btnChooseExcelVisible.FlatAppearance.BorderSize = 0

        btnChooseExcelVisible.Font = New Font("Cairo", 8.5F, FontStyle.Bold)
        btnChooseExcelVisible.TextAlign = ContentAlignment.MiddleCenter
        btnChooseExcelVisible.RightToLeft = RightToLeft.Yes

        btnChooseExcelVisible.UseVisualStyleBackColor = False
        btnChooseExcelVisible.Cursor = Cursors.Hand

        AddHandler btnChooseExcelVisible.Click, AddressOf btnSelectExcel_Click
        AddHandler btnSelectExcel.EnabledChanged, Sub() btnChooseExcelVisible.Enabled = btnSelectExcel.Enabled

        fileLayout.Controls.Add(filePathBorder, 0, 0)
        fileLayout.Controls.Add(btnChooseExcelVisible, 1, 0)

        rootLayout.Controls.Add(fileLayout, 0, 1)

        Dim previewLayout As New TableLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0, 0, 0, 5),
        .Padding = New Padding(8, 2, 8, 4),
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.No,
        .ColumnCount = 1,
        .RowCount = 2
    }
        previewLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        previewLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 26.0F))
        previewLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim previewHeaderLayout As New TableLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .RightToLeft = RightToLeft.Yes,
        .ColumnCount = 2,
        .RowCount = 1
    }
        previewHeaderLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        previewHeaderLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150.0F))

        Dim previewTitle As New Label() With {
        .Text = "معاينة بيانات ملف Excel",
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Font = New Font("Cairo", 8.5F, FontStyle.Bold),
        .ForeColor = Color.FromArgb(18, 38, 75),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.No
    }
        ' Row-count label beside the preview title; LoadExcelPreview sets it and the Clear button
        ' resets it.
        modernPreviewCount = New Label() With {
        .Text = "لا توجد بيانات",
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Font = New Font("Cairo", 7.2F),
        .ForeColor = Color.FromArgb(120, 130, 145),
        .TextAlign = ContentAlignment.MiddleLeft,
        .RightToLeft = RightToLeft.Yes
    }
        previewHeaderLayout.Controls.Add(previewTitle, 0, 0)
        previewHeaderLayout.Controls.Add(modernPreviewCount, 1, 0)

        Dim gridBorder As New Panel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(1),
        .BackColor = Color.FromArgb(202, 210, 222)
    }
        Dim gridHost As New Panel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .BackColor = Color.White
    }
        gridBorder.Controls.Add(gridHost)
        ' The grid starts read-only. ConfigureImportSelectionColumn later unlocks the grid and
        ' locks each data column again, so only the checkbox can be edited.
        StyleTeachersImportGrid(dgvPreview)
        dgvPreview.Dock = DockStyle.Fill
        dgvPreview.Margin = New Padding(0)
        ' The hint label shares gridHost with the grid and is brought to the front, so it covers
        ' the empty grid until LoadExcelPreview hides it.
        modernPreviewHint = New Label() With {
        .Text = "اختر ملف Excel لعرض المعاينة هنا",
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .BackColor = Color.White,
        .ForeColor = Color.FromArgb(125, 135, 150),
        .Font = New Font("Cairo", 9.0F),
        .TextAlign = ContentAlignment.MiddleCenter,
        .RightToLeft = RightToLeft.Yes
    }
        gridHost.Controls.Add(dgvPreview)
        gridHost.Controls.Add(modernPreviewHint)
        modernPreviewHint.BringToFront()

        previewLayout.Controls.Add(previewHeaderLayout, 0, 0)
        previewLayout.Controls.Add(gridBorder, 0, 1)
        rootLayout.Controls.Add(previewLayout, 0, 2)

        Dim mappingLayout As New TableLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0, 0, 0, 5),
        .Padding = New Padding(8, 2, 8, 3),
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.No,
        .ColumnCount = 1,
        .RowCount = 2
    }
        mappingLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        mappingLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 24.0F))
        mappingLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim mappingHeaderLayout As New TableLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .RightToLeft = RightToLeft.Yes,
        .ColumnCount = 2,
        .RowCount = 1
    }
        mappingHeaderLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        mappingHeaderLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 315.0F))

        Dim mappingTitle As New Label() With {
        .Text = "ربط أعمدة ملف Excel",
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Font = New Font("Cairo", 8.5F, FontStyle.Bold),
        .ForeColor = Color.FromArgb(18, 38, 75),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.No
    }
        Dim mappingHint As New Label() With {
        .Text = "الحقول المطلوبة: اسم المعلم ورقم الجوال",
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Font = New Font("Cairo", 7.1F),
        .ForeColor = Color.FromArgb(165, 80, 80),
        .TextAlign = ContentAlignment.MiddleLeft,
        .RightToLeft = RightToLeft.Yes
    }
        mappingHeaderLayout.Controls.Add(mappingTitle, 0, 0)
        mappingHeaderLayout.Controls.Add(mappingHint, 1, 0)

        Dim mappingFieldsLayout As New TableLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(0),
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.No,
        .ColumnCount = 5,
        .RowCount = 1
    }
        ' Five equal 20 percent columns, one for each mapped field.
        For i As Integer = 0 To 4
            mappingFieldsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20.0F))
        Next

        ' Fields are placed from column 4 down to 0 in a left-to-right layout, so the national ID
        ' field sits rightmost and the fields read right to left. Only name and phone are marked
        ' required, matching the checks in btnImport_Click.
        mappingFieldsLayout.Controls.Add(CreateTeachersMappingField("رقم الهوية", cmbNationalIDColumn, False), 4, 0)
        mappingFieldsLayout.Controls.Add(CreateTeachersMappingField("اسم المعلم", cmbNameColumn, True), 3, 0)
        mappingFieldsLayout.Controls.Add(CreateTeachersMappingField("رقم الجوال", cmbPhoneColumn, True), 2, 0)
        mappingFieldsLayout.Controls.Add(CreateTeachersMappingField("التخصص", cmbSpecializationColumn, False), 1, 0)
        mappingFieldsLayout.Controls.Add(CreateTeachersMappingField("مادة التدريس", cmbSubjectColumn, False), 0, 0)

        mappingLayout.Controls.Add(mappingHeaderLayout, 0, 0)
        mappingLayout.Controls.Add(mappingFieldsLayout, 0, 1)
        rootLayout.Controls.Add(mappingLayout, 0, 3)

        Dim actionLayout As New TableLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(8, 5, 8, 5),
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.No,
        .ColumnCount = 3,
        .RowCount = 1
    }
        actionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 54.0F))
        actionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' Action row: a fixed 54-pixel cell for the back icon, the progress area stretching in the
        ' middle, and a fixed 305-pixel cell for the buttons.
        actionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 305.0F))

        Dim progressPanel As New Panel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0, 0, 10, 0),
        .Padding = New Padding(8, 0, 8, 0),
        .BackColor = Color.White
    }
        ' The label docks to the top and the 7-pixel bar to the bottom of the same panel, so the
        ' text sits above the bar.
        lblProgress.Dock = DockStyle.Top
        lblProgress.Height = 20
        lblProgress.Font = New Font("Cairo", 7.3F)
        lblProgress.ForeColor = Color.FromArgb(95, 105, 120)
        lblProgress.TextAlign = ContentAlignment.MiddleLeft
        lblProgress.RightToLeft = RightToLeft.Yes
        prgImport.Dock = DockStyle.Bottom
        prgImport.Height = 7
        progressPanel.Controls.Add(lblProgress)
        progressPanel.Controls.Add(prgImport)

        ' The flow runs right to left, so btnImport, added first, appears rightmost with btnClear
        ' to its left.
        Dim actionButtonsPanel As New FlowLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(0),
        .FlowDirection = FlowDirection.RightToLeft,
        .WrapContents = False,
        .BackColor = Color.White
    }
        ' The Clear button exists only in code. It resets everything LoadExcelPreview set (path,
        ' excelData, grid binding, hint, count, combo items and progress), returning the form to
        ' its state after Load.
        Dim btnClear As New Button()
        StyleTeachersImportButton(btnClear, "مسح", Color.FromArgb(95, 105, 120))
        btnClear.Size = New Size(105, 38)
        btnClear.Margin = New Padding(0)
        AddHandler btnClear.Click,
        Sub()
            selectedExcelFile = ""
            excelData = Nothing
            dgvPreview.DataSource = Nothing
            dgvPreview.Visible = False
            If modernPreviewHint IsNot Nothing Then
                modernPreviewHint.Visible = True
                modernPreviewHint.BringToFront()
            End If
            If modernPreviewCount IsNot Nothing Then modernPreviewCount.Text = "لا توجد بيانات"
            lblExcelPath.Text = "لم يتم اختيار ملف"
            cmbNationalIDColumn.Items.Clear()
            cmbNameColumn.Items.Clear()
            cmbPhoneColumn.Items.Clear()
            cmbSpecializationColumn.Items.Clear()
            cmbSubjectColumn.Items.Clear()
            lblProgress.Text = "جاهز للاستيراد"
            prgImport.Value = 0
            prgImport.Visible = False
        End Sub
        StyleTeachersImportButton(btnClose, "رجوع", Color.FromArgb(70, 85, 105))
        btnClose.Size = New Size(115, 38)
        btnClose.Margin = New Padding(6, 0, 0, 0)
        StyleTeachersImportButton(btnImport, "تنفيذ الاستيراد", Color.FromArgb(22, 170, 95))
        btnImport.Size = New Size(185, 38)
        btnImport.Margin = New Padding(10, 0, 0, 0)
        ' btnClear copies btnImport's Enabled state, so it stays disabled for the length of an
        ' import.
        AddHandler btnImport.EnabledChanged, Sub() btnClear.Enabled = btnImport.Enabled
        actionButtonsPanel.Controls.Add(btnImport)
        actionButtonsPanel.Controls.Add(btnClear)

        Dim backButtonPanel As New Panel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(0),
        .BackColor = Color.White
    }
        ' The icon back button closes the form just like btnClose and copies btnClose's Enabled
        ' state, so it is also locked during an import.
        Dim backButton = CreateUnifiedBackButton()
        backButton.Left = 0
        backButton.Top = 6
        backButton.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        AddHandler backButton.Click, Sub() Close()
        AddHandler btnClose.EnabledChanged, Sub() backButton.Enabled = btnClose.Enabled
        backButtonPanel.Controls.Add(backButton)

        actionLayout.Controls.Add(backButtonPanel, 0, 0)
        actionLayout.Controls.Add(progressPanel, 1, 0)
        actionLayout.Controls.Add(actionButtonsPanel, 2, 0)
        rootLayout.Controls.Add(actionLayout, 0, 4)

        rootLayout.BringToFront()
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Builds one mapping cell: a caption label above a 36-pixel host that holds the combo passed
    ''' in. Required fields get a trailing " *" and a reddish caption colour. Both children dock to
    ''' the top, and WinForms docks later-added controls first, so adding the label last puts it
    ''' above the combo. The combo is the form's own designer control, so the form's fields still
    ''' reach its items and selection.
    ''' </summary>
    Private Function CreateTeachersMappingField(labelText As String,
                                                comboControl As ComboBox,
                                                isRequired As Boolean) As Panel
        Dim fieldPanel As New Panel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(5, 0, 5, 0),
        .Padding = New Padding(7, 3, 7, 4),
        .BackColor = Color.FromArgb(248, 250, 253)
    }
        Dim fieldLabel As New Label() With {
        .Text = If(isRequired, labelText & " *", labelText),
        .Dock = DockStyle.Top,
        .Height = 24,
        .Margin = New Padding(0),
        .Font = New Font("Cairo", 7.2F, FontStyle.Bold),
        .ForeColor = If(isRequired, Color.FromArgb(145, 65, 65), Color.FromArgb(55, 65, 82)),
        .TextAlign = ContentAlignment.MiddleCenter,
        .RightToLeft = RightToLeft.Yes
    }
        Dim comboHost As New Panel() With {
        .Dock = DockStyle.Top,
        .Height = 36,
        .Margin = New Padding(0),
        .Padding = New Padding(0),
        .BackColor = Color.White
    }
        ' Styling happens here, before FillColumnCombos adds any items, so every mapping combo is
        ' already a DropDownList when it is filled.
        StyleTeachersImportCombo(comboControl)
        comboHost.Height = 36
        comboControl.Dock = DockStyle.Fill
        comboControl.Margin = New Padding(0)
        comboControl.Visible = True
        comboControl.Enabled = True
        comboHost.Controls.Add(comboControl)
        comboControl.BringToFront()

        fieldPanel.Controls.Add(comboHost)
        fieldPanel.Controls.Add(fieldLabel)
        Return fieldPanel
    End Function

    ''' <summary>
    ''' Icon-only button whose image comes from the project resources. Transparent hover and press
    ''' colours stop the flat button from showing a highlight box.
    ''' </summary>
    Private Function CreateUnifiedBackButton() As Button
        Dim backButton As New Button() With {
        .Width = 40,
        .Height = 40,
        .Text = "",
        .BackgroundImage = My.Resources.BackButtonNavy,
        .BackgroundImageLayout = ImageLayout.Zoom,
        .FlatStyle = FlatStyle.Flat,
        .BackColor = Color.Transparent,
        .UseVisualStyleBackColor = False,
        .Cursor = Cursors.Hand,
        .TabStop = False
    }
        backButton.FlatAppearance.BorderSize = 0
        backButton.FlatAppearance.MouseOverBackColor = Color.Transparent
        backButton.FlatAppearance.MouseDownBackColor = Color.Transparent
        Return backButton
    End Function

    ''' <summary>
    ''' Shared look for the action buttons; only the text and back colour change between calls.
    ''' </summary>
    Private Sub StyleTeachersImportButton(buttonControl As Button,
                                          buttonText As String,
                                          buttonColor As Color)
        buttonControl.Text = buttonText
        buttonControl.BackColor = buttonColor
        buttonControl.ForeColor = Color.White
        buttonControl.FlatStyle = FlatStyle.Flat
        buttonControl.FlatAppearance.BorderSize = 0
        buttonControl.Font = New Font("Cairo", 7.8F, FontStyle.Bold)
        buttonControl.Cursor = Cursors.Hand
        buttonControl.UseVisualStyleBackColor = False
        buttonControl.UseCompatibleTextRendering = True
        buttonControl.TextAlign = ContentAlignment.MiddleCenter
        buttonControl.RightToLeft = RightToLeft.Yes
    End Sub

    Private Sub StyleTeachersImportCombo(comboControl As ComboBox)
        ' DropDownList blocks typed text, so a selection is always one of the items that
        ' FillColumnCombos added.
        comboControl.DropDownStyle = ComboBoxStyle.DropDownList
        comboControl.FlatStyle = FlatStyle.Flat
        comboControl.Font = New Font("Cairo", 8.3F)
        comboControl.BackColor = Color.White
        comboControl.ForeColor = Color.FromArgb(35, 45, 65)
        comboControl.RightToLeft = RightToLeft.Yes
        comboControl.IntegralHeight = False
        comboControl.ItemHeight = 24
        comboControl.MaxDropDownItems = 12
    End Sub

    ''' <summary>
    ''' Base look for the preview grid: no adding, deleting or resizing rows or columns, whole-row
    ''' selection, columns sized to their content, and a fixed 31-pixel header row.
    ''' </summary>
    Private Sub StyleTeachersImportGrid(gridControl As DataGridView)
        gridControl.BackgroundColor = Color.White
        gridControl.BorderStyle = BorderStyle.None
        gridControl.AllowUserToAddRows = False
        gridControl.AllowUserToDeleteRows = False
        gridControl.AllowUserToResizeRows = False
        gridControl.AllowUserToResizeColumns = False
        gridControl.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        gridControl.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        gridControl.ReadOnly = True
        gridControl.RowHeadersVisible = False
        gridControl.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridControl.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        gridControl.EnableHeadersVisualStyles = False
        gridControl.ColumnHeadersHeight = 31
        gridControl.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(18, 46, 88)
        gridControl.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gridControl.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 7.2F, FontStyle.Bold)
        gridControl.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        gridControl.RowTemplate.Height = 25
        gridControl.DefaultCellStyle.Font = New Font("Cairo", 7.0F)
        gridControl.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        gridControl.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 250, 253)
    End Sub

    ''' <summary>
    ''' Adds the import checkbox column to a freshly bound grid. Any existing copy is removed first
    ''' so loading another file does not create a duplicate. The grid becomes editable, but each
    ''' data column is set read-only and unsortable, so only the checkbox can change. The new column
    ''' is inserted at index 0 and frozen so it stays in view while scrolling sideways. Every row is
    ''' then ticked to match the header cell's initial True.
    ''' </summary>
    Private Sub ConfigureImportSelectionColumn()
        If dgvPreview Is Nothing Then Return

        If dgvPreview.Columns.Contains(ImportSelectColumnName) Then
            dgvPreview.Columns.Remove(ImportSelectColumnName)
        End If

        dgvPreview.ReadOnly = False
        For Each column As DataGridViewColumn In dgvPreview.Columns
            column.ReadOnly = True
            column.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        ' With ThreeState off and True and False as the two values, each cell holds a plain
        ' Boolean, which GetSelectedImportRows and UpdateSelectAllHeaderState rely on.
        Dim checkColumn As New DataGridViewCheckBoxColumn()
        checkColumn.Name = ImportSelectColumnName
        checkColumn.HeaderText = ""
        checkColumn.Width = 46
        checkColumn.MinimumWidth = 46
        checkColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        checkColumn.Resizable = DataGridViewTriState.False
        checkColumn.ReadOnly = False
        checkColumn.SortMode = DataGridViewColumnSortMode.NotSortable
        checkColumn.TrueValue = True
        checkColumn.FalseValue = False
        checkColumn.ThreeState = False
        checkColumn.Frozen = True
        ' A new header cell is created for each load, so its IsChecked always starts as True
        ' together with the freshly ticked rows.
        checkColumn.HeaderCell = New SelectAllCheckBoxHeaderCell() With {.IsChecked = True}

        dgvPreview.Columns.Insert(0, checkColumn)
        checkColumn.DisplayIndex = 0

        ' Each assignment raises CellValueChanged, so the header state is recomputed as the rows
        ' are ticked.
        For Each row As DataGridViewRow In dgvPreview.Rows
            If row.IsNewRow Then Continue For
            row.Cells(ImportSelectColumnName).Value = True
        Next

        dgvPreview.InvalidateColumn(checkColumn.Index)
    End Sub

    ''' <summary>
    ''' A checkbox edit only counts once it is committed. Committing as soon as the cell turns dirty
    ''' makes CellValueChanged fire on the click itself, rather than when the user leaves the cell,
    ''' so the header updates straight away.
    ''' </summary>
    Private Sub dgvPreview_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles dgvPreview.CurrentCellDirtyStateChanged
        If dgvPreview.IsCurrentCellDirty AndAlso dgvPreview.CurrentCell IsNot Nothing Then
            If dgvPreview.CurrentCell.OwningColumn.Name = ImportSelectColumnName Then
                dgvPreview.CommitEdit(DataGridViewDataErrorContexts.Commit)
            End If
        End If
    End Sub

    Private Sub dgvPreview_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgvPreview.CellValueChanged
        ' Negative indices come from header events and are ignored.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return

        If dgvPreview.Columns(e.ColumnIndex).Name = ImportSelectColumnName Then
            UpdateSelectAllHeaderState()
        End If
    End Sub

    ''' <summary>
    ''' Shows the header as ticked only when there is at least one row and every row is ticked; the
    ''' loop stops at the first value that is null, DBNull or False. With three rows where the
    ''' second is unticked, the loop exits there and the header shows unticked. With no rows,
    ''' hasRows stays False and the header is also unticked.
    ''' </summary>
    Private Sub UpdateSelectAllHeaderState()
        If dgvPreview Is Nothing OrElse Not dgvPreview.Columns.Contains(ImportSelectColumnName) Then
            Return
        End If

        Dim allChecked = True
        Dim hasRows = False

        For Each row As DataGridViewRow In dgvPreview.Rows
            If row.IsNewRow Then Continue For

            hasRows = True

            Dim value = row.Cells(ImportSelectColumnName).Value
            If value Is Nothing OrElse value Is DBNull.Value OrElse Not Convert.ToBoolean(value) Then
                allChecked = False
                Exit For
            End If
        Next

        ' TryCast gives Nothing if the column's header is some other cell type, and in that case
        ' nothing is drawn.
        Dim headerCell = TryCast(dgvPreview.Columns(ImportSelectColumnName).HeaderCell, SelectAllCheckBoxHeaderCell)
        If headerCell IsNot Nothing Then
            headerCell.IsChecked = hasRows AndAlso allChecked
            dgvPreview.InvalidateCell(headerCell)
        End If
    End Sub

    ''' <summary>
    ''' Returns the DataRows of excelData whose checkbox is ticked, in grid order, by following each
    ''' grid row's DataBoundItem back to its DataRowView. The list is empty when the column is
    ''' missing or nothing is ticked, and btnImport_Click reports that as no teacher selected.
    ''' </summary>
    Private Function GetSelectedImportRows() As List(Of DataRow)
        Dim selectedRows As New List(Of DataRow)
        If dgvPreview Is Nothing OrElse Not dgvPreview.Columns.Contains(ImportSelectColumnName) Then
            Return selectedRows
        End If

        ' EndEdit commits a checkbox that is still being edited, so its latest value is read
        ' below.
        dgvPreview.EndEdit()

        For Each row As DataGridViewRow In dgvPreview.Rows
            If row.IsNewRow Then Continue For

            Dim value = row.Cells(ImportSelectColumnName).Value
            Dim isSelected = False
            If value IsNot Nothing AndAlso value IsNot DBNull.Value Then
                ' The cell holds a Boolean, whose ToString is "True" or "False". Any value that
                ' does not parse leaves isSelected as False.
                Boolean.TryParse(value.ToString(), isSelected)
            End If

            If isSelected Then
                ' Rows whose bound item is not a DataRowView are passed over even when ticked.
                Dim rowView = TryCast(row.DataBoundItem, DataRowView)
                If rowView IsNot Nothing Then
                    selectedRows.Add(rowView.Row)
                End If
            End If
        Next

        Return selectedRows
    End Function

    ''' <summary>
    ''' Replaces the header caption of each column whose trimmed, lower-cased name matches a known
    ''' alias and leaves the other columns as they are. Unlike GetTeacherFriendlyColumnCaption, it
    ''' does not strip spaces or underscores, so a column named "Mobile_Number" keeps its own
    ''' caption here.
    ''' </summary>
    Private Sub ApplyTeacherPreviewColumnHeaders()
        If dgvPreview Is Nothing OrElse dgvPreview.Columns.Count = 0 Then Return

        For Each col As DataGridViewColumn In dgvPreview.Columns
            Dim rawName = col.Name.Trim().ToLowerInvariant()
            Select Case rawName
                Case "identificationid", "nationalid", "teacherid", "idnumber"
                    col.HeaderText = "رقم الهوية"
                Case "fullname", "teachername", "name"
                    col.HeaderText = "اسم المعلم"
                Case "mobilenumber", "phonenumber", "mobile", "phone"
                    col.HeaderText = "رقم الجوال"
                Case "specialization", "classname"
                    col.HeaderText = "التخصص"
                Case "teachingsubject", "sectionname", "subject"
                    col.HeaderText = "المادة"
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Turns a column name into a display caption after trimming, lower-casing and removing spaces
    ''' and underscores. For example, "Mobile Number" and "mobile_number" both become "mobilenumber"
    ''' and get the phone caption. Names with no match come back unchanged, not normalized.
    ''' </summary>
    Private Function GetTeacherFriendlyColumnCaption(rawName As String) As String
        Dim normalizedName = rawName.Trim().ToLowerInvariant().Replace(" ", "").Replace("_", "")
        Select Case normalizedName
            Case "identificationid", "nationalid", "teacherid", "idnumber"
                Return "رقم الهوية"
            Case "fullname", "teachername", "name"
                Return "اسم المعلم"
            Case "mobilenumber", "phonenumber", "mobile", "phone"
                Return "رقم الجوال"
            Case "specialization", "classname"
                Return "التخصص"
            Case "teachingsubject", "sectionname", "subject"
                Return "المادة"
            Case Else
                Return rawName
        End Select
    End Function
    ''' <summary>
    ''' The item keeps the raw column name as Value, so the import can index DataRows by it whatever
    ''' caption is shown.
    ''' </summary>
    Private Sub AddComboColumnItem(cmb As ComboBox, rawName As String)
        cmb.Items.Add(New ComboColumnItem(rawName, GetTeacherFriendlyColumnCaption(rawName)))
    End Sub
    ''' <summary>
    ''' A ComboColumnItem gives its raw column name. Any other item, such as the "بدون" string,
    ''' gives its own text, which btnImport_Click compares against to mean not mapped. Nothing gives
    ''' an empty string.
    ''' </summary>
    Private Function GetComboItemValue(item As Object) As String
        If item Is Nothing Then Return ""
        If TypeOf item Is ComboColumnItem Then
            Return DirectCast(item, ComboColumnItem).Value
        End If
        Return item.ToString()
    End Function

    ''' <summary>
    ''' Returns an empty string when nothing is selected.
    ''' </summary>
    Private Function GetSelectedColumnName(cmb As ComboBox) As String
        Return GetComboItemValue(cmb.SelectedItem)
    End Function

    ''' <summary>
    ''' Only an OK result replaces the path and reloads the preview; cancelling the dialog leaves
    ''' the current preview and mappings untouched.
    ''' </summary>
    Private Sub btnSelectExcel_Click(sender As Object, e As EventArgs) Handles btnSelectExcel.Click
        Using ofd As New OpenFileDialog()
            ofd.Title = "اختر ملف Excel للمعلمين"
            ofd.Filter = "Excel Files|*.xlsx;*.xls"
            ofd.Multiselect = False

            If ofd.ShowDialog() = DialogResult.OK Then
                selectedExcelFile = ofd.FileName
                lblExcelPath.Text = selectedExcelFile
                LoadExcelPreview(selectedExcelFile)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Reads one worksheet over OLE DB into a new excelData, then binds it, adds the selection
    ''' column and fills the mapping combos. If the workbook lists no tables or the sheet picker is
    ''' cancelled, it returns early and leaves the grid, combos and excelData as they were. Any
    ''' exception, including the one raised on Mono, is shown as an error message instead of
    ''' propagating.
    ''' </summary>
    Private Sub LoadExcelPreview(filePath As String)
        Try
            ' نستخدم HDR=NO
            Dim connStr As String =
            "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
            ";Extended Properties='Excel 12.0 Xml;HDR=NO;IMEX=1';"

            ' HDR=NO makes the sheet's first row a data row instead of column names, so it shows
            ' in the preview and is ticked for import like any other row. IMEX=1 asks the provider
            ' to read mixed-type columns as text.
            ' Mono has no OleDb: its OleDbConnection throws from the constructor, and the half-made
            ' object throws again from its finalizer, which ends the process.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then Throw New PlatformNotSupportedException()
            Using conn As New OleDb.OleDbConnection(connStr)
                conn.Open()

                ' جلب قائمة الأوراق
                Dim dtSheets As DataTable = conn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, Nothing)
                ' Querying the schema for tables lists worksheets and named ranges alike, each as
                ' a row with a TABLE_NAME; SelectExcelWorksheet filters them.
                If dtSheets Is Nothing OrElse dtSheets.Rows.Count = 0 Then
                    AppMsg.Warning("لم يتم العثور على أوراق داخل ملف Excel")
                    Exit Sub
                End If

                ' The value returned is the TABLE_NAME itself, with any quotes and the trailing
                ' "$" intact, ready to go inside the query's brackets. An empty result means there
                ' was no valid sheet or the picker was cancelled.
                Dim sheetName As String = SelectExcelWorksheet(dtSheets)
                If String.IsNullOrWhiteSpace(sheetName) Then
                    lblProgress.Text = "تم إلغاء اختيار ورقة العمل"
                    Exit Sub
                End If


                ' قراءة كل البيانات من الورقة المختارة
                Dim query As String = "SELECT * FROM [" & sheetName & "]"

                Using adapter As New OleDbDataAdapter(query, conn)
                    excelData = New DataTable()
                    adapter.Fill(excelData)

                    ' نسمي الأعمدة تلقائياً "عامود 1، عامود 2..."
                    For i As Integer = 0 To excelData.Columns.Count - 1
                        ' With HDR=NO the provider names the columns itself. Renaming them in
                        ' order to "عامود 1", "عامود 2" and so on gives the names that the combos
                        ' list and that btnImport_Click uses to index each DataRow.
                        excelData.Columns(i).ColumnName = "عامود " & (i + 1).ToString()
                    Next
                End Using
            End Using

            ' عرض في الجدول
            dgvPreview.DataSource = excelData
            dgvPreview.RightToLeft = RightToLeft.Yes
            ' The selection column is added after binding because it has to be inserted among the
            ' columns the binding generated. FillColumnCombos reads excelData's columns, not the
            ' grid's, so the checkbox column never appears as a mapping choice.
            ApplyTeacherPreviewColumnHeaders()
            ConfigureImportSelectionColumn()
            dgvPreview.Visible = True
            If modernPreviewHint IsNot Nothing Then modernPreviewHint.Visible = False
            ' The count is the number of table rows; with HDR=NO it includes the sheet's first
            ' row.
            If modernPreviewCount IsNot Nothing Then modernPreviewCount.Text = "عدد الصفوف: " & excelData.Rows.Count.ToString()

            ' تعبئة الكومبوبوكس
            FillColumnCombos()

            lblProgress.Text = "تم تحميل " & excelData.Rows.Count.ToString() & " صفًا — راجع المعاينة واربط الأعمدة"

        Catch ex As Exception
            AppMsg.Error("حدث خطأ أثناء قراءة ملف Excel:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Filters the schema rows down to worksheets and lets the user choose one. Each kept row
    ''' stores its full TABLE_NAME for the query and a display name without quotes or the trailing
    ''' "$". For example, "'Teachers List$'" is shown as "Teachers List" and returned as "'Teachers
    ''' List$'". With no valid sheet it warns and returns an empty string; with exactly one it
    ''' returns that sheet without showing the picker; otherwise it shows a modal list.
    ''' </summary>
    Private Function SelectExcelWorksheet(dtSheets As DataTable) As String
        Dim sheetsTable As New DataTable()
        sheetsTable.Columns.Add("SheetName", GetType(String))
        sheetsTable.Columns.Add("DisplayName", GetType(String))

        For Each r As DataRow In dtSheets.Rows
            ' Rows with a missing or blank TABLE_NAME are passed over.
            If r("TABLE_NAME") Is Nothing OrElse r("TABLE_NAME") Is DBNull.Value Then Continue For

            Dim fullSheetName As String = r("TABLE_NAME").ToString().Trim()
            If fullSheetName = "" Then Continue For

            ' TABLE_NAME can come wrapped in single quotes, so the quotes are stripped before
            ' testing for the trailing "$".
            Dim cleanName As String = fullSheetName.Trim("'"c)

            ' نقبل الشيتات فقط، ونستبعد Named Ranges
            If cleanName.EndsWith("$", StringComparison.Ordinal) Then
                Dim displayName As String = cleanName

                If displayName.EndsWith("$", StringComparison.Ordinal) Then
                    displayName = displayName.Substring(0, displayName.Length - 1)
                End If

                sheetsTable.Rows.Add(fullSheetName, displayName)
            End If
        Next

        If sheetsTable.Rows.Count = 0 Then
            AppMsg.Warning("لم يتم العثور على أوراق صالحة داخل ملف Excel")
            Return ""
        End If

        ' A single sheet needs no choice, so the dialog is skipped.
        If sheetsTable.Rows.Count = 1 Then
            Return sheetsTable.Rows(0)("SheetName").ToString()
        End If

        ' The picker is built in code and disposed by Using when the method returns.
        Using pickerForm As New Form()
            pickerForm.Text = "اختيار ورقة Excel"
            pickerForm.FormBorderStyle = FormBorderStyle.FixedDialog
            pickerForm.StartPosition = FormStartPosition.CenterParent
            pickerForm.MaximizeBox = False
            pickerForm.MinimizeBox = False
            pickerForm.ShowInTaskbar = False
            pickerForm.RightToLeft = RightToLeft.Yes
            pickerForm.RightToLeftLayout = True
            pickerForm.BackColor = Color.FromArgb(244, 247, 251)
            pickerForm.Font = New Font("Cairo", 9.0F, FontStyle.Regular)
            pickerForm.ClientSize = New Size(460, 360)

            Dim headerPanel As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 72,
            .BackColor = Color.White,
            .Padding = New Padding(18, 8, 18, 8)
        }

            Dim headerAccent As New Panel() With {
            .Dock = DockStyle.Right,
            .Width = 6,
            .BackColor = Color.FromArgb(22, 190, 178)
        }

            Dim lblTitle As New Label() With {
            .Text = "اختر ورقة العمل",
            .Dock = DockStyle.Top,
            .Height = 31,
            .Font = New Font("Cairo", 11.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(18, 38, 75),
            .TextAlign = ContentAlignment.MiddleRight
        }

            Dim lblHint As New Label() With {
            .Text = "حدد الشيت الذي تريد استيراد المعلمين منه",
            .Dock = DockStyle.Bottom,
            .Height = 25,
            .Font = New Font("Cairo", 8.0F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(110, 120, 135),
            .TextAlign = ContentAlignment.MiddleRight
        }

            headerPanel.Controls.Add(lblHint)
            headerPanel.Controls.Add(lblTitle)
            headerPanel.Controls.Add(headerAccent)

            Dim bodyPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(16, 14, 16, 12),
            .BackColor = pickerForm.BackColor
        }

            ' Bound to sheetsTable, the list shows DisplayName while SelectedValue yields
            ' SheetName, the string the caller's query needs.
            Dim listSheets As New ListBox() With {
            .Dock = DockStyle.Fill,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Cairo", 9.0F, FontStyle.Regular),
            .BackColor = Color.White,
            .ForeColor = Color.FromArgb(35, 45, 65),
            .IntegralHeight = False,
            .ItemHeight = 30,
            .DataSource = sheetsTable,
            .DisplayMember = "DisplayName",
            .ValueMember = "SheetName"
        }

            ' Preselecting the first sheet lets OK or Enter work without a click.
            If listSheets.Items.Count > 0 Then
                listSheets.SelectedIndex = 0
            End If

            bodyPanel.Controls.Add(listSheets)

            Dim bottomPanel As New Panel() With {
            .Dock = DockStyle.Bottom,
            .Height = 64,
            .BackColor = Color.White,
            .Padding = New Padding(16, 12, 16, 12)
        }

            Dim btnCancel As New Button() With {
            .Text = "إلغاء",
            .Size = New Size(110, 38),
            .Location = New Point(16, 13),
            .BackColor = Color.FromArgb(95, 105, 120),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Cairo", 8.5F, FontStyle.Bold),
            .DialogResult = DialogResult.Cancel
        }
            btnCancel.FlatAppearance.BorderSize = 0

            ' Placed from the right edge: 460 - 151 = 309, so the button spans 309 to 444 and
            ' leaves a 16-pixel margin that matches the panel padding. The anchor keeps it there
            ' if the size changes.
            Dim btnOk As New Button() With {
            .Text = "اختيار",
            .Size = New Size(135, 38),
            .Location = New Point(pickerForm.ClientSize.Width - 151, 13),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
            .BackColor = Color.FromArgb(22, 170, 95),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Cairo", 8.5F, FontStyle.Bold),
            .DialogResult = DialogResult.OK
        }
            btnOk.FlatAppearance.BorderSize = 0

            ' Double-clicking a sheet acts like OK.
            AddHandler listSheets.DoubleClick,
            Sub()
                If listSheets.SelectedIndex >= 0 Then
                    pickerForm.DialogResult = DialogResult.OK
                    pickerForm.Close()
                End If
            End Sub

            bottomPanel.Controls.Add(btnCancel)
            bottomPanel.Controls.Add(btnOk)
            pickerForm.Controls.Add(bodyPanel)
            pickerForm.Controls.Add(bottomPanel)
            pickerForm.Controls.Add(headerPanel)
            ' Enter triggers OK and Esc triggers Cancel through AcceptButton and CancelButton.
            pickerForm.AcceptButton = btnOk
            pickerForm.CancelButton = btnCancel

            ' Closing with the window's X also gives a non-OK result, so it counts as cancel.
            If pickerForm.ShowDialog(Me) <> DialogResult.OK OrElse listSheets.SelectedIndex < 0 Then
                Return ""
            End If

            Return listSheets.SelectedValue.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Refills the five mapping combos from excelData's columns. The three optional combos get
    ''' "بدون" first, so their column items start at index 1, while the name and phone combos list
    ''' only columns. Each combo is then matched against its aliases, and the ones left unmatched
    ''' fall back to defaults.
    ''' </summary>
    Private Sub FillColumnCombos()
        cmbNationalIDColumn.Items.Clear()
        cmbNameColumn.Items.Clear()
        cmbPhoneColumn.Items.Clear()
        cmbSpecializationColumn.Items.Clear()
        cmbSubjectColumn.Items.Clear()

        cmbNationalIDColumn.Items.Add("بدون")
        cmbSpecializationColumn.Items.Add("بدون")
        cmbSubjectColumn.Items.Add("بدون")

        If excelData IsNot Nothing Then
            For Each col As DataColumn In excelData.Columns
                AddComboColumnItem(cmbNationalIDColumn, col.ColumnName)
                AddComboColumnItem(cmbNameColumn, col.ColumnName)
                AddComboColumnItem(cmbPhoneColumn, col.ColumnName)
                AddComboColumnItem(cmbSpecializationColumn, col.ColumnName)
                AddComboColumnItem(cmbSubjectColumn, col.ColumnName)
            Next

            SelectComboColumn(cmbNationalIDColumn, "IdentificationID", "NationalID", "رقم الهوية", "الهوية")
            SelectComboColumn(cmbNameColumn, "FullName", "TeacherName", "اسم المعلم", "الاسم")
            SelectComboColumn(cmbPhoneColumn, "MobileNumber", "PhoneNumber", "الجوال", "رقم الجوال")
            SelectComboColumn(cmbSpecializationColumn, "Specialization", "ClassName", "التخصص")
            SelectComboColumn(cmbSubjectColumn, "TeachingSubject", "SectionName", "Subject", "مادة التدريس", "المادة")

            ' Fallbacks: the optional combos go to "بدون", name goes to index 0 (the first column)
            ' and phone goes to index 1 (the second column). With columns "عامود 1" to "عامود 3",
            ' name maps to "عامود 1" and phone to "عامود 2".
            If cmbNationalIDColumn.SelectedIndex = -1 Then
                cmbNationalIDColumn.SelectedIndex = 0
            End If

            If cmbNameColumn.SelectedIndex = -1 AndAlso cmbNameColumn.Items.Count > 0 Then
                cmbNameColumn.SelectedIndex = 0
            End If

            ' With a single column, the phone combo has only one item and stays unselected, so
            ' btnImport_Click stops at its phone check.
            If cmbPhoneColumn.SelectedIndex = -1 AndAlso cmbPhoneColumn.Items.Count > 1 Then
                cmbPhoneColumn.SelectedIndex = 1
            End If

            If cmbSpecializationColumn.SelectedIndex = -1 Then
                cmbSpecializationColumn.SelectedIndex = 0
            End If

            If cmbSubjectColumn.SelectedIndex = -1 Then
                cmbSubjectColumn.SelectedIndex = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Selects the first item whose raw column name equals one of the given names after trimming,
    ''' lower-casing and removing spaces and underscores. Names are tried in the order given, so an
    ''' earlier alias wins even if a later alias matches an earlier item; a column named
    ''' "Mobile_Number" matches the alias "MobileNumber". When nothing matches, the selection is
    ''' left as it was, which right after FillColumnCombos is none.
    ''' </summary>
    Private Sub SelectComboColumn(cmb As ComboBox, ParamArray possibleNames() As String)
        For Each name As String In possibleNames
            For i As Integer = 0 To cmb.Items.Count - 1
                ' The comparison uses the item's Value, the raw column name, not the caption
                ' shown.
                Dim val As String = GetComboItemValue(cmb.Items(i)).Trim().ToLower()
                ' نطابق بدون مسافات مبالغ فيها
                Dim col As String = name.Trim().ToLower()

                ' مقارنة بسيطة
                Dim valClean = val.Replace(" ", "").Replace("_", "")
                Dim colClean = col.Replace(" ", "").Replace("_", "")

                If valClean = colClean Then
                    cmb.SelectedIndex = i
                    Return
                End If
            Next
        Next
    End Sub


    ''' <summary>
    ''' Imports the ticked rows. It checks, in this order, for loaded data, a name mapping, a phone
    ''' mapping and at least one ticked row, warning and stopping at the first check that fails.
    ''' Each row is then read through the mapped column names, validated, and passed to
    ''' DbHelper.AddTeacherFromImport, so every row lands in exactly one of the added, duplicate or
    ''' skipped counts. The form closes after a summary message.
    ''' </summary>
    Private Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click

        If excelData Is Nothing OrElse excelData.Rows.Count = 0 Then
            AppMsg.Warning("فضلاً اختر ملف Excel أولاً")
            Exit Sub
        End If

        ' نتأكد من الأعمدة المطلوبة
        If cmbNameColumn.SelectedItem Is Nothing Then
            AppMsg.Warning("فضلاً اختر عامود أسماء المعلمين")
            cmbNameColumn.Focus()
            Exit Sub
        End If

        If cmbPhoneColumn.SelectedItem Is Nothing Then
            AppMsg.Warning("فضلاً اختر عامود الجوال")
            cmbPhoneColumn.Focus()
            Exit Sub
        End If

        Dim selectedRows As List(Of DataRow) = GetSelectedImportRows()
        If selectedRows.Count = 0 Then
            AppMsg.Warning("فضلاً حدد معلمًا واحدًا على الأقل للاستيراد")
            Exit Sub
        End If

        ' An optional combo left on "بدون" returns that string, which marks the field as not
        ' mapped below.
        Dim colNationalID As String = GetSelectedColumnName(cmbNationalIDColumn)
        Dim colName As String = GetSelectedColumnName(cmbNameColumn)
        Dim colPhone As String = GetSelectedColumnName(cmbPhoneColumn)
        Dim colSpecialization As String = GetSelectedColumnName(cmbSpecializationColumn)
        Dim colSubject As String = GetSelectedColumnName(cmbSubjectColumn)

        Dim addedCount As Integer = 0
        Dim duplicateCount As Integer = 0
        Dim skippedCount As Integer = 0
        ' The bar runs from 0 to 100 as a percentage, whatever the number of rows.
        Dim totalCount As Integer = selectedRows.Count
        Dim processedCount As Integer = 0

        ' تجهيز شريط التقدم قبل البدء
        prgImport.Visible = True
        lblProgress.Visible = True
        prgImport.Minimum = 0
        prgImport.Maximum = 100
        prgImport.Value = 0
        lblProgress.Text = "جاري الاستيراد... 0%"

        ' قفل الواجهة
        btnImport.Enabled = False
        btnSelectExcel.Enabled = False
        btnClose.Enabled = False
        Application.DoEvents()

        For Each row As DataRow In selectedRows
            ' processedCount rises before the Try, so skipped and failed rows still move the
            ' progress bar.
            processedCount += 1

            Try
                Dim IdentificationID As String = ""
                ' Indexing by a column name that the table lacks throws, and the Catch below
                ' counts that row as skipped.
                Dim FullName As String = row(colName).ToString().Trim()
                Dim MobileNumber As String = row(colPhone).ToString().Trim()
                Dim specialization As String = ""
                Dim subject As String = ""

                ' A field whose combo shows "بدون" stays an empty string.
                If colNationalID <> "بدون" Then
                    IdentificationID = row(colNationalID).ToString().Trim()
                End If
                If colSpecialization <> "بدون" Then
                    specialization = row(colSpecialization).ToString().Trim()
                End If

                If colSubject <> "بدون" Then
                    subject = row(colSubject).ToString().Trim()
                End If

                ' تخطي الصف إن كان الاسم أو الجوال فارغين
                If FullName = "" OrElse MobileNumber = "" Then
                    skippedCount += 1
                Else
                    ' تطبيع الجوال (تحويل 05 إلى 9665 إلخ)

                    MobileNumber = DbHelper.NormalizeSaudiPhone(MobileNumber)

                    ' Only the result of DbHelper.NormalizeSaudiPhone is checked here. It must be
                    ' exactly 12 characters long and start with "9665", otherwise the row is
                    ' skipped.
                    If MobileNumber.Length <> 12 OrElse Not MobileNumber.StartsWith("9665") Then
                        ' لا نضيف أرقام غير صالحة
                        skippedCount += 1
                    Else

                        'الإضافة للمعلم
                        Dim ok As Boolean = DbHelper.AddTeacherFromImport(IdentificationID, FullName, MobileNumber, specialization, subject)

                        ' AddTeacherFromImport returns False when it refreshed an existing row. A
                        ' failed save throws and is counted as skipped below.
                        If ok Then
                            addedCount += 1
                        Else
                            ' ممكن يكون مكرر أو خطأ آخر
                            duplicateCount += 1
                        End If
                    End If
                End If

            Catch
                ' أي خطأ في صف معين نتخطاه
                skippedCount += 1
            End Try

            ' تحديث شريط التقدم
            Dim percent As Integer = CInt((processedCount / totalCount) * 100)
            ' CInt rounds the ratio to a whole percent, so with three rows the bar reads 33, 67
            ' and 100. The cap keeps the value within the bar's Maximum of 100.
            If percent > 100 Then percent = 100

            prgImport.Value = percent
            lblProgress.Text = "جاري الاستيراد... " & percent.ToString() & "%  -  " & processedCount.ToString() & " من " & totalCount.ToString()
            ' لتحديث الشاشة وشريط التقدم
            Application.DoEvents()
        Next

        ' Set explicitly so the bar shows full once the loop ends.
        prgImport.Value = 100
        lblProgress.Text = "اكتمل الاستيراد 100%"

        ' إعادة تفعيل الواجهة
        btnImport.Enabled = True
        ' Buttons are enabled again before the message box, although the form then closes.
        btnSelectExcel.Enabled = True
        btnClose.Enabled = True

        AppMsg.Success("تمت عملية استيراد المعلمين" & vbCrLf &
               "عدد المعلمين المضافين: " & addedCount & vbCrLf &
               "المعلمين المكررين أو الموجودين سابقًا: " & duplicateCount & vbCrLf &
               "الصفوف غير المستوردة: " & skippedCount)

        ' إغلاق الفورم بعد الاستيراد
        Me.Close()
    End Sub


    ''' <summary>
    ''' Designer close button; the icon back button added in code also calls Close.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

End Class
