' Supplies two GMap.NET tile providers that download map imagery over HTTP, each a singleton
' exposed through Instance. GMap.NET calls GetTileImage with a tile position and zoom. Each
' provider turns these into a request URL and fetches it with the base class helper. The LiDAR
' provider sends a WMS GetMap request, so it converts the tile's corners from its own projection
' into EPSG:3857 metres. The ecoforestry provider sends a WMTS GetTile request that passes the
' tile indices directly.
Imports GMap.NET
Imports System.Globalization

Namespace Data.Day.Map
    Public Class LIDARProvider
        Inherits MapProviders.GMapProvider

        ''' <summary>
        ''' Placeholders 0 to 3 take the bounding box in EPSG:3857 metres as min x, min y, max x,
        ''' max y; placeholders 4 and 5 take the tile size in pixels.
        ''' </summary>
        Const UrlFormat As String = "https://geoegl.msp.gouv.qc.ca/ws/mffpecofor.fcgi?request=GetMap&version=1.3.0&service=WMS&layers=lidar_ombre&bbox={0},{1},{2},{3}&width={4}&height={5}&srs=EPSG:3857&crs=EPSG:3857&format=image/png"

        Private Shared _Instance As LIDARProvider = New LIDARProvider()

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Instance() As LIDARProvider
            Get
                Return _Instance
            End Get
        End Property

        Public Overrides ReadOnly Property Id() As Guid
            Get
                ' A fixed value, distinct from the ecoforestry provider's, so this provider is
                ' identified the same way on every run.
                Return Guid.Parse("123eeca5-0abd-4480-a08a-4373bc1624ff")
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Relief ombré LiDAR"
            End Get
        End Property

        Public Overrides ReadOnly Property Overlays() As MapProviders.GMapProvider()
            Get
                Return {Me}
            End Get
        End Property

        Public Overrides ReadOnly Property Projection() As PureProjection
            Get
                ' Tile positions and pixels are laid out in Plate Carrée while the server is asked
                ' for EPSG:3857, so MakeTileImageUrl converts between the two.
                Return Projections.PlateCarreeProjection.Instance
            End Get
        End Property

        Public Overrides Function GetTileImage(ByVal pos As GMap.NET.GPoint, ByVal zoom As Integer) As PureImage
            Return Me.GetTileImageUsingHttp(Me.MakeTileImageUrl(pos, zoom))
        End Function

        Private Function MakeTileImageUrl(ByVal pos As GMap.NET.GPoint, ByVal zoom As Integer) As String
            Dim tl As GMap.NET.GPoint = Me.Projection.FromTileXYToPixel(pos)
            Dim br As GMap.NET.GPoint = tl
            ' Pixel y grows downward, so one tile height down gives the lower-left corner
            ' (smallest latitude and longitude), and one tile width right from the origin gives
            ' the upper-right corner.
            tl.Offset(0, Me.Projection.TileSize.Height)
            Dim tl_Latlng As PointLatLng = Me.Projection.FromPixelToLatLng(tl, zoom)
            br.Offset(Me.Projection.TileSize.Width, 0)
            Dim br_Latlng As PointLatLng = Me.Projection.FromPixelToLatLng(br, zoom)

            Dim tl_XY = LatLngToWebMercator(tl_Latlng)
            Dim br_XY = LatLngToWebMercator(br_Latlng)

            ' InvariantCulture keeps '.' as the decimal separator; under a locale such as French
            ' the coordinates would otherwise be written with commas and break the query.
            Return String.Format(CultureInfo.InvariantCulture,
                                 UrlFormat, tl_XY.Item1, tl_XY.Item2, br_XY.Item1, br_XY.Item2, Me.Projection.TileSize.Width, Me.Projection.TileSize.Height)

        End Function

        ''' <summary>
        ''' Spherical Mercator on a 6378137 m radius, for example longitude 1° becomes about
        ''' 111319.49 m, and latitude 0° gives log(tan 0 + 1/cos 0) = log 1 = 0.
        ''' </summary>
        Private Function LatLngToWebMercator(ByVal latLng As GMap.NET.PointLatLng) As (Double, Double)
            Dim equatorCircumference As Double = 6378137.0 * Math.PI * 2.0

            Dim metresPerDegree As Double = equatorCircumference / 360.0

            Dim Deg2Rad As Double = Math.PI / 180.0

            Dim lng As Double = latLng.Lng * metresPerDegree

            Dim lat As Double = latLng.Lat

            ' Latitudes beyond ±86° skip the formula, which grows without bound toward the poles,
            ' and are pinned to plus or minus half the circumference, about ±20037508.34 m, the
            ' edge of the EPSG:3857 square.
            If (lat > 86.0) Then
                lat = equatorCircumference / 2.0
            ElseIf (lat < -86.0) Then
                lat = -equatorCircumference / 2.0
            Else
                lat = lat * Deg2Rad
                lat = Math.Log(Math.Tan(lat) + 1.0 / Math.Cos(lat))
                lat = lat * 6378137.0
            End If

            Return (lng, lat)

        End Function

    End Class

    Public Class EcoforestierProvider
        Inherits MapProviders.OpenStreetMapProviderBase

        ''' <summary>
        ''' TileMatrix takes the zoom, TileRow the tile's Y index and TileCol its X index, so the
        ''' tile grid is passed through with no coordinate conversion.
        ''' </summary>
        Const UrlFormat As String = "https://servicesmatriciels.mern.gouv.qc.ca/erdas-iws/ogc/wmts/Inventaire_Ecoforestier?request=GetTile&version=1.0.0&service=WMTS&layer=Inventaire_Ecoforestier&format=image/jpeg&style=default&tileMAtrixSet=GoogleMapsCompatibleExt2:epsg:3857&TileMatrix={0}&TileRow={1}&TileCol={2}"

        Private Shared _Instance As EcoforestierProvider = New EcoforestierProvider()

        Protected Sub New()
        End Sub

        Public Shared ReadOnly Property Instance() As EcoforestierProvider
            Get
                Return _Instance
            End Get
        End Property

        Public Overrides ReadOnly Property Id() As Guid
            Get
                Return Guid.Parse("6f3eeca5-0abd-4480-a08a-4373bc1624ff")
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return My.Resources.Ecoforestry
            End Get
        End Property

        Public Overrides ReadOnly Property Overlays() As MapProviders.GMapProvider()
            Get
                Return {Me}
            End Get
        End Property

        Public Overrides Function GetTileImage(ByVal pos As GMap.NET.GPoint, ByVal zoom As Integer) As PureImage
            Return Me.GetTileImageUsingHttp(Me.MakeTileImageUrl(pos, zoom))
        End Function

        Private Function MakeTileImageUrl(ByVal pos As GMap.NET.GPoint, ByVal zoom As Integer) As String
            Return String.Format(UrlFormat, zoom, pos.Y, pos.X)
        End Function

    End Class
End Namespace
