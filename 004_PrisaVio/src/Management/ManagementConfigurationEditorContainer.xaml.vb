' A user control implementing ManagementConfiugrationBinder, whose code-behind holds only an
' auto-implemented Configuration property that stores whatever ManagementConfig is assigned.
Imports EvneTia.Management
Imports System.Windows.Controls

Namespace Management
''' <summary>
''' Interaction logic for ManagementConfigurationEditorContainer.xaml
''' </summary>
Partial Public Class ManagementConfigurationEditorContainer
    Inherits UserControl
    Implements ManagementConfiugrationBinder

    Public Property Configuration As ManagementConfig Implements ManagementConfiugrationBinder.Configuration
End Class
End Namespace
