''' <summary>
''' Holds one student who is currently out of school on a permit, with guardian contact details.
''' CurrentAbsenceMinutes counts whole minutes from ExitTime to the current clock. An unset ExitTime
''' (Date.MinValue) gives 0, and a future ExitTime is clamped to 0.
''' </summary>
Public Class StudentOutsideSchoolRecord
    Public Property PermitID As Integer
    Public Property PermitNumber As String
    Public Property ContactID As Integer
    Public Property StudentName As String
    Public Property GradeName As String
    Public Property ClassName As String
    Public Property Reason As String
    Public Property ExitTime As Date
    Public Property GuardianName As String
    Public Property GuardianRelation As String
    Public Property GuardianMobile As String

    Public ReadOnly Property CurrentAbsenceMinutes As Integer
        Get
            If ExitTime = Date.MinValue Then Return 0
            Return Math.Max(0, CInt(Math.Floor((Date.Now - ExitTime).TotalMinutes)))
        End Get
    End Property
End Class
