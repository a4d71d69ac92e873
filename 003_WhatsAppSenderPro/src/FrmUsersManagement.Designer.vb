Partial Class FrmUsersManagement
    Inherits System.Windows.Forms.Form

    Private pnlHeader As Panel
    Private pnlUsers As UsersManagementRoundedPanel
    Private pnlDetails As UsersManagementRoundedPanel

    Private txtSearch As TextBox
    Private dgvUsers As DataGridView
    Private lblUsersCount As Label

    Private txtFullName As TextBox
    Private txtUserName As TextBox
    Private txtJobTitle As TextBox
    Private txtMobileNumber As TextBox
    Private txtPassword As TextBox
    Private txtConfirmPassword As TextBox
    Private cmbRole As ComboBox
    Private cmbDefaultScreen As ComboBox
    Private chkIsActive As CheckBox
    Private chkMustChangePassword As CheckBox
    Private chkShowPassword As CheckBox
    Private lblSelectedUser As Label

    Private btnBack As Button
    Private btnNew As Button
    Private btnSave As Button
    Private btnPermissions As Button
    Private btnClearLock As Button
    Private btnToggleActive As Button

End Class
