<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSendTemplate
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
        Me.txtPhone = New System.Windows.Forms.TextBox()
        Me.cmbSendTemplate = New System.Windows.Forms.ComboBox()
        Me.btnSend = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblResult = New System.Windows.Forms.Label()
        Me.cmbContacts = New System.Windows.Forms.ComboBox()
        Me.cmbGroups = New System.Windows.Forms.ComboBox()
        Me.المجموعة = New System.Windows.Forms.Label()
        Me.btnSendGroup = New System.Windows.Forms.Button()
        Me.prgSendGroup = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'txtPhone
        '
        Me.txtPhone.Location = New System.Drawing.Point(32, 61)
        Me.txtPhone.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.txtPhone.Name = "txtPhone"
        Me.txtPhone.Size = New System.Drawing.Size(218, 45)
        Me.txtPhone.TabIndex = 0
        Me.txtPhone.Text = "الجوال"
        '
        'cmbSendTemplate
        '
        Me.cmbSendTemplate.FormattingEnabled = True
        Me.cmbSendTemplate.Location = New System.Drawing.Point(32, 118)
        Me.cmbSendTemplate.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.cmbSendTemplate.Name = "cmbSendTemplate"
        Me.cmbSendTemplate.Size = New System.Drawing.Size(218, 45)
        Me.cmbSendTemplate.TabIndex = 1
        Me.cmbSendTemplate.Text = "اختيار القالب"
        '
        'btnSend
        '
        Me.btnSend.Location = New System.Drawing.Point(30, 187)
        Me.btnSend.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(220, 37)
        Me.btnSend.TabIndex = 2
        Me.btnSend.Text = "ارسال"
        Me.btnSend.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(30, 236)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(220, 37)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "الغاء"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblResult
        '
        Me.lblResult.AutoSize = True
        Me.lblResult.Location = New System.Drawing.Point(303, 350)
        Me.lblResult.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblResult.Name = "lblResult"
        Me.lblResult.Size = New System.Drawing.Size(113, 37)
        Me.lblResult.TabIndex = 3
        Me.lblResult.Text = "حالة الارسال"
        '
        'cmbContacts
        '
        Me.cmbContacts.Font = New System.Drawing.Font("Cairo", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.cmbContacts.FormattingEnabled = True
        Me.cmbContacts.Location = New System.Drawing.Point(270, 61)
        Me.cmbContacts.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.cmbContacts.Name = "cmbContacts"
        Me.cmbContacts.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.cmbContacts.Size = New System.Drawing.Size(422, 45)
        Me.cmbContacts.TabIndex = 1
        Me.cmbContacts.Text = "اختيار عميل"
        '
        'cmbGroups
        '
        Me.cmbGroups.Font = New System.Drawing.Font("Cairo", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.cmbGroups.FormattingEnabled = True
        Me.cmbGroups.Location = New System.Drawing.Point(270, 118)
        Me.cmbGroups.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.cmbGroups.Name = "cmbGroups"
        Me.cmbGroups.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.cmbGroups.Size = New System.Drawing.Size(422, 45)
        Me.cmbGroups.TabIndex = 1
        Me.cmbGroups.Text = "اختيار مجموعة"
        '
        'المجموعة
        '
        Me.المجموعة.AutoSize = True
        Me.المجموعة.Location = New System.Drawing.Point(525, 187)
        Me.المجموعة.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.المجموعة.Name = "المجموعة"
        Me.المجموعة.Size = New System.Drawing.Size(113, 37)
        Me.المجموعة.TabIndex = 3
        Me.المجموعة.Text = "حالة الارسال"
        '
        'btnSendGroup
        '
        Me.btnSendGroup.Location = New System.Drawing.Point(451, 236)
        Me.btnSendGroup.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.btnSendGroup.Name = "btnSendGroup"
        Me.btnSendGroup.Size = New System.Drawing.Size(241, 42)
        Me.btnSendGroup.TabIndex = 4
        Me.btnSendGroup.Text = "إرسال للمجموعة"
        Me.btnSendGroup.UseVisualStyleBackColor = True
        '
        'prgSendGroup
        '
        Me.prgSendGroup.Location = New System.Drawing.Point(30, 393)
        Me.prgSendGroup.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.prgSendGroup.Name = "prgSendGroup"
        Me.prgSendGroup.Size = New System.Drawing.Size(662, 13)
        Me.prgSendGroup.TabIndex = 5
        '
        'FrmSendTemplate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(11.0!, 37.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(718, 440)
        Me.Controls.Add(Me.prgSendGroup)
        Me.Controls.Add(Me.btnSendGroup)
        Me.Controls.Add(Me.المجموعة)
        Me.Controls.Add(Me.lblResult)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSend)
        Me.Controls.Add(Me.cmbGroups)
        Me.Controls.Add(Me.cmbContacts)
        Me.Controls.Add(Me.cmbSendTemplate)
        Me.Controls.Add(Me.txtPhone)
        Me.Font = New System.Drawing.Font("Cairo", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.Name = "FrmSendTemplate"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.RightToLeftLayout = True
        Me.Text = "FrmSendTemplate"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtPhone As TextBox
    Friend WithEvents cmbSendTemplate As ComboBox
    Friend WithEvents btnSend As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents lblResult As Label
    Friend WithEvents cmbContacts As ComboBox
    Friend WithEvents cmbGroups As ComboBox
    Friend WithEvents المجموعة As Label
    Friend WithEvents btnSendGroup As Button
    Friend WithEvents prgSendGroup As ProgressBar
End Class
