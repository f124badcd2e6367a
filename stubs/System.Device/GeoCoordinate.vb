' Stand-in for System.Device.Location.GeoCoordinate of the .NET Framework's System.Device.dll, which Mono lacks.
' Only the members EvneTia calls: the constructor (latitude, longitude) and GetDistanceTo, a great-circle
' distance in metres (haversine, on a sphere of radius 6 376 500 m).

Namespace System.Device.Location

    Public Class GeoCoordinate

        Private Const EarthRadiusInMeters As Double = 6376500.0

        Private ReadOnly Property Latitude As Double
        Private ReadOnly Property Longitude As Double

        Public Sub New(latitude As Double, longitude As Double)
            If latitude < -90 OrElse latitude > 90 Then Throw New ArgumentOutOfRangeException(NameOf(latitude))
            If longitude < -180 OrElse longitude > 180 Then Throw New ArgumentOutOfRangeException(NameOf(longitude))
            Me.Latitude = latitude
            Me.Longitude = longitude
        End Sub

        Public Function GetDistanceTo(other As GeoCoordinate) As Double
            Dim lat1 = Latitude * Math.PI / 180.0
            Dim lat2 = other.Latitude * Math.PI / 180.0
            Dim dLat = lat2 - lat1
            Dim dLon = (other.Longitude - Longitude) * Math.PI / 180.0
            Dim a = Math.Sin(dLat / 2) ^ 2 + Math.Cos(lat1) * Math.Cos(lat2) * Math.Sin(dLon / 2) ^ 2
            Return EarthRadiusInMeters * 2 * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1 - a))
        End Function

    End Class

End Namespace
