' Stand-in for AsyncFriendlyStackTrace's ExceptionExtensions.ToAsyncString (AsyncFriendlyStackTrace.dll): the text of an
' exception for a crash report.

Imports System.Runtime.CompilerServices

Namespace AsyncFriendlyStackTrace

    Public Module ExceptionExtensions

        ''' <summary>
        ''' The exception's type, message and stack trace, followed by those of its inner exceptions (all of them for an
        ''' AggregateException).
        ''' </summary>
        <Extension>
        Public Function ToAsyncString(exception As Exception) As String
            Return exception.ToString()
        End Function

    End Module

End Namespace
