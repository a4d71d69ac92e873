Public Class PasswordRecoveryRequestResult
    Inherits Object
End Class
