<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmSendUnifiedMessage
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
        Me.SuspendLayout()
        ' 
        ' FrmSendUnifiedMessage
        ' 
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 19.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(732, 403)
        Me.Name = "FrmSendUnifiedMessage"
        Me.Text = "FrmSendUnifiedMessage"
        Me.ResumeLayout(False)
    End Sub

    Private cmbGrade As ComboBox
    Private cmbClass As ComboBox
    Private chkSelectAllStudents As CheckBox
    Private dgvStudents As DataGridView
    Private lstSelectedStudents As ListBox
    Private lblSelectedCount As Label

    Private cmbTemplates As ComboBox
    Private cmbImportance As ComboBox
    Private cmbAttachmentType As ComboBox
    Private txtAttachmentPath As TextBox
    Private txtLinkUrl As TextBox
    Private btnBrowseAttachment As Button
    Private chkRequireAcknowledgement As CheckBox
    Private txtTitle As TextBox
    Private txtBody As TextBox

    Private chkWhatsApp As CheckBox
    Private chkSMS As CheckBox
    Private chkAppNotification As CheckBox

    Private btnSend As Button
    Private lblResult As Label

    Private pnlMain As Panel
    Private pnlStudents As Panel
    Private pnlSelected As Panel
    Private pnlMessage As Panel

    Private btnSelectAttachment As Button
End Class
