Imports System.Windows.Controls

Namespace Management
''' <summary>
''' Interaction logic for FavoriteDashboardViewer.xaml
''' </summary>
Partial Public Class FavoriteDashboardViewer
    Inherits UserControl

End Class
End Namespace
