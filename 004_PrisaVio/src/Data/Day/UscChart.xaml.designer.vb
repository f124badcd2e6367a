Imports System

Namespace Data.Day
Partial Public Class UscChart
    Inherits System.Windows.Controls.UserControl
    Implements System.Windows.Markup.IComponentConnector
    
    
    #ExternalSource("..\..\..\Data\Day\UscChart.xaml",7)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents viewBox As System.Windows.Controls.Viewbox
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Data\Day\UscChart.xaml",56)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents printGrid As System.Windows.Controls.Grid
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Data\Day\UscChart.xaml",86)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents ChartControl As ChartControl
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Data\Day\UscChart.xaml",146)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents menuPaid As System.Windows.Controls.MenuItem
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Data\Day\UscChart.xaml",150)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents menuUnpaid As System.Windows.Controls.MenuItem
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Data\Day\UscChart.xaml",152)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents menuExcluded As System.Windows.Controls.MenuItem
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Data\Day\UscChart.xaml",245)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lblMachine As System.Windows.Controls.TextBlock
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Data\Day\UscChart.xaml",247)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lblDay As System.Windows.Controls.TextBlock
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Data\Day\UscChart.xaml",248)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lblDate As System.Windows.Controls.TextBlock
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Data\Day\UscChart.xaml",276)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents dataGrid As C1.WPF.DataGrid.C1DataGrid
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Data\Day\UscChart.xaml",311)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lblComment As System.Windows.Controls.TextBlock
    
    #End ExternalSource
    
    
    #ExternalSource("..\..\..\Data\Day\UscChart.xaml",323)
    <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")>  _
    Friend WithEvents lblApprovedBy As System.Windows.Controls.TextBlock
    
    #End ExternalSource
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/PrisaVio;component/data/day/uscchart.xaml", System.UriKind.Relative)
        
        #ExternalSource("..\..\..\Data\Day\UscChart.xaml",1)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1025:ReplaceRepetitiveArgumentsWithParamArray"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Friend Function System_Windows_Markup_IComponentConnector_CreateDelegate(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate Implements System.Windows.Markup.IComponentConnector._CreateDelegate
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",1)
            AddHandler CType(target,UscChart).DataContextChanged, New System.Windows.DependencyPropertyChangedEventHandler(AddressOf Me.UscChart_OnDataContextChanged)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 2) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",28)
            AddHandler CType(target,System.Windows.Controls.Grid).MouseMove, New System.Windows.Input.MouseEventHandler(AddressOf Me.UIElement_OnMouseMove)
            
            #End ExternalSource
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",29)
            AddHandler CType(target,System.Windows.Controls.Grid).MouseUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.UIElement_OnMouseUp)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 3) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",40)
            Me.viewBox = CType(target,System.Windows.Controls.Viewbox)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 4) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",56)
            Me.printGrid = CType(target,System.Windows.Controls.Grid)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 5) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",86)
            Me.ChartControl = CType(target,ChartControl)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 6) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",132)
            AddHandler CType(target,System.Windows.Controls.ContextMenu).IsVisibleChanged, New System.Windows.DependencyPropertyChangedEventHandler(AddressOf Me.DatabaseEventContextMenu_OnIsVisibleChanged)
            
            #End ExternalSource
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",133)
            AddHandler CType(target,System.Windows.Controls.ContextMenu).Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.DatabaseEventContextMenu_OnLoaded)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 7) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",146)
            Me.menuPaid = CType(target,System.Windows.Controls.MenuItem)
            
            #End ExternalSource
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",147)
            AddHandler Me.menuPaid.Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.FrameworkElement_OnLoaded)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 8) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",150)
            Me.menuUnpaid = CType(target,System.Windows.Controls.MenuItem)
            
            #End ExternalSource
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",151)
            AddHandler Me.menuUnpaid.Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.FrameworkElement_OnLoaded)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 9) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",152)
            Me.menuExcluded = CType(target,System.Windows.Controls.MenuItem)
            
            #End ExternalSource
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",153)
            AddHandler Me.menuExcluded.Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.FrameworkElement_OnLoaded)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 10) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",156)
            AddHandler CType(target,System.Windows.Controls.MenuItem).Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.FrameworkElement_OnLoaded)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 11) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",157)
            AddHandler CType(target,System.Windows.Controls.MenuItem).Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.FrameworkElement_OnLoaded)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 12) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",158)
            AddHandler CType(target,System.Windows.Controls.MenuItem).Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.FrameworkElement_OnLoaded)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 13) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",159)
            AddHandler CType(target,System.Windows.Controls.MenuItem).Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.FrameworkElement_OnLoaded)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 14) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",160)
            AddHandler CType(target,System.Windows.Controls.MenuItem).Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.FrameworkElement_OnLoaded)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 15) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",161)
            AddHandler CType(target,System.Windows.Controls.MenuItem).Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.FrameworkElement_OnLoaded)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 16) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",162)
            AddHandler CType(target,System.Windows.Controls.MenuItem).Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.FrameworkElement_OnLoaded)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 17) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",163)
            AddHandler CType(target,System.Windows.Controls.MenuItem).Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.FrameworkElement_OnLoaded)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 18) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",164)
            AddHandler CType(target,System.Windows.Controls.MenuItem).Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.FrameworkElement_OnLoaded)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 19) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",165)
            AddHandler CType(target,System.Windows.Controls.MenuItem).Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.FrameworkElement_OnLoaded)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 20) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",167)
            AddHandler CType(target,System.Windows.Controls.MenuItem).Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.MenuItemExport_OnLoaded)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 21) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",169)
            AddHandler CType(target,System.Windows.Controls.MenuItem).Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.FrameworkElement_OnLoaded)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 22) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",170)
            AddHandler CType(target,System.Windows.Controls.MenuItem).Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.MenuItemExport_OnLoaded)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 23) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",245)
            Me.lblMachine = CType(target,System.Windows.Controls.TextBlock)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 24) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",247)
            Me.lblDay = CType(target,System.Windows.Controls.TextBlock)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 25) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",248)
            Me.lblDate = CType(target,System.Windows.Controls.TextBlock)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 26) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",276)
            Me.dataGrid = CType(target,C1.WPF.DataGrid.C1DataGrid)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 27) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",311)
            Me.lblComment = CType(target,System.Windows.Controls.TextBlock)
            
            #End ExternalSource
            Return
        End If
        If (connectionId = 28) Then
            
            #ExternalSource("..\..\..\Data\Day\UscChart.xaml",323)
            Me.lblApprovedBy = CType(target,System.Windows.Controls.TextBlock)
            
            #End ExternalSource
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
End Namespace
