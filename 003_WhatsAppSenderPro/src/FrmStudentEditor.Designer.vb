Imports System.ComponentModel
Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmStudentEditor
    Inherits Form

    'Form overrides dispose to clean up the component list.
    <DebuggerNonUserCode()> _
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
    Private components As IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' FrmStudentEditor
        ' 
        Me.AutoScaleDimensions = New SizeF(9F, 19F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New Size(278, 244)
        Me.Name = "FrmStudentEditor"
        Me.Text = "FrmStudentEditor"
        ResumeLayout(False)
    End Sub

    Private pnlHeader As Panel
    Private lblTitle As Label
    Private btnClose As Button
    Private lblNationalID As Label
    Private txtNationalID As TextBox
    Private lblFullName As Label
    Private txtFullName As TextBox
    Private lblGradeName As Label
    Private txtGradeName As TextBox
    Private lblClassName As Label
    Private txtClassName As TextBox
    Private lblPhoneNumber As Label
    Private txtPhoneNumber As TextBox
    Private btnSave As Button
    Private btnCancel As Button
End Class
