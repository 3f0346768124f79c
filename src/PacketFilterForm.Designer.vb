Partial Class PacketFilterForm

    ' ── Form controls ────────────────────────────────────────────────────────
    'Filter control
    Private chkEnabled As System.Windows.Forms.CheckBox
    Private rbInclude As System.Windows.Forms.RadioButton
    Private rbExclude As System.Windows.Forms.RadioButton
    Private rbScopeMapOnly As System.Windows.Forms.RadioButton
    Private rbScopeMapAndLastHeard As System.Windows.Forms.RadioButton

    'Criteria — data fields
    Private txtCallsigns As System.Windows.Forms.TextBox
    Private txtGroup As System.Windows.Forms.TextBox
    Private txtPath As System.Windows.Forms.TextBox
    Private txtComment As System.Windows.Forms.TextBox

    'Criteria — symbol listview
    Private lvSymbols As System.Windows.Forms.ListView
    Private cmbCommonSymbols As System.Windows.Forms.ComboBox
    Private btnAddFromList As System.Windows.Forms.Button
    Private txtSymbolTable As System.Windows.Forms.TextBox
    Private txtSymbolCode As System.Windows.Forms.TextBox
    Private picSymbolPreview As System.Windows.Forms.PictureBox
    Private btnAddCustom As System.Windows.Forms.Button
    Private txtCustomDescription As System.Windows.Forms.TextBox
    Private btnRemoveSymbol As System.Windows.Forms.Button

    'Source checkboxes (in Source box)
    Private chkSourceTnc1 As System.Windows.Forms.CheckBox
    Private chkSourceTnc2 As System.Windows.Forms.CheckBox
    Private chkSourceIS As System.Windows.Forms.CheckBox

    'Action buttons
    Private btnApply As System.Windows.Forms.Button
    Private btnClearAll As System.Windows.Forms.Button
    Private btnClose As System.Windows.Forms.Button

    'Presets
    Private cmbPresets As System.Windows.Forms.ComboBox
    Private txtPresetName As System.Windows.Forms.TextBox
    Private btnSavePreset As System.Windows.Forms.Button
    Private btnDeletePreset As System.Windows.Forms.Button

End Class
