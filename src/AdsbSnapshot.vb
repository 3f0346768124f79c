Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' A snapshot of aircraft activity that other parts of the program can use, such as sound alerts
''' and the map. It holds the aircraft now shown on the map and the counts behind them. When no
''' aircraft show, Status says why, and StatusText gives that reason as text for the map.
''' </summary>
Public NotInheritable Class AdsbSnapshot

    ''' <summary>
    ''' The aircraft now drawn on the map, already limited to the maximum set in the ADS-B
    ''' settings.
    ''' </summary>
    Public Property ShownAircraft As IReadOnlyList(Of AdsbAircraft) = New List(Of AdsbAircraft)

    ''' <summary>
    ''' The total number heard from the sources, before anything is cut off.
    ''' </summary>
    Public Property HeardCount As Integer

    ''' <summary>
    ''' The total number that matched the filters, before the set maximum cut off.
    ''' </summary>
    Public Property MatchCount As Integer

    ''' <summary>
    ''' The maximum number of aircraft to show, from the ADS-B settings.
    ''' </summary>
    Public Property Limit As Integer

    ''' <summary>
    ''' The most important reason for what is, or is not, shown.
    ''' </summary>
    Public Property Status As AdsbStatusKind

    ''' <summary>
    ''' Newly seen aircraft with emergency squawks that are to be alerted on.
    ''' </summary>
    Public Property NewEmergencies As IReadOnlyList(Of AdsbAircraft) = New List(Of AdsbAircraft)

    ''' <summary>When this snapshot was generated (UTC).</summary>
    Public Property GeneratedUtc As DateTime

    ''' <summary>When data last arrived from any source (UTC).</summary>
    Public Property LastSuccessUtc As DateTime

    ''' <summary>
    ''' The message for the status, written straight onto the map.
    ''' </summary>
    Public ReadOnly Property StatusText As String
        Get
            ' Picks exactly one message for the current Status and reads the counts at the
            ' moment it is called, so the text always matches the property values as they are
            ' now.
            Select Case Me.Status
                Case AdsbStatusKind.NoSource
                    Return "Aircraft: no data source chosen (Tools > Options > ADS-B)"

                Case AdsbStatusKind.Waiting
                    Return "Aircraft: waiting for data..."

                Case AdsbStatusKind.ViewTooWide
                    Return "Aircraft: zoom in to see aircraft"

                ' Example: with MatchCount 620 and Limit 500 the map reads "620 aircraft match
                ' - narrow your filters in Tools > Options > ADS-B (limit 500)";
                ' ShownAircraft.Count is not used in this message.
                Case AdsbStatusKind.OverLimit
                    Return $"{Me.MatchCount} aircraft match - narrow your filters in Tools > Options > ADS-B (limit {Me.Limit})"

                ' The shown and heard counts are still given, so a source that stops answering
                ' can be told apart from an empty sky.
                Case AdsbStatusKind.SourcesFailing
                    Return $"Aircraft: source not responding ({Me.ShownAircraft.Count} shown / {Me.HeardCount} heard)"

                ' Every other status value, including any that are added to AdsbStatusKind
                ' later, gets the plain count line, for example "Aircraft: 42 shown / 180
                ' heard".
                Case Else
                    Return $"Aircraft: {Me.ShownAircraft.Count} shown / {Me.HeardCount} heard"
            End Select
        End Get
    End Property

End Class

''' <summary>
''' The map area that aircraft are asked for: a bounding box, its center and a radius.
''' </summary>
Public NotInheritable Class AdsbViewport

    Public Property North As Double
    Public Property South As Double
    Public Property West As Double
    Public Property East As Double
    Public Property CenterLatitude As Double
    Public Property CenterLongitude As Double
    Public Property RadiusNauticalMiles As Double

    ''' <summary>
    ''' All four edges are inclusive, so a point that lies exactly on a bound counts as inside.
    ''' </summary>
    Public Function Contains(latitude As Double, longitude As Double) As Boolean
        Return latitude <= Me.North AndAlso
               latitude >= Me.South AndAlso
               longitude >= Me.West AndAlso
               longitude <= Me.East
    End Function

End Class
