' Stand-in for GMap.NET's map providers (GMap.NET.Core.dll): GMapProvider and OpenStreetMapProviderBase, the bases of the
' program's tile providers. The stand-in downloads no tiles.

Namespace GMap.NET.MapProviders

    Public MustInherit Class GMapProvider

        Public MustOverride ReadOnly Property Id As Guid
        Public MustOverride ReadOnly Property Name As String
        Public MustOverride ReadOnly Property Overlays As GMapProvider()

        ''' <summary>
        ''' How the provider's tiles cover the world; none unless the provider gives one.
        ''' </summary>
        Public Overridable ReadOnly Property Projection As PureProjection
            Get
                Return Nothing
            End Get
        End Property

        Public MustOverride Function GetTileImage(pos As GPoint, zoom As Integer) As PureImage

        ''' <summary>
        ''' The tile image at url. The stand-in downloads nothing and gives no image.
        ''' </summary>
        Protected Function GetTileImageUsingHttp(url As String) As PureImage
            Return Nothing
        End Function

    End Class

    Public MustInherit Class OpenStreetMapProviderBase
        Inherits GMapProvider
    End Class

End Namespace
