''' <summary>
''' Derived weather values computed from raw observations (temperature,
''' relative humidity, wind speed). Both formulas are the published
''' standards – no external dependencies, no I/O.
'''
''' Dew point uses the Magnus formula.
''' Feels-like uses the NWS wind chill (cold, low wind) and heat index
''' ("Rothfusz regression", warm, humid) formulas, falling back to the
''' actual temperature when neither regime applies.
''' </summary>
Friend NotInheritable Class WeatherCalculations

    ''' <summary>
    ''' The private constructor means no instances can be created, so callers use the Shared
    ''' functions directly.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The wind chill limits are strict on wind (above 3 mph) and inclusive on temperature (at
    ''' or below 50 °F).
    ''' </summary>
    Private Const WindChillMaximumF As Double = 50.0
    Private Const WindChillMinimumMph As Double = 3.0
    ''' <summary>
    ''' The heat index limits are both inclusive. They cannot overlap with the wind chill range.
    ''' </summary>
    Private Const HeatIndexMinimumF As Double = 80.0
    Private Const HeatIndexMinimumHumidity As Double = 40.0

#Region "Dew point"

    ''' <summary>
    ''' These Magnus constants work in degrees Celsius, which is why DewPointF converts before
    ''' applying them.
    ''' </summary>
    Private Const MagnusA As Double = 17.62
    Private Const MagnusB As Double = 243.12

    ''' <summary>
    ''' Dew point in °F via the Magnus formula. Returns Nothing when the
    ''' inputs cannot produce a meaningful result (missing temperature or
    ''' humidity, non-positive humidity where the logarithm would blow up).
    ''' </summary>
    Friend Shared Function DewPointF(temperatureF As Double?, humidityPercent As Double?) As Double?
        ' Humidity of zero or below is rejected because Math.Log would otherwise return
        ' negative infinity or NaN.
        If Not temperatureF.HasValue OrElse Not humidityPercent.HasValue OrElse humidityPercent.Value <= 0 Then
            Return Nothing
        End If

        Dim temperatureC As Double = (temperatureF.Value - 32.0) * 5.0 / 9.0
        ' Humidity above 100 is clamped to 100, so the log term is never positive. For 68 °F
        ' (20 °C) at 50%, ln(0.5) = -0.6931 plus 17.62×20/263.12 = 1.3393 gives 0.6462.
        Dim gammaTerm As Double = Math.Log(Math.Min(100.0, humidityPercent.Value) / 100.0) + (MagnusA * temperatureC / (MagnusB + temperatureC))
        ' Continuing that example, 243.12×0.6462 / (17.62−0.6462) ≈ 9.26 °C, which is returned
        ' as about 48.7 °F.
        Dim dewPointC As Double = (MagnusB * gammaTerm) / (MagnusA - gammaTerm)
        Return dewPointC * 9.0 / 5.0 + 32.0
    End Function

#End Region

#Region "Feels like"

    ''' <summary>
    ''' Apparent temperature in °F. Wind chill applies at or below the standard
    ''' 50 °F threshold (with measurable wind), heat index at or above 80 °F with
    ''' notable humidity, otherwise the actual temperature is returned.
    ''' NWS wind chill: 35.74 + 0.6215 T − 35.75 V^0.16 + 0.4275 T V^0.16
    ''' NWS heat index (Rothfusz regression):
    '''   HI = −42.379 + 2.04901523 T + 10.14333127 R − 0.22475541 T R
    '''        − 0.00683783 T² − 0.05481717 R² + 0.00122874 T² R + 0.00085282 T R²
    '''        − 1.99e-6 T² R²
    ''' </summary>
    Friend Shared Function FeelsLikeF(temperatureF As Double?, humidityPercent As Double?, windMph As Double?) As Double?
        ' A missing temperature gives no value. Missing humidity or wind only skips the regime
        ' that needs it.
        If Not temperatureF.HasValue Then
            Return Nothing
        End If

        Dim temperatureValue As Double = temperatureF.Value

        ' Wind chill is tested first. For 30 °F and 10 mph, 10^0.16 ≈ 1.445, so the result is
        ' 35.74 + 18.65 − 51.67 + 18.54 ≈ 21.2 °F.
        If temperatureValue <= WindChillMaximumF AndAlso windMph.HasValue AndAlso windMph.Value > WindChillMinimumMph Then
            Dim windFactor As Double = Math.Pow(windMph.Value, 0.16)
            Return 35.74 + 0.6215 * temperatureValue - 35.75 * windFactor + 0.4275 * temperatureValue * windFactor
        End If

        If temperatureValue >= HeatIndexMinimumF AndAlso humidityPercent.HasValue AndAlso humidityPercent.Value >= HeatIndexMinimumHumidity Then
            Dim relativeHumidity As Double = humidityPercent.Value
            ' Humidity is used here as given, without the 100 cap applied in DewPointF.
            Return -42.379 + 2.04901523 * temperatureValue + 10.14333127 * relativeHumidity -
                   0.22475541 * temperatureValue * relativeHumidity - 0.00683783 * temperatureValue * temperatureValue -
                   0.05481717 * relativeHumidity * relativeHumidity + 0.00122874 * temperatureValue * temperatureValue * relativeHumidity +
                   0.00085282 * temperatureValue * relativeHumidity * relativeHumidity - 0.00000199 * temperatureValue * temperatureValue * relativeHumidity * relativeHumidity
        End If

        ' Temperatures between 50 and 80 °F, and cases where a regime's wind or humidity is
        ' missing or too low, return the actual temperature unchanged.
        Return temperatureValue
    End Function

#End Region

End Class
