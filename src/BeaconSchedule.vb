Option Strict On
Option Explicit On

''' <summary>
''' Owns the timing gate and the movement-threshold comparison baseline for a single
''' beacon destination.
''' <para>
''' A <c>BeaconSchedule</c> per destination holds the interval, enable flag, last
''' gating position, and due-time in one place, so raising or lowering the interval
''' for one destination doesn't disturb the others.
''' </para>
''' <para>
''' The schedule also owns a Windows Forms <see cref="System.Windows.Forms.Timer"/>
''' and raises <see cref="BeaconDue"/> on its UI thread when the interval elapses.
''' </para>
''' </summary>
Friend NotInheritable Class BeaconSchedule
    Implements IDisposable

    ''' <summary>
    ''' Absolute floor for the beacon cadence, in seconds. Any interval assigned to
    ''' the schedule is clamped here before it reaches the Timer.
    ''' </summary>
    Public Const MinimumIntervalSeconds As Integer = 30
    Private Const MillisecondsPerSecond As Integer = 1000

    Private ReadOnly _destination As BeaconDestination
    Private ReadOnly _timer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Starts at the floor, so calling Start before any interval is assigned runs every 30 seconds.
    ''' </summary>
    Private _intervalSeconds As Integer = MinimumIntervalSeconds
    Private _dueAtUtc As DateTime
    Private _lastBeaconLatitude As Double
    Private _lastBeaconLongitude As Double
    Private _lastBeaconHeading As Double
    Private _isDisposed As Boolean

    Public Event BeaconDue As EventHandler

    Public Sub New(destination As BeaconDestination)
        _destination = destination
        _timer = New System.Windows.Forms.Timer()
        AddHandler _timer.Tick, AddressOf Timer_Tick
    End Sub

    ''' <summary>
    ''' Which radio port or external link this schedule beacons on.
    ''' </summary>
    Public ReadOnly Property Destination As BeaconDestination
        Get
            Return _destination
        End Get
    End Property

    ''' <summary>
    ''' Whether auto-beaconing is enabled for this destination.
    ''' Orthogonal to <see cref="IsRunning"/>, which tracks the internal timer.
    ''' </summary>
    Public Property IsEnabled As Boolean

    ''' <summary>
    ''' Cadence in seconds. Values below <see cref="MinimumIntervalSeconds"/> are silently
    ''' clamped up so the Timer can never be asked to run faster than the floor.
    ''' </summary>
    Public Property IntervalSeconds As Integer
        Get
            Return _intervalSeconds
        End Get
        Set(value As Integer)
            ' Setting 10 stores 30. The new value reaches a running timer only at the next Start.
            _intervalSeconds = System.Math.Max(value, MinimumIntervalSeconds)
        End Set
    End Property

    ''' <summary>
    ''' Movement threshold, in miles, passed to the beacon check in
    ''' <see cref="IsDueForPosition"/>.
    ''' </summary>
    Public Property DistanceThresholdMiles As Double

    ''' <summary>
    ''' Heading change threshold, in degrees, passed to the beacon check in
    ''' <see cref="IsDueForPosition"/>.
    ''' </summary>
    Public Property HeadingChangeThresholdDegrees As Double

    ''' <summary>
    ''' True while the internal Windows Forms Timer is ticking toward the next
    ''' <see cref="BeaconDue"/> fire.
    ''' </summary>
    Public ReadOnly Property IsRunning As Boolean
        Get
            ' Checked first so that a disposed timer is never queried.
            Return Not _isDisposed AndAlso _timer.Enabled
        End Get
    End Property

    ''' <summary>
    ''' Seconds remaining until the next <see cref="BeaconDue"/> fire, or
    ''' <see cref="Double.MaxValue"/> if the schedule isn't running.
    ''' </summary>
    Public ReadOnly Property SecondsUntilDue As Double
        Get
            If Not IsRunning Then Return Double.MaxValue
            Return Math.Max(0, (_dueAtUtc - DateTime.UtcNow).TotalSeconds)
        End Get
    End Property

    Public Sub Start()
        If _isDisposed Then Return
        ' Stopping first makes Start restart the full countdown, even when the timer is already
        ' running.
        _timer.Stop()
        ' Milliseconds: 30 seconds gives 30000. Intervals above about 2,147,483 seconds overflow
        ' Integer.
        _timer.Interval = _intervalSeconds * MillisecondsPerSecond
        ' Kept in UTC so local clock changes don't shift SecondsUntilDue. The timer itself doesn't
        ' read it.
        _dueAtUtc = DateTime.UtcNow.AddSeconds(_intervalSeconds)
        _timer.Start()
    End Sub

    Public Sub [Stop]()
        If _isDisposed Then Return
        _timer.Stop()
    End Sub

    ''' <summary>
    ''' Returns True when the supplied position and heading have moved past the configured
    ''' thresholds relative to this schedule's last gating position.
    ''' </summary>
    Public Function IsDueForPosition(latitude As Double, longitude As Double, heading As Double) As Boolean
        ' The baseline is 0,0,0 until MarkSent or SeedLastPositionIfUnset sets it.
        Return functions.checkForBeacon(latitude, longitude, heading,
                                        _lastBeaconLatitude, _lastBeaconLongitude, _lastBeaconHeading,
                                        DistanceThresholdMiles, HeadingChangeThresholdDegrees)
    End Function

    ''' <summary>
    ''' Rotates this schedule's comparison baseline to the supplied position and heading.
    ''' </summary>
    Public Sub MarkSent(latitude As Double, longitude As Double, heading As Double)
        _lastBeaconLatitude = latitude
        _lastBeaconLongitude = longitude
        _lastBeaconHeading = heading
    End Sub

    ''' <summary>
    ''' Seeds this schedule's comparison baseline with the supplied position only if the
    ''' schedule doesn't already hold a reference position.
    ''' </summary>
    Public Sub SeedLastPositionIfUnset(latitude As Double, longitude As Double, heading As Double)
        ' 0,0 is treated as "unset", so a baseline that really is 0,0 gets replaced by the next
        ' seed.
        If _lastBeaconLatitude = 0 AndAlso _lastBeaconLongitude = 0 Then
            MarkSent(latitude, longitude, heading)
        End If
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs)
        ' One-shot: IsRunning is False during BeaconDue, and a handler must call Start to schedule
        ' the next fire.
        _timer.Stop()
        RaiseEvent BeaconDue(Me, EventArgs.Empty)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _isDisposed Then Return
        _isDisposed = True
        _timer.Stop()
        ' Detached before disposal so a queued tick can't raise BeaconDue afterwards.
        RemoveHandler _timer.Tick, AddressOf Timer_Tick
        _timer.Dispose()
    End Sub
End Class
