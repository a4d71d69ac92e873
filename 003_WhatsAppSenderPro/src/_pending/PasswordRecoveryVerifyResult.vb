Public Class PasswordRecoveryVerifyResult
    Inherits Object
End Class
