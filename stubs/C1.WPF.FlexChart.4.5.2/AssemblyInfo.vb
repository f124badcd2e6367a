' Stand-in for ComponentOne's C1.WPF.FlexChart.4.5.2.dll: the XAML namespace the program's charts map to C1.WPF.Chart and
' C1.WPF.Chart.Interaction.

Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF.Chart")>
<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF.Chart.Interaction")>
