Partial Class FrmZenletra7ExistingSubscriptionRecovery
    Inherits System.Windows.Forms.Form

    Private ReadOnly txtMobile As New TextBox()
    Private ReadOnly txtOtp As New TextBox()
    Private ReadOnly txtNewPassword As New TextBox()
    Private ReadOnly txtConfirmPassword As New TextBox()
    Private ReadOnly lblUsername As New Label()
    Private ReadOnly lblNewPassword As New Label()
    Private ReadOnly lblConfirmPassword As New Label()
    Private ReadOnly lblMessage As New Label()
    Private ReadOnly lblSubtitle As New Label()
    Private ReadOnly lblSchoolCode As New Label()
    Private ReadOnly lblOtp As New Label()
    Private ReadOnly btnContinue As New Button()
    Private recoveryCard As Panel = Nothing
    Private ReadOnly btnCancel As New Button()
    Private ReadOnly btnNew As New LinkLabel()
End Class
