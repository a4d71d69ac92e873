''' <summary>
''' Outcome of a password recovery request. OtpCode stays empty: the plain code goes only to the
''' user's WhatsApp.
''' </summary>
Public Class PasswordRecoveryRequestResult

    Public Property Success As Boolean
    Public Property Message As String = ""
    Public Property UserID As Integer
    Public Property UserName As String = ""
    Public Property FullName As String = ""
    Public Property OtpCode As String = ""
    Public Property MaskedMobile As String = ""
    Public Property ExpiresAt As Date

End Class
