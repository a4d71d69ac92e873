''' <summary>
''' Plain data holders: a student's contact, identity, grade, class and parent mobile, and a school
''' period with its schedule type, number, name and start and end times.
''' </summary>
Public Class StudentPermitStudent
    Public Property ContactID As Integer
    Public Property NationalID As String
    Public Property StudentName As String
    Public Property GradeName As String
    Public Property ClassName As String
    Public Property ParentMobile As String
End Class

Public Class SchoolPeriodInfo
    Public Property ScheduleType As String
    Public Property PeriodNumber As Integer
    Public Property PeriodName As String
    Public Property StartTime As TimeSpan
    Public Property EndTime As TimeSpan

    ''' <summary>
    ''' Returns PeriodName, so list controls that display items through ToString show the period's
    ''' name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return PeriodName
    End Function
End Class
