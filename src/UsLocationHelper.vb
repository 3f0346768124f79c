''' <summary>
''' Tells whether a point lies in the United States, to gate the US-only feeds (NWS radar and
''' warnings, wildfires) and the ADS-B region pack. It uses rough boxes, so strips of the
''' neighbouring countries close to the border count as inside.
''' </summary>
Friend NotInheritable Class UsLocationHelper
    ''' <summary>South, north, west and east edge of each box, in degrees.</summary>
    Private Shared ReadOnly Boxes As Double(,) = {
        {24.3, 49.5, -125.0, -66.8},     ' contiguous states
        {51.0, 71.6, -180.0, -129.9},    ' Alaska
        {51.0, 55.0, 172.0, 180.0},      ' the Aleutians west of the 180th meridian
        {18.5, 28.5, -178.5, -154.5},    ' Hawaii
        {17.6, 18.6, -68.0, -64.5},      ' Puerto Rico and the US Virgin Islands
        {13.2, 20.6, 144.6, 146.1},      ' Guam and the Northern Mariana Islands
        {-14.6, -10.9, -171.2, -168.1}}  ' American Samoa

    Private Sub New()
    End Sub

    Friend Shared Function IsInUnitedStates(latitude As Double, longitude As Double) As Boolean
        For box As Integer = 0 To Boxes.GetUpperBound(0)
            If latitude >= Boxes(box, 0) AndAlso latitude <= Boxes(box, 1) AndAlso
               longitude >= Boxes(box, 2) AndAlso longitude <= Boxes(box, 3) Then Return True
        Next
        Return False
    End Function
End Class
