Imports System.Globalization

''' <summary>
''' Stores received telemetry-configuration and telemetry reports for display.
''' </summary>
Friend NotInheritable Class TelemetryService
    ''' <summary>
    ''' Names and units hold thirteen slots: analog A1 to A5 at indices 0 to 4, and digital B1 to B8
    ''' at indices 5 to 12.
    ''' </summary>
    Private Const AnalogChannelCount As Integer = 5
    Private Const DigitalChannelCount As Integer = 8
    Private Const TotalChannelCount As Integer = 13
    Private Const CoefficientsPerChannel As Integer = 3
    ''' <summary>
    ''' Upper bound on stored stations; when it is reached, TryStoreDefinition removes whichever key
    ''' the dictionary enumerates first before adding the new station.
    ''' </summary>
    Private Const MaximumStations As Integer = 2000
    Private Const ParameterNamesPrefix As String = "PARM."
    Private Const UnitsPrefix As String = "UNIT."
    Private Const EquationsPrefix As String = "EQNS."
    Private Const BitSensePrefix As String = "BITS."
    Private Const ReportPrefix As String = "T#"
    Private Const MicSequence As String = "MIC"

    ''' <summary>
    ''' Accumulated configuration for one station; each of the four configuration messages
    ''' overwrites only its own part, so they can arrive in any order and in separate messages.
    ''' </summary>
    Private NotInheritable Class StationDefinition
        Friend ReadOnly ChannelNames(TotalChannelCount - 1) As String
        Friend ReadOnly ChannelUnits(TotalChannelCount - 1) As String
        Friend ReadOnly Coefficients(AnalogChannelCount - 1, CoefficientsPerChannel - 1) As Double
        Friend HasEquations As Boolean
        Friend BitSense As String = ""
        Friend ProjectTitle As String = ""

        Friend Sub New()
            For index = 0 To TotalChannelCount - 1
                ChannelNames(index) = ""
                ChannelUnits(index) = ""
            Next

            ' Coefficients default to 0, 1, 0, so the quadratic a*x*x + b*x + c returns the raw
            ' value unchanged for any channel that an EQNS message leaves unset.
            For channel = 0 To AnalogChannelCount - 1
                Coefficients(channel, 1) = 1.0R
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Guards _definitions and the definitions inside it; TryDescribe takes a copy under this lock
    ''' instead of reading shared state while a store may be running.
    ''' </summary>
    Private ReadOnly _lock As New Object()
    Private ReadOnly _definitions As New Dictionary(Of String, StationDefinition)(StringComparer.Ordinal)

    ''' <summary>
    ''' Returns False only for empty input or a body without one of the four prefixes; a recognised
    ''' body returns True even when none of its fields parse.
    ''' </summary>
    Friend Function TryStoreDefinition(station As String, messageBody As String) As Boolean
        If String.IsNullOrEmpty(station) OrElse String.IsNullOrEmpty(messageBody) Then Return False

        Dim text = messageBody.TrimEnd()
        Dim isNames = text.StartsWith(ParameterNamesPrefix, StringComparison.Ordinal)
        Dim isUnits = text.StartsWith(UnitsPrefix, StringComparison.Ordinal)
        Dim isEquations = text.StartsWith(EquationsPrefix, StringComparison.Ordinal)
        Dim isBitSense = text.StartsWith(BitSensePrefix, StringComparison.Ordinal)

        If Not isNames AndAlso Not isUnits AndAlso Not isEquations AndAlso Not isBitSense Then
            Return False
        End If

        ' All four prefixes are five characters long, so cutting ParameterNamesPrefix.Length
        ' strips whichever prefix matched.
        Dim parameters = text.Substring(ParameterNamesPrefix.Length).Split(","c)

        SyncLock _lock
            Dim definition As StationDefinition = Nothing
            If Not _definitions.TryGetValue(station, definition) Then
                If _definitions.Count >= MaximumStations Then
                    _definitions.Remove(_definitions.Keys.First())
                End If

                definition = New StationDefinition()
                _definitions(station) = definition
            End If

            If isNames Then
                ' Fields beyond the thirteenth are ignored, and missing fields keep their earlier
                ' values; an empty field makes the channel fall back to its default A or B label
                ' later.
                For index = 0 To Math.Min(parameters.Length, TotalChannelCount) - 1
                    definition.ChannelNames(index) = parameters(index).Trim()
                Next
            ElseIf isUnits Then
                For index = 0 To Math.Min(parameters.Length, TotalChannelCount) - 1
                    definition.ChannelUnits(index) = parameters(index).Trim()
                Next
            ElseIf isEquations Then
                ' The APRS wire format is five groups of three coefficients:
                ' analog-channel-major order (A1a, A1b, A1c, ..., A5c).
                For index = 0 To Math.Min(parameters.Length, AnalogChannelCount * CoefficientsPerChannel) - 1
                    Dim coefficient As Double
                    ' Field i maps to channel i \ 3 and coefficient i Mod 3, so field 4 is A2's
                    ' linear term; unparseable fields keep their prior coefficients, and
                    ' HasEquations turns on once any field parses.
                    If Double.TryParse(parameters(index),
                                       NumberStyles.Float,
                                       CultureInfo.InvariantCulture,
                                       coefficient) Then
                        definition.Coefficients(index \ CoefficientsPerChannel,
                                                index Mod CoefficientsPerChannel) = coefficient
                        definition.HasEquations = True
                    End If
                Next
            Else
                ' Bit sense is kept only as exactly eight 0/1 characters and is otherwise cleared.
                ' The title rejoins the remaining fields, so "BITS.11110000,Roof, north" gives
                ' "Roof, north".
                Dim bits = parameters(0).Trim()
                definition.BitSense = If(bits.Length = 8 AndAlso bits.All(Function(bit) bit = "0"c OrElse bit = "1"c), bits, "")
                definition.ProjectTitle = If(parameters.Length > 1, String.Join(",", parameters.Skip(1)).Trim(), "")
            End If
        End SyncLock

        Return True
    End Function
    ''' <summary>
    ''' Clears title and lines first, so a False result leaves no stale values; False means no T#
    ''' prefix, an empty sequence, fewer than five values or a non-numeric analog value.
    ''' </summary>
    Friend Function TryDescribe(station As String,
                                report As String,
                                ByRef title As String,
                                ByRef lines As List(Of String)) As Boolean
        title = ""
        lines = Nothing

        If report Is Nothing OrElse Not report.StartsWith(ReportPrefix, StringComparison.Ordinal) Then Return False

        Dim parameters = report.Substring(ReportPrefix.Length).TrimEnd().Split(","c)
        Dim sequence = parameters(0).Trim()
        Dim valueParameters As New List(Of String)()

        ' For example, "T#MIC1,2,3,4,5" yields the sequence "MIC1", which becomes "MIC" plus the
        ' value "1", giving five analog values instead of four.
        If sequence.StartsWith(MicSequence, StringComparison.Ordinal) AndAlso
           sequence.Length > MicSequence.Length Then
            ' T#MICA1,... carries the Mic-E sequence letter inside the number
            ' field. Normalize it so the five analog values are not skipped.
            valueParameters.Add(sequence.Substring(MicSequence.Length))
            sequence = MicSequence
        End If

        For index = 1 To parameters.Length - 1
            valueParameters.Add(parameters(index).Trim())
        Next

        If sequence.Length = 0 OrElse valueParameters.Count < AnalogChannelCount Then Return False

        Dim analogValues(AnalogChannelCount - 1) As Double
        For index = 0 To AnalogChannelCount - 1
            If Not Double.TryParse(valueParameters(index),
                                   NumberStyles.Float,
                                   CultureInfo.InvariantCulture,
                                   analogValues(index)) Then
                Return False
            End If
        Next

        Dim digitalValues = ""
        ' The sixth field is optional; only its first eight characters are read, and any character
        ' other than 0 or 1 among them drops the digital lines without rejecting the report.
        If valueParameters.Count > AnalogChannelCount Then
            Dim bits = valueParameters(AnalogChannelCount)
            If bits.Length >= DigitalChannelCount AndAlso
               bits.Take(DigitalChannelCount).All(Function(bit) bit = "0"c OrElse bit = "1"c) Then
                digitalValues = bits.Substring(0, DigitalChannelCount)
            End If
        End If

        ' Stays Nothing when the station has sent no configuration, in which case the describe
        ' methods use default labels and raw values.
        Dim definition As StationDefinition = Nothing
        SyncLock _lock
            If _definitions.TryGetValue(station, definition) Then
                definition = CopyOf(definition)
            End If
        End SyncLock

        Dim descriptions As New List(Of String)()
        For channel = 0 To AnalogChannelCount - 1
            descriptions.Add(DescribeAnalogChannel(definition, channel, analogValues(channel)))
        Next

        If digitalValues.Length = DigitalChannelCount Then
            For channel = 0 To DigitalChannelCount - 1
                descriptions.Add(DescribeDigitalChannel(definition, channel, digitalValues(channel)))
            Next
        End If

        ' For example, sequence "005" with project title "Weather" gives "Telemetry #005 -
        ' Weather".
        title = If(sequence = MicSequence, "Telemetry (Mic-E)", "Telemetry #" & sequence)
        If Not definition Is Nothing AndAlso definition.ProjectTitle.Length > 0 Then
            title &= " - " & definition.ProjectTitle
        End If

        lines = descriptions
        Return True
    End Function

    ''' <summary>
    ''' Array.Copy with the full Length copies all fifteen coefficients of the two-dimensional array
    ''' in row-major order.
    ''' </summary>
    Private Shared Function CopyOf(source As StationDefinition) As StationDefinition
        Dim copy As New StationDefinition()
        Array.Copy(source.ChannelNames, copy.ChannelNames, TotalChannelCount)
        Array.Copy(source.ChannelUnits, copy.ChannelUnits, TotalChannelCount)
        Array.Copy(source.Coefficients, copy.Coefficients, source.Coefficients.Length)
        copy.HasEquations = source.HasEquations
        copy.BitSense = source.BitSense
        copy.ProjectTitle = source.ProjectTitle
        Return copy
    End Function

    ''' <summary>
    ''' Builds "name: value units", with the name defaulting to A1 to A5. With coefficients 0, 0.5
    ''' and -10 and a raw value of 100, the value is 0 + 50 - 10 = 40.
    ''' </summary>
    Private Shared Function DescribeAnalogChannel(definition As StationDefinition,
                                                  channel As Integer,
                                                  rawValue As Double) As String
        Dim channelName = "A" & (channel + 1).ToString(CultureInfo.InvariantCulture)
        Dim units = ""
        Dim value = rawValue

        If Not definition Is Nothing Then
            If definition.ChannelNames(channel).Length > 0 Then
                channelName = definition.ChannelNames(channel)
            End If
            units = definition.ChannelUnits(channel)

            If definition.HasEquations Then
                value = definition.Coefficients(channel, 0) * rawValue * rawValue +
                        definition.Coefficients(channel, 1) * rawValue +
                        definition.Coefficients(channel, 2)
            End If
        End If

        ' Rounding to three places and the "0.###" format drop trailing zeros, so 40 prints as
        ' "40" and 3.14159 as "3.142", with a dot separator regardless of culture.
        Dim description = channelName & ": " & Math.Round(value, 3).ToString("0.###", CultureInfo.InvariantCulture)
        If units.Length > 0 Then description &= " " & units
        Return description
    End Function

    ''' <summary>
    ''' Digital channels follow the five analog ones in the names and units arrays. An unnamed
    ''' channel shows its raw bit; a named one shows its unit as a label, or "Yes", when the bit
    ''' matches its sense character (default 1), and otherwise "No".
    ''' </summary>
    Private Shared Function DescribeDigitalChannel(definition As StationDefinition,
                                                   channel As Integer,
                                                   bit As Char) As String
        Dim definitionIndex = AnalogChannelCount + channel
        Dim channelName = "B" & (channel + 1).ToString(CultureInfo.InvariantCulture)
        Dim units = ""
        Dim trueBit = "1"c
        Dim hasChannelName = False

        If Not definition Is Nothing Then
            If definition.ChannelNames(definitionIndex).Length > 0 Then
                channelName = definition.ChannelNames(definitionIndex)
                hasChannelName = True
            End If

            units = definition.ChannelUnits(definitionIndex)
            ' BitSense is either empty or exactly eight characters, as TryStoreDefinition
            ' enforces, so indexing by channel 0 to 7 stays in range.
            If definition.BitSense.Length = DigitalChannelCount Then
                trueBit = definition.BitSense(channel)
            End If
        End If

        If Not hasChannelName Then
            Return channelName & ": " & bit
        End If

        If bit = trueBit Then
            Return channelName & ": " & If(units.Length > 0, units, "Yes")
        End If

        Return channelName & ": No"
    End Function
End Class
