Partial Class FrmExitGateReport
    Inherits System.Windows.Forms.Form

    Private dtpFrom As DateTimePicker
    Private dtpTo As DateTimePicker

    Private txtSearch As TextBox

    Private btnTodayExited As Button
    Private btnRejected As Button
    Private btnUsed As Button
    Private btnUnused As Button
    Private btnRefresh As Button
    Private btnExcel As Button
    Private btnPrint As Button
    Private btnClose As Button

    Private dgvReport As DataGridView

    Private lblTotal As Label
    Private lblExited As Label
    Private lblRejected As Label
    Private lblUsed As Label
    Private lblUnused As Label
    Private lblStatus As Label
End Class
