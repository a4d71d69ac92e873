' Stand-in for System.Device.dll, the .NET Framework's location API (System.Device.Location), which Mono does not ship.
' The setup wizard asks a GeoCoordinateWatcher for the computer's position. This machine has no location sensor: the
' watcher starts, receives no data and reports an unknown position, so the wizard goes on to its internet lookup.
' Only the members the wizard touches are here. 003 compiles against the reference System.Device; at run time this
' assembly, copied beside WhatsAppSenderPro.exe, answers in its place.
Namespace System.Device.Location

    Public Enum GeoPositionAccuracy
        [Default] = 0
        High = 1
    End Enum

    Public Enum GeoPositionStatus
        Ready = 0
        Initializing = 1
        NoData = 2
        Disabled = 3
    End Enum

    Public Class GeoCoordinate
        Public Shared ReadOnly Unknown As New GeoCoordinate(Double.NaN, Double.NaN)

        Public Sub New(latitude As Double, longitude As Double)
            Me.Latitude = latitude
            Me.Longitude = longitude
        End Sub

        Public ReadOnly Property Latitude As Double
        Public ReadOnly Property Longitude As Double

        Public ReadOnly Property IsUnknown As Boolean
            Get
                Return Double.IsNaN(Latitude) OrElse Double.IsNaN(Longitude)
            End Get
        End Property
    End Class

    Public Class GeoPosition(Of T)
        Public Sub New(timestamp As DateTimeOffset, position As T)
            Me.Timestamp = timestamp
            Location = position
        End Sub

        Public ReadOnly Property Location As T
        Public ReadOnly Property Timestamp As DateTimeOffset
    End Class

    Public Class GeoCoordinateWatcher
        Implements IDisposable

        Private _position As New GeoPosition(Of GeoCoordinate)(DateTimeOffset.MinValue, GeoCoordinate.Unknown)

        Public Sub New(desiredAccuracy As GeoPositionAccuracy)
            Me.DesiredAccuracy = desiredAccuracy
            Status = GeoPositionStatus.Disabled
        End Sub

        Public ReadOnly Property DesiredAccuracy As GeoPositionAccuracy
        Public ReadOnly Property Status As GeoPositionStatus

        ''' <summary>The last position received; with no sensor it stays unknown.</summary>
        Public ReadOnly Property Position As GeoPosition(Of GeoCoordinate)
            Get
                Return _position
            End Get
        End Property

        ''' <summary>Starts acquiring. There is no sensor to wait for, so it starts at once with no data.</summary>
        Public Function TryStart(suppressPermissionPrompt As Boolean, timeout As TimeSpan) As Boolean
            _Status = GeoPositionStatus.NoData
            Return True
        End Function

        Public Sub [Stop]()
            _Status = GeoPositionStatus.Disabled
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub
    End Class

End Namespace
