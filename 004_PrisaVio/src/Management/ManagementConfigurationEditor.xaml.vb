' A user control whose code-behind only exposes a settable Configuration property, meeting
' ManagementConfiugrationBinder so callers can hand it a ManagementConfig.
Imports EvneTia.Management
Imports System.Windows.Controls

Namespace Management
''' <summary>
''' Interaction logic for ManagementConfigurationEditor.xaml
''' </summary>
Partial Public Class ManagementConfigurationEditor
    Inherits UserControl
    Implements ManagementConfiugrationBinder

    Public Property Configuration As ManagementConfig Implements ManagementConfiugrationBinder.Configuration
End Class
End Namespace
