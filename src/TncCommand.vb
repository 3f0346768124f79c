''' <summary>
''' Represents a single normalized TNC startup or shutdown command.
''' </summary>
Friend NotInheritable Class TncCommand
    ''' <summary>Gets a value indicating whether the command is a pause marker.</summary>
    Public ReadOnly Property IsPause As Boolean
    ''' <summary>Gets the command text to transmit when <see cref="IsPause"/> is <c>False</c>.</summary>
    Public ReadOnly Property Text As String

    ''' <summary>
    ''' Private, so commands are made only through CreatePause and CreateSend.
    ''' </summary>
    Private Sub New(ByVal isPause As Boolean, ByVal text As String)
        Me.IsPause = isPause
        Me.Text = text
    End Sub

    Public Shared Function CreatePause() As TncCommand
        ' A pause carries no text; only send commands have meaningful Text.
        Return New TncCommand(True, String.Empty)
    End Function

    Public Shared Function CreateSend(ByVal text As String) As TncCommand
        Return New TncCommand(False, text)
    End Function
End Class

''' <summary>
''' Loads and normalizes TNC startup and shutdown command files.
''' </summary>
Friend NotInheritable Class TncCommandFile
    ''' <summary>Default pause duration marker token time in milliseconds.</summary>
    Public Const PauseMilliseconds As Integer = 500

    Private Const CommentPrefix As Char = "#"c
    Private Const EscapeToken As String = "[ESCAPE]"
    Private Const PauseToken As String = "[PAUSE]"
    Private Const DisabledAliasValue As String = "TEMP"
    Private Const MaxPathItems As Integer = 3
    Private Const LtMonValue As String = "0"
    Private Const GpsTextValue As String = "$GPRMC"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Gets the configured startup file path for the current TNC type.
    ''' </summary>
    Public Shared Function GetStartupFilePath(ByVal settings As TncSettings) As String
        Return BuildFilePath(My.Settings.tncStartupPrefix, settings)
    End Function

    ''' <summary>
    ''' Gets the configured shutdown file path for the current TNC type.
    ''' </summary>
    Public Shared Function GetShutdownFilePath(ByVal settings As TncSettings) As String
        Return BuildFilePath(My.Settings.tncShutdownPrefix, settings)
    End Function

    ''' <summary>
    ''' Loads and normalizes a command file into memory.
    ''' </summary>
    Public Shared Function Load(ByVal filePath As String, ByVal settings As TncSettings) As List(Of TncCommand)
        ' A missing or unreadable file makes ReadAllLines throw, and nothing is caught here.
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))

        Dim values = BuildPlaceholderValues(settings)
        Dim commands As New List(Of TncCommand)
        For Each line In System.IO.File.ReadAllLines(filePath)
            ' Only a '#' in the first column marks a comment; whitespace-only lines are still
            ' sent.
            If line.Length = 0 OrElse line(0) = CommentPrefix Then Continue For
            ' A pause token anywhere replaces the whole line, and it wins over an escape token
            ' on the same line.
            If line.IndexOf(PauseToken, StringComparison.Ordinal) <> -1 Then
                commands.Add(TncCommand.CreatePause())
                Continue For
            End If
            If line.IndexOf(EscapeToken, StringComparison.Ordinal) <> -1 Then
                ' The whole line becomes a single ESC character (27), and any other text on it
                ' is dropped.
                commands.Add(TncCommand.CreateSend(ChrW(27)))
                Continue For
            End If
            commands.Add(TncCommand.CreateSend(ExpandPlaceholders(line, values)))
        Next
        Return commands
    End Function

    Friend Shared Function SplitPathItems(ByVal path As String) As String()
        ' Null, empty or blank input gives no items, so every numbered path token expands to
        ' empty.
        If String.IsNullOrWhiteSpace(path) Then Return New String() {}
        ' Commas and spaces both separate items: "WIDE1-1, WIDE2-2" gives two items, not
        ' three.
        Return path.Split(New Char() {","c, " "c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Shared Function BuildFilePath(ByVal prefix As String, ByVal settings As TncSettings) As String
        ' Parts are joined as they are, so the configured folder must end with a separator.
        Return Main._applicationPath &
            My.Settings.tncCommandFilePath &
            prefix &
            settings.TncType &
            My.Settings.tncCommandFileSuffix
    End Function

    ''' <summary>
    ''' Tokens are matched case-sensitively. No key is contained in another, so "[PATH]" never
    ''' touches "[PATH1]".
    ''' </summary>
    Private Shared Function ExpandPlaceholders(ByVal line As String, ByVal values As Dictionary(Of String, String)) As String
        Dim expanded = line
        For Each item In values
            If expanded.IndexOf(item.Key, StringComparison.Ordinal) <> -1 Then
                ' A value that itself contains a token may be expanded again by a later key.
                expanded = expanded.Replace(item.Key, item.Value)
            End If
        Next
        Return expanded
    End Function

    Private Shared Function BuildPlaceholderValues(ByVal settings As TncSettings) As Dictionary(Of String, String)
        Dim path = SplitPathItems(settings.Path)
        Dim digiPath = SplitPathItems(settings.DigiPath)
        Dim onOff As Func(Of Boolean, String) = Function(ByVal isOn As Boolean) As String
                                                    Return If(isOn, "ON", "OFF")
                                                End Function

        Dim values As New Dictionary(Of String, String)(StringComparer.Ordinal) From {
            {"[MYCALL]", My.Settings.aprsMyCallsign.Replace("Ø", "0")},
            {"[CTRLC]", ChrW(3)},
            {"[GROUP]", Main.toCallVersionNumber},
            {"[PATH]", settings.Path},
            {"[GPSTEXT]", GpsTextValue},
            {"[UIDIGI]", settings.DigiPath},
            {"[HBAUD]", settings.ModemRfSpeed},
            {"[ABAUD]", settings.BaudRate.ToString(System.Globalization.CultureInfo.InvariantCulture)},
            {"[BBAUD]", My.Settings.gpsBaudrate.ToString(System.Globalization.CultureInfo.InvariantCulture)},
            {"[DIGI]", onOff(settings.DigiEnabled)},
            {"[GPSMON]", settings.GpsMonCommandValue},
            {"[LTMON]", LtMonValue}
        }

        ' Path "WIDE1-1,WIDE2-2" gives [PATH1]=WIDE1-1, [PATH2]=WIDE2-2 and an empty [PATH3];
        ' items past the third are ignored.
        For index = 1 To MaxPathItems
            Dim pathIndex = index - 1
            values("[PATH" & index.ToString(System.Globalization.CultureInfo.InvariantCulture) & "]") =
                If(pathIndex < path.Length, path(pathIndex), String.Empty)
            ' With digipeating off, every alias is TEMP whatever DigiPath holds.
            values("[ALIAS" & index.ToString(System.Globalization.CultureInfo.InvariantCulture) & "]") =
                If(settings.DigiEnabled, If(pathIndex < digiPath.Length, digiPath(pathIndex), String.Empty), DisabledAliasValue)
        Next

        Return values
    End Function
End Class

''' <summary>
''' Event arguments containing a newly received frame delivered to the app.
''' </summary>
Friend NotInheritable Class TncPacketReceivedEventArgs
    Inherits EventArgs

    Public Sub New(ByVal packet As String)
        Me.Packet = packet
    End Sub

    ''' <summary>Gets the complete packet text.</summary>
    Public ReadOnly Property Packet As String
End Class

''' <summary>
''' Event arguments containing a received embedded GPS sentence.
''' </summary>
Friend NotInheritable Class TncGpsSentenceEventArgs
    Inherits EventArgs

    Public Sub New(ByVal sentence As String)
        Me.Sentence = sentence
    End Sub

    ''' <summary>Gets the GPS sentence without the TNC framing prefix.</summary>
    Public ReadOnly Property Sentence As String
End Class

''' <summary>
''' Event arguments for state transitions inside the serial TNC layer.
''' </summary>
Friend NotInheritable Class TncStateChangedEventArgs
    Inherits EventArgs

    Public Sub New(ByVal previousState As TncState, ByVal state As TncState)
        Me.PreviousState = previousState
        Me.State = state
    End Sub

    ''' <summary>Gets the state earlier in time before the change.</summary>
    Public ReadOnly Property PreviousState As TncState

    ''' <summary>Gets the state later in time after the change.</summary>
    Public ReadOnly Property State As TncState
End Class
