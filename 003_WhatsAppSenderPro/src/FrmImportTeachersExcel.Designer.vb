<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmImportTeachersExcel
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        dgvPreview = New DataGridView()
        btnSelectExcel = New Button()
        btnImport = New Button()
        btnClose = New Button()
        lblExcelPath = New Label()
        lblProgress = New Label()
        prgImport = New ProgressBar()
        GroupBox1 = New GroupBox()
        cmbSubjectColumn = New ComboBox()
        cmbSpecializationColumn = New ComboBox()
        cmbPhoneColumn = New ComboBox()
        Label5 = New Label()
        Label4 = New Label()
        Label3 = New Label()
        Label2 = New Label()
        Label1 = New Label()
        cmbNameColumn = New ComboBox()
        cmbNationalIDColumn = New ComboBox()
        CType(dgvPreview, ComponentModel.ISupportInitialize).BeginInit()
        GroupBox1.SuspendLayout()
        SuspendLayout()
        ' 
        ' dgvPreview
        ' 
        dgvPreview.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgvPreview.Location = New Point(12, 85)
        dgvPreview.Name = "dgvPreview"
        dgvPreview.RowTemplate.Height = 29
        dgvPreview.Size = New Size(1148, 243)
        dgvPreview.TabIndex = 0
        ' 
        ' btnSelectExcel
        ' 
        btnSelectExcel.Location = New Point(977, 445)
        btnSelectExcel.Name = "btnSelectExcel"
        btnSelectExcel.Size = New Size(148, 36)
        btnSelectExcel.TabIndex = 1
        btnSelectExcel.Text = "اختيار الملف"
        btnSelectExcel.UseVisualStyleBackColor = True
        ' 
        ' btnImport
        ' 
        btnImport.Location = New Point(355, 445)
        btnImport.Name = "btnImport"
        btnImport.Size = New Size(148, 36)
        btnImport.TabIndex = 1
        btnImport.Text = "استيراد"
        btnImport.UseVisualStyleBackColor = True
        ' 
        ' btnClose
        ' 
        btnClose.Location = New Point(28, 445)
        btnClose.Name = "btnClose"
        btnClose.Size = New Size(148, 36)
        btnClose.TabIndex = 1
        btnClose.Text = "خروج"
        btnClose.UseVisualStyleBackColor = True
        ' 
        ' lblExcelPath
        ' 
        lblExcelPath.AutoSize = True
        lblExcelPath.Location = New Point(771, 454)
        lblExcelPath.Name = "lblExcelPath"
        lblExcelPath.Size = New Size(55, 19)
        lblExcelPath.TabIndex = 2
        lblExcelPath.Text = "Label1"
        ' 
        ' lblProgress
        ' 
        lblProgress.AutoSize = True
        lblProgress.Location = New Point(554, 487)
        lblProgress.Name = "lblProgress"
        lblProgress.Size = New Size(55, 19)
        lblProgress.TabIndex = 2
        lblProgress.Text = "Label1"
        ' 
        ' prgImport
        ' 
        prgImport.Location = New Point(42, 509)
        prgImport.Name = "prgImport"
        prgImport.Size = New Size(1096, 19)
        prgImport.TabIndex = 3
        ' 
        ' GroupBox1
        ' 
        GroupBox1.Controls.Add(cmbSubjectColumn)
        GroupBox1.Controls.Add(cmbSpecializationColumn)
        GroupBox1.Controls.Add(cmbPhoneColumn)
        GroupBox1.Controls.Add(Label5)
        GroupBox1.Controls.Add(Label4)
        GroupBox1.Controls.Add(Label3)
        GroupBox1.Controls.Add(Label2)
        GroupBox1.Controls.Add(Label1)
        GroupBox1.Controls.Add(cmbNameColumn)
        GroupBox1.Controls.Add(cmbNationalIDColumn)
        GroupBox1.Location = New Point(12, 337)
        GroupBox1.Name = "GroupBox1"
        GroupBox1.Size = New Size(1148, 94)
        GroupBox1.TabIndex = 4
        GroupBox1.TabStop = False
        ' 
        ' cmbSubjectColumn
        ' 
        cmbSubjectColumn.FormattingEnabled = True
        cmbSubjectColumn.Location = New Point(59, 61)
        cmbSubjectColumn.Name = "cmbSubjectColumn"
        cmbSubjectColumn.Size = New Size(182, 27)
        cmbSubjectColumn.TabIndex = 0
        ' 
        ' cmbSpecializationColumn
        ' 
        cmbSpecializationColumn.FormattingEnabled = True
        cmbSpecializationColumn.Location = New Point(281, 61)
        cmbSpecializationColumn.Name = "cmbSpecializationColumn"
        cmbSpecializationColumn.Size = New Size(182, 27)
        cmbSpecializationColumn.TabIndex = 0
        ' 
        ' cmbPhoneColumn
        ' 
        cmbPhoneColumn.FormattingEnabled = True
        cmbPhoneColumn.Location = New Point(508, 61)
        cmbPhoneColumn.Name = "cmbPhoneColumn"
        cmbPhoneColumn.Size = New Size(182, 27)
        cmbPhoneColumn.TabIndex = 0
        ' 
        ' Label5
        ' 
        Label5.AutoSize = True
        Label5.Location = New Point(109, 39)
        Label5.Name = "Label5"
        Label5.Size = New Size(135, 19)
        Label5.TabIndex = 2
        Label5.Text = "عمود مادة التدريس"
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Location = New Point(339, 39)
        Label4.Name = "Label4"
        Label4.Size = New Size(104, 19)
        Label4.TabIndex = 2
        Label4.Text = "عمود التخصص" & vbLf
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Point(575, 39)
        Label3.Name = "Label3"
        Label3.Size = New Size(88, 19)
        Label3.TabIndex = 2
        Label3.Text = "عمود الجوال" & vbLf
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(781, 39)
        Label2.Name = "Label2"
        Label2.Size = New Size(127, 19)
        Label2.TabIndex = 2
        Label2.Text = "عمود اسم المعلم" & vbLf
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(996, 39)
        Label1.Name = "Label1"
        Label1.Size = New Size(85, 19)
        Label1.TabIndex = 2
        Label1.Text = "عمود الهوية" & vbLf
        ' 
        ' cmbNameColumn
        ' 
        cmbNameColumn.FormattingEnabled = True
        cmbNameColumn.Location = New Point(720, 61)
        cmbNameColumn.Name = "cmbNameColumn"
        cmbNameColumn.Size = New Size(182, 27)
        cmbNameColumn.TabIndex = 0
        ' 
        ' cmbNationalIDColumn
        ' 
        cmbNationalIDColumn.FormattingEnabled = True
        cmbNationalIDColumn.Location = New Point(931, 61)
        cmbNationalIDColumn.Name = "cmbNationalIDColumn"
        cmbNationalIDColumn.Size = New Size(182, 27)
        cmbNationalIDColumn.TabIndex = 0
        ' 
        ' FrmImportTeachersExcel
        ' 
        AutoScaleDimensions = New SizeF(9F, 19F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.White
        ClientSize = New Size(1172, 543)
        Controls.Add(GroupBox1)
        Controls.Add(prgImport)
        Controls.Add(lblProgress)
        Controls.Add(lblExcelPath)
        Controls.Add(btnClose)
        Controls.Add(btnImport)
        Controls.Add(btnSelectExcel)
        Controls.Add(dgvPreview)
        FormBorderStyle = FormBorderStyle.None
        Name = "FrmImportTeachersExcel"
        Text = "FrmImportTeachersExcel"
        CType(dgvPreview, ComponentModel.ISupportInitialize).EndInit()
        GroupBox1.ResumeLayout(False)
        GroupBox1.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents dgvPreview As DataGridView
    Friend WithEvents btnSelectExcel As Button
    Friend WithEvents btnImport As Button
    Friend WithEvents btnClose As Button
    Friend WithEvents lblExcelPath As Label
    Friend WithEvents lblProgress As Label
    Friend WithEvents prgImport As ProgressBar
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents cmbSubjectColumn As ComboBox
    Friend WithEvents cmbSpecializationColumn As ComboBox
    Friend WithEvents cmbPhoneColumn As ComboBox
    Friend WithEvents cmbNameColumn As ComboBox
    Friend WithEvents cmbNationalIDColumn As ComboBox
    Friend WithEvents Label5 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
End Class
