Partial Class FrmLogin
    Inherits System.Windows.Forms.Form

    Private pnlBrand As LoginBrandPanel
    Private picLogo As System.Windows.Forms.PictureBox
    Private lblBrandName As System.Windows.Forms.Label
    Private lblBrandHint As System.Windows.Forms.Label
    Private lnkPlatformAdmin As System.Windows.Forms.LinkLabel
    Private lblTitle As System.Windows.Forms.Label
    Private lblHint As System.Windows.Forms.Label
    Private lblSchool As System.Windows.Forms.Label
    Private cmbSchool As System.Windows.Forms.ComboBox
    Private lblUserName As System.Windows.Forms.Label
    Private txtUserName As System.Windows.Forms.TextBox
    Private lblPassword As System.Windows.Forms.Label
    Private txtPassword As System.Windows.Forms.TextBox
    Private chkShowPassword As System.Windows.Forms.CheckBox
    Private lnkForgotPassword As System.Windows.Forms.LinkLabel
    Private btnLogin As System.Windows.Forms.Button
    Private lblStatus As System.Windows.Forms.Label
End Class
