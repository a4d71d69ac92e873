Partial Class FrmExitGateVerification
    Inherits Form

    Private rootLayout As TableLayoutPanel
    Private pnlHeader As Panel
    Private pnlScan As Panel
    Private pnlResult As Panel
    Private pnlDetails As Panel
    Private pnlActions As Panel

    Private lblTitle As Label
    Private lblClock As Label

    Private lblScanTitle As Label
    Private txtPermitCode As TextBox

    Private lblResultTitle As Label
    Private lblResultMessage As Label

    Private lblStudentName As Label
    Private lblGradeClass As Label
    Private lblGuardianName As Label
    Private lblGuardianRelation As Label
    Private lblGuardianMobile As Label
    Private lblReason As Label
    Private lblPermitNumber As Label
    Private lblPermitTime As Label
    Private lblExitStatus As Label

    Private btnConfirmExit As Button
    Private btnClear As Button
    Private btnClose As Button
End Class
