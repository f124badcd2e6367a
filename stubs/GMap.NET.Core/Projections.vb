' Stand-in for GMap.NET's projections (GMap.NET.Core.dll): PureProjection and GMap.NET.Projections.PlateCarreeProjection.

Namespace GMap.NET

    ''' <summary>
    ''' Maps positions in degrees to pixels of a tiled map at a zoom level.
    ''' </summary>
    Public MustInherit Class PureProjection

        Public MustOverride ReadOnly Property TileSize As GSize

        Public MustOverride Function FromPixelToLatLng(pixel As GPoint, zoom As Integer) As PointLatLng

        ''' <summary>
        ''' The top-left pixel of a tile.
        ''' </summary>
        Public Function FromTileXYToPixel(tile As GPoint) As GPoint
            Return New GPoint(tile.X * TileSize.Width, tile.Y * TileSize.Height)
        End Function

    End Class

End Namespace

Namespace GMap.NET.Projections

    ''' <summary>
    ''' The equirectangular projection: degrees of longitude and latitude are spread evenly, the world being twice as wide
    ''' as high, 256-pixel tiles, two tiles across at zoom 0 and twice as many at each further level.
    ''' </summary>
    Public Class PlateCarreeProjection
        Inherits PureProjection

        Public Shared ReadOnly Property Instance As New PlateCarreeProjection()

        Public Overrides ReadOnly Property TileSize As New GSize(256, 256)

        Public Overrides Function FromPixelToLatLng(pixel As GPoint, zoom As Integer) As PointLatLng
            Dim mapWidth As Double = 2 * TileSize.Width * Math.Pow(2, zoom)
            Dim mapHeight As Double = mapWidth / 2
            Return New PointLatLng(90 - pixel.Y / mapHeight * 180, pixel.X / mapWidth * 360 - 180)
        End Function

    End Class

End Namespace
