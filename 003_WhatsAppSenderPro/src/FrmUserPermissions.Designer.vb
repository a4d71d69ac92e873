Partial Class FrmUserPermissions
    Inherits System.Windows.Forms.Form

    Private pnlHeader As Panel
    Private pnlCard As UserPermissionsRoundedPanel
    Private lblUserName As Label
    Private lblRoleName As Label
    Private dgvPermissions As DataGridView
    Private tabPermissions As Panel
    Private permissionsTabsHeader As TableLayoutPanel
    Private permissionsPagesHost As Panel
    Private btnBack As Button
    Private btnSave As Button
    Private btnSelectAll As Button
    Private btnClearAll As Button
    Private btnRoleDefaults As Button

End Class
