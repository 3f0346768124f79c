Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Recognises and describes the leading tokens of an Object, Item or Station comment used to convey
''' frequency information (the APRS frequency spec).
''' </summary>
Friend NotInheritable Class AprsFrequencyInfo

    ' Transmit offsets are encoded in steps of 10 kHz.
    Private Const OffsetStepKilohertz As Integer = 10

    ' Standard CTCSS tone frequencies in Hertz.
    Private Shared ReadOnly CtcssTones As Double() = {67.0, 69.3, 71.9, 74.4, 77.0, 79.7, 82.5, 85.4,
        88.5, 91.5, 94.8, 97.4, 100.0, 103.5, 107.2, 110.9, 114.8, 118.8, 123.0, 127.3, 131.8, 136.5,
        141.3, 146.2, 151.4, 156.7, 162.2, 167.9, 173.8, 179.9, 186.2, 192.8, 203.5, 206.5, 210.7,
        218.1, 225.7, 229.1, 233.6, 241.8, 250.3, 254.1}

    ''' <summary>
    ''' An optional slash or space at the start of the comment, a frequency followed by "MHz", then optional
    ''' tone/DCS information and then optional range or offset information.
    ''' </summary>
    Private Shared ReadOnly FrequencyPattern As New Regex(
        "^[/\s]?(?<frequency>\d{2,3}\.\d{2,3})\s?MHz(?:\s+(?<tone>(?:[TtCcDd]\d{3})|[Tt]off|1750|l750))?" &
        "(?:\s+(?:[Rr](?<range>\d{1,3})(?<rangeUnit>[mkMK])|(?<offset>[+-]\d{3})))?",
        RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Only shared members are used, so no instance is needed.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates a succinct description of any frequency information included at the start of the given
    ''' comment. The empty string is returned if no frequency information was recognised.
    ''' </summary>
    Friend Shared Function TryDescribe(comment As String) As String
        If String.IsNullOrEmpty(comment) Then Return String.Empty

        ' The pattern is anchored at the start, so frequency information later in the comment is
        ' not recognised.
        Dim match As Match = FrequencyPattern.Match(comment)
        If Not match.Success Then Return String.Empty

        Dim frequency As Double
        If Not Double.TryParse(match.Groups("frequency").Value, NumberStyles.Float,
                CultureInfo.InvariantCulture, frequency) Then Return String.Empty

        Dim descriptions As New List(Of String)
        ' The "0.0##" format keeps one to three decimals: "146.520" becomes "146.52 MHz" and
        ' "145.500" becomes "145.5 MHz".
        descriptions.Add(frequency.ToString("0.0##", CultureInfo.InvariantCulture) & " MHz")

        ' Example: "146.520MHz T100 -060" gives "146.52 MHz, PL tone 100.0 Hz, offset -600 kHz".
        If match.Groups("tone").Success Then descriptions.Add(DescribeTone(match.Groups("tone").Value))

        ' Range and offset are alternatives in the pattern, so at most one of them is described.
        If match.Groups("range").Success Then
            ' Any unit other than k or K is reported as miles.
            Dim unit As String = If(match.Groups("rangeUnit").Value.ToUpperInvariant = "K", "km", "mi")
            ' Leading zeros are removed and an all-zero range is kept as "0": "R05k" gives "range
            ' 5 km" and "R0m" gives "range 0 mi".
            descriptions.Add("range " & match.Groups("range").Value.TrimStart("0"c).PadLeft(1, "0"c) & " " & unit)
        ElseIf match.Groups("offset").Success Then
            descriptions.Add(DescribeOffset(match.Groups("offset").Value))
        End If

        Return String.Join(", ", descriptions)
    End Function

    ''' <summary>
    ''' Describes a tone field of the form Tnnn (a PL tone), Cnnn (a CTCSS tone) or Dnnn (a DCS code), a
    ''' lower case letter marking it as narrow. Toff means that no tone is transmitted; 1750 and l750 denote
    ''' a 1750 Hz tone burst.
    ''' </summary>
    Private Shared Function DescribeTone(toneField As String) As String
        ' The special forms are handled first because they have no letter followed by a number.
        If String.Equals(toneField, "Toff", StringComparison.OrdinalIgnoreCase) Then
            Return "no tone"
        ElseIf toneField = "1750" Then
            Return "1750 Hz tone burst"
        ElseIf String.Equals(toneField, "l750", StringComparison.OrdinalIgnoreCase) Then
            Return "1750 Hz tone burst, narrow"
        End If

        Dim transmitFirstPacketOnly As Boolean = Char.IsLower(toneField(0))
        ' The pattern requires three digits after T, C or D, so this parse always has digits to
        ' read.
        Dim value As Integer = Integer.Parse(toneField.Substring(1), CultureInfo.InvariantCulture)
        Dim narrowness As String = If(transmitFirstPacketOnly, ", narrow", "")

        ' DCS codes keep their digits as written, so "D023" becomes "DCS code 023".
        If Char.ToUpperInvariant(toneField(0)) = "D"c Then Return "DCS code " & toneField.Substring(1) & narrowness

        Dim kind As String = If(Char.ToUpperInvariant(toneField(0)) = "C"c, "CTCSS tone", "PL tone")

        ' Match the whole number of Hertz to a standard CTCSS tone.
        For Each tone As Double In CtcssTones
            ' Each standard tone has a distinct whole-number part, so at most one tone can match;
            ' "T088" gives "PL tone 88.5 Hz".
            If CInt(Math.Floor(tone)) = value Then
                Return kind & " " & tone.ToString("0.0", CultureInfo.InvariantCulture) & " Hz" & narrowness
            End If
        Next

        ' A value with no standard tone is shown without a unit, so "C300" gives "CTCSS tone 300".
        Return kind & " " & value.ToString(CultureInfo.InvariantCulture) & narrowness
    End Function

    ''' <summary>
    ''' Describes an offset field (a sign and the offset in tens of kilohertz; 000 means simplex).
    ''' </summary>
    Private Shared Function DescribeOffset(offsetField As String) As String
        ' The sign is kept as written: "-060" gives "offset -600 kHz", while "+000" and "-000"
        ' both give "simplex".
        Dim value As Integer = Integer.Parse(offsetField.Substring(1), CultureInfo.InvariantCulture)
        If value = 0 Then Return "simplex"

        Return "offset " & offsetField(0) & (value * OffsetStepKilohertz).ToString(CultureInfo.InvariantCulture) & " kHz"
    End Function

End Class
