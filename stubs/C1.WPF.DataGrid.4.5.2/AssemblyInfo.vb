' Stand-in for ComponentOne's C1.WPF.DataGrid.4.5.2.dll: the XAML namespaces the program's windows map to C1.WPF.DataGrid.

Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF.DataGrid")>
<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml/dataGrid", "C1.WPF.DataGrid")>
