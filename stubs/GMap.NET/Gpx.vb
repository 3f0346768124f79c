' Stand-in for GMap.NET, written for PinPoint from the calls the program makes: the GPX document
' that GMaps.DeserializeGPX returns (waypoints, routes, tracks; other elements are skipped).
Imports System.Xml
Imports System.Xml.Linq

Namespace Global.GMap.NET

    ''' <summary>
    ''' Reads a GPX 1.1 document with LINQ to XML into waypoint, route and track arrays, keeping
    ''' only lat, lon, name and sym per point; the library's GPX types also hold elevation, time,
    ''' metadata and more, which are dropped here.
    ''' </summary>
    Public Class gpxType
        Public wpt As gpxWaypoint()
        Public rte As gpxRoute()
        Public trk As gpxTrack()

        Private Shared ReadOnly Gpx11 As XNamespace = "http://www.topografix.com/GPX/1/1"

        ''' <summary>Reads a GPX 1.1 document; Nothing on any fault (never throws).</summary>
        Friend Shared Function Parse(xml As String) As gpxType
            Try
                Dim root = XDocument.Parse(xml).Root
                If root.Name <> Gpx11 + "gpx" Then Return Nothing
                Return New gpxType With {
                    .wpt = Points(root.Elements(Gpx11 + "wpt")),
                    .rte = ArrayOrNothing(root.Elements(Gpx11 + "rte").Select(
                        Function(r) New gpxRoute With {.name = Text(r, "name"), .rtept = Points(r.Elements(Gpx11 + "rtept"))})),
                    .trk = ArrayOrNothing(root.Elements(Gpx11 + "trk").Select(
                        Function(t) New gpxTrack With {.name = Text(t, "name"), .trkseg = ArrayOrNothing(t.Elements(Gpx11 + "trkseg").Select(
                            Function(s) New gpxSegment With {.trkpt = Points(s.Elements(Gpx11 + "trkpt"))}))}))
                }
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private Shared Function Points(elements As IEnumerable(Of XElement)) As gpxWaypoint()
            Return ArrayOrNothing(elements.Select(Function(p) New gpxWaypoint With {
                .lat = Number(p.Attribute("lat")),
                .lon = Number(p.Attribute("lon")),
                .name = Text(p, "name"),
                .sym = Text(p, "sym")}))
        End Function

        Private Shared Function Number(attribute As XAttribute) As Decimal
            Return If(attribute Is Nothing, 0D, XmlConvert.ToDecimal(attribute.Value.Trim()))
        End Function

        Private Shared Function Text(parent As XElement, name As String) As String
            Return parent.Element(Gpx11 + name)?.Value
        End Function

        ''' <summary>Absent elements give Nothing, as the program expects of a missing list.</summary>
        Private Shared Function ArrayOrNothing(Of T)(items As IEnumerable(Of T)) As T()
            Dim list = items.ToArray()
            Return If(list.Length = 0, Nothing, list)
        End Function
    End Class

    ''' <summary>A wpt, rtept or trkpt element.</summary>
    Public Class gpxWaypoint
        Public lat As Decimal
        Public lon As Decimal
        Public name As String
        Public sym As String
    End Class

    Public Class gpxRoute
        Public name As String
        Public rtept As gpxWaypoint()
    End Class

    Public Class gpxTrack
        Public name As String
        Public trkseg As gpxSegment()
    End Class

    Public Class gpxSegment
        Public trkpt As gpxWaypoint()
    End Class

End Namespace
