' Lets a user pick an .xlsx workbook, choose a worksheet, preview its non-blank rows in a grid
' with a checkbox on each row, map sheet columns to student fields through five combo boxes, and
' insert the ticked rows as contacts. At load time the form throws away its designer layout and
' builds a new one in code, moving the designer controls into it. Loading a sheet fills the shared
' excelData table. The grid binds to that table and the combos list its columns; importing reads
' the ticked rows back through the checkbox column. Before inserting, import checks the
' subscription and the free student slots through the open FrmMain, inserts rows up to that limit,
' syncs the new ones through FrmMain and then closes the form.
Imports System.Data
Imports System.IO
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles
Imports System.Drawing
Imports ContentAlignment = System.Drawing.ContentAlignment
Imports ClosedXML.Excel
Imports System.Collections.Generic

Public Class FrmImportContactsExcel

    ''' <summary>
    ''' Every sheet cell is held as a string, with one column for each sheet column up to the last
    ''' used cell, named "عمود 1", "عمود 2" and so on. The table is replaced on each load and set to
    ''' Nothing by the clear button, and btnImport_Click refuses to run while it is Nothing or has
    ''' no rows.
    ''' </summary>
    Private excelData As DataTable
    ''' <summary>
    ''' Set when the file dialog returns OK and reset by the clear button; LoadExcelPreview reads
    ''' the path from its parameter rather than from this field.
    ''' </summary>
    Private selectedExcelFile As String = ""
    ''' <summary>
    ''' Holds the buttons built in code, which have no designer field. btnImport_Click disables them
    ''' with the designer buttons while rows are inserted and enables them again in its outer
    ''' Finally block.
    ''' </summary>
    Private visibleImportButtons As New List(Of Control)()
    ''' <summary>
    ''' Names the unbound checkbox column. The nested header cell reads it too, so the name must
    ''' stay the same everywhere the column is looked up.
    ''' </summary>
    Private Const ImportSelectColumnName As String = "ImportSelected"

    ' رأس عمود مخصص يحتوي على مربع اختيار لتحديد كل الطلاب بضغطة واحدة
    Private Class SelectAllCheckBoxHeaderCell
        Inherits DataGridViewColumnHeaderCell

        ''' <summary>
        ''' Only controls what Paint draws. It starts True to match ConfigureImportSelectionColumn,
        ''' which ticks every row, and UpdateSelectAllHeaderState rewrites it after each checkbox
        ''' change.
        ''' </summary>
        Public Property IsChecked As Boolean = True

        Protected Overrides Sub Paint(
            graphics As System.Drawing.Graphics,
            clipBounds As System.Drawing.Rectangle,
            cellBounds As System.Drawing.Rectangle,
            rowIndex As Integer,
            cellState As DataGridViewElementStates,
            value As Object,
            formattedValue As Object,
            errorText As String,
            cellStyle As DataGridViewCellStyle,
            advancedBorderStyle As DataGridViewAdvancedBorderStyle,
            paintParts As DataGridViewPaintParts)

            ' Removing ContentForeground and passing an empty formatted value stops the base cell
            ' from drawing header text, so the base call draws only the background and border and
            ' the checkbox glyph is drawn on top.
            Dim partsWithoutText As DataGridViewPaintParts = paintParts And Not DataGridViewPaintParts.ContentForeground

            MyBase.Paint(
                graphics,
                clipBounds,
                cellBounds,
                rowIndex,
                cellState,
                value,
                "",
                errorText,
                cellStyle,
                advancedBorderStyle,
                partsWithoutText)

            ' Centres the glyph in the header. For example, a 46-pixel column and a 13-pixel glyph
            ' give a left offset of (46 - 13) \ 2 = 16 through integer division, and the vertical
            ' offset is found the same way.
            Dim state As CheckBoxState = If(IsChecked, CheckBoxState.CheckedNormal, CheckBoxState.UncheckedNormal)
            Dim checkBoxSize = CheckBoxRenderer.GetGlyphSize(graphics, state)
            Dim glyphLocation As New Point(
                cellBounds.Left + (cellBounds.Width - checkBoxSize.Width) \ 2,
                cellBounds.Top + (cellBounds.Height - checkBoxSize.Height) \ 2)

            CheckBoxRenderer.DrawCheckBox(graphics, glyphLocation, state)
        End Sub

        Protected Overrides Sub OnMouseClick(e As DataGridViewCellMouseEventArgs)
            MyBase.OnMouseClick(e)

            ' The click sets every non-new row to the flipped value. Each assignment raises
            ' CellValueChanged, which runs UpdateSelectAllHeaderState, so once rows exist the
            ' header ends up agreeing with the rows.
            If Me.DataGridView IsNot Nothing Then
                Dim newValue As Boolean = Not IsChecked
                IsChecked = newValue

                For Each row As DataGridViewRow In Me.DataGridView.Rows
                    If Not row.IsNewRow Then
                        row.Cells(ImportSelectColumnName).Value = newValue
                    End If
                Next

                IsChecked = newValue
                ' EndEdit ends any cell edit in progress so the grid shows the values just
                ' written, and InvalidateCell makes Paint run again with the new IsChecked.
                Me.DataGridView.EndEdit()
                Me.DataGridView.InvalidateCell(Me)
            End If
        End Sub
    End Class

    ' عنصر ComboBox يحتفظ باسم العمود الحقيقي داخل Excel
    Private Class ComboColumnItem
        ''' <summary>
        ''' Holds the real DataTable column name, which btnImport_Click uses as the DataRow indexer,
        ''' while Display holds the friendly caption.
        ''' </summary>
        Public Property Value As String
        Public Property Display As String

        Public Sub New(rawValue As String, displayText As String)
            Value = rawValue
            Display = displayText
        End Sub

        ''' <summary>
        ''' The combos set no DisplayMember, so the text shown for each item comes from ToString,
        ''' which gives the caption rather than the raw column name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Display
        End Function
    End Class

    Private Sub FrmImportContactsExcel_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' وضع الشاشة داخل MDI بدون وجود شريط العنوان
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ControlBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.WindowState = FormWindowState.Normal
        Me.Dock = DockStyle.Fill
        Me.Padding = New Padding(0)
        Me.Margin = New Padding(0)

        Me.Text = "استيراد الطلاب وأولياء الأمور من Excel"
        Me.RightToLeft = RightToLeft.Yes
        Me.RightToLeftLayout = True

        ' Must run before the lines below, because it re-parents and restyles the controls they
        ' set. Until a sheet loads, the hint label covers the hidden grid.
        BuildModernImportLayout()

        dgvPreview.Visible = False
        If lblPreviewHint IsNot Nothing Then
            lblPreviewHint.Visible = True
            lblPreviewHint.BringToFront()
        End If
        lblExcelPath.Text = "لم يتم اختيار ملف"
        lblProgress.Text = "جاهز للاستيراد"
        prgImport.Visible = False
        lblProgress.Visible = True
    End Sub

#Region "Import Screen Modernization UI"
Private Sub BuildModernImportLayout()
    ' SuspendLayout and ResumeLayout(True) bracket all the re-parenting and docking changes, so
    ' the form lays itself out once at the end instead of after every change.
    Me.SuspendLayout()

    Me.BackColor = Color.FromArgb(244, 247, 251)
    Me.AutoScroll = False

    ' إلغاء تثبيت الأزرار والعناصر القديمة داخل الـ Panel
    btnSelectExcel.Parent = Nothing
    ' Each designer control is detached from its designer container before Controls.Clear, so it
    ' survives the clear and can be added into the new layout below.
    btnImport.Parent = Nothing
    btnClose.Parent = Nothing
    lblExcelPath.Parent = Nothing
    lblProgress.Parent = Nothing
    prgImport.Parent = Nothing
    dgvPreview.Parent = Nothing
    lblPreviewHint.Parent = Nothing
    cmbNationalIDColumn.Parent = Nothing
    cmbNameColumn.Parent = Nothing
    cmbPhoneColumn.Parent = Nothing
    cmbGroupColumn.Parent = Nothing
    cmbCityColumn.Parent = Nothing

    Me.Controls.Clear()

    ' The root has one column and five rows: a 76-pixel header, a 56-pixel file picker, the
    ' preview taking all remaining height, a 104-pixel mapping card and a 60-pixel action bar.
    ' Only the preview row grows or shrinks with the form.
    Dim root As New TableLayoutPanel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(10, 8, 10, 6),
        .BackColor = Me.BackColor,
        .RightToLeft = RightToLeft.No,
        .ColumnCount = 1,
        .RowCount = 5
    }
    root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
    root.RowStyles.Add(New RowStyle(SizeType.Absolute, 76))
    root.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))
    root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
    root.RowStyles.Add(New RowStyle(SizeType.Absolute, 104))
    root.RowStyles.Add(New RowStyle(SizeType.Absolute, 60))
    Me.Controls.Add(root)

    Dim hero As New Panel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0, 0, 0, 5),
        .Padding = New Padding(18, 8, 18, 8),
        .BackColor = Color.White
    }

    ' The accent strip is added last. WinForms docks the last-added child first, so it takes the
    ' whole right edge before the title docks to the top and the description to the bottom.
    Dim accent As New Panel With {
        .Dock = DockStyle.Right,
        .Width = 7,
        .BackColor = Color.FromArgb(22, 190, 178)
    }

    Dim heroTitle As New Label With {
        .Text = "استيراد الطلاب من Excel",
        .Dock = DockStyle.Top,
        .Height = 34,
        .Margin = New Padding(0),
        .Font = New Font("Cairo", 11.5F, FontStyle.Bold),
        .ForeColor = Color.FromArgb(18, 38, 75),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.No
    }

    Dim heroDesc As New Label With {
        .Text = "اختر الملف، راجع البيانات، اربط الأعمدة ثم نفّذ الاستيراد",
        .Dock = DockStyle.Bottom,
        .Margin = New Padding(0),
        .Font = New Font("Cairo", 8.1F),
        .ForeColor = Color.FromArgb(120, 130, 145),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.No
    }

    hero.Controls.Add(heroDesc)
    hero.Controls.Add(heroTitle)
    hero.Controls.Add(accent)
    root.Controls.Add(hero, 0, 0)

    Dim filePanel As New TableLayoutPanel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0, 0, 0, 5),
        .Padding = New Padding(8, 5, 8, 5),
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.No,
        .ColumnCount = 2,
        .RowCount = 1
    }
    filePanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
    ' The choose-file button gets a fixed 210-pixel column and the path box takes the rest of the
    ' width.
    filePanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 210))

    ' The 1-pixel padding over a grey back colour shows as a thin border around the white path
    ' label. The grid frame below uses the same trick.
    Dim filePathBox As New Panel With {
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
    lblExcelPath.Text = "لم يتم اختيار ملف"
    lblExcelPath.TextAlign = ContentAlignment.MiddleRight
    lblExcelPath.RightToLeft = RightToLeft.Yes

    filePathBox.Controls.Add(lblExcelPath)

    ' The designer button stays hidden. The visible button calls the same handler, so all
    ' file-selection logic stays in btnSelectExcel_Click.
    btnSelectExcel.Visible = False
    Dim chooseFileBtn As New Button With {
        .Name = "btnChooseExcelVisible",
        .Text = "اختيار ملف Excel",
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(0),
        .AutoSize = False,
        .BackColor = Color.FromArgb(20, 78, 145),
        .ForeColor = Color.White,
        .FlatStyle = FlatStyle.Flat,
        .Font = New Font("Cairo", 8.5F, FontStyle.Bold),
        .TextAlign = ContentAlignment.MiddleCenter,
        .RightToLeft = RightToLeft.Yes,
        .UseVisualStyleBackColor = False,
        .Cursor = Cursors.Hand
    }
    chooseFileBtn.FlatAppearance.BorderSize = 0
    AddHandler chooseFileBtn.Click, Sub()
                                      btnSelectExcel_Click(chooseFileBtn, EventArgs.Empty)
                                  End Sub

    filePanel.Controls.Add(filePathBox, 0, 0)
    filePanel.Controls.Add(chooseFileBtn, 1, 0)

    root.Controls.Add(filePanel, 0, 1)

    Dim previewCard As New TableLayoutPanel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0, 0, 0, 5),
        .Padding = New Padding(8, 2, 8, 4),
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.No,
        .ColumnCount = 1,
        .RowCount = 2
    }
    previewCard.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
    previewCard.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
    previewCard.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

    Dim previewHeader As New TableLayoutPanel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(0),
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.Yes,
        .ColumnCount = 2,
        .RowCount = 1
    }
    previewHeader.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
    previewHeader.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))

    Dim previewTitle As New Label With {
        .Text = "معاينة بيانات ملف Excel",
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Font = New Font("Cairo", 8.5F, FontStyle.Bold),
        .ForeColor = Color.FromArgb(18, 38, 75),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.No
    }

    Dim previewCount As New Label With {
        .Text = "لا توجد بيانات",
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Font = New Font("Cairo", 7.4F),
        .ForeColor = Color.FromArgb(120, 130, 145),
        .TextAlign = ContentAlignment.MiddleLeft,
        .RightToLeft = RightToLeft.Yes
    }

    previewHeader.Controls.Add(previewTitle, 0, 0)
    previewHeader.Controls.Add(previewCount, 1, 0)

    Dim gridFrame As New Panel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(1),
        .BackColor = Color.FromArgb(202, 210, 222)
    }

    Dim gridHost As New Panel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .BackColor = Color.White
    }
    gridFrame.Controls.Add(gridHost)

    StyleImportPreviewGrid(dgvPreview)
    dgvPreview.Dock = DockStyle.Fill
    dgvPreview.Margin = New Padding(0)

    lblPreviewHint.Text = "اختر ملف Excel لعرض المعاينة هنا"
    lblPreviewHint.Dock = DockStyle.Fill
    lblPreviewHint.Margin = New Padding(0)
    lblPreviewHint.BackColor = Color.White
    lblPreviewHint.ForeColor = Color.FromArgb(125, 135, 150)
    lblPreviewHint.Font = New Font("Cairo", 9.0F)
    lblPreviewHint.TextAlign = ContentAlignment.MiddleCenter
    lblPreviewHint.RightToLeft = RightToLeft.Yes

    ' The grid and the hint label share gridHost and fill the same area, so whichever is in front
    ' is what the user sees. LoadExcelPreview hides the hint and brings the grid forward, and the
    ' clear button does the reverse.
    gridHost.Controls.Add(dgvPreview)
    gridHost.Controls.Add(lblPreviewHint)
    lblPreviewHint.BringToFront()
    ' Runs after each DataSource change. It restores the friendly headers and shows the bound row
    ' count in the local previewCount label, which can only be reached through this closure and
    ' the clear handler.
    AddHandler dgvPreview.DataBindingComplete, Sub()
                                              ApplyStudentPreviewColumnHeaders()
                                              previewCount.Text = "عدد الصفوف: " & dgvPreview.Rows.Count.ToString()
                                          End Sub

    previewCard.Controls.Add(previewHeader, 0, 0)
    previewCard.Controls.Add(gridFrame, 0, 1)
    root.Controls.Add(previewCard, 0, 2)

    Dim mappingCard As New TableLayoutPanel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0, 0, 0, 8),
        .Padding = New Padding(8, 2, 8, 3),
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.Yes,
        .ColumnCount = 1,
        .RowCount = 2
    }
    mappingCard.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
    mappingCard.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
    mappingCard.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

    Dim mapHeader As New TableLayoutPanel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(0),
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.Yes,
        .ColumnCount = 2,
        .RowCount = 1
    }
    mapHeader.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
    mapHeader.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 310))

    Dim mapTitle As New Label With {
        .Text = "ربط أعمدة ملف Excel",
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Font = New Font("Cairo", 8.5F, FontStyle.Bold),
        .ForeColor = Color.FromArgb(18, 38, 75),
        .TextAlign = ContentAlignment.MiddleRight,
        .RightToLeft = RightToLeft.No
    }

    Dim mapHint As New Label With {
        .Text = "الحقول المطلوبة: اسم الطالب ورقم الجوال",
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Font = New Font("Cairo", 7.2F),
        .ForeColor = Color.FromArgb(165, 80, 80),
        .TextAlign = ContentAlignment.MiddleLeft,
        .RightToLeft = RightToLeft.Yes
    }

    mapHeader.Controls.Add(mapTitle, 0, 0)
    mapHeader.Controls.Add(mapHint, 1, 0)

    ' Five equal 20% cells are laid out left to right. The fields are placed from index 4 down to
    ' 0, so the national ID field sits rightmost and the section field leftmost, which reads right
    ' to left.
    Dim gridMap As New TableLayoutPanel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(0),
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.No,
        .ColumnCount = 5,
        .RowCount = 1
    }
    For i = 0 To 4
        gridMap.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20.0F))
    Next

    ' The third argument marks only the name and phone fields as required, which matches the two
    ' combos that btnImport_Click checks before importing.
    gridMap.Controls.Add(CreateProfessionalMappingField("رقم الهوية", cmbNationalIDColumn, False), 4, 0)
    gridMap.Controls.Add(CreateProfessionalMappingField("اسم الطالب", cmbNameColumn, True), 3, 0)
    gridMap.Controls.Add(CreateProfessionalMappingField("رقم الجوال", cmbPhoneColumn, True), 2, 0)
    gridMap.Controls.Add(CreateProfessionalMappingField("الصف", cmbGroupColumn, False), 1, 0)
    gridMap.Controls.Add(CreateProfessionalMappingField("الفصل", cmbCityColumn, False), 0, 0)

    mappingCard.Controls.Add(mapHeader, 0, 0)
    mappingCard.Controls.Add(gridMap, 0, 1)
    root.Controls.Add(mappingCard, 0, 3)


    Dim actionBar As New TableLayoutPanel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(8, 5, 8, 5),
        .BackColor = Color.White,
        .RightToLeft = RightToLeft.No,
        .ColumnCount = 3,
        .RowCount = 1
    }
    ' Column widths are 54 pixels for the back button, the stretching middle for progress, and 305
    ' pixels for the action buttons.
    actionBar.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 54))
    actionBar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
    actionBar.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 305))

    Dim progressPanel As New Panel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0, 0, 10, 0),
        .Padding = New Padding(8, 0, 8, 0),
        .BackColor = Color.White
    }

    lblProgress.Dock = DockStyle.Top
    lblProgress.Height = 22
    lblProgress.Font = New Font("Cairo", 7.5F)
    lblProgress.ForeColor = Color.FromArgb(95, 105, 120)
    lblProgress.TextAlign = ContentAlignment.MiddleLeft
    lblProgress.RightToLeft = RightToLeft.No

    prgImport.Dock = DockStyle.Bottom
    prgImport.Height = 8

    progressPanel.Controls.Add(lblProgress)
    progressPanel.Controls.Add(prgImport)

    ' RightToLeft flow puts the first control added, btnImport, at the right edge and clearBtn to
    ' its left. WrapContents False keeps both on one line.
    Dim buttonsPanel As New FlowLayoutPanel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(0),
        .FlowDirection = FlowDirection.RightToLeft,
        .WrapContents = False,
        .BackColor = Color.White
    }

    Dim clearBtn As New Button()
    clearBtn.Name = "btnClearStudentsImport"
    StyleImportButton(clearBtn, "مسح", Color.FromArgb(95, 105, 120))
    clearBtn.Size = New Size(105, 38)
    clearBtn.Margin = New Padding(0)
    ' Undoes everything a load set up. Emptying the combos leaves SelectedItem Nothing, and with
    ' excelData set to Nothing btnImport_Click stops at its first check.
    AddHandler clearBtn.Click, Sub()
                                   selectedExcelFile = ""
                                   excelData = Nothing
                                   dgvPreview.DataSource = Nothing
                                   dgvPreview.Visible = False
                                   lblPreviewHint.Visible = True
                                   lblPreviewHint.BringToFront()
                                   previewCount.Text = "لا توجد بيانات"
                                   lblExcelPath.Text = "لم يتم اختيار ملف"
                                   cmbNationalIDColumn.Items.Clear()
                                   cmbNameColumn.Items.Clear()
                                   cmbPhoneColumn.Items.Clear()
                                   cmbGroupColumn.Items.Clear()
                                   cmbCityColumn.Items.Clear()
                                   lblProgress.Text = "جاهز للاستيراد"
                                   prgImport.Value = 0
                                   prgImport.Visible = False
                               End Sub

    ' btnClose is styled here but is not added to the buttons panel; the visible way back is the
    ' image button in the left cell, which also closes the form.
    StyleImportButton(btnClose, "رجوع", Color.FromArgb(70, 85, 105))
    btnClose.Size = New Size(115, 38)
    btnClose.Margin = New Padding(6, 0, 0, 0)

    StyleImportButton(btnImport, "تنفيذ الاستيراد", Color.FromArgb(22, 170, 95))
    btnImport.Size = New Size(185, 38)
    btnImport.Margin = New Padding(10, 0, 0, 0)

    buttonsPanel.Controls.Add(btnImport)
    buttonsPanel.Controls.Add(clearBtn)

    Dim backHost As New Panel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0),
        .Padding = New Padding(0),
        .BackColor = Color.White
    }

    ' Placed at a fixed spot and anchored top-left inside the 54-pixel cell; its 40-pixel size
    ' leaves a small margin inside the 60-pixel row.
    Dim backButton = CreateUnifiedBackButton()
    backButton.Left = 0
    backButton.Top = 6
    backButton.Anchor = AnchorStyles.Top Or AnchorStyles.Left
    AddHandler backButton.Click, Sub() Me.Close()

    backHost.Controls.Add(backButton)
    ' Registered so btnImport_Click can disable these code-built buttons during an import, along
    ' with the designer buttons.
    visibleImportButtons.AddRange(New Control() {chooseFileBtn, clearBtn, backButton})

    actionBar.Controls.Add(backHost, 0, 0)
    actionBar.Controls.Add(progressPanel, 1, 0)
    actionBar.Controls.Add(buttonsPanel, 2, 0)
    root.Controls.Add(actionBar, 0, 4)

    ' Keeps the root in front of anything else left on the form, and ResumeLayout(True) then
    ' applies the layout at once.
    root.BringToFront()
    Me.ResumeLayout(True)
End Sub

Private Function CreateProfessionalMappingField(labelText As String, comboControl As ComboBox, isRequired As Boolean) As Panel
    ' Builds one mapping tile with a caption above the combo. Required fields get a trailing " *"
    ' and a red-tinted caption.
    Dim fieldPanel As New Panel With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(5, 0, 5, 0),
        .Padding = New Padding(7, 3, 7, 4),
        .BackColor = Color.FromArgb(248, 250, 253)
    }

    Dim fieldLabel As New Label With {
        .Text = If(isRequired, labelText & " *", labelText),
        .Dock = DockStyle.Top,
        .Height = 24,
        .Margin = New Padding(0),
        .Font = New Font("Cairo", 7.2F, FontStyle.Bold),
        .ForeColor = If(isRequired, Color.FromArgb(145, 65, 65), Color.FromArgb(55, 65, 82)),
        .TextAlign = ContentAlignment.MiddleCenter,
        .RightToLeft = RightToLeft.Yes
    }

    Dim comboHost As New Panel With {
        .Dock = DockStyle.Top,
        .Height = 36,
        .Margin = New Padding(0),
        .Padding = New Padding(0),
        .BackColor = Color.White
    }

    ' The combo is styled first, then docked to fill its 36-pixel host and forced visible and
    ' enabled, because designer settings may have hidden or disabled it.
    StyleImportCombo(comboControl)

    comboHost.Height = 36
    comboControl.Dock = DockStyle.Fill
    comboControl.Margin = New Padding(0)
    comboControl.Visible = True
    comboControl.Enabled = True

    comboHost.Controls.Add(comboControl)
    comboControl.BringToFront()

    ' The label is added after the combo host. Both dock to the top, and WinForms docks the
    ' last-added first, so the caption sits at the very top with the combo under it.
    fieldPanel.Controls.Add(comboHost)
    fieldPanel.Controls.Add(fieldLabel)

    Return fieldPanel
End Function

Private Function CreateUnifiedBackButton() As Button
    ' The button shows only a zoomed image. Transparent hover and pressed colours stop the flat
    ' style from painting a highlight box, and TabStop False keeps it out of keyboard tabbing.
    Dim backButton As New Button With {
        .Width = 40,
        .Height = 40,
        .Text = "",
        .BackgroundImage = My.Resources.BackButtonNavy,
        .BackgroundImageLayout = ImageLayout.Zoom,
        .FlatStyle = FlatStyle.Flat
    }
    backButton.FlatAppearance.BorderSize = 0
    backButton.FlatAppearance.MouseOverBackColor = Color.Transparent
    backButton.FlatAppearance.MouseDownBackColor = Color.Transparent
    backButton.BackColor = Color.Transparent
    backButton.UseVisualStyleBackColor = False
    backButton.Cursor = Cursors.Hand
    backButton.TabStop = False
    Return backButton
End Function

Private Sub StyleImportButton(buttonControl As Button, buttonText As String, buttonColor As Color)
    buttonControl.Text = buttonText
    buttonControl.BackColor = buttonColor
    buttonControl.ForeColor = Color.White
    buttonControl.FlatStyle = FlatStyle.Flat
    buttonControl.FlatAppearance.BorderSize = 0
    buttonControl.Font = New Font("Cairo", 8.0F, FontStyle.Bold)
    buttonControl.Cursor = Cursors.Hand
    buttonControl.UseVisualStyleBackColor = False
    buttonControl.UseCompatibleTextRendering = True
    buttonControl.TextAlign = ContentAlignment.MiddleCenter
    buttonControl.TextImageRelation = TextImageRelation.Overlay
    ' Clears any designer image so the button shows only centred text.
    buttonControl.Image = Nothing
    buttonControl.RightToLeft = RightToLeft.Yes
End Sub

Private Sub StyleImportCombo(comboControl As ComboBox)
    ' DropDownList stops free typing, so SelectedItem is always Nothing or one of the items
    ' FillColumnCombos added, which is what GetComboItemValue expects.
    comboControl.DropDownStyle = ComboBoxStyle.DropDownList
    comboControl.FlatStyle = FlatStyle.Flat
    comboControl.Font = New Font("Cairo", 8.3F, FontStyle.Regular)
    comboControl.BackColor = Color.White
    comboControl.ForeColor = Color.FromArgb(35, 45, 65)
    comboControl.RightToLeft = RightToLeft.Yes
    comboControl.IntegralHeight = False
    comboControl.ItemHeight = 24
    comboControl.MaxDropDownItems = 12
End Sub

Private Sub StyleImportPreviewGrid(gridControl As DataGridView)
    gridControl.BackgroundColor = Color.White
    gridControl.BorderStyle = BorderStyle.None
    ' The grid starts read-only with no new-row line, so the preview cannot change the data.
    ' ConfigureImportSelectionColumn later opens editing again, but only for the checkbox column.
    gridControl.AllowUserToAddRows = False
    gridControl.AllowUserToDeleteRows = False
    gridControl.AllowUserToResizeRows = False
    gridControl.AllowUserToResizeColumns = False
    gridControl.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
    gridControl.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
    gridControl.ReadOnly = True
    gridControl.RowHeadersVisible = False
    gridControl.SelectionMode = DataGridViewSelectionMode.FullRowSelect
    ' Data columns size to their content. The selection column overrides this with its own fixed
    ' 46-pixel width and AutoSizeMode None.
    gridControl.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
    gridControl.EnableHeadersVisualStyles = False
    gridControl.ColumnHeadersHeight = 35

    gridControl.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(18, 46, 88)
    gridControl.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
    gridControl.ColumnHeadersDefaultCellStyle.Font = New Font("Cairo", 7.5F, FontStyle.Bold)
    gridControl.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

    gridControl.RowTemplate.Height = 29
    gridControl.DefaultCellStyle.Font = New Font("Cairo", 7.3F, FontStyle.Regular)
    gridControl.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
    gridControl.DefaultCellStyle.SelectionBackColor = Color.FromArgb(220, 235, 249)
    gridControl.DefaultCellStyle.SelectionForeColor = Color.FromArgb(18, 38, 75)
    gridControl.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 250, 253)
End Sub

Private Sub ConfigureImportSelectionColumn()
    If dgvPreview Is Nothing Then Exit Sub

    ' Removing any earlier selection column keeps exactly one checkbox column when a second file
    ' is loaded into the same grid.
    If dgvPreview.Columns.Contains(ImportSelectColumnName) Then
        dgvPreview.Columns.Remove(ImportSelectColumnName)
    End If

    ' Turning the grid's ReadOnly off while every data column is set ReadOnly leaves the checkbox
    ' cells as the only editable cells. LoadExcelPreview sets grid ReadOnly True just before
    ' calling this, so this must run after it.
    dgvPreview.ReadOnly = False
    For Each column As DataGridViewColumn In dgvPreview.Columns
        column.ReadOnly = True
        column.SortMode = DataGridViewColumnSortMode.NotSortable
    Next

    ' The column is unbound, so the ticks live only in grid cells and not in excelData. Frozen
    ' keeps it visible during horizontal scrolling, and the Boolean True and False values let the
    ' checks below parse and convert the cells.
    Dim selectionColumn As New DataGridViewCheckBoxColumn With {
        .Name = ImportSelectColumnName,
        .HeaderText = "",
        .Width = 46,
        .MinimumWidth = 46,
        .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
        .Resizable = DataGridViewTriState.False,
        .ReadOnly = False,
        .SortMode = DataGridViewColumnSortMode.NotSortable,
        .TrueValue = True,
        .FalseValue = False,
        .ThreeState = False,
        .Frozen = True
    }

    ' The header starts checked because the loop below ticks every row.
    selectionColumn.HeaderCell = New SelectAllCheckBoxHeaderCell() With {.IsChecked = True}

    ' Inserting at index 0 with DisplayIndex 0 makes it the first column. In the right-to-left
    ' grid that is the right edge.
    dgvPreview.Columns.Insert(0, selectionColumn)
    selectionColumn.DisplayIndex = 0

    ' Every preview row starts selected. Each assignment raises CellValueChanged, which keeps the
    ' header state current.
    For Each row As DataGridViewRow In dgvPreview.Rows
        If Not row.IsNewRow Then
            row.Cells(ImportSelectColumnName).Value = True
        End If
    Next

    dgvPreview.InvalidateColumn(selectionColumn.Index)
End Sub

''' <summary>
''' A checkbox click only raises CellValueChanged after the edit is committed. Committing as soon as
''' the cell turns dirty makes the value change, and so the header update, happen at the moment of
''' the click. Other columns are left alone.
''' </summary>
Private Sub dgvPreview_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles dgvPreview.CurrentCellDirtyStateChanged
    If dgvPreview.IsCurrentCellDirty AndAlso dgvPreview.CurrentCell IsNot Nothing AndAlso
       dgvPreview.CurrentCell.OwningColumn.Name = ImportSelectColumnName Then
        dgvPreview.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End If
End Sub

Private Sub dgvPreview_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgvPreview.CellValueChanged
    ' A header click (row index -1) and changes in other columns are ignored; only a real checkbox
    ' cell triggers the header check.
    If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso
       dgvPreview.Columns(e.ColumnIndex).Name = ImportSelectColumnName Then
        UpdateSelectAllHeaderState()
    End If
End Sub

Private Sub UpdateSelectAllHeaderState()
    ' Sets the header to checked only when there is at least one row and every row is ticked; an
    ' empty grid shows unchecked. The loop stops at the first unticked row; for example, with
    ' three rows where the second is clear, the answer is False after two rows.
    If dgvPreview Is Nothing OrElse Not dgvPreview.Columns.Contains(ImportSelectColumnName) Then Exit Sub

    Dim allChecked As Boolean = True
    Dim hasRows As Boolean = False

    For Each row As DataGridViewRow In dgvPreview.Rows
        If Not row.IsNewRow Then
            hasRows = True
            Dim cellValue = row.Cells(ImportSelectColumnName).Value
            ' A Nothing or DBNull cell counts as unchecked before Convert.ToBoolean is tried.
            If cellValue Is Nothing OrElse cellValue Is DBNull.Value OrElse
               Not Convert.ToBoolean(cellValue) Then
                allChecked = False
                Exit For
            End If
        End If
    Next

    Dim headerCell = TryCast(dgvPreview.Columns(ImportSelectColumnName).HeaderCell, SelectAllCheckBoxHeaderCell)
    If headerCell IsNot Nothing Then
        headerCell.IsChecked = If(Not hasRows, False, allChecked)
        dgvPreview.InvalidateCell(headerCell)
    End If
End Sub

Private Function GetSelectedImportRows() As List(Of DataRow)
    ' Returns the excelData rows behind the ticked grid rows, in grid order. If the selection
    ' column is missing, the list is empty, and btnImport_Click treats that as nothing selected.
    Dim selectedRows As New List(Of DataRow)()

    If dgvPreview Is Nothing OrElse Not dgvPreview.Columns.Contains(ImportSelectColumnName) Then
        Return selectedRows
    End If

    ' Commits a checkbox that is still being edited, so the user's last click is counted.
    dgvPreview.EndEdit()

    For Each row As DataGridViewRow In dgvPreview.Rows
        If Not row.IsNewRow Then
            Dim value = row.Cells(ImportSelectColumnName).Value
            Dim isChecked As Boolean = False

            If value IsNot Nothing AndAlso value IsNot DBNull.Value Then
                ' A cell holding True converts to "True" and parses. Any text that does not parse
                ' leaves isChecked False and the row is not imported.
                Boolean.TryParse(value.ToString(), isChecked)
            End If

            If isChecked Then
                ' With a DataTable as DataSource each bound row is a DataRowView. A row without
                ' one is skipped instead of failing.
                Dim boundView = TryCast(row.DataBoundItem, DataRowView)
                If boundView IsNot Nothing Then
                    selectedRows.Add(boundView.Row)
                End If
            End If
        End If
    Next

    Return selectedRows
End Function

Private Sub ApplyStudentPreviewColumnHeaders()
    ' Only HeaderText changes and each column's Name stays the same, so lookups by name still
    ' work. Matching here only trims and lower-cases, so a name with spaces or underscores, or
    ' "classsection", keeps its header, unlike in GetStudentFriendlyColumnCaption.
    If dgvPreview Is Nothing OrElse dgvPreview.Columns.Count = 0 Then Exit Sub

    For Each column As DataGridViewColumn In dgvPreview.Columns
        Select Case column.Name.Trim().ToLowerInvariant()
            Case "identificationid", "nationalid", "studentid", "idnumber"
                column.HeaderText = "رقم الهوية"
            Case "fullname", "studentname", "name", "studentfullname"
                column.HeaderText = "اسم الطالب"
            Case "mobilenumber", "phonenumber", "mobile", "phone", "parentmobile"
                column.HeaderText = "رقم الجوال"
            Case "classname", "gradename", "class", "grade"
                column.HeaderText = "الصف"
            Case "sectionname", "section", "groupname", "city"
                column.HeaderText = "الفصل"
        End Select
    Next
End Sub


Private Function GetStudentFriendlyColumnCaption(rawName As String) As String
    ' Spaces and underscores are removed before matching. For example, "Mobile_Number" becomes
    ' "mobilenumber" and maps to the phone caption. Any name not in the lists, such as "عمود 3",
    ' is returned unchanged.
    Dim normalized = rawName.Trim().ToLowerInvariant().
        Replace(" ", "").
        Replace("_", "")

    Select Case normalized
        Case "identificationid", "nationalid", "studentid", "idnumber"
            Return "رقم الهوية"
        Case "fullname", "studentname", "name", "studentfullname"
            Return "اسم الطالب"
        Case "mobilenumber", "phonenumber", "mobile", "phone", "parentmobile"
            Return "رقم الجوال"
        Case "classname", "gradename", "class", "grade"
            Return "الصف"
        Case "sectionname", "section", "groupname", "city", "classsection"
            Return "الفصل"
        Case Else
            Return rawName
    End Select
End Function

Private Sub AddComboColumnItem(cmb As ComboBox, rawName As String)
    ' The raw name is kept as the item value so import can index the DataRow by the real column
    ' name while the combo shows the caption.
    cmb.Items.Add(New ComboColumnItem(rawName, GetStudentFriendlyColumnCaption(rawName)))
End Sub

Private Function GetComboItemValue(item As Object) As String
    ' Nothing gives an empty string. Plain string items, such as the "بدون" placeholder, are
    ' returned as their own text, which is what the "بدون" checks in btnImport_Click compare
    ' against.
    If item Is Nothing Then
        Return ""
    End If

    If TypeOf item Is ComboColumnItem Then
        Return DirectCast(item, ComboColumnItem).Value
    End If

    Return item.ToString()
End Function

Private Function GetSelectedColumnName(cmb As ComboBox) As String
    ' Gives the raw column name of the selected item, the placeholder text, or "" when nothing is
    ' selected.
    Return GetComboItemValue(cmb.SelectedItem)
End Function
#End Region

    Private Sub btnSelectExcel_Click(sender As Object, e As EventArgs) Handles btnSelectExcel.Click
        ' If the dialog is cancelled, the current path, preview and mappings stay as they were.
        Using ofd As New OpenFileDialog()
            ofd.Title = "اختر ملف Excel"
            ' The filter also offers .xls, but LoadExcelPreview rejects that extension with a
            ' message and loads nothing.
            ofd.Filter = "Excel Files|*.xlsx;*.xls"
            ofd.Multiselect = False
            If ofd.ShowDialog() = DialogResult.OK Then
                selectedExcelFile = ofd.FileName
                lblExcelPath.Text = selectedExcelFile
                LoadExcelPreview(selectedExcelFile)
            End If
        End Using
    End Sub

    Private Sub LoadExcelPreview(filePath As String)
        Try
            ' ClosedXML لا يدعم الصيغة القديمة xls، لذلك نستخدم xlsx فقط لتبقى الفورم غير حساسة لنسخة Office
            If Path.GetExtension(filePath).ToLowerInvariant() <> ".xlsx" Then
                AppMsg.Warning("هذا الملف بصيغة Excel القديمة (.xls)." & vbCrLf &
                                "احفظه بصيغة Excel Workbook (*.xlsx) ثم أعد اختياره." & vbCrLf & vbCrLf &
                                "صيغة .xlsx لا تحتاج Microsoft Access Database Engine ولا تعتمد على إصدار Office المثبت.")
                Exit Sub
            End If

            ' All values are copied into excelData as strings before the Using block disposes the
            ' workbook, so nothing shown later depends on the open workbook.
            Using wb As New XLWorkbook(filePath)
                Dim dtSheets As New DataTable()
                dtSheets.Columns.Add("TABLE_NAME", GetType(String))

                For Each ws As IXLWorksheet In wb.Worksheets
                    ' Each name is wrapped as "'Name$'" because SelectExcelWorksheet keeps only
                    ' entries in that form; for example, "Sheet1" becomes "'Sheet1$'".
                    dtSheets.Rows.Add("'" & ws.Name & "$'")
                Next

                If dtSheets.Rows.Count = 0 Then
                    AppMsg.Warning("لم يتم العثور على أوراق داخل ملف Excel")
                    Exit Sub
                End If

                ' An empty result means the user cancelled or no sheet name passed the filter; the
                ' label shows the cancel text in both cases.
                Dim selectedSheetName As String = SelectExcelWorksheet(dtSheets)
                If String.IsNullOrWhiteSpace(selectedSheetName) Then
                    lblProgress.Text = "تم إلغاء اختيار ورقة العمل"
                    Exit Sub
                End If

                ' Undoes the wrapping before looking the sheet up by name: "'Sheet1$'" becomes
                ' "Sheet1$" and then "Sheet1".
                Dim cleanSheetName = selectedSheetName.Trim("'"c)
                If cleanSheetName.EndsWith("$", StringComparison.Ordinal) Then
                    cleanSheetName = cleanSheetName.Substring(0, cleanSheetName.Length - 1)
                End If

                Dim ws2 As IXLWorksheet = wb.Worksheet(cleanSheetName)
                ' excelData is replaced before the empty-sheet check. After that warning it is an
                ' empty table, so btnImport_Click refuses to import.
                excelData = New DataTable()

                ' ====== قراءة صحيحة لكل الخلايا واحدة واحدة بدون انزياح للأعمدة ======
                Dim lastCell As IXLCell = ws2.LastCellUsed()
                If lastCell Is Nothing Then
                    AppMsg.Warning("ورقة العمل المحددة فارغة")
                    Exit Sub
                End If

                ' The read covers the rectangle from A1 to the last used cell; for example, a last
                ' cell of C10 gives 10 rows and 3 columns. Row 1 is read as data, so a header row
                ' appears as the first preview row.
                Dim rowCount As Integer = lastCell.Address.RowNumber
                Dim colCount As Integer = lastCell.Address.ColumnNumber

                ' إنشاء أعمدة DataTable
                For colIndex = 1 To colCount
                    ' The columns get these position names whatever the sheet's own headers are,
                    ' and the combos and DataRow indexers use the same names.
                    excelData.Columns.Add("عمود " & colIndex.ToString(), GetType(String))
                Next

                ' قراءة كل الخلايا
                For r = 1 To rowCount
                    Dim dr As DataRow = excelData.NewRow()
                    Dim hasData As Boolean = False

                    For c = 1 To colCount
                        ' GetFormattedString returns the cell as displayed, so numbers and dates
                        ' arrive as text and are only trimmed later.
                        Dim cellValue As String = ws2.Cell(r, c).GetFormattedString()
                        dr(c - 1) = cellValue
                        If Not String.IsNullOrWhiteSpace(cellValue) Then
                            hasData = True
                        End If
                    Next

                    ' A row is added only if at least one cell has non-whitespace text, so fully
                    ' blank sheet rows never reach the preview or the import.
                    If hasData Then
                        excelData.Rows.Add(dr)
                    End If
                Next
                ' ===========================================================================
            End Using

            ' Binding raises DataBindingComplete, which applies headers and the row count.
            ' ReadOnly is set True here and then partly opened again by
            ' ConfigureImportSelectionColumn, so these two calls must stay in this order.
            dgvPreview.DataSource = excelData
            dgvPreview.RightToLeft = RightToLeft.Yes
            dgvPreview.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
            dgvPreview.AllowUserToAddRows = False
            dgvPreview.ReadOnly = True
            dgvPreview.RowHeadersVisible = False
            ApplyStudentPreviewColumnHeaders()
            ConfigureImportSelectionColumn()
            dgvPreview.Visible = True
            dgvPreview.BringToFront()
            If lblPreviewHint IsNot Nothing Then lblPreviewHint.Visible = False
            ' Must come after excelData is assigned, because the combos are filled from its
            ' columns.
            FillColumnCombos()

            lblProgress.Text = "تم تحميل " & excelData.Rows.Count.ToString() & " صفًا — راجع المعاينة واربط الأعمدة"

        Catch ex As Exception
            ' Any failure while opening or reading the workbook is shown as an error, and the
            ' preview and combos are not updated.
            AppMsg.Error("حدث خطأ أثناء قراءة ملف Excel:" & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Function SelectExcelWorksheet(dtSheets As DataTable) As String
        ' Returns the raw wrapped sheet name, or "" when there are no usable sheets or the user
        ' cancels. Only names that end in "$" once their quotes are removed are listed, and the
        ' list shows them without the "$".
        Dim sheetsTable As New DataTable()
        sheetsTable.Columns.Add("SheetName", GetType(String))
        sheetsTable.Columns.Add("DisplayName", GetType(String))

        For Each sheetRow As DataRow In dtSheets.Rows
            If sheetRow("TABLE_NAME") IsNot Nothing AndAlso sheetRow("TABLE_NAME") IsNot DBNull.Value Then
                Dim rawSheetName As String = sheetRow("TABLE_NAME").ToString().Trim()

                If rawSheetName = "" Then
                    Continue For
                End If

                Dim cleanName As String = rawSheetName.Trim("'"c)

                If Not cleanName.EndsWith("$", StringComparison.Ordinal) Then
                    Continue For
                End If

                Dim displayName As String = cleanName

                If displayName.EndsWith("$", StringComparison.Ordinal) Then
                    displayName = displayName.Substring(0, displayName.Length - 1)
                End If

                sheetsTable.Rows.Add(rawSheetName, displayName)
            End If
        Next

        If sheetsTable.Rows.Count = 0 Then
            AppMsg.Warning("لم يتم العثور على أوراق صالحة داخل ملف Excel")
            Return ""
        End If

        ' A workbook with one usable sheet returns it directly and shows no dialog.
        If sheetsTable.Rows.Count = 1 Then
            Return sheetsTable.Rows(0)("SheetName").ToString()
        End If

        ' The picker is a modal form built in code. The Using block disposes it and its controls
        ' once a choice is read.
        Using frm As New Form()
            frm.Text = "اختيار ورقة Excel"
            frm.FormBorderStyle = FormBorderStyle.FixedDialog
            frm.StartPosition = FormStartPosition.CenterParent
            frm.MaximizeBox = False
            frm.MinimizeBox = False
            frm.ShowInTaskbar = False
            frm.RightToLeft = RightToLeft.Yes
            frm.RightToLeftLayout = True
            frm.BackColor = Color.FromArgb(244, 247, 251)
            frm.Font = New Font("Cairo", 9.0F, FontStyle.Regular)
            frm.ClientSize = New Size(460, 360)

            Dim headerPanel As New Panel With {
                .Dock = DockStyle.Top,
                .Height = 72,
                .BackColor = Color.White,
                .Padding = New Padding(18, 8, 18, 8)
            }

            Dim accent As New Panel With {
                .Dock = DockStyle.Right,
                .Width = 6,
                .BackColor = Color.FromArgb(22, 190, 178)
            }

            Dim lblTitle As New Label With {
                .Text = "اختر ورقة العمل",
                .Dock = DockStyle.Top,
                .Height = 31,
                .Font = New Font("Cairo", 11.0F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(18, 38, 75),
                .TextAlign = ContentAlignment.MiddleRight
            }

            Dim lblDesc As New Label With {
                .Text = "حدد الشيت الذي تريد استيراد الطلاب منه",
                .Dock = DockStyle.Bottom,
                .Height = 25,
                .Font = New Font("Cairo", 8.0F, FontStyle.Regular),
                .ForeColor = Color.FromArgb(110, 120, 135),
                .TextAlign = ContentAlignment.MiddleRight
            }

            headerPanel.Controls.Add(lblDesc)
            headerPanel.Controls.Add(lblTitle)
            headerPanel.Controls.Add(accent)

            Dim bodyPanel As New Panel With {
                .Dock = DockStyle.Fill,
                .Padding = New Padding(16, 14, 16, 12),
                .BackColor = frm.BackColor
            }

            Dim listSearch As New ListBox With {
                .Dock = DockStyle.Fill,
                .BorderStyle = BorderStyle.FixedSingle,
                .Font = New Font("Cairo", 9.0F, FontStyle.Regular),
                .BackColor = Color.White,
                .ForeColor = Color.FromArgb(35, 45, 65),
                .IntegralHeight = False,
                .ItemHeight = 30
            }

            ' Binding shows DisplayName while SelectedValue gives the raw SheetName that
            ' LoadExcelPreview strips again.
            listSearch.DataSource = sheetsTable
            listSearch.DisplayMember = "DisplayName"
            listSearch.ValueMember = "SheetName"

            If listSearch.Items.Count > 0 Then
                listSearch.SelectedIndex = 0
            End If

            bodyPanel.Controls.Add(listSearch)

            Dim footerPanel As New Panel With {
                .Dock = DockStyle.Bottom,
                .Height = 64,
                .BackColor = Color.White,
                .Padding = New Padding(16, 12, 16, 12)
            }

            Dim btnCancel As New Button With {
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

            Dim btnOk As New Button With {
                .Text = "اختيار",
                .Size = New Size(135, 38),
                .Location = New Point(frm.ClientSize.Width - 151, 13),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
                .BackColor = Color.FromArgb(22, 170, 95),
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Cairo", 8.5F, FontStyle.Bold),
                .DialogResult = DialogResult.OK
            }
            btnOk.FlatAppearance.BorderSize = 0

            ' A double-click on an item closes the dialog with OK, the same as pressing the OK
            ' button.
            AddHandler listSearch.DoubleClick, Sub()
                If listSearch.SelectedIndex >= 0 Then
                    frm.DialogResult = DialogResult.OK
                    frm.Close()
                End If
            End Sub

            footerPanel.Controls.Add(btnCancel)
            footerPanel.Controls.Add(btnOk)

            ' The fill body is added first, so the later bottom and top panels dock first and
            ' claim their edges before the body fills what is left.
            frm.Controls.Add(bodyPanel)
            frm.Controls.Add(footerPanel)
            frm.Controls.Add(headerPanel)

            ' Enter chooses the selected sheet and Escape cancels.
            frm.AcceptButton = btnOk
            frm.CancelButton = btnCancel

            If frm.ShowDialog(Me) = DialogResult.OK AndAlso listSearch.SelectedIndex >= 0 Then
                Return listSearch.SelectedValue.ToString()
            End If
        End Using

        Return ""
    End Function

    Private Sub FillColumnCombos()
        ' Rebuilt on every load, so mappings from an earlier file never remain.
        cmbNationalIDColumn.Items.Clear()
        cmbNameColumn.Items.Clear()
        cmbPhoneColumn.Items.Clear()
        cmbGroupColumn.Items.Clear()
        cmbCityColumn.Items.Clear()
        ' Only the optional combos get the "بدون" placeholder at index 0; the name and phone
        ' combos have no "none" choice.
        cmbNationalIDColumn.Items.Add("بدون")
        cmbGroupColumn.Items.Add("بدون")
        cmbCityColumn.Items.Add("بدون")
        If excelData Is Nothing Then Exit Sub

        ' Every combo lists all columns in the same order, so column i is item i in the name and
        ' phone combos and item i + 1 in the three others.
        For Each col As DataColumn In excelData.Columns
            AddComboColumnItem(cmbNationalIDColumn, col.ColumnName)
            AddComboColumnItem(cmbNameColumn, col.ColumnName)
            AddComboColumnItem(cmbPhoneColumn, col.ColumnName)
            AddComboColumnItem(cmbGroupColumn, col.ColumnName)
            AddComboColumnItem(cmbCityColumn, col.ColumnName)
        Next

        ' Each combo tries its preferred names in order against the raw column names; a combo with
        ' no match keeps no selection until the fallbacks below.
        SelectComboColumn(cmbNationalIDColumn, "IdentificationID", "NationalID", "رقم الهوية", "الهوية")
        SelectComboColumn(cmbNameColumn, "FullName", "StudentName", "اسم الطالب", "الاسم")
        SelectComboColumn(cmbPhoneColumn, "MobileNumber", "PhoneNumber", "الجوال", "جوال ولي الأمر")
        SelectComboColumn(cmbGroupColumn, "ClassName", "GradeName", "الصف")
        SelectComboColumn(cmbCityColumn, "SectionName", "Section", "الفصل", "الشعبة")

        ' The fallbacks are: optional fields go to "بدون", name goes to the first column, and
        ' phone goes to the second item when there are at least two. For example, three unmatched
        ' columns give name "عمود 1", phone "عمود 2" and "بدون" for the rest.
        If cmbNationalIDColumn.SelectedIndex = -1 Then cmbNationalIDColumn.SelectedIndex = 0
        If cmbNameColumn.SelectedIndex = -1 AndAlso cmbNameColumn.Items.Count > 0 Then cmbNameColumn.SelectedIndex = 0
        If cmbPhoneColumn.SelectedIndex = -1 AndAlso cmbPhoneColumn.Items.Count > 1 Then cmbPhoneColumn.SelectedIndex = 1
        If cmbGroupColumn.SelectedIndex = -1 Then cmbGroupColumn.SelectedIndex = 0
        If cmbCityColumn.SelectedIndex = -1 Then cmbCityColumn.SelectedIndex = 0
    End Sub

    Private Sub SelectComboColumn(cmb As ComboBox, ParamArray possibleNames() As String)
        ' The first name in argument order that matches any item wins, even if a later name would
        ' match an earlier item. Comparison lower-cases both sides and removes spaces and
        ' underscores, so "Full Name" matches "FullName". With no match the selection is left
        ' unchanged.
        For Each possibleName In possibleNames
            For i = 0 To cmb.Items.Count - 1
                Dim itemText As String = GetComboItemValue(cmb.Items(i)).Trim().ToLower()
                Dim searchName As String = possibleName.Trim().ToLower()
                Dim normalizedItemText As String = itemText.Replace(" ", "").Replace("_", "")
                Dim normalizedSearchName As String = searchName.Replace(" ", "").Replace("_", "")

                If normalizedItemText = normalizedSearchName Then
                    cmb.SelectedIndex = i
                    Exit Sub
                End If
            Next
        Next
    End Sub


    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click
        If excelData Is Nothing OrElse excelData.Rows.Count = 0 Then
            AppMsg.Warning("فضلاً اختر ملف Excel أولاً")
            Exit Sub
        End If

        ' Because the combos are DropDownList, SelectedItem is Nothing only when they have been
        ' cleared or list no columns.
        If cmbNameColumn.SelectedItem Is Nothing Then
            AppMsg.Warning("فضلاً اختر عمود الأسماء")
            cmbNameColumn.Focus()
            Exit Sub
        End If

        If cmbPhoneColumn.SelectedItem Is Nothing Then
            AppMsg.Warning("فضلاً اختر عمود الجوالات")
            cmbPhoneColumn.Focus()
            Exit Sub
        End If

        ' Selected rows are checked before the subscription query, so nothing is asked of FrmMain
        ' or the database when no row is ticked.
        Dim selectedRows As List(Of DataRow) = GetSelectedImportRows()
        If selectedRows.Count = 0 Then
            AppMsg.Warning("فضلاً حدد طالبًا واحدًا على الأقل للاستيراد")
            Exit Sub
        End If

        Dim availableSlots As Integer = 0
        ' Every failure path in TryGetAvailableStudentSlots shows its own message, so this only
        ' needs to stop.
        If Not TryGetAvailableStudentSlots(availableSlots) Then
            Exit Sub
        End If

        ' Despite their names, these hold column names (the ComboColumnItem value) or the "بدون"
        ' placeholder, and are used below as DataRow indexers by name.
        Dim nationalIDColumnIndex As String = GetSelectedColumnName(cmbNationalIDColumn)
        Dim nameColumnIndex As String = GetSelectedColumnName(cmbNameColumn)
        Dim phoneColumnIndex As String = GetSelectedColumnName(cmbPhoneColumn)
        Dim groupColumnIndex As String = GetSelectedColumnName(cmbGroupColumn)
        Dim cityColumnIndex As String = GetSelectedColumnName(cmbCityColumn)

        Dim imported As Integer = 0
        Dim duplicated As Integer = 0
        Dim skipped As Integer = 0
        ' Holds the national ID, name and normalized phone of each inserted row, to be synced
        ' afterwards.
        Dim importedStudents As New List(Of Tuple(Of String, String, String))()
        Dim syncedStudents As Integer = 0
        Dim syncFailedStudents As Integer = 0
        Dim stoppedByLimit As Boolean = False
        Dim totalRows As Integer = selectedRows.Count
        Dim currentRow As Integer = 0

        prgImport.Visible = True
        lblProgress.Visible = True
        prgImport.Minimum = 0
        prgImport.Maximum = 100
        prgImport.Value = 0
        lblProgress.Text = "جاري الاستيراد... 0%"
        ' Every button is disabled because Application.DoEvents below processes input during the
        ' loop, so a click could otherwise start a second import or close the form mid-run.
        btnImport.Enabled = False
        btnSelectExcel.Enabled = False
        btnClose.Enabled = False
        For Each visibleButton As Control In visibleImportButtons
            visibleButton.Enabled = False
        Next
        Application.DoEvents()

        Try
            For Each row As DataRow In selectedRows
                currentRow += 1
                ' Each row has its own Try, so an exception on one row counts it as skipped and
                ' the loop goes on.
                Try
                    Dim nationalID As String = ""
                    Dim name As String = row(nameColumnIndex).ToString().Trim()
                    Dim phone As String = row(phoneColumnIndex).ToString().Trim()
                    Dim grade As String = ""
                    Dim groupName As String = ""

                    ' A placeholder selection leaves the field empty, and the row is still
                    ' imported without it.
                    If nationalIDColumnIndex <> "بدون" Then
                        nationalID = row(nationalIDColumnIndex).ToString().Trim()
                    End If

                    If groupColumnIndex <> "بدون" Then
                        grade = row(groupColumnIndex).ToString().Trim()
                    End If

                    If cityColumnIndex <> "بدون" Then
                        groupName = row(cityColumnIndex).ToString().Trim()
                    End If

                    ' Rows missing a name or phone are counted as skipped before any
                    ' normalization.
                    If name = "" OrElse phone = "" Then
                        skipped += 1
                        Continue For
                    End If

                    phone = DbHelper.NormalizeSaudiPhone(phone)

                    ' --- فلترة أرقام الهواتف غير الصحيحة التي من المحتمل أن تكون أرقام هويات ---
                    If phone.Length <> 12 OrElse Not phone.StartsWith("9665") Then
                        skipped += 1
                        Continue For
                    End If

                    ' The limit is checked after validation, so invalid rows never use a slot. For
                    ' example, with 2 slots the third valid row sets stoppedByLimit and ends the
                    ' loop, and the selected rows after it are not counted in any total.
                    If imported >= availableSlots Then
                        stoppedByLimit = True
                        Exit For
                    End If

                    ' A False result is counted as a duplicate or an existing contact, not as a
                    ' failure.
                    If DbHelper.AddStudentContactFromImport(nationalID, name, phone, grade, groupName) Then
                        imported += 1
                        importedStudents.Add(Tuple.Create(nationalID, name, phone))
                    Else
                        duplicated += 1
                    End If

                Catch
                    skipped += 1
                Finally
                    ' This Finally also runs on Continue For and Exit For, so progress moves
                    ' forward for skipped rows too. For example, row 2 of 3 gives 66.67, which
                    ' CInt rounds to 67, and the cap keeps the value within the bar's 0 to 100
                    ' range.
                    Dim percent As Integer = CInt((currentRow / totalRows) * 100)
                    If percent > 100 Then percent = 100
                    prgImport.Value = percent
                    lblProgress.Text = "جاري الاستيراد... " & percent.ToString() & "%  -  " & currentRow.ToString() & " من " & totalRows.ToString()
                    Application.DoEvents()
                End Try
            Next
        Finally
            ' The outer Finally enables the buttons again even if an exception escapes the loop.
            ' The label shows 100% also when the loop was stopped by the limit.
            prgImport.Value = 100
            lblProgress.Text = "اكتمل الاستيراد 100%"
            btnImport.Enabled = True
            btnSelectExcel.Enabled = True
            btnClose.Enabled = True
            For Each visibleButton As Control In visibleImportButtons
                visibleButton.Enabled = True
            Next
            Application.DoEvents()
        End Try

        ' Sync runs only when at least one row was inserted, and it rewrites the progress label
        ' with its own result.
        If importedStudents.Count > 0 Then
            AutoSyncImportedStudents(importedStudents, syncedStudents, syncFailedStudents)
        End If

        ' Skipped counts rows with missing or invalid data and rows that threw. Rows left after
        ' stopping at the limit appear in no total.
        Dim resultMessage As String = "تمت عملية الاستيراد" & vbCrLf &
                "عدد الطلاب المضافين: " & imported.ToString() & vbCrLf &
                "الأرقام المكررة أو الموجودة سابقًا: " & duplicated.ToString() & vbCrLf &
                "الصفوف غير المستوردة: " & skipped.ToString()

        If importedStudents.Count > 0 Then
            resultMessage &= vbCrLf & "تمت مزامنتهم مع تطبيق ولي الأمر: " & syncedStudents.ToString()
            If syncFailedStudents > 0 Then
                resultMessage &= vbCrLf & "تعذر مزامنة: " & syncFailedStudents.ToString() & " — ويمكن مزامنتهم لاحقاً من شاشة المزامنة"
            End If
        End If

        If stoppedByLimit Then
            resultMessage &= vbCrLf & vbCrLf & "تم إيقاف الاستيراد عند الوصول إلى الحد الأعلى للطلاب في الاشتراك."
        End If

        AppMsg.Success(resultMessage)
        ' After the summary, the main form's usage display is refreshed, and DialogResult OK tells
        ' the caller that contacts may have been added.
        RefreshMainSubscriptionUsageOnly()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub AutoSyncImportedStudents(students As List(Of Tuple(Of String, String, String)), ByRef syncedCount As Integer, ByRef failedCount As Integer)
        ' Both counts are reset before anything else. If no FrmMain is open, every student is
        ' counted as failed and none are sent.
        syncedCount = 0
        failedCount = 0

        If students Is Nothing OrElse students.Count = 0 Then Exit Sub

        Dim mainForm As FrmMain = Nothing
        For Each frm As Form In Application.OpenForms
            If TypeOf frm Is FrmMain Then
                mainForm = DirectCast(frm, FrmMain)
                Exit For
            End If
        Next

        If mainForm Is Nothing Then
            failedCount = students.Count
            Exit Sub
        End If

        prgImport.Visible = True
        prgImport.Minimum = 0
        prgImport.Maximum = 100
        prgImport.Value = 0

        Dim current As Integer = 0
        For Each student In students
            current += 1
            lblProgress.Text = "جاري مزامنة الطلاب مع تطبيق ولي الأمر... " & current.ToString() & " من " & students.Count.ToString()
            Application.DoEvents()

            ' Students are synced one at a time through FrmMain, and its Boolean result decides
            ' which count goes up.
            If mainForm.SyncImportedStudentFromExcel(student.Item1, student.Item2, student.Item3) Then
                syncedCount += 1
            Else
                failedCount += 1
            End If

            ' The same percentage calculation as the import loop; for example, 1 of 4 gives 25.
            Dim percent As Integer = CInt((current / students.Count) * 100)
            If percent > 100 Then percent = 100
            prgImport.Value = percent
        Next

        prgImport.Value = 100
        If failedCount = 0 Then
            lblProgress.Text = "اكتمل الاستيراد والمزامنة 100%"
        Else
            lblProgress.Text = "اكتمل الاستيراد — تمت مزامنة " & syncedCount.ToString() & " وتعذر " & failedCount.ToString()
        End If

        Application.DoEvents()
    End Sub

    Private Function TryGetAvailableStudentSlots(ByRef availableSlots As Integer) As Boolean
        ' Returns True only when the status is ACTIVE or GRACE and at least one slot is free.
        ' Every False path shows its message first, so the caller only has to stop.
        availableSlots = 0

        Try
            Dim mainForm As FrmMain = Nothing
            For Each frm As Form In Application.OpenForms
                If TypeOf frm Is FrmMain Then
                    mainForm = DirectCast(frm, FrmMain)
                    Exit For
                End If
            Next

            If mainForm Is Nothing Then
                AppMsg.Error("تعذر الوصول إلى النافذة الرئيسية للتحقق من الاشتراك.")
                Return False
            End If

            Dim platformType As String = ""
            Dim status As String = ""
            Dim maxStudents As Integer = 0
            Dim msg As String = ""

            If Not mainForm.TryGetCurrentPlatformSubscription(platformType, status, maxStudents, msg) Then
                ' FrmMain's own message is shown when it is not blank; otherwise a generic error
                ' is shown.
                AppMsg.Error(If(msg.Trim() = "", "تعذر قراءة اشتراك المدرسة من خادم DRAVOVO.", msg))
                Return False
            End If

            ' Normalizing makes " active " match "ACTIVE", and a Nothing status becomes "", which
            ' falls to Case Else and is refused.
            status = If(status Is Nothing, "", status.Trim().ToUpperInvariant())

            Select Case status
                Case "ACTIVE", "GRACE"
                    ' يُسمح بالاستيراد
                Case "EXPIRED"
                    AppMsg.Warning("انتهى اشتراك DRAVOVO." & vbCrLf &
                                    "يعمل البرنامج حاليًا في وضع القراءة فقط." & vbCrLf &
                                    "يرجى تجديد الاشتراك للمتابعة.")
                    Return False
                Case "SUSPENDED"
                    AppMsg.Warning("تم إيقاف اشتراك DRAVOVO." & vbCrLf &
                                    "لا يمكن استيراد الطلاب." & vbCrLf &
                                    "يرجى التواصل مع إدارة المنصة.")
                    Return False
                Case Else
                    AppMsg.Warning("حالة الاشتراك غير صالحة لاستيراد الطلاب.")
                    Return False
            End Select

            Dim currentStudents As Integer = 0
            Using conn As New SqlClient.SqlConnection(ConnectionString)
                conn.Open()
                ' Counts contacts whose IsActive is 1 or NULL; ISNULL treats a missing flag as
                ' active.
                Using cmd As New SqlClient.SqlCommand("SELECT COUNT(*) FROM dbo.WhatsAppContacts WHERE ISNULL(IsActive, 1) = 1;", conn)
                    currentStudents = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using

            ' Free slots are the allowance minus the current count; for example, 500 - 480 gives
            ' 20. A count already above the allowance clamps to 0 and the import is refused.
            availableSlots = maxStudents - currentStudents
            If availableSlots < 0 Then availableSlots = 0

            If availableSlots = 0 Then
                AppMsg.Warning("تم الوصول إلى الحد الأعلى للطلاب في الاشتراك." & vbCrLf & vbCrLf &
                                "الباقة: " & platformType & vbCrLf &
                                "الحد المسموح: " & maxStudents.ToString() & vbCrLf &
                                "العدد الحالي: " & currentStudents.ToString())
                Return False
            End If

            Return True
        Catch ex As Exception
            ' Any exception from finding FrmMain, reading the subscription or querying the count
            ' is reported, and the import does not start.
            AppMsg.Error("تعذر التحقق من حد الطلاب:" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function


    Private Sub RefreshMainSubscriptionUsageOnly()
        ' Only the first open FrmMain is refreshed. Any exception is swallowed so the import form
        ' still closes with DialogResult OK.
        Try
            For Each frm As Form In Application.OpenForms
                If TypeOf frm Is FrmMain Then
                    DirectCast(frm, FrmMain).RefreshSubscriptionUsageOnly()
                    Exit For
                End If
            Next
        Catch
        End Try
    End Sub

    Private Sub pnlMapping_Paint(sender As Object, e As PaintEventArgs) Handles pnlMapping.Paint

    End Sub
End Class
