' Supplies GMap.NET with shaded elevation relief tiles from a Quebec government WMTS service. It
' follows the same single-instance pattern as the base map provider; only the URL, Id and Name
' differ. Each tile request formats the zoom and tile coordinates into the URL, and the base class
' fetches it over HTTP. Because the provider returns itself as its sole overlay, the relief is
' drawn as one layer.
Imports System
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsPresentation

Namespace Data.Day.Map
    Public Class ModelNumeriqueTerrainProvider : Inherits OpenStreetMapProviderBase

        ''' <summary>
        ''' The tile matrix set here is a Google Maps compatible EPSG:3857 grid, so GMap's tile X
        ''' and Y map directly onto column and row.
        ''' </summary>
        Private Shared ReadOnly UrlFormat As String = "https://servicesmatriciels.mern.gouv.qc.ca/erdas-iws/ogc/wmts/Elevation?SERVICE=WMTS&REQUEST=GetTile&VERSION=1.0.0&LAYER=Regional_MNA3D-Quebec-2M_Relief&STYLE=default&TILEMATRIXSET=GoogleMapsCompatibleExt2:epsg:3857&TILEMATRIX={0}&TILEROW={1}&TILECOL={2}&FORMAT=image%2Fpng"

        Private Shared _Instance As ModelNumeriqueTerrainProvider = New ModelNumeriqueTerrainProvider()

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Instance As ModelNumeriqueTerrainProvider
            Get
                Return _Instance
            End Get
        End Property

        Public Overrides ReadOnly Property Id As Guid
            Get
                ' This GUID matches the base map provider's except for the second-to-last group.
                ' That keeps the two providers distinguishable.
                Return Guid.Parse("6f3eeca5-0abd-4480-a08a-3173bc1612ff")
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Modèle numérique de terrain"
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
            ' Zoom goes into TILEMATRIX, Y into TILEROW and X into TILECOL. Swapping X and Y here
            ' would request the wrong tiles.
            Return String.Format(UrlFormat, zoom, pos.Y, pos.X)
        End Function
    End Class
End Namespace
