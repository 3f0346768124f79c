''' <summary>
''' Builds APRS position reports as text from the values a caller fills into PositionReportData.
''' PositionEncoder.Encode rejects a missing or unusable position and then uses the chosen
''' BeaconPositionFormat to pick uncompressed, base-91 compressed or Mic-E encoding. It returns an
''' EncodedPosition. Only Mic-E fills its Destination, because that format carries the latitude and
''' flags in the destination address. Each encoder gives up comment space to any altitude or
''' course/speed field it adds, and it cuts the comment to fit. All the members are Shared and keep
''' no state between calls.
''' </summary>
Friend NotInheritable Class PositionReportData

    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property CourseDegrees As Double
    Public Property SpeedKnots As Double
    Public Property IncludeCourseSpeed As Boolean
    Public Property AltitudeFeet As Double
    Public Property IncludeAltitude As Boolean
    Public Property SymbolTable As Char = "/"c
    Public Property SymbolCode As Char = ">"c
    Public Property Comment As String = String.Empty
    ''' <summary>
    ''' Only the compressed encoder reads this flag, where it sets the current-fix bit of the type
    ''' byte.
    ''' </summary>
    Public Property IsGpsFixCurrent As Boolean = True

End Class

NotInheritable Class EncodedPosition

    Public ReadOnly Property Destination As String
    Public ReadOnly Property InfoField As String

    Friend Sub New(destination As String, infoField As String)

        Me.Destination = destination
        Me.InfoField = infoField

    End Sub

End Class

NotInheritable Class PositionEncoder

    ''' <summary>
    ''' Comment budgets for each format. The encoders subtract the width of any optional field they
    ''' add before they truncate the comment.
    ''' </summary>
    Friend Const MaximumUncompressedCommentLength As Integer = 43
    Friend Const MaximumCompressedCommentLength As Integer = 40
    Friend Const MaximumMicECommentLength As Integer = 43

    ''' <summary>
    ''' The width of "/A=" followed by six digits. A negative value is "/A=-" followed by five
    ''' digits, which is the same width.
    ''' </summary>
    Private Const AltitudeFieldLength As Integer = 9
    ''' <summary>
    ''' Three base-91 digits plus the closing "}".
    ''' </summary>
    Private Const MicEAltitudeFieldLength As Integer = 4
    ''' <summary>
    ''' The "ccc/sss" course and speed extension.
    ''' </summary>
    Private Const CourseSpeedFieldLength As Integer = 7
    Private Const Base91Offset As Integer = 33
    Private Const Base91Radix As Integer = 91
    Private Const FeetToMeters As Double = 0.3048
    ''' <summary>
    ''' Latitude and longitude scales for the compressed format. Latitude -90 gives 380926 × 180 =
    ''' 68,566,680, which still fits in four base-91 digits, whose largest value is 91^4 − 1 =
    ''' 68,574,960.
    ''' </summary>
    Private Const CompressedLatitudeScale As Double = 380926.0
    Private Const CompressedLongitudeScale As Double = 190463.0
    Private Const CompressedKnotsBase As Double = 1.08
    ''' <summary>
    ''' Parts of the compressed type byte: the origin value, the current-fix flag, and source values
    ''' that sit in bits 3–4 through csLength &lt;&lt; 3.
    ''' </summary>
    Private Const CompressionOriginSoftware As Integer = 2
    Private Const CompressionCurrentFixBit As Integer = 32
    Private Const CompressionSourceRmc As Integer = 3
    Private Const CompressionSourceGga As Integer = 2
    Private Const CompressedAltitudeBase As Double = 1.002

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns Nothing for a null report or an unusable position. Any format other than compressed
    ''' or Mic-E falls through to uncompressed.
    ''' </summary>
    Friend Shared Function Encode(report As PositionReportData, format As BeaconPositionFormat, status As MicEStatus) As EncodedPosition

        If report Is Nothing OrElse
            Not HasUsablePosition(report) Then

            Return Nothing

        End If

        Select Case format

            Case BeaconPositionFormat.CompressedBase91

                Return New EncodedPosition(Nothing, EncodeCompressed(report))

            Case BeaconPositionFormat.MicE

                Return EncodeMicE(report, status)

            Case Else

                Return New EncodedPosition(Nothing, EncodeUncompressed(report))

        End Select

    End Function

    ''' <summary>
    ''' Rejects NaN, the exact point 0,0 (which the code treats as having no fix), and coordinates
    ''' outside ±90/±180. An infinite value fails the range test.
    ''' </summary>
    Private Shared Function HasUsablePosition(report As PositionReportData) As Boolean

        If Double.IsNaN(report.Latitude) OrElse
            Double.IsNaN(report.Longitude) Then

            Return False

        End If

        If report.Latitude = 0.0 AndAlso report.Longitude = 0.0 Then

            Return False

        End If

        Return Math.Abs(report.Latitude) <= 90.0 AndAlso
            Math.Abs(report.Longitude) <= 180.0

    End Function

    ''' <summary>
    ''' Builds the text as "!", latitude, symbol table, longitude, symbol code, optional
    ''' course/speed, optional altitude and then the comment. With both optional fields present, the
    ''' comment limit is 43 − 9 − 7 = 27.
    ''' </summary>
    Friend Shared Function EncodeUncompressed(report As PositionReportData) As String

        Dim commentLimit As Integer = MaximumUncompressedCommentLength
        Dim altitudeField As String = String.Empty
        Dim courseSpeed As String = String.Empty

        If report.IncludeAltitude AndAlso report.AltitudeFeet <> 0.0 Then

            commentLimit -= AltitudeFieldLength
            altitudeField = FormatAprsAltitude(report.AltitudeFeet)

        End If

        If report.IncludeCourseSpeed AndAlso report.SpeedKnots <> 0.0 Then

            commentLimit -= CourseSpeedFieldLength
            ' The "000" format rounds and zero-pads, so course 45 and speed 12.6 become "045/013".
            courseSpeed = report.CourseDegrees.ToString("000", Globalization.CultureInfo.InvariantCulture) & "/" & report.SpeedKnots.ToString("000", Globalization.CultureInfo.InvariantCulture)

        End If

        Return "!" & FormatDegreesMinutes(report.Latitude, True) & report.SymbolTable & FormatDegreesMinutes(report.Longitude, False) & report.SymbolCode & courseSpeed & altitudeField & LimitComment(report.Comment, commentLimit)

    End Function

    ''' <summary>
    ''' Writes DDMM.mm for latitude or DDDMM.mm for longitude with a hemisphere letter. For example,
    ''' 48.5125 becomes "4830.75N" and -122.25 becomes "12215.00W".
    ''' </summary>
    Private Shared Function FormatDegreesMinutes(degrees As Double, isLatitude As Boolean) As String

        Dim direction As String         = If(isLatitude, If(degrees < 0.0, "S", "N"), If(degrees < 0.0, "W", "E"))
        Dim value As Double             = Math.Abs(degrees)
        Dim wholeDegrees As Double      = Math.Truncate(value)
        Dim minutes As Double           = Math.Round((value - wholeDegrees) * 60.0, 2)

        ' Rounding the minutes can reach 60.00. For example, 10.99999 gives 59.9994, which rounds
        ' to 60.00, so the code carries a degree and writes "1100.00N".
        If minutes >= 60.0 Then

            wholeDegrees += 1
            minutes = 0

        End If

        Return wholeDegrees.ToString(If(isLatitude, "00", "000"), Globalization.CultureInfo.InvariantCulture) & minutes.ToString("00.00", Globalization.CultureInfo.InvariantCulture) & direction

    End Function

    ''' <summary>
    ''' Rounds to whole feet and limits the value to the field width, so 1234.6 gives "/A=001235"
    ''' and -50 gives "/A=-00050".
    ''' </summary>
    Friend Shared Function FormatAprsAltitude(altitudeFeet As Double) As String

        Dim value As Long = CLng(Math.Round(altitudeFeet))

        If value < 0 Then

            Return "/A=-" & Math.Min(-value, 99999).ToString("00000", Globalization.CultureInfo.InvariantCulture)

        End If

        Return "/A=" & Math.Min(value, 999999).ToString("000000", Globalization.CultureInfo.InvariantCulture)

    End Function

    ''' <summary>
    ''' Altitude goes into the two cs bytes only when there is no course/speed and the altitude is
    ''' at least 1 foot. Otherwise it goes out as "/A=" text before the comment. Course/speed here
    ''' needs a speed above zero, whereas the uncompressed form only needs a nonzero speed.
    ''' </summary>
    Friend Shared Function EncodeCompressed(report As PositionReportData) As String

        Dim commentLimit            As Integer  = MaximumCompressedCommentLength
        Dim altitudeField           As String   = String.Empty
        Dim hasCourseSpeed          As Boolean  = report.IncludeCourseSpeed AndAlso report.SpeedKnots > 0.0
        Dim altitudeCode            As Integer  = -1

        If report.IncludeAltitude AndAlso report.AltitudeFeet <> 0.0 Then

            Dim altitude As Long = CLng(Math.Round(report.AltitudeFeet))

            If Not hasCourseSpeed AndAlso altitude >= 1L Then

                ' A logarithm in base 1.002. For 1000 ft, ln 1000 / ln 1.002 ≈ 3457.3, which
                ' rounds to 3457. The clamp at 8280 = 91² − 1 keeps the code within two base-91
                ' digits.
                altitudeCode = CInt(Math.Round(Math.Round(Math.Log(CDbl(altitude)) / Math.Log(CompressedAltitudeBase), MidpointRounding.AwayFromZero)))
                altitudeCode = Math.Max(0, Math.Min(8280, altitudeCode))

            Else

                commentLimit -= AltitudeFieldLength
                altitudeField = FormatAprsAltitude(report.AltitudeFeet)

            End If

        End If

        Dim symbolTable As Char = report.SymbolTable

        ' An overlay digit maps to a lowercase letter, so '3' becomes 'd'.
        If symbolTable >= "0"c AndAlso symbolTable <= "9"c Then

            symbolTable = ChrW(AscW("a"c) + (AscW(symbolTable) - AscW("0"c)))

        End If

        ' Both values count up from the north and west edges. Latitude 0 gives 380926 × 90 =
        ' 34,283,340.
        Dim latitude As Long = CLng(Math.Round(CompressedLatitudeScale * (90.0 - report.Latitude), MidpointRounding.AwayFromZero))
        Dim longitude As Long = CLng(Math.Round(CompressedLongitudeScale * (180.0 + report.Longitude), MidpointRounding.AwayFromZero))
        ' With no altitude and no course/speed, the cs bytes stay as two spaces and csLength stays
        ' 0.
        Dim csField As String = "  "
        Dim csLength As Integer = 0

        If altitudeCode >= 0 Then

            ' Continuing the 1000 ft example, 3457 \ 91 = 37 and 3457 Mod 91 = 90, which gives the
            ' characters 'F' and '{'. A csLength of 2 places the GGA source value in the type
            ' byte.
            csField = ChrW(Base91Offset + altitudeCode \ Base91Radix) & ChrW(Base91Offset + altitudeCode Mod Base91Radix)
            csLength = 2

        ElseIf hasCourseSpeed Then

            ' The course is stored in 4-degree steps. 270° gives 67.5, which rounds to 68. 359°
            ' gives 89.75, which rounds to 90 and wraps to 0.
            Dim course As Integer = (CInt(Math.Round((report.CourseDegrees Mod 360.0) / 4.0, MidpointRounding.AwayFromZero)) Mod 90)
            ' A logarithm in base 1.08 of (knots + 1). For 10 knots, ln 11 / ln 1.08 ≈ 31.2, which
            ' rounds to 31.
            Dim speed As Integer = CInt(Math.Round(Math.Log(report.SpeedKnots + 1.0) / Math.Log(CompressedKnotsBase), MidpointRounding.AwayFromZero))

            speed = Math.Max(0, Math.Min(90, speed))
            csField = ChrW(Base91Offset + course) & ChrW(Base91Offset + speed)
            csLength = 3

        End If

        ' A current fix with course/speed gives 32 Or (3 << 3) Or 2 = 58, which is written as
        ' character 91, '['.
        Dim typeByte As Integer = (If(report.IsGpsFixCurrent, CompressionCurrentFixBit, 0) Or (csLength << 3) Or CompressionOriginSoftware)

        Return "!" & symbolTable & EncodeBase91(latitude, 4) & EncodeBase91(longitude, 4) & report.SymbolCode & csField & ChrW(Base91Offset + typeByte) & altitudeField & LimitComment(report.Comment, commentLimit)

    End Function

    ''' <summary>
    ''' Clamps the value into 0 to 91^digits − 1 and writes the most significant digit first. For
    ''' example, 100 with 2 digits gives the characters 34 and 42, which are "\"*".
    ''' </summary>
    Private Shared Function EncodeBase91(value As Long, digits As Integer) As String

        Dim maximum             As Long = CLng(Math.Pow(Base91Radix, digits)) - 1
        Dim remaining As Long   = Math.Max(0, Math.Min(maximum, value))

        Dim encoded(digits - 1) As Char

        For index = digits - 1 To 0 Step -1

            encoded(index) = ChrW(Base91Offset + CInt(remaining Mod Base91Radix))
            remaining \= Base91Radix

        Next

        Return New String(encoded)

    End Function

    Friend Shared Function EncodeMicE(report As PositionReportData, status As MicEStatus) As EncodedPosition

        ' Both coordinates are turned into hundredths of minutes. For example, 48.5125 gives
        ' 291075, which splits into 48 degrees, 30 minutes and 75 hundredths, so the digits are
        ' 4,8,3,0,7,5.
        Dim latMmHm As Long     = CLng(Math.Round(Math.Abs(report.Latitude) * 6000.0, MidpointRounding.AwayFromZero))
        Dim lonMmHm As Long     = CLng(Math.Round(Math.Abs(report.Longitude) * 6000.0, MidpointRounding.AwayFromZero))
        Dim latDegrees As Integer           = CInt(latMmHm \ 6000L)
        Dim latMinutes As Integer           = CInt(latMmHm \ 100L Mod 60L)
        Dim latHundredths As Integer= CInt(latMmHm Mod 100L)
        Dim longitudeDegrees As Integer = CInt(lonMmHm \ 6000L)
        Dim longitudeMinutes As Integer = CInt(lonMmHm \ 100L Mod 60L)
        Dim longitudeHundredths As Integer = CInt(lonMmHm Mod 100L)

        Dim digits() As Integer = {latDegrees \ 10, latDegrees Mod 10, latMinutes \ 10, latMinutes Mod 10, latHundredths \ 10, latHundredths Mod 10}

        Dim messageBits(2) As Boolean

        messageBits = GetMicEMessageBits(status)

        Dim custom As Boolean     = (status >= MicEStatus.Custom0)
        Dim northern As Boolean   = (report.Latitude >= 0.0)
        ' This flag is set when 100 must be added back to the longitude degrees, which happens for
        ' 0–9 and for 100 and above.
        Dim longitudeOffset As Boolean = (longitudeDegrees <= 9 OrElse longitudeDegrees >= 100)
        Dim westernHemisphere As Boolean = (report.Longitude < 0.0)

        Dim destination As New System.Text.StringBuilder(6)

        ' Each destination character carries one latitude digit. A cleared flag writes '0'+digit.
        ' A set flag writes 'P'+digit, or 'A'+digit for the first three positions when the status
        ' is custom. In the example, a northern western position ends in "P7U".
        For index = 0 To 5

            Dim active As Boolean

            Select Case index

                Case 0 To 2

                    active = messageBits(index)

                Case 3

                    active = northern

                Case 4

                    active = longitudeOffset

                Case Else

                    active = westernHemisphere

            End Select

            If Not active Then

                destination.Append(ChrW(AscW("0"c) + digits(index)))

            ElseIf index <= 2 AndAlso custom Then

                destination.Append(ChrW(AscW("A"c) + digits(index)))

            Else

                destination.Append(ChrW(AscW("P"c) + digits(index)))

            End If

        Next

        Dim longitudeDegreesCode As Integer
        Dim longitudeMinutesCode As Integer
        Dim longitudeHundredthsCode As Integer

        ' Shifts the degrees into printable characters. 0–9 become 118–127, 10–99 become 38–127,
        ' 100–109 become 108–117, and 110–180 become 38–108, so 122 gives 50, which is '2'.
        If longitudeDegrees <= 9 Then

            longitudeDegreesCode = longitudeDegrees + 118

        ElseIf longitudeDegrees <= 99 Then

            longitudeDegreesCode = longitudeDegrees + 28

        ElseIf longitudeDegrees <= 109 Then

            longitudeDegreesCode = longitudeDegrees + 8

        Else

            longitudeDegreesCode = longitudeDegrees - 72

        End If

        ' Minutes under 10 are moved up by 60, so 5 gives 93 and 30 gives 58.
        longitudeMinutesCode = (If(longitudeMinutes < 10, longitudeMinutes + 60, longitudeMinutes) + 28)
        longitudeHundredthsCode = longitudeHundredths + 28

        ' Speed counts only when course/speed is included, and it is clamped to 0–799. A zero
        ' speed also forces the course to 0.
        Dim speedKnots As Integer = If(report.IncludeCourseSpeed, Math.Max(0, Math.Min(799, CInt(Math.Round(report.SpeedKnots, MidpointRounding.AwayFromZero)))), 0)
        Dim courseDegrees As Integer = Math.Max(0, Math.Min(360, CInt(Math.Round(report.CourseDegrees, MidpointRounding.AwayFromZero))))

        If speedKnots = 0 Then

            courseDegrees = 0

        End If

        ' For example, 25 knots at 90° gives 825 and 490. The three bytes are then 28+82 = 110
        ' 'n', 28+50+4 = 82 'R' and 28+90 = 118 'v'.
        Dim speedTens As Integer = If(speedKnots < 200, speedKnots + 800, speedKnots)
        Dim speedHundreds As Integer = courseDegrees + 400

        Dim speedDigit As Integer = 28 + speedTens \ 10
        Dim courseDigit As Integer = 28 + (speedTens Mod 10) * 10 + speedHundreds \ 100
        Dim courseHundreds As Integer = 28 + speedHundreds Mod 100

        Dim micECommentLimit As Integer = MaximumMicECommentLength
        Dim altitudeField As String = String.Empty

        If report.IncludeAltitude AndAlso report.AltitudeFeet <> 0.0 Then

            micECommentLimit -= MicEAltitudeFieldLength
            ' The altitude is in metres plus 10000, written as three base-91 digits. For example,
            ' 1000 ft becomes 305 m, then 10305, then "\"77}".
            altitudeField = EncodeBase91(CLng(Math.Round(report.AltitudeFeet * FeetToMeters, MidpointRounding.AwayFromZero)) + 10000L, 3) & "}"

        End If

        Dim infoField As New System.Text.StringBuilder()

        infoField.Append("`"c)
        infoField.Append(ChrW(longitudeDegreesCode)).Append(ChrW(longitudeMinutesCode)).Append(ChrW(longitudeHundredthsCode))
        infoField.Append(ChrW(speedDigit)).Append(ChrW(courseDigit)).Append(ChrW(courseHundreds))
        ' Mic-E puts the symbol code before the table, which is the reverse of the other two
        ' formats.
        infoField.Append(report.SymbolCode).Append(report.SymbolTable)
        infoField.Append(altitudeField).Append(LimitComment(report.Comment, micECommentLimit))

        Return New EncodedPosition(destination.ToString(), infoField.ToString())

    End Function

    ''' <summary>
    ''' Emergency leaves all three bits clear. For any other status the bits spell out 7 − value, so
    ''' value 1 gives 6, which is true, true, false.
    ''' </summary>
    Private Shared Function GetMicEMessageBits(status As MicEStatus) As Boolean()

        If status = MicEStatus.Emergency Then

            Return New Boolean(2) {}

        End If

        ' Custom statuses count from Custom0, so Custom0 maps like value 0. The code is 7 minus
        ' the value, so value 0 sets all three bits.
        Dim value As Integer = If(status >= MicEStatus.Custom0, CInt(status) - CInt(MicEStatus.Custom0), CInt(status))
        Dim messageCode As Integer = 7 - value

        Return {(messageCode And 4) <> 0,
                (messageCode And 2) <> 0,
                (messageCode And 1) <> 0}

    End Function

    ''' <summary>
    ''' A null or empty comment gives an empty string. A longer comment is cut to its first
    ''' maximumLength characters.
    ''' </summary>
    Private Shared Function LimitComment(comment As String, maximumLength As Integer) As String

        If String.IsNullOrEmpty(comment) Then

            Return String.Empty

        End If

        Return If(comment.Length > maximumLength, comment.Substring(0, maximumLength), comment)

    End Function

End Class
