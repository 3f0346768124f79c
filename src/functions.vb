Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>
''' Helpers shared by the whole program: the debug log, the APRS symbol images, unit and
''' coordinate conversions, course and distance, the smart-beacon check and the KISS/TNC2
''' packet conversions. Called both as functions.X and unqualified.
''' </summary>
Module functions

#Region "Debug log"

    ''' <summary>
    ''' Serialises writes to the debug log, which is written from the UI thread and from the
    ''' reader threads alike.
    ''' </summary>
    Private ReadOnly _logLock As New Object()

    ''' <summary>
    ''' Appends one timestamped line to the debug log (debugLog in the data folder, the file
    ''' initLogfile starts). Nothing is written unless logging and debugging are both on. A
    ''' message starting with "!!" is an error. A failed write is dropped: logging never throws.
    ''' </summary>
    Public Sub Log(ByVal text As String)
        Try
            If Not (My.Settings.logEnabled AndAlso My.Settings.debugOn) Then Return

            ' The path is worked out before the lock is taken, because the first read of
            ' DataFolder sets up the data folder and may log itself.
            Dim logPath As String = Path.Combine(DataLocationService.DataFolder, My.Settings.debugLog)
            ' Example line: "2025-03-01 14:07:09.123  PinPoint starting..."
            Dim line As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) & "  " & text & Environment.NewLine

            SyncLock _logLock
                File.AppendAllText(logPath, line, Encoding.UTF8)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Symbols"

    ''' <summary>
    ''' Each table is one sheet of 16 columns and 6 rows of equal square cells, holding the codes
    ''' "!" (33) to DEL (127) row by row. The cell size is the sheet width / 16, so sheets of any
    ''' resolution can be dropped in.
    ''' </summary>
    Private Const SheetColumns As Integer = 16
    Private Const SheetRows As Integer = 6
    Private Const FirstSymbolCode As Integer = 33
    Private Const LastSymbolCode As Integer = 127

    ''' <summary>
    ''' The sheet file for each table, in the symbolFilePath folder with the miscSymbolSuffix
    ''' suffix: "/" primary, "\" alternate (also under overlays) and "|" the program's own icons.
    ''' </summary>
    Private ReadOnly SheetNames As New Dictionary(Of Char, String) From {
        {"/"c, "primary"}, {"\"c, "alternate"}, {"|"c, "misc"}}

    ''' <summary>
    ''' Symbols drawn facing east (heading 90) that turn with the station's course. All others
    ''' are drawn as they stand on the sheet.
    ''' </summary>
    Private Const PrimaryDirectionalCodes As String = "'<=>CFPRUXY^abfjksuv"
    Private Const AlternateDirectionalCodes As String = ">^ksuv"

    Private ReadOnly _symbolLock As New Object()
    Private ReadOnly _spriteSheets As New Dictionary(Of Char, Bitmap)
    Private _overlayFont As Font

    ''' <summary>
    ''' Returns a new icon of mapIconSizeInPixels square for symbolCode from symbolTable, which the
    ''' caller owns and disposes. The table is "/", "\" or "|"; an overlay character (0-9, A-Z)
    ''' gives the alternate symbol with the character drawn on it; anything else falls back to "/".
    ''' A code outside "!" to DEL gives an empty icon. Heading 0 means no course and 90 is the
    ''' sheet's own direction; other headings turn the directional symbols, mirrored when heading
    ''' west so they are never upside down. A missing sheet throws, which ends loadSymbols.
    ''' </summary>
    Public Function getIcon(ByVal symbolTable As String, ByVal symbolCode As String, ByVal heading As Integer) As Bitmap
        Dim iconSize As Integer = Math.Max(1, My.Settings.mapIconSizeInPixels)
        Dim icon As New Bitmap(iconSize, iconSize, PixelFormat.Format32bppArgb)

        Dim table As Char = If(String.IsNullOrEmpty(symbolTable), "/"c, symbolTable(0))
        Dim overlay As String = Nothing
        If (table >= "0"c AndAlso table <= "9"c) OrElse (table >= "A"c AndAlso table <= "Z"c) Then
            overlay = table
            table = "\"c
        ElseIf Not SheetNames.ContainsKey(table) Then
            table = "/"c
        End If

        Dim code As Integer = If(String.IsNullOrEmpty(symbolCode), 0, AscW(symbolCode(0)))
        If code < FirstSymbolCode OrElse code > LastSymbolCode Then Return icon

        Try
            SyncLock _symbolLock
                Dim sheet As Bitmap = GetSpriteSheet(table)
                Dim cellSize As Integer = sheet.Width \ SheetColumns
                Dim index As Integer = code - FirstSymbolCode
                Dim cellRect As New Rectangle((index Mod SheetColumns) * cellSize, (index \ SheetColumns) * cellSize, cellSize, cellSize)

                Dim isDirectional As Boolean = heading <> 0 AndAlso heading <> 90 AndAlso
                    If(table = "/"c, PrimaryDirectionalCodes, If(table = "\"c, AlternateDirectionalCodes, "")).IndexOf(ChrW(code)) >= 0

                Using cell As Bitmap = sheet.Clone(cellRect, PixelFormat.Format32bppArgb),
                      g As Graphics = Graphics.FromImage(icon),
                      attributes As New ImageAttributes()
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic
                    g.PixelOffsetMode = PixelOffsetMode.HighQuality
                    ' Tiling with flips keeps the scaled edge from fading into transparency.
                    attributes.SetWrapMode(WrapMode.TileFlipXY)

                    If isDirectional Then
                        ' Headings past 180 mirror the east-facing art to face west first, so
                        ' 270 is only mirrored and 225 is mirrored and turned 45° anticlockwise.
                        Dim isWestbound As Boolean = ((heading Mod 360) + 360) Mod 360 > 180
                        Dim half As Single = iconSize / 2.0F
                        g.TranslateTransform(half, half)
                        g.RotateTransform(If(isWestbound, heading - 270, heading - 90))
                        If isWestbound Then g.ScaleTransform(-1, 1)
                        g.TranslateTransform(-half, -half)
                    End If
                    g.DrawImage(cell, New Rectangle(0, 0, iconSize, iconSize), 0, 0, cellSize, cellSize, GraphicsUnit.Pixel, attributes)
                    g.ResetTransform()

                    If overlay IsNot Nothing Then DrawOverlay(g, overlay, iconSize)
                End Using
            End SyncLock
        Catch
            icon.Dispose()
            Throw
        End Try

        Return icon
    End Function

    ''' <summary>
    ''' Loads a table's sheet once and keeps it until DisposeSpriteSheets. The file is read into
    ''' memory so it stays unlocked, and symbolTransparentColor is made transparent.
    ''' </summary>
    Private Function GetSpriteSheet(ByVal table As Char) As Bitmap
        Dim sheet As Bitmap = Nothing
        If _spriteSheets.TryGetValue(table, sheet) Then Return sheet

        Dim sheetPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, My.Settings.symbolFilePath,
                                               SheetNames(table) & My.Settings.miscSymbolSuffix)
        Using stream As New MemoryStream(File.ReadAllBytes(sheetPath)),
              loaded As Image = Image.FromStream(stream)
            If loaded.Width < SheetColumns OrElse loaded.Height < (loaded.Width \ SheetColumns) * SheetRows Then
                Throw New InvalidDataException("The symbol sheet " & sheetPath & " is smaller than " & SheetColumns & " x " & SheetRows & " cells.")
            End If
            sheet = New Bitmap(loaded)
        End Using
        sheet.MakeTransparent(My.Settings.symbolTransparentColor)
        _spriteSheets.Add(table, sheet)
        Return sheet
    End Function

    ''' <summary>
    ''' Draws an overlay character in the middle of the icon: white with a dark outline, so it
    ''' reads on light and dark symbols alike.
    ''' </summary>
    Private Sub DrawOverlay(ByVal g As Graphics, ByVal overlay As String, ByVal iconSize As Integer)
        Dim fontSize As Single = Math.Max(6.0F, iconSize * 0.55F)
        If _overlayFont Is Nothing OrElse _overlayFont.Size <> fontSize Then
            _overlayFont?.Dispose()
            _overlayFont = New Font(FontFamily.GenericSansSerif, fontSize, FontStyle.Bold, GraphicsUnit.Pixel)
        End If

        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
        Using format As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            Dim area As New RectangleF(0, 0, iconSize, iconSize)
            For Each shift As Point In {New Point(-1, 0), New Point(1, 0), New Point(0, -1), New Point(0, 1)}
                g.DrawString(overlay, _overlayFont, Brushes.Black, New RectangleF(shift.X, shift.Y, iconSize, iconSize), format)
            Next
            g.DrawString(overlay, _overlayFont, Brushes.White, area, format)
        End Using
    End Sub

    ''' <summary>
    ''' Releases the cached sheets and the overlay font at exit. A later getIcon loads them again.
    ''' </summary>
    Public Sub DisposeSpriteSheets()
        SyncLock _symbolLock
            For Each sheet As Bitmap In _spriteSheets.Values
                sheet.Dispose()
            Next
            _spriteSheets.Clear()
            _overlayFont?.Dispose()
            _overlayFont = Nothing
        End SyncLock
    End Sub

#End Region

#Region "Units, dates and coordinates"

    Private Const KilometersPerMile As Double = 1.609344
    Private Const KnotsPerMph As Double = 0.868976
    Private Const MetersPerFoot As Double = 0.3048
    Private Const FeetPerMile As Double = 5280.0
    Private Const EarthRadiusKm As Double = 6371.0

    Public Function convertMilesToKilometers(ByVal miles As Double) As Double
        Return miles * KilometersPerMile
    End Function

    Public Function convertKilometersToMiles(ByVal kilometers As Double) As Double
        Return kilometers / KilometersPerMile
    End Function

    Public Function convertMilesToKnots(ByVal milesPerHour As Double) As Double
        Return milesPerHour * KnotsPerMph
    End Function

    Public Function convertFeetToMeters(ByVal feet As Double) As Double
        Return feet * MetersPerFoot
    End Function

    Public Function convertInchestoCm(ByVal inches As Double) As Double
        Return inches * 2.54
    End Function

    Public Function convertFahrenheittoCelsius(ByVal fahrenheit As Double) As Double
        Return (fahrenheit - 32.0) * 5.0 / 9.0
    End Function

    ''' <summary>
    ''' Local date and time for the detail texts, in the user's culture: the time alone for today
    ''' ("10:30 PM"), the short date and time otherwise.
    ''' </summary>
    Public Function FormatLocalDateTime(ByVal localTime As Date, ByVal includeSeconds As Boolean) As String
        Dim timeText As String = localTime.ToString(If(includeSeconds, "T", "t"), CultureInfo.CurrentCulture)
        If localTime.Date = Date.Today Then Return timeText
        Return localTime.ToString("d", CultureInfo.CurrentCulture) & " " & timeText
    End Function

    ''' <summary>
    ''' Haversine distance in kilometres on a sphere of radius 6371 km.
    ''' </summary>
    Public Function ComputeGreatCircleDistanceKm(ByVal lat1 As Double, ByVal lon1 As Double, ByVal lat2 As Double, ByVal lon2 As Double) As Double
        Dim dLat As Double = ToRadians(lat2 - lat1)
        Dim dLon As Double = ToRadians(lon2 - lon1)
        Dim a As Double = Math.Sin(dLat / 2) ^ 2 + Math.Cos(ToRadians(lat1)) * Math.Cos(ToRadians(lat2)) * Math.Sin(dLon / 2) ^ 2
        Return 2 * EarthRadiusKm * Math.Asin(Math.Min(1.0, Math.Sqrt(a)))
    End Function

    ''' <summary>
    ''' Initial great-circle course from point 1 to point 2 in whole degrees (0 to 360) and the
    ''' distance in miles. Altitudes are in feet; a height difference lengthens the distance to the
    ''' straight line between the two heights.
    ''' </summary>
    Public Sub getCourseAndDistance(ByVal lat1 As Double, ByVal lon1 As Double, ByVal alt1 As Double,
                                    ByVal lat2 As Double, ByVal lon2 As Double, ByVal alt2 As Double,
                                    ByRef course As Double, ByRef distance As Double)
        Dim phi1 As Double = ToRadians(lat1)
        Dim phi2 As Double = ToRadians(lat2)
        Dim dLon As Double = ToRadians(lon2 - lon1)
        Dim bearing As Double = Math.Atan2(Math.Sin(dLon) * Math.Cos(phi2),
                                           Math.Cos(phi1) * Math.Sin(phi2) - Math.Sin(phi1) * Math.Cos(phi2) * Math.Cos(dLon))
        course = Math.Round((bearing * 180.0 / Math.PI + 360.0) Mod 360.0)

        Dim groundMiles As Double = convertKilometersToMiles(ComputeGreatCircleDistanceKm(lat1, lon1, lat2, lon2))
        Dim heightMiles As Double = (alt2 - alt1) / FeetPerMile
        distance = Math.Sqrt(groundMiles * groundMiles + heightMiles * heightMiles)
    End Sub

    ''' <summary>
    ''' Latitude (kind 0) or longitude (kind 1) for display, in the gpsDisplayFormat chosen
    ''' (Main.gpsFormat) with N/S or E/W. displayPrecision is the number of decimals of decimal
    ''' degrees; minutes get two fewer and seconds four fewer, the same resolution on the ground.
    ''' </summary>
    Public Function formatDisplayDegrees(ByVal value As Double, ByVal kind As Integer) As String
        Dim hemisphere As String = If(kind = Main.ISLATITUDE, If(value < 0, "S", "N"), If(value < 0, "W", "E"))
        Dim precision As Integer = Math.Max(0, My.Settings.displayPrecision)
        Dim degrees As Double = Math.Abs(value)

        Select Case CType(My.Settings.gpsDisplayFormat, Main.gpsFormat)
            Case Main.gpsFormat.degreesDecimalMinutes
                Dim minutesDecimals As Integer = Math.Max(0, precision - 2)
                ' Rounding the whole value in minutes first carries 59.9999' over into the degrees.
                Dim totalMinutes As Double = Math.Round(degrees * 60.0, minutesDecimals)
                Dim wholeDegrees As Double = Math.Floor(totalMinutes / 60.0)
                Return wholeDegrees.ToString("0") & "° " & (totalMinutes - wholeDegrees * 60.0).ToString(DecimalFormat(minutesDecimals)) & "' " & hemisphere
            Case Main.gpsFormat.degreesMinutesSeconds
                Dim secondsDecimals As Integer = Math.Max(0, precision - 4)
                Dim totalSeconds As Double = Math.Round(degrees * 3600.0, secondsDecimals)
                Dim wholeDegrees As Double = Math.Floor(totalSeconds / 3600.0)
                Dim wholeMinutes As Double = Math.Floor((totalSeconds - wholeDegrees * 3600.0) / 60.0)
                Dim seconds As Double = totalSeconds - wholeDegrees * 3600.0 - wholeMinutes * 60.0
                Return wholeDegrees.ToString("0") & "° " & wholeMinutes.ToString("00") & "' " & seconds.ToString(DecimalFormat(secondsDecimals)) & """ " & hemisphere
            Case Else
                Return degrees.ToString("F" & precision.ToString(CultureInfo.InvariantCulture)) & "° " & hemisphere
        End Select
    End Function

    ''' <summary>
    ''' APRS uncompressed position text: latitude (kind 0) "DDMM.mmN", longitude (kind 1)
    ''' "DDDMM.mmW". Formatted in the current culture; the callers turn a decimal comma into ".".
    ''' </summary>
    Public Function convertDegreesToLORAN(ByVal value As Double, ByVal kind As Integer) As String
        Dim isLatitude As Boolean = kind = Main.ISLATITUDE
        Dim hemisphere As String = If(isLatitude, If(value < 0, "S", "N"), If(value < 0, "W", "E"))
        ' Rounded in hundredths of a minute first, so 49.99999° gives 5000.00N and not 4960.00N.
        Dim totalMinutes As Double = Math.Round(Math.Abs(value) * 60.0, 2)
        Dim wholeDegrees As Double = Math.Floor(totalMinutes / 60.0)
        Return wholeDegrees.ToString(If(isLatitude, "00", "000")) & (totalMinutes - wholeDegrees * 60.0).ToString("00.00") & hemisphere
    End Function

    ''' <summary>
    ''' Six-character Maidenhead locator, field and square upper case and subsquare lower case,
    ''' e.g. "FN31pr".
    ''' </summary>
    Public Function ConvertLatLonToGrid(ByVal lat As Double, ByVal lon As Double) As String
        ' Shifted to 0..360 and 0..180; the far edges are kept inside the last field.
        Dim x As Double = Math.Min(Math.Max(lon + 180.0, 0.0), 359.999999)
        Dim y As Double = Math.Min(Math.Max(lat + 90.0, 0.0), 179.999999)
        Return ChrW(AscW("A"c) + CInt(Math.Floor(x / 20.0))) & ChrW(AscW("A"c) + CInt(Math.Floor(y / 10.0))) &
            CInt(Math.Floor((x Mod 20.0) / 2.0)).ToString(CultureInfo.InvariantCulture) & CInt(Math.Floor(y Mod 10.0)).ToString(CultureInfo.InvariantCulture) &
            ChrW(AscW("a"c) + CInt(Math.Floor((x Mod 2.0) * 12.0))) & ChrW(AscW("a"c) + CInt(Math.Floor((y Mod 1.0) * 24.0)))
    End Function

    ''' <summary>
    ''' Reads an NMEA coordinate ("4916.45" with "N", "12311.12" with "W") into signed decimal
    ''' degrees. False, with result 0, for an empty or malformed field, a hemisphere that does not
    ''' fit the axis, minutes of 60 or more, or degrees past 90 (latitude) or 180 (longitude).
    ''' </summary>
    Public Function TryConvertToDecimalDegrees(ByVal field As String, ByVal hemisphere As String, ByVal isLatitude As Boolean, ByRef result As Double) As Boolean
        result = 0
        Dim raw As Double
        Dim side As String = If(hemisphere, "").Trim().ToUpperInvariant()
        If Not Double.TryParse(If(field, "").Trim(), NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, raw) Then Return False
        If Not If(isLatitude, side = "N" OrElse side = "S", side = "E" OrElse side = "W") Then Return False

        Dim degrees As Double = Math.Floor(raw / 100.0)
        Dim minutes As Double = raw - degrees * 100.0
        If minutes >= 60.0 Then Return False
        Dim value As Double = degrees + minutes / 60.0
        If value > If(isLatitude, 90.0, 180.0) Then Return False

        result = If(side = "S" OrElse side = "W", -value, value)
        Return True
    End Function

    ''' <summary>
    ''' Smart-beacon gate: True when the position has moved at least the distance threshold
    ''' (miles) or the course has turned more than the heading threshold (degrees) since the last
    ''' beacon. A threshold of 0 is off, and a heading of 0 (no course reported) is never compared.
    ''' With no position yet (0, 0) nothing is due.
    ''' </summary>
    Public Function checkForBeacon(ByVal lat As Double, ByVal lon As Double, ByVal heading As Double,
                                   ByVal lastLat As Double, ByVal lastLon As Double, ByVal lastHeading As Double,
                                   ByVal distanceThresholdMiles As Double, ByVal headingThresholdDegrees As Double) As Boolean
        If lat = 0 AndAlso lon = 0 Then Return False

        If distanceThresholdMiles > 0 AndAlso
           convertKilometersToMiles(ComputeGreatCircleDistanceKm(lastLat, lastLon, lat, lon)) >= distanceThresholdMiles Then Return True

        If headingThresholdDegrees > 0 AndAlso heading <> 0 AndAlso lastHeading <> 0 Then
            ' The turn is the smaller way round, so 350° to 10° is a 20° turn.
            Dim turn As Double = Math.Abs(heading - lastHeading) Mod 360.0
            If Math.Min(turn, 360.0 - turn) > headingThresholdDegrees Then Return True
        End If

        Return False
    End Function

    ''' <summary>Two whole digits and the given number of decimals: 2 gives "00.00", 0 gives "00".</summary>
    Private Function DecimalFormat(ByVal decimals As Integer) As String
        Return If(decimals = 0, "00", "00." & New String("0"c, decimals))
    End Function

    Private Function ToRadians(ByVal degrees As Double) As Double
        Return degrees * Math.PI / 180.0
    End Function

#End Region

#Region "KISS"

    ' KISS framing bytes and the AX.25 UI frame fields APRS uses.
    Private Const KissFend As Integer = &HC0
    Private Const KissFesc As Integer = &HDB
    Private Const KissTfend As Integer = &HDC
    Private Const KissTfesc As Integer = &HDD
    Private Const Ax25AddressLength As Integer = 7
    Private Const Ax25MaxDigipeaters As Integer = 8
    Private Const Ax25UiControl As Integer = &H3
    Private Const Ax25PollFinalBit As Integer = &H10
    Private Const Ax25NoLayer3Pid As Integer = &HF0
    ''' <summary>
    ''' In an SSID byte: bit 0 ends the address field, bits 1-4 are the SSID, bits 5-6 are
    ''' reserved (sent as 1) and bit 7 is the H bit of a digipeater (C bit of source/destination).
    ''' </summary>
    Private Const Ax25LastAddressBit As Integer = &H1
    Private Const Ax25ReservedBits As Integer = &H60
    Private Const Ax25HBit As Integer = &H80

    ''' <summary>
    ''' Decodes a KISS data frame holding an AX.25 UI frame, one char per byte as the TNC readers
    ''' pass it (FENDs around it or not, FESC escapes still in), into the TNC2 text
    ''' "SRC>DEST,DIGI1,DIGI2*:info". The "*" marks the last digipeater whose H bit is set; an
    ''' SSID of 0 is left out. Returns "" for anything that is not such a frame.
    ''' </summary>
    Public Function ConvertKISStoTNC2(ByVal kissFrame As String) As String
        Try
            Dim frame As String = If(kissFrame, "").Trim(ChrW(KissFend))
            Dim bytes As New List(Of Integer)(frame.Length)
            For i As Integer = 0 To frame.Length - 1
                Dim value As Integer = AscW(frame(i))
                If value > &HFF OrElse value = KissFend Then Return ""
                If value = KissFesc Then
                    i += 1
                    If i >= frame.Length Then Return ""
                    Select Case AscW(frame(i))
                        Case KissTfend : value = KissFend
                        Case KissTfesc : value = KissFesc
                        Case Else : Return ""
                    End Select
                End If
                bytes.Add(value)
            Next

            ' The command byte carries the port in its high nibble; only command 0 (data) holds a
            ' packet.
            If bytes.Count < 1 + 2 * Ax25AddressLength + 2 OrElse (bytes(0) And &HF) <> 0 Then Return ""

            Dim calls As New List(Of String)
            Dim lastRepeated As Integer = -1
            Dim position As Integer = 1
            Do
                If position + Ax25AddressLength > bytes.Count OrElse calls.Count = 2 + Ax25MaxDigipeaters Then Return ""
                Dim callsign As String = DecodeAx25Address(bytes, position)
                If callsign = "" Then Return ""
                Dim ssidByte As Integer = bytes(position + Ax25AddressLength - 1)
                If calls.Count >= 2 AndAlso (ssidByte And Ax25HBit) <> 0 Then lastRepeated = calls.Count
                calls.Add(callsign)
                position += Ax25AddressLength
                If (ssidByte And Ax25LastAddressBit) <> 0 Then Exit Do
            Loop
            If calls.Count < 2 OrElse position + 2 > bytes.Count Then Return ""
            If (bytes(position) And Not Ax25PollFinalBit) <> Ax25UiControl OrElse bytes(position + 1) <> Ax25NoLayer3Pid Then Return ""

            Dim text As New StringBuilder(calls(1) & ">" & calls(0))
            For i As Integer = 2 To calls.Count - 1
                text.Append(","c).Append(calls(i))
                If i = lastRepeated Then text.Append("*"c)
            Next
            text.Append(":"c)
            For i As Integer = position + 2 To bytes.Count - 1
                text.Append(ChrW(bytes(i)))
            Next
            ' A TNC may end the information field with CR or LF; TNC2 lines carry none.
            Return text.ToString().TrimEnd(ControlChars.Cr, ControlChars.Lf)
        Catch ex As Exception
            Log("!!Error in ConvertKISStoTNC2: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Encodes a TNC2 line "SRC>DEST,PATH:info" as a KISS data frame for kissPort, one char per
    ''' byte: FEND, command byte (port in the high nibble), the AX.25 addresses (a path entry
    ''' ending in "*" and all before it get the H bit), control 0x03, PID 0xF0, the info bytes and
    ''' FEND, with FEND and FESC escaped in between. Returns "" when the line cannot be encoded
    ''' (bad callsign or SSID, more than 8 digipeaters, a char above 0xFF).
    ''' </summary>
    Public Function ConvertTNC2toKISS(ByVal tnc2Line As String, ByVal kissPort As Integer) As String
        Try
            Dim colonIndex As Integer = If(tnc2Line, "").IndexOf(":"c)
            If colonIndex < 1 Then Return ""
            Dim header As String = tnc2Line.Substring(0, colonIndex)
            Dim info As String = tnc2Line.Substring(colonIndex + 1)

            Dim arrowIndex As Integer = header.IndexOf(">"c)
            If arrowIndex < 1 Then Return ""
            Dim fields As String() = header.Substring(arrowIndex + 1).Split(","c)
            If fields.Length - 1 > Ax25MaxDigipeaters Then Return ""

            ' Order on the air: destination, source, then the digipeaters.
            Dim addresses As New List(Of String) From {fields(0).Trim(), header.Substring(0, arrowIndex).Trim()}
            Dim lastRepeated As Integer = -1
            For i As Integer = 1 To fields.Length - 1
                Dim digi As String = fields(i).Trim()
                If digi.EndsWith("*", StringComparison.Ordinal) Then
                    digi = digi.TrimEnd("*"c)
                    lastRepeated = addresses.Count
                End If
                addresses.Add(digi)
            Next

            Dim frame As New List(Of Integer) From {(kissPort And &HF) << 4}
            For i As Integer = 0 To addresses.Count - 1
                ' A command frame: C bit set in the destination, clear in the source.
                Dim flags As Integer = If(i = 0 OrElse (i >= 2 AndAlso i <= lastRepeated), Ax25HBit, 0)
                If i = addresses.Count - 1 Then flags = flags Or Ax25LastAddressBit
                If Not EncodeAx25Address(addresses(i), flags, frame) Then Return ""
            Next
            frame.Add(Ax25UiControl)
            frame.Add(Ax25NoLayer3Pid)
            For Each ch As Char In info
                If AscW(ch) > &HFF Then Return ""
                frame.Add(AscW(ch))
            Next

            Dim text As New StringBuilder(frame.Count + 8)
            text.Append(ChrW(KissFend))
            For Each value As Integer In frame
                Select Case value
                    Case KissFend : text.Append(ChrW(KissFesc)).Append(ChrW(KissTfend))
                    Case KissFesc : text.Append(ChrW(KissFesc)).Append(ChrW(KissTfesc))
                    Case Else : text.Append(ChrW(value))
                End Select
            Next
            text.Append(ChrW(KissFend))
            Return text.ToString()
        Catch ex As Exception
            Log("!!Error in ConvertTNC2toKISS: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' One 7-byte address at start: six characters shifted left one bit (space padded) and the
    ''' SSID byte. Returns "CALL" or "CALL-SSID", or "" when a character is not A-Z, 0-9 or a
    ''' trailing space.
    ''' </summary>
    Private Function DecodeAx25Address(ByVal bytes As List(Of Integer), ByVal start As Integer) As String
        Dim callsign As New StringBuilder()
        For i As Integer = start To start + Ax25AddressLength - 2
            Dim ch As Char = ChrW(bytes(i) >> 1)
            If ch = " "c Then Continue For
            If Not ((ch >= "A"c AndAlso ch <= "Z"c) OrElse (ch >= "0"c AndAlso ch <= "9"c)) OrElse (bytes(i) And 1) <> 0 Then Return ""
            ' A space followed by more characters is not a valid callsign.
            If callsign.Length < i - start Then Return ""
            callsign.Append(ch)
        Next
        If callsign.Length = 0 Then Return ""
        Dim ssid As Integer = (bytes(start + Ax25AddressLength - 1) >> 1) And &HF
        Return callsign.ToString() & If(ssid = 0, "", "-" & ssid.ToString(CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' Appends "CALL" or "CALL-SSID" as a 7-byte address with the given H/C and end bits. False
    ''' for a callsign not of 1 to 6 letters and digits or an SSID outside 0-15.
    ''' </summary>
    Private Function EncodeAx25Address(ByVal address As String, ByVal flags As Integer, ByVal frame As List(Of Integer)) As Boolean
        Dim parts As String() = address.ToUpperInvariant().Split("-"c)
        Dim callsign As String = parts(0)
        Dim ssid As Integer = 0
        If parts.Length > 2 OrElse callsign.Length < 1 OrElse callsign.Length > 6 Then Return False
        If parts.Length = 2 AndAlso Not (Integer.TryParse(parts(1), NumberStyles.None, CultureInfo.InvariantCulture, ssid) AndAlso ssid <= 15) Then Return False
        For Each ch As Char In callsign
            If Not ((ch >= "A"c AndAlso ch <= "Z"c) OrElse (ch >= "0"c AndAlso ch <= "9"c)) Then Return False
        Next

        For Each ch As Char In callsign.PadRight(Ax25AddressLength - 1)
            frame.Add(AscW(ch) << 1)
        Next
        frame.Add(Ax25ReservedBits Or (ssid << 1) Or flags)
        Return True
    End Function

#End Region

    ''' <summary>
    ''' The screen's DPI, used where the forms scale their layout; Mono's WinForms has no Control.DeviceDpi.
    ''' </summary>
    Public Function ScreenDpi() As Integer
        Using screenGraphics As Graphics = Graphics.FromHwnd(IntPtr.Zero)
            Return CInt(screenGraphics.DpiX)
        End Using
    End Function

End Module
