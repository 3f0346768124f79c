Imports Newtonsoft.Json.Linq

''' <summary>
''' Reads the aircraft list of readsb and dump1090: the data/aircraft.json file of a receiver
''' ("now" in seconds, the list under "aircraft") and the API v2 answers of the online services
''' ("now" in milliseconds, the list under "ac"). Only aircraft with a hex address and a position
''' are returned; a field that is missing stays empty or Nothing.
''' </summary>
Public NotInheritable Class AdsbReadsbJson

    Private Sub New()
    End Sub

    ''' <param name="band">Stored in each aircraft's Band, "" when the source does not say.</param>
    ''' <param name="receivedUtc">When the answer arrived; the position times count back from it.</param>
    ''' <param name="reportedNow">Gets the "now" value of the answer as sent, Nothing when absent.</param>
    ''' <exception cref="Newtonsoft.Json.JsonException">The text is not a JSON object.</exception>
    Public Shared Function Parse(json As String, sourceName As String, band As String, isLocal As Boolean,
                                 receivedUtc As DateTime, Optional ByRef reportedNow As Double? = Nothing) As IEnumerable(Of AdsbAircraft)
        Dim root As JObject = JObject.Parse(json)
        reportedNow = ReadNumber(root, "now")
        Dim result As New List(Of AdsbAircraft)()
        Dim list As JArray = If(TryCast(root("aircraft"), JArray), TryCast(root("ac"), JArray))
        If list Is Nothing Then Return result

        For Each entry As JObject In list.OfType(Of JObject)()
            ' The hex is kept in lower case, as the services send it and the pinned and muted
            ' lists store it. A "~" in front marks an address that is not an ICAO one.
            Dim hex As String = ReadText(entry, "hex").ToLowerInvariant()
            Dim latitude As Double? = ReadNumber(entry, "lat")
            Dim longitude As Double? = ReadNumber(entry, "lon")
            If hex.Length = 0 OrElse Not latitude.HasValue OrElse Not longitude.HasValue Then Continue For

            Dim aircraft As New AdsbAircraft() With {
                .Hex = hex,
                .Callsign = ReadText(entry, "flight"),
                .Registration = ReadText(entry, "r"),
                .AircraftType = ReadText(entry, "t"),
                .OperatorName = ReadText(entry, "ownOp"),
                .Squawk = ReadText(entry, "squawk"),
                .Category = ReadText(entry, "category"),
                .Latitude = latitude.Value,
                .Longitude = longitude.Value,
                .GroundSpeedKnots = If(ReadNumber(entry, "gs"), ReadNumber(entry, "speed")),
                .TrackDegrees = ReadNumber(entry, "track"),
                .SourceName = sourceName,
                .Band = band,
                .IsFromLocalReceiver = isLocal
            }

            ' The barometric altitude is a number of feet, or the text "ground". Older dump1090
            ' versions call it "altitude".
            Dim altitude As JToken = If(entry("alt_baro"), entry("altitude"))
            If altitude IsNot Nothing AndAlso altitude.Type = JTokenType.String Then
                aircraft.IsOnGround = String.Equals(altitude.Value(Of String)(), "ground", StringComparison.OrdinalIgnoreCase)
            Else
                Dim feet As Double? = If(ReadNumber(entry, "alt_baro"), ReadNumber(entry, "altitude"))
                If feet.HasValue Then aircraft.AltitudeFeet = CInt(Math.Round(feet.Value))
            End If

            Dim rate As Double? = If(ReadNumber(entry, "baro_rate"), If(ReadNumber(entry, "geom_rate"), ReadNumber(entry, "vert_rate")))
            If rate.HasValue Then aircraft.VerticalRateFpm = CInt(Math.Round(rate.Value))

            ' Bit 1 of dbFlags is the services' military flag.
            Dim flags As Double? = ReadNumber(entry, "dbFlags")
            aircraft.IsMilitary = flags.HasValue AndAlso (CLng(flags.Value) And 1L) <> 0
            ' "mlat" lists the fields that came from multilateration; the API v2 answers also say
            ' so in "type".
            Dim mlatFields As JArray = TryCast(entry("mlat"), JArray)
            aircraft.IsMlat = (mlatFields IsNot Nothing AndAlso mlatFields.Any(Function(t) t.Type = JTokenType.String AndAlso t.Value(Of String)() = "lat")) OrElse
                ReadText(entry, "type") = "mlat"

            ' "seen_pos" is how many seconds before the answer the position was heard.
            Dim age As Double? = If(ReadNumber(entry, "seen_pos"), ReadNumber(entry, "seen"))
            aircraft.LastPositionUtc = receivedUtc.AddSeconds(-If(age, 0.0))
            result.Add(aircraft)
        Next
        Return result
    End Function

    ''' <summary>A number field, or Nothing when it is missing or not a number.</summary>
    Private Shared Function ReadNumber(item As JObject, name As String) As Double?
        Dim token As JToken = item(name)
        If token Is Nothing OrElse (token.Type <> JTokenType.Float AndAlso token.Type <> JTokenType.Integer) Then Return Nothing
        Return token.Value(Of Double)()
    End Function

    ''' <summary>A text field without the padding the services add to callsigns, or "".</summary>
    Private Shared Function ReadText(item As JObject, name As String) As String
        Dim token As JToken = item(name)
        If token Is Nothing OrElse token.Type <> JTokenType.String Then Return String.Empty
        Return token.Value(Of String)().Trim()
    End Function

End Class
