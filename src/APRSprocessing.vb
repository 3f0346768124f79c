Imports System.Text.RegularExpressions

Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    ''' <summary>
    ''' A source callsign: up to nine letters or digits, with an SSID of one or two characters.
    ''' </summary>
    Private Shared ReadOnly _reCallsign As New Regex("^[A-Z0-9]{1,9}(?:-[A-Z0-9]{1,2})?$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' Uncompressed position "4903.50N/07201.75W-": latitude, hemisphere, symbol table, longitude,
    ''' hemisphere, symbol code. Spaces in place of the last digits mark an ambiguous position.
    ''' </summary>
    Private Shared ReadOnly _reUncompressedPosition As New Regex("^(\d{2}[\d ]{2}\.[\d ]{2})([NS])(.)(\d{3}[\d ]{2}\.[\d ]{2})([EW])(.)", RegexOptions.Compiled)
    ''' <summary>
    ''' The 7-character data extension after the symbol: PHGphgd, DFSshgd, RNGrrrr or course/speed.
    ''' </summary>
    Private Shared ReadOnly _reDataExtension As New Regex("^(?:(PHG|DFS)(\d)(\d)(\d)(\d)|RNG(\d{4})|([\d. ]{3})/([\d. ]{3}))", RegexOptions.Compiled)
    Private Shared ReadOnly _reAltitude As New Regex("/A=(-?\d{5,6})", RegexOptions.Compiled)
    ' Mic-E altitude: three base-91 characters and "}", in metres above -10000.
    Private Shared ReadOnly _reMicEAltitude As New Regex("([!-{]{3})\}", RegexOptions.Compiled)
    ''' <summary>
    ''' One weather field: wind as "DDD/SSS", or a letter and its fixed number of characters. Dots or
    ''' spaces stand for a reading the station does not have.
    ''' </summary>
    Private Shared ReadOnly _reWeatherField As New Regex("\G(?:(?<v>[\d. ]{3})(?<k>/)(?<w>[\d. ]{3})|(?<k>[cstgrpPLl#])(?<v>-\d{2}|\d{3}|[. ]{3})|(?<k>h)(?<v>\d{2}|[. ]{2})|(?<k>b)(?<v>\d{5}|[. ]{5}))", RegexOptions.Compiled)

    Private Const KnotsToMph As Double = 1.150779
    Private Const FeetPerMetre As Double = 3.28084
    ' PHG/DFS directivity digit 0 to 8: omni, then 45° steps from north-east round to north.
    Private Shared ReadOnly DirectivityNames As String() = {"Omni", "North-East", "East", "South-East", "South", "South-West", "West", "North-West", "North"}
    ' Standard Mic-E message codes 111 down to 001; 000 is the emergency.
    Private Shared ReadOnly MicEStatusNames As String() = {"Off Duty", "En Route", "In Service", "Returning", "Committed", "Special", "Priority"}

    ''' <summary>
    ''' Decodes one TNC2 line "SRC>DEST,PATH:info" from APRS-IS, a TNC or a simulation, and hands what
    ''' it holds to the station list and map (updatePosition), the message store, the weather store
    ''' and the iGate. level is 0 for a packet as received and 1 for the packet inside a third-party
    ''' ("}") packet. Runs on the UI thread; the callers report exceptions.
    ''' </summary>
    Public Sub processAPRSSentence(packet As String, source As dataSource, level As Integer)
        Dim headerEnd As Integer = packet.IndexOf(":"c)
        Dim sourceEnd As Integer = packet.IndexOf(">"c)
        ' Text without "SRC>" before the first colon is no packet and has no sender to blame.
        If sourceEnd <= 0 OrElse headerEnd < sourceEnd Then
            Log("processAPRSSentence: not a packet, ignored: " & packet)
            Return
        End If
        Dim fromCall As String = packet.Substring(0, sourceEnd).Trim().ToUpperInvariant()
        ' Stations are listed with a slashed zero, as everywhere else on screen.
        Dim callsign As String = fromCall.Replace("0", "Ø")
        Dim header As String = packet.Substring(0, headerEnd)
        Dim addresses As String() = header.Substring(sourceEnd + 1).Split(","c)
        Dim destination As String = addresses(0).Trim().ToUpperInvariant()
        Dim path As String = String.Join(",", addresses.Skip(1))
        Dim info As String = packet.Substring(headerEnd + 1)
        If Not _reCallsign.IsMatch(fromCall) OrElse destination = "" Then
            updatePacketError(callsign, packet, "Invalid source or destination callsign")
            Return
        End If
        If info = "" Then
            updatePacketError(callsign, packet, "Empty information field")
            Return
        End If

        CheckIssRepeatedMyPacket(fromCall, path, info, packet, source)

        ' Heard on RF without a digipeater when no path entry is marked used. The packet inside a
        ' third-party packet came from the internet, not from the air.
        Dim direct As Boolean = source = dataSource.RF AndAlso level = 0 AndAlso Not path.Contains("*")
        If source = dataSource.RF AndAlso level = 0 Then
            SyncLock _txIGateLock
                _rfAnyHeard(fromCall) = DateTime.Now
                If direct Then _rfDirectHeard(fromCall) = DateTime.Now
            End SyncLock
        End If

        ' The same report through other digipeaters or iGates differs only in its path.
        If IsDuplicatePacket(fromCall & ">" & destination & ":" & info) Then Return

        If source = dataSource.RF AndAlso Not info.StartsWith("}") AndAlso Not info.StartsWith("?") Then RxIGate(header, path, info, direct)
        ' A station whose message was just gated to RF gets its next position gated as well.
        If source = dataSource.APRSIS AndAlso level = 0 AndAlso "!=/@`'".IndexOf(info(0)) >= 0 Then TxIGate(fromCall, destination, path, info, "")

        Dim latitude, longitude As Double
        Dim symbolTable As String = "", symbolCode As String = "", comment As String = ""
        Dim extension As PHG_CSE_SPD
        Dim altitude As Integer
        Select Case info.Substring(0, 1)
            Case "}"
                ' Only one third-party header may be wrapped around a packet.
                If _isProcessingThirdPartyInner Then
                    updatePacketError(callsign, packet, "Third-party packet inside a third-party packet")
                    Return
                End If
                _isProcessingThirdPartyInner = True
                Try
                    processAPRSSentence(info.Substring(1), source, level + 1)
                Finally
                    _isProcessingThirdPartyInner = False
                End Try

            Case "!", "=", "/", "@"
                ' "/" and "@" carry a 7-character timestamp before the position.
                Dim data As String = If(info(0) = "!"c OrElse info(0) = "="c, info.Substring(1), If(info.Length > 8, info.Substring(8), ""))
                If Not TryDecodePosition(data, latitude, longitude, symbolTable, symbolCode, extension, altitude, comment) Then
                    updatePacketError(callsign, packet, "Invalid position")
                    Return
                End If
                ShowPosition(callsign, path, destination, packet, source, direct, latitude, longitude, symbolTable, symbolCode, extension, altitude, comment)

            Case "`", "'", MicEOldCurrentDataTypeId, MicEOldDataTypeId
                Dim decoded As MicE = DecodeMicE(destination, info)
                If Not decoded.valid Then
                    updatePacketError(callsign, packet, "Invalid Mic-E position")
                    Return
                End If
                extension = NoExtension()
                extension.course = decoded.course
                extension.speed = decoded.speed
                Dim device As AprsDevice = _aprsDeviceIdentifier?.IdentifyMicE(info)
                ShowPosition(callsign, path, destination, packet, source, direct, decoded.latitude, decoded.longitude, decoded.symbolTable, decoded.symbolCode, extension, decoded.altitude, decoded.text,
                             decoded.status, If(device Is Nothing, UnknownDeviceText, (device.Vendor & " " & device.Model).Trim()), decoded.status = MicEEmergencyStatusText)

            Case ";", ")"
                ' Object: 9-character name, "*" live or "_" killed, timestamp. Item: 3 to 9
                ' characters ended by "!" live or "_" killed.
                Dim statusAt As Integer = If(info(0) = ";"c, 10, If(info.Length > 4, info.IndexOfAny({"!"c, "_"c}, 4), -1))
                Dim dataAt As Integer = If(info(0) = ";"c, 18, statusAt + 1)
                If statusAt < 4 OrElse statusAt > 10 OrElse info.Length <= dataAt OrElse
                   (info(0) = ";"c AndAlso info(10).ToString() <> LiveObjectStatus AndAlso info(10).ToString() <> KilledObjectStatus) Then
                    updatePacketError(callsign, packet, "Invalid object or item")
                    Return
                End If
                Dim name As String = info.Substring(1, statusAt - 1).Trim()
                ' Our own objects come back from the network; they are already on the map.
                If IsMyCallsign(fromCall) AndAlso objects.Exists(Function(o) If(o.objectName, "").Trim() = name) Then Return
                _objReports += 1
                If info(statusAt).ToString() = KilledObjectStatus Then
                    If stations.Contains(name) Then DeleteStation(name)
                    ShowLastHeardEntry("MSC", callsign, path, destination, info, source)
                    Log("processAPRSSentence: " & name & " killed by " & fromCall)
                    Return
                End If
                If Not TryDecodePosition(info.Substring(dataAt), latitude, longitude, symbolTable, symbolCode, extension, altitude, comment) Then
                    updatePacketError(callsign, packet, "Invalid object or item position")
                    Return
                End If
                ' An area object describes its shape in place of a data extension.
                Dim areaText As String = ""
                If symbolTable = "\" AndAlso symbolCode = "l" AndAlso AprsAreaObject.TryDescribe(comment, latitude, areaText) Then
                    comment = (areaText & " " & comment.Substring(AprsAreaObject.Length)).Trim()
                End If
                ShowPosition(name, path, destination, packet, source, direct, latitude, longitude, symbolTable, symbolCode, extension, altitude, comment,
                             If(info(0) = ";"c, "Object", "Item") & " from " & callsign)

            Case "_"
                ' Weather without a position, after an 8-character MMDDhhmm timestamp.
                comment = If(info.Length > 9, info.Substring(9), "")
                ShowWeather(callsign, path, destination, info, source, ParseWeather(comment))

            Case ">"
                Dim status As AprsStatusParser.ParsedStatus = AprsStatusParser.Parse(info.Substring(1))
                ShowWithoutPosition(callsign, path, destination, packet, source, direct,
                                    String.Join("; ", {status.Text}.Concat(status.DetailLines).Where(Function(line) line <> "")), "")

            Case "T"
                Dim title As String = "", lines As List(Of String) = Nothing
                If _telemetryService.TryDescribe(fromCall, info, title, lines) Then
                    ShowWithoutPosition(callsign, path, destination, packet, source, direct, "", title & ": " & String.Join(", ", lines))
                ElseIf info.StartsWith("T#") Then
                    updatePacketError(callsign, packet, "Invalid telemetry")
                Else
                    ShowLastHeardEntry("MSC", callsign, path, destination, info, source)
                End If

            Case ":"
                ProcessMessagePacket(fromCall, callsign, destination, path, info, packet, source, level)

            Case "$"
                ShowNmeaPosition(fromCall, callsign, path, destination, info, packet, source, direct)

            Case Else
                ' Queries, capabilities, user-defined and other formats are listed as they came.
                Log("processAPRSSentence: not decoded: " & packet)
                ShowLastHeardEntry("MSC", callsign, path, destination, info, source)
        End Select
    End Sub

    ''' <summary>
    ''' True when the same packet (source, destination and information field) was handled within
    ''' dupeCheckInSeconds. recentPackets keeps each packet with the time it was last handled.
    ''' </summary>
    Private Shared Function IsDuplicatePacket(key As String) As Boolean
        If recentPackets.Contains(key) Then
            If (DateTime.Now - CType(recentPackets(key), Dedupe).lastHeard).TotalSeconds < My.Settings.dupeCheckInSeconds Then Return True
            recentPackets.Remove(key)
        End If
        ' Entries out of the window are swept now and then, so the collection stays small.
        If recentPackets.Count > 1000 Then
            For Each expired As Dedupe In recentPackets.Cast(Of Dedupe)().Where(Function(d) (DateTime.Now - d.lastHeard).TotalSeconds >= My.Settings.dupeCheckInSeconds).ToList()
                recentPackets.Remove(expired.packet)
            Next
        End If
        recentPackets.Add(New Dedupe With {.packet = key, .lastHeard = DateTime.Now}, key)
        Return False
    End Function

    ''' <summary>
    ''' Reads an uncompressed or base-91 compressed position with its symbol, and the data extension
    ''' or compressed course/speed, range or altitude. Unknown values stay -1. comment is what follows.
    ''' </summary>
    Private Function TryDecodePosition(data As String, ByRef latitude As Double, ByRef longitude As Double, ByRef symbolTable As String, ByRef symbolCode As String,
                                       ByRef extension As PHG_CSE_SPD, ByRef altitude As Integer, ByRef comment As String) As Boolean
        extension = NoExtension()
        altitude = -1
        Dim position As Match = _reUncompressedPosition.Match(data)
        If position.Success Then
            ' Ambiguous digits are read as zeros.
            If Not functions.TryConvertToDecimalDegrees(position.Groups(1).Value.Replace(" "c, "0"c), position.Groups(2).Value, True, latitude) OrElse
               Not functions.TryConvertToDecimalDegrees(position.Groups(4).Value.Replace(" "c, "0"c), position.Groups(5).Value, False, longitude) Then Return False
            symbolTable = position.Groups(3).Value
            symbolCode = position.Groups(6).Value
            comment = data.Substring(position.Length)
            ' A weather station's wind and an area object's shape take the place of the extension.
            Dim found As Match = _reDataExtension.Match(comment)
            If Not found.Success OrElse symbolCode = "_" OrElse (symbolTable = "\" AndAlso symbolCode = "l") Then Return True
            comment = comment.Substring(7)
            If found.Groups(1).Success Then
                ' DFS gives a signal strength in place of the power.
                If found.Groups(1).Value = "PHG" Then extension.power = CInt(found.Groups(2).Value) ^ 2
                extension.height = 10 * 2 ^ CInt(found.Groups(3).Value)
                extension.gain = CInt(found.Groups(4).Value)
                extension.directivity = DirectivityNames(CInt(found.Groups(5).Value) Mod DirectivityNames.Length)
                ' The range estimate of the APRS specification, in miles.
                If extension.power > 0 Then extension.range = Math.Sqrt(2 * extension.height * Math.Sqrt(extension.power / 10 * 10 ^ (extension.gain / 10) / 2))
            ElseIf found.Groups(6).Success Then
                extension.range = CInt(found.Groups(6).Value)
            Else
                Integer.TryParse(found.Groups(7).Value, extension.course)
                Dim knots As Integer
                If Integer.TryParse(found.Groups(8).Value, knots) Then extension.speed = CInt(knots * KnotsToMph)
            End If
            Return True
        End If

        ' Compressed: table, 4+4 base-91 characters of latitude and longitude, symbol code, two
        ' characters of course/speed, range or altitude, and the compression type.
        If data.Length < 13 OrElse Not Regex.IsMatch(data, "^[/\\A-Za-j][!-{]{8}") Then Return False
        latitude = 90 - Base91Value(data.Substring(1, 4)) / 380926.0
        longitude = -180 + Base91Value(data.Substring(5, 4)) / 190463.0
        ' Overlay digits are sent as the letters a to j.
        symbolTable = If(data(0) >= "a"c AndAlso data(0) <= "j"c, ChrW(AscW(data(0)) - 49).ToString(), data(0).ToString())
        symbolCode = data(9).ToString()
        Dim c As Integer = AscW(data(10)) - 33, s As Integer = AscW(data(11)) - 33
        If data(10) <> " "c Then
            If ((AscW(data(12)) - 33) And &H18) = &H10 Then
                altitude = CInt(1.002 ^ (c * 91 + s))
            ElseIf c >= 0 AndAlso c <= 89 Then
                extension.course = c * 4
                extension.speed = CInt((1.08 ^ s - 1) * KnotsToMph)
            ElseIf c = 90 Then
                extension.range = 2 * 1.08 ^ s
            End If
        End If
        comment = data.Substring(13)
        Return True
    End Function

    Private Shared Function NoExtension() As PHG_CSE_SPD
        Return New PHG_CSE_SPD With {.power = -1, .height = -1, .gain = -1, .directivity = "", .course = -1, .speed = -1, .rate = -1, .range = -1}
    End Function

    Private Shared Function Base91Value(text As String) As Integer
        Dim value As Integer = 0
        For Each character As Char In text
            value = value * 91 + AscW(character) - 33
        Next
        Return value
    End Function

    ''' <summary>
    ''' Decodes a Mic-E packet: latitude, message code and longitude flags from the destination,
    ''' longitude, speed, course and symbol from the information field, then altitude and comment.
    ''' </summary>
    Private Shared Function DecodeMicE(destination As String, info As String) As MicE
        Dim result As New MicE
        Dim address As String = destination.Split("-"c)(0)
        If address.Length <> 6 OrElse info.Length < 9 OrElse info.Substring(1, 6).Any(Function(character) AscW(character) < 28) Then Return result
        Dim digits As String = ""
        Dim messageBits As Integer = 0
        Dim isCustom As Boolean = False
        For index As Integer = 0 To 5
            Dim character As Char = address(index)
            ' 0-9 and L carry a 0 bit, A-K a custom 1 bit, P-Z a standard 1 bit; K, L and Z are
            ' ambiguity spaces, read as zeros.
            If character >= "0"c AndAlso character <= "9"c Then
                digits &= character
            ElseIf character = "L"c Then
                digits &= "0"
            ElseIf (character >= "A"c AndAlso character <= "K"c) OrElse (character >= "P"c AndAlso character <= "Z"c) Then
                digits &= If(character = "K"c OrElse character = "Z"c, "0", ChrW(AscW(character) - If(character <= "K"c, 17, 32)).ToString())
                If index < 3 Then
                    messageBits = messageBits Or (4 >> index)
                    isCustom = isCustom OrElse character <= "K"c
                End If
            Else
                Return result
            End If
        Next
        result.latitude = (CInt(digits.Substring(0, 2)) + (CInt(digits.Substring(2, 2)) + CInt(digits.Substring(4, 2)) / 100.0) / 60.0) * If(address(3) >= "P"c, 1, -1)
        Dim degrees As Integer = AscW(info(1)) - 28 + If(address(4) >= "P"c, 100, 0)
        If degrees >= 180 AndAlso degrees <= 189 Then degrees -= 80 Else If degrees >= 190 AndAlso degrees <= 199 Then degrees -= 190
        Dim minutes As Integer = (AscW(info(2)) - 28) Mod 60
        result.longitude = (degrees + (minutes + (AscW(info(3)) - 28) / 100.0) / 60.0) * If(address(5) >= "P"c, -1, 1)
        Dim speedTens As Integer = AscW(info(4)) - 28, speedUnitsCourse As Integer = AscW(info(5)) - 28
        result.speed = CInt(((speedTens * 10 + speedUnitsCourse \ 10) Mod 800) * KnotsToMph)
        result.course = ((speedUnitsCourse Mod 10) * 100 + AscW(info(6)) - 28) Mod 400
        result.symbolCode = info(7).ToString()
        result.symbolTable = info(8).ToString()
        result.status = If(messageBits = 0, MicEEmergencyStatusText, If(isCustom, "Custom " & (7 - messageBits).ToString(), MicEStatusNames(7 - messageBits)))
        Dim text As String = info.Substring(9)
        result.altitude = -1
        Dim altitudeMatch As Match = _reMicEAltitude.Match(text)
        If altitudeMatch.Success AndAlso altitudeMatch.Index <= 1 Then
            result.altitude = CInt((Base91Value(altitudeMatch.Groups(1).Value) - 10000) * FeetPerMetre)
            text = text.Remove(altitudeMatch.Index, altitudeMatch.Length)
        End If
        ' The radio's type character leads the text; the newer radios end it with a 2-character code.
        If text <> "" AndAlso "`'>]".IndexOf(text(0)) >= 0 Then
            If (text(0) = "`"c OrElse text(0) = "'"c) AndAlso text.Length >= 3 Then text = text.Substring(0, text.Length - 2)
            text = text.Substring(1).TrimEnd("="c, "^"c)
        End If
        result.text = text
        result.valid = True
        Return result
    End Function

    ''' <summary>
    ''' Finishes a decoded position: altitude "/A=", DAO precision, comment telemetry and weather are
    ''' taken out of the comment, then the station goes to updatePosition and a sound is played when
    ''' it is new or has moved on.
    ''' </summary>
    Private Sub ShowPosition(callsign As String, path As String, destination As String, packet As String, source As dataSource, direct As Boolean,
                             latitude As Double, longitude As Double, symbolTable As String, symbolCode As String, extension As PHG_CSE_SPD,
                             altitude As Integer, comment As String, Optional status As String = "", Optional deviceText As String = "", Optional isEmergency As Boolean = False)
        Dim altitudeMatch As Match = _reAltitude.Match(comment)
        If altitudeMatch.Success Then
            altitude = CInt(altitudeMatch.Groups(1).Value)
            comment = comment.Remove(altitudeMatch.Index, altitudeMatch.Length)
        End If
        AprsCommentExtensions.ApplyDao(comment, latitude, longitude)
        Dim telemetryText As String = AprsCommentExtensions.ExtractTelemetry(comment)
        If symbolCode = "_" Then
            Dim weather As Weather = ParseWeather(comment)
            ' A compressed weather report gives the wind in its course/speed characters.
            If weather.WindDirection Is Nothing AndAlso extension.course > 0 Then
                weather.WindDirection = extension.course.ToString()
                weather.WindSpeed = extension.speed.ToString()
            End If
            ShowWeather(callsign, path, destination, comment, source, weather)
        End If
        Dim heardBefore As DateTime = StationLastHeard(callsign)
        updatePosition(callsign, path, latitude, longitude, altitude, comment.Trim(), status, destination, symbolTable, symbolCode, packet,
                       extension.power, extension.height, extension.gain, extension.directivity, extension.course, extension.speed, extension.rate, extension.range,
                       direct, source, False, deviceText, telemetryText, isEmergency)
        ' Only a report that reached the station list sounds; a filtered repeat stays silent.
        Dim heardNow As DateTime = StationLastHeard(callsign)
        If heardNow = heardBefore Then Return
        If heardBefore = DateTime.MinValue Then
            If My.Settings.soundNewRXEnabled Then play(My.Settings.soundNewRX)
        ElseIf My.Settings.soundUpdateRXEnabled Then
            play(My.Settings.soundUpdateRX)
        End If
    End Sub

    ''' <summary>
    ''' A weather report is kept for the station's map menu and listed with its readings in Last
    ''' Heard, unless it is my own weather station's report coming back.
    ''' </summary>
    Private Sub ShowWeather(callsign As String, path As String, destination As String, text As String, source As dataSource, weather As Weather)
        If IsLocalWeatherEcho(callsign) Then Return
        _latestWeather(callsign) = New StationWeather With {.Report = weather, .ReceivedAt = DateTime.Now}
        ShowLastHeardEntry("WTR", callsign, path, destination, text, source, BuildWeatherMenuLines(weather))
    End Sub

    ''' <summary>
    ''' The station's entry in the Weather ("WTR") or Other packets ("MSC") section of Last Heard, REP
    ''' or TCP as in updatePosition, replaced by each newer packet and kept in the same node cache.
    ''' Its lines are the given ones, or else the packet's path and text.
    ''' </summary>
    Private Sub ShowLastHeardEntry(kind As String, callsign As String, path As String, destination As String, text As String, source As dataSource,
                                   Optional lines As IEnumerable(Of String) = Nothing)
        Dim sectionKey As String = If(source = dataSource.APRSIS, "TCP:", "REP:") & kind
        Dim key As String = sectionKey & ":" & callsign
        Dim entry As New TreeNode(callsign) With {.Name = key, .ImageKey = My.Settings.defaultNodeSymbol, .SelectedImageKey = My.Settings.defaultNodeSymbol,
                                                  .Tag = New LastHeardEntryInfo(sectionKey, callsign, source, destination, path, text, GetRxTncNumber(source))}
        For Each line As String In If(lines, {"Path: " & path, "Text: " & text})
            entry.Nodes.Add(line, line, My.Settings.defaultNodeSymbol)
        Next
        Dim existing As TreeNode = Nothing
        Dim isExpanded As Boolean = _treeNodeCache.TryGetValue(key, existing) AndAlso existing.IsExpanded
        LastHeard.TreeView1.BeginUpdate()
        Try
            existing?.Remove()
            _treeNodeCache(key) = entry
            _lastHeardFilter.PlaceNewNode(entry)
            _lastHeardFilter.ReevaluateStation(source, callsign)
            If isExpanded Then entry.Expand()
        Finally
            LastHeard.TreeView1.EndUpdate()
        End Try
    End Sub

    Private Shared Function StationLastHeard(callsign As String) As DateTime
        Return If(stations.Contains(callsign), CType(stations(callsign), Report).lastHeard, DateTime.MinValue)
    End Function

    ''' <summary>
    ''' A status or telemetry report has no position: it refreshes the station's Last Heard entry at
    ''' the position and symbol it was last seen with, or without a position, and leaves the map alone.
    ''' </summary>
    Private Sub ShowWithoutPosition(callsign As String, path As String, destination As String, packet As String, source As dataSource, direct As Boolean, status As String, telemetryText As String)
        Dim known As New Report With {.comment = ""}
        If stations.Contains(callsign) Then known = CType(stations(callsign), Report)
        Dim symbolTable As String = If(known.symbol Is Nothing, "\", known.symbol.SymbolTable)
        Dim symbolCode As String = If(known.symbol Is Nothing, ".", known.symbol.SymbolCode)
        updatePosition(callsign, path, known.latitude, known.longitude, -1, known.comment, status, destination, symbolTable, symbolCode, packet,
                       -1, -1, -1, "", -1, -1, -1, -1, direct, source, True, "", telemetryText)
    End Sub

    ''' <summary>
    ''' Raw GPS sentences sent by a station. $xxRMC carries course and speed, which are kept for a
    ''' while so that the station's next $xxGGA, with its altitude, shows them too.
    ''' </summary>
    Private Sub ShowNmeaPosition(fromCall As String, callsign As String, path As String, destination As String, info As String, packet As String, source As dataSource, direct As Boolean)
        Dim fields As String() = info.Split("*"c)(0).Split(","c)
        Dim kind As String = If(fields(0).Length = 6, fields(0).Substring(3), "")
        Dim latitudeAt As Integer = If(kind = "RMC", 3, If(kind = "GGA", 2, -1))
        If latitudeAt < 0 OrElse fields.Length < 10 Then
            Log("processAPRSSentence: not decoded: " & packet)
            ShowLastHeardEntry("MSC", callsign, path, destination, info, source)
            Return
        End If
        Dim latitude, longitude, value As Double
        If Not functions.TryConvertToDecimalDegrees(fields(latitudeAt), fields(latitudeAt + 1), True, latitude) OrElse
           Not functions.TryConvertToDecimalDegrees(fields(latitudeAt + 2), fields(latitudeAt + 3), False, longitude) Then
            updatePacketError(callsign, packet, "Invalid NMEA position")
            Return
        End If
        Dim extension As PHG_CSE_SPD = NoExtension()
        Dim altitude As Integer = -1
        Dim motion As NmeaMotion
        SyncLock _nmeaMotionLock
            If kind = "RMC" Then
                motion.Course = If(TryParseWeatherNumber(fields(8), value), CInt(value), -1)
                motion.SpeedMph = If(TryParseWeatherNumber(fields(7), value), CInt(value * KnotsToMph), -1)
                motion.ReceivedUtc = DateTime.UtcNow
                If Not _nmeaMotionByStation.ContainsKey(fromCall) AndAlso _nmeaMotionByStation.Count >= NmeaMotionMaxStations Then
                    _nmeaMotionByStation.Remove(_nmeaMotionByStation.OrderBy(Function(entry) entry.Value.ReceivedUtc).First().Key)
                End If
                _nmeaMotionByStation(fromCall) = motion
            Else
                If TryParseWeatherNumber(fields(9), value) Then altitude = CInt(value * FeetPerMetre)
                If Not _nmeaMotionByStation.TryGetValue(fromCall, motion) OrElse (DateTime.UtcNow - motion.ReceivedUtc).TotalSeconds > NmeaMotionMaxAgeSeconds Then motion = New NmeaMotion With {.Course = -1, .SpeedMph = -1}
            End If
        End SyncLock
        extension.course = motion.Course
        extension.speed = motion.SpeedMph
        ShowPosition(callsign, path, destination, packet, source, direct, latitude, longitude, "\", ".", extension, altitude, "")
    End Sub

    ''' <summary>
    ''' Reads the weather fields at the start of text ("220/004g005t077r000p000P000h50b10132", or
    ''' "c220s004g005t077..." without a position), removes them from text and returns them as sent.
    ''' </summary>
    Private Shared Function ParseWeather(ByRef text As String) As Weather
        Dim weather As New Weather
        Dim consumed As Integer = 0
        Dim previousKey As String = ""
        Dim field As Match = _reWeatherField.Match(text)
        While field.Success
            consumed += field.Length
            Dim key As String = field.Groups("k").Value
            Dim value As String = If(field.Groups("v").Value.Trim("."c, " "c) = "", Nothing, field.Groups("v").Value)
            Select Case key
                Case "/"
                    weather.WindDirection = value
                    weather.WindSpeed = If(field.Groups("w").Value.Trim("."c, " "c) = "", Nothing, field.Groups("w").Value)
                Case "c" : weather.WindDirection = value
                    ' "s" right after "c" is the wind speed; anywhere else it is snowfall.
                Case "s" : If previousKey = "c" Then weather.WindSpeed = value Else weather.Snowfall = value
                Case "g" : weather.Gust = value
                Case "t" : weather.Temperature = value
                Case "r" : weather.RainfallHour = value
                Case "p" : weather.Rainfall24Hours = value
                Case "P" : weather.RainfallMidnight = value
                Case "h" : weather.Humidity = If(value = "00", "100", value)
                Case "b" : weather.Pressure = value
            End Select
            previousKey = key
            field = field.NextMatch()
        End While
        text = text.Substring(consumed)
        Return weather
    End Function

    ''' <summary>
    ''' True for my callsign; with aprsDontMatchSSID any SSID of my base callsign counts.
    ''' </summary>
    Private Shared Function IsMyCallsign(callsign As String) As Boolean
        If My.Settings.aprsDontMatchSSID Then Return BlocklistService.GetBaseCallsign(callsign) = BlocklistService.GetBaseCallsign(My.Settings.aprsMyCallsign)
        Return BlocklistService.Normalize(callsign) = BlocklistService.Normalize(My.Settings.aprsMyCallsign)
    End Function

    ''' <summary>
    ''' A message ":ADDRESSEE:text{nn": telemetry definitions, bulletins, acks and rejects of our
    ''' messages, and messages to me, which are stored, acknowledged, announced and perhaps answered.
    ''' Other stations' messages from APRS-IS may be gated to RF.
    ''' </summary>
    Private Sub ProcessMessagePacket(fromCall As String, callsign As String, destination As String, path As String, info As String, packet As String, source As dataSource, level As Integer)
        If info.Length < 11 OrElse info(10) <> ":"c Then
            updatePacketError(callsign, packet, "Invalid message addressee")
            Return
        End If
        Dim addressee As String = info.Substring(1, 9).Trim().ToUpperInvariant()
        Dim body As String = info.Substring(11)
        If source = dataSource.RF Then body = DecodeUtf8IfValid(body)
        ' "{nn" numbers the message; "{nn}aa" also acknowledges our message aa (reply-ack).
        Dim numbering As Match = _reMsgNumber.Match(body)
        Dim msgNumber As String = If(numbering.Success, numbering.Groups(1).Value, "")
        Dim text As String = If(numbering.Success, body.Substring(0, numbering.Index), body).TrimEnd()
        ' Bulletins, announcements and the messages and acks of other stations are listed as other packets.
        If Not IsMyCallsign(addressee) Then ShowLastHeardEntry("MSC", callsign, path, destination, info, source)
        ' Telemetry definitions are addressed to the station whose telemetry they describe.
        If _telemetryService.TryStoreDefinition(addressee, text) Then Return
        Dim via As MessageVia = If(source = dataSource.APRSIS, MessageVia.AprsIs, MessageVia.RF)

        If Not IsMyCallsign(addressee) Then
            If addressee.StartsWith("BLN") OrElse addressee.StartsWith("NWS-") OrElse addressee.StartsWith("NWS_") OrElse _groupBroadcastAddressees.Contains(addressee) Then
                MessageStore.UpsertBulletin(New AprsMessage With {.FromCall = fromCall, .ToCall = addressee, .Body = text, .MsgNumber = msgNumber, .Via = via, .TncPort = ReplyTncNumber,
                                            .MessageType = If(addressee.StartsWith("NWS"), AprsMessageType.NwsBulletin, AprsMessageType.Bulletin)})
                MessagingForm.OnStoreChanged(MessageFolder.Bulletins)
            ElseIf source = dataSource.APRSIS AndAlso level = 0 Then
                TxIGate(fromCall, destination, path, info, addressee)
            End If
            Return
        End If

        Dim receipt As Match = _reAckRej.Match(text)
        If receipt.Success Then
            ApplyMessageReceipt(fromCall, receipt.Groups(2).Value, receipt.Groups(1).Value.ToLowerInvariant() = "rej")
            Return
        End If
        If numbering.Success AndAlso numbering.Groups(2).Value <> "" Then ApplyMessageReceipt(fromCall, numbering.Groups(2).Value, False)
        If BlocklistService.TryRecordBlock(fromCall) Then
            Log("processAPRSSentence: message from blocked station " & fromCall & " dropped: " & text)
            Return
        End If

        ' The sender repeats a numbered message until our ack reaches it, so each copy is acked.
        If msgNumber <> "" Then
            Dim ackKey As String = fromCall & "|" & msgNumber
            Dim lastAck As DateTime
            If Not _lastAckSent.TryGetValue(ackKey, lastAck) OrElse (DateTime.Now - lastAck).TotalSeconds >= AckSuppressionWindowSeconds Then
                For Each expired As String In _lastAckSent.Where(Function(entry) (DateTime.Now - entry.Value).TotalSeconds >= AckSuppressionWindowSeconds).Select(Function(entry) entry.Key).ToList()
                    _lastAckSent.Remove(expired)
                Next
                _lastAckSent(ackKey) = DateTime.Now
                sendAck(fromCall, msgNumber, source, ReplyTncNumber)
            End If
        End If
        ' A copy that is already stored (through another iGate or a retry) is not stored again.
        Dim window As Double = If(msgNumber = "", UnnumberedMessageDedupeWindowSeconds, NumberedMessageDedupeWindowMinutes * 60)
        If MessageStore.Inbox.Concat(MessageStore.Ansrvr).Any(Function(m) BlocklistService.Normalize(m.FromCall) = BlocklistService.Normalize(fromCall) AndAlso
                m.Body = text AndAlso m.MsgNumber = msgNumber AndAlso (DateTime.Now - m.Timestamp).TotalSeconds < window) Then Return

        _inMessages += 1
        Dim message As New AprsMessage With {.FromCall = fromCall, .ToCall = addressee, .Body = text, .MsgNumber = msgNumber, .Via = via, .TncPort = ReplyTncNumber}
        Dim isGroupChat As Boolean = AnsrvrService.IsGroupChat(fromCall, text)
        Dim groupName As String = AnsrvrService.HandleInbound(fromCall, text)
        If groupName <> "" OrElse AnsrvrProtocol.IsServerCallsign(fromCall) Then
            message.GroupName = groupName
            MessageStore.Add(message, MessageFolder.Ansrvr)
            MessagingForm.OnStoreChanged(MessageFolder.Ansrvr)
            NotifyAnsrvrGroupMessage(fromCall, groupName, If(isGroupChat, AnsrvrProtocol.Parse(text, False).Text, text))
        Else
            MessageStore.Add(message, MessageFolder.Inbox)
            MessagingForm.OnStoreChanged(MessageFolder.Inbox)
            UpdateMsgStatusLabel()
            If IsThreadLayoutChosen AndAlso My.Settings.messageThreadAutoPopUp AndAlso IsConversationAddressee(fromCall) Then
                OpenMessageThread(fromCall)
            Else
                ShowMessageToast(fromCall, text)
            End If
        End If
        If My.Settings.soundRXMessageEnabled Then play(My.Settings.soundRXMessage)

        ' The automatic answer goes to a station once per cooldown, never to a group or an answer;
        ' "While Driving" answers only while I am moving.
        If Not My.Settings.messageAutoAnswerEnabled OrElse isGroupChat OrElse groupName <> "" OrElse AnsrvrProtocol.IsServerCallsign(fromCall) OrElse text.StartsWith("AA:") OrElse
           (My.Settings.messageAutoAnswer = "While Driving" AndAlso _mySpeed = 0) Then Return
        Dim lastAnswer As DateTime
        If _lastAutoAnswerSent.TryGetValue(fromCall, lastAnswer) AndAlso (DateTime.Now - lastAnswer).TotalMinutes < AutoAnswerCooldownMinutes Then Return
        _lastAutoAnswerSent(fromCall) = DateTime.Now
        sendMessage(fromCall, My.Settings.messageAutoAnswerMessage, "", source, ReplyTncNumber, True)
    End Sub

    ''' <summary>
    ''' An ack or rej for one of our numbered messages marks it in the Sent folder and ends its retries.
    ''' </summary>
    Private Sub ApplyMessageReceipt(fromCall As String, msgNumber As String, isRejected As Boolean)
        _pendingRetries.Remove(PendingRetryKey(fromCall, msgNumber))
        If If(isRejected, MessageStore.RejectMessage(msgNumber, fromCall), MessageStore.AcknowledgeMessage(msgNumber, fromCall)) Then MessagingForm.OnStoreChanged(MessageFolder.Sent)
        Log("processAPRSSentence: message " & msgNumber & " to " & fromCall & If(isRejected, " rejected", " acknowledged"))
    End Sub

    ''' <summary>
    ''' True when a path element, without its "*", is one of the tokens.
    ''' </summary>
    Private Shared Function HasPathToken(path As String, tokens As String()) As Boolean
        Return path.Split(","c).Any(Function(element) tokens.Contains(element.Trim().TrimEnd("*"c).ToUpperInvariant()))
    End Function

    ''' <summary>
    ''' RX iGate: a packet heard on RF goes to APRS-IS with "qAR,MYCALL" added, when the receiving
    ''' TNC gates (only direct packets, if so set) and the path allows it. The information field is
    ''' forwarded byte for byte.
    ''' </summary>
    Private Sub RxIGate(header As String, path As String, info As String, direct As Boolean)
        If Not _APRSISConnected OrElse Not _iGateLoggedIn OrElse Not My.Settings.aprsISiGateEnabled Then Return
        Dim settings As TncSettings = TncSettings.Load(If(_currentRxTncNumber = 2, 2, 1))
        If Not settings.RxGateEnabled OrElse (settings.RxGateDirectOnly AndAlso Not direct) OrElse HasPathToken(path, RxIGateExcludedPathTokens) Then Return
        APRSISWriteRelay(header & ",qAR," & My.Settings.aprsMyCallsign.Replace("Ø", "0").ToUpperInvariant() & ":", info)
    End Sub

    ''' <summary>
    ''' True when the station was heard on RF (directly, if asked) within the heard window.
    ''' </summary>
    Private Function IsHeardOnRf(callsign As String, directOnly As Boolean) As Boolean
        Dim heardAt As DateTime
        SyncLock _txIGateLock
            Return If(directOnly, _rfDirectHeard, _rfAnyHeard).TryGetValue(callsign, heardAt) AndAlso (DateTime.Now - heardAt).TotalMinutes <= My.Settings.aprsISTxIGateHeardWindowMinutes
        End SyncLock
    End Function

    ''' <summary>
    ''' TX iGate: a message from APRS-IS for a station heard on RF (addressee given), or the courtesy
    ''' position of a station whose message was just gated (addressee ""), is sent on the first TNC
    ''' that may gate, within its rate limits, as a third-party packet with the bytes as received.
    ''' </summary>
    Private Sub TxIGate(fromCall As String, destination As String, path As String, info As String, addressee As String)
        Dim tncNumbers As Integer() = TxIGateTncNumbers
        If addressee = "" Then
            SyncLock _txIGateLock
                Dim credit As CourtesyCredit = Nothing
                If Not _txIGateCourtesyRemaining.TryGetValue(fromCall, credit) Then Return
                credit.Remaining -= 1
                If credit.Remaining <= 0 Then _txIGateCourtesyRemaining.Remove(fromCall)
                tncNumbers = {credit.TncNumber}
            End SyncLock
        End If
        If Not _iGateLoggedIn OrElse Not My.Settings.aprsISTxIGateEnabled OrElse IsMyCallsign(fromCall) OrElse HasPathToken(path, TxIGateExcludedPathTokens) OrElse IsHeardOnRf(fromCall, False) Then Return
        For Each tncNumber As Integer In tncNumbers
            Dim settings As TncSettings = TncSettings.Load(tncNumber)
            If Not settings.TxIGateAllowed OrElse Not IsTncConnectedFor(tncNumber) Then Continue For
            If addressee <> "" AndAlso Not IsHeardOnRf(addressee, settings.TxIGateRequireDirectHeard) Then Continue For
            SyncLock _txIGateLock
                Dim sent As List(Of DateTime) = Nothing
                If Not _txIGateSendTimestamps.TryGetValue(tncNumber, sent) Then
                    sent = New List(Of DateTime)
                    _txIGateSendTimestamps(tncNumber) = sent
                End If
                sent.RemoveAll(Function(sentAt) (DateTime.Now - sentAt).TotalMinutes >= 5)
                If sent.Count >= settings.TxIGateRateLimit5Min OrElse sent.Where(Function(sentAt) (DateTime.Now - sentAt).TotalMinutes < 1).Count() >= settings.TxIGateRateLimit1Min Then
                    Log("TX iGate: rate limit of " & TncDisplayName(tncNumber) & " reached, not gated: " & fromCall & ">" & destination & ":" & info)
                    Continue For
                End If
                sent.Add(DateTime.Now)
            End SyncLock
            Dim rawInfo As String = If(_currentAprsIsRawLine Is Nothing, ToRfByteString(info), _currentAprsIsRawLine.Substring(_currentAprsIsRawLine.IndexOf(":"c) + 1))
            Dim rfPacket As String = BuildRfPacket("}", tncNumber, Nothing, settings.TxIGateViaPath) & fromCall & ">" & destination & ",TCPIP," &
                                     My.Settings.aprsMyCallsign.Replace("Ø", "0").ToUpperInvariant() & "*:" & rawInfo
            If TransmitOnRf(rfPacket, TncPacketKind.Message, tncNumber) AndAlso addressee <> "" AndAlso My.Settings.aprsISTxIGateCourtesyPosCount > 0 Then
                SyncLock _txIGateLock
                    _txIGateCourtesyRemaining(fromCall) = New CourtesyCredit(My.Settings.aprsISTxIGateCourtesyPosCount, tncNumber)
                End SyncLock
            End If
            Exit For
        Next
    End Sub

End Class
