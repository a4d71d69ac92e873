''' <summary>
''' Outcome of checking a recovery code. ResetToken is filled only on success and allows one
''' password reset.
''' </summary>
Public Class PasswordRecoveryVerifyResult

    Public Property Success As Boolean
    Public Property Message As String = ""
    Public Property ResetToken As String = ""

End Class
