''' <summary>
''' Plain data holders with no methods or logic of their own. They carry the outcome of school
''' session, signup, WhatsApp send, media upload and principal OTP steps back to callers. Every
''' class has a Success flag, and all but the completion result pair it with a Message. Nothing here
''' checks values, so properties left unset keep their defaults: Nothing, False or zero.
''' </summary>
Public Class Zenletra7SchoolSessionResult
    Public Property Success As Boolean
    Public Property Message As String
    Public Property SchoolCode As String
    Public Property SchoolName As String
    Public Property Token As String
    Public Property DeviceSecret As String
    Public Property ExpiresAtUtc As Date
    Public Property SubscriptionStatus As String
    Public Property WhatsAppEnabled As Boolean
    Public Property DailyMessageLimit As Integer
    Public Property RecoveryAdminGrant As String
    Public Property RecoveryAdminOperationId As String
End Class

Public Class Zenletra7EmbeddedSignupStartResult
    Public Property Success As Boolean
    Public Property Message As String
    Public Property ConnectUrl As String
End Class

Public Class Zenletra7WhatsAppSendResult
    Public Property Success As Boolean
    Public Property Message As String
    Public Property MessageId As String
    Public Property ResponseText As String
    Public Property RequiresTemplate As Boolean
End Class

Public Class Zenletra7WhatsAppMediaUploadResult
    Public Property Success As Boolean
    Public Property Message As String
    Public Property MediaId As String
    Public Property MediaType As String
    Public Property OriginalFileName As String
    ''' <summary>
    ''' A Long, so sizes above the Integer limit of 2,147,483,647 bytes still fit.
    ''' </summary>
    Public Property SizeBytes As Long
    Public Property ResponseText As String
End Class

Public Class Zenletra7PrincipalOtpVerificationResult
    Public Property Success As Boolean
    Public Property Message As String
    Public Property SchoolCode As String
    Public Property Mobile As String
    Public Property CreationProof As String
    Public Property ProofExpiresInSeconds As Integer
End Class

''' <summary>
''' Unlike the other results, this one has no Message, so a failure carries only its flags and
''' codes.
''' </summary>
Public Class Zenletra7PrincipalCompletionResult
    Public Property Success As Boolean
    Public Property AdministratorCreated As Boolean
    Public Property SchoolCode As String
    Public Property OperationId As String
End Class
