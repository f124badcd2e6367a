Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Friend Module ExtensionModule
    <System.Runtime.CompilerServices.Extension>
    Public Function GetParentWindow(child As DependencyObject) As Window
        Dim parentObject As DependencyObject = VisualTreeHelper.GetParent(child)
        If parentObject Is Nothing Then
            Return Nothing
        End If

        Dim parent As Window = TryCast(parentObject, Window)
        If Not parent Is Nothing Then
            Return parent
        End If

        Return GetParentWindow(parentObject)
    End Function
    ''' <summary>
    ''' Returns the item in the dataRow , if it is DBNull, valueIfDbNull if specified, nothing otherwise
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function ItemNoDbNull(dataRow As DataRow, columnName As String, Optional valueIfDbNull As Object = Nothing) As Object
        Dim value = dataRow.Item(columnName)
        If IsDBNull(value) Then
            Return valueIfDbNull
        Else
            Return value
        End If
    End Function
    ''' <summary>
    ''' Returns the item in the dbReader, if it is DBNull, valueIfDbNull if specified, nothing otherwise
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function ItemNoDbNull(reader As Common.DbDataReader, columnName As String, Optional valueIfDbNull As Object = Nothing) As Object
        Dim value = reader(columnName)
        If IsDBNull(value) Then
            Return valueIfDbNull
        Else
            Return value
        End If
    End Function

    ' Gets the first child of a given type of a DependencyObject
    ' This method is useful in templates with named objects inside a dependency object
    <Runtime.CompilerServices.Extension>
    Public Function FindChild(reference As DependencyObject, childName As String, childType As Type) As DependencyObject
        Dim foundChild As DependencyObject = Nothing
        If reference Is Nothing Then
            Return Nothing
        End If
        Dim childrenCount As Integer = VisualTreeHelper.GetChildrenCount(reference)
        For i As Integer = 0 To childrenCount - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(reference, i)
            ' If the child is not of the request child type child
            If child.[GetType]() IsNot childType Then
                ' recursively drill down the tree
                foundChild = FindChild(child, childName, childType)

                If foundChild IsNot Nothing Then
                    Exit For
                End If
            ElseIf Not String.IsNullOrEmpty(childName) Then
                Dim frameworkElement = TryCast(child, FrameworkElement)
                ' If the child's name is set for search
                If frameworkElement IsNot Nothing AndAlso frameworkElement.Name = childName Then
                    ' if the child's name is of the request name
                    foundChild = child
                    Exit For
                End If
            Else
                ' child element found.
                foundChild = child
                Exit For
            End If
        Next

        Return foundChild
    End Function
    <Runtime.CompilerServices.Extension>
    Public Function FindChildren(Of T As FrameworkElement)(reference As DependencyObject) As List(Of T)
        Dim list As New List(Of T)
        If reference Is Nothing Then
            Return list
        End If
        Dim counts As Integer = VisualTreeHelper.GetChildrenCount(reference)
        For i As Integer = 0 To counts - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(reference, i)
            If TypeOf child Is T Then
                list.Add(child)
            End If
            list.AddRange(FindChildren(Of T)(child))
        Next
        Return list
    End Function
    <Runtime.CompilerServices.Extension>
    Public Iterator Function GroupWhile(Of T)(source As IEnumerable(Of T), condition As Func(Of T, T, Boolean)) As IEnumerable(Of IEnumerable(Of T))
        Dim list As New List(Of T)()
        Dim prevElem As T = Nothing

        For Each elem As T In source
            ' list.Any() keeps an empty group from being yielded for the first element.
            If prevElem IsNot Nothing AndAlso Not condition(prevElem, elem) AndAlso list.Any() Then
                Yield list
                list = New List(Of T)()
            End If
            list.Add(elem)
            prevElem = elem
        Next

        If list.Any() Then
            Yield list
        End If
    End Function
End Module
