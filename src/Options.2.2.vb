Imports GMap.NET
Imports GMap.NET.MapProviders
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Runtime.InteropServices
Imports System.Security.Authentication
Imports System.Management
Imports PinPoint.ADSB
Imports PinPoint.NalMaps

Partial Public Class Options
    Inherits Form

    ''' <summary>
    ''' Four tile provider names, including spaces and mixed case, kept in a hash set so a
    ''' membership test is one lookup; like the hidden set below, it compares names
    ''' case-sensitively.
    ''' </summary>
    Private Shared ReadOnly StamenProviders As New HashSet(Of String) From {"Stamen Toner", "Stamen Toner Lite", "Stamen Toner Blacklite", "Stamen Terrain"}

    ''' <summary>
    ''' Default comparer: names must match the provider names exactly, including case.
    ''' </summary>
    Private Shared ReadOnly HiddenProviders As HashSet(Of String) = New HashSet(Of String) From {
    "OpenStreet4UMap", "OpenStreetMapQuest", "OpenStreetMapQuestSatellite", "OpenStreetMapQuestHybrid",
    "BingOSMap", "YahooMap", "YahooSatelliteMap", "YahooHybridMap",
    "GoogleChinaMap", "GoogleChinaSatelliteMap", "GoogleChinaHybridMap", "GoogleChinaTerrainMap",
    "GoogleKoreaMap", "GoogleKoreaSatelliteMap", "GoogleKoreaHybridMap",
    "NearMap", "NearSatelliteMap", "NearHybridMap",
    "HereMap", "HereSatelliteMap", "HereHybridMap", "HereTerrainMap",
    "YandexMap", "YandexSatelliteMap", "YandexHybridMap",
    "Lithuania 2.5d Map", "LithuaniaTOP50", "MapBender, WMS demo", "TurkeyMap",
    "CloudMade, Demo", "CzechOldMap", "CzechSatelliteOldMap", "CzechHybridOldMap",
    "CzechTuristOldMap", "CzechHistoryOldMap", "CzechMap", "CzechSatelliteMap",
    "CzechHybridMap", "CzechTuristMap", "CzechTuristWinterMap", "CzechHistoryMap",
    "CzechGeographicMap", "ArcGIS_Imagery_World_2D_Map", "ArcGIS_ShadedRelief_World_2D_Map",
    "ArcGIS_StreetMap_World_2D_Map", "ArcGIS_Topo_US_2D_Map", "ArcGIS_World_Physical_Map",
    "ArcGIS_DarbAE_Q2_2011_NAVTQ_Eng_V5_MapProvider", "SwedenMap", "SwedenMapAlternative", "CustomMapProvider",
    "OpenAIP"}

    ''' <summary>
    ''' InitializeComponent creates and lays out the designer's controls, so any code that touches
    ''' those controls must come after this call.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Frees the designer's component container only on an explicit Dispose (disposing True), never
    ''' on the finalizer path, where managed objects must not be touched.
    ''' </summary>
    <DebuggerNonUserCode()>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base Form still releases its handle and child controls
        ' even if disposing the components throws.
        Try
            ' components stays Nothing when the designer added no non-visual components, so it
            ' must be checked first.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
