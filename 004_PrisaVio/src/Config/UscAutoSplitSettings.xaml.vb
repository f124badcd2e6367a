Imports System.Windows
Imports System.Windows.Controls

Namespace Config
''' <summary>
''' The pause-detection editors. The host binds each property to where the value is kept.
''' </summary>
Public Class UscAutoSplitSettings
    Inherits UserControl

    ''' <summary>
    ''' The default Vibration applies until the host's binding supplies a value. The registered name
    ''' must stay equal to the property's name, because XAML bindings look the property up by that
    ''' name.
    ''' </summary>
    Public Shared ReadOnly PauseDetectionTypeProperty As DependencyProperty = DependencyProperty.Register("PauseDetectionType", GetType(PauseDetectionType), GetType(UscAutoSplitSettings), New PropertyMetadata(PauseDetectionType.Vibration))
    ''' <summary>
    ''' WPF bindings and styles call GetValue and SetValue directly and bypass this wrapper, so
    ''' logic added here would not run for bound values.
    ''' </summary>
    Public Property PauseDetectionType As PauseDetectionType
        Get
            Return CType(GetValue(PauseDetectionTypeProperty), PauseDetectionType)
        End Get
        Set(value As PauseDetectionType)
            SetValue(PauseDetectionTypeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default is a boxed Integer 0, matching the registered type. A mismatched default such as
    ''' 0.0 would make the registration throw.
    ''' </summary>
    Public Shared ReadOnly MaximumShakeProperty As DependencyProperty = DependencyProperty.Register("MaximumShake", GetType(Integer), GetType(UscAutoSplitSettings), New PropertyMetadata(0))
    Public Property MaximumShake As Integer
        Get
            Return CInt(GetValue(MaximumShakeProperty))
        End Get
        Set(value As Integer)
            SetValue(MaximumShakeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Like MaximumShake, this starts at 0 until the host binds it.
    ''' </summary>
    Public Shared ReadOnly MaximumSpeedProperty As DependencyProperty = DependencyProperty.Register("MaximumSpeed", GetType(Integer), GetType(UscAutoSplitSettings), New PropertyMetadata(0))
    Public Property MaximumSpeed As Integer
        Get
            Return CInt(GetValue(MaximumSpeedProperty))
        End Get
        Set(value As Integer)
            SetValue(MaximumSpeedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False until the host binds it.
    ''' </summary>
    Public Shared ReadOnly PaidUnpaidDependingOnPausesDetectedProperty As DependencyProperty = DependencyProperty.Register("PaidUnpaidDependingOnPausesDetected", GetType(Boolean), GetType(UscAutoSplitSettings), New PropertyMetadata(False))
    Public Property PaidUnpaidDependingOnPausesDetected As Boolean
        Get
            Return CBool(GetValue(PaidUnpaidDependingOnPausesDetectedProperty))
        End Get
        Set(value As Boolean)
            SetValue(PaidUnpaidDependingOnPausesDetectedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The minimum pause length, in decimal hours.
    ''' </summary>
    Public Shared ReadOnly MinimumIntervalProperty As DependencyProperty = DependencyProperty.Register("MinimumInterval", GetType(Double), GetType(UscAutoSplitSettings), New PropertyMetadata(0.0))
    ''' <summary>
    ''' The registration's default is written 0.0 so that it boxes as Double. An Integer 0 would not
    ''' match GetType(Double), and the registration would throw.
    ''' </summary>
    Public Property MinimumInterval As Double
        Get
            Return CDbl(GetValue(MinimumIntervalProperty))
        End Get
        Set(value As Double)
            SetValue(MinimumIntervalProperty, value)
        End Set
    End Property
End Class
End Namespace
