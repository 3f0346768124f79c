<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TncSettingsPanel
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.EnabledCheckBox = New System.Windows.Forms.CheckBox()
        Me.TypeLabel = New System.Windows.Forms.Label()
        Me.TypeComboBox = New System.Windows.Forms.ComboBox()
        Me.ConnectAtStartupCheckBox = New System.Windows.Forms.CheckBox()
        Me.SerialHeaderLineLeft = New System.Windows.Forms.Label()
        Me.SerialHeaderLabel = New System.Windows.Forms.Label()
        Me.SerialHeaderLineRight = New System.Windows.Forms.Label()
        Me.ComPortLabel = New System.Windows.Forms.Label()
        Me.ComPortComboBox = New System.Windows.Forms.ComboBox()
        Me.BaudRateLabel = New System.Windows.Forms.Label()
        Me.BaudRateComboBox = New System.Windows.Forms.ComboBox()
        Me.FlowControlLabel = New System.Windows.Forms.Label()
        Me.FlowControlComboBox = New System.Windows.Forms.ComboBox()
        Me.DataBitsLabel = New System.Windows.Forms.Label()
        Me.DataBitsComboBox = New System.Windows.Forms.ComboBox()
        Me.StopBitsLabel = New System.Windows.Forms.Label()
        Me.StopBitsComboBox = New System.Windows.Forms.ComboBox()
        Me.ParityLabel = New System.Windows.Forms.Label()
        Me.ParityComboBox = New System.Windows.Forms.ComboBox()
        Me.ModemRfSpeedLabel = New System.Windows.Forms.Label()
        Me.ModemRfSpeedComboBox = New System.Windows.Forms.ComboBox()
        Me.NewlineLabel = New System.Windows.Forms.Label()
        Me.NewlineComboBox = New System.Windows.Forms.ComboBox()
        Me.SendStartupScriptCheckBox = New System.Windows.Forms.CheckBox()
        Me.SendShutdownScriptCheckBox = New System.Windows.Forms.CheckBox()
        Me.NetworkHeaderLineLeft = New System.Windows.Forms.Label()
        Me.NetworkHeaderLabel = New System.Windows.Forms.Label()
        Me.NetworkHeaderLineRight = New System.Windows.Forms.Label()
        Me.NetworkHostLabel = New System.Windows.Forms.Label()
        Me.NetworkHostTextBox = New System.Windows.Forms.TextBox()
        Me.NetworkPortLabel = New System.Windows.Forms.Label()
        Me.NetworkPortTextBox = New System.Windows.Forms.TextBox()
        Me.KissTxPortLabel = New System.Windows.Forms.Label()
        Me.KissTxPortComboBox = New System.Windows.Forms.ComboBox()
        Me.NameLabel = New System.Windows.Forms.Label()
        Me.NameTextBox = New System.Windows.Forms.TextBox()
        Me.NameHintLabel = New System.Windows.Forms.Label()
        Me.PathLabel = New System.Windows.Forms.Label()
        Me.PathComboBox = New System.Windows.Forms.ComboBox()
        Me.DigiHeaderLineLeft = New System.Windows.Forms.Label()
        Me.DigiHeaderLabel = New System.Windows.Forms.Label()
        Me.DigiHeaderLineRight = New System.Windows.Forms.Label()
        Me.DigiEnabledCheckBox = New System.Windows.Forms.CheckBox()
        Me.DigiPathLabel = New System.Windows.Forms.Label()
        Me.DigiPathComboBox = New System.Windows.Forms.ComboBox()
        Me.BeaconPanel = New PinPoint.BeaconSettingsPanel()
        Me.SuspendLayout()
        '
        'EnabledCheckBox
        '
        Me.EnabledCheckBox.AutoSize = True
        Me.EnabledCheckBox.Location = New System.Drawing.Point(54, 18)
        Me.EnabledCheckBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.EnabledCheckBox.Name = "EnabledCheckBox"
        Me.EnabledCheckBox.Size = New System.Drawing.Size(149, 24)
        Me.EnabledCheckBox.TabIndex = 0
        Me.EnabledCheckBox.Text = "Enable this TNC"
        Me.EnabledCheckBox.UseVisualStyleBackColor = True
        '
        'TypeLabel
        '
        Me.TypeLabel.AutoSize = True
        Me.TypeLabel.Location = New System.Drawing.Point(50, 61)
        Me.TypeLabel.Name = "TypeLabel"
        Me.TypeLabel.Size = New System.Drawing.Size(74, 20)
        Me.TypeLabel.TabIndex = 1
        Me.TypeLabel.Text = "TNC type"
        '
        'TypeComboBox
        '
        Me.TypeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.TypeComboBox.FormattingEnabled = True
        Me.TypeComboBox.Items.AddRange(New Object() {"Kenwood TH-D7", "Kenwood TM-D700", "Kenwood TM-D710", "Kenwood TS-2000", "Kantronics KPC-3+", "Kantronics KAM XL", "TinyTrak4", "Custom", "serial KISS mode", "network KISS mode", "Yaesu FTM-400 (RX only)", "LoRa APRS TNC2"})
        Me.TypeComboBox.Location = New System.Drawing.Point(144, 58)
        Me.TypeComboBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.TypeComboBox.Name = "TypeComboBox"
        Me.TypeComboBox.Size = New System.Drawing.Size(332, 28)
        Me.TypeComboBox.TabIndex = 2
        '
        'ConnectAtStartupCheckBox
        '
        Me.ConnectAtStartupCheckBox.AutoSize = True
        Me.ConnectAtStartupCheckBox.Location = New System.Drawing.Point(54, 100)
        Me.ConnectAtStartupCheckBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.ConnectAtStartupCheckBox.Name = "ConnectAtStartupCheckBox"
        Me.ConnectAtStartupCheckBox.Size = New System.Drawing.Size(211, 24)
        Me.ConnectAtStartupCheckBox.TabIndex = 3
        Me.ConnectAtStartupCheckBox.Text = "Connect at PinPoint start"
        Me.ConnectAtStartupCheckBox.UseVisualStyleBackColor = True
        '
        'SerialHeaderLineLeft
        '
        Me.SerialHeaderLineLeft.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SerialHeaderLineLeft.Location = New System.Drawing.Point(18, 147)
        Me.SerialHeaderLineLeft.Name = "SerialHeaderLineLeft"
        Me.SerialHeaderLineLeft.Size = New System.Drawing.Size(39, 3)
        Me.SerialHeaderLineLeft.TabIndex = 4
        '
        'SerialHeaderLabel
        '
        Me.SerialHeaderLabel.AutoSize = True
        Me.SerialHeaderLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.SerialHeaderLabel.Location = New System.Drawing.Point(66, 138)
        Me.SerialHeaderLabel.Name = "SerialHeaderLabel"
        Me.SerialHeaderLabel.Size = New System.Drawing.Size(157, 20)
        Me.SerialHeaderLabel.TabIndex = 5
        Me.SerialHeaderLabel.Text = "Serial TNC Settings"
        '
        'SerialHeaderLineRight
        '
        Me.SerialHeaderLineRight.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SerialHeaderLineRight.Location = New System.Drawing.Point(225, 147)
        Me.SerialHeaderLineRight.Name = "SerialHeaderLineRight"
        Me.SerialHeaderLineRight.Size = New System.Drawing.Size(378, 3)
        Me.SerialHeaderLineRight.TabIndex = 6
        '
        'ComPortLabel
        '
        Me.ComPortLabel.AutoSize = True
        Me.ComPortLabel.Location = New System.Drawing.Point(44, 179)
        Me.ComPortLabel.Name = "ComPortLabel"
        Me.ComPortLabel.Size = New System.Drawing.Size(77, 20)
        Me.ComPortLabel.TabIndex = 7
        Me.ComPortLabel.Text = "COM port"
        '
        'ComPortComboBox
        '
        Me.ComPortComboBox.FormattingEnabled = True
        Me.ComPortComboBox.Location = New System.Drawing.Point(141, 176)
        Me.ComPortComboBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.ComPortComboBox.Name = "ComPortComboBox"
        Me.ComPortComboBox.Size = New System.Drawing.Size(230, 28)
        Me.ComPortComboBox.TabIndex = 8
        '
        'BaudRateLabel
        '
        Me.BaudRateLabel.AutoSize = True
        Me.BaudRateLabel.Location = New System.Drawing.Point(392, 179)
        Me.BaudRateLabel.Name = "BaudRateLabel"
        Me.BaudRateLabel.Size = New System.Drawing.Size(56, 20)
        Me.BaudRateLabel.TabIndex = 9
        Me.BaudRateLabel.Text = "Speed"
        '
        'BaudRateComboBox
        '
        Me.BaudRateComboBox.FormattingEnabled = True
        Me.BaudRateComboBox.Items.AddRange(New Object() {"110", "300", "1200", "2400", "4800", "9600", "19200", "38400", "57600", "115200"})
        Me.BaudRateComboBox.Location = New System.Drawing.Point(462, 176)
        Me.BaudRateComboBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.BaudRateComboBox.Name = "BaudRateComboBox"
        Me.BaudRateComboBox.Size = New System.Drawing.Size(133, 28)
        Me.BaudRateComboBox.TabIndex = 10
        '
        'FlowControlLabel
        '
        Me.FlowControlLabel.AutoSize = True
        Me.FlowControlLabel.Location = New System.Drawing.Point(27, 218)
        Me.FlowControlLabel.Name = "FlowControlLabel"
        Me.FlowControlLabel.Size = New System.Drawing.Size(94, 20)
        Me.FlowControlLabel.TabIndex = 11
        Me.FlowControlLabel.Text = "Flow control"
        '
        'FlowControlComboBox
        '
        Me.FlowControlComboBox.FormattingEnabled = True
        Me.FlowControlComboBox.Items.AddRange(New Object() {"XonXoff", "Hardware", "XonXoff & Hardware", "None"})
        Me.FlowControlComboBox.Location = New System.Drawing.Point(141, 215)
        Me.FlowControlComboBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.FlowControlComboBox.Name = "FlowControlComboBox"
        Me.FlowControlComboBox.Size = New System.Drawing.Size(181, 28)
        Me.FlowControlComboBox.TabIndex = 12
        '
        'DataBitsLabel
        '
        Me.DataBitsLabel.AutoSize = True
        Me.DataBitsLabel.Location = New System.Drawing.Point(375, 218)
        Me.DataBitsLabel.Name = "DataBitsLabel"
        Me.DataBitsLabel.Size = New System.Drawing.Size(73, 20)
        Me.DataBitsLabel.TabIndex = 13
        Me.DataBitsLabel.Text = "Data bits"
        '
        'DataBitsComboBox
        '
        Me.DataBitsComboBox.FormattingEnabled = True
        Me.DataBitsComboBox.Items.AddRange(New Object() {"5", "6", "7", "8"})
        Me.DataBitsComboBox.Location = New System.Drawing.Point(462, 215)
        Me.DataBitsComboBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.DataBitsComboBox.Name = "DataBitsComboBox"
        Me.DataBitsComboBox.Size = New System.Drawing.Size(133, 28)
        Me.DataBitsComboBox.TabIndex = 14
        '
        'StopBitsLabel
        '
        Me.StopBitsLabel.AutoSize = True
        Me.StopBitsLabel.Location = New System.Drawing.Point(49, 258)
        Me.StopBitsLabel.Name = "StopBitsLabel"
        Me.StopBitsLabel.Size = New System.Drawing.Size(72, 20)
        Me.StopBitsLabel.TabIndex = 15
        Me.StopBitsLabel.Text = "Stop bits"
        '
        'StopBitsComboBox
        '
        Me.StopBitsComboBox.FormattingEnabled = True
        Me.StopBitsComboBox.Items.AddRange(New Object() {"1", "2"})
        Me.StopBitsComboBox.Location = New System.Drawing.Point(141, 255)
        Me.StopBitsComboBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.StopBitsComboBox.Name = "StopBitsComboBox"
        Me.StopBitsComboBox.Size = New System.Drawing.Size(133, 28)
        Me.StopBitsComboBox.TabIndex = 16
        '
        'ParityLabel
        '
        Me.ParityLabel.AutoSize = True
        Me.ParityLabel.Location = New System.Drawing.Point(400, 258)
        Me.ParityLabel.Name = "ParityLabel"
        Me.ParityLabel.Size = New System.Drawing.Size(48, 20)
        Me.ParityLabel.TabIndex = 17
        Me.ParityLabel.Text = "Parity"
        '
        'ParityComboBox
        '
        Me.ParityComboBox.FormattingEnabled = True
        Me.ParityComboBox.Items.AddRange(New Object() {"Even", "Odd", "None", "Mark", "Space"})
        Me.ParityComboBox.Location = New System.Drawing.Point(462, 255)
        Me.ParityComboBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.ParityComboBox.Name = "ParityComboBox"
        Me.ParityComboBox.Size = New System.Drawing.Size(133, 28)
        Me.ParityComboBox.TabIndex = 18
        '
        'ModemRfSpeedLabel
        '
        Me.ModemRfSpeedLabel.AutoSize = True
        Me.ModemRfSpeedLabel.Location = New System.Drawing.Point(42, 298)
        Me.ModemRfSpeedLabel.Name = "ModemRfSpeedLabel"
        Me.ModemRfSpeedLabel.Size = New System.Drawing.Size(79, 20)
        Me.ModemRfSpeedLabel.TabIndex = 19
        Me.ModemRfSpeedLabel.Text = "RF speed"
        '
        'ModemRfSpeedComboBox
        '
        Me.ModemRfSpeedComboBox.FormattingEnabled = True
        Me.ModemRfSpeedComboBox.Items.AddRange(New Object() {"300", "400", "600", "1200", "4800", "9600", "19200", "38400"})
        Me.ModemRfSpeedComboBox.Location = New System.Drawing.Point(141, 295)
        Me.ModemRfSpeedComboBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.ModemRfSpeedComboBox.Name = "ModemRfSpeedComboBox"
        Me.ModemRfSpeedComboBox.Size = New System.Drawing.Size(133, 28)
        Me.ModemRfSpeedComboBox.TabIndex = 20
        '
        'NewlineLabel
        '
        Me.NewlineLabel.AutoSize = True
        Me.NewlineLabel.Location = New System.Drawing.Point(372, 298)
        Me.NewlineLabel.Name = "NewlineLabel"
        Me.NewlineLabel.Size = New System.Drawing.Size(76, 20)
        Me.NewlineLabel.TabIndex = 21
        Me.NewlineLabel.Text = "EOL char"
        '
        'NewlineComboBox
        '
        Me.NewlineComboBox.FormattingEnabled = True
        Me.NewlineComboBox.Items.AddRange(New Object() {"CR", "LF"})
        Me.NewlineComboBox.Location = New System.Drawing.Point(462, 295)
        Me.NewlineComboBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.NewlineComboBox.Name = "NewlineComboBox"
        Me.NewlineComboBox.Size = New System.Drawing.Size(133, 28)
        Me.NewlineComboBox.TabIndex = 22
        '
        'SendStartupScriptCheckBox
        '
        Me.SendStartupScriptCheckBox.AutoSize = True
        Me.SendStartupScriptCheckBox.Location = New System.Drawing.Point(57, 343)
        Me.SendStartupScriptCheckBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.SendStartupScriptCheckBox.Name = "SendStartupScriptCheckBox"
        Me.SendStartupScriptCheckBox.Size = New System.Drawing.Size(377, 24)
        Me.SendStartupScriptCheckBox.TabIndex = 23
        Me.SendStartupScriptCheckBox.Text = "Send initialization script when connecting to TNC"
        Me.SendStartupScriptCheckBox.UseVisualStyleBackColor = True
        '
        'SendShutdownScriptCheckBox
        '
        Me.SendShutdownScriptCheckBox.AutoSize = True
        Me.SendShutdownScriptCheckBox.Location = New System.Drawing.Point(57, 377)
        Me.SendShutdownScriptCheckBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.SendShutdownScriptCheckBox.Name = "SendShutdownScriptCheckBox"
        Me.SendShutdownScriptCheckBox.Size = New System.Drawing.Size(367, 24)
        Me.SendShutdownScriptCheckBox.TabIndex = 24
        Me.SendShutdownScriptCheckBox.Text = "Send shutdown script when disconnecting TNC"
        Me.SendShutdownScriptCheckBox.UseVisualStyleBackColor = True
        '
        'NetworkHeaderLineLeft
        '
        Me.NetworkHeaderLineLeft.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.NetworkHeaderLineLeft.Location = New System.Drawing.Point(18, 429)
        Me.NetworkHeaderLineLeft.Name = "NetworkHeaderLineLeft"
        Me.NetworkHeaderLineLeft.Size = New System.Drawing.Size(39, 3)
        Me.NetworkHeaderLineLeft.TabIndex = 25
        '
        'NetworkHeaderLabel
        '
        Me.NetworkHeaderLabel.AutoSize = True
        Me.NetworkHeaderLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.NetworkHeaderLabel.Location = New System.Drawing.Point(66, 420)
        Me.NetworkHeaderLabel.Name = "NetworkHeaderLabel"
        Me.NetworkHeaderLabel.Size = New System.Drawing.Size(217, 20)
        Me.NetworkHeaderLabel.TabIndex = 26
        Me.NetworkHeaderLabel.Text = "Network KISS TNC Settings"
        '
        'NetworkHeaderLineRight
        '
        Me.NetworkHeaderLineRight.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.NetworkHeaderLineRight.Location = New System.Drawing.Point(288, 429)
        Me.NetworkHeaderLineRight.Name = "NetworkHeaderLineRight"
        Me.NetworkHeaderLineRight.Size = New System.Drawing.Size(315, 3)
        Me.NetworkHeaderLineRight.TabIndex = 27
        '
        'NetworkHostLabel
        '
        Me.NetworkHostLabel.AutoSize = True
        Me.NetworkHostLabel.Location = New System.Drawing.Point(53, 459)
        Me.NetworkHostLabel.Name = "NetworkHostLabel"
        Me.NetworkHostLabel.Size = New System.Drawing.Size(174, 20)
        Me.NetworkHostLabel.TabIndex = 28
        Me.NetworkHostLabel.Text = "TCP/IP address or URL"
        '
        'NetworkHostTextBox
        '
        Me.NetworkHostTextBox.Location = New System.Drawing.Point(233, 456)
        Me.NetworkHostTextBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.NetworkHostTextBox.Name = "NetworkHostTextBox"
        Me.NetworkHostTextBox.Size = New System.Drawing.Size(362, 26)
        Me.NetworkHostTextBox.TabIndex = 29
        '
        'NetworkPortLabel
        '
        Me.NetworkPortLabel.AutoSize = True
        Me.NetworkPortLabel.Location = New System.Drawing.Point(151, 497)
        Me.NetworkPortLabel.Name = "NetworkPortLabel"
        Me.NetworkPortLabel.Size = New System.Drawing.Size(72, 20)
        Me.NetworkPortLabel.TabIndex = 30
        Me.NetworkPortLabel.Text = "TCP Port"
        '
        'NetworkPortTextBox
        '
        Me.NetworkPortTextBox.Location = New System.Drawing.Point(233, 494)
        Me.NetworkPortTextBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.NetworkPortTextBox.Name = "NetworkPortTextBox"
        Me.NetworkPortTextBox.Size = New System.Drawing.Size(103, 26)
        Me.NetworkPortTextBox.TabIndex = 31
        '
        'KissTxPortLabel
        '
        Me.KissTxPortLabel.AutoSize = True
        Me.KissTxPortLabel.Location = New System.Drawing.Point(346, 497)
        Me.KissTxPortLabel.Name = "KissTxPortLabel"
        Me.KissTxPortLabel.Size = New System.Drawing.Size(102, 20)
        Me.KissTxPortLabel.TabIndex = 32
        Me.KissTxPortLabel.Text = "KISS TX port"
        '
        'KissTxPortComboBox
        '
        Me.KissTxPortComboBox.FormattingEnabled = True
        Me.KissTxPortComboBox.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12", "13", "14", "15"})
        Me.KissTxPortComboBox.Location = New System.Drawing.Point(462, 494)
        Me.KissTxPortComboBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.KissTxPortComboBox.Name = "KissTxPortComboBox"
        Me.KissTxPortComboBox.Size = New System.Drawing.Size(133, 28)
        Me.KissTxPortComboBox.TabIndex = 33
        '
        'NameLabel
        '
        Me.NameLabel.AutoSize = True
        Me.NameLabel.Location = New System.Drawing.Point(728, 63)
        Me.NameLabel.Name = "NameLabel"
        Me.NameLabel.Size = New System.Drawing.Size(84, 20)
        Me.NameLabel.TabIndex = 34
        Me.NameLabel.Text = "TNC name"
        '
        'NameTextBox
        '
        Me.NameTextBox.Location = New System.Drawing.Point(837, 60)
        Me.NameTextBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.NameTextBox.MaxLength = 16
        Me.NameTextBox.Name = "NameTextBox"
        Me.NameTextBox.Size = New System.Drawing.Size(200, 26)
        Me.NameTextBox.TabIndex = 35
        '
        'NameHintLabel
        '
        Me.NameHintLabel.AutoSize = True
        Me.NameHintLabel.Location = New System.Drawing.Point(1047, 63)
        Me.NameHintLabel.Name = "NameHintLabel"
        Me.NameHintLabel.Size = New System.Drawing.Size(158, 20)
        Me.NameHintLabel.TabIndex = 36
        Me.NameHintLabel.Text = "(optional, e.g. ""VHF"")"
        '
        'PathLabel
        '
        Me.PathLabel.AutoSize = True
        Me.PathLabel.Location = New System.Drawing.Point(723, 101)
        Me.PathLabel.Name = "PathLabel"
        Me.PathLabel.Size = New System.Drawing.Size(89, 20)
        Me.PathLabel.TabIndex = 40
        Me.PathLabel.Text = "APRS path"
        '
        'PathComboBox
        '
        Me.PathComboBox.FormattingEnabled = True
        Me.PathComboBox.Items.AddRange(New Object() {"", "WIDE1-1", "WIDE1-1, WIDE2-1", "WIDE1-1, WIDE2-2", "WIDE1-1, NOGATE", "WIDE1-1, RFONLY", "ARISS", "APRSAT", "TCPIP", "TCPXX"})
        Me.PathComboBox.Location = New System.Drawing.Point(837, 98)
        Me.PathComboBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.PathComboBox.Name = "PathComboBox"
        Me.PathComboBox.Size = New System.Drawing.Size(250, 28)
        Me.PathComboBox.TabIndex = 41
        '
        'DigiHeaderLineLeft
        '
        Me.DigiHeaderLineLeft.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.DigiHeaderLineLeft.Location = New System.Drawing.Point(627, 147)
        Me.DigiHeaderLineLeft.Name = "DigiHeaderLineLeft"
        Me.DigiHeaderLineLeft.Size = New System.Drawing.Size(39, 3)
        Me.DigiHeaderLineLeft.TabIndex = 43
        '
        'DigiHeaderLabel
        '
        Me.DigiHeaderLabel.AutoSize = True
        Me.DigiHeaderLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.DigiHeaderLabel.Location = New System.Drawing.Point(675, 138)
        Me.DigiHeaderLabel.Name = "DigiHeaderLabel"
        Me.DigiHeaderLabel.Size = New System.Drawing.Size(193, 20)
        Me.DigiHeaderLabel.TabIndex = 44
        Me.DigiHeaderLabel.Text = "TNC DigiPeater Settings"
        '
        'DigiHeaderLineRight
        '
        Me.DigiHeaderLineRight.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.DigiHeaderLineRight.Location = New System.Drawing.Point(877, 147)
        Me.DigiHeaderLineRight.Name = "DigiHeaderLineRight"
        Me.DigiHeaderLineRight.Size = New System.Drawing.Size(350, 3)
        Me.DigiHeaderLineRight.TabIndex = 45
        '
        'DigiEnabledCheckBox
        '
        Me.DigiEnabledCheckBox.AutoSize = True
        Me.DigiEnabledCheckBox.Location = New System.Drawing.Point(645, 177)
        Me.DigiEnabledCheckBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.DigiEnabledCheckBox.Name = "DigiEnabledCheckBox"
        Me.DigiEnabledCheckBox.Size = New System.Drawing.Size(342, 24)
        Me.DigiEnabledCheckBox.TabIndex = 46
        Me.DigiEnabledCheckBox.Text = "Enable the TNC's own DigiPeater (fill-in digi)"
        Me.DigiEnabledCheckBox.UseVisualStyleBackColor = True
        '
        'DigiPathLabel
        '
        Me.DigiPathLabel.AutoSize = True
        Me.DigiPathLabel.Location = New System.Drawing.Point(669, 218)
        Me.DigiPathLabel.Name = "DigiPathLabel"
        Me.DigiPathLabel.Size = New System.Drawing.Size(143, 20)
        Me.DigiPathLabel.TabIndex = 47
        Me.DigiPathLabel.Text = "My DigiPeater alias"
        '
        'DigiPathComboBox
        '
        Me.DigiPathComboBox.FormattingEnabled = True
        Me.DigiPathComboBox.Items.AddRange(New Object() {"WIDE1-1", "WIDE1-1, WIDE2-1"})
        Me.DigiPathComboBox.Location = New System.Drawing.Point(837, 215)
        Me.DigiPathComboBox.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.DigiPathComboBox.Name = "DigiPathComboBox"
        Me.DigiPathComboBox.Size = New System.Drawing.Size(193, 28)
        Me.DigiPathComboBox.TabIndex = 48
        '
        'BeaconPanel
        '
        Me.BeaconPanel.Location = New System.Drawing.Point(627, 258)
        Me.BeaconPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.BeaconPanel.Name = "BeaconPanel"
        Me.BeaconPanel.Size = New System.Drawing.Size(600, 299)
        Me.BeaconPanel.TabIndex = 49
        '
        'TncSettingsPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.Controls.Add(Me.EnabledCheckBox)
        Me.Controls.Add(Me.TypeLabel)
        Me.Controls.Add(Me.TypeComboBox)
        Me.Controls.Add(Me.ConnectAtStartupCheckBox)
        Me.Controls.Add(Me.SerialHeaderLineLeft)
        Me.Controls.Add(Me.SerialHeaderLabel)
        Me.Controls.Add(Me.SerialHeaderLineRight)
        Me.Controls.Add(Me.ComPortLabel)
        Me.Controls.Add(Me.ComPortComboBox)
        Me.Controls.Add(Me.BaudRateLabel)
        Me.Controls.Add(Me.BaudRateComboBox)
        Me.Controls.Add(Me.FlowControlLabel)
        Me.Controls.Add(Me.FlowControlComboBox)
        Me.Controls.Add(Me.DataBitsLabel)
        Me.Controls.Add(Me.DataBitsComboBox)
        Me.Controls.Add(Me.StopBitsLabel)
        Me.Controls.Add(Me.StopBitsComboBox)
        Me.Controls.Add(Me.ParityLabel)
        Me.Controls.Add(Me.ParityComboBox)
        Me.Controls.Add(Me.ModemRfSpeedLabel)
        Me.Controls.Add(Me.ModemRfSpeedComboBox)
        Me.Controls.Add(Me.NewlineLabel)
        Me.Controls.Add(Me.NewlineComboBox)
        Me.Controls.Add(Me.SendStartupScriptCheckBox)
        Me.Controls.Add(Me.SendShutdownScriptCheckBox)
        Me.Controls.Add(Me.NetworkHeaderLineLeft)
        Me.Controls.Add(Me.NetworkHeaderLabel)
        Me.Controls.Add(Me.NetworkHeaderLineRight)
        Me.Controls.Add(Me.NetworkHostLabel)
        Me.Controls.Add(Me.NetworkHostTextBox)
        Me.Controls.Add(Me.NetworkPortLabel)
        Me.Controls.Add(Me.NetworkPortTextBox)
        Me.Controls.Add(Me.KissTxPortLabel)
        Me.Controls.Add(Me.KissTxPortComboBox)
        Me.Controls.Add(Me.NameLabel)
        Me.Controls.Add(Me.NameTextBox)
        Me.Controls.Add(Me.NameHintLabel)
        Me.Controls.Add(Me.PathLabel)
        Me.Controls.Add(Me.PathComboBox)
        Me.Controls.Add(Me.DigiHeaderLineLeft)
        Me.Controls.Add(Me.DigiHeaderLabel)
        Me.Controls.Add(Me.DigiHeaderLineRight)
        Me.Controls.Add(Me.DigiEnabledCheckBox)
        Me.Controls.Add(Me.DigiPathLabel)
        Me.Controls.Add(Me.DigiPathComboBox)
        Me.Controls.Add(Me.BeaconPanel)
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "TncSettingsPanel"
        Me.Size = New System.Drawing.Size(1237, 558)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents EnabledCheckBox As CheckBox
    Friend WithEvents TypeLabel As Label
    Friend WithEvents TypeComboBox As ComboBox
    Friend WithEvents ConnectAtStartupCheckBox As CheckBox
    Friend WithEvents SerialHeaderLineLeft As Label
    Friend WithEvents SerialHeaderLabel As Label
    Friend WithEvents SerialHeaderLineRight As Label
    Friend WithEvents ComPortLabel As Label
    Friend WithEvents ComPortComboBox As ComboBox
    Friend WithEvents BaudRateLabel As Label
    Friend WithEvents BaudRateComboBox As ComboBox
    Friend WithEvents FlowControlLabel As Label
    Friend WithEvents FlowControlComboBox As ComboBox
    Friend WithEvents DataBitsLabel As Label
    Friend WithEvents DataBitsComboBox As ComboBox
    Friend WithEvents StopBitsLabel As Label
    Friend WithEvents StopBitsComboBox As ComboBox
    Friend WithEvents ParityLabel As Label
    Friend WithEvents ParityComboBox As ComboBox
    Friend WithEvents ModemRfSpeedLabel As Label
    Friend WithEvents ModemRfSpeedComboBox As ComboBox
    Friend WithEvents NewlineLabel As Label
    Friend WithEvents NewlineComboBox As ComboBox
    Friend WithEvents SendStartupScriptCheckBox As CheckBox
    Friend WithEvents SendShutdownScriptCheckBox As CheckBox
    Friend WithEvents NetworkHeaderLineLeft As Label
    Friend WithEvents NetworkHeaderLabel As Label
    Friend WithEvents NetworkHeaderLineRight As Label
    Friend WithEvents NetworkHostLabel As Label
    Friend WithEvents NetworkHostTextBox As TextBox
    Friend WithEvents NetworkPortLabel As Label
    Friend WithEvents NetworkPortTextBox As TextBox
    Friend WithEvents KissTxPortLabel As Label
    Friend WithEvents KissTxPortComboBox As ComboBox
    Friend WithEvents NameLabel As Label
    Friend WithEvents NameTextBox As TextBox
    Friend WithEvents NameHintLabel As Label
    Friend WithEvents PathLabel As Label
    Friend WithEvents PathComboBox As ComboBox
    Friend WithEvents DigiHeaderLineLeft As Label
    Friend WithEvents DigiHeaderLabel As Label
    Friend WithEvents DigiHeaderLineRight As Label
    Friend WithEvents DigiEnabledCheckBox As CheckBox
    Friend WithEvents DigiPathLabel As Label
    Friend WithEvents DigiPathComboBox As ComboBox
    Friend WithEvents BeaconPanel As BeaconSettingsPanel
End Class
