' Supplies GMap.NET with tiles from the Quebec government public base map WMTS service. Only one
' instance exists, because the constructor is private and the shared field creates it.
' GetTileImage builds the tile URL from the zoom level and tile coordinates, then downloads it
' with the base class HTTP helper. The provider lists itself as its only overlay, so it draws as a
' single layer.
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsPresentation

Namespace Data.Day.Map
    Public Class CarteGouvQCPublicProvider : Inherits OpenStreetMapProviderBase

        ''' <summary>
        ''' The placeholders are filled in this order: zoom, tile row, tile column. This matches the
        ''' EPSG_3857 tile matrix set named in the query.
        ''' </summary>
        Private Shared ReadOnly UrlFormat As String = "https://geoegl.msp.gouv.qc.ca/carto/wmts?SERVICE=WMTS&REQUEST=GetTile&VERSION=1.0.0&LAYER=carte_gouv_qc_public&STYLE=default&TILEMATRIXSET=EPSG_3857&TILEMATRIX={0}&TILEROW={1}&TILECOL={2}&FORMAT=image%2Fpng"

        Private Shared _Instance As CarteGouvQCPublicProvider = New CarteGouvQCPublicProvider()


        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Instance As CarteGouvQCPublicProvider
            Get
                Return _Instance
            End Get
        End Property

        Public Overrides ReadOnly Property Id As Guid
            Get
                ' The fixed Id stays the same on every run. It differs from the terrain provider's
                ' Id in one group only.
                Return Guid.Parse("6f3eeca5-0abd-4480-a08a-4373bc1612ff")
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Carte de base du gouvernement du Québec"
            End Get
        End Property

        Public Overrides ReadOnly Property Overlays As GMapProvider()
            Get
                Return New GMapProvider() {Me}
            End Get
        End Property

        Public Overrides Function GetTileImage(pos As GPoint, zoom As Integer) As PureImage
            Return MyBase.GetTileImageUsingHttp(MakeTileImageUrl(pos, zoom))
        End Function

        Private Function MakeTileImageUrl(pos As GPoint, zoom As Integer) As String
            ' Row takes pos.Y and column takes pos.X. For zoom 10, X 300 and Y 360, the URL ends
            ' up with TILEMATRIX=10, TILEROW=360 and TILECOL=300.
            Return String.Format(UrlFormat, zoom, pos.Y, pos.X)
        End Function
    End Class

End Namespace
