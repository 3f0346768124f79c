' Maps a hazard code such as "TO.W" (two-letter phenomenon, a separator, then a one-letter
' significance) to a style that holds a see-through fill, an opaque border, a short label and a
' readable event name. ForVtec is the only public entry point. It first checks a fixed table of
' common codes that have chosen colours. For any other code it builds a gray style whose name is
' put together from GetPhenomenaName and a significance word. No state is kept between calls, and
' each call creates a new WarningStyle.
Namespace WeatherWarnings
    ''' <summary>
    ''' Instances never change after construction: all four properties are read-only and are set
    ''' once in the constructor through their backing fields.
    ''' </summary>
    Public Class WarningStyle
        ''' <summary>
        ''' Every fill built by ForVtec passes an alpha below 255, so the fill lets what lies
        ''' beneath show through, while borders use the three-argument, fully opaque form.
        ''' </summary>
        Public ReadOnly Property FillColor As Color
        Public ReadOnly Property BorderColor As Color
        ''' <summary>
        ''' Not unique across codes, and for codes handled by the fallback it is the input string in
        ''' its original casing.
        ''' </summary>
        Public ReadOnly Property ShortLabel As String
        Public ReadOnly Property EventName As String

        ''' <summary>
        ''' Stores the values exactly as given, with no checks, so a caller using this directly can
        ''' pass any colours or text.
        ''' </summary>
        Sub New(fill As Color, border As Color, shortLbl As String, name As String)
            _FillColor = fill
            _BorderColor = border
            _ShortLabel = shortLbl
            _EventName = name
        End Sub

        ''' <summary>
        ''' Matching is case-insensitive because the input is upper-cased before comparison, so
        ''' "to.w" and "TO.W" give the same style. A Nothing argument throws at that call.
        ''' </summary>
        Public Shared Function ForVtec(vtec As String) As WarningStyle
            Select Case vtec.ToUpperInvariant()
                ' Tornado
                Case "TO.W"
                    ' With four arguments, FromArgb takes alpha first, so 140 of 255 is the
                    ' strongest fill in the table. Each warning and watch pair here gives the
                    ' watch a lower alpha (80 against 140), so warnings draw more heavily than
                    ' watches.
                    Return New WarningStyle(Color.FromArgb(140, 255, 0, 0), Color.Red, "TOR WARN", "Tornado Warning")
                Case "TO.A"
                    Return New WarningStyle(Color.FromArgb(80, 139, 0, 0), Color.DarkRed, "TOR WATCH", "Tornado Watch")
                    ' Severe Thunderstorm
                Case "SV.W"
                    Return New WarningStyle(Color.FromArgb(120, 255, 120, 0), Color.FromArgb(255, 120, 0), "SVR WARN", "Severe Thunderstorm Warning")
                Case "SV.A"
                    Return New WarningStyle(Color.FromArgb(80, 160, 70, 0), Color.FromArgb(160, 70, 0), "SVR WATCH", "Severe Thunderstorm Watch")
                    ' Flash Flood
                Case "FF.W"
                    Return New WarningStyle(Color.FromArgb(110, 0, 130, 0), Color.DarkGreen, "FF WARN", "Flash Flood Warning")
                Case "FF.A"
                    Return New WarningStyle(Color.FromArgb(80, 0, 180, 0), Color.Green, "FF WATCH", "Flash Flood Watch")
                    ' Areal Flood
                Case "FA.W"
                    Return New WarningStyle(Color.FromArgb(90, 0, 160, 120), Color.Teal, "FLOOD WARN", "Areal Flood Warning")
                    ' Flood
                Case "FL.W"
                    ' Shares the "FLOOD WARN" label with FA.W, so only the event name and colours
                    ' tell the two apart.
                    Return New WarningStyle(Color.FromArgb(90, 0, 80, 200), Color.MediumBlue, "FLOOD WARN", "Flood Warning")
                Case "FL.A"
                    Return New WarningStyle(Color.FromArgb(70, 100, 149, 237), Color.CornflowerBlue, "FLOOD WATCH", "Flood Watch")
                    ' Winter storms
                Case "BZ.W"
                    Return New WarningStyle(Color.FromArgb(110, 0, 100, 200), Color.DodgerBlue, "BLIZZARD", "Blizzard Warning")
                Case "WS.W"
                    Return New WarningStyle(Color.FromArgb(110, 30, 80, 180), Color.RoyalBlue, "WNTR STORM", "Winter Storm Warning")
                Case "IS.W"
                    Return New WarningStyle(Color.FromArgb(110, 100, 0, 200), Color.MediumPurple, "ICE STORM", "Ice Storm Warning")
                Case "WW.Y"
                    Return New WarningStyle(Color.FromArgb(90, 0, 110, 190), Color.CornflowerBlue, "WNTR WX", "Winter Weather Advisory")
                Case "SN.Y"
                    Return New WarningStyle(Color.FromArgb(80, 50, 100, 170), Color.SteelBlue, "SNOW ADVY", "Snow Advisory")
                    'Fire
                Case "FW.W"
                    Return New WarningStyle(Color.FromArgb(110, 220, 80, 0), Color.OrangeRed, "RED FLAG", "Red Flag Warning")
                Case "FW.A"
                    Return New WarningStyle(Color.FromArgb(90, 210, 160, 0), Color.Goldenrod, "FIRE WATCH", "Fire Weather Watch")
                    ' Wind
                Case "HW.W"
                    Return New WarningStyle(Color.FromArgb(90, 180, 90, 30), Color.Chocolate, "HIGH WIND", "High Wind Warning")
                Case "EW.W"
                    Return New WarningStyle(Color.FromArgb(100, 180, 20, 20), Color.DarkRed, "XTRM WIND", "Extreme Wind Warning")
                Case "EH.W"
                    Return New WarningStyle(Color.FromArgb(90, 160, 30, 30), Color.Firebrick, "HEAT WARN", "Excessive Heat Warning")
                Case "DS.W"
                    Return New WarningStyle(Color.FromArgb(90, 180, 120, 50), Color.Peru, "DUST STORM", "Dust Storm Warning")
                    'Visibility
                Case "FG.Y"
                    Return New WarningStyle(Color.FromArgb(60, 140, 140, 140), Color.DimGray, "DENSE FOG", "Dense Fog Advisory")
                    ' Tropical
                Case "HU.W"
                    Return New WarningStyle(Color.FromArgb(110, 200, 20, 50), Color.Crimson, "HURRICANE", "Hurricane Warning")
                Case "HU.A"
                    Return New WarningStyle(Color.FromArgb(80, 255, 100, 80), Color.Salmon, "HURR WATCH", "Hurricane Watch")
                Case "TR.W"
                    Return New WarningStyle(Color.FromArgb(90, 220, 110, 70), Color.Coral, "TROP STORM", "Tropical Storm Warning")
                Case "SS.W"
                    Return New WarningStyle(Color.FromArgb(90, 130, 0, 200), Color.DarkViolet, "STM SURGE", "Storm Surge Warning")
                ' Codes whose phenomenon is known but whose exact code is not listed above also
                ' land here, such as "TO.S" or "FA.A". They get the gray colours and a built name,
                ' for example "Tornado Statement".
                Case Else
                    ' Unknown specific code. Return something with same fill for all, but a fairly neutral border for otherwise unrecognised events. 
                    Dim parts As String = GetPhenomenaName(If(vtec.Length >= 2, vtec.Substring(0, 2), vtec))
                    ' Index 3 is the fourth character, which skips whatever sits at index 2
                    ' without checking it. Both "TO.S" and "TOxS" yield 'S'. Inputs under four
                    ' characters get no significance letter.
                    Dim sig As String = If(vtec.Length >= 4, vtec(3), "")
                    Dim sigWord As String
                    ' Upper-casing makes "w" and "W" alike. Any other letter, or no letter, falls
                    ' through to "Alert", so "X" ends up described as "X Alert".
                    Select Case sig.ToUpperInvariant()
                        Case "W"
                            sigWord = "Warning"
                        Case "A"
                            sigWord = "Watch"
                        Case "Y"
                            sigWord = "Advisory"
                        Case "S"
                            sigWord = "Statement"
                        Case "O"
                            sigWord = "Outlook"
                        Case Else
                            sigWord = "Alert"
                    End Select
                    ' Worked example: "gl.w" misses every table case. "gl" becomes "Gale" and "w"
                    ' becomes "Warning", giving the description "Gale Warning".
                    Dim desc As String = parts & " " & sigWord
                    ' The input, unchanged in casing, becomes the short label, so "gl.w" is shown
                    ' as "gl.w" while its description reads "Gale Warning".
                    Return New WarningStyle(Color.FromArgb(60, 120, 120, 120), Color.DimGray, vtec, desc)
            End Select
        End Function

        ''' <summary>
        ''' Case-insensitive lookup that turns a two-letter phenomenon code into words. ForVtec only
        ''' reaches it for codes missing from its own table.
        ''' </summary>
        Private Shared Function GetPhenomenaName(phen As String) As String
            Select Case phen.ToUpperInvariant()
                Case "AF"
                    Return "Ashfall"
                Case "AS"
                    Return "Air Stagnation"
                Case "BH"
                    Return "Beach Hazard"
                Case "BS"
                    Return "Blowing Snow"
                Case "BW"
                    Return "Brisk Wind"
                Case "BZ"
                    Return "Blizzard"
                Case "CF"
                    Return "Coastal Flood"
                Case "CW"
                    Return "Cold Weather"
                Case "DF"
                    Return "Debris Flow"
                Case "DS"
                    Return "Dust Storm"
                Case "DU"
                    Return "Blowing Dust"
                Case "EC"
                    Return "Extreme Cold"
                Case "EH"
                    Return "Excessive Heat"
                Case "EW"
                    Return "Extreme Wind"
                Case "FA"
                    ' FA and FL both give "Flood", so the fallback cannot tell them apart by name.
                    ' "FA.A" and "FL.S" read as "Flood Watch" and "Flood Statement".
                    Return "Flood"
                Case "FF"
                    Return "Flash Flood"
                Case "FG"
                    Return "Dense Fog"
                Case "FL"
                    Return "Flood"
                Case "FR"
                    Return "Frost"
                Case "FW"
                    ' The name here is "Red Flag" rather than a fire wording, so a fallback code
                    ' like "FW.Y" reads "Red Flag Advisory".
                    Return "Red Flag"
                Case "FZ"
                    Return "Freeze"
                Case "GL"
                    Return "Gale"
                Case "HF"
                    Return "Hurricane Force Wind"
                Case "HI"
                    Return "Inland Hurricane"
                Case "HS"
                    Return "Heavy Snow"
                Case "HT"
                    Return "Heat"
                Case "HU"
                    Return "Hurricane"
                Case "HW"
                    Return "High Wind"
                Case "HY"
                    Return "Hydrologic"
                Case "HZ"
                    Return "Hard Freeze"
                Case "IP"
                    Return "Sleet"
                Case "IS"
                    Return "Ice Storm"
                Case "LB"
                    Return "Lake Effect Snow and Blowing Snow"
                Case "LE"
                    Return "Lake Effect Snow"
                Case "LO"
                    Return "Low Water"
                Case "LS"
                    Return "Lakeshore Flood"
                Case "LW"
                    Return "Lake Wind"
                Case "MA"
                    Return "Marine"
                Case "MF"
                    Return "Marine Dense Fog"
                Case "MH"
                    Return "Marine Ashfall"
                Case "MS"
                    Return "Marine Dense Smoke"
                Case "RB"
                    Return "Small Craft for Rough Bar"
                Case "RP"
                    Return "Rip Currents"
                Case "SB"
                    Return "Snow and Blowing Snow"
                Case "SC"
                    Return "Small Craft"
                Case "SE"
                    Return "Hazardous Seas"
                Case "SI"
                    Return "Small Craft for Winds"
                Case "SM"
                    Return "Dense Smoke"
                Case "SN"
                    Return "Snow"
                Case "SQ"
                    Return "Snow Squall"
                Case "SR"
                    Return "Storm"
                Case "SS"
                    Return "Storm Surge"
                Case "SU"
                    Return "High Surf"
                Case "SV"
                    Return "Severe Thunderstorm"
                Case "SW"
                    Return "Small Craft for Hazardous Seas"
                Case "TI"
                    Return "Inland Tropical Storm"
                Case "TO"
                    Return "Tornado"
                Case "TR"
                    Return "Tropical Storm"
                Case "TS"
                    Return "Tsunami"
                Case "TY"
                    Return "Typhoon"
                Case "UP"
                    Return "Freezing Spray"
                Case "WC"
                    Return "Wind Chill"
                Case "WI"
                    Return "Wind"
                Case "WS"
                    Return "Winter Storm"
                Case "WW"
                    Return "Winter Weather"
                Case "XH"
                    Return "Extreme Heat"
                Case "ZF"
                    Return "Freezing Fog"
                Case "ZR"
                    Return "Freezing Rain"
                Case Else
                    ' Unknown codes come back as passed, in their original casing, rather than
                    ' causing an error. ForVtec can therefore always build a name, such as "QQ
                    ' Warning" for "QQ.W".
                    Return phen
            End Select
        End Function
    End Class
End Namespace
