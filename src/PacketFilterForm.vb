''' <summary>
''' Edits the packet filter held by PacketFilterService: on Load the controls are filled from the
''' live config, and Apply reads them back into a new config, saves it, and has the main form
''' re-sweep its stations and refresh its status label. Symbol criteria live in an owner-drawn list
''' whose rows carry an image-list key, so their icons come from the main form's shared symbol image
''' list, which AddSymbolToListView fills on demand. A combo of built-in symbols plus the saved
''' custom-symbol history feeds that list, and custom pairs not in the built-in table are added to
''' the history. Named presets are saved from and loaded into the same controls, and picking one
''' replaces the current edits without applying them.
''' </summary>
Public Class PacketFilterForm
    Inherits Form

    ''' <summary>
    ''' Display item for the common-symbol combo and the lookup table behind DescriptionForSymbol;
    ''' its values are fixed once built.
    ''' </summary>
    Private Class ComboSymbolItem
        Public ReadOnly Property Table As String
        Public ReadOnly Property Code As String
        Public ReadOnly Property Description As String

        Public Sub New(table As String, code As String, description As String)
            _Table = table
            _Code = code
            _Description = description
        End Sub

        ''' <summary>
        ''' With a description, "/" and "&gt;" described as "Car/Vehicle" give "Car/Vehicle
        ''' (/&gt;)"; with a null or empty description, table "X" and code "z" give "Xz  (custom)",
        ''' which is how history entries saved without a description appear.
        ''' </summary>
        Public Overrides Function ToString() As String
            If String.IsNullOrEmpty(Description) Then
                Return Table & Code & "  (custom)"
            End If
            Return Description & "  (" & Table & Code & ")"
        End Function
    End Class

    ' Index of the list row under the mouse (-1 = none)
    Private _lvLastHoverIndex As Integer = -1

    ' Last-known TNC 2 state (possibly hidden)
    Private _hiddenTnc2Filtered As Boolean = True

    ' Common APRS symbols for combo population. Table "L" = LoRa prefix used on iGate stations.
    Private ReadOnly _commonSymbols As New List(Of ComboSymbolItem) From {
        New ComboSymbolItem("/", ">", "Car/Vehicle"),
        New ComboSymbolItem("/", "j", "Jeep"),
        New ComboSymbolItem("/", "h", "Hospital"),
        New ComboSymbolItem("/", "[", "Human/Person"),
        New ComboSymbolItem("/", "-", "House/QTH"),
        New ComboSymbolItem("/", "y", "House/QTH"),
        New ComboSymbolItem("/", "_", "Weather Station"),
        New ComboSymbolItem("/", "#", "Digipeater"),
        New ComboSymbolItem("/", "r", "Antenna/Tower"),
        New ComboSymbolItem("/", "O", "Balloon"),
        New ComboSymbolItem("/", "Y", "Yacht/Boat"),
        New ComboSymbolItem("/", "k", "Truck"),
        New ComboSymbolItem("/", "$", "Phone"),
        New ComboSymbolItem("L", "a", "LoRa iGate"),
        New ComboSymbolItem("D", "a", "LoRa Digipeater"),
        New ComboSymbolItem("D", "&", "Digipeater"),
        New ComboSymbolItem("R", "&", "RX Digipeater"),
        New ComboSymbolItem("T", "&", "Digipeater"),
        New ComboSymbolItem("L", "&", "LoRa iGate"),
        New ComboSymbolItem("I", "&", "iGate"),
        New ComboSymbolItem("S", "#", "iGate"),
        New ComboSymbolItem("I", "#", "iGate"),
        New ComboSymbolItem("1", "#", "Digipeater"),
        New ComboSymbolItem("P", "#", "Digipeater"),
        New ComboSymbolItem("W", "i", "DMR/C4FM/DStar")
    }

    ''' <summary>
    ''' Builds every control in code; values from the service arrive only when Load fires.
    ''' </summary>
    Public Sub New()
        InitializeFormControls()
    End Sub

    ''' <summary>
    ''' Places all controls at fixed pixel positions inside a fixed-size dialog and wires their
    ''' events. Layout is suspended for the whole build so the controls aren't re-laid out after
    ''' each add.
    ''' </summary>
    Private Sub InitializeFormControls()
        SuspendLayout()

        Text = "Packet Filter"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ' The manual start position lets RestoreWindowPlacement put the dialog back where
        ' SaveWindowPlacement last recorded it.
        StartPosition = FormStartPosition.Manual
        ClientSize = New Size(530, 682)
        Font = New Font("Microsoft Sans Serif", 9.0F)

        'Filter Control 
        Dim grpFilterControl As New GroupBox With {
            .Text = "Filter Control",
            .Location = New Point(10, 8),
            .Size = New Size(505, 82)
        }

        chkEnabled = New CheckBox With {
            .Text = "Enable Filter",
            .Location = New Point(12, 26),
            .Size = New Size(150, 22),
            .Font = New Font("Microsoft Sans Serif", 9.0F, FontStyle.Bold)
        }

        ' Include and Exclude sit directly in the group box, so they form one radio set, apart
        ' from the scope pair in pnlApplyTo.
        rbInclude = New RadioButton With {
            .Text = "Include — show only matching",
            .Location = New Point(12, 52),
            .Size = New Size(230, 22),
            .Checked = True
        }

        rbExclude = New RadioButton With {
            .Text = "Exclude — hide matching, show rest",
            .Location = New Point(250, 52),
            .Size = New Size(245, 22)
        }

        ' The panel gives the two scope radio buttons their own container, so checking one doesn't
        ' uncheck Include or Exclude.
        Dim pnlApplyTo As New Panel With {
            .Location = New Point(170, 22),
            .Size = New Size(325, 26)
        }
        Dim lblApplyTo As New Label With {
            .Text = "Apply to:",
            .Location = New Point(0, 5),
            .Size = New Size(60, 18)
        }
        rbScopeMapOnly = New RadioButton With {
            .Text = "Map only",
            .Location = New Point(62, 2),
            .Size = New Size(85, 22),
            .Checked = True
        }
        rbScopeMapAndLastHeard = New RadioButton With {
            .Text = "Map and Last Heard",
            .Location = New Point(150, 2),
            .Size = New Size(170, 22)
        }
        ' The tooltip isn't held in a components container, so it is disposed explicitly when the
        ' form closes.
        Dim lastHeardToolTip As New ToolTip()
        lastHeardToolTip.SetToolTip(rbScopeMapAndLastHeard,
            "Also hide filtered stations in the Last Heard window." & Chr(13) & Chr(10) &
            "A station's Position, Weather and Misc entries are hidden together," & Chr(13) & Chr(10) &
            "based on its latest position report. Packet errors are never hidden.")
        AddHandler FormClosed, Sub() lastHeardToolTip.Dispose()
        pnlApplyTo.Controls.AddRange({lblApplyTo, rbScopeMapOnly, rbScopeMapAndLastHeard})

        grpFilterControl.Controls.AddRange({chkEnabled, pnlApplyTo, rbInclude, rbExclude})

        'Criteria
        Dim grpCriteria As New GroupBox With {
            .Text = "Criteria",
            .Location = New Point(10, 98),
            .Size = New Size(505, 396)
        }


        Dim lblCallsigns As New Label With {
            .Text = "Callsign(s)",
            .Location = New Point(12, 28),
            .Size = New Size(108, 22),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        txtCallsigns = New TextBox With {
            .Location = New Point(125, 25),
            .Size = New Size(364, 24)
        }

        Dim lblGroup As New Label With {
            .Text = "ToCall(s)",
            .Location = New Point(12, 59),
            .Size = New Size(108, 22),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        txtGroup = New TextBox With {
            .Location = New Point(125, 56),
            .Size = New Size(364, 24)
        }

        Dim lblPath As New Label With {
            .Text = "Path keyword(s)",
            .Location = New Point(12, 90),
            .Size = New Size(108, 22),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        txtPath = New TextBox With {
            .Location = New Point(125, 87),
            .Size = New Size(364, 24)
        }

        Dim lblComment As New Label With {
            .Text = "Comment(s)",
            .Location = New Point(12, 121),
            .Size = New Size(108, 22),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        txtComment = New TextBox With {
            .Location = New Point(125, 118),
            .Size = New Size(364, 24)
        }

        Dim lblSymbols As New Label With {
            .Text = "Symbols:",
            .Location = New Point(12, 150),
            .Size = New Size(200, 22),
            .TextAlign = ContentAlignment.MiddleLeft
        }

        ' Owner drawn so the Symbol column can show an icon instead of text; the three Draw
        ' handlers wired below do all the painting.
        lvSymbols = New ListView With {
            .Location = New Point(12, 170),
            .Size = New Size(477, 98),
            .View = View.Details,
            .FullRowSelect = True,
            .GridLines = True,
            .MultiSelect = True,
            .OwnerDraw = True
        }
        ' Column order matters: ReadConfigFromForm and AddSymbolIfNotDuplicate read the table from
        ' column 0 and the code from subitem 1, and LvSymbols_DrawSubItem paints the icon in
        ' column 2. The widths 55 + 55 + 56 + 303 = 469 fit inside the 477-pixel list.
        lvSymbols.Columns.Add("Table", 55)
        lvSymbols.Columns.Add("Code", 55)
        lvSymbols.Columns.Add("Symbol", 56)
        lvSymbols.Columns.Add("Description", 303)

        Dim lblCommon As New Label With {
            .Text = "Common:",
            .Location = New Point(12, 279),
            .Size = New Size(68, 22),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        ' Owner drawn with fixed 24-pixel rows so each entry can show a 20-pixel icon beside its
        ' text; the drop-down list style allows choosing existing items only.
        cmbCommonSymbols = New ComboBox With {
            .Location = New Point(85, 277),
            .Size = New Size(248, 26),
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .DrawMode = DrawMode.OwnerDrawFixed,
            .ItemHeight = 24
        }

        btnAddFromList = New Button With {
            .Text = "Add to filter",
            .Location = New Point(343, 275),
            .Size = New Size(145, 28)
        }

        Dim lblCustom As New Label With {
            .Text = "Custom:",
            .Location = New Point(12, 315),
            .Size = New Size(68, 22),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        ' Single-character boxes preset to "/" and ">", so the preview built on Load shows a
        ' symbol straight away. Their TextChanged handlers are attached later, so setting Text
        ' here builds no preview.
        txtSymbolTable = New TextBox With {
            .Location = New Point(85, 312),
            .Size = New Size(32, 24),
            .MaxLength = 1,
            .Text = "/",
            .TextAlign = HorizontalAlignment.Center
        }
        txtSymbolCode = New TextBox With {
            .Location = New Point(124, 312),
            .Size = New Size(32, 24),
            .MaxLength = 1,
            .Text = ">",
            .TextAlign = HorizontalAlignment.Center
        }
        ' Stretches whatever icon UpdateSymbolPreview supplies to 24 by 24 pixels.
        picSymbolPreview = New PictureBox With {
            .Location = New Point(162, 312),
            .Size = New Size(24, 24),
            .SizeMode = PictureBoxSizeMode.StretchImage,
            .BorderStyle = BorderStyle.FixedSingle
        }
        btnAddCustom = New Button With {
            .Text = "Add custom",
            .Location = New Point(193, 310),
            .Size = New Size(120, 28)
        }

        btnRemoveSymbol = New Button With {
            .Text = "Remove selected",
            .Location = New Point(343, 310),
            .Size = New Size(145, 28)
        }

        Dim lblDesc As New Label With {
            .Text = "Desc.:",
            .Location = New Point(12, 345),
            .Size = New Size(68, 22),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        ' The text here is passed to the custom symbol history by Add custom and cleared after
        ' each add.
        txtCustomDescription = New TextBox With {
            .Location = New Point(85, 342),
            .Size = New Size(257, 24),
            .MaxLength = 40
        }

        Dim lblNote As New Label With {
            .Text = "Blank fields are ignored. Any matching criterion triggers include/exclude (OR logic).",
            .Location = New Point(12, 376),
            .Size = New Size(477, 16),
            .ForeColor = SystemColors.GrayText,
            .Font = New Font("Microsoft Sans Serif", 7.75F)
        }

        grpCriteria.Controls.AddRange({lblCallsigns, txtCallsigns, lblGroup, txtGroup,
            lblPath, txtPath, lblComment, txtComment,
            lblSymbols, lvSymbols,
            lblCommon, cmbCommonSymbols, btnAddFromList,
            lblCustom, txtSymbolTable, txtSymbolCode, picSymbolPreview, btnAddCustom, btnRemoveSymbol,
            lblDesc, txtCustomDescription,
            lblNote})

        'Source – packet sources to filter
        Dim grpSource As New GroupBox With {
            .Text = "Source",
            .Location = New Point(10, 502),
            .Size = New Size(505, 70)
        }

        ' source checkboxes:
        Dim flpSourceChoices = New FlowLayoutPanel With {
            .Location = New Point(8, 24),
            .Size = New Size(490, 26),
            .WrapContents = False,
            .Margin = New Padding(0)
        }

        ' The TNC boxes start checked; UpdateTncSourceChoices later replaces their labels and sets
        ' whether TNC 2 is visible.
        chkSourceTnc1 = New CheckBox With {
            .Text = "TNC 1",
            .AutoSize = True,
            .Margin = New Padding(4, 2, 18, 0),
            .Checked = True
        }

        chkSourceTnc2 = New CheckBox With {
            .Text = "TNC 2",
            .AutoSize = True,
            .Margin = New Padding(4, 2, 18, 0),
            .Checked = True
        }

        chkSourceIS = New CheckBox With {
            .Text = "APRS-IS",
            .AutoSize = True,
            .Margin = New Padding(4, 2, 18, 0),
            .Checked = True
        }

        flpSourceChoices.Controls.AddRange({chkSourceTnc1, chkSourceTnc2, chkSourceIS})

        ' source help
        Dim lblSourceHelp As New Label With {
            .Text = "Unchecked sources are not filtered so are always shown.",
            .Location = New Point(12, 52),
            .Size = New Size(477, 15),
            .ForeColor = SystemColors.GrayText,
            .Font = New Font("Microsoft Sans Serif", 7.75F)
        }

        grpSource.Controls.AddRange({flpSourceChoices, lblSourceHelp})

        'Presets
        Dim grpPresets As New GroupBox With {
            .Text = "Presets",
            .Location = New Point(10, 578),
            .Size = New Size(505, 54)
        }

        Dim lblPreset As New Label With {
            .Text = "Preset:",
            .Location = New Point(12, 24),
            .Size = New Size(48, 22),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        ' Drop-down list only, so presets are chosen from the service's names; new names come from
        ' the Name box.
        cmbPresets = New ComboBox With {
            .Location = New Point(64, 22),
            .Size = New Size(176, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        Dim lblPresetName As New Label With {
            .Text = "Name:",
            .Location = New Point(248, 24),
            .Size = New Size(46, 22),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        txtPresetName = New TextBox With {
            .Location = New Point(298, 22),
            .Size = New Size(100, 24),
            .MaxLength = 60
        }
        ' Save and Delete start disabled: typing a name enables Save, and selecting a preset
        ' enables Delete.
        btnSavePreset = New Button With {
            .Text = "Save",
            .Location = New Point(402, 21),
            .Size = New Size(44, 26),
            .Enabled = False
        }
        btnDeletePreset = New Button With {
            .Text = "Delete",
            .Location = New Point(450, 21),
            .Size = New Size(51, 26),
            .Enabled = False
        }
        grpPresets.Controls.AddRange({lblPreset, cmbPresets, lblPresetName, txtPresetName, btnSavePreset, btnDeletePreset})

        ' ── Dialog buttons ───────────────────────────────────────────────────
        btnApply = New Button With {
            .Text = "Apply",
            .Location = New Point(110, 641),
            .Size = New Size(90, 30)
        }
        btnClearAll = New Button With {
            .Text = "Clear All",
            .Location = New Point(215, 641),
            .Size = New Size(90, 30)
        }
        ' DialogResult Cancel together with CancelButton lets Esc close the dialog, and the Click
        ' handler calls Close as well, so the button closes the form however it was shown.
        btnClose = New Button With {
            .Text = "Close",
            .Location = New Point(320, 641),
            .Size = New Size(90, 30),
            .DialogResult = DialogResult.Cancel
        }
        CancelButton = btnClose

        Controls.AddRange({grpFilterControl, grpCriteria, grpSource, grpPresets, btnApply, btnClearAll, btnClose})

        'Event handlers
        AddHandler btnAddFromList.Click, AddressOf BtnAddFromList_Click
        AddHandler btnAddCustom.Click, AddressOf BtnAddCustom_Click
        AddHandler btnRemoveSymbol.Click, AddressOf BtnRemoveSymbol_Click
        AddHandler btnApply.Click, AddressOf BtnApply_Click
        AddHandler btnClearAll.Click, AddressOf BtnClearAll_Click
        AddHandler btnClose.Click, AddressOf BtnClose_Click
        AddHandler cmbPresets.SelectedIndexChanged, AddressOf CmbPresets_SelectedIndexChanged
        AddHandler txtPresetName.TextChanged, AddressOf TxtPresetName_TextChanged
        AddHandler btnSavePreset.Click, AddressOf BtnSavePreset_Click
        AddHandler btnDeletePreset.Click, AddressOf BtnDeletePreset_Click
        ' The service config is read on Load rather than in the constructor, so the controls
        ' reflect the config as it is when the form is first shown.
        AddHandler Load, AddressOf PacketFilterForm_Load
        AddHandler cmbCommonSymbols.DrawItem, AddressOf CmbCommonSymbols_DrawItem
        ' Both symbol boxes share one handler because the preview needs both characters.
        AddHandler txtSymbolTable.TextChanged, AddressOf TxtSymbol_TextChanged
        AddHandler txtSymbolCode.TextChanged, AddressOf TxtSymbol_TextChanged
        AddHandler lvSymbols.DrawColumnHeader, AddressOf LvSymbols_DrawColumnHeader
        AddHandler lvSymbols.DrawItem, AddressOf LvSymbols_DrawItem
        AddHandler lvSymbols.DrawSubItem, AddressOf LvSymbols_DrawSubItem
        AddHandler lvSymbols.MouseMove, AddressOf LvSymbols_MouseMove
        AddHandler lvSymbols.MouseLeave, AddressOf LvSymbols_MouseLeave

        ' ResumeLayout(False) skips the pending layout, and PerformLayout then runs it once for
        ' the finished control tree.
        ResumeLayout(False)
        PerformLayout()
    End Sub

    'Form load / populate
    Private Sub PacketFilterForm_Load(sender As Object, e As EventArgs)
        ' The form is filled from the live config first; the combos and the preview are built
        ' after that.
        PopulateFormFromConfig(PacketFilterService.Config)
        RefreshCommonSymbolCombo()
        RefreshPresetCombo()
        UpdateSymbolPreview()
    End Sub

    ''' <summary>Populate all form controls from a PacketFilterConfig.</summary>
    Private Sub PopulateFormFromConfig(cfg As PacketFilterConfig)
        ' Also used when a preset is picked, so it must set every control that ReadConfigFromForm
        ' reads.
        chkEnabled.Checked = cfg.Enabled
        rbInclude.Checked = (cfg.Mode = FilterMode.Include)
        rbExclude.Checked = (cfg.Mode = FilterMode.Exclude)
        ' Both scope buttons are set explicitly, so exactly one ends up checked whichever way the
        ' flag goes.
        rbScopeMapOnly.Checked = Not cfg.ApplyToLastHeard
        rbScopeMapAndLastHeard.Checked = cfg.ApplyToLastHeard
        txtCallsigns.Text = cfg.Callsigns
        txtGroup.Text = cfg.Group
        txtPath.Text = cfg.PathKeyword
        txtComment.Text = cfg.CommentKeyword
        chkSourceTnc1.Checked = cfg.IsTnc1Filtered
        chkSourceTnc2.Checked = cfg.IsTnc2Filtered
        ' Mirrors the TNC 2 flag into the field that ReadConfigFromForm falls back to when the TNC
        ' 2 box is hidden.
        _hiddenTnc2Filtered = cfg.IsTnc2Filtered
        chkSourceIS.Checked = cfg.SourceIS
        ' Runs after the checkboxes are set; it changes only their labels and visibility, not
        ' their checked state.
        UpdateTncSourceChoices()
        ' Rebuilds the symbol rows from the config's list, replacing any rows already there.
        RefreshSymbolListView(cfg.Symbols)
    End Sub

    '' TNC labels + TNC 2 choice visibility ''
    Private Sub UpdateTncSourceChoices()
        ' Labels both TNC boxes from their settings and shows TNC 2 only while dual TNC is in use.
        ' Any exception is logged and swallowed, leaving the previous labels and visibility, so a
        ' settings failure can't stop the form loading or activating.
        Try
            chkSourceTnc1.Text = TncSettings.Load(1).ShortNameWithLabel
            chkSourceTnc2.Text = TncSettings.Load(2).ShortNameWithLabel
            chkSourceTnc2.Visible = TncSettings.IsDualTncInUse
        Catch ex As Exception
            functions.Log("PacketFilterForm.UpdateTncSourceChoices: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Re-runs the TNC labelling each time the dialog is activated, so TNC names or dual-TNC use
    ''' changed while another window had focus show up on return.
    ''' </summary>
    Protected Overrides Sub OnActivated(e As EventArgs)
        MyBase.OnActivated(e)
        UpdateTncSourceChoices()
    End Sub

    ''' <summary>Build a PacketFilterConfig from the current form state.</summary>
    Private Function ReadConfigFromForm() As PacketFilterConfig
        ' Text criteria are trimmed, so whitespace-only entries become empty. CustomSymbolHistory
        ' comes from the service's current config, not from the form, so Apply and Save preset
        ' carry the history along unchanged.
        Dim cfg As New PacketFilterConfig With {
            .Enabled = chkEnabled.Checked,
            .Mode = If(rbInclude.Checked, FilterMode.Include, FilterMode.Exclude),
            .Callsigns = txtCallsigns.Text.Trim(),
            .Group = txtGroup.Text.Trim(),
            .PathKeyword = txtPath.Text.Trim(),
            .CommentKeyword = txtComment.Text.Trim(),
            .SourceIS = chkSourceIS.Checked,
            .ApplyToLastHeard = rbScopeMapAndLastHeard.Checked,
            .CustomSymbolHistory = PacketFilterService.Config.CustomSymbolHistory
        }
        ' When dual TNC isn't in use, the TNC 2 box is hidden, so the state kept in
        ' _hiddenTnc2Filtered is used instead; for example, a config with TNC 2 unfiltered stays
        ' unfiltered after Apply on a single-TNC setup.
        cfg.SetTncSources(chkSourceTnc1.Checked, If(TncSettings.IsDualTncInUse, chkSourceTnc2.Checked, _hiddenTnc2Filtered))
        ' Each row becomes a SymbolPair of column 0 (table) and subitem 1 (code), in row order;
        ' the description column isn't written back.
        For Each lvi As ListViewItem In lvSymbols.Items
            cfg.Symbols.Add(New SymbolPair With {.Table = lvi.Text, .Code = lvi.SubItems(1).Text})
        Next
        Return cfg
    End Function

    'Symbol list
    Private Sub RefreshSymbolListView(symbols As List(Of SymbolPair))
        ' Rows are added without the duplicate check that AddSymbolIfNotDuplicate applies, so the
        ' list mirrors the config's list exactly.
        lvSymbols.Items.Clear()
        For Each sp As SymbolPair In symbols
            AddSymbolToListView(sp.Table, sp.Code)
        Next
    End Sub

    Private Sub AddSymbolToListView(table As String, code As String)
        ' The image-list key is the two-digit hex of each character's code: table "/" and code ">"
        ' give 2F and 3E, so the key is "2F3E". Asc raises an error on an empty string, so both
        ' arguments must hold at least one character, and only the first character of each counts.
        Dim key As String = Asc(table).ToString("X2") & Asc(code).ToString("X2")
        ' The icon is cached in the main form's shared image list under that key, so both draw
        ' handlers can find it later; an existing key is reused, not replaced.
        If My.Forms.Main.symbolList.Images.IndexOfKey(key) = -1 Then
            My.Forms.Main.symbolList.Images.Add(key, functions.getIcon(table, code, 90))
        End If
        Dim lvi As New ListViewItem(table)
        lvi.SubItems.Add(code)
        ' The Symbol column's text stays empty because LvSymbols_DrawSubItem paints the icon
        ' there.
        lvi.SubItems.Add("")
        lvi.SubItems.Add(DescriptionForSymbol(table, code))
        ' The Tag carries the image key for the draw handler, so the key need not be rebuilt on
        ' every paint.
        lvi.Tag = key
        lvSymbols.Items.Add(lvi)
    End Sub

    ''' <summary>
    ''' Looks up a label for a table and code pair in the built-in list first, then in the saved
    ''' custom history, and returns an empty string when neither has the pair. The first match wins,
    ''' so a built-in description hides any custom one for the same pair.
    ''' </summary>
    Private Function DescriptionForSymbol(table As String, code As String) As String
        For Each item As ComboSymbolItem In _commonSymbols
            If item.Table = table AndAlso item.Code = code Then
                Return item.Description
            End If
        Next
        For Each sp As SymbolPair In PacketFilterService.Config.CustomSymbolHistory
            If sp.Table = table AndAlso sp.Code = code Then
                Return sp.Description
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Rebuilds the combo with built-in symbols first, then each custom history entry wrapped as a
    ''' ComboSymbolItem. The selection resets to the first item, which the non-empty built-in list
    ''' always supplies.
    ''' </summary>
    Private Sub RefreshCommonSymbolCombo()
        cmbCommonSymbols.Items.Clear()
        For Each item As ComboSymbolItem In _commonSymbols
            cmbCommonSymbols.Items.Add(item)
        Next
        For Each sp As SymbolPair In PacketFilterService.Config.CustomSymbolHistory
            cmbCommonSymbols.Items.Add(New ComboSymbolItem(sp.Table, sp.Code, sp.Description))
        Next
        If cmbCommonSymbols.Items.Count > 0 Then
            cmbCommonSymbols.SelectedIndex = 0
        End If
    End Sub

    'Symbol list drawing
    Private Sub LvSymbols_MouseMove(sender As Object, e As MouseEventArgs)
        ' Tracks the row under the pointer and repaints only when that row changes, so moving
        ' within one row doesn't repaint the list on every mouse event.
        Dim hit As ListViewHitTestInfo = lvSymbols.HitTest(e.X, e.Y)
        Dim hoverIndex As Integer = If(hit.Item IsNot Nothing, hit.Item.Index, -1)
        If hoverIndex <> _lvLastHoverIndex Then
            _lvLastHoverIndex = hoverIndex
            lvSymbols.Invalidate()
        End If
    End Sub

    Private Sub LvSymbols_MouseLeave(sender As Object, e As EventArgs)
        ' Leaving the list clears the hover row with one repaint, which is skipped when no row was
        ' set.
        If _lvLastHoverIndex <> -1 Then
            _lvLastHoverIndex = -1
            lvSymbols.Invalidate()
        End If
    End Sub

    Private Sub LvSymbols_DrawColumnHeader(sender As Object, e As DrawListViewColumnHeaderEventArgs)
        ' Headers keep the standard look; only rows and cells are custom painted.
        e.DrawDefault = True
    End Sub

    ''' <summary>
    ''' Selected rows use the highlight colours while the list has focus and the plain control
    ''' colours otherwise, so a selection stays visible, though muted, after focus moves to a button
    ''' such as Remove selected.
    ''' </summary>
    Private Sub LvSymbols_DrawItem(sender As Object, e As DrawListViewItemEventArgs)
        If e.Item.Selected Then
            e.Graphics.FillRectangle(If(lvSymbols.Focused, SystemBrushes.Highlight, SystemBrushes.Control), e.Bounds)
            Using textBrush As New SolidBrush(If(lvSymbols.Focused, SystemColors.HighlightText, SystemColors.ControlText))
                DrawLvCellText(e.Graphics, e.Item.Text, lvSymbols.Font, textBrush, e.Bounds)
            End Using
        Else
            e.DrawBackground()
            Using textBrush As New SolidBrush(e.Item.ForeColor)
                DrawLvCellText(e.Graphics, e.Item.Text, lvSymbols.Font, textBrush, e.Bounds)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Draws one line of cell text, centred vertically with a 3-pixel left inset, with no wrapping
    ''' and an ellipsis when the text doesn't fit.
    ''' </summary>
    Private Shared Sub DrawLvCellText(g As Graphics, text As String, font As Font, brush As Brush, bounds As Rectangle)
        Using sf As New StringFormat With {
            .LineAlignment = StringAlignment.Center,
            .Trimming = StringTrimming.EllipsisCharacter,
            .FormatFlags = StringFormatFlags.NoWrap
        }
            g.DrawString(text, font, brush, New RectangleF(bounds.X + 3, bounds.Y, bounds.Width - 3, bounds.Height), sf)
        End Using
    End Sub

    Private Sub LvSymbols_DrawSubItem(sender As Object, e As DrawListViewSubItemEventArgs)
        ' Column 2 holds no text: it gets the selected or normal background, then the 20-pixel
        ' icon centred in the cell. In the 56-pixel Symbol column, the icon starts 18 pixels in,
        ' from (56 - 20) \ 2.
        If e.ColumnIndex = 2 Then
            If e.Item.Selected Then
                e.Graphics.FillRectangle(If(lvSymbols.Focused, SystemBrushes.Highlight, SystemBrushes.Control), e.Bounds)
            Else
                e.DrawBackground()
            End If
            Dim key As String = TryCast(e.Item.Tag, String)
            ' If the tag is missing or its key isn't in the shared image list, the cell is left
            ' with just its background.
            If key IsNot Nothing Then
                Dim imageIndex As Integer = My.Forms.Main.symbolList.Images.IndexOfKey(key)
                If imageIndex >= 0 Then
                    Dim x As Integer = e.Bounds.X + (e.Bounds.Width - 20) \ 2
                    Dim y As Integer = e.Bounds.Y + (e.Bounds.Height - 20) \ 2
                    e.Graphics.DrawImage(My.Forms.Main.symbolList.Images(imageIndex), x, y, 20, 20)
                    Return
                End If
            End If
        ElseIf e.Item.Selected Then
            ' Other columns follow the same selected and unselected colour rule as
            ' LvSymbols_DrawItem.
            e.Graphics.FillRectangle(If(lvSymbols.Focused, SystemBrushes.Highlight, SystemBrushes.Control), e.Bounds)
            Using textBrush As New SolidBrush(If(lvSymbols.Focused, SystemColors.HighlightText, SystemColors.ControlText))
                DrawLvCellText(e.Graphics, e.SubItem.Text, lvSymbols.Font, textBrush, e.Bounds)
            End Using
        Else
            e.DrawBackground()
            Using textBrush As New SolidBrush(e.SubItem.ForeColor)
                DrawLvCellText(e.Graphics, e.SubItem.Text, lvSymbols.Font, textBrush, e.Bounds)
            End Using
        End If
    End Sub

    'Common symbol combo drawing
    Private Sub CmbCommonSymbols_DrawItem(sender As Object, e As DrawItemEventArgs)
        ' Index is -1 when there is no item to draw, and then nothing is painted.
        If e.Index >= 0 Then
            e.DrawBackground()
            Dim item As ComboSymbolItem = CType(cmbCommonSymbols.Items(e.Index), ComboSymbolItem)
            ' Uses the same hex key scheme as AddSymbolToListView, so icons cached there are
            ' reused here.
            Dim key As String = Asc(item.Table).ToString("X2") & Asc(item.Code).ToString("X2")
            ' The icon takes a 20-pixel square 2 pixels in and centred vertically; with the
            ' 24-pixel ItemHeight, it sits 2 pixels down. The text starts 26 pixels in, past the
            ' icon and a 6-pixel gap.
            Dim iconRect As New Rectangle(e.Bounds.X + 2, e.Bounds.Y + (e.Bounds.Height - 20) \ 2, 20, 20)
            Dim textRect As New Rectangle(e.Bounds.X + 20 + 6, e.Bounds.Y, e.Bounds.Width - 20 - 6, e.Bounds.Height)
            Dim imageIndex As Integer = My.Forms.Main.symbolList.Images.IndexOfKey(key)
            Dim textColor As Color
            If imageIndex >= 0 Then
                e.Graphics.DrawImage(My.Forms.Main.symbolList.Images(imageIndex), iconRect)
            Else
                ' A symbol not yet in the shared list gets a temporary icon that is disposed after
                ' drawing and rebuilt on each repaint, not cached.
                Using icon As Bitmap = functions.getIcon(item.Table, item.Code, 90)
                    e.Graphics.DrawImage(icon, iconRect)
                End Using
            End If
            ' Selected entries use the highlight text colour to contrast with the selection
            ' background that DrawBackground paints.
            textColor = If((e.State And DrawItemState.Selected) <> 0, SystemColors.HighlightText, e.ForeColor)
            Using textBrush As New SolidBrush(textColor)
                Using sf As New StringFormat With {
                    .LineAlignment = StringAlignment.Center,
                    .Trimming = StringTrimming.EllipsisCharacter
                }
                    e.Graphics.DrawString(item.ToString(), e.Font, textBrush, textRect, sf)
                End Using
            End Using
            e.DrawFocusRectangle()
        End If
    End Sub

    'Custom symbol preview
    Private Sub TxtSymbol_TextChanged(sender As Object, e As EventArgs)
        UpdateSymbolPreview()
    End Sub

    ''' <summary>
    ''' Shows the icon for the two custom boxes only when each holds exactly one character;
    ''' otherwise the preview is cleared. The old image is disposed only after the new one is
    ''' assigned, so the picture box never holds a disposed image. The text isn't trimmed here, so a
    ''' single space still counts as one character.
    ''' </summary>
    Private Sub UpdateSymbolPreview()
        Dim table As String = txtSymbolTable.Text
        Dim code As String = txtSymbolCode.Text
        Dim oldImage As Image = picSymbolPreview.Image
        picSymbolPreview.Image = If(table.Length = 1 AndAlso code.Length = 1, functions.getIcon(table, code, 90), Nothing)
        oldImage?.Dispose()
    End Sub

    'Symbol buttons
    Private Sub BtnAddFromList_Click(sender As Object, e As EventArgs)
        ' SelectedItem is Nothing only when no entry is chosen; built-in and history entries both
        ' go through the duplicate check.
        If cmbCommonSymbols.SelectedItem IsNot Nothing Then
            Dim item As ComboSymbolItem = CType(cmbCommonSymbols.SelectedItem, ComboSymbolItem)
            AddSymbolIfNotDuplicate(item.Table, item.Code)
        End If
    End Sub

    Private Sub BtnAddCustom_Click(sender As Object, e As EventArgs)
        ' Both values are trimmed before validation, so a blank box or one holding only a space
        ' fails, and the message stops the add.
        Dim table As String = txtSymbolTable.Text.Trim()
        Dim code As String = txtSymbolCode.Text.Trim()
        If table.Length <> 1 OrElse code.Length <> 1 Then
            MessageBox.Show("Symbol table and code must each be a single character." & Chr(13) & Chr(10) &
                "Examples: table = /   code = >", "Invalid Symbol", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        Dim description As String = txtCustomDescription.Text.Trim()
        ' Built-in pairs are never written to the history, which keeps them from showing twice in
        ' the combo.
        Dim isCommon As Boolean = False
        For Each item As ComboSymbolItem In _commonSymbols
            If item.Table = table AndAlso item.Code = code Then
                isCommon = True
                Exit For
            End If
        Next
        If Not isCommon Then
            ' Only pairs not in the built-in list reach the history, and the combo is rebuilt at
            ' once so the new pair can be picked; the rebuild moves the combo selection back to
            ' the first item.
            PacketFilterService.AddToCustomSymbolHistory(table, code, description)
            RefreshCommonSymbolCombo()
        End If
        ' The pair is added to the filter list even when it was already in the history; only the
        ' list itself is checked for duplicates.
        AddSymbolIfNotDuplicate(table, code)
        ' The description box is cleared after each add, while the table and code boxes keep their
        ' values.
        txtCustomDescription.Text = ""
    End Sub

    ''' <summary>
    ''' Compares columns 0 and 1 of every row and returns quietly on a match, so pressing Add twice
    ''' leaves a single row.
    ''' </summary>
    Private Sub AddSymbolIfNotDuplicate(table As String, code As String)
        For Each lvi As ListViewItem In lvSymbols.Items
            If lvi.Text = table AndAlso lvi.SubItems(1).Text = code Then
                Return
            End If
        Next
        AddSymbolToListView(table, code)
    End Sub

    Private Sub BtnRemoveSymbol_Click(sender As Object, e As EventArgs)
        ' Selected rows are copied first because removing them while enumerating SelectedItems
        ' would change the collection being enumerated. With no selection, nothing happens.
        Dim toRemove As New List(Of ListViewItem)
        For Each lvi As ListViewItem In lvSymbols.SelectedItems
            toRemove.Add(lvi)
        Next
        For Each lvi As ListViewItem In toRemove
            lvSymbols.Items.Remove(lvi)
        Next
    End Sub

    'Dialog buttons
    Private Sub BtnApply_Click(sender As Object, e As EventArgs)
        ApplyFilter()
    End Sub

    Private Sub BtnClearAll_Click(sender As Object, e As EventArgs)
        ' Resets the controls to the constructor's defaults; nothing is saved or applied until
        ' Apply or Save is pressed, and presets and the custom symbol history are left untouched.
        chkEnabled.Checked = False
        rbInclude.Checked = True
        rbScopeMapOnly.Checked = True
        txtCallsigns.Text = ""
        txtGroup.Text = ""
        txtPath.Text = ""
        txtComment.Text = ""
        lvSymbols.Items.Clear()
        chkSourceTnc1.Checked = True
        chkSourceTnc2.Checked = True
        ' The hidden TNC 2 state is reset too, so a single-TNC setup also returns to filtered.
        _hiddenTnc2Filtered = True
        chkSourceIS.Checked = True
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs)
        Close()
    End Sub

    Private Sub ApplyFilter()
        ' The new config replaces the service's before Save runs and before the main form
        ' re-sweeps its stations and updates its filter status label, so both of those see the
        ' edited settings. The dialog stays open after applying.
        PacketFilterService.Config = ReadConfigFromForm()
        PacketFilterService.Save()
        My.Forms.Main.SweepStationsForFilter()
        My.Forms.Main.UpdateFilterStatusLabel()
    End Sub

    'Presets
    Private Sub RefreshPresetCombo()
        ' Remembers the selected preset name, rebuilds the list from the service and reselects
        ' that name; when the name no longer exists, FindStringExact gives -1, which clears the
        ' selection and disables Delete. Setting SelectedIndex raises
        ' CmbPresets_SelectedIndexChanged when the index changes, and that handler reloads the
        ' preset into the form.
        Dim selectedName As String = If(cmbPresets.SelectedItem IsNot Nothing, cmbPresets.SelectedItem.ToString(), String.Empty)
        cmbPresets.Items.Clear()
        Dim selectedIndex As Integer
        For Each presetName As String In PacketFilterService.GetPresetNames()
            cmbPresets.Items.Add(presetName)
        Next
        selectedIndex = cmbPresets.FindStringExact(selectedName)
        cmbPresets.SelectedIndex = selectedIndex
        btnDeletePreset.Enabled = cmbPresets.SelectedIndex >= 0
    End Sub

    Private Sub CmbPresets_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim presetName As String = If(cmbPresets.SelectedItem IsNot Nothing, cmbPresets.SelectedItem.ToString(), String.Empty)
        ' An empty name means the selection was cleared, so only Delete is disabled and the form
        ' keeps its contents.
        If String.IsNullOrEmpty(presetName) Then
            btnDeletePreset.Enabled = False
            Return
        End If
        btnDeletePreset.Enabled = True
        ' Picking a preset copies its name into the name box, which enables Save, so Save reuses
        ' that name.
        txtPresetName.Text = presetName
        Dim cfg As PacketFilterConfig = PacketFilterService.GetPresetConfig(presetName)
        If cfg IsNot Nothing Then
            ' Loads the preset into the controls right away, replacing unsaved edits; it takes
            ' effect only when Apply is pressed. A preset the service can't return leaves the form
            ' as it was.
            PopulateFormFromConfig(cfg)
        End If
    End Sub

    Private Sub TxtPresetName_TextChanged(sender As Object, e As EventArgs)
        ' A whitespace-only name keeps Save disabled, matching the trim in BtnSavePreset_Click.
        btnSavePreset.Enabled = txtPresetName.Text.Trim().Length > 0
    End Sub

    Private Sub BtnSavePreset_Click(sender As Object, e As EventArgs)
        Dim presetName As String = txtPresetName.Text.Trim()
        If Not String.IsNullOrEmpty(presetName) Then
            ' Saves what the form currently shows, which need not be the applied config.
            PacketFilterService.SavePreset(presetName, ReadConfigFromForm())
            RefreshPresetCombo()
            ' After the rebuild, the saved name is selected, which reloads it through
            ' CmbPresets_SelectedIndexChanged, so the form ends up showing the preset just saved.
            Dim presetIndex As Integer = cmbPresets.FindStringExact(presetName)
            If presetIndex >= 0 Then
                cmbPresets.SelectedIndex = presetIndex
            End If
        End If
    End Sub

    Private Sub BtnDeletePreset_Click(sender As Object, e As EventArgs)
        If cmbPresets.SelectedItem IsNot Nothing Then
            Dim presetName As String = cmbPresets.SelectedItem.ToString()
            ' Deletes only after a Yes answer. Clearing the name box disables Save, and the
            ' rebuild finds no entry for the deleted name, so the selection clears and Delete is
            ' disabled again.
            If MessageBox.Show("Delete preset """ & presetName & """?", "Delete Preset", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                PacketFilterService.DeletePreset(presetName)
                txtPresetName.Text = ""
                RefreshPresetCombo()
            End If
        End If
    End Sub

    'Window placement
    Friend Sub RestoreWindowPlacement()
        ' Passes the saved location setting to the shared helper; this relies on the Manual start
        ' position set in InitializeFormControls.
        WindowPlacementHelpers.TryRestoreWindowPlacement(Me, My.Settings.packetFilterWindowLocation, Nothing)
    End Sub

    Friend Sub SaveWindowPlacement()
        Try
            ' Only a normal window's location is stored, so a minimized or maximized position
            ' doesn't overwrite the last usable one. Failures are logged, not raised, so closing
            ' isn't blocked.
            If WindowState = FormWindowState.Normal Then
                My.Settings.packetFilterWindowLocation = Location
            End If
        Catch ex As Exception
            functions.Log("PacketFilterForm.SaveWindowPlacement: " & ex.Message)
        End Try
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Placement is saved before the base class raises FormClosing, so it is stored even if a
        ' handler later cancels the close.
        SaveWindowPlacement()
        MyBase.OnFormClosing(e)
    End Sub

End Class
