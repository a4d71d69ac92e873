Partial Class FrmStudentPermits

    Inherits System.Windows.Forms.Form

#Region "عناصر الشاشة"

    Private btnFingerprintEntry As Button

    Private rootLayout As TableLayoutPanel

    Private pnlFingerprintEntry As Panel

    Private lblFingerprintEntryTitle As Label

    Private lblFingerprintEntryStudent As Label

    Private lblFingerprintEntryDetails As Label

    Private lblFingerprintEntryResult As Label

    Private btnStopFingerprintEntry As Button

    Private btnEntry As Button

    Private btnExit As Button

    Private btnStudentReturn As Button

    Private btnStudentsOutside As Button

    Private lblMode As Label

    Private txtSearch As TextBox

    Private btnVoiceSearch As Button

    Private dgvStudents As DataGridView

    Private lblStudent As Label

    Private lblStudentDetails As Label

    Private lblDailyExitStatus As Label

    Private cmbReason As ComboBox

    Private cmbPeriod As ComboBox

    Private txtGuardianName As TextBox

    Private cmbGuardianRelation As ComboBox

    Private txtGuardianMobile As TextBox

    Private txtNotes As TextBox

    Private cmbReceiptPrinter As ComboBox

    Private cmbTicketMessage As ComboBox

    Private txtTicketMessage As TextBox

    Private btnSaveTicketMessage As Button

    Private lblTicketMessageChoice As Label

    Private lblTicketMessageText As Label

    Private btnSavePrint As Button

    Private btnClear As Button

    Private dgvToday As DataGridView

    Private lblStatus As Label

    Private permitFormLayout As TableLayoutPanel

    Private lblPeriodField As Label

    Private lblGuardianNameField As Label

    Private lblGuardianRelationField As Label

    Private lblGuardianMobileField As Label

    Private lblPrinterField As Label

#End Region

End Class
