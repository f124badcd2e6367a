Imports GMap.NET.WindowsPresentation
Imports PrisaVio.Data.Day.Map
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Map control that skips the base mouse-down handling when the press lands inside a popup or a
''' UscWaypoint, so those elements get the click without the map also reacting to it.
''' </summary>
Public Class CustomGMapControl
    Inherits GMapControl

    Protected Overrides Sub OnMouseDown(e As MouseButtonEventArgs)
        ' The element tested is the one under the pointer (Mouse.DirectlyOver), not the event's
        ' source.
        If Not IsParentPopup(Mouse.DirectlyOver) AndAlso Not IsParentUscWaypoint(Mouse.DirectlyOver) Then
            MyBase.OnMouseDown(e)
        End If
    End Sub

    Private Function IsParentPopup(element As UIElement) As Boolean
        Dim parent = VisualTreeHelper.GetParent(element)

        ' Walking up ends at a Window for content in the main window; a chain that runs out with
        ' no Window is counted as a popup, because popup content sits in its own visual tree.
        If TypeOf parent Is Window Then
            Return False
        ElseIf parent Is Nothing Then
            Return True
        End If

        Return IsParentPopup(parent)
    End Function

    Private Function IsParentUscWaypoint(element As UIElement) As Boolean
        Dim parent = VisualTreeHelper.GetParent(element)

        If TypeOf parent Is UscWaypoint Then
            Return True
        ElseIf parent Is Nothing Then
            ' Reaching the tree's root without meeting a UscWaypoint means the element is not
            ' inside one.
            Return False
        End If

        Return IsParentUscWaypoint(parent)
    End Function

End Class
