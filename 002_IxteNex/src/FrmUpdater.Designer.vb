Partial Class FrmUpdater
    Inherits Form

    Private pnlMain As Panel
    Private pnlTop As Panel

    Private picLogo As PictureBox
    Private lblLogoFallback As Label

    Private pnlTitleLine As Panel
    Private lblTitle As Label
    Private lblTitleZenletra As Label

    Private pnlSuccessLine As Panel
    Private lblSuccessArabic As Label
    Private lblSuccessZenletra As Label
    Private lblSuccessEnd As Label

    Private pnlHintLine As Panel
    Private lblHintArabic As Label
    Private lblHintZenletra As Label

    Private lblVersion As Label
    Private lblStatus As Label
    Private lblPercent As Label
    Private lblHint As Label

    Private pnlProgressBack As Panel
    Private pnlProgressValue As Panel
    Private btnClose As Button

End Class
