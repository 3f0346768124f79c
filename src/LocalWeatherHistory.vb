Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Holds every piece of shared history state in static fields, and each entry point takes
''' HistoryLock before touching them, so readings, loads, clears and pruning from different threads
''' run one at a time.
''' </summary>
Friend NotInheritable Class LocalWeatherHistory
    Friend Const FolderName As String = "WeatherHistory"
    Private Const DailyFileName As String = "daily.json"
    Private Const DayFormat As String = "yyyy-MM-dd"
    Private Const DetailHeader As String = "TimeUtc,WindDirection,WindMph,GustMph,TemperatureF,RainHourIn,Rain24In,RainMidnightIn,Humidity,PressureMb,SolarRadiation,SnowIn"
    Private Const MinimumSecondsBetweenReadings As Integer = 60
    ''' <summary>
    ''' Cached list of daily summaries that mirrors daily.json; it is Nothing until first loaded and
    ''' again after Clear, and EnsureLoaded fills it on demand.
    ''' </summary>
    Private Shared _days As List(Of LocalWeatherDay)
    ''' <summary>
    ''' Folder path _days was loaded from; if the data location returns a different path,
    ''' EnsureLoaded reloads instead of reusing the cache.
    ''' </summary>
    Private Shared _loadedFolder As String
    Private Shared ReadOnly HistoryLock As New Object
    ''' <summary>
    ''' Local date of the last prune; Date.MinValue means pruning has not run yet in this process.
    ''' </summary>
    Private Shared _lastPrunedDay As Date = Date.MinValue
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Writes the reading to that local day's CSV, folds it into the day summary and saves all
    ''' summaries to daily.json, in that order, so the saved JSON includes the new reading.
    ''' </summary>
    Friend Shared Sub Record(ByVal reading As LocalWeatherReading, ByVal keepDays As Integer)
        SyncLock HistoryLock
            Dim folder As String = DataLocationService.GetFilePath(FolderName)
            EnsureLoaded(folder)
            ' Days are named by local time, so a reading near midnight UTC is filed under the
            ' user's calendar day, not the UTC day.
            Dim localTime As Date = reading.FileModifiedUtc.ToLocalTime()
            Dim dayName As String = localTime.ToString(DayFormat, CultureInfo.InvariantCulture)
            ' Compares against the newest reading across all days, not only today's, so a reading
            ' just after local midnight is still checked against the one just before it.
            Dim lastDay As LocalWeatherDay = _days.OrderByDescending(Function(d) d.LastReadingUtc).FirstOrDefault()
            ' The absolute difference rejects any reading within 60 seconds of the last one in
            ' either direction; for example, readings at 10:00:00 and 10:00:45 keep only the
            ' first, and nothing is written for the skipped one.
            If lastDay IsNot Nothing AndAlso Math.Abs((reading.FileModifiedUtc - lastDay.LastReadingUtc).TotalSeconds) < MinimumSecondsBetweenReadings Then Exit Sub
            Directory.CreateDirectory(folder)
            AppendDetail(Path.Combine(folder, dayName & ".csv"), reading)
            AddToSummary(dayName, reading)
            SafeFile.WriteAllTextSafely(Path.Combine(folder, DailyFileName), JsonConvert.SerializeObject(_days, Formatting.Indented), Encoding.UTF8)
            ' Pruning runs at most once per local calendar day per process; ResetPruning clears
            ' the date so the next recorded reading prunes again.
            If _lastPrunedDay <> Date.Today Then
                RemoveOldDetail(folder, keepDays)
                _lastPrunedDay = Date.Today
            End If
        End SyncLock
    End Sub
    Friend Shared Sub ResetPruning()
        SyncLock HistoryLock
            _lastPrunedDay = Date.MinValue
        End SyncLock
    End Sub
    ''' <summary>
    ''' Reads readings straight from the CSV detail files and ignores the cached summaries; the
    ''' result is empty when the folder does not exist.
    ''' </summary>
    Friend Shared Function LoadReadings(ByVal sinceUtc As Date) As List(Of LocalWeatherReading)
        Dim readings As New List(Of LocalWeatherReading)
        SyncLock HistoryLock
            Dim folder As String = DataLocationService.GetFilePath(FolderName)
            If Not Directory.Exists(folder) Then Return readings
            Dim fileDay As Date
            ' Whole files are skipped by comparing their day name with the local date of sinceUtc,
            ' then each line is checked against the exact timestamp below, so the first file read
            ' may still contribute only part of its lines.
            Dim startDay As Date = sinceUtc.ToLocalTime().Date
            For Each filePath As String In Directory.GetFiles(folder, "*.csv", SearchOption.TopDirectoryOnly)
                If TryGetFileDay(filePath, fileDay) AndAlso fileDay >= startDay Then
                    Try
                        For Each line As String In File.ReadAllLines(filePath, Encoding.UTF8)
                            ' The header line fails the timestamp parse, and so do malformed
                            ' lines, so ParseDetail returns Nothing for them and they are skipped
                            ' without error.
                            Dim reading As LocalWeatherReading = ParseDetail(line)
                            If reading IsNot Nothing AndAlso reading.FileModifiedUtc >= sinceUtc Then readings.Add(reading)
                        Next
                    Catch exception As IOException
                        functions.Log("LocalWeatherHistory: could not read " & filePath & ": " & exception.Message)
                    Catch exception As UnauthorizedAccessException
                        functions.Log("LocalWeatherHistory: could not read " & filePath & ": " & exception.Message)
                    End Try
                End If
            Next
        End SyncLock
        ' Files come back from the directory in no set order, so the combined list is sorted by
        ' timestamp, oldest first; the list is local, so this runs after the lock is released.
        readings.Sort(Function(a, b) a.FileModifiedUtc.CompareTo(b.FileModifiedUtc))
        Return readings
    End Function
    Friend Shared Function LoadDays() As List(Of LocalWeatherDay)
        SyncLock HistoryLock
            EnsureLoaded(DataLocationService.GetFilePath(FolderName))
            ' Day names use yyyy-MM-dd, so an ordinal string sort puts them in date order.
            Return _days.OrderBy(Function(d) d.Date, StringComparer.Ordinal).ToList()
        End SyncLock
    End Function
    ''' <summary>
    ''' Deletes only CSV files whose names parse as a day, plus daily.json and its .bak, then drops
    ''' the cache so the next access reloads from disk; the prune date is left as it is.
    ''' </summary>
    Friend Shared Sub Clear()
        SyncLock HistoryLock
            Dim folder As String = DataLocationService.GetFilePath(FolderName)
            If Directory.Exists(folder) Then
                Dim fileDay As Date
                For Each filePath As String In Directory.GetFiles(folder, "*.csv", SearchOption.TopDirectoryOnly)
                    If TryGetFileDay(filePath, fileDay) Then File.Delete(filePath)
                Next
                For Each suffix As String In {String.Empty, ".bak"}
                    Dim dailyPath As String = Path.Combine(folder, DailyFileName & suffix)
                    If File.Exists(dailyPath) Then File.Delete(dailyPath)
                Next
            End If
            _days = Nothing
        End SyncLock
    End Sub
    Private Shared Function TryGetFileDay(ByVal filePath As String, ByRef fileDay As Date) As Boolean
        Return Date.TryParseExact(Path.GetFileNameWithoutExtension(filePath), DayFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, fileDay)
    End Function
    ''' <summary>
    ''' Expects the 12 columns in DetailHeader order; empty or unparsable fields become Nothing
    ''' instead of failing the whole line, but a line with a bad timestamp is rejected.
    ''' </summary>
    Private Shared Function ParseDetail(ByVal line As String) As LocalWeatherReading
        Dim parts As String() = line.Split(","c)
        If parts.Length < 12 Then Return Nothing
        Dim fileModifiedUtc As Date
        ' AssumeUniversal with AdjustToUniversal keeps the trailing Z timestamps as UTC values,
        ' matching how AppendDetail writes them.
        If Not Date.TryParseExact(parts(0), "yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, fileModifiedUtc) Then Return Nothing
        Return New LocalWeatherReading With {.FileModifiedUtc = fileModifiedUtc, .WindDirection = ToInteger(parts(1)), .WindSpeedMph = ToInteger(parts(2)), .GustMph = ToInteger(parts(3)), .TemperatureF = ToInteger(parts(4)), .RainLastHourInches = ToNumber(parts(5)), .Rain24HoursInches = ToNumber(parts(6)), .RainSinceMidnightInches = ToNumber(parts(7)), .HumidityPercent = ToInteger(parts(8)), .PressureMillibars = ToNumber(parts(9)), .SolarRadiation = ToInteger(parts(10)), .SnowInches = ToNumber(parts(11))}
    End Function
    Private Shared Function ToInteger(ByVal text As String) As Integer?
        Dim value As Integer
        If Integer.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, value) Then Return value
        Return Nothing
    End Function
    Private Shared Function ToNumber(ByVal text As String) As Double?
        Dim value As Double
        If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return value
        Return Nothing
    End Function
    Private Shared Sub EnsureLoaded(ByVal folder As String)
        If _days IsNot Nothing AndAlso _loadedFolder = folder Then Exit Sub
        Dim status As SafeFileLoadStatus
        Dim loaded As List(Of LocalWeatherDay) = SafeFile.LoadJson(Of List(Of LocalWeatherDay))(Path.Combine(folder, DailyFileName), status)
        ' Null entries in the JSON are dropped so later lambdas that read d.Date or
        ' d.LastReadingUtc do not hit a null day.
        _days = If(loaded Is Nothing, New List(Of LocalWeatherDay)(), loaded.Where(Function(d) d IsNot Nothing).ToList())
        _loadedFolder = folder
    End Sub
    Private Shared Sub AppendDetail(ByVal filePath As String, ByVal reading As LocalWeatherReading)
        Dim values As String() = {reading.FileModifiedUtc.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture), FormatValue(reading.WindDirection), FormatValue(reading.WindSpeedMph), FormatValue(reading.GustMph), FormatValue(reading.TemperatureF), FormatValue(reading.RainLastHourInches), FormatValue(reading.Rain24HoursInches), FormatValue(reading.RainSinceMidnightInches), FormatValue(reading.HumidityPercent), FormatValue(reading.PressureMillibars), FormatValue(reading.SolarRadiation), FormatValue(reading.SnowInches)}
        ' Checked before the writer opens, because opening in append mode creates the file; the
        ' header is therefore written only once, as the file's first line.
        Dim newFile As Boolean = Not File.Exists(filePath)
        Using writer As New StreamWriter(filePath, True, New UTF8Encoding(False))
            If newFile Then writer.WriteLine(DetailHeader)
            writer.WriteLine(String.Join(",", values))
        End Using
    End Sub
    Private Shared Function FormatValue(ByVal value As Integer?) As String
        If Not value.HasValue Then Return String.Empty
        Return value.Value.ToString(CultureInfo.InvariantCulture)
    End Function
    Private Shared Function FormatValue(ByVal value As Double?) As String
        If Not value.HasValue Then Return String.Empty
        ' Rounds to at most two decimals without trailing zeros, for example 0.126 becomes 0.13
        ' and 29.90 becomes 29.9, so reloaded values can differ slightly from the originals.
        Return value.Value.ToString("0.##", CultureInfo.InvariantCulture)
    End Function
    Private Shared Sub AddToSummary(ByVal dayName As String, ByVal reading As LocalWeatherReading)
        Dim existingDay As LocalWeatherDay = _days.FirstOrDefault(Function(d) d.Date = dayName)
        If existingDay Is Nothing Then
            existingDay = New LocalWeatherDay With {.Date = dayName, .FirstReadingUtc = reading.FileModifiedUtc}
            _days.Add(existingDay)
        Else
            ' The gap since the day's previous reading is clamped to 0 to 1440 minutes; for
            ' example, 10:00 then 10:45 gives 45, while an out-of-order earlier reading gives 0
            ' and cannot raise the longest gap.
            Dim gapMinutes As Integer = CInt(Math.Max(0, Math.Min(1440, (reading.FileModifiedUtc - existingDay.LastReadingUtc).TotalMinutes)))
            existingDay.LongestGapMinutes = Math.Max(existingDay.LongestGapMinutes, gapMinutes)
        End If
        With existingDay
            .ReadingCount += 1
            .LastReadingUtc = reading.FileModifiedUtc
            .TemperatureHighF = Higher(.TemperatureHighF, reading.TemperatureF)
            .TemperatureLowF = Lower(.TemperatureLowF, reading.TemperatureF)
            If reading.TemperatureF.HasValue Then
                ' Sum and count are kept separately so an average temperature can be derived later
                ' from readings that actually had a temperature.
                .TemperatureSumF += reading.TemperatureF.Value
                .TemperatureCount += 1
            End If
            .HumidityHigh = Higher(.HumidityHigh, reading.HumidityPercent)
            .HumidityLow = Lower(.HumidityLow, reading.HumidityPercent)
            .PressureHighMillibars = Higher(.PressureHighMillibars, reading.PressureMillibars)
            .PressureLowMillibars = Lower(.PressureLowMillibars, reading.PressureMillibars)
            .WindMaximumMph = Higher(.WindMaximumMph, reading.WindSpeedMph)
            .GustMaximumMph = Higher(.GustMaximumMph, reading.GustMph)
            ' Rain since midnight is a running total, so its highest value in the day is taken as
            ' the day's rain rather than adding up readings.
            .RainInches = Higher(.RainInches, reading.RainSinceMidnightInches)
            .SnowInches = Higher(.SnowInches, reading.SnowInches)
            .SolarRadiationMaximum = Higher(.SolarRadiationMaximum, reading.SolarRadiation)
        End With
    End Sub
    ''' <summary>
    ''' A missing candidate never replaces a value, and a missing current value is replaced by any
    ''' candidate, so the first known value seeds the maximum; Lower mirrors this for minimums.
    ''' </summary>
    Private Shared Function Higher(Of T As {Structure, IComparable(Of T)})(ByVal current As T?, ByVal candidate As T?) As T?
        If Not candidate.HasValue Then Return current
        If Not current.HasValue OrElse candidate.Value.CompareTo(current.Value) > 0 Then Return candidate
        Return current
    End Function
    Private Shared Function Lower(Of T As {Structure, IComparable(Of T)})(ByVal current As T?, ByVal candidate As T?) As T?
        If Not candidate.HasValue Then Return current
        If Not current.HasValue OrElse candidate.Value.CompareTo(current.Value) < 0 Then Return candidate
        Return current
    End Function
    Private Shared Sub RemoveOldDetail(ByVal folder As String, ByVal keepDays As Integer)
        ' keepDays below 1 is treated as 1; for example, with keepDays 7 every file dated more
        ' than 7 days before today is deleted, leaving up to 8 daily CSVs, today included, while
        ' the summaries in daily.json are kept.
        Dim cutoff As Date = Date.Today.AddDays(-Math.Max(1, keepDays))
        For Each filePath As String In Directory.GetFiles(folder, "*.csv", SearchOption.TopDirectoryOnly)
            Dim fileDay As Date
            If Date.TryParseExact(Path.GetFileNameWithoutExtension(filePath), DayFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, fileDay) AndAlso fileDay < cutoff Then
                Try
                    ' A file that cannot be deleted is logged and left in place, and the loop
                    ' moves on to the remaining files.
                    File.Delete(filePath)
                Catch exception As IOException
                    functions.Log("LocalWeatherHistory: could not delete " & filePath & ": " & exception.Message)
                Catch exception As UnauthorizedAccessException
                    functions.Log("LocalWeatherHistory: could not delete " & filePath & ": " & exception.Message)
                End Try
            End If
        Next
    End Sub
End Class
