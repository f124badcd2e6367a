' Stand-in for the up-down editors of Xceed's Xceed.Wpf.Toolkit.dll: IntegerUpDown, DoubleUpDown, TimeSpanUpDown,
' DateTimeUpDown, DateTimePicker, their enumerations and SpinEventArgs. Plain controls holding their values.

Imports Xceed.Wpf.Toolkit.Primitives

Namespace Xceed.Wpf.Toolkit

    Public Enum AutoSelectBehavior
        Never
        OnFocus
    End Enum

    Public Enum DateTimePart
        Minute
    End Enum

    Public Enum DateTimeFormat
        LongTime
        Custom
    End Enum

    Public Class SpinEventArgs
        Inherits EventArgs
    End Class

    Public Class IntegerUpDown
        Inherits UpDownBase(Of Integer?)
    End Class

    Public Class DoubleUpDown
        Inherits UpDownBase(Of Double?)

        Public Shared ReadOnly IncrementProperty As DependencyProperty = DependencyProperty.Register("Increment", GetType(Double?), GetType(DoubleUpDown))

        Public Property Increment As Double?
            Get
                Return CType(GetValue(IncrementProperty), Double?)
            End Get
            Set(value As Double?)
                SetValue(IncrementProperty, value)
            End Set
        End Property

    End Class

    Public Class TimeSpanUpDown
        Inherits UpDownBase(Of TimeSpan?)

        ''' <summary>
        ''' The part of the time the spinner changes.
        ''' </summary>
        Public Property CurrentDateTimePart As DateTimePart
    End Class

    Public Class DateTimeUpDown
        Inherits UpDownBase(Of Date?)

        Public Shared ReadOnly FormatProperty As DependencyProperty = DependencyProperty.Register("Format", GetType(DateTimeFormat), GetType(DateTimeUpDown))

        Public Property Format As DateTimeFormat
            Get
                Return CType(GetValue(FormatProperty), DateTimeFormat)
            End Get
            Set(value As DateTimeFormat)
                SetValue(FormatProperty, value)
            End Set
        End Property

    End Class

    Public Class DateTimePicker
        Inherits DateTimeUpDown
    End Class

End Namespace
