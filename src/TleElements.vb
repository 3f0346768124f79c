Imports System.Globalization

''' <summary>
''' One satellite's orbital elements, as given by a two-line element set (as
''' published by celestrak.org, for example). The two lines look like:
''' <example>
''' <code>
'''  1 23611U 95029B   05094.37393801  .00000240  00000-0  31765-4 0  1150
'''  2 23611 098.5686 163.9548 0013216 312.2949 047.7242 14.29938666503410
''' </code>
''' </example>
''' The satellite's name, on the line before, is optional.
''' </summary>
Public NotInheritable Class TleElements

    ''' <summary>
    ''' Orbits with a period shorter than this, in minutes, are near-Earth orbits,
    ''' which the SGP4 propagator used for the ground track can handle.
    ''' </summary>
    Public Const NearEarthPeriodLimitMinutes As Double = 225

    ''' <summary>
    ''' Elements are used for prediction no further than this number of days from their epoch.
    ''' </summary>
    Public Const MaximumUsableAgeDays As Double = 14

    ''' <summary>The number of minutes in a day.</summary>
    Private Const MinutesPerDay As Double = 24 * 60

    ''' <summary>The number of characters covered by a line's checksum; the checksum digit follows them.</summary>
    Private Const ChecksumLength As Integer = 68

    ''' <summary>
    ''' Parses and validates two-line element sets and holds the numbers read from them. ParseMany
    ''' splits text into lines, finds each pair numbered 1 and 2, picks up a name line directly
    ''' before it, and hands the pair to TryParse. TryParse checks length, numbering, checksums and
    ''' matching catalogue numbers before reading the fixed columns into a new instance through the
    ''' private constructor. The fields are set only in that constructor, so an instance never
    ''' changes after parsing. PeriodMinutes, IsNearEarth and IsUsableAt then decide whether the
    ''' propagator may use the elements at a given time.
    ''' </summary>
    Private _Name, _Line1, _Line2 As String
    Private _NoradId As Integer
    Private _EpochUtc As DateTime
    Private _InclinationDegrees, _RightAscensionDegrees, _Eccentricity,
        _ArgumentOfPerigeeDegrees, _MeanAnomalyDegrees, _MeanMotionRevolutionsPerDay,
        _BStar As Double

    ''' <summary>The common name of the satellite, which may be the empty string.</summary>
    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>The satellite's NORAD catalogue number.</summary>
    Public ReadOnly Property NoradId() As Integer
        Get
            Return _NoradId
        End Get
    End Property

    ''' <summary>The first line of the element set, as read.</summary>
    Public ReadOnly Property Line1() As String
        Get
            Return _Line1
        End Get
    End Property

    ''' <summary>The second line of the element set, as read.</summary>
    Public ReadOnly Property Line2() As String
        Get
            Return _Line2
        End Get
    End Property

    ''' <summary>The epoch of the elements — the time for which they hold. (UTC.)</summary>
    Public ReadOnly Property EpochUtc() As DateTime
        Get
            Return _EpochUtc
        End Get
    End Property

    ''' <summary>The inclination of the orbit to the equator, in degrees.</summary>
    Public ReadOnly Property InclinationDegrees() As Double
        Get
            Return _InclinationDegrees
        End Get
    End Property

    ''' <summary>The right ascension of the ascending node, in degrees.</summary>
    Public ReadOnly Property RightAscensionDegrees() As Double
        Get
            Return _RightAscensionDegrees
        End Get
    End Property

    ''' <summary>The eccentricity of the orbit.</summary>
    Public ReadOnly Property Eccentricity() As Double
        Get
            Return _Eccentricity
        End Get
    End Property

    ''' <summary>The argument of perigee, in degrees.</summary>
    Public ReadOnly Property ArgumentOfPerigeeDegrees() As Double
        Get
            Return _ArgumentOfPerigeeDegrees
        End Get
    End Property

    ''' <summary>The mean anomaly at epoch, in degrees.</summary>
    Public ReadOnly Property MeanAnomalyDegrees() As Double
        Get
            Return _MeanAnomalyDegrees
        End Get
    End Property

    ''' <summary>The mean motion, in revolutions per day.</summary>
    Public ReadOnly Property MeanMotionRevolutionsPerDay() As Double
        Get
            Return _MeanMotionRevolutionsPerDay
        End Get
    End Property

    ''' <summary>The B* drag term, in inverse earth radii.</summary>
    Public ReadOnly Property BStar() As Double
        Get
            Return _BStar
        End Get
    End Property

    ''' <summary>The period of the orbit, in minutes.</summary>
    Public ReadOnly Property PeriodMinutes() As Double
        Get
            ' TryParse rejects mean motion ≤ 0, so this is finite and positive; the sample's
            ' 14.29938666 rev/day gives about 100.7 minutes.
            Return MinutesPerDay / MeanMotionRevolutionsPerDay
        End Get
    End Property

    ''' <summary>True when the orbit is a near-Earth orbit.</summary>
    Public ReadOnly Property IsNearEarth() As Boolean
        Get
            ' 225 minutes is 6.4 revolutions per day, so any mean motion above 6.4 counts as
            ' near-Earth.
            Return PeriodMinutes < NearEarthPeriodLimitMinutes
        End Get
    End Property

    ''' <summary>Private constructor, used by the parser below.</summary>
    Private Sub New(name As String, noradId As Integer, line1 As String, line2 As String,
                    epochUtc As DateTime, inclination As Double, rightAscension As Double,
                    eccentricity As Double, argumentOfPerigee As Double, meanAnomaly As Double,
                    meanMotion As Double, bStar As Double)
        _Name = name
        _NoradId = noradId
        _Line1 = line1
        _Line2 = line2
        _EpochUtc = epochUtc
        _InclinationDegrees = inclination
        _RightAscensionDegrees = rightAscension
        _Eccentricity = eccentricity
        _ArgumentOfPerigeeDegrees = argumentOfPerigee
        _MeanAnomalyDegrees = meanAnomaly
        _MeanMotionRevolutionsPerDay = meanMotion
        _BStar = bStar
    End Sub

    ''' <summary>
    ''' The number of days from the epoch to <paramref name="nowUtc"/>: negative
    ''' when the epoch is later.
    ''' </summary>
    Public Function AgeDays(nowUtc As DateTime) As Double
        ' Example: an epoch 10.5 days before nowUtc gives 10.5; an epoch 2 days after it gives −2.
        Return (nowUtc - EpochUtc).TotalDays
    End Function

    ''' <summary>True when these elements can be used for prediction at <paramref name="nowUtc"/>.</summary>
    Public Function IsUsableAt(nowUtc As DateTime) As Boolean
        ' The age limit applies on both sides of the epoch, so an epoch 15 days ahead is rejected
        ' just like one 15 days old.
        Return IsNearEarth AndAlso Math.Abs(AgeDays(nowUtc)) <= MaximumUsableAgeDays
    End Function

    ''' <summary>
    ''' Gives the element sets in the given text: pairs of lines numbered 1 and 2,
    ''' each optionally preceded by a name line.
    ''' </summary>
    Public Shared Function ParseMany(text As String) As List(Of TleElements)
        Dim elements As New List(Of TleElements)
        ' Null, empty or blank text gives an empty list rather than an error.
        If String.IsNullOrWhiteSpace(text) Then Return elements

        ' Removing CR first lets CRLF and LF text split the same way; empty lines are kept, so
        ' indexes stay in step with the text.
        Dim lines As String() = text.Replace(vbCr, String.Empty).Split({CChar(vbLf)}, StringSplitOptions.None)

        Dim index As Integer = 0
        ' The loop stops one line early so that index + 1 is always a valid line.
        Do While index < lines.Length - 1
            ' TrimEnd drops trailing spaces so the "1 " and "2 " tests and the length checks see
            ' the line as published.
            Dim line1 As String = lines(index).TrimEnd
            Dim line2 As String = lines(index + 1).TrimEnd

            If line1.StartsWith("1 ", StringComparison.Ordinal) AndAlso line2.StartsWith("2 ", StringComparison.Ordinal) Then
                Dim name As String = String.Empty

                ' A name line directly precedes the two lines.
                If index > 0 Then
                    Dim candidate As String = lines(index - 1).TrimEnd
                    If Not candidate.StartsWith("1 ", StringComparison.Ordinal) AndAlso
                       Not candidate.StartsWith("2 ", StringComparison.Ordinal) Then
                        name = candidate.Trim
                    End If
                End If

                Dim element As TleElements = Nothing
                Dim problem As String = Nothing
                ' A pair that fails TryParse is dropped without notice; its problem text is not
                ' kept.
                If TryParse(name, line1, line2, element, problem) Then elements.Add(element)
                ' Both lines of a recognised pair are consumed even when parsing fails, so a line
                ' is never read as part of two pairs.
                index += 2
            Else
                ' A name line or any other line is passed over one at a time; names are picked up
                ' only from the pair that follows them.
                index += 1
            End If
        Loop

        Return elements
    End Function

    ''' <summary>
    ''' Makes an element set from the given name and two lines, verifying their
    ''' checksums. Returns False, saying why in <paramref name="problem"/>, when
    ''' the lines cannot be used.
    ''' </summary>
    Public Shared Function TryParse(name As String, line1 As String, line2 As String,
                                    ByRef elements As TleElements, ByRef problem As String) As Boolean
        ' The outputs are cleared first, so every False return leaves elements as Nothing.
        elements = Nothing
        problem = Nothing

        Try
            ' 69 characters are needed: 68 covered by the checksum plus the checksum digit at
            ' index 68. Longer lines are accepted and cut to 69 when stored.
            If line1 Is Nothing OrElse line2 Is Nothing OrElse line1.Length < 69 OrElse line2.Length < 69 Then
                problem = "a line is too short"
                Return False
            End If

            If line1(0) <> "1"c OrElse line2(0) <> "2"c Then
                problem = "the lines are not numbered 1 and 2"
                Return False
            End If

            If Not IsChecksumValid(line1) OrElse Not IsChecksumValid(line2) Then
                problem = "a checksum is wrong"
                Return False
            End If

            ' Columns 3–7 hold the catalogue number; Integer.Parse throws FormatException for
            ' non-digits, which the Catch below turns into a problem.
            Dim noradId As Integer = Integer.Parse(line1.Substring(2, 5).Trim, CultureInfo.InvariantCulture)

            If noradId <> Integer.Parse(line2.Substring(2, 5).Trim, CultureInfo.InvariantCulture) Then
                problem = "the two lines are for different satellites"
                Return False
            End If

            ' Columns 19–20 hold the two-digit year of the epoch, and the rest of the field is the
            ' day of the year with a fraction.
            Dim yearOfEpoch As Integer = Integer.Parse(line1.Substring(18, 2), CultureInfo.InvariantCulture)
            Dim dayOfYear As Double = ParseDouble(line1.Substring(20, 12))
            ' Years below 57 are read as 20yy and the others as 19yy: "05" becomes 2005 and "98"
            ' becomes 1998.
            Dim jan1 As New DateTime(If(yearOfEpoch < 57, 2000 + yearOfEpoch, 1900 + yearOfEpoch), 1, 1, 0, 0, 0, DateTimeKind.Utc)
            ' Day 1.0 is midnight at the start of the year, so one day is taken off: a day field
            ' of 94.5 lands 93.5 days after midnight on 1 January.
            Dim epochUtc As DateTime = jan1.AddDays(dayOfYear - 1)

            Dim inclination As Double = ParseDouble(line2.Substring(8, 8))
            Dim rightAscension As Double = ParseDouble(line2.Substring(17, 8))
            ' The eccentricity has an implied leading decimal point: the sample's "0013216"
            ' becomes 0.0013216.
            Dim eccentricity As Double = ParseDouble("0." + line2.Substring(26, 7).Trim)
            Dim argumentOfPerigee As Double = ParseDouble(line2.Substring(34, 8))
            Dim meanAnomaly As Double = ParseDouble(line2.Substring(43, 8))
            Dim meanMotion As Double = ParseDouble(line2.Substring(52, 11))
            ' B* uses the compressed exponent form: the sample's " 31765-4" becomes 0.31765 ×
            ' 10⁻⁴.
            Dim bStar As Double = ParseImpliedExponent(line1.Substring(53, 8))

            ' Eccentricity must lie in [0, 1), inclination in [0°, 180°] and mean motion above
            ' zero; the other angles are not range-checked.
            If meanMotion <= 0 OrElse eccentricity < 0 OrElse eccentricity >= 1 OrElse
               inclination < 0 OrElse inclination > 180 Then
                problem = "the orbit numbers are impossible"
                Return False
            End If

            ' A Nothing name becomes the empty string, and only the first 69 characters of each
            ' line are kept.
            elements = New TleElements((If(name, String.Empty)).Trim, noradId,
                                       line1.Substring(0, 69), line2.Substring(0, 69),
                                       epochUtc, inclination, rightAscension, eccentricity,
                                       argumentOfPerigee, meanAnomaly, meanMotion, bStar)
            Return True
        Catch ex As FormatException
            problem = "a number could not be read (" + ex.Message + ")"
            Return False
        Catch ex As OverflowException
            problem = "a number could not be read (" + ex.Message + ")"
            Return False
        Catch ex As ArgumentOutOfRangeException
            problem = "a number could not be read (" + ex.Message + ")"
            Return False
        End Try
    End Function

    ''' <summary>A line's checksum is the last digit of the sum of its digits, a "-" counting as one.</summary>
    Private Shared Function IsChecksumValid(line As String) As Boolean
        Dim sum As Integer = 0
        ' Only the first 68 characters count: each digit adds its value, each "-" adds one, and
        ' every other character adds nothing.
        For position As Integer = 0 To ChecksumLength - 1
            Dim character As Char = line(position)
            If character >= "0"c AndAlso character <= "9"c Then
                sum += Asc(character) - Asc("0"c)
            ElseIf character = "-"c Then
                sum += 1
            End If
        Next

        ' Digits summing to 123 need the checksum character "3"; a non-digit in the checksum place
        ' gives a value outside 0–9 and fails.
        Dim checksum As Integer = Asc(line(ChecksumLength)) - Asc("0"c)
        Return checksum >= 0 AndAlso checksum <= 9 AndAlso checksum = sum Mod 10
    End Function

    Private Shared Function ParseDouble(text As String) As Double
        ' NumberStyles.Float allows surrounding spaces, a sign, a decimal point and an exponent,
        ' and the invariant culture keeps "." as the decimal separator in every locale.
        Return Double.Parse(text.Trim, NumberStyles.Float, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads a number in the element set's compressed form: "[sign] digits sign
    ''' exponent", with an implied decimal point before the digits and a power of ten
    ''' as the exponent.
    ''' </summary>
    Private Shared Function ParseImpliedExponent(text As String) As Double
        Dim mantissa As String = text.Trim
        ' A blank field reads as zero.
        If mantissa.Length = 0 Then Return 0

        Dim sign As Double = 1
        ' A leading sign belongs to the whole number and is removed, so the later search finds
        ' only the exponent's sign.
        If mantissa(0) = "-"c Then
            sign = -1
            mantissa = mantissa.Substring(1)
        ElseIf mantissa(0) = "+"c Then
            mantissa = mantissa.Substring(1)
        End If

        ' Trace of "-11606-4": the leading "-" sets sign −1 and leaves "11606-4"; the last sign is
        ' at position 5, so the digits are "11606" and the exponent is −4, giving −0.11606 × 10⁻⁴.
        Dim signPosition As Integer = mantissa.LastIndexOfAny({"+"c, "-"c})
        Dim digits As String = mantissa
        Dim exponent As Integer = 0
        ' A sign at position 0 would leave no digits, so it is not taken as an exponent; with no
        ' exponent sign at all the result is just 0.digits.
        If signPosition > 0 Then
            digits = mantissa.Substring(0, signPosition)
            exponent = Integer.Parse(mantissa.Substring(signPosition), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture)
        End If

        Return sign * ParseDouble("0." + digits) * Math.Pow(10, exponent)
    End Function

End Class
