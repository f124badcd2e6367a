' Derives a date and a machine from a log file name of the form year_month_day_name_id with a
' .gsflogdb or .logpkg extension. Waypoint-suffixed names are first mapped back to that form.
' FromFileName returns Nothing for any name that does not fit or that yields an impossible date.
Imports System.IO
Imports System.Text.RegularExpressions

Public Class ValvobexLogFileInfo


#Region "Shared props"

    ''' <summary>
    ''' VALVOBEXLog file extensions.
    ''' These are the file extensions that are associated with GSFLOG data. 
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property GSFLOG_FILE_EXTENSIONS As String() = {".gsflogdb", ".logpkg"}

    ''' <summary>
    ''' Suffix used when converting old gsflogDB files to waypoint.
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property GSFLOG_WAYPOINT_SUFFIX As String = "_waypoint.geogsf"


#End Region


#Region "Props"

    Public ReadOnly Property [Date] As Date
    Public ReadOnly Property Machine As LogMachine
#End Region

#Region "Functs"

    Private Sub New(ByVal [date] As Date, ByVal machineName As String, machineID As String)
        Me._Date = [date]
        Me._Machine = New LogMachine(machineID, machineName)
    End Sub

    Public Shared Function FromFileName(ByVal fileName As String) As ValvobexLogFileInfo

        Try

            ' The suffix test here ignores case, but Replace below swaps only an exact lowercase
            ' occurrence of the suffix.
            If fileName.ToLower.EndsWith(ValvobexLogFileInfo.GSFLOG_WAYPOINT_SUFFIX) Then
                fileName = fileName.Replace(ValvobexLogFileInfo.GSFLOG_WAYPOINT_SUFFIX, ".gsflogdb")
            End If

            ' The pattern is unanchored, so a full path also matches. Greedy groups split on the
            ' last underscore: for a tail of _Big_Rig_42.gsflogdb, the name captures Big_Rig and
            ' the ID captures 42.
            Dim match = Regex.Match(fileName, "(\d\d\d\d)_(\d\d)_(\d\d)_(.*)_(.*)\.(?:gsflogdb|logpkg)")

            If Not match.Success Then
                Return Nothing
            End If

            Dim year = Integer.Parse(match.Groups(1).Value)
            Dim month = Integer.Parse(match.Groups(2).Value)
            Dim day = Integer.Parse(match.Groups(3).Value)

            Dim machineName = match.Groups(4).Value
            Dim machineID = match.Groups(5).Value

            Return New ValvobexLogFileInfo(New Date(year, month, day), machineName, machineID)

        Catch ex As Exception
            ' An impossible date, such as month 13, makes the Date constructor throw; that
            ' exception, like any other here, becomes Nothing.
            Return Nothing
        End Try

    End Function
#End Region

End Class
