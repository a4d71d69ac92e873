Partial Class FrmLateStudentsReport
    Inherits Form

    Private dtpFrom As DateTimePicker
    Private dtpTo As DateTimePicker
    Private cmbPeriod As ComboBox
    Private txtStudentSearch As TextBox
    Private studentSearchTimer As Timer
    Private btnSearch As Button
    Private btnClear As Button

    Private btnExcel As Button
    Private btnPdf As Button
    Private btnClose As Button

    Private dgvReport As DataGridView
    Private lblTotalCasesValue As Label
    Private lblUniqueStudentsValue As Label
    Private lblTopPeriodValue As Label
    Private lblTopStudentValue As Label
    Private lblStatus As Label

End Class
