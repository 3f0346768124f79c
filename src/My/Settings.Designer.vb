Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "18.10.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                
#If _MyType = "WindowsForms" Then
               If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("22")>  _
        Public Property mapMaxZoom() As Double
            Get
                Return CType(Me("mapMaxZoom"),Double)
            End Get
            Set
                Me("mapMaxZoom") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("3")>  _
        Public Property mapMinZoom() As Double
            Get
                Return CType(Me("mapMinZoom"),Double)
            End Get
            Set
                Me("mapMinZoom") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("11")>  _
        Public Property mapDefaultZoom() As Double
            Get
                Return CType(Me("mapDefaultZoom"),Double)
            End Get
            Set
                Me("mapDefaultZoom") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
        Public Property gpsDisplayFormat() As Integer
            Get
                Return CType(Me("gpsDisplayFormat"),Integer)
            End Get
            Set
                Me("gpsDisplayFormat") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("6")>  _
        Public Property displayPrecision() As Integer
            Get
                Return CType(Me("displayPrecision"),Integer)
            End Get
            Set
                Me("displayPrecision") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property aprsBeaconAltitudeEnabled() As Boolean
            Get
                Return CType(Me("aprsBeaconAltitudeEnabled"),Boolean)
            End Get
            Set
                Me("aprsBeaconAltitudeEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("3")>  _
        Public Property aprsBeaconDistanceMiles() As Integer
            Get
                Return CType(Me("aprsBeaconDistanceMiles"),Integer)
            End Get
            Set
                Me("aprsBeaconDistanceMiles") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("35")>  _
        Public Property aprsBeaconHeadingchangeDegrees() As Integer
            Get
                Return CType(Me("aprsBeaconHeadingchangeDegrees"),Integer)
            End Get
            Set
                Me("aprsBeaconHeadingchangeDegrees") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1800")>  _
        Public Property aprsBeaconIntervalSeconds() As Integer
            Get
                Return CType(Me("aprsBeaconIntervalSeconds"),Integer)
            End Get
            Set
                Me("aprsBeaconIntervalSeconds") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property aprsBeaconMICeEnabled() As Boolean
            Get
                Return CType(Me("aprsBeaconMICeEnabled"),Boolean)
            End Get
            Set
                Me("aprsBeaconMICeEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property aprsBeaconEnabled() As Boolean
            Get
                Return CType(Me("aprsBeaconEnabled"),Boolean)
            End Get
            Set
                Me("aprsBeaconEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property aprsBeaconCSESPD() As Boolean
            Get
                Return CType(Me("aprsBeaconCSESPD"),Boolean)
            End Get
            Set
                Me("aprsBeaconCSESPD") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property debugOn() As Boolean
            Get
                Return CType(Me("debugOn"),Boolean)
            End Get
            Set
                Me("debugOn") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("PinpointDebugLog.txt")>  _
        Public Property debugLog() As String
            Get
                Return CType(Me("debugLog"),String)
            End Get
            Set
                Me("debugLog") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("N0CALL")>  _
        Public Property aprsMyCallsign() As String
            Get
                Return CType(Me("aprsMyCallsign"),String)
            End Get
            Set
                Me("aprsMyCallsign") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property mapDoubleClickZooms() As Boolean
            Get
                Return CType(Me("mapDoubleClickZooms"),Boolean)
            End Get
            Set
                Me("mapDoubleClickZooms") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("24")>  _
        Public Property mapIconSizeInPixels() As Integer
            Get
                Return CType(Me("mapIconSizeInPixels"),Integer)
            End Get
            Set
                Me("mapIconSizeInPixels") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
        Public Property mapToolTipMode() As Integer
            Get
                Return CType(Me("mapToolTipMode"),Integer)
            End Get
            Set
                Me("mapToolTipMode") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("39.37989")>  _
        Public Property mapDefaultPositionLatitude() As Double
            Get
                Return CType(Me("mapDefaultPositionLatitude"),Double)
            End Get
            Set
                Me("mapDefaultPositionLatitude") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-104.856048")>  _
        Public Property mapDefaultPositionLongitude() As Double
            Get
                Return CType(Me("mapDefaultPositionLongitude"),Double)
            End Get
            Set
                Me("mapDefaultPositionLongitude") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property mapNightModeOn() As Boolean
            Get
                Return CType(Me("mapNightModeOn"),Boolean)
            End Get
            Set
                Me("mapNightModeOn") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("9600")>  _
        Public Property tncBaudrate() As Integer
            Get
                Return CType(Me("tncBaudrate"),Integer)
            End Get
            Set
                Me("tncBaudrate") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("8")>  _
        Public Property tncDatabits() As Integer
            Get
                Return CType(Me("tncDatabits"),Integer)
            End Get
            Set
                Me("tncDatabits") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property tncStopbits() As Integer
            Get
                Return CType(Me("tncStopbits"),Integer)
            End Get
            Set
                Me("tncStopbits") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("None")>  _
        Public Property tncParity() As String
            Get
                Return CType(Me("tncParity"),String)
            End Get
            Set
                Me("tncParity") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Hardware")>  _
        Public Property tncFlowControl() As String
            Get
                Return CType(Me("tncFlowControl"),String)
            End Get
            Set
                Me("tncFlowControl") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property tncRTSenable() As Boolean
            Get
                Return CType(Me("tncRTSenable"),Boolean)
            End Get
            Set
                Me("tncRTSenable") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property tncEnabled() As Boolean
            Get
                Return CType(Me("tncEnabled"),Boolean)
            End Get
            Set
                Me("tncEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("COM3")>  _
        Public Property tncComport() As String
            Get
                Return CType(Me("tncComport"),String)
            End Get
            Set
                Me("tncComport") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("CR")>  _
        Public Property tncNewlineCharacter() As String
            Get
                Return CType(Me("tncNewlineCharacter"),String)
            End Get
            Set
                Me("tncNewlineCharacter") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Kenwood_TM-D710")>  _
        Public Property tncType() As String
            Get
                Return CType(Me("tncType"),String)
            End Get
            Set
                Me("tncType") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property tncSendStartupSequence() As Boolean
            Get
                Return CType(Me("tncSendStartupSequence"),Boolean)
            End Get
            Set
                Me("tncSendStartupSequence") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property tncDTRenable() As Boolean
            Get
                Return CType(Me("tncDTRenable"),Boolean)
            End Get
            Set
                Me("tncDTRenable") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property tncSendShutdownSequence() As Boolean
            Get
                Return CType(Me("tncSendShutdownSequence"),Boolean)
            End Get
            Set
                Me("tncSendShutdownSequence") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property tncConnectAtStartup() As Boolean
            Get
                Return CType(Me("tncConnectAtStartup"),Boolean)
            End Get
            Set
                Me("tncConnectAtStartup") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("500")>  _
        Public Property serialportReadTimeout() As Integer
            Get
                Return CType(Me("serialportReadTimeout"),Integer)
            End Get
            Set
                Me("serialportReadTimeout") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property gpsPassthrough() As Boolean
            Get
                Return CType(Me("gpsPassthrough"),Boolean)
            End Get
            Set
                Me("gpsPassthrough") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("TNC")>  _
        Public Property tncCommandFilePath() As String
            Get
                Return CType(Me("tncCommandFilePath"),String)
            End Get
            Set
                Me("tncCommandFilePath") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute(".txt")>  _
        Public Property tncCommandFileSuffix() As String
            Get
                Return CType(Me("tncCommandFileSuffix"),String)
            End Get
            Set
                Me("tncCommandFileSuffix") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("\Shutdown_")>  _
        Public Property tncShutdownPrefix() As String
            Get
                Return CType(Me("tncShutdownPrefix"),String)
            End Get
            Set
                Me("tncShutdownPrefix") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("\Startup_")>  _
        Public Property tncStartupPrefix() As String
            Get
                Return CType(Me("tncStartupPrefix"),String)
            End Get
            Set
                Me("tncStartupPrefix") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property aprsDigiEnabled() As Boolean
            Get
                Return CType(Me("aprsDigiEnabled"),Boolean)
            End Get
            Set
                Me("aprsDigiEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("WIDE1-1")>  _
        Public Property aprsDigiPath() As String
            Get
                Return CType(Me("aprsDigiPath"),String)
            End Get
            Set
                Me("aprsDigiPath") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("4800")>  _
        Public Property gpsBaudrate() As Integer
            Get
                Return CType(Me("gpsBaudrate"),Integer)
            End Get
            Set
                Me("gpsBaudrate") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("COM4")>  _
        Public Property gpsComport() As String
            Get
                Return CType(Me("gpsComport"),String)
            End Get
            Set
                Me("gpsComport") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property gpsConnectAtStartup() As Boolean
            Get
                Return CType(Me("gpsConnectAtStartup"),Boolean)
            End Get
            Set
                Me("gpsConnectAtStartup") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("8")>  _
        Public Property gpsDatabits() As Integer
            Get
                Return CType(Me("gpsDatabits"),Integer)
            End Get
            Set
                Me("gpsDatabits") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property gpsEnabled() As Boolean
            Get
                Return CType(Me("gpsEnabled"),Boolean)
            End Get
            Set
                Me("gpsEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("XonXoff")>  _
        Public Property gpsFlowControl() As String
            Get
                Return CType(Me("gpsFlowControl"),String)
            End Get
            Set
                Me("gpsFlowControl") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("None")>  _
        Public Property gpsParity() As String
            Get
                Return CType(Me("gpsParity"),String)
            End Get
            Set
                Me("gpsParity") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property gpsStopbits() As Integer
            Get
                Return CType(Me("gpsStopbits"),Integer)
            End Get
            Set
                Me("gpsStopbits") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("WIDE1-1,WIDE2-1")>  _
        Public Property aprsMyPath() As String
            Get
                Return CType(Me("aprsMyPath"),String)
            End Get
            Set
                Me("aprsMyPath") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("65")>  _
        Public Property aprsMyMaximumReportedSpeedMPH() As Integer
            Get
                Return CType(Me("aprsMyMaximumReportedSpeedMPH"),Integer)
            End Get
            Set
                Me("aprsMyMaximumReportedSpeedMPH") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
        Public Property gpsMinimumSpeedMilesPerHour() As Double
            Get
                Return CType(Me("gpsMinimumSpeedMilesPerHour"),Double)
            End Get
            Set
                Me("gpsMinimumSpeedMilesPerHour") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0.0037878")>  _
        Public Property gpsMinimumDistanceMiles() As Double
            Get
                Return CType(Me("gpsMinimumDistanceMiles"),Double)
            End Get
            Set
                Me("gpsMinimumDistanceMiles") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property aprsDontMatchSSID() As Boolean
            Get
                Return CType(Me("aprsDontMatchSSID"),Boolean)
            End Get
            Set
                Me("aprsDontMatchSSID") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10")>  _
        Public Property SimulationDelaymsec() As Integer
            Get
                Return CType(Me("SimulationDelaymsec"),Integer)
            End Get
            Set
                Me("SimulationDelaymsec") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property logEnabled() As Boolean
            Get
                Return CType(Me("logEnabled"),Boolean)
            End Get
            Set
                Me("logEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property logAlwaysStartNewLogfile() As Boolean
            Get
                Return CType(Me("logAlwaysStartNewLogfile"),Boolean)
            End Get
            Set
                Me("logAlwaysStartNewLogfile") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("www.google.com")>  _
        Public Property internetConnectionTestHost() As String
            Get
                Return CType(Me("internetConnectionTestHost"),String)
            End Get
            Set
                Me("internetConnectionTestHost") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("7C30")>  _
        Public Property lastheardDefaultSymbol() As String
            Get
                Return CType(Me("lastheardDefaultSymbol"),String)
            End Get
            Set
                Me("lastheardDefaultSymbol") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("TCP|7C29,TCP:POS|7C2D,TCP:MSC|7C2F,TCP:WTR|7C2E,MSG|7C2A,MSG:INB|7C2A,MSG:SNT|7C"& _ 
            "2A,ERR|7C2B,REP|7C2C,REP:POS|7C2D,REP:MSC|7C2F,REP:WTR|7C2E")>  _
        Public Property lastheardSymbols() As String
            Get
                Return CType(Me("lastheardSymbols"),String)
            End Get
            Set
                Me("lastheardSymbols") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("189, 189, 189")>  _
        Public Property symbolTransparentColor() As Global.System.Drawing.Color
            Get
                Return CType(Me("symbolTransparentColor"),Global.System.Drawing.Color)
            End Get
            Set
                Me("symbolTransparentColor") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1090, 0")>  _
        Public Property lastheardWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("lastheardWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("lastheardWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("300, 700")>  _
        Public Property lastheardWindowSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("lastheardWindowSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("lastheardWindowSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Last Heard")>  _
        Public Property lastheardWindowTitle() As String
            Get
                Return CType(Me("lastheardWindowTitle"),String)
            End Get
            Set
                Me("lastheardWindowTitle") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property lastheardWindowVisible() As Boolean
            Get
                Return CType(Me("lastheardWindowVisible"),Boolean)
            End Get
            Set
                Me("lastheardWindowVisible") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("20, 20")>  _
        Public Property messagingWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("messagingWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("messagingWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("900, 620")>  _
        Public Property messagingWindowSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("messagingWindowSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("messagingWindowSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("160")>  _
        Public Property messagingScOuterDistance() As Integer
            Get
                Return CType(Me("messagingScOuterDistance"),Integer)
            End Get
            Set
                Me("messagingScOuterDistance") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("261")>  _
        Public Property messagingScInnerDistance() As Integer
            Get
                Return CType(Me("messagingScInnerDistance"),Integer)
            End Get
            Set
                Me("messagingScInnerDistance") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property messagingReadingPane() As Boolean
            Get
                Return CType(Me("messagingReadingPane"),Boolean)
            End Get
            Set
                Me("messagingReadingPane") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property messagingMessageCounter() As Integer
            Get
                Return CType(Me("messagingMessageCounter"),Integer)
            End Get
            Set
                Me("messagingMessageCounter") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute(".bmp")>  _
        Public Property miscSymbolSuffix() As String
            Get
                Return CType(Me("miscSymbolSuffix"),String)
            End Get
            Set
                Me("miscSymbolSuffix") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>  _
        Public Property mainWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("mainWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("mainWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1090, 700")>  _
        Public Property mainWindowSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("mainWindowSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("mainWindowSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 701")>  _
        Public Property commmonitorWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("commmonitorWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("commmonitorWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("927, 281")>  _
        Public Property commmonitorWindowSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("commmonitorWindowSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("commmonitorWindowSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property commmonitorWindowVisible() As Boolean
            Get
                Return CType(Me("commmonitorWindowVisible"),Boolean)
            End Get
            Set
                Me("commmonitorWindowVisible") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("927, 701")>  _
        Public Property gpsdataWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("gpsdataWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("gpsdataWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("514, 341")>  _
        Public Property gpsdataWindowSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("gpsdataWindowSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("gpsdataWindowSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property gpsdataWindowVisible() As Boolean
            Get
                Return CType(Me("gpsdataWindowVisible"),Boolean)
            End Get
            Set
                Me("gpsdataWindowVisible") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property firstTimeRun() As Boolean
            Get
                Return CType(Me("firstTimeRun"),Boolean)
            End Get
            Set
                Me("firstTimeRun") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>  _
        Public Property mainDefaultWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("mainDefaultWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("mainDefaultWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1090, 700")>  _
        Public Property mainDefaultWindowSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("mainDefaultWindowSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("mainDefaultWindowSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1090, 0")>  _
        Public Property lastheardDefaultWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("lastheardDefaultWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("lastheardDefaultWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("300, 700")>  _
        Public Property lastheardDefaultWindowSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("lastheardDefaultWindowSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("lastheardDefaultWindowSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("sounds\alarm.wav")>  _
        Public Property soundAlarm() As String
            Get
                Return CType(Me("soundAlarm"),String)
            End Get
            Set
                Me("soundAlarm") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property soundAlarmEnabled() As Boolean
            Get
                Return CType(Me("soundAlarmEnabled"),Boolean)
            End Get
            Set
                Me("soundAlarmEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property alertOnMicEEmergency() As Boolean
            Get
                Return CType(Me("alertOnMicEEmergency"),Boolean)
            End Get
            Set
                Me("alertOnMicEEmergency") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("sounds\newstation.wav")>  _
        Public Property soundNewRX() As String
            Get
                Return CType(Me("soundNewRX"),String)
            End Get
            Set
                Me("soundNewRX") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property soundNewRXEnabled() As Boolean
            Get
                Return CType(Me("soundNewRXEnabled"),Boolean)
            End Get
            Set
                Me("soundNewRXEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("sounds\rxbeacon.wav")>  _
        Public Property soundRXBeacon() As String
            Get
                Return CType(Me("soundRXBeacon"),String)
            End Get
            Set
                Me("soundRXBeacon") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property soundRXBeaconEnabled() As Boolean
            Get
                Return CType(Me("soundRXBeaconEnabled"),Boolean)
            End Get
            Set
                Me("soundRXBeaconEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("sounds\mail.wav")>  _
        Public Property soundRXMessage() As String
            Get
                Return CType(Me("soundRXMessage"),String)
            End Get
            Set
                Me("soundRXMessage") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property soundRXMessageEnabled() As Boolean
            Get
                Return CType(Me("soundRXMessageEnabled"),Boolean)
            End Get
            Set
                Me("soundRXMessageEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("sounds\txbeacon.wav")>  _
        Public Property soundTXBeacon() As String
            Get
                Return CType(Me("soundTXBeacon"),String)
            End Get
            Set
                Me("soundTXBeacon") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property soundTXBeaconEnabled() As Boolean
            Get
                Return CType(Me("soundTXBeaconEnabled"),Boolean)
            End Get
            Set
                Me("soundTXBeaconEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("sounds\update.wav")>  _
        Public Property soundUpdateRX() As String
            Get
                Return CType(Me("soundUpdateRX"),String)
            End Get
            Set
                Me("soundUpdateRX") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property soundUpdateRXEnabled() As Boolean
            Get
                Return CType(Me("soundUpdateRXEnabled"),Boolean)
            End Get
            Set
                Me("soundUpdateRXEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("7C30")>  _
        Public Property defaultNodeSymbol() As String
            Get
                Return CType(Me("defaultNodeSymbol"),String)
            End Get
            Set
                Me("defaultNodeSymbol") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property mapShowCrosshair() As Boolean
            Get
                Return CType(Me("mapShowCrosshair"),Boolean)
            End Get
            Set
                Me("mapShowCrosshair") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property mapCenterOnReports() As Boolean
            Get
                Return CType(Me("mapCenterOnReports"),Boolean)
            End Get
            Set
                Me("mapCenterOnReports") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property mapToolTipStations() As String
            Get
                Return CType(Me("mapToolTipStations"),String)
            End Get
            Set
                Me("mapToolTipStations") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("/>")>  _
        Public Property aprsMySymbol() As String
            Get
                Return CType(Me("aprsMySymbol"),String)
            End Get
            Set
                Me("aprsMySymbol") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property aprsRecordPackets() As Boolean
            Get
                Return CType(Me("aprsRecordPackets"),Boolean)
            End Get
            Set
                Me("aprsRecordPackets") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("PinpointRawpackets")>  _
        Public Property aprsRecordFile() As String
            Get
                Return CType(Me("aprsRecordFile"),String)
            End Get
            Set
                Me("aprsRecordFile") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute(".txt")>  _
        Public Property aprsRecordFileSuffix() As String
            Get
                Return CType(Me("aprsRecordFileSuffix"),String)
            End Get
            Set
                Me("aprsRecordFileSuffix") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("GoogleMap")>  _
        Public Property mapProvider() As String
            Get
                Return CType(Me("mapProvider"),String)
            End Get
            Set
                Me("mapProvider") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("55")>  _
        Public Property mapTrackOpacity() As Integer
            Get
                Return CType(Me("mapTrackOpacity"),Integer)
            End Get
            Set
                Me("mapTrackOpacity") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("symbols")>  _
        Public Property symbolFilePath() As String
            Get
                Return CType(Me("symbolFilePath"),String)
            End Get
            Set
                Me("symbolFilePath") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 701")>  _
        Public Property commmonitorDefaultWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("commmonitorDefaultWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("commmonitorDefaultWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("927, 281")>  _
        Public Property commmonitorDefaultWindowSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("commmonitorDefaultWindowSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("commmonitorDefaultWindowSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("927, 701")>  _
        Public Property gpsdataDefaultWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("gpsdataDefaultWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("gpsdataDefaultWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property mapDefaultPositionAltitude() As Double
            Get
                Return CType(Me("mapDefaultPositionAltitude"),Double)
            End Get
            Set
                Me("mapDefaultPositionAltitude") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property mapShowMyPosition() As Boolean
            Get
                Return CType(Me("mapShowMyPosition"),Boolean)
            End Get
            Set
                Me("mapShowMyPosition") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("4")>  _
        Public Property mapTrackWidth() As Integer
            Get
                Return CType(Me("mapTrackWidth"),Integer)
            End Get
            Set
                Me("mapTrackWidth") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10")>  _
        Public Property mapTrackPointsMax() As Integer
            Get
                Return CType(Me("mapTrackPointsMax"),Integer)
            End Get
            Set
                Me("mapTrackPointsMax") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("ForestGreen")>  _
        Public Property mapGPXTrackColor() As Global.System.Drawing.Color
            Get
                Return CType(Me("mapGPXTrackColor"),Global.System.Drawing.Color)
            End Get
            Set
                Me("mapGPXTrackColor") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
        Public Property mapGPXTrackWidth() As Integer
            Get
                Return CType(Me("mapGPXTrackWidth"),Integer)
            End Get
            Set
                Me("mapGPXTrackWidth") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("55")>  _
        Public Property mapGPXTrackOpacity() As Integer
            Get
                Return CType(Me("mapGPXTrackOpacity"),Integer)
            End Get
            Set
                Me("mapGPXTrackOpacity") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
        Public Property mapGPXWaypointText() As Integer
            Get
                Return CType(Me("mapGPXWaypointText"),Integer)
            End Get
            Set
                Me("mapGPXWaypointText") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property messageAutoAnswerEnabled() As Boolean
            Get
                Return CType(Me("messageAutoAnswerEnabled"),Boolean)
            End Get
            Set
                Me("messageAutoAnswerEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("While Driving")>  _
        Public Property messageAutoAnswer() As String
            Get
                Return CType(Me("messageAutoAnswer"),String)
            End Get
            Set
                Me("messageAutoAnswer") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("I'm currently driving.")>  _
        Public Property messageAutoAnswerMessage() As String
            Get
                Return CType(Me("messageAutoAnswerMessage"),String)
            End Get
            Set
                Me("messageAutoAnswerMessage") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1200")>  _
        Public Property aprsModemRFSpeed() As String
            Get
                Return CType(Me("aprsModemRFSpeed"),String)
            End Get
            Set
                Me("aprsModemRFSpeed") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("14580")>  _
        Public Property aprsISUDPport() As String
            Get
                Return CType(Me("aprsISUDPport"),String)
            End Get
            Set
                Me("aprsISUDPport") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("noam.aprs2.net")>  _
        Public Property aprsISdefaultServer() As String
            Get
                Return CType(Me("aprsISdefaultServer"),String)
            End Get
            Set
                Me("aprsISdefaultServer") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property aprsISiGateEnabled() As Boolean
            Get
                Return CType(Me("aprsISiGateEnabled"),Boolean)
            End Get
            Set
                Me("aprsISiGateEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property aprsISiGatePassword() As String
            Get
                Return CType(Me("aprsISiGatePassword"),String)
            End Get
            Set
                Me("aprsISiGatePassword") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("25")>  _
        Public Property aprsISrange() As Integer
            Get
                Return CType(Me("aprsISrange"),Integer)
            End Get
            Set
                Me("aprsISrange") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property mapShowScale() As Boolean
            Get
                Return CType(Me("mapShowScale"),Boolean)
            End Get
            Set
                Me("mapShowScale") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property mapShiftRequiredForClickOnMap() As Boolean
            Get
                Return CType(Me("mapShiftRequiredForClickOnMap"),Boolean)
            End Get
            Set
                Me("mapShiftRequiredForClickOnMap") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property keepTopMostWindows() As Boolean
            Get
                Return CType(Me("keepTopMostWindows"),Boolean)
            End Get
            Set
                Me("keepTopMostWindows") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property remindConnectedDevices() As Boolean
            Get
                Return CType(Me("remindConnectedDevices"),Boolean)
            End Get
            Set
                Me("remindConnectedDevices") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property units() As Integer
            Get
                Return CType(Me("units"),Integer)
            End Get
            Set
                Me("units") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("30")>  _
        Public Property dupeCheckInSeconds() As Long
            Get
                Return CType(Me("dupeCheckInSeconds"),Long)
            End Get
            Set
                Me("dupeCheckInSeconds") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("514, 341")>  _
        Public Property gpsdataWindowDefaultSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("gpsdataWindowDefaultSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("gpsdataWindowDefaultSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property soundMute() As Boolean
            Get
                Return CType(Me("soundMute"),Boolean)
            End Get
            Set
                Me("soundMute") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("14501")>  _
        Public Property aprsISstatusPort() As String
            Get
                Return CType(Me("aprsISstatusPort"),String)
            End Get
            Set
                Me("aprsISstatusPort") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("filter ")>  _
        Public Property aprsIScustomFilter() As String
            Get
                Return CType(Me("aprsIScustomFilter"),String)
            End Get
            Set
                Me("aprsIScustomFilter") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property aprsISuseCustomFilter() As Boolean
            Get
                Return CType(Me("aprsISuseCustomFilter"),Boolean)
            End Get
            Set
                Me("aprsISuseCustomFilter") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property aprsISonlyIgateDirectPackets() As Boolean
            Get
                Return CType(Me("aprsISonlyIgateDirectPackets"),Boolean)
            End Get
            Set
                Me("aprsISonlyIgateDirectPackets") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property aprsISTxIGateEnabled() As Boolean
            Get
                Return CType(Me("aprsISTxIGateEnabled"),Boolean)
            End Get
            Set
                Me("aprsISTxIGateEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("WIDE1-1")>  _
        Public Property aprsISTxIGateViaPath() As String
            Get
                Return CType(Me("aprsISTxIGateViaPath"),String)
            End Get
            Set
                Me("aprsISTxIGateViaPath") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property aprsISTxIGateRequireDirectHeard() As Boolean
            Get
                Return CType(Me("aprsISTxIGateRequireDirectHeard"),Boolean)
            End Get
            Set
                Me("aprsISTxIGateRequireDirectHeard") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("60")>  _
        Public Property aprsISTxIGateHeardWindowMinutes() As Integer
            Get
                Return CType(Me("aprsISTxIGateHeardWindowMinutes"),Integer)
            End Get
            Set
                Me("aprsISTxIGateHeardWindowMinutes") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property aprsISTxIGateCourtesyPosCount() As Integer
            Get
                Return CType(Me("aprsISTxIGateCourtesyPosCount"),Integer)
            End Get
            Set
                Me("aprsISTxIGateCourtesyPosCount") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("6")>  _
        Public Property aprsISTxIGateRateLimit1Min() As Integer
            Get
                Return CType(Me("aprsISTxIGateRateLimit1Min"),Integer)
            End Get
            Set
                Me("aprsISTxIGateRateLimit1Min") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10")>  _
        Public Property aprsISTxIGateRateLimit5Min() As Integer
            Get
                Return CType(Me("aprsISTxIGateRateLimit5Min"),Integer)
            End Get
            Set
                Me("aprsISTxIGateRateLimit5Min") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("60")>  _
        Public Property aprsCleanupInMinutes() As Integer
            Get
                Return CType(Me("aprsCleanupInMinutes"),Integer)
            End Get
            Set
                Me("aprsCleanupInMinutes") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property aprsCleanupEnabled() As Boolean
            Get
                Return CType(Me("aprsCleanupEnabled"),Boolean)
            End Get
            Set
                Me("aprsCleanupEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property expandTreenodeOnStationClick() As Boolean
            Get
                Return CType(Me("expandTreenodeOnStationClick"),Boolean)
            End Get
            Set
                Me("expandTreenodeOnStationClick") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("127.0.0.1")>  _
        Public Property networkTNCnode() As String
            Get
                Return CType(Me("networkTNCnode"),String)
            End Get
            Set
                Me("networkTNCnode") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("8001")>  _
        Public Property networkTNCUDPport() As String
            Get
                Return CType(Me("networkTNCUDPport"),String)
            End Get
            Set
                Me("networkTNCUDPport") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property aprsISconnectAtStartup() As Boolean
            Get
                Return CType(Me("aprsISconnectAtStartup"),Boolean)
            End Get
            Set
                Me("aprsISconnectAtStartup") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property mapCenterOnMyPosition() As Boolean
            Get
                Return CType(Me("mapCenterOnMyPosition"),Boolean)
            End Get
            Set
                Me("mapCenterOnMyPosition") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property useMetricOverride() As Boolean
            Get
                Return CType(Me("useMetricOverride"),Boolean)
            End Get
            Set
                Me("useMetricOverride") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property checkForUpdatesAtStartup() As Boolean
            Get
                Return CType(Me("checkForUpdatesAtStartup"),Boolean)
            End Get
            Set
                Me("checkForUpdatesAtStartup") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property trackAllStations() As Boolean
            Get
                Return CType(Me("trackAllStations"),Boolean)
            End Get
            Set
                Me("trackAllStations") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property mapOnlyShowDirectStations() As Boolean
            Get
                Return CType(Me("mapOnlyShowDirectStations"),Boolean)
            End Get
            Set
                Me("mapOnlyShowDirectStations") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute(",")>  _
        Public Property unprotopathDelimiter() As String
            Get
                Return CType(Me("unprotopathDelimiter"),String)
            End Get
            Set
                Me("unprotopathDelimiter") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property toCallOverride() As String
            Get
                Return CType(Me("toCallOverride"),String)
            End Get
            Set
                Me("toCallOverride") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property toCallOverrideEnabled() As Boolean
            Get
                Return CType(Me("toCallOverrideEnabled"),Boolean)
            End Get
            Set
                Me("toCallOverrideEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0.0625")>  _
        Public Property aprsBeaconMinimumDistanceInMiles() As Double
            Get
                Return CType(Me("aprsBeaconMinimumDistanceInMiles"),Double)
            End Get
            Set
                Me("aprsBeaconMinimumDistanceInMiles") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("KFTG")>  _
        Public Property wxNexRadSite() As String
            Get
                Return CType(Me("wxNexRadSite"),String)
            End Get
            Set
                Me("wxNexRadSite") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("NWS")>  _
        Public Property wxNexRadSource() As String
            Get
                Return CType(Me("wxNexRadSource"),String)
            End Get
            Set
                Me("wxNexRadSource") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property wxNexRadShowLegend() As Boolean
            Get
                Return CType(Me("wxNexRadShowLegend"),Boolean)
            End Get
            Set
                Me("wxNexRadShowLegend") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("CLOSEST")>  _
        Public Property wxNexRadMode() As String
            Get
                Return CType(Me("wxNexRadMode"),String)
            End Get
            Set
                Me("wxNexRadMode") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0.3")>  _
        Public Property wxNexRadOpacity() As Double
            Get
                Return CType(Me("wxNexRadOpacity"),Double)
            End Get
            Set
                Me("wxNexRadOpacity") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Reflectivity")>  _
        Public Property wxNexRadProduct() As String
            Get
                Return CType(Me("wxNexRadProduct"),String)
            End Get
            Set
                Me("wxNexRadProduct") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0.8")>  _
        Public Property wxWarningOutlineOpacity() As Single
            Get
                Return CType(Me("wxWarningOutlineOpacity"),Single)
            End Get
            Set
                Me("wxWarningOutlineOpacity") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property wxWarningOutlineWidth() As Single
            Get
                Return CType(Me("wxWarningOutlineWidth"),Single)
            End Get
            Set
                Me("wxWarningOutlineWidth") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0.5")>  _
        Public Property wxWarningFillInOpacity() As Single
            Get
                Return CType(Me("wxWarningFillInOpacity"),Single)
            End Get
            Set
                Me("wxWarningFillInOpacity") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property wxWarningShowWarnings() As Boolean
            Get
                Return CType(Me("wxWarningShowWarnings"),Boolean)
            End Get
            Set
                Me("wxWarningShowWarnings") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property wxWarningShowWatches() As Boolean
            Get
                Return CType(Me("wxWarningShowWatches"),Boolean)
            End Get
            Set
                Me("wxWarningShowWatches") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property wxWarningShowAdvisories() As Boolean
            Get
                Return CType(Me("wxWarningShowAdvisories"),Boolean)
            End Get
            Set
                Me("wxWarningShowAdvisories") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property wxWarningShowRedFlag() As Boolean
            Get
                Return CType(Me("wxWarningShowRedFlag"),Boolean)
            End Get
            Set
                Me("wxWarningShowRedFlag") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property wxWarningShowOther() As Boolean
            Get
                Return CType(Me("wxWarningShowOther"),Boolean)
            End Get
            Set
                Me("wxWarningShowOther") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property wxWarningAlertInsideWarning() As Boolean
            Get
                Return CType(Me("wxWarningAlertInsideWarning"),Boolean)
            End Get
            Set
                Me("wxWarningAlertInsideWarning") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property wxWarningShowLabels() As String
            Get
                Return CType(Me("wxWarningShowLabels"),String)
            End Get
            Set
                Me("wxWarningShowLabels") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0.8")>  _
        Public Property fireOutlineOpacity() As Single
            Get
                Return CType(Me("fireOutlineOpacity"),Single)
            End Get
            Set
                Me("fireOutlineOpacity") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property fireOutlineWidth() As Single
            Get
                Return CType(Me("fireOutlineWidth"),Single)
            End Get
            Set
                Me("fireOutlineWidth") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0.5")>  _
        Public Property fireFillInOpacity() As Single
            Get
                Return CType(Me("fireFillInOpacity"),Single)
            End Get
            Set
                Me("fireFillInOpacity") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property fireShowWildfires() As Boolean
            Get
                Return CType(Me("fireShowWildfires"),Boolean)
            End Get
            Set
                Me("fireShowWildfires") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property fireShowPrescribed() As Boolean
            Get
                Return CType(Me("fireShowPrescribed"),Boolean)
            End Get
            Set
                Me("fireShowPrescribed") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property fireShowLabels() As Boolean
            Get
                Return CType(Me("fireShowLabels"),Boolean)
            End Get
            Set
                Me("fireShowLabels") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("45")>  _
        Public Property wxNexRadOfflineThresholdMinutes() As String
            Get
                Return CType(Me("wxNexRadOfflineThresholdMinutes"),String)
            End Get
            Set
                Me("wxNexRadOfflineThresholdMinutes") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property fireShowActiveFiresOnly() As Boolean
            Get
                Return CType(Me("fireShowActiveFiresOnly"),Boolean)
            End Get
            Set
                Me("fireShowActiveFiresOnly") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("90")>  _
        Public Property mapDefaultHeading() As Double
            Get
                Return CType(Me("mapDefaultHeading"),Double)
            End Get
            Set
                Me("mapDefaultHeading") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("PinPoint APRS v2.3")>  _
        Public Property aprsMyPositionText() As String
            Get
                Return CType(Me("aprsMyPositionText"),String)
            End Get
            Set
                Me("aprsMyPositionText") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property aprsBeaconRF() As Boolean
            Get
                Return CType(Me("aprsBeaconRF"),Boolean)
            End Get
            Set
                Me("aprsBeaconRF") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property aprsBeaconAPRSIS() As Boolean
            Get
                Return CType(Me("aprsBeaconAPRSIS"),Boolean)
            End Get
            Set
                Me("aprsBeaconAPRSIS") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("DarkSlateGray")>  _
        Public Property mapTooltipFontColor() As Global.System.Drawing.Color
            Get
                Return CType(Me("mapTooltipFontColor"),Global.System.Drawing.Color)
            End Get
            Set
                Me("mapTooltipFontColor") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10")>  _
        Public Property mapTooltipFontSize() As Single
            Get
                Return CType(Me("mapTooltipFontSize"),Single)
            End Get
            Set
                Me("mapTooltipFontSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("White")>  _
        Public Property mapTooltipBackgroundColor() As Global.System.Drawing.Color
            Get
                Return CType(Me("mapTooltipBackgroundColor"),Global.System.Drawing.Color)
            End Get
            Set
                Me("mapTooltipBackgroundColor") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("DarkSlateGray")>  _
        Public Property mapTooltipBorderColor() As Global.System.Drawing.Color
            Get
                Return CType(Me("mapTooltipBorderColor"),Global.System.Drawing.Color)
            End Get
            Set
                Me("mapTooltipBorderColor") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("60")>  _
        Public Property mapTooltipOpacity() As Integer
            Get
                Return CType(Me("mapTooltipOpacity"),Integer)
            End Get
            Set
                Me("mapTooltipOpacity") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("30")>  _
        Public Property mapFillInOpacity() As String
            Get
                Return CType(Me("mapFillInOpacity"),String)
            End Get
            Set
                Me("mapFillInOpacity") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("4")>  _
        Public Property wxAnimationFrames() As Integer
            Get
                Return CType(Me("wxAnimationFrames"),Integer)
            End Get
            Set
                Me("wxAnimationFrames") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("800")>  _
        Public Property gpsRateLimitMaxSpeedKmh() As Double
            Get
                Return CType(Me("gpsRateLimitMaxSpeedKmh"),Double)
            End Get
            Set
                Me("gpsRateLimitMaxSpeedKmh") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("5000")>  _
        Public Property serialportWriteTimeout() As Integer
            Get
                Return CType(Me("serialportWriteTimeout"),Integer)
            End Get
            Set
                Me("serialportWriteTimeout") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property wxWarningsShowList() As Boolean
            Get
                Return CType(Me("wxWarningsShowList"),Boolean)
            End Get
            Set
                Me("wxWarningsShowList") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property mapStadiaMapsAPIKey() As String
            Get
                Return CType(Me("mapStadiaMapsAPIKey"),String)
            End Get
            Set
                Me("mapStadiaMapsAPIKey") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property mapOpenAipApiKey() As String
            Get
                Return CType(Me("mapOpenAipApiKey"),String)
            End Get
            Set
                Me("mapOpenAipApiKey") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("500")>  _
        Public Property wxAnimationInterval() As Integer
            Get
                Return CType(Me("wxAnimationInterval"),Integer)
            End Get
            Set
                Me("wxAnimationInterval") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property tncKISSTXport() As Integer
            Get
                Return CType(Me("tncKISSTXport"),Integer)
            End Get
            Set
                Me("tncKISSTXport") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property messagingWindowVisible() As Boolean
            Get
                Return CType(Me("messagingWindowVisible"),Boolean)
            End Get
            Set
                Me("messagingWindowVisible") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("20, 20")>  _
        Public Property messagingDefaultWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("messagingDefaultWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("messagingDefaultWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("900, 620")>  _
        Public Property messagingDefaultWindowSize() As Global.System.Drawing.Point
            Get
                Return CType(Me("messagingDefaultWindowSize"),Global.System.Drawing.Point)
            End Get
            Set
                Me("messagingDefaultWindowSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property mapCartoApiKey() As String
            Get
                Return CType(Me("mapCartoApiKey"),String)
            End Get
            Set
                Me("mapCartoApiKey") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property settingsUpgradeRequired() As Boolean
            Get
                Return CType(Me("settingsUpgradeRequired"),Boolean)
            End Get
            Set
                Me("settingsUpgradeRequired") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property tnc1Enabled() As Boolean
            Get
                Return CType(Me("tnc1Enabled"),Boolean)
            End Get
            Set
                Me("tnc1Enabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property tnc1Name() As String
            Get
                Return CType(Me("tnc1Name"),String)
            End Get
            Set
                Me("tnc1Name") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property tnc2Enabled() As Boolean
            Get
                Return CType(Me("tnc2Enabled"),Boolean)
            End Get
            Set
                Me("tnc2Enabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property tnc2Name() As String
            Get
                Return CType(Me("tnc2Name"),String)
            End Get
            Set
                Me("tnc2Name") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property tnc2Type() As String
            Get
                Return CType(Me("tnc2Type"),String)
            End Get
            Set
                Me("tnc2Type") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property tnc2Comport() As String
            Get
                Return CType(Me("tnc2Comport"),String)
            End Get
            Set
                Me("tnc2Comport") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("9600")>  _
        Public Property tnc2Baudrate() As Integer
            Get
                Return CType(Me("tnc2Baudrate"),Integer)
            End Get
            Set
                Me("tnc2Baudrate") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("8")>  _
        Public Property tnc2Databits() As Integer
            Get
                Return CType(Me("tnc2Databits"),Integer)
            End Get
            Set
                Me("tnc2Databits") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("None")>  _
        Public Property tnc2Parity() As String
            Get
                Return CType(Me("tnc2Parity"),String)
            End Get
            Set
                Me("tnc2Parity") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property tnc2Stopbits() As Integer
            Get
                Return CType(Me("tnc2Stopbits"),Integer)
            End Get
            Set
                Me("tnc2Stopbits") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("None")>  _
        Public Property tnc2FlowControl() As String
            Get
                Return CType(Me("tnc2FlowControl"),String)
            End Get
            Set
                Me("tnc2FlowControl") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("CR")>  _
        Public Property tnc2NewlineCharacter() As String
            Get
                Return CType(Me("tnc2NewlineCharacter"),String)
            End Get
            Set
                Me("tnc2NewlineCharacter") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property tnc2SendStartupSequence() As Boolean
            Get
                Return CType(Me("tnc2SendStartupSequence"),Boolean)
            End Get
            Set
                Me("tnc2SendStartupSequence") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property tnc2SendShutdownSequence() As Boolean
            Get
                Return CType(Me("tnc2SendShutdownSequence"),Boolean)
            End Get
            Set
                Me("tnc2SendShutdownSequence") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property tnc2ConnectAtStartup() As Boolean
            Get
                Return CType(Me("tnc2ConnectAtStartup"),Boolean)
            End Get
            Set
                Me("tnc2ConnectAtStartup") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1200")>  _
        Public Property tnc2ModemRFSpeed() As String
            Get
                Return CType(Me("tnc2ModemRFSpeed"),String)
            End Get
            Set
                Me("tnc2ModemRFSpeed") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property tnc2NetworkNode() As String
            Get
                Return CType(Me("tnc2NetworkNode"),String)
            End Get
            Set
                Me("tnc2NetworkNode") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("8001")>  _
        Public Property tnc2NetworkPort() As String
            Get
                Return CType(Me("tnc2NetworkPort"),String)
            End Get
            Set
                Me("tnc2NetworkPort") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property tnc2KISSTXport() As Integer
            Get
                Return CType(Me("tnc2KISSTXport"),Integer)
            End Get
            Set
                Me("tnc2KISSTXport") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("WIDE1-1")>  _
        Public Property tnc2Path() As String
            Get
                Return CType(Me("tnc2Path"),String)
            End Get
            Set
                Me("tnc2Path") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property tnc2DigiEnabled() As Boolean
            Get
                Return CType(Me("tnc2DigiEnabled"),Boolean)
            End Get
            Set
                Me("tnc2DigiEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("WIDE1-1")>  _
        Public Property tnc2DigiPath() As String
            Get
                Return CType(Me("tnc2DigiPath"),String)
            End Get
            Set
                Me("tnc2DigiPath") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property tnc2BeaconEnabled() As Boolean
            Get
                Return CType(Me("tnc2BeaconEnabled"),Boolean)
            End Get
            Set
                Me("tnc2BeaconEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1800")>  _
        Public Property tnc2BeaconIntervalSeconds() As Integer
            Get
                Return CType(Me("tnc2BeaconIntervalSeconds"),Integer)
            End Get
            Set
                Me("tnc2BeaconIntervalSeconds") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("3")>  _
        Public Property tnc2BeaconDistanceMiles() As Integer
            Get
                Return CType(Me("tnc2BeaconDistanceMiles"),Integer)
            End Get
            Set
                Me("tnc2BeaconDistanceMiles") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("35")>  _
        Public Property tnc2BeaconHeadingchangeDegrees() As Integer
            Get
                Return CType(Me("tnc2BeaconHeadingchangeDegrees"),Integer)
            End Get
            Set
                Me("tnc2BeaconHeadingchangeDegrees") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property gpsPassthroughTncNumber() As Integer
            Get
                Return CType(Me("gpsPassthroughTncNumber"),Integer)
            End Get
            Set
                Me("gpsPassthroughTncNumber") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1")>  _
        Public Property aprsISBeaconIntervalSeconds() As Integer
            Get
                Return CType(Me("aprsISBeaconIntervalSeconds"),Integer)
            End Get
            Set
                Me("aprsISBeaconIntervalSeconds") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1")>  _
        Public Property tnc2BeaconAltitude() As Integer
            Get
                Return CType(Me("tnc2BeaconAltitude"),Integer)
            End Get
            Set
                Me("tnc2BeaconAltitude") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1")>  _
        Public Property tnc2BeaconCourseSpeed() As Integer
            Get
                Return CType(Me("tnc2BeaconCourseSpeed"),Integer)
            End Get
            Set
                Me("tnc2BeaconCourseSpeed") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1")>  _
        Public Property aprsISBeaconAltitude() As Integer
            Get
                Return CType(Me("aprsISBeaconAltitude"),Integer)
            End Get
            Set
                Me("aprsISBeaconAltitude") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1")>  _
        Public Property aprsISBeaconCourseSpeed() As Integer
            Get
                Return CType(Me("aprsISBeaconCourseSpeed"),Integer)
            End Get
            Set
                Me("aprsISBeaconCourseSpeed") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1")>  _
        Public Property aprsISBeaconDistanceMiles() As Integer
            Get
                Return CType(Me("aprsISBeaconDistanceMiles"),Integer)
            End Get
            Set
                Me("aprsISBeaconDistanceMiles") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1")>  _
        Public Property aprsISBeaconHeadingchangeDegrees() As Integer
            Get
                Return CType(Me("aprsISBeaconHeadingchangeDegrees"),Integer)
            End Get
            Set
                Me("aprsISBeaconHeadingchangeDegrees") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Single")>  _
        Public Property messagingWindowLayout() As String
            Get
                Return CType(Me("messagingWindowLayout"),String)
            End Get
            Set
                Me("messagingWindowLayout") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>  _
        Public Property messageThreadWindowSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("messageThreadWindowSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("messageThreadWindowSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>  _
        Public Property messageThreadWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("messageThreadWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("messageThreadWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>  _
        Public Property eventsListWindowSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("eventsListWindowSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("eventsListWindowSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>  _
        Public Property eventsListWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("eventsListWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("eventsListWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-32768, -32768")>  _
        Public Property weatherAlertsListWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("weatherAlertsListWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("weatherAlertsListWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-32768, -32768")>  _
        Public Property authorMessagesWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("authorMessagesWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("authorMessagesWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>  _
        Public Property authorMessagesWindowSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("authorMessagesWindowSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("authorMessagesWindowSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-32768, -32768")>  _
        Public Property packetFilterWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("packetFilterWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("packetFilterWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property wxNexRadStartAtStartup() As Boolean
            Get
                Return CType(Me("wxNexRadStartAtStartup"),Boolean)
            End Get
            Set
                Me("wxNexRadStartAtStartup") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property wxWarningsStartAtStartup() As Boolean
            Get
                Return CType(Me("wxWarningsStartAtStartup"),Boolean)
            End Get
            Set
                Me("wxWarningsStartAtStartup") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property fireStartAtStartup() As Boolean
            Get
                Return CType(Me("fireStartAtStartup"),Boolean)
            End Get
            Set
                Me("fireStartAtStartup") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1")>  _
        Public Property tnc1BeaconFormat() As Integer
            Get
                Return CType(Me("tnc1BeaconFormat"),Integer)
            End Get
            Set
                Me("tnc1BeaconFormat") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property tnc1MicEStatus() As Integer
            Get
                Return CType(Me("tnc1MicEStatus"),Integer)
            End Get
            Set
                Me("tnc1MicEStatus") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1")>  _
        Public Property tnc2BeaconFormat() As Integer
            Get
                Return CType(Me("tnc2BeaconFormat"),Integer)
            End Get
            Set
                Me("tnc2BeaconFormat") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property tnc2MicEStatus() As Integer
            Get
                Return CType(Me("tnc2MicEStatus"),Integer)
            End Get
            Set
                Me("tnc2MicEStatus") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property tnc1SendObjects() As Boolean
            Get
                Return CType(Me("tnc1SendObjects"),Boolean)
            End Get
            Set
                Me("tnc1SendObjects") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property tnc2SendObjects() As Boolean
            Get
                Return CType(Me("tnc2SendObjects"),Boolean)
            End Get
            Set
                Me("tnc2SendObjects") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property aprsIsSendObjects() As Boolean
            Get
                Return CType(Me("aprsIsSendObjects"),Boolean)
            End Get
            Set
                Me("aprsIsSendObjects") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property tnc1RxGateEnabled() As Boolean
            Get
                Return CType(Me("tnc1RxGateEnabled"),Boolean)
            End Get
            Set
                Me("tnc1RxGateEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property tnc2RxGateEnabled() As Boolean
            Get
                Return CType(Me("tnc2RxGateEnabled"),Boolean)
            End Get
            Set
                Me("tnc2RxGateEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property tnc2RxGateDirectOnly() As Boolean
            Get
                Return CType(Me("tnc2RxGateDirectOnly"),Boolean)
            End Get
            Set
                Me("tnc2RxGateDirectOnly") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property tnc1TxIGateAllowed() As Boolean
            Get
                Return CType(Me("tnc1TxIGateAllowed"),Boolean)
            End Get
            Set
                Me("tnc1TxIGateAllowed") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property tnc2TxIGateAllowed() As Boolean
            Get
                Return CType(Me("tnc2TxIGateAllowed"),Boolean)
            End Get
            Set
                Me("tnc2TxIGateAllowed") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property tnc2TxIGateViaPath() As String
            Get
                Return CType(Me("tnc2TxIGateViaPath"),String)
            End Get
            Set
                Me("tnc2TxIGateViaPath") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property tnc2TxIGateRequireDirectHeard() As Boolean
            Get
                Return CType(Me("tnc2TxIGateRequireDirectHeard"),Boolean)
            End Get
            Set
                Me("tnc2TxIGateRequireDirectHeard") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
        Public Property tnc2TxIGateRateLimit1Min() As Integer
            Get
                Return CType(Me("tnc2TxIGateRateLimit1Min"),Integer)
            End Get
            Set
                Me("tnc2TxIGateRateLimit1Min") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("6")>  _
        Public Property tnc2TxIGateRateLimit5Min() As Integer
            Get
                Return CType(Me("tnc2TxIGateRateLimit5Min"),Integer)
            End Get
            Set
                Me("tnc2TxIGateRateLimit5Min") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property adsbUseLocal() As Boolean
            Get
                Return CType(Me("adsbUseLocal"),Boolean)
            End Get
            Set
                Me("adsbUseLocal") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property adsbUseAdsbLol() As Boolean
            Get
                Return CType(Me("adsbUseAdsbLol"),Boolean)
            End Get
            Set
                Me("adsbUseAdsbLol") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property adsbUseAdsbFi() As Boolean
            Get
                Return CType(Me("adsbUseAdsbFi"),Boolean)
            End Get
            Set
                Me("adsbUseAdsbFi") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property adsbLocalBaseUrl() As String
            Get
                Return CType(Me("adsbLocalBaseUrl"),String)
            End Get
            Set
                Me("adsbLocalBaseUrl") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property adsbLocalUse978() As Boolean
            Get
                Return CType(Me("adsbLocalUse978"),Boolean)
            End Get
            Set
                Me("adsbLocalUse978") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("60")>  _
        Public Property adsbOnlineRefreshSeconds() As Integer
            Get
                Return CType(Me("adsbOnlineRefreshSeconds"),Integer)
            End Get
            Set
                Me("adsbOnlineRefreshSeconds") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
        Public Property adsbLocalRefreshSeconds() As Integer
            Get
                Return CType(Me("adsbLocalRefreshSeconds"),Integer)
            End Get
            Set
                Me("adsbLocalRefreshSeconds") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property adsbRegion() As String
            Get
                Return CType(Me("adsbRegion"),String)
            End Get
            Set
                Me("adsbRegion") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property adsbStartAtStartup() As Boolean
            Get
                Return CType(Me("adsbStartAtStartup"),Boolean)
            End Get
            Set
                Me("adsbStartAtStartup") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property adsbNoticeAccepted() As Boolean
            Get
                Return CType(Me("adsbNoticeAccepted"),Boolean)
            End Get
            Set
                Me("adsbNoticeAccepted") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property adsbUseAltitudeLimit() As Boolean
            Get
                Return CType(Me("adsbUseAltitudeLimit"),Boolean)
            End Get
            Set
                Me("adsbUseAltitudeLimit") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("12000")>  _
        Public Property adsbMaxAltitudeFeet() As Integer
            Get
                Return CType(Me("adsbMaxAltitudeFeet"),Integer)
            End Get
            Set
                Me("adsbMaxAltitudeFeet") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property adsbUseSpeedLimit() As Boolean
            Get
                Return CType(Me("adsbUseSpeedLimit"),Boolean)
            End Get
            Set
                Me("adsbUseSpeedLimit") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("250")>  _
        Public Property adsbMaxSpeedKnots() As Integer
            Get
                Return CType(Me("adsbMaxSpeedKnots"),Integer)
            End Get
            Set
                Me("adsbMaxSpeedKnots") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property adsbUseSquawkFilter() As Boolean
            Get
                Return CType(Me("adsbUseSquawkFilter"),Boolean)
            End Get
            Set
                Me("adsbUseSquawkFilter") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1255")>  _
        Public Property adsbSquawkList() As String
            Get
                Return CType(Me("adsbSquawkList"),String)
            End Get
            Set
                Me("adsbSquawkList") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property adsbIncludeCallsigns() As String
            Get
                Return CType(Me("adsbIncludeCallsigns"),String)
            End Get
            Set
                Me("adsbIncludeCallsigns") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property adsbIncludeTypes() As String
            Get
                Return CType(Me("adsbIncludeTypes"),String)
            End Get
            Set
                Me("adsbIncludeTypes") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property adsbIncludeOperators() As String
            Get
                Return CType(Me("adsbIncludeOperators"),String)
            End Get
            Set
                Me("adsbIncludeOperators") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property adsbAlsoShowMapView() As Boolean
            Get
                Return CType(Me("adsbAlsoShowMapView"),Boolean)
            End Get
            Set
                Me("adsbAlsoShowMapView") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property adsbAlertOnEmergency() As Boolean
            Get
                Return CType(Me("adsbAlertOnEmergency"),Boolean)
            End Get
            Set
                Me("adsbAlertOnEmergency") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property adsbHideOnGround() As Boolean
            Get
                Return CType(Me("adsbHideOnGround"),Boolean)
            End Get
            Set
                Me("adsbHideOnGround") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property adsbMaxAircraft() As Integer
            Get
                Return CType(Me("adsbMaxAircraft"),Integer)
            End Get
            Set
                Me("adsbMaxAircraft") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property adsbShowLegend() As Boolean
            Get
                Return CType(Me("adsbShowLegend"),Boolean)
            End Get
            Set
                Me("adsbShowLegend") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("OrangeRed")>  _
        Public Property adsbAreaLineColor() As Global.System.Drawing.Color
            Get
                Return CType(Me("adsbAreaLineColor"),Global.System.Drawing.Color)
            End Get
            Set
                Me("adsbAreaLineColor") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("80")>  _
        Public Property adsbAreaLineOpacity() As Integer
            Get
                Return CType(Me("adsbAreaLineOpacity"),Integer)
            End Get
            Set
                Me("adsbAreaLineOpacity") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Orange")>  _
        Public Property adsbAreaFillColor() As Global.System.Drawing.Color
            Get
                Return CType(Me("adsbAreaFillColor"),Global.System.Drawing.Color)
            End Get
            Set
                Me("adsbAreaFillColor") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("15")>  _
        Public Property adsbAreaFillOpacity() As Integer
            Get
                Return CType(Me("adsbAreaFillOpacity"),Integer)
            End Get
            Set
                Me("adsbAreaFillOpacity") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-32768, -32768")>  _
        Public Property aircraftListWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("aircraftListWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("aircraftListWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>  _
        Public Property aircraftListWindowSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("aircraftListWindowSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("aircraftListWindowSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property adsbAprsAllowed() As Boolean
            Get
                Return CType(Me("adsbAprsAllowed"),Boolean)
            End Get
            Set
                Me("adsbAprsAllowed") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
        Public Property adsbAprsIntervalMinutes() As Integer
            Get
                Return CType(Me("adsbAprsIntervalMinutes"),Integer)
            End Get
            Set
                Me("adsbAprsIntervalMinutes") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property adsbAprsChannelsChosen() As Boolean
            Get
                Return CType(Me("adsbAprsChannelsChosen"),Boolean)
            End Get
            Set
                Me("adsbAprsChannelsChosen") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property adsbAprsSendTnc1() As Boolean
            Get
                Return CType(Me("adsbAprsSendTnc1"),Boolean)
            End Get
            Set
                Me("adsbAprsSendTnc1") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property adsbAprsSendTnc2() As Boolean
            Get
                Return CType(Me("adsbAprsSendTnc2"),Boolean)
            End Get
            Set
                Me("adsbAprsSendTnc2") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property adsbAprsSendAprsIs() As Boolean
            Get
                Return CType(Me("adsbAprsSendAprsIs"),Boolean)
            End Get
            Set
                Me("adsbAprsSendAprsIs") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property adsbAprsPath() As String
            Get
                Return CType(Me("adsbAprsPath"),String)
            End Get
            Set
                Me("adsbAprsPath") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property adsbAprsNoticeAccepted() As Boolean
            Get
                Return CType(Me("adsbAprsNoticeAccepted"),Boolean)
            End Get
            Set
                Me("adsbAprsNoticeAccepted") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property issShowFootprint() As Boolean
            Get
                Return CType(Me("issShowFootprint"),Boolean)
            End Get
            Set
                Me("issShowFootprint") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("32, 190, 70")>  _
        Public Property issFootprintColor() As Global.System.Drawing.Color
            Get
                Return CType(Me("issFootprintColor"),Global.System.Drawing.Color)
            End Get
            Set
                Me("issFootprintColor") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0.12")>  _
        Public Property issFootprintFillOpacity() As Single
            Get
                Return CType(Me("issFootprintFillOpacity"),Single)
            End Get
            Set
                Me("issFootprintFillOpacity") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0.8")>  _
        Public Property issFootprintBorderOpacity() As Single
            Get
                Return CType(Me("issFootprintBorderOpacity"),Single)
            End Get
            Set
                Me("issFootprintBorderOpacity") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
        Public Property issFootprintLineWidth() As Single
            Get
                Return CType(Me("issFootprintLineWidth"),Single)
            End Get
            Set
                Me("issFootprintLineWidth") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property issShowLabel() As Boolean
            Get
                Return CType(Me("issShowLabel"),Boolean)
            End Get
            Set
                Me("issShowLabel") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property issShowTrack() As Boolean
            Get
                Return CType(Me("issShowTrack"),Boolean)
            End Get
            Set
                Me("issShowTrack") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("45")>  _
        Public Property issTrackMinutesBehind() As Integer
            Get
                Return CType(Me("issTrackMinutesBehind"),Integer)
            End Get
            Set
                Me("issTrackMinutesBehind") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("90")>  _
        Public Property issTrackMinutesAhead() As Integer
            Get
                Return CType(Me("issTrackMinutesAhead"),Integer)
            End Get
            Set
                Me("issTrackMinutesAhead") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
        Public Property issRefreshSeconds() As Integer
            Get
                Return CType(Me("issRefreshSeconds"),Integer)
            End Get
            Set
                Me("issRefreshSeconds") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property issNotifyInRange() As Boolean
            Get
                Return CType(Me("issNotifyInRange"),Boolean)
            End Get
            Set
                Me("issNotifyInRange") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property issAlertOnDigipeat() As Boolean
            Get
                Return CType(Me("issAlertOnDigipeat"),Boolean)
            End Get
            Set
                Me("issAlertOnDigipeat") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property issStartAtStartup() As Boolean
            Get
                Return CType(Me("issStartAtStartup"),Boolean)
            End Get
            Set
                Me("issStartAtStartup") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property satSelectedIds() As String
            Get
                Return CType(Me("satSelectedIds"),String)
            End Get
            Set
                Me("satSelectedIds") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property satShowFootprints() As Boolean
            Get
                Return CType(Me("satShowFootprints"),Boolean)
            End Get
            Set
                Me("satShowFootprints") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property satShowTracks() As Boolean
            Get
                Return CType(Me("satShowTracks"),Boolean)
            End Get
            Set
                Me("satShowTracks") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property wxStationEnabled() As Boolean
            Get
                Return CType(Me("wxStationEnabled"),Boolean)
            End Get
            Set
                Me("wxStationEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property wxStationFilePath() As String
            Get
                Return CType(Me("wxStationFilePath"),String)
            End Get
            Set
                Me("wxStationFilePath") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("15")>  _
        Public Property wxStationStaleMinutes() As Integer
            Get
                Return CType(Me("wxStationStaleMinutes"),Integer)
            End Get
            Set
                Me("wxStationStaleMinutes") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("30")>  _
        Public Property wxStationKeepDays() As Integer
            Get
                Return CType(Me("wxStationKeepDays"),Integer)
            End Get
            Set
                Me("wxStationKeepDays") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property wxStationShowOnMap() As Boolean
            Get
                Return CType(Me("wxStationShowOnMap"),Boolean)
            End Get
            Set
                Me("wxStationShowOnMap") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property wxStationSeparate() As Boolean
            Get
                Return CType(Me("wxStationSeparate"),Boolean)
            End Get
            Set
                Me("wxStationSeparate") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property wxStationCallsign() As String
            Get
                Return CType(Me("wxStationCallsign"),String)
            End Get
            Set
                Me("wxStationCallsign") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property wxStationSymbolOverlay() As String
            Get
                Return CType(Me("wxStationSymbolOverlay"),String)
            End Get
            Set
                Me("wxStationSymbolOverlay") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property wxStationLatitude() As Double
            Get
                Return CType(Me("wxStationLatitude"),Double)
            End Get
            Set
                Me("wxStationLatitude") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property wxStationLongitude() As Double
            Get
                Return CType(Me("wxStationLongitude"),Double)
            End Get
            Set
                Me("wxStationLongitude") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property wxStationSend() As Boolean
            Get
                Return CType(Me("wxStationSend"),Boolean)
            End Get
            Set
                Me("wxStationSend") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property wxStationSendAprsIs() As Boolean
            Get
                Return CType(Me("wxStationSendAprsIs"),Boolean)
            End Get
            Set
                Me("wxStationSendAprsIs") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property wxStationSendTnc1() As Boolean
            Get
                Return CType(Me("wxStationSendTnc1"),Boolean)
            End Get
            Set
                Me("wxStationSendTnc1") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property wxStationSendTnc2() As Boolean
            Get
                Return CType(Me("wxStationSendTnc2"),Boolean)
            End Get
            Set
                Me("wxStationSendTnc2") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10")>  _
        Public Property wxStationSendMinutes() As Integer
            Get
                Return CType(Me("wxStationSendMinutes"),Integer)
            End Get
            Set
                Me("wxStationSendMinutes") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property wxStationSendComment() As String
            Get
                Return CType(Me("wxStationSendComment"),String)
            End Get
            Set
                Me("wxStationSendComment") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property wxDashboardWindowVisible() As Boolean
            Get
                Return CType(Me("wxDashboardWindowVisible"),Boolean)
            End Get
            Set
                Me("wxDashboardWindowVisible") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-32768, -32768")>  _
        Public Property wxDashboardWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("wxDashboardWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("wxDashboardWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>  _
        Public Property wxDashboardWindowSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("wxDashboardWindowSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("wxDashboardWindowSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property wxDashboardRange() As Integer
            Get
                Return CType(Me("wxDashboardRange"),Integer)
            End Get
            Set
                Me("wxDashboardRange") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property dataFolderOverride() As String
            Get
                Return CType(Me("dataFolderOverride"),String)
            End Get
            Set
                Me("dataFolderOverride") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property dataFolderMigrateFrom() As String
            Get
                Return CType(Me("dataFolderMigrateFrom"),String)
            End Get
            Set
                Me("dataFolderMigrateFrom") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property tileCacheFolderOverride() As String
            Get
                Return CType(Me("tileCacheFolderOverride"),String)
            End Get
            Set
                Me("tileCacheFolderOverride") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property tileCacheCopyFrom() As String
            Get
                Return CType(Me("tileCacheCopyFrom"),String)
            End Get
            Set
                Me("tileCacheCopyFrom") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property mapTileStrengthPercent() As Integer
            Get
                Return CType(Me("mapTileStrengthPercent"),Integer)
            End Get
            Set
                Me("mapTileStrengthPercent") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property mapTileSaturationPercent() As Integer
            Get
                Return CType(Me("mapTileSaturationPercent"),Integer)
            End Get
            Set
                Me("mapTileSaturationPercent") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property ansrvrEnabled() As Boolean
            Get
                Return CType(Me("ansrvrEnabled"),Boolean)
            End Get
            Set
                Me("ansrvrEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property ansrvrGroupAutoPopUp() As Boolean
            Get
                Return CType(Me("ansrvrGroupAutoPopUp"),Boolean)
            End Get
            Set
                Me("ansrvrGroupAutoPopUp") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property ansrvrGroupsWindowVisible() As Boolean
            Get
                Return CType(Me("ansrvrGroupsWindowVisible"),Boolean)
            End Get
            Set
                Me("ansrvrGroupsWindowVisible") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-32768, -32768")>  _
        Public Property ansrvrGroupsWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("ansrvrGroupsWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("ansrvrGroupsWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>  _
        Public Property ansrvrGroupsWindowSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("ansrvrGroupsWindowSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("ansrvrGroupsWindowSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property messageThreadAutoPopUp() As Boolean
            Get
                Return CType(Me("messageThreadAutoPopUp"),Boolean)
            End Get
            Set
                Me("messageThreadAutoPopUp") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-32768, -32768")>  _
        Public Property blocklistWindowLocation() As Global.System.Drawing.Point
            Get
                Return CType(Me("blocklistWindowLocation"),Global.System.Drawing.Point)
            End Get
            Set
                Me("blocklistWindowLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>  _
        Public Property blocklistWindowSize() As Global.System.Drawing.Size
            Get
                Return CType(Me("blocklistWindowSize"),Global.System.Drawing.Size)
            End Get
            Set
                Me("blocklistWindowSize") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property importReloadAtStart() As Boolean
            Get
                Return CType(Me("importReloadAtStart"),Boolean)
            End Get
            Set
                Me("importReloadAtStart") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property disconnectMessage() As String
            Get
                Return CType(Me("disconnectMessage"),String)
            End Get
            Set
                Me("disconnectMessage") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.PinPoint.My.MySettings
            Get
                Return Global.PinPoint.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
