' Stand-in for GMap.NET.WindowsPresentation.GMapControl (GMap.NET.WindowsPresentation.dll), the WPF map control. A plain
' control: it shows no map.

Namespace GMap.NET.WindowsPresentation

    Public Class GMapControl
        Inherits Control
    End Class

End Namespace
