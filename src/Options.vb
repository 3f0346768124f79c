Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports Microsoft.Win32
Imports Newtonsoft.Json

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Options
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents CheckBox30 As CheckBox
    Friend WithEvents CheckBox34 As CheckBox
    Friend WithEvents CheckBox33 As CheckBox
    Friend WithEvents ComboBox28 As ComboBox
    Friend WithEvents Label103 As Label
    Friend WithEvents ComboBox29 As ComboBox
    Friend WithEvents Label104 As Label
    Friend WithEvents ComboBox30 As ComboBox
    Friend WithEvents Label105 As Label
    Friend WithEvents CheckBox35 As CheckBox
    Friend WithEvents CheckBox36 As CheckBox
    Friend WithEvents NexRadAtStartupCheckBox As CheckBox
    Friend WithEvents WeatherAlertsAtStartupCheckBox As CheckBox
    Friend WithEvents WildfireAtStartupCheckBox As CheckBox
    Friend WithEvents Button1 As Button
    Friend WithEvents btnPurgeCache As Button
    Friend WithEvents Label107 As Label
    Friend WithEvents ComboBox31 As ComboBox
    Friend WithEvents Button5 As Button
    Friend WithEvents Button4 As Button
    Friend WithEvents Label106 As Label
    Friend WithEvents Button8 As Button
    Friend WithEvents Button9 As Button
    Friend WithEvents Label109 As Label
    Friend WithEvents Button6 As Button
    Friend WithEvents Button7 As Button
    Friend WithEvents Label108 As Label
    Friend WithEvents Label110 As Label
    Friend WithEvents TextBox23 As TextBox
    Friend WithEvents Label111 As Label
    Friend WithEvents Label113 As Label
    Friend WithEvents Label112 As Label
    Friend WithEvents Label115 As Label
    Friend WithEvents Label114 As Label
    Friend WithEvents Label75 As Label
    Friend WithEvents TextBox24 As TextBox
    Friend WithEvents Label116 As Label
    Friend WithEvents Label120 As Label
    Friend WithEvents Label125 As Label
    ''' <summary>
    ''' TrackBarAnimInterval reports only whole-number positions between its Minimum and Maximum.
    ''' Any interval derived from it is therefore limited to those steps.
    ''' </summary>
    Friend WithEvents TrackBarAnimInterval As TrackBar
    Friend WithEvents Label126 As Label
    Friend WithEvents ComboBox14 As ComboBox
    Friend WithEvents CheckBox39 As CheckBox
    ''' <summary>
    ''' Label122 and Label124 are declared as LinkLabel despite their names, so they raise
    ''' LinkClicked like LinkLabel1 and LinkLabel2.
    ''' </summary>
    Friend WithEvents Label122 As LinkLabel
    ''' <summary>
    ''' A cleared TextBox returns an empty string from Text rather than Nothing, so the Stadia,
    ''' OpenAIP and Carto key boxes read as empty when no key has been entered.
    ''' </summary>
    Friend WithEvents StadiaAPIKeyTextbox As TextBox
    Friend WithEvents Label121 As Label
    Friend WithEvents Label123 As Label
    Friend WithEvents OpenAipAPIKeyTextbox As TextBox
    Friend WithEvents Label124 As LinkLabel
    Friend WithEvents LinkLabel2 As LinkLabel
    Friend WithEvents Label128 As Label
    Friend WithEvents CartoAPIKeyTextBox As TextBox
    Friend WithEvents Label129 As Label
    Friend WithEvents TxIGateCourtesyPosLabel As Label

    ''' <summary>
    ''' Bluetooth Serial Port Profile service identifier, kept in braced GUID text form.
    ''' </summary>
    Private Const BluetoothSerialPortServiceGuid As String = "{00001101-0000-1000-8000-00805F9B34FB}"
    ''' <summary>
    ''' Twelve characters, the length of a Bluetooth device address written as hex digits with no
    ''' separators.
    ''' </summary>
    Private Const BluetoothIncomingAddress As String = "000000000000"
    ''' <summary>
    ''' The separator includes the spaces on both sides. Splitting an entry such as "COM3 - USB
    ''' Serial" on it gives "COM3" and "USB Serial" without padding.
    ''' </summary>
    Private Const ComPortEntrySeparator As String = " - "
    ''' <summary>
    ''' An Integer, the same type as ComboBox.DropDownWidth, which is measured in pixels.
    ''' </summary>
    Private Const DropDownWidthPadding As Integer = 24
    ''' <summary>
    ''' Starts as False like every Boolean field, and tracks TNC settings separately from
    ''' _optionsLoaded.
    ''' </summary>
    Private _isTncSettingsLoaded As Boolean
    ''' <summary>
    ''' A whole-number percentage. On a 0 to 100 scale, a floor of 20 rules out the 20 lowest
    ''' values.
    ''' </summary>
    Private Const MinMapStrengthPercent As Integer = 20
    ''' <summary>
    ''' Declared as Double so that dividing a byte count gives fractional megabytes. For example,
    ''' 5,767,168 bytes divided by 1,048,576 is 5.5 rather than a truncated 5.
    ''' </summary>
    Private Const BytesPerMegabyte As Double = 1024.0 * 1024.0
    ''' <summary>
    ''' A count of days. Adding 1 to a date moves it forward by one day, so a cutoff built from
    ''' today plus this value falls tomorrow.
    ''' </summary>
    Private Const PurgeCutoffDaysAhead As Integer = 1
    ''' <summary>
    ''' A bare file name with no folder, so it must be joined to a cache directory, for example with
    ''' Path.Combine, before it can locate the file.
    ''' </summary>
    Private Const ActiveCacheDatabaseFileName As String = "Data.gmdb"

End Class
