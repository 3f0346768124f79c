Partial Class Options
    Inherits System.Windows.Forms.Form

    Friend WithEvents OptionsOKButton As Button
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents Tnc1SettingsPanel As TncSettingsPanel
    Friend WithEvents TabPage8 As TabPage
    Friend WithEvents TabPage9 As TabPage
    Friend WithEvents AdsbPanel As AdsbSettingsPanel
    Friend WithEvents TabPage10 As TabPage
    Friend WithEvents IssPanel As IssSettingsPanel
    Friend WithEvents MapColorsGroupBox As GroupBox
    Friend WithEvents MapStrengthLabel As Label
    Friend WithEvents MapStrengthTrackBar As TrackBar
    Friend WithEvents MapStrengthValueLabel As Label
    Friend WithEvents MapSaturationLabel As Label
    Friend WithEvents MapSaturationTrackBar As TrackBar
    Friend WithEvents MapSaturationValueLabel As Label
    Friend WithEvents Tnc2SettingsPanel As TncSettingsPanel
    Friend WithEvents IGateTncGrid As IGateTncPanel
    Friend WithEvents AprsIsBeaconPanel As BeaconSettingsPanel
    Friend WithEvents OptionsResetButton As Button
    Friend WithEvents CallsignTextbox As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents OptionsCancelButton As Button
    Friend WithEvents CommentTextbox As TextBox
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents Label25 As Label
    Friend WithEvents Label35 As Label
    Friend WithEvents TabPage4 As TabPage
    Friend WithEvents Label24 As Label
    Friend WithEvents RadioButton4 As RadioButton
    Friend WithEvents RadioButton3 As RadioButton
    Friend WithEvents Label34 As Label
    Friend WithEvents MapProviderComboBox As ComboBox
    Friend WithEvents Button3 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents Label36 As Label
    Friend WithEvents ColorDialog1 As ColorDialog
    Friend WithEvents Label42 As Label
    Friend WithEvents TextBox5 As TextBox
    Friend WithEvents Label40 As Label
    Friend WithEvents Label37 As Label
    Friend WithEvents rightIconButton As Button
    Friend WithEvents leftIconButton As Button
    Friend WithEvents TextBox6 As TextBox
    Friend WithEvents TabPage3 As TabPage
    Friend WithEvents GpsSourceLabel As Label
    Friend WithEvents GpsSourcePanel As FlowLayoutPanel
    Friend WithEvents GpsPortSourceRadioButton As RadioButton
    Friend WithEvents GpsTnc1SourceRadioButton As RadioButton
    Friend WithEvents GpsTnc2SourceRadioButton As RadioButton
    Friend WithEvents Label47 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents Label14 As Label
    Friend WithEvents Label15 As Label
    Friend WithEvents Altitude As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents LonD As TextBox
    Friend WithEvents Label12 As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents LatD As TextBox
    Friend WithEvents Label16 As Label
    ' The left and right columns of a page, the width of the captions and the height of a row.
    Private Const LeftColumn As Integer = 12
    Private Const RightColumn As Integer = 640
    Private Const CaptionWidth As Integer = 190
    Private Const RowHeight As Integer = 30

    'NOTE: The following procedure is required by the Windows Form Designer
    'It places the controls declared in the Options designer files on their pages.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim headerFont As New Font(Control.DefaultFont, FontStyle.Bold)
        Dim percents As Object() = {"0%", "10%", "20%", "30%", "40%", "50%", "60%", "70%", "80%", "90%", "100%"}
        Dim widths As Object() = {"1", "2", "3", "4", "5"}
        Dim y As Integer

        Me.ColorDialog1 = New ColorDialog()
        Me.TabControl1 = New TabControl With {.Location = New Point(6, 6), .Size = New Size(1268, 650),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.TabPage1 = NewPage("APRS")
        Me.TabPage2 = NewPage("TNC 1")
        Me.TabPage8 = NewPage("TNC 2")
        Me.TabPage3 = NewPage("GPS")
        Me.TabPage6 = NewPage("APRS-IS")
        Me.TabPage4 = NewPage("Map")
        Me.TabPage7 = NewPage("Weather")
        Me.TabPage9 = NewPage("ADS-B")
        Me.TabPage10 = NewPage("ISS & Satellites")
        Me.TabPage5 = NewPage("Messages & Other")
        ' The weather panels are anchored to the bottom of this page, so it does not scroll.
        Me.TabPage1.AutoScroll = False
        Me.TabControl1.TabPages.AddRange({Me.TabPage1, Me.TabPage2, Me.TabPage8, Me.TabPage3, Me.TabPage6, Me.TabPage4, Me.TabPage7, Me.TabPage9, Me.TabPage10, Me.TabPage5})
        Me.OptionsResetButton = New Button With {.Text = "Factory Reset...", .Location = New Point(6, 664), .Size = New Size(130, 28), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        Me.OptionsOKButton = New Button With {.Text = "OK", .Location = New Point(1098, 664), .Size = New Size(84, 28), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        Me.OptionsCancelButton = New Button With {.Text = "Cancel", .Location = New Point(1190, 664), .Size = New Size(84, 28), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}

        'APRS page; the two local weather panels are added by Options_Load, right of the comment
        'box and below the symbol code box.
        Me.Label1 = New Label()
        Me.CallsignTextbox = New TextBox With {.Width = 120, .CharacterCasing = CharacterCasing.Upper}
        Me.Label25 = New Label()
        Me.CommentTextbox = New TextBox With {.Width = 240}
        Me.MicEEmergencyAlertCheckBox = New CheckBox With {.Text = "Alert me to Mic-E emergency beacons", .AutoSize = True}
        Me.Label35 = New Label()
        Me.PictureBox1 = New PictureBox With {.Size = New Size(48, 48), .SizeMode = PictureBoxSizeMode.Zoom, .BorderStyle = BorderStyle.FixedSingle}
        Me.leftIconButton = New Button With {.Text = "<", .Size = New Size(30, 28)}
        Me.rightIconButton = New Button With {.Text = ">", .Size = New Size(30, 28)}
        Me.Label37 = New Label()
        Me.TextBox6 = New TextBox With {.Width = 40, .MaxLength = 2}
        y = 12
        AddRow(Me.TabPage1, LeftColumn, y, 110, Me.Label1, "Call sign:", Me.CallsignTextbox)
        ' Room for the note that Options_Load puts under the call sign while it is in use.
        y += 20
        AddRow(Me.TabPage1, LeftColumn, y, 110, Me.Label25, "Comment:", Me.CommentTextbox)
        AddRow(Me.TabPage1, LeftColumn, y, 0, Nothing, Nothing, Me.MicEEmergencyAlertCheckBox)
        AddRow(Me.TabPage1, LeftColumn, y, 110, Me.Label35, "Symbol:", Me.PictureBox1, Me.leftIconButton, Me.rightIconButton)
        AddRow(Me.TabPage1, LeftColumn, y, 200, Me.Label37, "Symbol code (type it, then Enter):", Me.TextBox6)

        'TNC pages
        Me.Tnc1SettingsPanel = New TncSettingsPanel With {.Dock = DockStyle.Fill}
        Me.Tnc2SettingsPanel = New TncSettingsPanel With {.Dock = DockStyle.Fill}
        Me.TabPage2.Controls.Add(Me.Tnc1SettingsPanel)
        Me.TabPage8.Controls.Add(Me.Tnc2SettingsPanel)

        'GPS page
        Me.GpsSourceLabel = New Label()
        Me.GpsPortSourceRadioButton = New RadioButton With {.Text = "Serial port", .AutoSize = True}
        Me.GpsTnc1SourceRadioButton = New RadioButton With {.Text = "TNC 1", .AutoSize = True}
        Me.GpsTnc2SourceRadioButton = New RadioButton With {.Text = "TNC 2", .AutoSize = True}
        Me.GpsSourcePanel = New FlowLayoutPanel With {.Size = New Size(420, 28), .WrapContents = False}
        Me.GpsSourcePanel.Controls.AddRange({Me.GpsPortSourceRadioButton, Me.GpsTnc1SourceRadioButton, Me.GpsTnc2SourceRadioButton})
        Me.Label10 = New Label()
        ' DropDown rather than DropDownList, so the box can show "N/A" when there are no ports.
        Me.ComboBox12 = New ComboBox With {.Width = 160}
        Me.Label23 = New Label()
        Me.ComboBox9 = NewList(100, "1200", "2400", "4800", "9600", "19200", "38400", "57600", "115200")
        Me.Label39 = New Label()
        Me.ComboBox20 = NewList(160, "None", "XonXoff", "Hardware", "XonXoff & Hardware")
        Me.GPSAutoStartCheckbox = New CheckBox With {.Text = "Connect to the GPS at startup", .AutoSize = True}
        ' In the order of Main.gpsFormat, as gpsDisplayFormat stores the index.
        Me.Label92 = New Label()
        Me.ComboBox16 = NewList(250, "Decimal degrees", "Degrees and decimal minutes", "Degrees, minutes and seconds")
        Me.Label16 = New Label With {.Font = headerFont}
        Me.Label13 = New Label()
        Me.LatD = New TextBox With {.Width = 100}
        Me.Label11 = New Label()
        Me.LonD = New TextBox With {.Width = 100}
        Me.Label15 = New Label()
        Me.Altitude = New TextBox With {.Width = 80}
        Me.Label47 = New Label With {.Text = "feet", .AutoSize = True}
        Me.Label12 = New Label()
        y = 12
        AddRow(Me.TabPage3, LeftColumn, y, CaptionWidth, Me.GpsSourceLabel, "GPS data comes from:", Me.GpsSourcePanel)
        AddRow(Me.TabPage3, LeftColumn, y, CaptionWidth, Me.Label10, "Serial port:", Me.ComboBox12)
        AddRow(Me.TabPage3, LeftColumn, y, CaptionWidth, Me.Label23, "Baud rate:", Me.ComboBox9)
        AddRow(Me.TabPage3, LeftColumn, y, CaptionWidth, Me.Label39, "Flow control:", Me.ComboBox20)
        AddRow(Me.TabPage3, LeftColumn, y, 0, Nothing, Nothing, Me.GPSAutoStartCheckbox)
        AddRow(Me.TabPage3, LeftColumn, y, CaptionWidth, Me.Label92, "Show positions as:", Me.ComboBox16)
        y += 10
        AddRow(Me.TabPage3, LeftColumn, y, 500, Me.Label16, "Default position, used until the GPS has a fix")
        AddRow(Me.TabPage3, LeftColumn, y, CaptionWidth, Me.Label13, "Latitude:", Me.LatD)
        AddRow(Me.TabPage3, LeftColumn, y, CaptionWidth, Me.Label11, "Longitude:", Me.LonD)
        AddRow(Me.TabPage3, LeftColumn, y, CaptionWidth, Me.Label15, "Altitude:", Me.Altitude, Me.Label47)
        AddRow(Me.TabPage3, LeftColumn, y, 500, Me.Label12, "Decimal degrees; south and west are negative.")

        'APRS-IS page
        Me.Label43 = New Label()
        Me.ComboBox19 = New ComboBox With {.Width = 200}
        Me.ComboBox19.Items.AddRange({"noam.aprs2.net", "soam.aprs2.net", "euro.aprs2.net", "asia.aprs2.net", "aunz.aprs2.net", "rotate.aprs2.net"})
        Me.Label88 = New Label()
        Me.TextBox14 = New TextBox With {.Width = 80}
        Me.Label77 = New Label()
        Me.TextBox10 = New TextBox With {.Width = 100}
        Me.Label78 = New Label With {.Text = "(-1 to receive only)", .AutoSize = True}
        Me.RadioButton6 = New RadioButton With {.Text = "Stations within", .Width = CaptionWidth - 6}
        Me.TextBox15 = New TextBox With {.Width = 60}
        Me.Label90 = New Label With {.Text = "miles radius from my position", .AutoSize = True}
        Me.RadioButton7 = New RadioButton With {.Text = "This filter:", .Width = CaptionWidth - 6}
        Me.TextBox13 = New TextBox With {.Width = 300}
        Me.LinkLabel1 = New LinkLabel With {.Text = "Filter help", .AutoSize = True}
        Me.Label95 = New Label()
        Me.TextBox20 = New TextBox With {.Width = 60}
        Me.Label94 = New Label With {.Text = "seconds", .AutoSize = True}
        Me.APRSISAutoStartCheckbox = New CheckBox With {.Text = "Connect to APRS-IS at startup", .AutoSize = True}
        Me.AprsIsBeaconPanel = New BeaconSettingsPanel()
        Me.Label76 = New Label With {.Font = headerFont}
        Me.TxIGateHeardWindowLabel = New Label()
        Me.TxIGateHeardWindowTextBox = New TextBox With {.Width = 60}
        Me.TxIGateCourtesyPosLabel = New Label()
        Me.TxIGateCourtesyPosTextBox = New TextBox With {.Width = 60}
        Me.IGateTncGrid = New IGateTncPanel()
        y = 12
        AddRow(Me.TabPage6, LeftColumn, y, CaptionWidth, Me.Label43, "Server:", Me.ComboBox19)
        AddRow(Me.TabPage6, LeftColumn, y, CaptionWidth, Me.Label88, "Port:", Me.TextBox14)
        AddRow(Me.TabPage6, LeftColumn, y, CaptionWidth, Me.Label77, "Passcode:", Me.TextBox10, Me.Label78)
        AddRow(Me.TabPage6, LeftColumn, y, 0, Nothing, Nothing, Me.RadioButton6, Me.TextBox15, Me.Label90)
        AddRow(Me.TabPage6, LeftColumn, y, 0, Nothing, Nothing, Me.RadioButton7, Me.TextBox13, Me.LinkLabel1)
        AddRow(Me.TabPage6, LeftColumn, y, CaptionWidth, Me.Label95, "Ignore repeated packets for:", Me.TextBox20, Me.Label94)
        AddRow(Me.TabPage6, LeftColumn, y, 0, Nothing, Nothing, Me.APRSISAutoStartCheckbox)
        AddRow(Me.TabPage6, LeftColumn, y, 0, Nothing, Nothing, Me.AprsIsBeaconPanel)
        y = 12
        AddRow(Me.TabPage6, RightColumn, y, 500, Me.Label76, "iGate")
        AddRow(Me.TabPage6, RightColumn, y, 300, Me.TxIGateHeardWindowLabel, "Send to stations heard on RF within (minutes):", Me.TxIGateHeardWindowTextBox)
        AddRow(Me.TabPage6, RightColumn, y, 300, Me.TxIGateCourtesyPosLabel, "Courtesy position reports:", Me.TxIGateCourtesyPosTextBox)
        AddRow(Me.TabPage6, RightColumn, y, 0, Nothing, Nothing, Me.IGateTncGrid)

        'Map page
        Me.Label34 = New Label()
        Me.MapProviderComboBox = NewList(260)
        Me.Label121 = New Label()
        Me.StadiaAPIKeyTextbox = New TextBox With {.Width = 260}
        Me.Label122 = New LinkLabel With {.Text = "Get a free key", .AutoSize = True}
        Me.Label123 = New Label()
        Me.OpenAipAPIKeyTextbox = New TextBox With {.Width = 260}
        Me.Label124 = New LinkLabel With {.Text = "Get a free key", .AutoSize = True}
        Me.Label128 = New Label()
        Me.CartoAPIKeyTextBox = New TextBox With {.Width = 260}
        Me.LinkLabel2 = New LinkLabel With {.Text = "Get a key", .AutoSize = True}
        Me.Label24 = New Label()
        Me.RadioButton4 = New RadioButton With {.Text = "Always", .Width = 90}
        Me.RadioButton3 = New RadioButton With {.Text = "When the mouse is over the station", .Width = 240}
        Me.Label86 = New Label()
        Me.TextBox12 = New TextBox With {.Width = 60}
        Me.Label107 = New Label()
        Me.ComboBox31 = NewList(60, "6", "7", "8", "9", "10", "11", "12", "14", "16", "18")
        Me.Label106 = New Label()
        Me.Button4 = NewSwatch()
        Me.Button5 = New Button With {.Text = "Change...", .Size = New Size(90, 26)}
        Me.Label108 = New Label()
        Me.Button7 = NewSwatch()
        Me.Button6 = New Button With {.Text = "Change...", .Size = New Size(90, 26)}
        Me.Label109 = New Label()
        Me.Button9 = NewSwatch()
        Me.Button8 = New Button With {.Text = "Change...", .Size = New Size(90, 26)}
        Me.Label110 = New Label()
        Me.TextBox23 = New TextBox With {.Width = 60}
        Me.Label36 = New Label()
        Me.Button2 = NewSwatch()
        Me.Button3 = New Button With {.Text = "Change...", .Size = New Size(90, 26)}
        Me.Label42 = New Label()
        Me.TextBox5 = New TextBox With {.Width = 60}
        Me.Label44 = New Label()
        Me.TextBox7 = New TextBox With {.Width = 60}
        Me.Label75 = New Label()
        Me.TextBox24 = New TextBox With {.Width = 60}
        Me.Label48 = New Label()
        Me.TextBox9 = New TextBox With {.Width = 60}
        Me.Label45 = New Label()
        Me.TextBox8 = New TextBox With {.Width = 60}
        Me.Label69 = New Label()
        Me.ComboBox10 = NewList(80, "2", "5", "10", "20", "50", "100", "200", "500")
        y = 12
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label34, "Map:", Me.MapProviderComboBox)
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label121, "Stadia Maps API key:", Me.StadiaAPIKeyTextbox, Me.Label122)
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label123, "OpenAIP API key:", Me.OpenAipAPIKeyTextbox, Me.Label124)
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label128, "Carto API key:", Me.CartoAPIKeyTextBox, Me.LinkLabel2)
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label24, "Station labels:", Me.RadioButton4, Me.RadioButton3)
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label86, "Icon size (pixels):", Me.TextBox12)
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label107, "Label font size:", Me.ComboBox31)
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label106, "Label text colour:", Me.Button4, Me.Button5)
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label108, "Label background colour:", Me.Button7, Me.Button6)
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label109, "Label border colour:", Me.Button9, Me.Button8)
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label110, "Label opacity (%):", Me.TextBox23)
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label36, "GPX track colour:", Me.Button2, Me.Button3)
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label42, "GPX track opacity (%):", Me.TextBox5)
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label44, "GPX track width:", Me.TextBox7)
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label75, "Area fill opacity (%):", Me.TextBox24)
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label48, "Track opacity (%):", Me.TextBox9)
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label45, "Track width:", Me.TextBox8)
        AddRow(Me.TabPage4, LeftColumn, y, CaptionWidth, Me.Label69, "Track points kept:", Me.ComboBox10)

        Me.myPositionCheckBox = New CheckBox With {.Text = "Show my position on the map", .AutoSize = True}
        Me.CheckBox14 = New CheckBox With {.Text = "Keep the map centred on my position", .AutoSize = True}
        Me.CheckBox4 = New CheckBox With {.Text = "Centre the map on new position reports", .AutoSize = True}
        Me.CheckBox18 = New CheckBox With {.Text = "Track all stations", .AutoSize = True}
        Me.CheckBox21 = New CheckBox With {.Text = "Only show stations heard directly", .AutoSize = True}
        Me.CheckBox11 = New CheckBox With {.Text = "Show a crosshair at the map centre", .AutoSize = True}
        Me.CheckBox5 = New CheckBox With {.Text = "Double-click zooms in", .AutoSize = True}
        Me.CheckBox13 = New CheckBox With {.Text = "Hold Shift to click on the map", .AutoSize = True}
        Me.ImportReloadCheckBox = New CheckBox With {.Text = "Reload imported GPX, KML and GeoJSON files at start", .AutoSize = True}
        Me.MapColorsGroupBox = New GroupBox With {.Text = "Map picture colours", .Size = New Size(580, 96)}
        Me.MapStrengthLabel = New Label()
        Me.MapStrengthValueLabel = New Label With {.AutoSize = True}
        Me.MapStrengthTrackBar = New TrackBar With {.Minimum = MinMapStrengthPercent, .Maximum = 100, .Value = 100, .TickFrequency = 10, .Width = 380, .AutoSize = False, .Height = 30}
        Me.MapSaturationLabel = New Label()
        Me.MapSaturationValueLabel = New Label With {.AutoSize = True}
        Me.MapSaturationTrackBar = New TrackBar With {.Minimum = 0, .Maximum = 100, .Value = 100, .TickFrequency = 10, .Width = 380, .AutoSize = False, .Height = 30}
        Dim groupY As Integer = 20
        AddRow(Me.MapColorsGroupBox, 10, groupY, 90, Me.MapStrengthLabel, "Strength:", Me.MapStrengthTrackBar, Me.MapStrengthValueLabel)
        AddRow(Me.MapColorsGroupBox, 10, groupY, 90, Me.MapSaturationLabel, "Saturation:", Me.MapSaturationTrackBar, Me.MapSaturationValueLabel)
        Me.Label64 = New Label()
        Me.cacheSizeTextBox = New TextBox With {.Width = 100, .ReadOnly = True}
        Me.Button1 = New Button With {.Text = "Optimise", .Size = New Size(90, 26)}
        Me.btnPurgeCache = New Button With {.Text = "Purge...", .Size = New Size(90, 26)}
        Me.DataFoldersHeaderLabel = New Label With {.Font = headerFont}
        Me.DataFolderPromptLabel = New Label()
        Me.DataFolderTextBox = New TextBox With {.Width = 240, .ReadOnly = True}
        Me.DataFolderBrowseButton = New Button With {.Text = "Browse...", .Size = New Size(80, 26)}
        Me.DataFolderResetButton = New Button With {.Text = "Default", .Size = New Size(70, 26)}
        Me.TileCacheFolderPromptLabel = New Label()
        Me.TileCacheFolderTextBox = New TextBox With {.Width = 240, .ReadOnly = True}
        Me.TileCacheFolderBrowseButton = New Button With {.Text = "Browse...", .Size = New Size(80, 26)}
        Me.TileCacheFolderResetButton = New Button With {.Text = "Default", .Size = New Size(70, 26)}
        Me.TileCacheCopyCheckBox = New CheckBox With {.AutoSize = True}
        Me.DataFoldersHintLabel = New Label With {.Size = New Size(580, 40)}
        y = 12
        For Each mapCheckBox As CheckBox In {Me.myPositionCheckBox, Me.CheckBox14, Me.CheckBox4, Me.CheckBox18, Me.CheckBox21, Me.CheckBox11, Me.CheckBox5, Me.CheckBox13, Me.ImportReloadCheckBox}
            AddRow(Me.TabPage4, RightColumn, y, 0, Nothing, Nothing, mapCheckBox)
        Next
        AddRow(Me.TabPage4, RightColumn, y, 0, Nothing, Nothing, Me.MapColorsGroupBox)
        AddRow(Me.TabPage4, RightColumn, y, 170, Me.Label64, "Map cache size (MB):", Me.cacheSizeTextBox, Me.Button1, Me.btnPurgeCache)
        AddRow(Me.TabPage4, RightColumn, y, 500, Me.DataFoldersHeaderLabel, "Data folders")
        AddRow(Me.TabPage4, RightColumn, y, 170, Me.DataFolderPromptLabel, "Messages, objects, logs:", Me.DataFolderTextBox, Me.DataFolderBrowseButton, Me.DataFolderResetButton)
        AddRow(Me.TabPage4, RightColumn, y, 170, Me.TileCacheFolderPromptLabel, "Map pictures:", Me.TileCacheFolderTextBox, Me.TileCacheFolderBrowseButton, Me.TileCacheFolderResetButton)
        AddRow(Me.TabPage4, RightColumn, y, 0, Nothing, Nothing, Me.TileCacheCopyCheckBox)
        AddRow(Me.TabPage4, RightColumn, y, 0, Nothing, Nothing, Me.DataFoldersHintLabel)

        'Weather page: radar on the left, warnings in the middle, wildfires on the right
        Me.Label38 = New Label With {.Font = headerFont}
        Me.Label70 = New Label()
        Me.RadioButton10 = New RadioButton With {.Text = "NWS", .Location = New Point(0, 2), .Width = 80}
        Me.RadioButton9 = New RadioButton With {.Text = "Iowa Mesonet", .Location = New Point(84, 2), .Width = 130}
        Me.Panel1 = New Panel With {.Size = New Size(220, 28)}
        Me.Panel1.Controls.AddRange({Me.RadioButton10, Me.RadioButton9})
        Me.Label72 = New Label()
        Me.RadioButton13 = New RadioButton With {.Text = "Closest site", .Location = New Point(0, 0), .Width = 200}
        Me.RadioButton11 = New RadioButton With {.Text = "One site", .Location = New Point(0, 24), .Width = 200}
        Me.RadioButton12 = New RadioButton With {.Text = "Whole US (mosaic)", .Location = New Point(0, 48), .Width = 200}
        Me.Panel2 = New Panel With {.Size = New Size(220, 74)}
        Me.Panel2.Controls.AddRange({Me.RadioButton13, Me.RadioButton11, Me.RadioButton12})
        Me.Label91 = New Label()
        Me.ComboBox23 = NewList(250)
        Me.Label93 = New Label()
        Me.ComboBox22 = NewList(140, "Reflectivity", "Velocity")
        Me.Label97 = New Label()
        Me.ComboBox21 = NewList(80, percents)
        Me.CheckBox24 = New CheckBox With {.Text = "Show the legend", .AutoSize = True}
        Me.Label125 = New Label()
        Me.ComboBox14 = NewList(60, "2", "3", "4", "5", "6", "7", "8", "9", "10")
        Me.Label120 = New Label()
        Me.Label126 = New Label With {.AutoSize = True}
        Me.TrackBarAnimInterval = New TrackBar With {.Minimum = 100, .Maximum = 3000, .Value = 500, .SmallChange = 50, .LargeChange = 250, .TickFrequency = 250, .Width = 160, .AutoSize = False, .Height = 30}
        Me.NexRadAtStartupCheckBox = New CheckBox With {.Text = "Turn the radar on at startup", .AutoSize = True}
        y = 12
        AddRow(Me.TabPage7, LeftColumn, y, 300, Me.Label38, "Weather radar (NEXRAD)")
        AddRow(Me.TabPage7, LeftColumn, y, 120, Me.Label70, "Source:", Me.Panel1)
        AddRow(Me.TabPage7, LeftColumn, y, 120, Me.Label72, "Mode:", Me.Panel2)
        AddRow(Me.TabPage7, LeftColumn, y, 120, Me.Label91, "Site:", Me.ComboBox23)
        AddRow(Me.TabPage7, LeftColumn, y, 120, Me.Label93, "Product:", Me.ComboBox22)
        AddRow(Me.TabPage7, LeftColumn, y, 120, Me.Label97, "Opacity:", Me.ComboBox21)
        AddRow(Me.TabPage7, LeftColumn, y, 0, Nothing, Nothing, Me.CheckBox24)
        AddRow(Me.TabPage7, LeftColumn, y, 120, Me.Label125, "Animation frames:", Me.ComboBox14)
        AddRow(Me.TabPage7, LeftColumn, y, 120, Me.Label120, "Frame interval:", Me.TrackBarAnimInterval, Me.Label126)
        AddRow(Me.TabPage7, LeftColumn, y, 0, Nothing, Nothing, Me.NexRadAtStartupCheckBox)

        Me.Label96 = New Label With {.Font = headerFont}
        Me.Label98 = New Label()
        Me.ComboBox25 = NewList(80, percents)
        Me.Label99 = New Label()
        Me.ComboBox26 = NewList(60, widths)
        Me.Label100 = New Label()
        Me.ComboBox27 = NewList(80, percents)
        Me.CheckBox32 = New CheckBox With {.Text = "Warnings", .AutoSize = True}
        Me.CheckBox27 = New CheckBox With {.Text = "Watches", .AutoSize = True}
        Me.CheckBox28 = New CheckBox With {.Text = "Advisories", .AutoSize = True}
        Me.CheckBox29 = New CheckBox With {.Text = "Red flag warnings", .AutoSize = True}
        Me.CheckBox30 = New CheckBox With {.Text = "Other alerts", .AutoSize = True}
        Me.CheckBox25 = New CheckBox With {.Text = "Show labels", .AutoSize = True}
        Me.CheckBox26 = New CheckBox With {.Text = "Alert me when I am inside a warning", .AutoSize = True}
        Me.CheckBox39 = New CheckBox With {.Text = "Show the list of warnings", .AutoSize = True}
        Me.WeatherAlertsAtStartupCheckBox = New CheckBox With {.Text = "Turn warnings on at startup", .AutoSize = True}
        y = 12
        AddRow(Me.TabPage7, 440, y, 300, Me.Label96, "Weather warnings")
        AddRow(Me.TabPage7, 440, y, 130, Me.Label98, "Outline opacity:", Me.ComboBox25)
        AddRow(Me.TabPage7, 440, y, 130, Me.Label99, "Outline width:", Me.ComboBox26)
        AddRow(Me.TabPage7, 440, y, 130, Me.Label100, "Fill-in opacity:", Me.ComboBox27)
        For Each warningCheckBox As CheckBox In {Me.CheckBox32, Me.CheckBox27, Me.CheckBox28, Me.CheckBox29, Me.CheckBox30, Me.CheckBox25, Me.CheckBox26, Me.CheckBox39, Me.WeatherAlertsAtStartupCheckBox}
            AddRow(Me.TabPage7, 440, y, 0, Nothing, Nothing, warningCheckBox)
        Next

        Me.Label101 = New Label With {.Font = headerFont}
        Me.Label105 = New Label()
        Me.ComboBox30 = NewList(80, percents)
        Me.Label104 = New Label()
        Me.ComboBox29 = NewList(60, widths)
        Me.Label103 = New Label()
        Me.ComboBox28 = NewList(80, percents)
        Me.CheckBox33 = New CheckBox With {.Text = "Wildfires", .AutoSize = True}
        Me.CheckBox34 = New CheckBox With {.Text = "Prescribed burns", .AutoSize = True}
        Me.CheckBox35 = New CheckBox With {.Text = "Show labels", .AutoSize = True}
        Me.CheckBox36 = New CheckBox With {.Text = "Only fires that are still active", .AutoSize = True}
        Me.WildfireAtStartupCheckBox = New CheckBox With {.Text = "Turn wildfires on at startup", .AutoSize = True}
        y = 12
        AddRow(Me.TabPage7, 860, y, 300, Me.Label101, "Wildfires")
        AddRow(Me.TabPage7, 860, y, 130, Me.Label105, "Outline opacity:", Me.ComboBox30)
        AddRow(Me.TabPage7, 860, y, 130, Me.Label104, "Outline width:", Me.ComboBox29)
        AddRow(Me.TabPage7, 860, y, 130, Me.Label103, "Fill-in opacity:", Me.ComboBox28)
        For Each fireCheckBox As CheckBox In {Me.CheckBox33, Me.CheckBox34, Me.CheckBox35, Me.CheckBox36, Me.WildfireAtStartupCheckBox}
            AddRow(Me.TabPage7, 860, y, 0, Nothing, Nothing, fireCheckBox)
        Next

        'ADS-B and ISS pages; both panels fill their page
        Me.AdsbPanel = New AdsbSettingsPanel()
        Me.IssPanel = New IssSettingsPanel()
        Me.TabPage9.Controls.Add(Me.AdsbPanel)
        Me.TabPage10.Controls.Add(Me.IssPanel)

        'Messages & Other page
        Me.CheckBox31 = New CheckBox With {.Text = "Answer incoming messages automatically", .AutoSize = True}
        Me.Label82 = New Label()
        Me.ComboBox17 = NewList(160, "Always", "While Driving")
        Me.Label57 = New Label()
        Me.TextBox18 = New TextBox With {.Width = 380}
        Me.MessagingLayoutHeaderLabel = New Label With {.Font = headerFont}
        Me.SingleMessageLayoutRadioButton = New RadioButton With {.Text = "All messages in one mailbox window", .Location = New Point(0, 0), .Width = 400}
        Me.ThreadLayoutRadioButton = New RadioButton With {.Text = "A conversation window for each station", .Location = New Point(0, 24), .Width = 400}
        Me.MessagingLayoutPanel = New Panel With {.Size = New Size(420, 50)}
        Me.MessagingLayoutPanel.Controls.AddRange({Me.SingleMessageLayoutRadioButton, Me.ThreadLayoutRadioButton})
        Me.MessagingLayoutHintLabel = New Label With {.Size = New Size(560, 20)}
        Me.ThreadAutoPopUpCheckBox = New CheckBox With {.Text = "Open the conversation window when a message arrives", .AutoSize = True}
        Me.AnsrvrHeaderLabel = New Label With {.Font = headerFont}
        Me.AnsrvrEnabledCheckBox = New CheckBox With {.Text = "Use ANSRVR group messaging", .AutoSize = True}
        Me.AnsrvrGroupAutoPopUpCheckBox = New CheckBox With {.Text = "Open the group window when a group message arrives", .AutoSize = True}
        y = 12
        AddRow(Me.TabPage5, LeftColumn, y, 0, Nothing, Nothing, Me.CheckBox31)
        AddRow(Me.TabPage5, LeftColumn, y, 120, Me.Label82, "When:", Me.ComboBox17)
        AddRow(Me.TabPage5, LeftColumn, y, 120, Me.Label57, "Answer:", Me.TextBox18)
        y += 10
        AddRow(Me.TabPage5, LeftColumn, y, 500, Me.MessagingLayoutHeaderLabel, "Messaging window")
        AddRow(Me.TabPage5, LeftColumn, y, 0, Nothing, Nothing, Me.MessagingLayoutPanel)
        Me.MessagingLayoutHintLabel.Text = "The layout is used for messages opened after OK."
        AddRow(Me.TabPage5, LeftColumn, y, 0, Nothing, Nothing, Me.MessagingLayoutHintLabel)
        AddRow(Me.TabPage5, LeftColumn, y, 0, Nothing, Nothing, Me.ThreadAutoPopUpCheckBox)
        y += 10
        AddRow(Me.TabPage5, LeftColumn, y, 500, Me.AnsrvrHeaderLabel, "ANSRVR groups")
        AddRow(Me.TabPage5, LeftColumn, y, 0, Nothing, Nothing, Me.AnsrvrEnabledCheckBox)
        AddRow(Me.TabPage5, LeftColumn, y, 0, Nothing, Nothing, Me.AnsrvrGroupAutoPopUpCheckBox)

        Me.CheckBox3 = New CheckBox With {.Text = "Remove stations not heard for", .Width = 230}
        Me.TextBox17 = New TextBox With {.Width = 60}
        Me.Label54 = New Label With {.Text = "minutes", .AutoSize = True}
        Me.CheckBox15 = New CheckBox With {.Text = "Keep PinPoint's windows on top", .AutoSize = True}
        Me.CheckBox9 = New CheckBox With {.Text = "Expand a station in Last Heard when it is clicked", .AutoSize = True}
        Me.CheckBox16 = New CheckBox With {.Text = "Always use metric units", .AutoSize = True}
        Me.CheckBox17 = New CheckBox With {.Text = "Check for a new version at startup", .AutoSize = True}
        Me.CheckBox20 = New CheckBox With {.Text = "Write a debug log", .AutoSize = True}
        Me.CheckBox23 = New CheckBox With {.Text = "Send with this destination (tocall):", .Width = 230}
        Me.TextBox22 = New TextBox With {.Width = 100, .CharacterCasing = CharacterCasing.Upper}
        Me.Label89 = New Label With {.Text = "PinPoint APRS is free to use. A donation is welcome, never required.", .AutoSize = True}
        Me.PictureBox2 = New DonateButton()
        Me.WhyDonateLink = New LinkLabel With {.Text = "Why donate?", .AutoSize = True}
        y = 12
        AddRow(Me.TabPage5, RightColumn, y, 0, Nothing, Nothing, Me.CheckBox3, Me.TextBox17, Me.Label54)
        For Each otherCheckBox As CheckBox In {Me.CheckBox15, Me.CheckBox9, Me.CheckBox16, Me.CheckBox17, Me.CheckBox20}
            AddRow(Me.TabPage5, RightColumn, y, 0, Nothing, Nothing, otherCheckBox)
        Next
        AddRow(Me.TabPage5, RightColumn, y, 0, Nothing, Nothing, Me.CheckBox23, Me.TextBox22)
        y += 20
        AddRow(Me.TabPage5, RightColumn, y, 0, Nothing, Nothing, Me.Label89)
        AddRow(Me.TabPage5, RightColumn, y, 0, Nothing, Nothing, Me.PictureBox2, Me.WhyDonateLink)

        'Options
        Me.ClientSize = New Size(1280, 700)
        Me.MinimumSize = New Size(800, 500)
        Me.Controls.AddRange({Me.TabControl1, Me.OptionsResetButton, Me.OptionsOKButton, Me.OptionsCancelButton})
        ' KeyPreview lets Options_KeyDown see Escape while a control has the focus. No AcceptButton:
        ' Enter in the symbol code box applies the code.
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Name = "Options"
        Me.Text = "Options"
    End Sub

    ''' <summary>
    ''' Puts a caption and then the fields, left to right, on one row of a page column, and moves
    ''' y below the row. With no caption the fields start at x.
    ''' </summary>
    Private Shared Sub AddRow(parent As Control, x As Integer, ByRef y As Integer, captionWidth As Integer, caption As Label, captionText As String, ParamArray fields As Control())
        Dim left As Integer = x
        If caption IsNot Nothing Then
            caption.Text = captionText
            caption.SetBounds(x, y + 3, captionWidth, 20)
            parent.Controls.Add(caption)
            left += captionWidth
        End If
        Dim rowBottom As Integer = y + RowHeight
        For Each field As Control In fields
            field.Location = New Point(left, y)
            parent.Controls.Add(field)
            left += field.Width + 6
            rowBottom = Math.Max(rowBottom, y + field.Height + 6)
        Next
        y = rowBottom
    End Sub

    ''' <summary>
    ''' A page of the dialog; pages with more rows than fit scroll.
    ''' </summary>
    Private Shared Function NewPage(text As String) As TabPage
        Return New TabPage(text) With {.AutoScroll = True, .UseVisualStyleBackColor = True, .Size = New Size(1260, 621)}
    End Function

    ''' <summary>
    ''' A drop-down list whose items can only be picked, not typed.
    ''' </summary>
    Private Shared Function NewList(width As Integer, ParamArray items As Object()) As ComboBox
        Dim list As New ComboBox With {.Width = width, .DropDownStyle = ComboBoxStyle.DropDownList}
        list.Items.AddRange(items)
        Return list
    End Function

    ''' <summary>
    ''' A colour swatch: its BackColor holds the colour, and the Change button next to it opens
    ''' ColorDialog1.
    ''' </summary>
    Private Shared Function NewSwatch() As Button
        Return New Button With {.Size = New Size(40, 26), .FlatStyle = FlatStyle.Flat, .TabStop = False}
    End Function
End Class
