''' <summary>
''' Holds one student permit as settable auto-properties with no logic or validation: identifiers,
''' student and class, permit type, a date and a separate time both as DateTime, period, reason,
''' guardian contact, issuer, notes and school.
''' </summary>
Public Class StudentPermitRecord
    Public Property PermitID As Integer
    Public Property PermitNumber As String
    Public Property ContactID As Integer
    Public Property StudentName As String
    Public Property GradeName As String
    Public Property ClassName As String
    Public Property PermitType As String
    Public Property PermitDate As DateTime
    Public Property PermitTime As DateTime
    Public Property PeriodNumber As Integer
    Public Property PeriodName As String
    Public Property Reason As String
    Public Property GuardianName As String
    Public Property GuardianRelation As String
    Public Property GuardianMobile As String
    Public Property IssuedBy As String
    Public Property Notes As String
    Public Property SchoolName As String
End Class
