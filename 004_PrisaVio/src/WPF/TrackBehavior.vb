Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace WPF
    ''' <summary>
    ''' Records, on a context menu with TrackOpenLocation set, where the pointer was over the
    ''' menu's placement target when the menu opened, so a command run from the menu can act at
    ''' that point (for example the split time on a chart).
    ''' </summary>
    Public Class TrackBehavior
        Public Shared ReadOnly TrackOpenLocationProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("TrackOpenLocation", GetType(Boolean), GetType(TrackBehavior), New PropertyMetadata(False, AddressOf OnTrackOpenLocationChanged))

        Public Shared ReadOnly OpenLocationProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("OpenLocation", GetType(Point), GetType(TrackBehavior), New PropertyMetadata(New Point()))

        Public Shared Function GetTrackOpenLocation(menu As ContextMenu) As Boolean
            Return CBool(menu.GetValue(TrackOpenLocationProperty))
        End Function

        Public Shared Sub SetTrackOpenLocation(menu As ContextMenu, value As Boolean)
            menu.SetValue(TrackOpenLocationProperty, value)
        End Sub

        ''' <summary>
        ''' The point is in the placement target's coordinates; (0, 0) until the menu first opens.
        ''' </summary>
        Public Shared Function GetOpenLocation(menu As ContextMenu) As Point
            Return CType(menu.GetValue(OpenLocationProperty), Point)
        End Function

        Private Shared Sub OnTrackOpenLocationChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim menu = CType(d, ContextMenu)
            RemoveHandler menu.Opened, AddressOf Menu_Opened
            If CBool(e.NewValue) Then AddHandler menu.Opened, AddressOf Menu_Opened
        End Sub

        Private Shared Sub Menu_Opened(sender As Object, e As RoutedEventArgs)
            Dim menu = CType(sender, ContextMenu)
            If menu.PlacementTarget IsNot Nothing Then menu.SetValue(OpenLocationProperty, Mouse.GetPosition(menu.PlacementTarget))
        End Sub
    End Class
End Namespace
