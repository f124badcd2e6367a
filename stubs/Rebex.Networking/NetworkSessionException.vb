' Stand-in for Rebex.Net.NetworkSessionException (Rebex.Networking.dll), the error of a failed network session. Nothing
' in the stand-ins throws it; the program only catches it.

Namespace Rebex.Net

    Public Class NetworkSessionException
        Inherits Exception
    End Class

End Namespace
