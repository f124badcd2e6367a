' Exports log lines with both coordinates as point features in one shapefile, merged across all
' machines. Each point's attributes include those of the event it falls in, if any. Validate
' rejects empty input and deletes any existing files that share the output's base name.
' ExecuteProcessAsync builds the features lazily, so the event matching, progress steps and
' cancellation checks all run while the writer enumerates them. A .prj file declaring WGS 1984
' geographic coordinates is written afterwards.
Imports System.IO
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Geometries.Implementation
Imports NetTopologySuite.IO.Esri
Imports EvneTia
Imports PrisaVio.Processing

Namespace Data
Public Class ExportValvobexLogLinesToShapefile
    Inherits ProcessingTask

    ''' <summary>
    ''' Every key here must also be in _eventsByMachine, or the lookup in ExecuteProcessAsync throws
    ''' KeyNotFoundException.
    ''' </summary>
    Private ReadOnly _linesByMachine As Dictionary(Of LogMachine, IEnumerable(Of ValvobexLogLine))
    ''' <summary>
    ''' Used as the progress maximum.
    ''' </summary>
    Private ReadOnly _lineCount As Long
    ''' <summary>
    ''' Each machine's events are walked forward only, once, alongside its lines, so they must be in
    ''' the same time order as the lines.
    ''' </summary>
    Private ReadOnly _eventsByMachine As Dictionary(Of LogMachine, IEnumerable(Of ValvobexLogEvent))
    Private ReadOnly _outputPath As String

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get

            Return My.Resources.ExportationDesDonnées

        End Get
    End Property

    ''' <summary>
    ''' lineCount comes from the caller, not from the lines, and only lines with both coordinates
    ''' call PerformStep, so progress can end below its maximum.
    ''' </summary>
    Public Sub New(linesByMachine As Dictionary(Of LogMachine, IEnumerable(Of ValvobexLogLine)), lineCount As Long, eventsByMachine As Dictionary(Of LogMachine, IEnumerable(Of ValvobexLogEvent)), outputPath As String, callerWindow As System.Windows.Window)

        MyBase.New(callerWindow)

        _linesByMachine = linesByMachine
        _eventsByMachine = eventsByMachine
        _outputPath = outputPath
        _lineCount = lineCount

    End Sub

    Protected Overrides Sub Validate()

        ' A count of zero stops the export with a message meant for the user, before any file is
        ' touched.
        If _lineCount = 0 Then
            Throw New ApplicationException(My.Resources.NoDataToExport)
        End If

        If _outputPath Is Nothing OrElse _outputPath = "" Then
            Throw New ArgumentNullException("outputPath")
        End If

        ' Removes every file sharing the base name, for example out.shp, out.dbf and out.prj for
        ' out.shp, so no stale sidecar remains. A file that cannot be deleted is reported as an
        ' ApplicationException.
        For Each ext As String In {".shp", ".shx", ".dbf", ".prj", ".sbn", ".sbx", ".fbn", ".fbx"}
            If IO.File.Exists(IO.Path.ChangeExtension(_outputPath, ext)) Then
                Try
                    IO.File.Delete(IO.Path.ChangeExtension(_outputPath, ext))
                Catch ex As Exception
                    Throw New ApplicationException(My.Resources.UnableToReplaceExistingFile)
                End Try
            End If
        Next

    End Sub

    ''' <summary>
    ''' Characters the ISO-8859-8 code page cannot represent are altered by the encoder's fallback,
    ''' and the bytes are then decoded as UTF-8. Only the first 10 characters are kept, which
    ''' matches the dBase field-name limit, so "Commentaire" becomes "Commentair". Two names that
    ''' are equal after truncation write to the same attribute key.
    ''' </summary>
    Public Function SanitizeName(accentedStr As String) As Object
        Dim iso88598Bytes() As Byte
        iso88598Bytes = System.Text.Encoding.GetEncoding("ISO-8859-8").GetBytes(accentedStr)

        Dim utf8Str As String
        utf8Str = System.Text.Encoding.UTF8.GetString(iso88598Bytes)

        Return String.Join("", utf8Str.Take(10))
    End Function

    Protected Overrides Function ExecuteProcessAsync() As Task

        MaxNumberOfSteps = _lineCount
        ' Stays Nothing when _linesByMachine is empty, and WriteAllFeatures then throws.
        Dim features As IEnumerable(Of Feature)

        For Each kvp In _linesByMachine

            Dim lines = kvp.Value
            Dim machine = kvp.Key
            ' Positions the enumerator on this machine's first event before any line is matched.
            Dim events = _eventsByMachine(machine)
            Dim rowEnumerator = events.GetEnumerator
            rowEnumerator.MoveNext()

            ' Select is deferred. This lambda, the progress steps and the cancellation checks run
            ' only when WriteAllFeatures enumerates features, and each pass shares this
            ' rowEnumerator.
            Dim temp As IEnumerable(Of Feature) = lines.Where(Function(l) l.XCoord.HasValue AndAlso l.YCoord.HasValue).Select(
                                                     Function(line As ValvobexLogLine) As Feature
                                                         Dim myattr As New Dictionary(Of String, Object)()

                                                         myattr("Machine") = line.MachineName
                                                         myattr("X_coord") = line.XCoord.Value
                                                         myattr("Y_coord") = line.YCoord.Value
                                                         myattr("Time_") = line.TimeStamp.ToString("yyyy MM dd HH:mm:ss")
                                                         myattr("ShakePct") = line.ShakePercent

                                                         ' Skips events that this line is already past, so
                                                         ' each event is passed only once across all of the
                                                         ' machine's lines.
                                                         While rowEnumerator.Current IsNot Nothing AndAlso rowEnumerator.Current.IsLineAfterEvent(line)
                                                             If Not rowEnumerator.MoveNext Then
                                                                 Exit While
                                                             End If
                                                         End While

                                                         Dim approbationStr As String = ""
                                                         Dim operatorStr As String = ""
                                                         Dim worksiteStr As String = ""
                                                         Dim eventTypeStr As String = ""
                                                         Dim clientStr As String = ""
                                                         Dim commentStr As String = ""

                                                         ' A line outside the current event keeps blank event
                                                         ' attributes.
                                                         If rowEnumerator.Current IsNot Nothing AndAlso rowEnumerator.Current.IsLineInEvent(line) Then
                                                             approbationStr = GetApprobationLabel(rowEnumerator.Current)
                                                             operatorStr = rowEnumerator.Current.Operator
                                                             worksiteStr = rowEnumerator.Current.Worksite
                                                             eventTypeStr = rowEnumerator.Current.EventType
                                                             clientStr = rowEnumerator.Current.Client
                                                             commentStr = rowEnumerator.Current.Comment
                                                         End If

                                                         ' The If replaces Nothing with an empty string, so
                                                         ' no attribute value in the table is null.
                                                         myattr(SanitizeName(My.Resources.Paid)) = If(approbationStr, "")
                                                         myattr(SanitizeName(My.Resources._Operator)) = If(operatorStr, "")
                                                         myattr(SanitizeName(My.Resources.Worksite)) = If(worksiteStr, "")
                                                         myattr(SanitizeName(My.Resources._Event)) = If(eventTypeStr, "")
                                                         myattr(SanitizeName(My.Resources.Client)) = If(clientStr, "")
                                                         myattr(SanitizeName(My.Resources.Comment)) = If(commentStr, "")

                                                         'create the geometry and feature
                                                         Dim seq As CoordinateSequence = CoordinateArraySequenceFactory.Instance.Create(1, 2)
                                                         seq.SetOrdinate(0, Ordinate.X, line.XCoord.Value)
                                                         seq.SetOrdinate(0, Ordinate.Y, line.YCoord.Value)

                                                         Dim shapePoint = New Point(seq, GeometryFactory.Default)
                                                         ' These run once per feature during
                                                         ' WriteAllFeatures, so a cancellation request stops
                                                         ' the write partway through.
                                                         PerformStep()

                                                         CancellationTokenSource.Token.ThrowIfCancellationRequested()

                                                         Return New Feature(shapePoint, New AttributesTable(myattr))

                                                     End Function)

            ' Concat keeps all machines lazy and sends them to a single output file.
            If features Is Nothing Then
                features = temp
            Else
                features = features.Concat(temp)
            End If

        Next kvp

        'write the shp, shx and dbf files
        ' The field layout comes from the first feature, so this throws when no line has
        ' coordinates.
        Shapefile.WriteAllFeatures(features, IO.Path.Combine(IO.Path.GetDirectoryName(_outputPath), IO.Path.GetFileNameWithoutExtension(_outputPath)))

        'write the prj file
        Using writer2 As StreamWriter = New StreamWriter(Path.Combine(Path.GetDirectoryName(_outputPath), Path.GetFileNameWithoutExtension(_outputPath)) & ".prj")
            ' Declares the coordinates as WGS 1984 degrees, whatever units X and Y actually hold.
            writer2.Write("GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]")
        End Using

        ' All work above runs synchronously, so the returned task is already complete.
        Return Task.CompletedTask

    End Function

    ''' <summary>
    ''' Exclusion takes precedence, so an excluded event is labelled Excluded even when it is
    ''' approved.
    ''' </summary>
    Private Function GetApprobationLabel(gsflogEvent As ValvobexLogEvent) As String
        If gsflogEvent.IsExcluded Then
            Return My.Resources.Excluded
        ElseIf gsflogEvent.IsApproved Then
            Return My.Resources.Paid
        ElseIf Not gsflogEvent.IsApproved Then
            Return My.Resources.Unpaid
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Nothing is removed here, so files written before a failure remain on disk.
    ''' </summary>
    Protected Overrides Sub CleanUpAfterException()
    End Sub

End Class
End Namespace
