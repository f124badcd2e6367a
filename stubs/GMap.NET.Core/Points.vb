' Stand-in for GMap.NET's point and image types (GMap.NET.Core.dll): GPoint, GSize, PointLatLng and PureImage.

Namespace GMap.NET

    ''' <summary>
    ''' A point in pixels or tiles.
    ''' </summary>
    Public Structure GPoint

        Public Property X As Long
        Public Property Y As Long

        Public Sub New(x As Long, y As Long)
            Me.X = x
            Me.Y = y
        End Sub

        Public Sub Offset(dx As Long, dy As Long)
            X += dx
            Y += dy
        End Sub

    End Structure

    ''' <summary>
    ''' A size in pixels.
    ''' </summary>
    Public Structure GSize

        Public Property Width As Long
        Public Property Height As Long

        Public Sub New(width As Long, height As Long)
            Me.Width = width
            Me.Height = height
        End Sub

    End Structure

    ''' <summary>
    ''' A position in degrees.
    ''' </summary>
    Public Structure PointLatLng

        Public Property Lat As Double
        Public Property Lng As Double

        Public Sub New(lat As Double, lng As Double)
            Me.Lat = lat
            Me.Lng = lng
        End Sub

    End Structure

    ''' <summary>
    ''' A map tile's image.
    ''' </summary>
    Public MustInherit Class PureImage
    End Class

End Namespace
