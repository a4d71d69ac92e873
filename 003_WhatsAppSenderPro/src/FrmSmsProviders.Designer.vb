Partial Class FrmSmsProviders
    Inherits Form

    Private dgvProviders As DataGridView
    Private txtSearch As TextBox
    Private cmbFilter As ComboBox

    Private txtProviderCode As TextBox
    Private txtProviderName As TextBox
    Private txtApiSendUrl As TextBox
    Private txtApiBalanceUrl As TextBox
    Private txtUsername As TextBox
    Private txtApiKey As TextBox
    Private txtApiSecret As TextBox
    Private cmbSenderName As ComboBox
    Private cmbAuthType As ComboBox
    Private chkIsActive As CheckBox
    Private chkIsDefault As CheckBox

    Private btnNew As Button
    Private btnSave As Button
    Private btnDelete As Button
    Private btnTest As Button
    Private btnRefresh As Button
    Private btnBack As Button

    Private txtTestMobile As TextBox
    Private txtTestMessage As TextBox
    Private btnSendTest As Button

    Private lblTotal As Label

End Class
