''' <summary>
''' Asks for the altitude of a position set by hand ("Set As My Position"). The value is shown
''' in metres or feet as the map units are, and always handed back in feet.
''' </summary>
Public Class AltitudeInputForm
    Private ReadOnly _isMetric As Boolean
    Private ReadOnly _initialFeet As Double
    Private ReadOnly _initialShown As Decimal

    Public Sub New(altitudeFeet As Double, isMetric As Boolean)
        InitializeComponent()
        _isMetric = isMetric
        _initialFeet = altitudeFeet
        UnitLabel.Text = If(isMetric, "m", "ft")
        Dim shown As Decimal = CDec(Math.Round(If(isMetric, convertFeetToMeters(altitudeFeet), altitudeFeet)))
        AltitudeUpDown.Value = Math.Min(AltitudeUpDown.Maximum, Math.Max(AltitudeUpDown.Minimum, shown))
        _initialShown = AltitudeUpDown.Value
    End Sub

    ''' <summary>
    ''' The altitude in feet. An unchanged value gives back the altitude passed in, so rounding
    ''' to whole metres never moves it.
    ''' </summary>
    Public ReadOnly Property AltitudeFeet As Double
        Get
            If AltitudeUpDown.Value = _initialShown Then Return _initialFeet
            Dim value As Double = CDbl(AltitudeUpDown.Value)
            Return If(_isMetric, value / convertFeetToMeters(1), value)
        End Get
    End Property
End Class
