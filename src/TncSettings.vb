' Routes reads and writes for TNC 1 and TNC 2 through one object chosen by number, picking the
' matching My.Settings entry on every access. Because instances hold no copies, changes are
' visible at once to every instance, but none of the setters persist anything. Load checks the
' number and first runs a one-time, process-wide migration that forces three master switches on
' after clearing the per-TNC flags each one gates. Several TNC 2 and APRS-IS values use a negative
' stored number to mean "use TNC 1's value", which is resolved at read time. The remaining members
' derive type checks, display names, beacon format and the reasons why transmitting or connecting
' is blocked.
Option Strict On
Imports System.Globalization

''' <summary>
''' Instances hold only the TNC number and are created only through Load, so the number is always 1
''' or 2, and IsTnc1 being False always means TNC 2.
''' </summary>
Friend NotInheritable Class TncSettings

    ''' <summary>
    ''' These stored type values are matched exactly, case-sensitively, by the Is... properties
    ''' below. TypeSupportsMicE matches them loosely instead, and TncTypeDisplayName shows them with
    ''' underscores turned into spaces.
    ''' </summary>
    Private Const NetworkKissTypeName As String = "network_KISS_mode"
    Private Const SerialKissTypeName As String = "serial_KISS_mode"
    Private Const TinyTrak4TypeName As String = "TinyTrak4"
    Private Const LoRaTnc2TypeName As String = "LoRa_APRS_TNC2"
    Private Const YaesuRxOnlyTypeName As String = "Yaesu_FTM-400_(RX_only)"
    Private Const DefaultDisplayName As String = "TNC"
    Private Const FollowTnc1Value As Integer = -1
    ''' <summary>
    ''' Load enforces this upper bound. Every non-1 number is routed to the TNC 2 settings, so
    ''' raising this alone would make a third TNC share TNC 2's values.
    ''' </summary>
    Public Const MaxTncCount As Integer = 2

    '   Reason texts for when transmitting is not available on a TNC.
    Friend Const ReceiveOnlyReasonText As String = "(this radio can only receive)"
    Friend Const TcpipPathReasonText As String = "(not with a TCPIP path)"
    Friend Const SsidReasonText As String = "(SSID must be 1-15 for this TNC)"

    ''' <summary>
    ''' Serialises the first migration run, so concurrent first Loads perform it once.
    ''' </summary>
    Private Shared ReadOnly _migrationLock As New Object()
    Private Shared _isLegacyIGateMigrationDone As Boolean

    Private _TncNumber As Integer
    Public ReadOnly Property TncNumber() As Integer
        Get
            Return Me._TncNumber
        End Get
    End Property

    ''' <summary>
    ''' Private so that Load, with its range check and migration, is the only way to get an
    ''' instance.
    ''' </summary>
    Private Sub New(ByVal tncNumber As Integer)
        Me._TncNumber = tncNumber
    End Sub

    ''' <summary>
    ''' Each call returns a new lightweight instance, and two instances for the same number read and
    ''' write the same settings. A number outside 1..2, such as 0 or 3, throws before the migration
    ''' is attempted.
    ''' </summary>
    Public Shared Function Load(ByVal tncNumber As Integer) As TncSettings
        If tncNumber < 1 OrElse tncNumber > MaxTncCount Then
            Throw New ArgumentOutOfRangeException(NameOf(tncNumber), tncNumber, "Only TNC 1 and TNC 2 are supported.")
        End If

        MigrateLegacyIGateSwitches()
        Return New TncSettings(tncNumber)
    End Function

    ''' <summary>
    ''' When a master switch is still off, this clears the per-TNC flags it gates and then turns the
    ''' switch on. Features that were effectively off therefore stay off once the switch is on.
    ''' After a successful run, all three switches are True.
    ''' </summary>
    Private Shared Sub MigrateLegacyIGateSwitches()
        SyncLock _migrationLock
            If _isLegacyIGateMigrationDone Then
                Return
            End If

            ' The migration is marked done before any work, so an exception swallowed below still
            ' counts as done, and it is not tried again in this process.
            _isLegacyIGateMigrationDone = True

            Try
                '   If the APRS-IS iGate switch is still off, turn the TNC 1 and
                '   TNC 2 RX iGates off before enabling the switch.
                If Not My.Settings.aprsISiGateEnabled Then
                    My.Settings.tnc1RxGateEnabled = False
                    My.Settings.tnc2RxGateEnabled = False
                    My.Settings.aprsISiGateEnabled = True
                End If

                '   If the APRS-IS TX iGate switch is still off, turn the TNC 1 and
                '   TNC 2 TX iGates off before enabling the switch.
                If Not My.Settings.aprsISTxIGateEnabled Then
                    My.Settings.tnc1TxIGateAllowed = False
                    My.Settings.tnc2TxIGateAllowed = False
                    My.Settings.aprsISTxIGateEnabled = True
                End If

                '   If the APRS beacon switch is still off, turn the TNC 1 and TNC 2
                '   beacons, along with APRS-IS beaconing, off before enabling the switch.
                If Not My.Settings.aprsBeaconEnabled Then
                    My.Settings.aprsBeaconRF = False
                    My.Settings.tnc2BeaconEnabled = False
                    My.Settings.aprsBeaconAPRSIS = False
                    My.Settings.aprsBeaconEnabled = True
                End If

                ' This persists only when no earlier step threw. Any exception, including one from
                ' Save itself, is discarded, and callers get no sign of it.
                My.Settings.Save()
            Catch ex As Exception
                'Ignore.
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' TNC 1 always counts as in use, so only its beacon flag decides for it; TNC 2's flag counts
    ''' only while TNC 2 is enabled. Each read builds two instances via Load, which is cheap once
    ''' the migration has run.
    ''' </summary>
    Friend Shared ReadOnly Property IsAnyBeaconDestinationEnabled As Boolean
        Get
            Dim tnc1Settings As TncSettings = TncSettings.Load(1)
            Dim tnc2Settings As TncSettings = TncSettings.Load(2)

            If (tnc1Settings.IsInUse AndAlso tnc1Settings.BeaconEnabled) OrElse
                            (tnc2Settings.IsInUse AndAlso tnc2Settings.BeaconEnabled) OrElse
                            TncSettings.AprsIsBeaconEnabled Then

                Return True
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Unlike IsAnyBeaconDestinationEnabled, this reads both stored flags without IsInUse, so a set
    ''' TNC 2 flag counts even while TNC 2 is disabled.
    ''' </summary>
    Friend Shared ReadOnly Property IsAnyRxGateEnabled As Boolean
        Get
            Return TncSettings.Load(1).RxGateEnabled OrElse TncSettings.Load(2).RxGateEnabled
        End Get
    End Property

    ''' <summary>
    ''' Same rule as IsAnyRxGateEnabled: the TNC 2 flag is read whether or not TNC 2 is enabled.
    ''' </summary>
    Friend Shared ReadOnly Property IsAnyTxIGateAllowed As Boolean
        Get
            Return TncSettings.Load(1).TxIGateAllowed OrElse TncSettings.Load(2).TxIGateAllowed
        End Get
    End Property

    Private ReadOnly Property IsTnc1() As Boolean
        Get
            Return Me.TncNumber = 1
        End Get
    End Property

    ''' <summary>
    ''' Stored strings can be Nothing. Getters pass them through here so callers can Trim, Replace
    ''' or compare without a null check.
    ''' </summary>
    Private Shared Function TextOrEmpty(ByVal value As String) As String
        Return If(value Is Nothing, String.Empty, value)
    End Function

#Region "common settings - may not be used by all TNCs"

    ''' <summary>
    ''' This getter and setter, and the per-TNC ones below, choose between the TNC 1 and TNC 2
    ''' setting by IsTnc1. Setters change only the in-memory settings, so saving is the caller's
    ''' job.
    ''' </summary>
    Public Property IsEnabled() As Boolean
        Get
            If Me.IsTnc1 Then
                Return My.Settings.tnc1Enabled
            Else
                Return My.Settings.tnc2Enabled
            End If
        End Get
        Set(ByVal value As Boolean)
            If Me.IsTnc1 Then
                My.Settings.tnc1Enabled = value
            Else
                My.Settings.tnc2Enabled = value
            End If
        End Set
    End Property

    Public Property Name() As String
        Get
            ' The name is trimmed on read, but the setter stores it as given, so " Home " reads
            ' back as "Home". DisplayName and ShortNameWithLabel therefore treat an all-space name
            ' as empty.
            Return If(Me.IsTnc1, TextOrEmpty(My.Settings.tnc1Name), TextOrEmpty(My.Settings.tnc2Name)).Trim()
        End Get
        Set(ByVal value As String)
            If Me.IsTnc1 Then
                My.Settings.tnc1Name = value
            Else
                My.Settings.tnc2Name = value
            End If
        End Set
    End Property

    Public Property TncType() As String
        Get
            ' Nothing here validates the type, so any text can be stored. An unknown or empty type
            ' fails every Is... check below and counts as script-driven in UsesScripts.
            Return If(Me.IsTnc1, TextOrEmpty(My.Settings.tncType), TextOrEmpty(My.Settings.tnc2Type))
        End Get
        Set(ByVal value As String)
            If Me.IsTnc1 Then
                My.Settings.tncType = value
            Else
                My.Settings.tnc2Type = value
            End If
        End Set
    End Property

    Public ReadOnly Property TncTypeDisplayName() As String
        Get
            ' For example, "serial_KISS_mode" becomes "serial KISS mode". This spaced form is what
            ' the SSID checks pass to Options.TncSupportsExtendedSsid.
            Return Me.TncType.Replace("_", " ")
        End Get
    End Property

    Public Property ComPort() As String
        Get
            Return If(Me.IsTnc1, TextOrEmpty(My.Settings.tncComport), TextOrEmpty(My.Settings.tnc2Comport))
        End Get
        Set(ByVal value As String)
            If Me.IsTnc1 Then
                My.Settings.tncComport = value
            Else
                My.Settings.tnc2Comport = value
            End If
        End Set
    End Property

    Public Property BaudRate As Integer
        Get
            Return If(Me.IsTnc1, My.Settings.tncBaudrate, My.Settings.tnc2Baudrate)
        End Get
        Set(ByVal value As Integer)
            If Me.IsTnc1 Then
                My.Settings.tncBaudrate = value
            Else
                My.Settings.tnc2Baudrate = value
            End If
        End Set
    End Property

    Public Property DataBits As Integer
        Get
            Return If(Me.IsTnc1, My.Settings.tncDatabits, My.Settings.tnc2Databits)
        End Get
        Set(ByVal value As Integer)
            If Me.IsTnc1 Then
                My.Settings.tncDatabits = value
            Else
                My.Settings.tnc2Databits = value
            End If
        End Set
    End Property

    Public Property Parity() As String
        Get
            Return If(Me.IsTnc1, TextOrEmpty(My.Settings.tncParity), TextOrEmpty(My.Settings.tnc2Parity))
        End Get
        Set(ByVal value As String)
            If Me.IsTnc1 Then
                My.Settings.tncParity = value
            Else
                My.Settings.tnc2Parity = value
            End If
        End Set
    End Property

    Public Property StopBits As Integer
        Get
            Return If(Me.IsTnc1, My.Settings.tncStopbits, My.Settings.tnc2Stopbits)
        End Get
        Set(ByVal value As Integer)
            If Me.IsTnc1 Then
                My.Settings.tncStopbits = value
            Else
                My.Settings.tnc2Stopbits = value
            End If
        End Set
    End Property

    Public Property FlowControl() As String
        Get
            Return If(Me.IsTnc1, TextOrEmpty(My.Settings.tncFlowControl), TextOrEmpty(My.Settings.tnc2FlowControl))
        End Get
        Set(ByVal value As String)
            If Me.IsTnc1 Then
                My.Settings.tncFlowControl = value
            Else
                My.Settings.tnc2FlowControl = value
            End If
        End Set
    End Property

    Public Property NewlineCharacter() As String
        Get
            Return If(Me.IsTnc1, TextOrEmpty(My.Settings.tncNewlineCharacter), TextOrEmpty(My.Settings.tnc2NewlineCharacter))
        End Get
        Set(ByVal value As String)
            If Me.IsTnc1 Then
                My.Settings.tncNewlineCharacter = value
            Else
                My.Settings.tnc2NewlineCharacter = value
            End If
        End Set
    End Property

    Public Property SendStartupSequence As Boolean
        Get
            Return If(Me.IsTnc1, My.Settings.tncSendStartupSequence, My.Settings.tnc2SendStartupSequence)
        End Get
        Set(ByVal value As Boolean)
            If Me.IsTnc1 Then
                My.Settings.tncSendStartupSequence = value
            Else
                My.Settings.tnc2SendStartupSequence = value
            End If
        End Set
    End Property

    Public Property SendShutdownSequence As Boolean
        Get
            Return If(Me.IsTnc1, My.Settings.tncSendShutdownSequence, My.Settings.tnc2SendShutdownSequence)
        End Get
        Set(ByVal value As Boolean)
            If Me.IsTnc1 Then
                My.Settings.tncSendShutdownSequence = value
            Else
                My.Settings.tnc2SendShutdownSequence = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Whether this TNC should be (attempted to be) connected during startup.
    ''' </summary>
    Public Property ConnectAtStartup As Boolean
        Get
            Return If(Me.IsTnc1, My.Settings.tncConnectAtStartup, My.Settings.tnc2ConnectAtStartup)
        End Get
        Set(ByVal value As Boolean)
            If Me.IsTnc1 Then
                My.Settings.tncConnectAtStartup = value
            Else
                My.Settings.tnc2ConnectAtStartup = value
            End If
        End Set
    End Property

    Public Property ModemRfSpeed As String
        Get
            ' TNC 1's value lives under an aprs-prefixed setting name rather than a tnc1 one, as
            ' do several TNC 1 properties below, so searching for "tnc1" will not find them all.
            Return If(Me.IsTnc1, TextOrEmpty(My.Settings.aprsModemRFSpeed), TextOrEmpty(My.Settings.tnc2ModemRFSpeed))
        End Get
        Set(ByVal value As String)
            If Me.IsTnc1 Then
                My.Settings.aprsModemRFSpeed = value
            Else
                My.Settings.tnc2ModemRFSpeed = value
            End If
        End Set
    End Property

#End Region

#Region "network KISS settings"

    Public Property NetworkHost() As String
        Get
            ' Host and port are trimmed on read, so NetworkEndpointText never carries stray spaces
            ' around either part.
            Return TextOrEmpty(If(Me.IsTnc1, My.Settings.networkTNCnode, My.Settings.tnc2NetworkNode)).Trim()
        End Get
        Set(ByVal value As String)
            If Me.IsTnc1 Then
                My.Settings.networkTNCnode = value
            Else
                My.Settings.tnc2NetworkNode = value
            End If
        End Set
    End Property

    Public Property NetworkPort() As String
        Get
            ' The port is kept as text, so nothing here checks that it is numeric or in range.
            Return TextOrEmpty(If(Me.IsTnc1, My.Settings.networkTNCUDPport, My.Settings.tnc2NetworkPort)).Trim()
        End Get
        Set(ByVal value As String)
            If Me.IsTnc1 Then
                My.Settings.networkTNCUDPport = value
            Else
                My.Settings.tnc2NetworkPort = value
            End If
        End Set
    End Property

    Public Property KissTxPort As Integer
        Get
            Return If(Me.IsTnc1, My.Settings.tncKISSTXport, My.Settings.tnc2KISSTXport)
        End Get
        Set(ByVal value As Integer)
            If Me.IsTnc1 Then
                My.Settings.tncKISSTXport = value
            Else
                My.Settings.tnc2KISSTXport = value
            End If
        End Set
    End Property

#End Region

#Region "APRS settings"

    ''' <summary>
    ''' The path is trimmed. Both SSID-related methods search its upper-cased form for TCPIP and
    ''' TCPXX.
    ''' </summary>
    Public Property Path() As String
        Get
            Return TextOrEmpty(If(Me.IsTnc1, My.Settings.aprsMyPath, My.Settings.tnc2Path)).Trim()
        End Get
        Set(ByVal value As String)
            If Me.IsTnc1 Then
                My.Settings.aprsMyPath = value
            Else
                My.Settings.tnc2Path = value
            End If
        End Set
    End Property

    Public Property DigiEnabled() As Boolean
        Get
            Return If(Me.IsTnc1, My.Settings.aprsDigiEnabled, My.Settings.tnc2DigiEnabled)
        End Get
        Set(ByVal value As Boolean)
            If Me.IsTnc1 Then
                My.Settings.aprsDigiEnabled = value
            Else
                My.Settings.tnc2DigiEnabled = value
            End If
        End Set
    End Property

    Public Property DigiPath() As String
        Get
            Return TextOrEmpty(If(Me.IsTnc1, My.Settings.aprsDigiPath, My.Settings.tnc2DigiPath)).Trim()
        End Get
        Set(ByVal value As String)
            If Me.IsTnc1 Then
                My.Settings.aprsDigiPath = value
            Else
                My.Settings.tnc2DigiPath = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' For TNC 1 this is the RF beacon flag that the migration clears when the beacon master switch
    ''' was still off.
    ''' </summary>
    Public Property BeaconEnabled() As Boolean
        Get
            Return If(Me.IsTnc1, My.Settings.aprsBeaconRF, My.Settings.tnc2BeaconEnabled)
        End Get
        Set(ByVal value As Boolean)
            If Me.IsTnc1 Then
                My.Settings.aprsBeaconRF = value
            Else
                My.Settings.tnc2BeaconEnabled = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Whether the beacon includes altitude information.
    ''' </summary>
    Friend Property BeaconIncludesAltitude As Boolean
        Get
            ' TNC 1 stores a Boolean. TNC 2 stores an Integer where 0 is off, any positive value
            ' is on and a negative value follows TNC 1. The setter writes only 1 or 0, so once TNC
            ' 2 is set through it, TNC 2 stops following TNC 1.
            Return If(Me.IsTnc1,
                            My.Settings.aprsBeaconAltitudeEnabled,
                        ReadFollowingTnc1(My.Settings.tnc2BeaconAltitude,
                         My.Settings.aprsBeaconAltitudeEnabled))
        End Get
        Set(ByVal value As Boolean)
            If Me.IsTnc1 Then
                My.Settings.aprsBeaconAltitudeEnabled = value
            Else
                My.Settings.tnc2BeaconAltitude = If(value, 1, 0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Whether the beacon includes course and speed information.
    ''' </summary>
    Friend Property BeaconIncludesCourseSpeed As Boolean
        Get
            ' Same follow-TNC-1 encoding as BeaconIncludesAltitude, applied to course and speed.
            Return If(Me.IsTnc1,
                        My.Settings.aprsBeaconCSESPD,
                    ReadFollowingTnc1(My.Settings.tnc2BeaconCourseSpeed,
                     My.Settings.aprsBeaconCSESPD))
        End Get
        Set(ByVal value As Boolean)
            If Me.IsTnc1 Then
                My.Settings.aprsBeaconCSESPD = value
            Else
                My.Settings.tnc2BeaconCourseSpeed = If(value, 1, 0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' For example, a stored 0 gives False, a stored 1 or 5 gives True, and -1 or any other
    ''' negative value returns tnc1Value. A later change to TNC 1 is therefore seen at the next
    ''' read.
    ''' </summary>
    Private Shared Function ReadFollowingTnc1(ByVal storedValue As Integer, ByVal tnc1Value As Boolean) As Boolean
        Return If(storedValue >= 0, storedValue <> 0, tnc1Value)
    End Function

    Friend Property SendObjectsEnabled As Boolean
        Get
            Return If(Me.IsTnc1, My.Settings.tnc1SendObjects, My.Settings.tnc2SendObjects)
        End Get
        Set(ByVal value As Boolean)
            If Me.IsTnc1 Then
                My.Settings.tnc1SendObjects = value
            Else
                My.Settings.tnc2SendObjects = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The migration clears this flag for both TNCs when the APRS-IS iGate switch was still off.
    ''' </summary>
    Friend Property RxGateEnabled As Boolean
        Get
            Return If(Me.IsTnc1, My.Settings.tnc1RxGateEnabled, My.Settings.tnc2RxGateEnabled)
        End Get
        Set(ByVal value As Boolean)
            If Me.IsTnc1 Then
                My.Settings.tnc1RxGateEnabled = value
            Else
                My.Settings.tnc2RxGateEnabled = value
            End If
        End Set
    End Property

    Friend Property RxGateDirectOnly As Boolean
        Get
            Return If(Me.IsTnc1,
                      My.Settings.aprsISonlyIgateDirectPackets,
                      My.Settings.tnc2RxGateDirectOnly)
        End Get
        Set(ByVal value As Boolean)
            If Me.IsTnc1 Then
                My.Settings.aprsISonlyIgateDirectPackets = value
            Else
                My.Settings.tnc2RxGateDirectOnly = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The migration clears this flag for both TNCs when the APRS-IS TX iGate switch was still off.
    ''' </summary>
    Friend Property TxIGateAllowed As Boolean
        Get
            Return If(Me.IsTnc1, My.Settings.tnc1TxIGateAllowed, My.Settings.tnc2TxIGateAllowed)
        End Get
        Set(ByVal value As Boolean)
            If Me.IsTnc1 Then
                My.Settings.tnc1TxIGateAllowed = value
            Else
                My.Settings.tnc2TxIGateAllowed = value
            End If
        End Set
    End Property

    Friend Property TxIGateViaPath As String
        Get
            ' A Nothing path becomes empty and the result is trimmed, the same as the other path
            ' properties.
            Return If(Me.IsTnc1,
                      If(My.Settings.aprsISTxIGateViaPath, String.Empty),
                      If(My.Settings.tnc2TxIGateViaPath, String.Empty)).Trim()
        End Get
        Set(ByVal value As String)
            If Me.IsTnc1 Then
                My.Settings.aprsISTxIGateViaPath = value
            Else
                My.Settings.tnc2TxIGateViaPath = value
            End If
        End Set
    End Property

    Friend Property TxIGateRequireDirectHeard() As Boolean
        Get
            Return If(Me.IsTnc1,
                      My.Settings.aprsISTxIGateRequireDirectHeard,
                      My.Settings.tnc2TxIGateRequireDirectHeard)
        End Get
        Set(ByVal value As Boolean)
            If Me.IsTnc1 Then
                My.Settings.aprsISTxIGateRequireDirectHeard = value
            Else
                My.Settings.tnc2TxIGateRequireDirectHeard = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The value is passed through unchecked; no range is enforced here on either read or write.
    ''' </summary>
    Friend Property TxIGateRateLimit1Min As Integer
        Get
            Return If(Me.IsTnc1,
                      My.Settings.aprsISTxIGateRateLimit1Min,
                      My.Settings.tnc2TxIGateRateLimit1Min)
        End Get
        Set(ByVal value As Integer)
            If Me.IsTnc1 Then
                My.Settings.aprsISTxIGateRateLimit1Min = value
            Else
                My.Settings.tnc2TxIGateRateLimit1Min = value
            End If
        End Set
    End Property

    Friend Property TxIGateRateLimit5Min As Integer
        Get
            Return If(Me.IsTnc1,
                      My.Settings.aprsISTxIGateRateLimit5Min,
                      My.Settings.tnc2TxIGateRateLimit5Min)
        End Get
        Set(ByVal value As Integer)
            If Me.IsTnc1 Then
                My.Settings.aprsISTxIGateRateLimit5Min = value
            Else
                My.Settings.tnc2TxIGateRateLimit5Min = value
            End If
        End Set
    End Property

#End Region

#Region "beaconing"

    ''' <summary>
    ''' Storing this in BeaconFormatSetting asks GetBeaconFormat for its automatic choice. Any
    ''' stored value outside 0..2 is treated the same way.
    ''' </summary>
    Friend Const AutomaticBeaconFormat As Integer = -1

    Friend Property BeaconFormatSetting As Integer
        Get
            Return If(Me.IsTnc1,
                        My.Settings.tnc1BeaconFormat,
                        My.Settings.tnc2BeaconFormat)
        End Get
        Set(ByVal value As Integer)
            If Me.IsTnc1 Then
                My.Settings.tnc1BeaconFormat = value
            Else
                My.Settings.tnc2BeaconFormat = value
            End If
        End Set
    End Property

    Friend Property MicEStatusSetting As MicEStatus
        Get
            Dim storedValue As Integer = If(Me.IsTnc1,
                                                My.Settings.tnc1MicEStatus,
                                                My.Settings.tnc2MicEStatus)

            ' Stored values 0 through 14 are cast straight to MicEStatus, and anything else, such
            ' as a negative value, reads as EnRoute. The setter writes the numeric value without
            ' this range check.
            Return If(storedValue >= 0 AndAlso storedValue <= 14,
                                    CType(storedValue, MicEStatus),
                                    MicEStatus.EnRoute)
        End Get
        Set(ByVal value As MicEStatus)
            If Me.IsTnc1 Then
                My.Settings.tnc1MicEStatus = CInt(value)
            Else
                My.Settings.tnc2MicEStatus = CInt(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Spaces are turned back into underscores and case is ignored, so both "Serial KISS Mode" and
    ''' "serial_KISS_mode" match. Nothing is treated as empty and gives False. Only the serial KISS,
    ''' network KISS and LoRa TNC2 types return True.
    ''' </summary>
    Friend Shared Function TypeSupportsMicE(ByVal tncTypeName As String) As Boolean
        Dim normalizedName As String = If(tncTypeName, String.Empty).Replace(" "c, "_"c)
        Return String.Equals(normalizedName, SerialKissTypeName, StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(normalizedName, NetworkKissTypeName, StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(normalizedName, LoRaTnc2TypeName, StringComparison.OrdinalIgnoreCase)
    End Function

    Friend ReadOnly Property SupportsMicE As Boolean
        Get
            Return TypeSupportsMicE(Me.TncType)
        End Get
    End Property

    ''' <summary>
    ''' Stored values 0..2 are cast directly. Any other value picks CompressedBase91 for a LoRa TNC2
    ''' and MicE for every other type. If the result is MicE but the type cannot send it,
    ''' Uncompressed is returned and the ByRef flag is set. For example, a TinyTrak4 with stored -1
    ''' wants MicE, SupportsMicE is False, so it returns Uncompressed with the flag True.
    ''' </summary>
    Friend Function GetBeaconFormat(ByRef isMicEUnavailable As Boolean) As BeaconPositionFormat
        ' Reset first so the ByRef flag never keeps a value passed in by the caller.
        isMicEUnavailable = False
        Dim storedValue As Integer = Me.BeaconFormatSetting
        Dim desiredFormat As BeaconPositionFormat =
            If(storedValue >= 0 AndAlso storedValue <= 2,
                CType(storedValue, BeaconPositionFormat),
                If(Me.IsLoRaTnc2, BeaconPositionFormat.CompressedBase91, BeaconPositionFormat.MicE))

        If desiredFormat = BeaconPositionFormat.MicE AndAlso Not Me.SupportsMicE Then
            isMicEUnavailable = True
            Return BeaconPositionFormat.Uncompressed
        End If

        Return desiredFormat
    End Function

    ''' <summary>
    ''' TNC 1's interval, distance and heading-change values also serve as fallbacks for the APRS-IS
    ''' values that are stored as -1 or lower.
    ''' </summary>
    Public Property BeaconIntervalSeconds As Integer
        Get
            Return If(Me.IsTnc1, My.Settings.aprsBeaconIntervalSeconds, My.Settings.tnc2BeaconIntervalSeconds)
        End Get
        Set(ByVal value As Integer)
            If Me.IsTnc1 Then
                My.Settings.aprsBeaconIntervalSeconds = value
            Else
                My.Settings.tnc2BeaconIntervalSeconds = value
            End If
        End Set
    End Property

    Public Property BeaconDistanceMiles As Integer
        Get
            Return If(Me.IsTnc1, My.Settings.aprsBeaconDistanceMiles, My.Settings.tnc2BeaconDistanceMiles)
        End Get
        Set(ByVal value As Integer)
            If Me.IsTnc1 Then
                My.Settings.aprsBeaconDistanceMiles = value
            Else
                My.Settings.tnc2BeaconDistanceMiles = value
            End If
        End Set
    End Property

    Public Property BeaconHeadingChangeDegrees As Integer
        Get
            Return If(Me.IsTnc1, My.Settings.aprsBeaconHeadingchangeDegrees, My.Settings.tnc2BeaconHeadingchangeDegrees)
        End Get
        Set(ByVal value As Integer)
            If Me.IsTnc1 Then
                My.Settings.aprsBeaconHeadingchangeDegrees = value
            Else
                My.Settings.tnc2BeaconHeadingchangeDegrees = value
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' This depends only on TNC 2 being enabled. tnc1Enabled plays no part here, nor in IsInUse,
    ''' where TNC 1 always counts as in use.
    ''' </summary>
    Public Shared ReadOnly Property IsDualTncInUse As Boolean
        Get
            Return My.Settings.tnc2Enabled
        End Get
    End Property

    Public ReadOnly Property IsInUse() As Boolean
        Get
            Return Me.IsTnc1 OrElse My.Settings.tnc2Enabled
        End Get
    End Property

    ''' <summary>
    ''' With only TNC 1 in use the short name is plain "TNC". With TNC 2 enabled, both are numbered
    ''' "TNC 1" and "TNC 2", formatted with the invariant culture.
    ''' </summary>
    Public ReadOnly Property ShortName As String
        Get
            Return If(Not TncSettings.IsDualTncInUse,
                        DefaultDisplayName,
                "TNC " & Me.TncNumber.ToString(CultureInfo.InvariantCulture))
        End Get
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            Dim userName As String = Me.Name
            ' A non-blank user name replaces the short name entirely; compare ShortNameWithLabel,
            ' which shows both.
            Return If(userName = String.Empty, Me.ShortName, userName)
        End Get
    End Property

    Public ReadOnly Property ConnectionDescription As String
        Get
            ' For example, a network KISS TNC at localhost port 8001 reads "network KISS mode on
            ' localhost:8001". Every other type names ComPort, which may be empty.
            Return If(Me.TncType = String.Empty,
                "no TNC type chosen",
              Me.TncTypeDisplayName & " on " & If(Me.IsNetworkKiss, Me.NetworkEndpointText, Me.ComPort))
        End Get
    End Property

#Region "GPS passthrough"

    Public ReadOnly Property IsGpsPassthroughSource() As Boolean
        Get
            ' Both the global passthrough switch and a matching TNC number are required, so at
            ' most one TNC is the source.
            Return My.Settings.gpsPassthrough AndAlso
          My.Settings.gpsPassthroughTncNumber = Me.TncNumber
        End Get
    End Property

    Public ReadOnly Property GpsMonCommandValue() As String
        Get
            Return If(Me.IsGpsPassthroughSource, "ON", "OFF")
        End Get
    End Property

    ''' <summary>
    ''' Always equal to GpsMonCommandValue, "ON" or "OFF".
    ''' </summary>
    Public ReadOnly Property GpsCommandSignature() As String
        Get
            Return Me.GpsMonCommandValue
        End Get
    End Property

#End Region

    ''' <summary>
    ''' An exact, case-sensitive match against the stored type, unlike the loose match in
    ''' TypeSupportsMicE.
    ''' </summary>
    Public ReadOnly Property IsNetworkKiss() As Boolean
        Get
            Return String.Equals(Me.TncType, NetworkKissTypeName, StringComparison.Ordinal)
        End Get
    End Property

    Public ReadOnly Property IsSerialKiss() As Boolean
        Get
            Return String.Equals(Me.TncType, SerialKissTypeName, StringComparison.Ordinal)
        End Get
    End Property

    Public ReadOnly Property UsesKiss() As Boolean
        Get
            Return Me.IsNetworkKiss OrElse Me.IsSerialKiss
        End Get
    End Property

    Public ReadOnly Property IsTinyTrak4() As Boolean
        Get
            Return String.Equals(Me.TncType, TinyTrak4TypeName, StringComparison.Ordinal)
        End Get
    End Property

    Public ReadOnly Property IsLoRaTnc2() As Boolean
        Get
            Return String.Equals(Me.TncType, LoRaTnc2TypeName, StringComparison.Ordinal)
        End Get
    End Property

    Public ReadOnly Property IsYaesuRxOnly() As Boolean
        Get
            Return String.Equals(Me.TncType, YaesuRxOnlyTypeName, StringComparison.Ordinal)
        End Get
    End Property

Public ReadOnly Property UsesScripts() As Boolean
    Get
        ' Returns True for TinyTrak4 and also for an empty or unrecognised type, because only the
        ' KISS, LoRa and receive-only types are excluded.
        Return Not Me.UsesKiss AndAlso Not Me.IsLoRaTnc2 AndAlso Not Me.IsYaesuRxOnly
    End Get
End Property

Public ReadOnly Property NetworkEndpointText() As String
    Get
        ' A plain join of host and port. An unset host or port leaves only the colon, for example
        ' ":" when both are empty.
        Return Me.NetworkHost & ":" & Me.NetworkPort
    End Get
End Property

Public ReadOnly Property ShortNameWithLabel() As String
    Get
        Dim userName As String = Me.Name

        ' For example, "TNC 2 (Home)" when a name is set, and just the short name otherwise.
        Return If(userName = String.Empty,
                  Me.ShortName,
                  Me.ShortName & " (" & userName & ")")
    End Get
End Property

''' <summary>
''' Returns the first reason found in a fixed order, so a receive-only radio reports that even when
''' its path or SSID would also block it. It reads saved settings only; an empty result means
''' transmitting is available.
''' </summary>
Public Function GetTransmitUnavailableReason(ByVal callsign As String) As String
    ' Determines why Transmit is unavailable for this TNC using
    ' settings that have already been saved.
    '
    ' Receive-only radios cannot transmit.
    ' A TCPIP path is not allowed.
    ' When the call sign has an SSID, it must be from 1 to 15 (or none).

    If Me.IsYaesuRxOnly Then
        Return ReceiveOnlyReasonText
    End If

    ' A TCPIP path is not allowed.
    Dim upperPath As String = Me.Path.ToUpperInvariant()
    ' A case-insensitive substring test on the whole path, so both "WIDE1-1,TCPIP*" and "tcpxx"
    ' match.
    If upperPath.Contains("TCPIP") OrElse upperPath.Contains("TCPXX") Then
        Return TcpipPathReasonText
    End If

    ' When the call sign has an SSID, it must be from 1 to 15 (or none).
    Dim unstrippedCallsign As String = String.Empty
    Dim ssid As String = String.Empty
    ' The SSID reason is returned only when Options.ParseCallsign returns False and
    ' Options.TncSupportsExtendedSsid rejects the spaced type name.
    If Not Options.ParseCallsign(callsign, unstrippedCallsign, ssid, True) AndAlso Not Options.TncSupportsExtendedSsid(Me.TncTypeDisplayName) Then
        Return SsidReasonText
    End If

    Return String.Empty
End Function

''' <summary>
''' Uses the same path test and the same ParseCallsign and TncSupportsExtendedSsid pair as
''' GetTransmitUnavailableReason, so the two methods agree on when the SSID blocks.
''' </summary>
Public Function GetSsidConnectBlockMessage(ByVal callsign As String) As String
    ' Returns a ShortName-prefixed message when the TNC may not be connected
    ' because of the SSID of the call sign.
    ' Returns an empty String when the connect may proceed, and also for
    ' receive-only radios and TCPIP paths, which have their own reasons.

    If Me.IsYaesuRxOnly Then
        Return String.Empty
    End If

    Dim upperPath As String = Me.Path.ToUpperInvariant()
    If upperPath.Contains("TCPIP") OrElse upperPath.Contains("TCPXX") Then
        Return String.Empty
    End If

    ' The lookup is null-safe: a Nothing call sign gives -1 and returns below, so callsign is
    ' never Nothing when the message is built.
    Dim ssidMarker As Integer = If(callsign, String.Empty).IndexOf("-"c)
    ' No hyphen means no SSID, so the call sign is never parsed in that case.
    If ssidMarker < 0 Then
        Return String.Empty
    End If

    Dim unstrippedCallsign As String = String.Empty
    Dim ssid As String = String.Empty
    If Options.ParseCallsign(callsign, unstrippedCallsign, ssid, True) OrElse Options.TncSupportsExtendedSsid(Me.TncTypeDisplayName) Then
        Return String.Empty
    End If

    ' The SSID shown is everything after the first hyphen, so "N0CALL-16" shows "16". Ø is shown
    ' as 0 only in the call sign text, while the substring comes from the unchanged call sign.
    Return Me.ShortName & " (" & Me.TncTypeDisplayName &
        ") was not connected: it can only send an SSID from 1 to 15 (or none), and the call sign " &
        callsign.Replace("Ø", "0") &
        " has the SSID '" & callsign.Substring(ssidMarker + 1) &
        "'. Change the SSID in Options > APRS to connect it."
End Function

''' <summary>
''' This and the APRS-IS properties below are shared rather than per TNC, so they read the same
''' setting whichever instance is in use.
''' </summary>
Public Shared Property AprsIsSendObjects As Boolean
    Get
        Return My.Settings.aprsIsSendObjects
    End Get
    Set(ByVal value As Boolean)
        My.Settings.aprsIsSendObjects = value
    End Set
End Property

''' <summary>
''' The getter runs the migration check so this flag is correct even before any Load; after the
''' first run that check returns at once. The migration sets this flag to False when the beacon
''' master switch was still off.
''' </summary>
Public Shared Property AprsIsBeaconEnabled As Boolean
    Get
        'In case the user hasn't saved their settings since upgrading from a really old version...
        MigrateLegacyIGateSwitches()
        Return My.Settings.aprsBeaconAPRSIS
    End Get
    Set(ByVal value As Boolean)
        My.Settings.aprsBeaconAPRSIS = value
    End Set
End Property

''' <summary>
''' Uses the same negative-means-follow rule as TNC 2, following TNC 1's altitude flag. The setter
''' writes 1 or 0, so after a write it no longer follows.
''' </summary>
Friend Shared Property AprsIsBeaconIncludesAltitude As Boolean
    Get
        Return ReadFollowingTnc1(My.Settings.aprsISBeaconAltitude,
                                            My.Settings.aprsBeaconAltitudeEnabled)
    End Get
    Set(value As Boolean)
        My.Settings.aprsISBeaconAltitude = If(value, 1, 0)
    End Set
End Property

''' <summary>
''' Follows TNC 1's course-and-speed flag while the stored value is negative, and stops following
''' once set.
''' </summary>
Friend Shared Property AprsIsBeaconIncludesCourseSpeed As Boolean
    Get
        Return ReadFollowingTnc1(My.Settings.aprsISBeaconCourseSpeed,
                                            My.Settings.aprsBeaconCSESPD)
    End Get
    Set(value As Boolean)
        My.Settings.aprsISBeaconCourseSpeed = If(value, 1, 0)
    End Set
End Property

Public Shared Property AprsIsBeaconIntervalSeconds As Integer
        Get
            ' A stored value of -1 or lower reads TNC 1's interval, while 0 and above is used as
            ' is. The setter stores whatever it is given, so writing -1 makes it follow TNC 1
            ' again.
            Return FollowTnc1IfUnset(My.Settings.aprsISBeaconIntervalSeconds,
                                     My.Settings.aprsBeaconIntervalSeconds)
        End Get
        Set(ByVal value As Integer)
            My.Settings.aprsISBeaconIntervalSeconds = value
        End Set
    End Property

    Public Shared Property AprsIsBeaconDistanceMiles As Integer
        Get
            ' Same follow rule as the interval, falling back to TNC 1's distance.
            Return FollowTnc1IfUnset(My.Settings.aprsISBeaconDistanceMiles,
                                     My.Settings.aprsBeaconDistanceMiles)
        End Get
        Set(ByVal value As Integer)
            My.Settings.aprsISBeaconDistanceMiles = value
        End Set
    End Property

    Public Shared Property AprsIsBeaconHeadingChangeDegrees As Integer
        Get
            ' Same follow rule, falling back to TNC 1's heading change.
            Return FollowTnc1IfUnset(My.Settings.aprsISBeaconHeadingchangeDegrees,
                                     My.Settings.aprsBeaconHeadingchangeDegrees)
        End Get
        Set(ByVal value As Integer)
            My.Settings.aprsISBeaconHeadingchangeDegrees = value
        End Set
    End Property

    ''' <summary>
    ''' For example, an aprsIsValue of -1 with a tnc1Value of 600 gives 600, while an aprsIsValue of
    ''' 0 gives 0, not 600.
    ''' </summary>
    Private Shared Function FollowTnc1IfUnset(ByVal aprsIsValue As Integer,
                                              ByVal tnc1Value As Integer) As Integer
        Return If(aprsIsValue > -1, aprsIsValue, tnc1Value)
    End Function

End Class
