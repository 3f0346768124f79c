Imports System.Globalization

Namespace NexRad

''' <summary>
''' The WSR-88D (NEXRAD) radar sites of the United States and its territories: ICAO code, place,
''' latitude and longitude, one site a row. The Options site list shows them, and the nearest-site
''' mode and the site selection on the map choose among them.
''' </summary>
Public NotInheritable Class RadarSites

    ''' <summary>
    ''' The constructor is private because the class has only shared members, so no instance can be
    ''' created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each non-blank row is "ICAO,place,latitude,longitude" in signed decimal degrees. ReadTable
    ''' splits rows on commas, so a place name must not contain a comma. The line breaks just inside
    ''' the quotes produce blank rows, which ReadTable drops.
    ''' </summary>
    Private Const SiteTable As String = "
KABR,Aberdeen SD,45.456,-98.413
KABX,Albuquerque NM,35.150,-106.824
KAKQ,Wakefield VA,36.984,-77.008
KAMA,Amarillo TX,35.233,-101.709
KAMX,Miami FL,25.611,-80.413
KAPX,Gaylord MI,44.907,-84.720
KARX,La Crosse WI,43.823,-91.191
KATX,Seattle WA,48.195,-122.496
KBBX,Beale AFB CA,39.496,-121.632
KBGM,Binghamton NY,42.200,-75.985
KBHX,Eureka CA,40.498,-124.292
KBIS,Bismarck ND,46.771,-100.760
KBLX,Billings MT,45.854,-108.607
KBMX,Birmingham AL,33.172,-86.770
KBOX,Boston MA,41.956,-71.137
KBRO,Brownsville TX,25.916,-97.419
KBUF,Buffalo NY,42.949,-78.737
KBYX,Key West FL,24.597,-81.703
KCAE,Columbia SC,33.949,-81.118
KCBW,Caribou ME,46.039,-67.806
KCBX,Boise ID,43.491,-116.236
KCCX,State College PA,40.923,-78.004
KCLE,Cleveland OH,41.413,-81.860
KCLX,Charleston SC,32.656,-81.042
KCRP,Corpus Christi TX,27.784,-97.511
KCXX,Burlington VT,44.511,-73.167
KCYS,Cheyenne WY,41.152,-104.806
KDAX,Sacramento CA,38.501,-121.678
KDDC,Dodge City KS,37.761,-99.969
KDFX,Laughlin AFB TX,29.273,-100.281
KDGX,Jackson MS,32.280,-89.984
KDIX,Philadelphia PA,39.947,-74.411
KDLH,Duluth MN,46.837,-92.210
KDMX,Des Moines IA,41.731,-93.723
KDOX,Dover AFB DE,38.826,-75.440
KDTX,Detroit MI,42.700,-83.472
KDVN,Davenport IA,41.612,-90.581
KDYX,Dyess AFB TX,32.538,-99.254
KEAX,Kansas City MO,38.810,-94.264
KEMX,Tucson AZ,31.894,-110.630
KENX,Albany NY,42.586,-74.064
KEOX,Fort Rucker AL,31.460,-85.459
KEPZ,El Paso TX,31.873,-106.698
KESX,Las Vegas NV,35.701,-114.891
KEVX,Eglin AFB FL,30.565,-85.922
KEWX,Austin/San Antonio TX,29.704,-98.029
KEYX,Edwards AFB CA,35.098,-117.561
KFCX,Roanoke VA,37.024,-80.274
KFDR,Altus AFB OK,34.362,-98.976
KFDX,Cannon AFB NM,34.634,-103.619
KFFC,Atlanta GA,33.364,-84.566
KFSD,Sioux Falls SD,43.588,-96.729
KFSX,Flagstaff AZ,34.574,-111.198
KFTG,Denver CO,39.787,-104.546
KFWS,Dallas/Fort Worth TX,32.573,-97.303
KGGW,Glasgow MT,48.206,-106.625
KGJX,Grand Junction CO,39.062,-108.214
KGLD,Goodland KS,39.367,-101.700
KGRB,Green Bay WI,44.498,-88.111
KGRK,Fort Hood TX,30.722,-97.383
KGRR,Grand Rapids MI,42.894,-85.545
KGSP,Greer SC,34.883,-82.220
KGWX,Columbus AFB MS,33.897,-88.329
KGYX,Portland ME,43.891,-70.256
KHDC,Hammond LA,30.519,-90.407
KHDX,Holloman AFB NM,33.077,-106.120
KHGX,Houston TX,29.472,-95.079
KHNX,San Joaquin Valley CA,36.314,-119.632
KHPX,Fort Campbell KY,36.737,-87.285
KHTX,Huntsville AL,34.931,-86.084
KICT,Wichita KS,37.655,-97.443
KICX,Cedar City UT,37.591,-112.862
KILN,Cincinnati OH,39.420,-83.822
KILX,Lincoln IL,40.151,-89.337
KIND,Indianapolis IN,39.708,-86.280
KINX,Tulsa OK,36.175,-95.564
KIWA,Phoenix AZ,33.289,-111.670
KIWX,Northern Indiana IN,41.359,-85.700
KJAX,Jacksonville FL,30.485,-81.702
KJGX,Robins AFB GA,32.675,-83.351
KJKL,Jackson KY,37.591,-83.313
KLBB,Lubbock TX,33.654,-101.814
KLCH,Lake Charles LA,30.125,-93.216
KLGX,Langley Hill WA,47.117,-124.107
KLIX,New Orleans LA,30.337,-89.826
KLNX,North Platte NE,41.958,-100.576
KLOT,Chicago IL,41.605,-88.085
KLRX,Elko NV,40.740,-116.803
KLSX,St. Louis MO,38.699,-90.683
KLTX,Wilmington NC,33.989,-78.429
KLVX,Louisville KY,37.975,-85.944
KLWX,Sterling VA,38.976,-77.487
KLZK,Little Rock AR,34.836,-92.262
KMAF,Midland/Odessa TX,31.943,-102.189
KMAX,Medford OR,42.081,-122.717
KMBX,Minot AFB ND,48.393,-100.864
KMHX,Morehead City NC,34.776,-76.876
KMKX,Milwaukee WI,42.968,-88.551
KMLB,Melbourne FL,28.113,-80.654
KMOB,Mobile AL,30.679,-88.240
KMPX,Minneapolis MN,44.849,-93.566
KMQT,Marquette MI,46.531,-87.548
KMRX,Knoxville TN,36.169,-83.402
KMSX,Missoula MT,47.041,-113.986
KMTX,Salt Lake City UT,41.263,-112.448
KMUX,San Francisco CA,37.155,-121.898
KMVX,Grand Forks ND,47.528,-97.325
KMXX,Maxwell AFB AL,32.537,-85.790
KNKX,San Diego CA,32.919,-117.042
KNQA,Memphis TN,35.345,-89.873
KOAX,Omaha NE,41.320,-96.367
KOHX,Nashville TN,36.247,-86.563
KOKX,New York City NY,40.866,-72.864
KOTX,Spokane WA,47.681,-117.627
KPAH,Paducah KY,37.068,-88.772
KPBZ,Pittsburgh PA,40.532,-80.218
KPDT,Pendleton OR,45.691,-118.853
KPOE,Fort Polk LA,31.156,-92.976
KPUX,Pueblo CO,38.460,-104.181
KRAX,Raleigh NC,35.665,-78.490
KRGX,Reno NV,39.754,-119.462
KRIW,Riverton WY,43.066,-108.477
KRLX,Charleston WV,38.311,-81.723
KRTX,Portland OR,45.715,-122.965
KSFX,Pocatello ID,43.106,-112.686
KSGF,Springfield MO,37.235,-93.400
KSHV,Shreveport LA,32.451,-93.841
KSJT,San Angelo TX,31.371,-100.492
KSOX,Santa Ana Mountains CA,33.818,-117.636
KSRX,Fort Smith AR,35.290,-94.362
KTBW,Tampa FL,27.705,-82.402
KTFX,Great Falls MT,47.460,-111.385
KTLH,Tallahassee FL,30.398,-84.329
KTLX,Oklahoma City OK,35.333,-97.278
KTWX,Topeka KS,38.997,-96.232
KTYX,Montague NY,43.756,-75.680
KUDX,Rapid City SD,44.125,-102.830
KUEX,Hastings NE,40.321,-98.442
KVAX,Moody AFB GA,30.890,-83.002
KVBX,Vandenberg AFB CA,34.839,-120.398
KVNX,Vance AFB OK,36.741,-98.128
KVTX,Los Angeles CA,34.412,-119.179
KVWX,Evansville IN,38.260,-87.725
KYUX,Yuma AZ,32.495,-114.657
PABC,Bethel AK,60.792,-161.876
PACG,Sitka AK,56.853,-135.529
PAEC,Nome AK,64.511,-165.295
PAHG,Kenai AK,60.726,-151.351
PAIH,Middleton Island AK,59.461,-146.303
PAKC,King Salmon AK,58.679,-156.629
PAPD,Fairbanks AK,65.035,-147.502
PGUA,Andersen AFB GU,13.456,144.811
PHKI,Kauai HI,21.894,-159.552
PHKM,Kohala HI,20.125,-155.778
PHMO,Molokai HI,21.133,-157.180
PHWA,South Shore HI,19.095,-155.569
TJUA,San Juan PR,18.116,-66.078
"

    ''' <summary>
    ''' Read from the table on first use; the same list is handed out on every read.
    ''' </summary>
    Private Shared ReadOnly _allSites As New Lazy(Of List(Of RadarSiteInfo))(AddressOf ReadTable)

    ''' <summary>
    ''' The first read runs ReadTable through the Lazy. If a row is malformed, the exception
    ''' surfaces here, and with the Lazy's default mode the same exception is thrown again on later
    ''' reads instead of retrying.
    ''' </summary>
    Public Shared ReadOnly Property AllSites As IEnumerable(Of RadarSiteInfo)
        Get
            Return _allSites.Value
        End Get
    End Property

    ''' <summary>
    ''' The site closest to the point, carrying its distance in km, or Nothing when there is no site.
    ''' </summary>
    Friend Shared Function Nearest(latitude As Double, longitude As Double) As RadarSiteInfo
        ' This is a linear scan that keeps the smallest distance seen so far. Starting bestKm at
        ' Double.MaxValue lets the first finite distance replace it.
        Dim best As RadarSiteInfo = Nothing
        Dim bestKm As Double = Double.MaxValue
        For Each site In _allSites.Value
            Dim km As Double = functions.ComputeGreatCircleDistanceKm(latitude, longitude, site.Latitude, site.Longitude)
            ' Because the comparison is strict, the earlier row in the table wins a tie. A NaN
            ' distance fails the comparison, so NaN coordinates leave best as Nothing.
            If km < bestKm Then
                best = site
                bestKm = km
            End If
        Next
        ' best is still Nothing only when the list is empty or no distance compared below
        ' Double.MaxValue.
        If best Is Nothing Then Return Nothing
        ' A fresh RadarSiteInfo carries the distance with the result, and the entry in the shared
        ' list is left as it was. For example, a point at 45.4,-98.4 returns KABR paired with its
        ' computed distance.
        Return New RadarSiteInfo(best.Icao, best.Name, best.Latitude, best.Longitude, bestKm)
    End Function

    ''' <summary>The site with this ICAO code (case ignored), or Nothing.</summary>
    Friend Shared Function Find(icao As String) As RadarSiteInfo
        ' A null argument is treated as empty, and the argument is trimmed, so " kabx " matches
        ' KABX. An empty or unknown code returns Nothing, and the first matching row wins.
        Return _allSites.Value.FirstOrDefault(Function(s) String.Equals(s.Icao, If(icao, "").Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' This method is called only as the Lazy's factory, so the table is parsed once per process.
    ''' </summary>
    Private Shared Function ReadTable() As List(Of RadarSiteInfo)
        Dim sites As New List(Of RadarSiteInfo)
        ' Splitting on both CR and LF with RemoveEmptyEntries handles either line ending in the
        ' literal and drops the blank rows at its start and end.
        For Each row In SiteTable.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            ' Fields are not trimmed. A row with fewer than four fields throws when indexed, and
            ' any field after the fourth is ignored.
            Dim f = row.Split(","c)
            ' Parsing with the invariant culture reads "45.456" as forty-five point four five six
            ' even where the system culture uses a comma as the decimal separator.
            sites.Add(New RadarSiteInfo(f(0), f(1), Double.Parse(f(2), CultureInfo.InvariantCulture), Double.Parse(f(3), CultureInfo.InvariantCulture)))
        Next
        ' The list keeps table order, which decides ties in Nearest and which row Find returns
        ' first.
        Return sites
    End Function

End Class

End Namespace
