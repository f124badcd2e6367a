Imports System.Windows.Controls

Namespace Management
''' <summary>
''' Interaction logic for IntellesenseListBox.xaml
''' </summary>
Partial Public Class IntellesenseListBox
    Inherits ListBox

End Class
End Namespace
