' Reads SQLite log databases. ParseValvobexLogDBFile opens the file and walks the Shakes table,
' building one ValvobexLogLine for each row that has a machine ID, a machine name and a timestamp.
' For each such row it converts the stored UTC time to the caller's time zone and reduces the
' comma-separated shake string to a weighted percentage. GetCommentIfExists opens its own
' connection, uses GetListOfTableNames to confirm a Comment table exists, and returns the first
' row's Comment or Nothing. Every connection, command and reader is disposed through Using blocks.
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Turns each row of the Shakes table into a ValvobexLogLine, and also reads the optional Comment table.
''' </summary>
Public Class ValvobexLogDBParser

    '''<summary>Parses a geogsf or gsflogDB or logpkg file </summary>
    Public Shared Function ParseValvobexLogDBFile(ByVal filePath As String, ByVal timeZone As TimeZoneInfo) As List(Of ValvobexLogLine)

        Dim output As New List(Of ValvobexLogLine)


        '1. Connect to SQLite database.
        '===================================================================================
        Dim connectionStringBuilder = New SQLiteConnectionStringBuilder()
        connectionStringBuilder.DataSource = SQLiteHelper.GetNetworkPathCompatibleDataSource(filePath)
        Using connection As SQLiteConnection = New SQLiteConnection(connectionStringBuilder.ToString())

            ' The connection must be open before any command below executes.
            connection.Open()

            '2. Gets the shake 
            '=============================================================================================================
            Using DBQuery As SQLiteCommand = New SQLiteCommand("SELECT * FROM Shakes;", connection)

                Using reader As SQLiteDataReader = DBQuery.ExecuteReader()

                    ' Ordinals are resolved once before the loop, so each row reads its columns by
                    ' index instead of looking up names repeatedly.
                    Dim machineIDordinal As Integer = reader.GetOrdinal("MachineID")
                    Dim machineNameOrdinal As Integer = reader.GetOrdinal("MachineName")
                    Dim TimeStampOrdinal As Integer = reader.GetOrdinal("TimeStamp")
                    Dim xCoordOrdinal As Integer = reader.GetOrdinal("Longitude")
                    Dim yCoorOrdinal As Integer = reader.GetOrdinal("Latitude")
                    Dim shakeStringOrdinal As Integer = reader.GetOrdinal("ShakeString")
                    Dim machineTypeOrdinal As Integer = reader.GetOrdinal("TypeMachine")
                    Dim workTypeOrdinal As Integer = reader.GetOrdinal("WorkType")
                    Dim workDescriptionOrdinal As Integer = reader.GetOrdinal("WorkDescription")
                    Dim workSiteOridinal As Integer = reader.GetOrdinal("WorkSite")
                    Dim operatorOrdinal As Integer = reader.GetOrdinal("Operator")

                    'New oridinals as of version 3
                    Dim batteryLevelOrdinal = reader.GetOrdinal("Battery")
                    ' These two ordinals are compared with -1 further down, so a value of -1
                    ' leaves the battery and pdop defaults in place.
                    Dim pdopOrdinal = reader.GetOrdinal("Pdop")


                    ' Group 1 captures the digits before the percent sign and group 2 the letters
                    ' after "Plugged:". The trailing comma is required, so "Battery Level: 85%,
                    ' Plugged: USB," yields 85 and USB, while text without the comma does not
                    ' match.
                    Dim batteryRegex = New Regex("Battery Level: ([0-9]+)%, Plugged: ([a-zA-Z]+),")


                    Do While reader.Read()

                        ' ItemNoDbNull returns Nothing for DBNull, and the Object result is
                        ' implicitly converted to String or DateTime?, so a null ID, name or
                        ' timestamp leads to the row being skipped below.
                        Dim machineID As String = reader.ItemNoDbNull(machineIDordinal)
                        Dim machineName As String = reader.ItemNoDbNull(machineNameOrdinal)
                        Dim shakeTimeStampUtc As DateTime? = reader.ItemNoDbNull(TimeStampOrdinal)
                        Dim shakeXcoord As Object = reader.ItemNoDbNull(xCoordOrdinal)
                        Dim shakeYcoor As Object = reader.ItemNoDbNull(yCoorOrdinal)
                        Dim shakeStringh As Object = reader.ItemNoDbNull(shakeStringOrdinal)
                        Dim machineType As Object = reader.ItemNoDbNull(machineTypeOrdinal)
                        Dim workType As Object = reader.ItemNoDbNull(workTypeOrdinal)
                        Dim workDescription As Object = reader.ItemNoDbNull(workDescriptionOrdinal)
                        Dim workSite As Object = reader.ItemNoDbNull(workSiteOridinal)
                        Dim theOperator As Object = reader.ItemNoDbNull(operatorOrdinal)

                        ' Rows missing any of these three values are dropped without error;
                        ' coordinates, shake string and the other fields may still be Nothing.
                        If machineID IsNot Nothing AndAlso machineName IsNot Nothing AndAlso shakeTimeStampUtc.HasValue Then

                            'Converts the time stamp to the proper timeZone
                            shakeTimeStampUtc = DateTime.SpecifyKind(shakeTimeStampUtc.Value, DateTimeKind.Utc)
                            ' The value has just been forced to Utc kind, so ConvertTimeFromUtc
                            ' will not reject it as a Local time whatever kind the reader
                            ' produced.
                            Dim shakeTimeStampLocal As DateTime = TimeZoneInfo.ConvertTimeFromUtc(shakeTimeStampUtc.Value, timeZone)
                            ' This is the same formula as ToDecimalHours, applied to local time;
                            ' 08:15:00 gives 8.25.
                            Dim shakeTimeStampAsDecimalHour As Double = shakeTimeStampLocal.Hour + (shakeTimeStampLocal.Minute / 60.0) + shakeTimeStampLocal.Second / 3600.0

                            ' Keys are deviation values and values are summed counts, so a
                            ' deviation that appears several times in the string is merged into
                            ' one entry.
                            Dim shakeDevDictionary As New Dictionary(Of Double, Integer)

                            'Gets the shake percent value.
                            For Each singleShake As String In CStr(If(shakeStringh, "")).Split(",")

                                ' Each entry is expected as value:count. First and Last take the
                                ' two sides, so an entry without a colon feeds the same text to
                                ' both parses.
                                Dim singleShakeAsDevAndPeaceCount = singleShake.Split(":")
                                Dim devValue As Double
                                Dim valueCount As Integer

                                ' Negative deviations are clamped to zero. An entry whose first
                                ' part does not parse is skipped, such as the single empty entry
                                ' produced by an empty or missing shake string.
                                If Double.TryParse(singleShakeAsDevAndPeaceCount.First, NumberStyles.Any, CultureInfo.InvariantCulture, devValue) Then
                                    devValue = Math.Max(0, devValue)

                                    If Integer.TryParse(singleShakeAsDevAndPeaceCount.Last, NumberStyles.Any, CultureInfo.InvariantCulture, valueCount) Then

                                        If Not shakeDevDictionary.ContainsKey(devValue) Then shakeDevDictionary.Add(devValue, 0)
                                        shakeDevDictionary(devValue) += valueCount

                                    End If
                                End If

                            Next

                            ' The result is a count-weighted mean of deviations times 100. For
                            ' "0.2:3,0.6:1" the total is 4, so 0.2×0.75 + 0.6×0.25 = 0.3, which
                            ' gives 30.
                            Dim totalValueCount As Double = shakeDevDictionary.Values.Sum()
                            Dim shakePercent As Integer = 0

                            ' A zero total, meaning no valid entries, leaves the percent at 0 and
                            ' avoids dividing by zero.
                            If totalValueCount > 0 Then
                                shakePercent = CInt(shakeDevDictionary.Sum(Function(s) s.Key * (s.Value / totalValueCount)) * 100)
                            End If
                            'End of get shake percent..

                            ' 1.4.1.2
                            'Patch to display battery events on import in device. If the worktype is of type Pause. Set the final work type to the type of device.
                            'If the type of device is null then it is set to default.
                            If workType = "VALVOBEX_PAUSE" Then
                                ' Only pause rows reach here; their work type becomes the machine
                                ' type, or "default" when that is Nothing or empty.
                                If String.IsNullOrEmpty(machineType) Then
                                    workType = "default"
                                Else
                                    workType = machineType
                                End If
                            End If


                            'VALVOBEX_IMPORT 3.0
                            'Iterates through older log db file without the battery state and pdop.
                            '===================================================================================

                            Dim batteryLevel = -1
                            ' When the column is absent or its text fails the pattern, the line
                            ' keeps a battery level of -1 and counts as plugged in.
                            Dim isPluggedIn = True
                            If batteryLevelOrdinal > -1 Then
                                ' A DBNull battery value becomes an empty string, which never
                                ' matches the pattern.
                                Dim batteryMatch = batteryRegex.Match(reader.ItemNoDbNull(batteryLevelOrdinal, "").ToString())
                                If batteryMatch.Success Then
                                    ' The TryParse result is ignored; if the digit run overflows
                                    ' Integer, batteryLevel ends up 0 instead of -1.
                                    Integer.TryParse(batteryMatch.Groups(1).Value, batteryLevel)

                                    ' Only the exact uppercase text UNPLUGGED counts as unplugged;
                                    ' any other word counts as plugged in.
                                    isPluggedIn = Not batteryMatch.Groups(2).Value = "UNPLUGGED"
                                End If

                            End If

                            Dim pdop As Double = 0.0
                            If pdopOrdinal > -1 Then

                                ' DBNull gives the 0.0 default, and the returned Object is
                                ' converted to Double implicitly.
                                pdop = reader.ItemNoDbNull(pdopOrdinal, 0.0)

                            End If
                            '===================================================================================


                            output.Add(New ValvobexLogLine(shakeXcoord, shakeYcoor,
                                                  shakeTimeStampLocal,
                                                  shakeTimeStampUtc.Value,
                                                  shakeTimeStampAsDecimalHour,
                                                  machineName,
                                                  shakeStringh,
                                                  shakePercent,
                                                  machineType,
                                                  machineID,
                                                  workType,
                                                  workDescription,
                                                  Nothing,
                                                  workSite,
                                                  theOperator, batteryLevel, isPluggedIn, pdop))

                        End If


                    Loop

                End Using

            End Using

        End Using


        ' The query has no ORDER BY, so lines keep whatever order SQLite returns them in.
        Return output

    End Function
    ''' <summary>
    ''' Gets the comment from the valvobexLogDB.
    ''' </summary>
    ''' <param name="filePath"></param>
    ''' <returns></returns>
    Public Shared Function GetCommentIfExists(ByVal filePath As String) As String
        ' This stays unassigned until a non-null comment is read; every path without one returns
        ' Nothing early.
        Dim output As String
        '1 Connexxion sqllight 
        Dim connectionStringBuilder = New SQLiteConnectionStringBuilder()
        connectionStringBuilder.DataSource = SQLiteHelper.GetNetworkPathCompatibleDataSource(filePath)
        Using connection As SQLiteConnection = New SQLiteConnection(connectionStringBuilder.ToString())
            connection.Open()
            '2 get the list of the table name 
            Dim tableNames As List(Of String) = GetListOfTableNames(connection)
            'Look for the comment table
            If Not tableNames.Contains("Comment") Then
                ' A missing Comment table is not an error. List.Contains is case-sensitive, so the
                ' table name must match exactly.
                Return Nothing
            End If
            '3 Query the comment table.
            Using DBQuery As SQLiteCommand = New SQLiteCommand("SELECT * FROM Comment;", connection)
                '4 Iterrate trough results 
                Using reader As SQLiteDataReader = DBQuery.ExecuteReader()
                    ' Only the first row is used; an empty table yields Nothing and any further
                    ' rows are ignored.
                    If Not reader.Read() Then
                        Return Nothing
                    End If
                    ' The column is read by name, so the table must have a column called Comment.
                    Dim stringcom As Object = reader("Comment")
                    If IsDBNull(stringcom) Then
                        Return Nothing
                    End If
                    output = stringcom.ToString()

                End Using
            End Using
        End Using

        Return output
    End Function
    ''' <summary>
    '''display the liste de table name stoque dans la DB
    ''' </summary>
    ''' <returns>List of string</returns>
    Public Shared Function GetListOfTableNames(ByVal sqLiteConnection As SQLiteConnection) As List(Of String)
        Dim listOfTable As New List(Of String)
        ' Filtering sqlite_master on type 'table' leaves out indexes, views and triggers.
        Using DBQuery As SQLiteCommand = New SQLiteCommand("SELECT * FROM sqlite_master WHERE type='table';", sqLiteConnection)
            Using reader As SQLiteDataReader = DBQuery.ExecuteReader()
                While reader.Read
                    ' The caller passes in the connection and keeps ownership of it; this method
                    ' only disposes its own command and reader.
                    listOfTable.Add(reader("name").ToString())
                End While
            End Using
        End Using
        Return listOfTable
    End Function


End Class
