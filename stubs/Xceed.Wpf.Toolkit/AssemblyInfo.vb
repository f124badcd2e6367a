' Stand-in for Xceed's Xceed.Wpf.Toolkit.dll: the XAML namespace the program's windows map to Xceed.Wpf.Toolkit.

Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>
