Imports System.Drawing.Text
Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports System.ComponentModel

Partial Public Class Options
    Inherits System.Windows.Forms.Form

    Private ReadOnly _localWeatherPanel As New LocalWeatherSettingsPanel
    Private ReadOnly _weatherTransmitPanel As New LocalWeatherTransmitPanel

    Private _chosenDataFolder As String = String.Empty
    Private _chosenTileCacheFolder As String = String.Empty

    ''' <summary>
    ''' Names match exactly and case-sensitively under the default string comparer, so entries
    ''' containing spaces or commas must equal the full provider name.
    ''' </summary>
    Private Shared ReadOnly HiddenProviders As New HashSet(Of String) _
    From {"OpenStreet4UMap", "OpenStreetMapQuest", "OpenStreetMapQuestSatellite",
        "OpenStreetMapQuestHybrid", "BingOSMap", "YahooMap", "YahooSatelliteMap",
        "YahooHybridMap", "GoogleChinaMap", "GoogleChinaSatelliteMap",
        "GoogleChinaHybridMap", "GoogleChinaTerrainMap", "GoogleKoreaMap",
        "GoogleKoreaSatelliteMap", "GoogleKoreaHybridMap", "NearMap",
        "NearSatelliteMap", "NearHybridMap", "HereMap", "HereSatelliteMap",
        "HereHybridMap", "HereTerrainMap", "YandexMap", "YandexSatelliteMap",
        "YandexHybridMap", "Lithuania 2.5d Map", "LithuaniaTOP50",
        "MapBender, WMS demo", "TurkeyMap", "CloudMade, Demo", "CzechOldMap",
        "CzechSatelliteOldMap", "CzechHybridOldMap", "CzechTuristOldMap",
        "CzechHistoryOldMap", "CzechMap", "CzechSatelliteMap",
        "CzechHybridMap", "CzechTuristMap", "CzechTuristWinterMap",
        "CzechHistoryMap", "CzechGeographicMap",
        "ArcGIS_Imagery_World_2D_Map", "ArcGIS_ShadedRelief_World_2D_Map",
        "ArcGIS_StreetMap_World_2D_Map", "ArcGIS_Topo_US_2D_Map",
        "ArcGIS_World_Physical_Map", "ArcGIS_DarbAE_Q2_2011_NAVTQ_Eng_V5_MapProvider",
        "SwedenMap", "SwedenMapAlternative", "CustomMapProvider", "OpenAIP"}

    ''' <summary>
    ''' Shared initializers run once, on first use of the class, so later changes to the setting are
    ''' not seen here; the setting must hold at least two characters or Substring throws during type
    ''' initialization.
    ''' </summary>
    Private Shared symbolTable As Object = My.Settings.aprsMySymbol.Substring(0, 1)
    Private Shared symbolID As Object = My.Settings.aprsMySymbol.Substring(1, 1)

    ''' <summary>
    ''' Anchored only at the start and case-insensitive, so "com3" and "COM12 (USB)" both match.
    ''' Under Mono on Linux the ports are named like "/dev/ttyUSB0", so those names match too.
    ''' </summary>
    Private Shared ReadOnly ComPortNamePattern As New Regex("^(COM\d+|/dev/tty\w+)", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Group 1 captures the twelve hex digits between "&amp;" and "_"; for "X&amp;001122AABBCC_0"
    ''' it yields "001122AABBCC", and a shorter or longer run does not match.
    ''' </summary>
    Private Shared ReadOnly BluetoothAddressPattern As New Regex("&([0-9A-F]{12})_", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Case-sensitive like the hidden set, so names must match exactly.
    ''' </summary>
    Private Shared ReadOnly StamenProviders As New HashSet(Of String) _
            From {"Stamen Toner", "Stamen Toner Lite", "Stamen Toner Blacklite",
        "Stamen Terrain"}

    Private _optionsLoaded As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Only managed disposal touches the container; when called from finalization,
            ' disposing is False and components are left alone.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' In Finally so the base form is always disposed even if disposing the container
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
