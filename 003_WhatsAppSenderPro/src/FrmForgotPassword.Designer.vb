Partial Class FrmForgotPassword
    Inherits System.Windows.Forms.Form

    Private lblTitle As System.Windows.Forms.Label
    Private btnClose As System.Windows.Forms.Button
    Private lblStep1Circle As System.Windows.Forms.Label
    Private lblStep2Circle As System.Windows.Forms.Label
    Private lblStep3Circle As System.Windows.Forms.Label
    Private lblStep1Text As System.Windows.Forms.Label
    Private lblStep2Text As System.Windows.Forms.Label
    Private lblStep3Text As System.Windows.Forms.Label
    Private pnlLine12 As System.Windows.Forms.Panel
    Private pnlLine23 As System.Windows.Forms.Panel
    Private pnlContent As System.Windows.Forms.Panel
    Private lblMain As System.Windows.Forms.Label
    Private lblHint As System.Windows.Forms.Label
    Private lblUserNameCaption As System.Windows.Forms.Label
    Private lblUserNameValue As System.Windows.Forms.Label
    Private lblField1 As System.Windows.Forms.Label
    Private lblField2 As System.Windows.Forms.Label
    Private lblStatus As System.Windows.Forms.Label
    Private txtMobile As System.Windows.Forms.TextBox
    Private txtOtp As System.Windows.Forms.TextBox
    Private txtPassword As System.Windows.Forms.TextBox
    Private txtConfirmPassword As System.Windows.Forms.TextBox
    Private chkShowPassword As System.Windows.Forms.CheckBox
    Private lnkResend As System.Windows.Forms.LinkLabel
    Private btnBack As System.Windows.Forms.Button
    Private btnNext As System.Windows.Forms.Button
End Class
