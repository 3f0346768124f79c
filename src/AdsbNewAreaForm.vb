''' <summary>
''' A dialog, built in code, that asks for a name and a radius. Callers read AreaName and
''' RadiusNauticalMiles after it closes with OK.
''' </summary>
Public Class AdsbNewAreaForm
    Private Const KilometersPerNauticalMile As Double = 1.852
    Private Const MilesPerNauticalMile As Double = 1.15078

    Public ReadOnly Property AreaName As String
        Get
            ' Trimmed, so surrounding spaces never reach the name.
            Return _nameTextBox.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property RadiusNauticalMiles As Double
        Get
            ' Stays within 1..250 because of the Minimum and Maximum set in the constructor.
            Return CDbl(_radiusUpDown.Value)
        End Get
    End Property

    Public Sub New(ByVal title As String, ByVal introText As String, ByVal defaultName As String,
                   ByVal defaultRadiusNauticalMiles As Double)
        Text = title
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(520, 206)

        Controls.Add(New Label() With {
            .Text = introText,
            .Location = New Point(16, 14),
            .Size = New Size(488, 52),
            .ForeColor = Color.DimGray
        })

        Controls.Add(New Label() With {.Text = "Name:", .AutoSize = True, .Location = New Point(16, 82)})
        _nameTextBox.Location = New Point(130, 78)
        _nameTextBox.Width = 374
        _nameTextBox.Text = defaultName
        Controls.Add(_nameTextBox)

        Controls.Add(New Label() With {.Text = "Radius:", .AutoSize = True, .Location = New Point(16, 118)})
        ' The limits must be set before Value, because assigning a Value outside the default
        ' 0..100 range throws.
        _radiusUpDown.Minimum = 1D
        _radiusUpDown.Maximum = CDec(AdsbArea.MaxRadiusNauticalMiles)
        _radiusUpDown.DecimalPlaces = 0
        _radiusUpDown.Width = 80
        _radiusUpDown.Location = New Point(130, 114)
        ' The default is rounded and then clamped to the limits, so 0.4 becomes 1 and 300 becomes
        ' 250.
        _radiusUpDown.Value = Math.Min(_radiusUpDown.Maximum, Math.Max(_radiusUpDown.Minimum, CDec(Math.Round(defaultRadiusNauticalMiles))))
        AddHandler _radiusUpDown.ValueChanged, AddressOf OnRadiusChanged
        Controls.Add(_radiusUpDown)
        Controls.Add(New Label() With {.Text = "nautical miles", .AutoSize = True, .Location = New Point(218, 118)})

        _equivalentLabel.AutoSize = True
        _equivalentLabel.ForeColor = Color.DimGray
        _equivalentLabel.Location = New Point(130, 144)
        Controls.Add(_equivalentLabel)

        Dim okButton As New Button() With {.Text = "OK", .Size = New Size(90, 30), .Location = New Point(318, 166)}
        AddHandler okButton.Click, AddressOf OnOkClick
        Controls.Add(okButton)

        ' This button's DialogResult closes the dialog with Cancel, on a click or on Escape
        ' through CancelButton, without needing a handler.
        Dim dismissButton As New Button() With {.Text = "Cancel", .Size = New Size(90, 30), .Location = New Point(414, 166),
                                                .DialogResult = DialogResult.Cancel}
        Controls.Add(dismissButton)

        ' Enter runs OnOkClick through AcceptButton, so the empty-name check also applies to
        ' Enter.
        AcceptButton = okButton
        CancelButton = dismissButton
        ' Fills the conversion label for the starting value, because the ValueChanged handler was
        ' attached after Value was set.
        OnRadiusChanged(Nothing, EventArgs.Empty)
    End Sub

    Private Sub OnRadiusChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim radius As Double = CDbl(_radiusUpDown.Value)
        ' For example, 25 nm shows "about 46 km, or 29 miles (1 to 250 nautical miles)", from 46.3
        ' and 28.77 rounded by the "0" format.
        _equivalentLabel.Text = "about " & (radius * KilometersPerNauticalMile).ToString("0") & " km, or " &
                                (radius * MilesPerNauticalMile).ToString("0") &
                                " miles (" & AdsbArea.MinRadiusNauticalMiles.ToString("0") & " to " &
                                AdsbArea.MaxRadiusNauticalMiles.ToString("0") & " nautical miles)"
    End Sub

    Private Sub OnOkClick(ByVal sender As Object, ByVal e As EventArgs)
        ' Names made only of whitespace are rejected too, in line with the trim in AreaName. The
        ' dialog stays open with focus back on the name box.
        If String.IsNullOrWhiteSpace(_nameTextBox.Text) Then
            MessageBox.Show(Me, "Please give the area a name.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            _nameTextBox.Focus()
            Return
        End If

        ' This is reached only with a non-blank name, so an OK result always comes with a usable
        ' AreaName.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
