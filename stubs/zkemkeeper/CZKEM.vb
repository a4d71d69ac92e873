' Stand-in for zkemkeeper.CZKEM, the ZKTeco attendance-terminal SDK (a Windows COM component that talks to the
' terminals over the network). This one is a plain terminal kept in a text file per terminal address, so a run can
' feed a terminal and read back what the program wrote to it. It is compiled into 003 (beside the event delegate
' 003 already holds in zkemkeeper\_IZKEMEvents_OnEnrollFingerExEventHandler.vb).
'
' Folder: the ZKTECO_TERMINALS_DIR environment variable, else "zkteco-terminals" beside the program.
' File: "<address>.txt", e.g. 127.0.0.1.txt. Connect_Net to an address with no file fails like an unreachable terminal.
' Lines (fields split by "|", a name may not hold "|"; lines starting with # are kept as comments):
'   USER|enroll number|name|password|privilege|1 or 0 (enabled)
'   TEMPLATE|enroll number|finger 0-9|flag|template text
'   LOG|enroll number|yyyy-MM-dd HH:mm:ss|verify mode|in/out mode|work code
'   FINGER|enroll number|finger 0-9|template text   a finger waiting on the sensor; StartEnrollEx enrolls it
'   CLOCK|seconds the terminal clock runs ahead of the computer's
' Error codes given by GetLastError: -1 no terminal connected at that address, -2 no such record, -3 refused value.
Imports System.Globalization
Imports System.IO
Imports System.Threading

Namespace Global.zkemkeeper

    Public Class CZKEM

        Public Event OnEnrollFingerEx As _IZKEMEvents_OnEnrollFingerExEventHandler

        Private Const ErrorNotConnected As Integer = -1
        Private Const ErrorNotFound As Integer = -2
        Private Const ErrorRefused As Integer = -3

        Private Shared ReadOnly Terminals As New Dictionary(Of String, Terminal)(StringComparer.OrdinalIgnoreCase)

        Private connectedTerminal As Terminal
        Private lastErrorCode As Integer
        Private registeredEvents As Integer
        Private userBuffer As TerminalUser()
        Private userPosition As Integer
        Private logBuffer As TerminalLog()
        Private logPosition As Integer

        ''' <summary>
        ''' The port is ignored and nothing goes over the network. The address only picks a file, so
        ''' any address that has a file connects. The machineNumber argument of every method below
        ''' is ignored as well.
        ''' </summary>
        Public Function Connect_Net(address As String, port As Integer) As Boolean
            Dim folder As String = Environment.GetEnvironmentVariable("ZKTECO_TERMINALS_DIR")
            If String.IsNullOrWhiteSpace(folder) Then folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "zkteco-terminals")
            Dim fileName As String = (If(address, "")).Trim()
            For Each badChar As Char In Path.GetInvalidFileNameChars()
                fileName = fileName.Replace(badChar, "_"c)
            Next
            Dim filePath As String = Path.Combine(folder, fileName & ".txt")
            connectedTerminal = Nothing
            If fileName = "" OrElse Not File.Exists(filePath) Then Return Fail(ErrorNotConnected)

            SyncLock Terminals
                Dim found As Terminal = Nothing
                If Not Terminals.TryGetValue(filePath, found) Then
                    found = New Terminal With {.FilePath = filePath}
                    Terminals.Add(filePath, found)
                End If
                ' The file is read again whenever someone else changed it since this process last read or wrote it.
                SyncLock found
                    If found.FileStamp <> File.GetLastWriteTimeUtc(filePath) Then found.Load()
                End SyncLock
                connectedTerminal = found
            End SyncLock
            lastErrorCode = 0
            Return True
        End Function

        Public Sub Disconnect()
            connectedTerminal = Nothing
            userBuffer = Nothing
            logBuffer = Nothing
        End Sub

        Public Function GetLastError(ByRef errorCode As Integer) As Boolean
            errorCode = lastErrorCode
            Return True
        End Function

        Public Function EnableDevice(machineNumber As Integer, enabled As Boolean) As Boolean
            If connectedTerminal Is Nothing Then Return Fail(ErrorNotConnected)
            ' The flag is kept only in memory and nothing reads it, so a disabled terminal here
            ' answers and records exactly as an enabled one.
            connectedTerminal.Enabled = enabled
            Return True
        End Function

        Public Function RefreshData(machineNumber As Integer) As Boolean
            ' Only checks the connection; every call already works on the shared in-memory
            ' terminal, so there is nothing to refresh.
            Return connectedTerminal IsNot Nothing OrElse Fail(ErrorNotConnected)
        End Function

        Public Function PlayVoiceByIndex(voiceIndex As Integer) As Boolean
            ' No sound is played; the call only checks the connection.
            Return connectedTerminal IsNot Nothing OrElse Fail(ErrorNotConnected)
        End Function

        Public Function RegEvent(machineNumber As Integer, eventMask As Integer) As Boolean
            If connectedTerminal Is Nothing Then Return Fail(ErrorNotConnected)
            ' The mask is only tested against zero. Any non-zero mask turns on OnEnrollFingerEx,
            ' the only event this class raises, whichever bits are set.
            registeredEvents = eventMask
            Return True
        End Function

        ''' <summary>Status 2 is the number of users, 6 the number of punch logs.</summary>
        Public Function GetDeviceStatus(machineNumber As Integer, statusCode As Integer, ByRef statusValue As Integer) As Boolean
            If connectedTerminal Is Nothing Then Return Fail(ErrorNotConnected)
            SyncLock connectedTerminal
                Select Case statusCode
                    Case 2 : statusValue = connectedTerminal.Users.Count
                    Case 6 : statusValue = connectedTerminal.Logs.Count
                    ' Any other status code fails with ErrorRefused, while the SDK answers further
                    ' codes.
                    Case Else : Return Fail(ErrorRefused)
                End Select
            End SyncLock
            Return True
        End Function

        Public Function ReadGeneralLogData(machineNumber As Integer) As Boolean
            If connectedTerminal Is Nothing Then Return Fail(ErrorNotConnected)
            SyncLock connectedTerminal
                logBuffer = connectedTerminal.Logs.ToArray()
            End SyncLock
            logPosition = 0
            Return True
        End Function

        Public Function SSR_GetGeneralLogData(machineNumber As Integer, ByRef enrollNumber As String, ByRef verifyMode As Integer, ByRef inOutMode As Integer,
                                              ByRef punchYear As Integer, ByRef punchMonth As Integer, ByRef punchDay As Integer,
                                              ByRef punchHour As Integer, ByRef punchMinute As Integer, ByRef punchSecond As Integer,
                                              ByRef workCode As Integer) As Boolean
            If logBuffer Is Nothing OrElse logPosition >= logBuffer.Length Then Return Fail(ErrorNotFound)
            Dim entry As TerminalLog = logBuffer(logPosition)
            logPosition += 1
            enrollNumber = entry.EnrollNumber
            verifyMode = entry.VerifyMode
            inOutMode = entry.InOutMode
            punchYear = entry.PunchTime.Year
            punchMonth = entry.PunchTime.Month
            punchDay = entry.PunchTime.Day
            punchHour = entry.PunchTime.Hour
            punchMinute = entry.PunchTime.Minute
            punchSecond = entry.PunchTime.Second
            workCode = entry.WorkCode
            Return True
        End Function

        Public Function ClearGLog(machineNumber As Integer) As Boolean
            If connectedTerminal Is Nothing Then Return Fail(ErrorNotConnected)
            SyncLock connectedTerminal
                connectedTerminal.Logs.Clear()
                connectedTerminal.Save()
            End SyncLock
            Return True
        End Function

        ''' <summary>Data 5 clears the users (and so their templates), 2 clears the fingerprint templates.</summary>
        Public Function ClearData(machineNumber As Integer, dataFlag As Integer) As Boolean
            If connectedTerminal Is Nothing Then Return Fail(ErrorNotConnected)
            SyncLock connectedTerminal
                Select Case dataFlag
                    Case 5
                        connectedTerminal.Users.Clear()
                        connectedTerminal.Templates.Clear()
                    Case 2
                        connectedTerminal.Templates.Clear()
                    ' Any other flag fails with ErrorRefused, though the SDK defines more; punch
                    ' logs are cleared only through ClearGLog.
                    Case Else
                        Return Fail(ErrorRefused)
                End Select
                connectedTerminal.Save()
            End SyncLock
            Return True
        End Function

        Public Function ReadAllUserID(machineNumber As Integer) As Boolean
            If connectedTerminal Is Nothing Then Return Fail(ErrorNotConnected)
            SyncLock connectedTerminal
                userBuffer = connectedTerminal.Users.ToArray()
            End SyncLock
            userPosition = 0
            Return True
        End Function

        Public Function ReadAllTemplate(machineNumber As Integer) As Boolean
            ' Loads nothing in advance: GetUserTmpExStr looks templates up in the shared terminal
            ' data on each call, so this call only checks the connection.
            Return connectedTerminal IsNot Nothing OrElse Fail(ErrorNotConnected)
        End Function

        Public Function SSR_GetAllUserInfo(machineNumber As Integer, ByRef enrollNumber As String, ByRef userName As String, ByRef password As String,
                                           ByRef privilege As Integer, ByRef enabled As Boolean) As Boolean
            If userBuffer Is Nothing OrElse userPosition >= userBuffer.Length Then Return Fail(ErrorNotFound)
            Dim user As TerminalUser = userBuffer(userPosition)
            userPosition += 1
            enrollNumber = user.EnrollNumber
            userName = user.Name
            password = user.Password
            privilege = user.Privilege
            enabled = user.Enabled
            Return True
        End Function

        Public Function SSR_SetUserInfo(machineNumber As Integer, enrollNumber As String, userName As String, password As String,
                                        privilege As Integer, enabled As Boolean) As Boolean
            If connectedTerminal Is Nothing Then Return Fail(ErrorNotConnected)
            If String.IsNullOrWhiteSpace(enrollNumber) Then Return Fail(ErrorRefused)
            SyncLock connectedTerminal
                Dim user As TerminalUser = connectedTerminal.Users.Find(Function(u) u.EnrollNumber = enrollNumber.Trim())
                If user Is Nothing Then
                    user = New TerminalUser With {.EnrollNumber = enrollNumber.Trim()}
                    connectedTerminal.Users.Add(user)
                End If
                user.Name = If(userName, "")
                user.Password = If(password, "")
                user.Privilege = privilege
                user.Enabled = enabled
                connectedTerminal.Save()
            End SyncLock
            Return True
        End Function

        Public Function GetUserTmpExStr(machineNumber As Integer, enrollNumber As String, fingerIndex As Integer, ByRef flag As Integer,
                                        ByRef templateData As String, ByRef templateLength As Integer) As Boolean
            If connectedTerminal Is Nothing Then Return Fail(ErrorNotConnected)
            SyncLock connectedTerminal
                Dim template As TerminalTemplate = connectedTerminal.FindTemplate(enrollNumber, fingerIndex)
                If template Is Nothing Then Return Fail(ErrorNotFound)
                flag = template.Flag
                templateData = template.Data
                templateLength = template.Data.Length
            End SyncLock
            Return True
        End Function

        Public Function SetUserTmpExStr(machineNumber As Integer, enrollNumber As String, fingerIndex As Integer, flag As Integer, templateData As String) As Boolean
            If connectedTerminal Is Nothing Then Return Fail(ErrorNotConnected)
            If String.IsNullOrWhiteSpace(enrollNumber) OrElse fingerIndex < 0 OrElse fingerIndex > 9 OrElse String.IsNullOrWhiteSpace(templateData) Then Return Fail(ErrorRefused)
            SyncLock connectedTerminal
                connectedTerminal.StoreTemplate(enrollNumber.Trim(), fingerIndex, flag, templateData.Trim())
                connectedTerminal.Save()
            End SyncLock
            Return True
        End Function

        Public Function SSR_DeleteEnrollData(machineNumber As Integer, enrollNumber As String, fingerIndex As Integer) As Boolean
            If connectedTerminal Is Nothing Then Return Fail(ErrorNotConnected)
            SyncLock connectedTerminal
                Dim template As TerminalTemplate = connectedTerminal.FindTemplate(enrollNumber, fingerIndex)
                If template Is Nothing Then Return Fail(ErrorNotFound)
                connectedTerminal.Templates.Remove(template)
                connectedTerminal.Save()
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Starts enrolling a finger of a user. When that finger is waiting on the sensor (a FINGER line), its template is
        ''' stored and OnEnrollFingerEx is raised (result 0) through the caller's message loop, as a terminal's events arrive;
        ''' otherwise the terminal keeps waiting.
        ''' </summary>
        Public Function StartEnrollEx(userId As String, fingerIndex As Integer, flag As Integer) As Boolean
            If connectedTerminal Is Nothing Then Return Fail(ErrorNotConnected)
            If String.IsNullOrWhiteSpace(userId) OrElse fingerIndex < 0 OrElse fingerIndex > 9 Then Return Fail(ErrorRefused)
            Dim enrollNumber As String = userId.Trim()
            Dim placed As TerminalFinger
            SyncLock connectedTerminal
                placed = connectedTerminal.Fingers.Find(Function(f) f.EnrollNumber = enrollNumber AndAlso f.FingerIndex = fingerIndex)
                ' With no FINGER line the call still succeeds and nothing more happens. A FINGER
                ' line written afterwards is not noticed and no event ever comes, so the
                ' enrollment has to be started again once the line is there.
                If placed Is Nothing Then Return True
                connectedTerminal.Fingers.Remove(placed)
                connectedTerminal.StoreTemplate(enrollNumber, fingerIndex, flag, placed.Data)
                connectedTerminal.Save()
            End SyncLock

            If registeredEvents <> 0 Then
                Dim raiseEnrolled As SendOrPostCallback = Sub(state) RaiseEvent OnEnrollFingerEx(enrollNumber, fingerIndex, 0, placed.Data.Length)
                Dim context As SynchronizationContext = SynchronizationContext.Current
                ' Without a SynchronizationContext on the calling thread, the event is raised on a
                ' thread-pool thread, so handlers then run off the caller's thread.
                If context IsNot Nothing Then context.Post(raiseEnrolled, Nothing) Else ThreadPool.QueueUserWorkItem(Sub(state) raiseEnrolled(state))
            End If
            Return True
        End Function

        Public Function GetDeviceTime(machineNumber As Integer, ByRef clockYear As Integer, ByRef clockMonth As Integer, ByRef clockDay As Integer,
                                      ByRef clockHour As Integer, ByRef clockMinute As Integer, ByRef clockSecond As Integer) As Boolean
            If connectedTerminal Is Nothing Then Return Fail(ErrorNotConnected)
            Dim clock As DateTime = DateTime.Now.AddSeconds(connectedTerminal.ClockOffsetSeconds)
            clockYear = clock.Year
            clockMonth = clock.Month
            clockDay = clock.Day
            clockHour = clock.Hour
            clockMinute = clock.Minute
            clockSecond = clock.Second
            Return True
        End Function

        ''' <summary>Sets the terminal clock to the computer's.</summary>
        Public Function SetDeviceTime(machineNumber As Integer) As Boolean
            Return SetClock(DateTime.Now)
        End Function

        Public Function SetDeviceTime2(machineNumber As Integer, clockYear As Integer, clockMonth As Integer, clockDay As Integer,
                                       clockHour As Integer, clockMinute As Integer, clockSecond As Integer) As Boolean
            Return SetClock(New DateTime(clockYear, clockMonth, clockDay, clockHour, clockMinute, clockSecond))
        End Function

        ''' <summary>The terminal restarts and leaves the network, so the connection ends.</summary>
        Public Function RestartDevice(machineNumber As Integer) As Boolean
            If connectedTerminal Is Nothing Then Return Fail(ErrorNotConnected)
            Disconnect()
            Return True
        End Function

        Private Function SetClock(clock As DateTime) As Boolean
            If connectedTerminal Is Nothing Then Return Fail(ErrorNotConnected)
            SyncLock connectedTerminal
                connectedTerminal.ClockOffsetSeconds = Math.Round((clock - DateTime.Now).TotalSeconds)
                connectedTerminal.Save()
            End SyncLock
            Return True
        End Function

        Private Function Fail(errorCode As Integer) As Boolean
            lastErrorCode = errorCode
            Return False
        End Function

        Private Class TerminalUser
            Public EnrollNumber As String
            Public Name As String = ""
            Public Password As String = ""
            Public Privilege As Integer
            Public Enabled As Boolean = True
        End Class

        Private Class TerminalTemplate
            Public EnrollNumber As String
            Public FingerIndex As Integer
            Public Flag As Integer
            Public Data As String
        End Class

        Private Class TerminalFinger
            Public EnrollNumber As String
            Public FingerIndex As Integer
            Public Data As String
        End Class

        Private Class TerminalLog
            Public EnrollNumber As String
            Public PunchTime As DateTime
            Public VerifyMode As Integer
            Public InOutMode As Integer
            Public WorkCode As Integer
        End Class

        ''' <summary>One terminal: what its file holds, shared by every CZKEM connected to it in this process.</summary>
        Private Class Terminal
            Public FilePath As String
            Public FileStamp As DateTime
            Public Enabled As Boolean = True
            Public ClockOffsetSeconds As Double
            Public ReadOnly Comments As New List(Of String)
            Public ReadOnly Users As New List(Of TerminalUser)
            Public ReadOnly Templates As New List(Of TerminalTemplate)
            Public ReadOnly Fingers As New List(Of TerminalFinger)
            Public ReadOnly Logs As New List(Of TerminalLog)

            Public Function FindTemplate(enrollNumber As String, fingerIndex As Integer) As TerminalTemplate
                Dim key As String = If(enrollNumber, "").Trim()
                Return Templates.Find(Function(t) t.EnrollNumber = key AndAlso t.FingerIndex = fingerIndex)
            End Function

            Public Sub StoreTemplate(enrollNumber As String, fingerIndex As Integer, flag As Integer, data As String)
                Dim template As TerminalTemplate = FindTemplate(enrollNumber, fingerIndex)
                If template Is Nothing Then
                    template = New TerminalTemplate With {.EnrollNumber = enrollNumber, .FingerIndex = fingerIndex}
                    Templates.Add(template)
                End If
                template.Flag = flag
                template.Data = data
            End Sub

            Public Sub Load()
                Comments.Clear() : Users.Clear() : Templates.Clear() : Fingers.Clear() : Logs.Clear()
                ClockOffsetSeconds = 0
                For Each rawLine As String In File.ReadAllLines(FilePath)
                    Dim line As String = rawLine.Trim()
                    If line = "" Then Continue For
                    If line.StartsWith("#") Then
                        Comments.Add(line)
                        Continue For
                    End If
                    Dim f As String() = line.Split("|"c)
                    Select Case f(0).Trim().ToUpperInvariant()
                        Case "USER"
                            Users.Add(New TerminalUser With {.EnrollNumber = f(1).Trim(), .Name = Field(f, 2), .Password = Field(f, 3),
                                                             .Privilege = Number(f, 4), .Enabled = Field(f, 5) <> "0"})
                        Case "TEMPLATE"
                            StoreTemplate(f(1).Trim(), Number(f, 2), Number(f, 3), Field(f, 4))
                        Case "FINGER"
                            Fingers.Add(New TerminalFinger With {.EnrollNumber = f(1).Trim(), .FingerIndex = Number(f, 2), .Data = Field(f, 3)})
                        Case "LOG"
                            Logs.Add(New TerminalLog With {.EnrollNumber = f(1).Trim(),
                                                           .PunchTime = DateTime.ParseExact(Field(f, 2), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
                                                           .VerifyMode = Number(f, 3), .InOutMode = Number(f, 4), .WorkCode = Number(f, 5)})
                        Case "CLOCK"
                            ClockOffsetSeconds = Double.Parse(Field(f, 1), CultureInfo.InvariantCulture)
                    End Select
                Next
                FileStamp = File.GetLastWriteTimeUtc(FilePath)
            End Sub

            Public Sub Save()
                Dim lines As New List(Of String)(Comments)
                For Each u As TerminalUser In Users
                    lines.Add(String.Join("|", "USER", u.EnrollNumber, u.Name, u.Password, u.Privilege.ToString(), If(u.Enabled, "1", "0")))
                Next
                For Each t As TerminalTemplate In Templates
                    lines.Add(String.Join("|", "TEMPLATE", t.EnrollNumber, t.FingerIndex.ToString(), t.Flag.ToString(), t.Data))
                Next
                For Each waiting As TerminalFinger In Fingers
                    lines.Add(String.Join("|", "FINGER", waiting.EnrollNumber, waiting.FingerIndex.ToString(), waiting.Data))
                Next
                For Each entry As TerminalLog In Logs
                    lines.Add(String.Join("|", "LOG", entry.EnrollNumber, entry.PunchTime.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
                                          entry.VerifyMode.ToString(), entry.InOutMode.ToString(), entry.WorkCode.ToString()))
                Next
                If ClockOffsetSeconds <> 0 Then lines.Add("CLOCK|" & ClockOffsetSeconds.ToString(CultureInfo.InvariantCulture))
                File.WriteAllLines(FilePath, lines)
                FileStamp = File.GetLastWriteTimeUtc(FilePath)
            End Sub

            Private Shared Function Field(fields As String(), index As Integer) As String
                Return If(index < fields.Length, fields(index).Trim(), "")
            End Function

            Private Shared Function Number(fields As String(), index As Integer) As Integer
                Dim value As Integer
                Integer.TryParse(Field(fields, index), value)
                Return value
            End Function
        End Class

    End Class

End Namespace
