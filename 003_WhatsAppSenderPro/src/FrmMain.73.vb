' Declares nested helper types for the main form and one presence handler. Most are plain field
' holders for attendance device pulls, punch logs, pull summaries, weather display, local
' students, fingerprint match results, shift rules, device list entries and duplicate templates.
' Three custom panels paint their own border and clip themselves to a rounded Region, replacing
' and disposing the previous Region on each rebuild. The presence tick sends a heartbeat on a
' background task and uses a busy flag so a new tick is skipped while a heartbeat is still
' running.
Imports System.Data.OleDb
Imports System.IO
Imports System.IO.Ports
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.Script.Serialization
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Security.Cryptography
Imports System.Drawing
Imports ClosedXML.Excel
Imports System.Net.WebSockets
Imports System.Threading.Tasks
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Partial Public Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Holds the connection settings for one attendance device. Nothing checks the fields, so
    ''' callers must fill Address, Port and MachineNumber themselves.
    ''' </summary>
    Private Class AttendancePullDevice
        Public DeviceID As Integer
        Public DeviceName As String
        Public Address As String
        Public Port As Integer
        Public MachineNumber As Integer
    End Class

    ''' <summary>
    ''' One punch record, tied back to its device by DeviceID. EnrollNumber is a String, so leading
    ''' zeros or non-numeric values are kept exactly as given.
    ''' </summary>
    Private Class AttendanceDeviceLogItem
        Public DeviceID As Integer
        Public EnrollNumber As String
        Public PunchTime As DateTime
        Public VerifyMode As Integer
        Public InOutMode As Integer
        Public WorkCode As Integer
    End Class

    ''' <summary>
    ''' Counters start at zero. The two detail strings start empty rather than Nothing, so they can
    ''' be appended to or shown without a null check.
    ''' </summary>
    Private Class AttendancePullSummary
        Public TotalDevices As Integer
        Public SuccessfulDevices As Integer
        Public FailedDevices As Integer
        Public ReadLogCount As Integer
        Public InsertedLogCount As Integer
        Public DuplicateLogCount As Integer
        Public VerifiedLogCount As Integer
        Public ClearedDevices As Integer
        Public ClearFailedDevices As Integer
        Public ClearRequested As Boolean
        Public ClearDeclined As Boolean
        Public ClearFailureDetails As String = ""
        Public MatchedStudents As Integer
        Public UnmatchedEnrollNumbers As Integer
        Public PresentCount As Integer
        Public LateCount As Integer
        Public AbsentCount As Integer
        Public ExcusedCount As Integer
        Public ExcusedAbsenceCount As Integer
        Public AbsencesFinalized As Boolean
        Public FailureDetails As String = ""
    End Class

    ''' <summary>
    ''' Each reading defaults to "-", so a value that was never filled shows as a dash instead of
    ''' blank text.
    ''' </summary>
    Private Class WeatherInfo
        Public City As String = ""
        Public Temperature As String = "-"
        Public Humidity As String = "-"
        Public Rain As String = "-"
        Public Wind As String = "-"
        Public Dust As String = "-"
        Public StatusText As String = ""
    End Class

    ''' <summary>
    ''' Every string field starts empty, and ServerStudentId keeps the Integer default of 0 until it
    ''' is set.
    ''' </summary>
    Private Class ParentZenletra7LocalStudent
        Public ServerStudentId As Integer
        Public StudentName As String = ""
        Public ParentMobile As String = ""
        Public GradeName As String = ""
        Public ClassName As String = ""
    End Class

    ''' <summary>
    ''' Each property setter calls Invalidate, so any change to colour, thickness or radius repaints
    ''' the panel at once.
    ''' </summary>
    Friend Class RoundedPanel
        Inherits Panel

        Private _borderColor As Color = Color.LightGray
        Private _fillColor As Color = Color.White
        Private _borderThickness As Integer = 1
        Private _cornerRadius As Integer = 12

        Public Property BorderColor As Color
            Get
                Return _borderColor
            End Get
            Set(value As Color)
                _borderColor = value
                Me.Invalidate()
            End Set
        End Property

        Public Property FillColor As Color
            Get
                Return _fillColor
            End Get
            Set(value As Color)
                _fillColor = value
                Me.Invalidate()
            End Set
        End Property

        Public Property BorderThickness As Integer
            Get
                Return _borderThickness
            End Get
            Set(value As Integer)
                ' Clamped to at least 1: setting 0 or -3 stores 1, which keeps the pen width and
                ' the paint inset positive.
                _borderThickness = Math.Max(1, value)
                Me.Invalidate()
            End Set
        End Property

        Public Property CornerRadius As Integer
            Get
                Return _cornerRadius
            End Get
            Set(value As Integer)
                ' Same clamp as BorderThickness: a radius of 0 or less becomes 1.
                _cornerRadius = Math.Max(1, value)
                Me.Invalidate()
            End Set
        End Property

        Public Sub New()
            ' UserPaint with AllPaintingInWmPaint and double buffering leaves painting to OnPaint
            ' without flicker. ResizeRedraw makes every resize repaint, so the rounded shape
            ' follows the new size.
            Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
            Me.BackColor = Color.Transparent
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)

            ' Panels of 2 pixels or less in either direction are left unpainted, because the inner
            ' rectangle would be empty or negative.
            If Me.Width > 2 AndAlso Me.Height > 2 Then
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality

                ' The clipping Region is rebuilt on every paint from the full bounds less one
                ' pixel, so the control is cut to the rounded outline at its current size.
                Using outerPath As GraphicsPath = FrmMain.CreateRoundedPath(New Rectangle(0, 0, Me.Width - 1, Me.Height - 1), _cornerRadius)
                    Using newRegion As New Region(outerPath)
                        Dim oldRegion As Region = Me.Region
                        ' A clone is assigned because newRegion is disposed when its Using block
                        ' ends. The Region it replaces is disposed only after the swap.
                        Me.Region = newRegion.Clone()
                        If oldRegion IsNot Nothing Then
                            oldRegion.Dispose()
                        End If
                    End Using
                End Using

                ' The inset is half the border thickness, rounded up, and never below 1. Thickness
                ' 3 gives 1.5, rounded to 2, and thickness 1 gives 1. On a 100x50 panel with inset
                ' 2, innerRect is (2, 2, 95, 45), so a stroke centred on it stays inside the clip.
                Dim inset As Integer = Math.Max(1, CInt(Math.Ceiling(_borderThickness / 2.0R)))
                Dim innerRect As New Rectangle(inset, inset, Me.Width - 1 - inset * 2, Me.Height - 1 - inset * 2)

                If innerRect.Width > 0 AndAlso innerRect.Height > 0 Then
                    ' The inner radius shrinks by the inset but never goes below 2. Radius 12 with
                    ' inset 2 gives 10.
                    Using innerPath As GraphicsPath = FrmMain.CreateRoundedPath(innerRect, Math.Max(2, _cornerRadius - inset))
                        Using fillBrush As New SolidBrush(_fillColor)
                            ' The fill goes first and the border is stroked on the same path, so
                            ' the border covers the fill's edge.
                            e.Graphics.FillPath(fillBrush, innerPath)
                        End Using
                        Using borderPen As New Pen(_borderColor, CSng(_borderThickness))
                            e.Graphics.DrawPath(borderPen, innerPath)
                        End Using
                    End Using
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The constructor sets a no-match state. FingerIndex starts at -1 rather than the Integer
    ''' default of 0, so it differs from finger index zero.
    ''' </summary>
    Private Class UsbFingerprintIdentificationResult
        Public Property IsMatched As Boolean
        Public Property IsAmbiguous As Boolean
        Public Property ContactID As Integer
        Public Property StudentName As String
        Public Property NationalID As String
        Public Property FingerIndex As Integer
        Public Property FingerName As String
        Public Property Score As Integer
        Public Property SecondBestScore As Integer
        Public Property DeviceName As String
        Public Property TotalTemplatesCount As Integer
        Public Property ComparedTemplatesCount As Integer
        Public Property RejectedTemplatesCount As Integer
        Public Property ErrorMessage As String

        Public Sub New()
            IsMatched = False
            IsAmbiguous = False
            ContactID = 0
            StudentName = ""
            NationalID = ""
            FingerIndex = -1
            FingerName = ""
            Score = 0
            SecondBestScore = 0
            DeviceName = ""
            TotalTemplatesCount = 0
            ComparedTemplatesCount = 0
            RejectedTemplatesCount = 0
            ErrorMessage = ""
        End Sub
    End Class

    ''' <summary>
    ''' With the defaults, start time plus grace (07:10) falls before the absence cutoff (07:30),
    ''' and checkout start (12:00) falls before shift end (13:00).
    ''' </summary>
    Private Class AttendanceShiftRule
        Public DayOfWeekNumber As Integer
        Public DayName As String = ""
        Public IsWorkingDay As Boolean = True
        Public StartTime As TimeSpan = New TimeSpan(7, 0, 0)
        Public LateGraceMinutes As Integer = 10
        Public AbsenceCutoffTime As TimeSpan = New TimeSpan(7, 30, 0)
        Public CheckoutStartTime As TimeSpan = New TimeSpan(12, 0, 0)
        Public ShiftEndTime As TimeSpan = New TimeSpan(13, 0, 0)
    End Class

    ''' <summary>
    ''' Holds the controls for one day row. It has controls only for the working flag, start time,
    ''' grace and absence cutoff, with none for checkout or shift end.
    ''' </summary>
    Private Class AttendanceShiftDayEditor
        Public DayOfWeekNumber As Integer
        Public DayName As String = ""
        Public WorkingCheck As CheckBox
        Public StartPicker As DateTimePicker
        Public GraceBox As NumericUpDown
        Public AbsencePicker As DateTimePicker
    End Class

    ''' <summary>
    ''' These are auto-properties with no Invalidate call, so a change after display shows only at
    ''' the next repaint or resize.
    ''' </summary>
    Private Class AttendanceSurfacePanel
        Inherits Panel

        Public Property BorderColor As Color
        Public Property AccentColor As Color
        Public Property ShowAccent As Boolean
        Public Property CornerRadius As Integer
        Public Property BorderWidth As Single

        Public Sub New()
            BorderColor = Color.FromArgb(224, 230, 239)
            AccentColor = Color.FromArgb(24, 119, 242)
            ShowAccent = False
            CornerRadius = 13
            BorderWidth = 1.0F
            Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
            ' UpdateStyles applies the new style bits right away instead of waiting for the handle
            ' to be recreated.
            Me.UpdateStyles()
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            ' The Region is rebuilt before invalidating, so the repaint is already clipped to the
            ' new size.
            ApplyRoundedRegion()
            Me.Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)

            If Me.ClientSize.Width > 4 AndAlso Me.ClientSize.Height > 4 Then
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality

                ' The border rectangle is offset by 1 and shrunk by 3 so the stroke lies inside
                ' the Region built from the full client size. A 200x100 client gives (1, 1, 197,
                ' 97).
                Dim rect As New Rectangle(1, 1, Me.ClientSize.Width - 3, Me.ClientSize.Height - 3)
                Using path As GraphicsPath = CreateSurfaceRoundedPath(rect, CornerRadius)
                    ' The pen width never drops below 0.45, even if BorderWidth is set to zero or
                    ' a negative value.
                    Using borderPen As New Pen(BorderColor, Math.Max(0.45F, BorderWidth))
                        e.Graphics.DrawPath(borderPen, path)
                    End Using
                End Using

                If ShowAccent Then
                    ' The accent bar is 4 pixels wide, 2 pixels from the right edge and 10 pixels
                    ' from the top and bottom. A 100-pixel-tall panel gives an 80-pixel bar; at 20
                    ' pixels or less the height falls back to 4.
                    Dim accentRect As New Rectangle(Me.ClientSize.Width - 6, 10, 4, Math.Max(4, Me.ClientSize.Height - 20))
                    Using accentBrush As New SolidBrush(AccentColor)
                        e.Graphics.FillRectangle(accentBrush, accentRect)
                    End Using
                End If
            End If
        End Sub

        Private Sub ApplyRoundedRegion()
            If Me.ClientSize.Width > 2 AndAlso Me.ClientSize.Height > 2 Then
                Dim rect As New Rectangle(0, 0, Me.ClientSize.Width, Me.ClientSize.Height)
                Using path As GraphicsPath = CreateSurfaceRoundedPath(rect, CornerRadius)
                    ' The previous Region is disposed before the new one is assigned, so repeated
                    ' resizes don't pile up undisposed regions.
                    If Me.Region IsNot Nothing Then
                        Me.Region.Dispose()
                    End If
                    Me.Region = New Region(path)
                End Using
            End If
        End Sub

        Private Function CreateSurfaceRoundedPath(rect As Rectangle, radius As Integer) As GraphicsPath
            Dim path As New GraphicsPath()
            ' The diameter is twice the radius, at least 2, then capped by width and then height
            ' so the arcs fit. Radius 13 on a 20-pixel-tall rectangle gives 26, capped to 20.
            Dim diameter As Integer = Math.Max(2, radius * 2)

            If rect.Width < diameter Then
                diameter = Math.Max(2, rect.Width)
            End If
            If rect.Height < diameter Then
                diameter = Math.Max(2, rect.Height)
            End If

            ' Four quarter-arcs run clockwise from the top-left corner. The straight edges come
            ' from joining consecutive arcs, and CloseFigure joins the last arc back to the first.
            path.StartFigure()
            path.AddArc(rect.Left, rect.Top, diameter, diameter, 180.0F, 90.0F)
            path.AddArc(rect.Right - diameter, rect.Top, diameter, diameter, 270.0F, 90.0F)
            path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0.0F, 90.0F)
            path.AddArc(rect.Left, rect.Bottom - diameter, diameter, diameter, 90.0F, 90.0F)
            path.CloseFigure()
            Return path
        End Function
    End Class

    ''' <summary>
    ''' ToString returns DisplayText, so a ListBox or ComboBox shows the text while DeviceID stays
    ''' on the selected item.
    ''' </summary>
    Private Class FingerprintDeviceListItem
        Public DeviceID As Integer
        Public DisplayText As String

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class

    ''' <summary>
    ''' Same Region and paint pattern as AttendanceSurfacePanel, but with a white background, a
    ''' fixed radius of 14 and a fixed border colour.
    ''' </summary>
    Private Class ScreenWaitCardPanel
        Inherits Panel

        Public Sub New()
            Me.BackColor = Color.White
            Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
            Me.UpdateStyles()
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            ApplyRoundedRegion()
            Me.Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)

            If Me.ClientSize.Width > 4 AndAlso Me.ClientSize.Height > 4 Then
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality

                ' Shrunk by 2 so the 1.5-pixel pen stays inside the Region built from the full
                ' client size.
                Dim rect As New Rectangle(0, 0, Me.ClientSize.Width - 2, Me.ClientSize.Height - 2)
                ' Inside this nested class the call resolves to its own private CreateRoundedPath
                ' below, not the form-level one that RoundedPanel uses.
                Using path As GraphicsPath = CreateRoundedPath(rect, 14)
                    Using borderPen As New Pen(Color.FromArgb(35, 105, 190), 1.5F)
                        e.Graphics.DrawPath(borderPen, path)
                    End Using
                End Using
            End If
        End Sub

        Private Sub ApplyRoundedRegion()
            If Me.ClientSize.Width > 2 AndAlso Me.ClientSize.Height > 2 Then
                Dim rect As New Rectangle(0, 0, Me.ClientSize.Width, Me.ClientSize.Height)
                Using path As GraphicsPath = CreateRoundedPath(rect, 14)
                    If Me.Region IsNot Nothing Then
                        Me.Region.Dispose()
                    End If
                    Me.Region = New Region(path)
                End Using
            End If
        End Sub

        Private Function CreateRoundedPath(rect As Rectangle, radius As Integer) As GraphicsPath
            Dim path As New GraphicsPath()
            Dim diameter As Integer = Math.Max(2, radius * 2)

            ' The same clamping as CreateSurfaceRoundedPath: the width check can lower the
            ' diameter, and the height check can lower it again.
            If rect.Width < diameter Then
                diameter = Math.Max(2, rect.Width)
            End If
            If rect.Height < diameter Then
                diameter = Math.Max(2, rect.Height)
            End If

            path.StartFigure()
            path.AddArc(rect.Left, rect.Top, diameter, diameter, 180.0F, 90.0F)
            path.AddArc(rect.Right - diameter, rect.Top, diameter, diameter, 270.0F, 90.0F)
            path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0.0F, 90.0F)
            path.AddArc(rect.Left, rect.Bottom - diameter, diameter, diameter, 90.0F, 90.0F)
            path.CloseFigure()
            Return path
        End Function
    End Class

    ''' <summary>
    ''' Groups one stored template with the student, device and finger it belongs to.
    ''' </summary>
    Private Class DuplicateFingerprintTemplateItem
        Public StudentFingerprintID As Integer
        Public ContactID As Integer
        Public StudentName As String
        Public NationalID As String
        Public DeviceID As Integer
        Public FingerIndex As Integer
        Public TemplateBytes As Byte()
    End Class

#Region "Technical Support Platform Presence Runtime"

    ''' <summary>
    ''' This is an Async Sub event handler, so exceptions must not escape it. Every condition is
    ''' checked before the flag is set, and a tick that arrives while a heartbeat is still awaited
    ''' exits at once instead of starting a second one.
    ''' </summary>
    Private Async Sub PlatformPresenceTick(sender As Object, e As EventArgs)
        If platformPresenceBusy OrElse
           Me.IsDisposed OrElse
           Me.Disposing OrElse
           ModuleConnection.IsSecondaryDevice Then
            Exit Sub
        End If

        platformPresenceBusy = True

        Try
            ' Task.Run moves the heartbeat call off the calling thread. The value the lambda
            ' returns is discarded.
            Await Task.Run(Function() Zenletra7WhatsAppService.SendPlatformPresenceHeartbeat())
        Catch
            ' الحضور الفني لا يجب أن يربك شاشة العمل أو يعرض تفاصيل تقنية.
        Finally
            ' The flag is reset in Finally, so a failed or thrown heartbeat does not block later
            ' ticks.
            platformPresenceBusy = False
        End Try
    End Sub

#End Region

End Class
