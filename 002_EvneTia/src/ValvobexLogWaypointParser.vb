' Reads the rows of an SQLite file's features table whose layer is 'Waypoint' and turns each into
' a ValvobexLogWaypoint, converting the stored time from UTC into the given time zone. UNC paths
' are adjusted through SQLiteHelper before the connection opens. Alternative coordinate column
' names are tried in turn, and a row that fails to convert is dropped by the per-row catch.
Imports System.Data.SQLite
Public Class ValvobexLogWaypointParser

    Public Shared Function ParseValvobexLogWaypointFile(filePath As String, timeZone As TimeZoneInfo) As List(Of ValvobexLogWaypoint)

        Dim waypoints As New List(Of ValvobexLogWaypoint)

        Dim sQLiteConnectionStringBuilder As New SQLiteConnectionStringBuilder() With {
                    .DataSource = SQLiteHelper.GetNetworkPathCompatibleDataSource(filePath)
        }

        Using connection As New SQLiteConnection(sQLiteConnectionStringBuilder.ConnectionString)
            connection.Open()

            Using command As New SQLiteCommand("SELECT * FROM features WHERE layer='Waypoint';", connection)

                Using reader As SQLiteDataReader = command.ExecuteReader()

                    While reader.Read()
                        ' An exception while reading a row, such as a missing or unconvertible
                        ' column, discards only that row; reading continues with the next.
                        Try
                            Dim machineID As String
                            ' The column set is the same for every row, so a missing machine_id
                            ' ends the loop on the first row and the result is empty.
                            If HasColumn(reader, "machine_id") Then
                                machineID = reader("machine_id")
                            Else
                                Exit While
                            End If

                            Dim machineName As String = reader("machine_name")
                            ' If Dtime yields Nothing, the .Value call below throws and the catch
                            ' skips the row.
                            Dim dtime As Date? = reader.ItemNoDbNull("Dtime")

                            ' The stored value is treated as UTC whatever its Kind, because
                            ' ConvertTimeFromUtc rejects a value whose Kind is Local.
                            dtime = DateTime.SpecifyKind(dtime.Value, DateTimeKind.Utc)
                            Dim timestamp As Date = TimeZoneInfo.ConvertTimeFromUtc(dtime.Value, timeZone)

                            Dim xCoord As Double
                            ' XCoord is preferred and X_Coord is tried only after it; a row with
                            ' neither is skipped.
                            If reader.GetOrdinal("XCoord") <> -1 Then
                                xCoord = reader.ItemNoDbNull("XCoord")
                            ElseIf reader.GetOrdinal("X_Coord") <> -1 Then
                                xCoord = reader.ItemNoDbNull("X_Coord")
                            Else
                                Continue While
                            End If

                            Dim yCoord As Double
                            If reader.GetOrdinal("YCoord") <> -1 Then
                                yCoord = reader.ItemNoDbNull("YCoord")
                            ElseIf reader.GetOrdinal("Y_Coord") <> -1 Then
                                yCoord = reader.ItemNoDbNull("Y_Coord")
                            Else
                                Continue While
                            End If
                            Dim label As String = reader.ItemNoDbNull("Ident")
                            Dim color As String = reader.ItemNoDbNull("COULEUR")

                            waypoints.Add(New ValvobexLogWaypoint(machineID, machineName, timestamp, xCoord, yCoord, label, color))
                        Catch ex As Exception

                        End Try
                    End While

                End Using
            End Using
        End Using


        ' Waypoints come back in the order the reader returned them, with no sorting applied.
        Return waypoints

    End Function

    ''' <summary>
    ''' Matches column names case-insensitively by lowering both sides, scanning the reader's schema
    ''' table on every call.
    ''' </summary>
    Public Shared Function HasColumn(Reader As Data.Common.DbDataReader, ColumnName As String) As Boolean
        Return Reader.GetSchemaTable().Rows.OfType(Of DataRow)().Select(Function(r) r("ColumnName").ToString().ToLower()).Contains(ColumnName.ToLower())
    End Function

End Class
