''' <summary>
''' Holds a completed permit return and works out the absence in whole minutes from ExitTime to
''' ReturnTime. If either time is Date.MinValue the result is 0, and a return before the exit is
''' clamped to 0. For example, an exit at 9:00 and a return at 9:47:30 give 47.
''' </summary>
Public Class StudentPermitReturnRecord
    Public Property ReturnID As Integer
    Public Property PermitID As Integer
    Public Property ContactID As Integer
    Public Property PermitNumber As String
    Public Property StudentName As String
    Public Property GradeName As String
    Public Property ClassName As String
    Public Property ExitTime As Date
    Public Property ReturnTime As Date
    Public Property ReturnMethod As String
    Public Property ReturnedBy As String
    Public Property Notes As String

    Public ReadOnly Property AbsenceMinutes As Integer
        Get
            If ExitTime = Date.MinValue OrElse ReturnTime = Date.MinValue Then Return 0
            Return Math.Max(0, CInt(Math.Floor((ReturnTime - ExitTime).TotalMinutes)))
        End Get
    End Property
End Class
