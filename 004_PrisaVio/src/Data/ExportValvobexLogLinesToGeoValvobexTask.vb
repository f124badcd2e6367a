' Writes log lines into a new SQLite database file as one features table of point rows, one row
' for each line that has both coordinates. The constructor only stores the per-machine line and
' event collections. Validate rejects an empty export or a missing output path and removes any
' existing file at that path. ExecuteProcessAsync creates the table and inserts all rows inside a
' single transaction. For each machine, it walks the lines alongside that machine's events with
' one forward-only enumerator, so each row gets the attributes of the event containing its line,
' or empty strings when no event contains it.
Imports EvneTia
Imports System.Data.SQLite
Imports PrisaVio.Processing

Namespace Data
    Public Class ExportValvobexLogLinesToGeoValvobexTask : Inherits ProcessingTask

        ''' <summary>
        ''' Every key here must also be a key of _eventsByMachine, because ExecuteProcessAsync looks
        ''' each one up with the Dictionary indexer, which throws KeyNotFoundException for a missing
        ''' key.
        ''' </summary>
        Private ReadOnly _linesByMachine As Dictionary(Of LogMachine, IEnumerable(Of ValvobexLogLine))
        ''' <summary>
        ''' The caller supplies this count; it is not counted here. It sets the progress maximum and
        ''' lets Validate reject an empty export. Steps are only performed for lines with both
        ''' coordinates, so progress can end below this value.
        ''' </summary>
        Private ReadOnly _lineCount As Long
        ''' <summary>
        ''' Each machine's events must come in the same order as its lines, because they are
        ''' consumed by an enumerator that never moves backwards.
        ''' </summary>
        Private ReadOnly _eventsByMachine As Dictionary(Of LogMachine, IEnumerable(Of ValvobexLogEvent))
        Private ReadOnly _outputPath As String

        Protected Overrides ReadOnly Property TaskDisplayName As String
            Get
                Return My.Resources.Resources.ExportGSFGIS
            End Get
        End Property

        Public Sub New(linesByMachine As Dictionary(Of LogMachine, IEnumerable(Of ValvobexLogLine)),
                       lineCount As Long,
                       eventsByMachine As Dictionary(Of LogMachine, IEnumerable(Of ValvobexLogEvent)), ByVal outputPath As String,
                       ByVal callerWindow As Windows.Window)
            MyBase.New(callerWindow)
            _linesByMachine = linesByMachine
            _lineCount = lineCount
            _eventsByMachine = eventsByMachine
            _outputPath = outputPath
        End Sub

        Protected Overrides Sub Validate()
            ' A zero count stops the export before the output file is deleted or created.
            If _lineCount = 0 Then Throw New ApplicationException(My.Resources.Resources.NoDataToExport)

            If _outputPath Is Nothing OrElse _outputPath = "" Then
                Throw New ArgumentNullException("outputPath")
            End If

            ' Removing the existing file lets CREATE TABLE features run against an empty database
            ' instead of failing on a table that already exists. A failed deletion is reported as
            ' an ApplicationException with a localized message.
            If IO.File.Exists(_outputPath) Then
                Try
                    ' should be enough because we have analyze db and if export can start, it means user accepted to overwrite
                    IO.File.Delete(_outputPath)
                Catch ex As Exception
                    Throw New ApplicationException(My.Resources.Resources.UnableToReplaceExistingFile)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Gets the string's bytes in the ISO-8859-8 encoding and reads those bytes back as UTF-8.
        ''' ASCII characters come back unchanged. The result becomes column names in both the CREATE
        ''' TABLE and the INSERT statements, so both must call this with the same resource to keep
        ''' their column names matching.
        ''' </summary>
        Public Function RemoveAccents(accentedStr As String)
            ' I need to write the VALVOBEX in UTF8 so PowerBI recognize the accent, but SQLite has no syntaxes for BLOB
            Dim iso88598Bytes As Byte() =
                Text.Encoding.GetEncoding("ISO-8859-8").GetBytes(accentedStr)
            Return Text.Encoding.UTF8.GetString(iso88598Bytes)
        End Function

        ''' <summary>
        ''' Exclusion takes precedence over approval: an excluded event is labeled Excluded even if
        ''' IsApproved is True. A null IsApproved on a non-excluded event gives an empty string.
        ''' </summary>
        Private Function GetApprobationLabel(gsflogEvent As ValvobexLogEvent) As String
            If gsflogEvent.IsExcluded Then
                Return My.Resources.Resources.Excluded
            ElseIf gsflogEvent.IsApproved.HasValue AndAlso gsflogEvent.IsApproved.Value = True Then
                Return My.Resources.Resources.Paid
            ElseIf gsflogEvent.IsApproved.HasValue AndAlso gsflogEvent.IsApproved.Value = False Then
                Return My.Resources.Resources.Unpaid
            Else
                Return ""
            End If
        End Function

        Protected Overrides Sub CleanUpAfterException()
        End Sub


        Protected Overrides Async Function ExecuteProcessAsync() As Task

            ' The maximum counts all lines, but only lines with both coordinates advance the
            ' progress.
            MaxNumberOfSteps = _lineCount

            'Open a connection to the database
            Dim filePath As String = _outputPath

            ' SQLite creates the database file when the connection opens on a path that does not
            ' exist, so the file deleted in Validate is recreated here.
            Dim builder = New SQLiteConnectionStringBuilder With {
                .DataSource = EvneTia.SQLiteHelper.GetNetworkPathCompatibleDataSource(filePath)
            }

            Using sqliteConnection As New SQLiteConnection(builder.ToString())
                Await sqliteConnection.OpenAsync()
                ' All inserts share this transaction. If anything throws before Commit, including
                ' cancellation, disposing the uncommitted transaction rolls back every row.
                Using sqliteTransaction As SQLiteTransaction = sqliteConnection.BeginTransaction()

                    ' valvobex_geometry, valvobex_objectid, valvobex_photos and valvobex_audio are declared but never
                    ' filled, so they stay NULL.
                    Using command As New SQLiteCommand($"CREATE TABLE features(layer TEXT, 
                                                                              valvobex_prj_wkid INTEGER, 
                                                                              valvobex_geometry_type TEXT, 
                                                                              valvobex_geometry BLOB,
                                                                              valvobex_geometry_json TEXT, 
                                                                              valvobex_objectid LONG, 
                                                                              valvobex_photos TEXT, 
                                                                              valvobex_audio TEXT,
                                                                              Machine TEXT, 
                                                                              X_coord DOUBLE,
                                                                              Y_coord DOUBLE, 
                                                                              Time_ TEXT, 
                                                                              Shake_Pourcentage INTEGER,
                                                                              {RemoveAccents(My.Resources.Resources.Payable)} TEXT,
                                                                              {RemoveAccents(My.Resources.Resources._Operator)} TEXT,
                                                                              {RemoveAccents(My.Resources.Resources.Worksite)} TEXT,
                                                                              {RemoveAccents(My.Resources.Resources._Event)} TEXT,
                                                                              {RemoveAccents(My.Resources.Resources.Client)} TEXT,
                                                                              {RemoveAccents(My.Resources.Resources.Comment)} TEXT);", sqliteConnection, sqliteTransaction)
                        command.ExecuteNonQuery()
                    End Using

                    Using command As New SQLiteCommand($"INSERT INTO features(layer, 
                                                                            valvobex_prj_wkid,
                                                                            valvobex_geometry_type, 
                                                                            valvobex_geometry_json,
                                                                            Machine, 
                                                                            X_coord,
                                                                            Y_coord, 
                                                                            Time_, 
                                                                            Shake_Pourcentage,
                                                                            {RemoveAccents(My.Resources.Resources.Payable)},
                                                                            {RemoveAccents(My.Resources.Resources._Operator)},
                                                                            {RemoveAccents(My.Resources.Resources.Worksite)},
                                                                            {RemoveAccents(My.Resources.Resources._Event)},
                                                                            {RemoveAccents(My.Resources.Resources.Client)},
                                                                            {RemoveAccents(My.Resources.Resources.Comment)})                                                                            
                                                        VALUES (
                                                               @layer,
                                                               @valvobex_prj_wkid,
                                                               @valvobex_geometry_type,
                                                               @valvobex_geometry_json,
                                                               @Machine,
                                                               @X_coord, 
                                                               @Y_coord, 
                                                               @Time_, 
                                                               @Shake_Pourcentage,
                                                               @Payable,
                                                               @Operator,
                                                               @Worksite,
                                                               @Event,
                                                               @Client,
                                                               @Comment
                                                               )", sqliteConnection, sqliteTransaction)

                        ' Parameters are declared once with fixed names and types, and only their
                        ' values change for each row. The placeholder names stay constant, while
                        ' the column names in the statement text come from localized resources.
                        command.Parameters.Add("@layer", DbType.String)
                        command.Parameters.Add("@valvobex_prj_wkid", DbType.Int32)
                        command.Parameters.Add("@valvobex_geometry_type", DbType.String)
                        command.Parameters.Add("@valvobex_geometry_json", DbType.String)

                        command.Parameters.Add("@Machine", DbType.String)
                        command.Parameters.Add("@X_coord", DbType.Double)
                        command.Parameters.Add("@Y_coord", DbType.Double)
                        command.Parameters.Add("@Time_", DbType.String)
                        command.Parameters.Add("@Shake_Pourcentage", DbType.Int32)
                        command.Parameters.Add("@Payable", DbType.String)
                        command.Parameters.Add("@Operator", DbType.String)
                        command.Parameters.Add("@Worksite", DbType.String)
                        command.Parameters.Add("@Event", DbType.String)
                        command.Parameters.Add("@Client", DbType.String)
                        command.Parameters.Add("@Comment", DbType.String)

                        ' The same WKID value is written on every row.
                        Dim valvobexWkId As Integer = 4326

                        For Each kvp As KeyValuePair(Of LogMachine, IEnumerable(Of ValvobexLogLine)) In _linesByMachine

                            Dim logMachine = kvp.Key
                            Dim valvobexLogLines = kvp.Value

                            ' MoveNext positions the enumerator on the machine's first event. It
                            ' is created once per machine, so every line of that machine shares
                            ' it.
                            Dim events = _eventsByMachine(logMachine).GetEnumerator()
                            events.MoveNext()

                            For Each valvobexLogLine As ValvobexLogLine In valvobexLogLines
                                ' A line missing either coordinate is skipped entirely: no row is
                                ' written and no progress step is taken.
                                If valvobexLogLine.XCoord.HasValue AndAlso valvobexLogLine.YCoord.HasValue Then

                                    command.Parameters("@layer").Value = "tracklog"
                                    command.Parameters("@valvobex_prj_wkid").Value = valvobexWkId
                                    command.Parameters("@valvobex_geometry_type").Value = "POINT"
                                    ' InvariantCulture keeps a decimal point whatever the UI
                                    ' culture is, so X = -73.5 and Y = 45.5 give {"x":-73.5,
                                    ' "y":45.5}.
                                    command.Parameters("@valvobex_geometry_json").Value = "{" +
                                                                                     String.Format(Globalization.CultureInfo.InvariantCulture, """x"":{0}, ""y"":{1}", valvobexLogLine.XCoord, valvobexLogLine.YCoord) +
                                                                                     "}"

                                    command.Parameters("@Machine").Value = valvobexLogLine.MachineName
                                    command.Parameters("@X_coord").Value = valvobexLogLine.XCoord.Value
                                    command.Parameters("@Y_coord").Value = valvobexLogLine.YCoord.Value
                                    command.Parameters("@Time_").Value = valvobexLogLine.TimeStamp.ToString("yyyy MM dd HH:mm:ss")
                                    command.Parameters("@Shake_Pourcentage").Value = valvobexLogLine.ShakePercent

                                    ' This skips every event the current line falls after,
                                    ' stopping at the first event the line does not fall after, or
                                    ' at the last event. Because the enumerator is never reset,
                                    ' later lines continue from where earlier lines left it.
                                    While events.Current IsNot Nothing AndAlso events.Current.IsLineAfterEvent(valvobexLogLine)
                                        If Not events.MoveNext() Then
                                            Exit While
                                        End If
                                    End While
                                    ' With events E1 and E2 and a line that falls after E1 but
                                    ' inside E2, the loop above moves to E2 and the row takes E2's
                                    ' attributes. The next line then starts its check at E2.
                                    If events.Current IsNot Nothing AndAlso events.Current.IsLineInEvent(valvobexLogLine) Then
                                        command.Parameters("@Payable").Value = GetApprobationLabel(events.Current)
                                        command.Parameters("@Operator").Value = events.Current.Operator
                                        command.Parameters("@Worksite").Value = events.Current.Worksite
                                        command.Parameters("@Event").Value = events.Current.EventType
                                        command.Parameters("@Client").Value = events.Current.Client
                                        command.Parameters("@Comment").Value = events.Current.Comment
                                    Else
                                        ' A line outside every event gets empty strings rather
                                        ' than NULL in the six event columns.
                                        command.Parameters("@Payable").Value = ""
                                        command.Parameters("@Operator").Value = ""
                                        command.Parameters("@Worksite").Value = ""
                                        command.Parameters("@Event").Value = ""
                                        command.Parameters("@Client").Value = ""
                                        command.Parameters("@Comment").Value = ""
                                    End If

                                    command.ExecuteNonQuery()

                                    PerformStep()
                                    ' Cancellation is checked after each inserted row, and the
                                    ' exception it throws leaves the transaction uncommitted.
                                    CancellationTokenSource.Token.ThrowIfCancellationRequested()
                                End If
                            Next
                        Next
                    End Using
                    ' Commit only runs after every machine and line has been processed.
                    sqliteTransaction.Commit()
                End Using
            End Using

        End Function
    End Class
End Namespace
