' Stand-in for the visual-tree extension FindVisualAncestor of Xceed.Wpf.AvalonDock.Controls (Xceed.Wpf.AvalonDock.dll).

Imports System.Runtime.CompilerServices

Namespace Xceed.Wpf.AvalonDock.Controls

    Public Module VisualTreeExtensions

        ''' <summary>
        ''' The nearest element of type T above the given one in the visual tree, or Nothing.
        ''' </summary>
        <Extension>
        Public Function FindVisualAncestor(Of T As DependencyObject)(dependencyObject As DependencyObject) As T
            Dim parent = VisualTreeHelper.GetParent(dependencyObject)
            Do Until parent Is Nothing OrElse TypeOf parent Is T
                parent = VisualTreeHelper.GetParent(parent)
            Loop
            Return CType(parent, T)
        End Function

    End Module

End Namespace
