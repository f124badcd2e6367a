' Stand-in for ComponentOne's C1.WPF.Input.4.5.2.dll: the XAML namespace of C1's input controls, C1.WPF.Input.

Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml/input", "C1.WPF.Input")>
