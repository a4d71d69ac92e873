Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmImportContactsExcel
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnSelectExcel = New System.Windows.Forms.Button()
        Me.lblExcelPath = New System.Windows.Forms.Label()
        Me.dgvPreview = New System.Windows.Forms.DataGridView()
        Me.pnlMapping = New System.Windows.Forms.Panel()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmbCityColumn = New System.Windows.Forms.ComboBox()
        Me.cmbGroupColumn = New System.Windows.Forms.ComboBox()
        Me.cmbPhoneColumn = New System.Windows.Forms.ComboBox()
        Me.lblCityColumn = New System.Windows.Forms.Label()
        Me.lblGroupColumn = New System.Windows.Forms.Label()
        Me.lblPhoneColumn = New System.Windows.Forms.Label()
        Me.cmbNationalIDColumn = New System.Windows.Forms.ComboBox()
        Me.cmbNameColumn = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblNameColumn = New System.Windows.Forms.Label()
        Me.lblPreviewHint = New System.Windows.Forms.Label()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.prgImport = New System.Windows.Forms.ProgressBar()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnImport = New System.Windows.Forms.Button()
        CType(Me.dgvPreview, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlMapping.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnSelectExcel
        '
        Me.btnSelectExcel.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(130, Byte), Integer), CType(CType(170, Byte), Integer))
        Me.btnSelectExcel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSelectExcel.ForeColor = System.Drawing.Color.White
        Me.btnSelectExcel.Location = New System.Drawing.Point(916, 524)
        Me.btnSelectExcel.Name = "btnSelectExcel"
        Me.btnSelectExcel.Size = New System.Drawing.Size(150, 40)
        Me.btnSelectExcel.TabIndex = 0
        Me.btnSelectExcel.Text = "اختيار ملف Excel"
        Me.btnSelectExcel.UseVisualStyleBackColor = False
        '
        'lblExcelPath
        '
        Me.lblExcelPath.Location = New System.Drawing.Point(620, 524)
        Me.lblExcelPath.Name = "lblExcelPath"
        Me.lblExcelPath.Size = New System.Drawing.Size(297, 40)
        Me.lblExcelPath.TabIndex = 1
        Me.lblExcelPath.Text = "لم يتم اختيار ملف"
        Me.lblExcelPath.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'dgvPreview
        '
        Me.dgvPreview.AllowUserToAddRows = False
        Me.dgvPreview.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.dgvPreview.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvPreview.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvPreview.Location = New System.Drawing.Point(85, 166)
        Me.dgvPreview.Name = "dgvPreview"
        Me.dgvPreview.ReadOnly = True
        Me.dgvPreview.RowHeadersVisible = False
        Me.dgvPreview.RowHeadersWidth = 51
        Me.dgvPreview.RowTemplate.Height = 29
        Me.dgvPreview.Size = New System.Drawing.Size(981, 241)
        Me.dgvPreview.TabIndex = 2
        '
        'pnlMapping
        '
        Me.pnlMapping.Controls.Add(Me.GroupBox1)
        Me.pnlMapping.Controls.Add(Me.lblPreviewHint)
        Me.pnlMapping.Controls.Add(Me.dgvPreview)
        Me.pnlMapping.Controls.Add(Me.lblProgress)
        Me.pnlMapping.Controls.Add(Me.prgImport)
        Me.pnlMapping.Controls.Add(Me.lblExcelPath)
        Me.pnlMapping.Controls.Add(Me.btnClose)
        Me.pnlMapping.Controls.Add(Me.btnImport)
        Me.pnlMapping.Controls.Add(Me.btnSelectExcel)
        Me.pnlMapping.Location = New System.Drawing.Point(222, 3)
        Me.pnlMapping.Name = "pnlMapping"
        Me.pnlMapping.Size = New System.Drawing.Size(1111, 645)
        Me.pnlMapping.TabIndex = 3
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmbCityColumn)
        Me.GroupBox1.Controls.Add(Me.cmbGroupColumn)
        Me.GroupBox1.Controls.Add(Me.cmbPhoneColumn)
        Me.GroupBox1.Controls.Add(Me.lblCityColumn)
        Me.GroupBox1.Controls.Add(Me.lblGroupColumn)
        Me.GroupBox1.Controls.Add(Me.lblPhoneColumn)
        Me.GroupBox1.Controls.Add(Me.cmbNationalIDColumn)
        Me.GroupBox1.Controls.Add(Me.cmbNameColumn)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.lblNameColumn)
        Me.GroupBox1.Location = New System.Drawing.Point(85, 399)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(981, 109)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        '
        'cmbCityColumn
        '
        Me.cmbCityColumn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCityColumn.FormattingEnabled = True
        Me.cmbCityColumn.Location = New System.Drawing.Point(18, 59)
        Me.cmbCityColumn.Name = "cmbCityColumn"
        Me.cmbCityColumn.Size = New System.Drawing.Size(158, 40)
        Me.cmbCityColumn.TabIndex = 1
        '
        'cmbGroupColumn
        '
        Me.cmbGroupColumn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbGroupColumn.FormattingEnabled = True
        Me.cmbGroupColumn.Location = New System.Drawing.Point(187, 59)
        Me.cmbGroupColumn.Name = "cmbGroupColumn"
        Me.cmbGroupColumn.Size = New System.Drawing.Size(162, 40)
        Me.cmbGroupColumn.TabIndex = 1
        '
        'cmbPhoneColumn
        '
        Me.cmbPhoneColumn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPhoneColumn.FormattingEnabled = True
        Me.cmbPhoneColumn.Location = New System.Drawing.Point(360, 59)
        Me.cmbPhoneColumn.Name = "cmbPhoneColumn"
        Me.cmbPhoneColumn.Size = New System.Drawing.Size(158, 40)
        Me.cmbPhoneColumn.TabIndex = 1
        '
        'lblCityColumn
        '
        Me.lblCityColumn.AutoSize = True
        Me.lblCityColumn.Location = New System.Drawing.Point(55, 27)
        Me.lblCityColumn.Name = "lblCityColumn"
        Me.lblCityColumn.Size = New System.Drawing.Size(101, 32)
        Me.lblCityColumn.TabIndex = 0
        Me.lblCityColumn.Text = "عمود الفصل"
        '
        'lblGroupColumn
        '
        Me.lblGroupColumn.AutoSize = True
        Me.lblGroupColumn.Location = New System.Drawing.Point(229, 27)
        Me.lblGroupColumn.Name = "lblGroupColumn"
        Me.lblGroupColumn.Size = New System.Drawing.Size(97, 32)
        Me.lblGroupColumn.TabIndex = 0
        Me.lblGroupColumn.Text = "عمود الصف"
        '
        'lblPhoneColumn
        '
        Me.lblPhoneColumn.AutoSize = True
        Me.lblPhoneColumn.Location = New System.Drawing.Point(396, 27)
        Me.lblPhoneColumn.Name = "lblPhoneColumn"
        Me.lblPhoneColumn.Size = New System.Drawing.Size(101, 32)
        Me.lblPhoneColumn.TabIndex = 0
        Me.lblPhoneColumn.Text = "عمود الجوال"
        '
        'cmbNationalIDColumn
        '
        Me.cmbNationalIDColumn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbNationalIDColumn.FormattingEnabled = True
        Me.cmbNationalIDColumn.Location = New System.Drawing.Point(790, 59)
        Me.cmbNationalIDColumn.Name = "cmbNationalIDColumn"
        Me.cmbNationalIDColumn.Size = New System.Drawing.Size(176, 40)
        Me.cmbNationalIDColumn.TabIndex = 1
        '
        'cmbNameColumn
        '
        Me.cmbNameColumn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbNameColumn.FormattingEnabled = True
        Me.cmbNameColumn.Location = New System.Drawing.Point(529, 59)
        Me.cmbNameColumn.Name = "cmbNameColumn"
        Me.cmbNameColumn.Size = New System.Drawing.Size(248, 40)
        Me.cmbNameColumn.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(830, 30)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(105, 32)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "عمود الهوية"
        '
        'lblNameColumn
        '
        Me.lblNameColumn.AutoSize = True
        Me.lblNameColumn.Location = New System.Drawing.Point(611, 27)
        Me.lblNameColumn.Name = "lblNameColumn"
        Me.lblNameColumn.Size = New System.Drawing.Size(96, 32)
        Me.lblNameColumn.TabIndex = 0
        Me.lblNameColumn.Text = "عمود الاسم"
        '
        'lblPreviewHint
        '
        Me.lblPreviewHint.AutoSize = True
        Me.lblPreviewHint.BackColor = System.Drawing.Color.WhiteSmoke
        Me.lblPreviewHint.Font = New System.Drawing.Font("Cairo SemiBold", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.lblPreviewHint.ForeColor = System.Drawing.SystemColors.GrayText
        Me.lblPreviewHint.Location = New System.Drawing.Point(558, 95)
        Me.lblPreviewHint.Name = "lblPreviewHint"
        Me.lblPreviewHint.Size = New System.Drawing.Size(458, 56)
        Me.lblPreviewHint.TabIndex = 4
        Me.lblPreviewHint.Text = "اختر ملف Excel لعرض المعاينة هنا"
        Me.lblPreviewHint.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblProgress
        '
        Me.lblProgress.Location = New System.Drawing.Point(85, 566)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(981, 32)
        Me.lblProgress.TabIndex = 3
        Me.lblProgress.Text = "جاهز للاستيراد"
        Me.lblProgress.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblProgress.Visible = False
        '
        'prgImport
        '
        Me.prgImport.Location = New System.Drawing.Point(85, 605)
        Me.prgImport.Name = "prgImport"
        Me.prgImport.Size = New System.Drawing.Size(981, 25)
        Me.prgImport.TabIndex = 2
        Me.prgImport.Visible = False
        '
        'btnClose
        '
        Me.btnClose.BackColor = System.Drawing.Color.FromArgb(CType(CType(120, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(120, Byte), Integer))
        Me.btnClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnClose.ForeColor = System.Drawing.Color.White
        Me.btnClose.Location = New System.Drawing.Point(85, 522)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(150, 42)
        Me.btnClose.TabIndex = 0
        Me.btnClose.Text = "خروج"
        Me.btnClose.UseVisualStyleBackColor = False
        '
        'btnImport
        '
        Me.btnImport.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(150, Byte), Integer), CType(CType(90, Byte), Integer))
        Me.btnImport.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnImport.ForeColor = System.Drawing.Color.White
        Me.btnImport.Location = New System.Drawing.Point(453, 522)
        Me.btnImport.Name = "btnImport"
        Me.btnImport.Size = New System.Drawing.Size(150, 40)
        Me.btnImport.TabIndex = 0
        Me.btnImport.Text = "استيراد البيانات"
        Me.btnImport.UseVisualStyleBackColor = False
        '
        'FrmImportContactsExcel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 32.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(245, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1323, 644)
        Me.ControlBox = False
        Me.Controls.Add(Me.pnlMapping)
        Me.Font = New System.Drawing.Font("Cairo", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.Name = "FrmImportContactsExcel"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.RightToLeftLayout = True
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "استيراد العملاء من Excel"
        CType(Me.dgvPreview, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlMapping.ResumeLayout(False)
        Me.pnlMapping.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnSelectExcel As System.Windows.Forms.Button
    Friend WithEvents lblExcelPath As System.Windows.Forms.Label
    Friend WithEvents dgvPreview As System.Windows.Forms.DataGridView
    Friend WithEvents pnlMapping As System.Windows.Forms.Panel
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnImport As System.Windows.Forms.Button
    Friend WithEvents cmbCityColumn As System.Windows.Forms.ComboBox
    Friend WithEvents cmbGroupColumn As System.Windows.Forms.ComboBox
    Friend WithEvents cmbPhoneColumn As System.Windows.Forms.ComboBox
    Friend WithEvents lblCityColumn As System.Windows.Forms.Label
    Friend WithEvents lblGroupColumn As System.Windows.Forms.Label
    Friend WithEvents lblPhoneColumn As System.Windows.Forms.Label
    Friend WithEvents cmbNameColumn As System.Windows.Forms.ComboBox
    Friend WithEvents lblNameColumn As System.Windows.Forms.Label
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents prgImport As System.Windows.Forms.ProgressBar
    Friend WithEvents cmbNationalIDColumn As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblPreviewHint As Label
    Friend WithEvents GroupBox1 As GroupBox
End Class
