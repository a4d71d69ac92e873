Partial Class FrmSchoolPeriods
    Inherits Form

    Private pnlHeader As Panel
    Private lblTitle As Label
    Private lblSubtitle As Label
    Private lblCurrentSchedule As Label

    Private pnlEditor As Panel
    Private cmbScheduleType As ComboBox
    Private nudPeriodNumber As NumericUpDown
    Private txtPeriodName As TextBox
    Private dtpStartTime As StandardTimePickerHost
    Private dtpEndTime As StandardTimePickerHost
    Private chkIsActive As CheckBox

    Private btnNew As Button
    Private btnSave As Button
    Private btnDelete As Button
    Private btnCreateDefaults As Button
    Private btnActivateSchedule As Button
    Private btnClose As Button

    Private dgvPeriods As DataGridView
    Private pnlPeriodsHost As Panel
    Private lblStatus As Label
End Class
