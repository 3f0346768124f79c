Imports System.Globalization

''' <summary>
''' Decodes the area object extension used to describe circles, lines, ellipses, triangles and boxes in
''' Object reports.
''' </summary>
Friend NotInheritable Class AprsAreaObject

    Friend Const SymbolTable As String = "\"
    Friend Const SymbolCode As String = "l"

    ''' <summary>
    ''' The extension has seven characters: a shape digit, a two-digit north-south length, a slash,
    ''' a color digit and a two-digit east-west length, as the checks in TryDescribe require.
    ''' </summary>
    Private Const DescriptorLength As Integer = 7

    ''' <summary>
    ''' Indexed directly by the shape digit; its ten names cover every digit from 0 to 9, so that
    ''' lookup stays in range.
    ''' </summary>
    Private Shared ReadOnly ShapeNames As String() = {"open circle", "line (down and right)",
        "open ellipse", "open triangle", "open box", "filled circle", "line (down and left)",
        "filled ellipse", "filled triangle", "filled box"}

    ''' <summary>
    ''' There are only eight colors, so color digits 8 and 9 add no color to the description.
    ''' </summary>
    Private Shared ReadOnly ColorNames As String() = {"black", "blue", "green", "cyan", "red",
        "violet", "yellow", "gray"}

    ' Each two-digit length is squared and divided by this value to give an offset in degrees.
    Private Const OffsetDivisor As Double = 1500.0

    ''' <summary>
    ''' Convert the degree offsets to miles; the east-west figure is further scaled by the cosine of
    ''' the latitude.
    ''' </summary>
    Private Const MilesPerDegreeLatitude As Double = 69.05
    Private Const MilesPerDegreeLongitudeAtEquator As Double = 69.17

    Private Const CircleTypeOpen As Integer = 0
    Private Const CircleTypeFilled As Integer = 5

    ''' <summary>
    ''' Prevent instantiation as a standalone object.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The number of characters at the start of an information field that are likely to be an area
    ''' object extension.
    ''' </summary>
    Friend Shared ReadOnly Property Length As Integer
        Get
            Return DescriptorLength
        End Get
    End Property

    ''' <summary>
    ''' Attempts to describe the given extension as an area object. Returns True if the extension matched
    ''' the pattern of an area object extension, in which case the description is held in
    ''' <paramref name="description"/>. The latitude is used to scale the east-west length.
    ''' </summary>
    Friend Shared Function TryDescribe(extension As String, latitude As Double, ByRef description As String) As Boolean
        ' Set first so that the description is empty whenever False is returned.
        description = ""

        If extension Is Nothing OrElse extension.Length < DescriptorLength OrElse extension(3) <> "/"c Then Return False

        ' The digits must be present: the shape type, the color code and the two-digit lengths.
        For Each digitIndex As Integer In {0, 1, 2, 4, 5, 6}
            If extension(digitIndex) < "0"c OrElse extension(digitIndex) > "9"c Then Return False
        Next

        Dim shapeType As Integer = AscW(extension(0)) - AscW("0"c)
        Dim northSouthLength As Integer = Integer.Parse(extension.Substring(1, 2), CultureInfo.InvariantCulture)
        Dim colorCode As Integer = AscW(extension(4)) - AscW("0"c)
        Dim eastWestLength As Integer = Integer.Parse(extension.Substring(5, 2), CultureInfo.InvariantCulture)

        ' Example: "512/310" gives 12 × 12 / 1500 = 0.096 degrees, times 69.05 = 6.63 miles,
        ' described as "Area: filled circle, radius 6.6 mi, cyan".
        Dim northSouthMiles As Double = northSouthLength * northSouthLength / OffsetDivisor * MilesPerDegreeLatitude
        ' The latitude in degrees is converted to radians for the cosine; a length of 10 at
        ' latitude 60 gives 100 / 1500 × 69.17 × 0.5, about 2.3 miles.
        Dim eastWestMiles As Double = eastWestLength * eastWestLength / OffsetDivisor * MilesPerDegreeLongitudeAtEquator * Math.Cos(latitude * Math.PI / 180.0)

        description = "Area: " & ShapeNames(shapeType)

        ' Circles report only the north-south length, as a radius; the east-west length is worked
        ' out but not shown.
        If shapeType = CircleTypeOpen OrElse shapeType = CircleTypeFilled Then
            description &= ", radius " & FormatMiles(northSouthMiles)
        Else
            description &= ", " & FormatMiles(northSouthMiles) & " north-south, " & FormatMiles(eastWestMiles) & " east-west"
        End If

        If colorCode < ColorNames.Length Then description &= ", " & ColorNames(colorCode)

        Return True
    End Function

    Private Shared Function FormatMiles(miles As Double) As String
        ' At most one decimal place is kept, so 6.6288 becomes "6.6 mi" and 4.0 becomes "4 mi".
        Return miles.ToString("0.#", CultureInfo.InvariantCulture) & " mi"
    End Function

End Class
