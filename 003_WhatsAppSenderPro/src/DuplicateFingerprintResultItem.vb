''' <summary>
''' One pair of stored fingerprints that the duplicate scan found alike: both fingerprint rows,
''' their students and fingers, the match score and the device of the first one.
''' </summary>
Public Class DuplicateFingerprintResultItem
    Public FirstFingerprintID As Integer
    Public SecondFingerprintID As Integer
    Public FirstStudent As String
    Public FirstNationalID As String
    Public FirstFinger As String
    Public SecondStudent As String
    Public SecondNationalID As String
    Public SecondFinger As String
    Public Score As Integer
    Public DeviceID As Integer
End Class
