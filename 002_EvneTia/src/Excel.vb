' Fills an Excel template through FlexCel with log events and adjustments, then saves the result
' as a new workbook. ExportData writes one Data-sheet row per non-excluded event and per
' adjustment. It then copies the Machine template sheet once per machine group and fills that
' sheet's named cells and chart placeholders, adds one sheet per chart picture, and writes summary
' names on sheet 1 before saving. ExportRawData writes only the Data rows and takes each entry's
' DbWeek from a dictionary. Both need a sheet named Data with a sheet-level range Data, whose row
' 2 is copied to make room.
Imports System.IO
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports FlexCel.Core
Imports FlexCel.XlsAdapter

''' <summary>
''' Every member is Shared and no state is kept between calls; each export works on its own XlsFile
''' opened from the template path.
''' </summary>
Public Class Excel

    ''' <summary>
    ''' Order matters here: Data rows are written while Data is the active sheet, machine sheets are
    ''' then copied from Machine, chart sheets are appended after the last machine sheet, and sheet
    ''' 1 is filled last. dbWeeksPerMachine must hold a key for every machine of every event and
    ''' adjustment, or the indexer throws; a key may map to Nothing.
    ''' </summary>
    Public Shared Sub ExportData(
                                outputPath As String,
                                templatePath As String,
                                week As LogWeek,
                                dbWeeksPerMachine As Dictionary(Of LogMachine, DbWeek),
                                valvobexLogEvents As List(Of ValvobexLogEvent),
                                valvobexLogEventAdjustments As List(Of ValvobexLogEventAdjustment),
                                customColumns As List(Of CustomColumn),
                                dbMachines As List(Of DbMachine),
                                statistics As List(Of ValvobexLogStatistics),
                                chartsByMachine As Dictionary(Of LogMachine, Dictionary(Of DateTime, String)),
                                worksites As List(Of Worksite),
                                FirstDayOfWeek As DayOfWeek,
                                weekNumberAdjustment As Integer)


        Dim xlsFile As New XlsFile(templatePath, True)

        ' Throws ApplicationException with a localized message if the template has no Data sheet,
        ' so a wrong template fails before any row is written.
        ValidateAndSetActiveSheet(xlsFile, "Data")
        Dim dataNamedRange = xlsFile.GetNamedRange("Data", xlsFile.ActiveSheet)
        ' Excluded events are counted here although the row loop skips them, so the range can keep
        ' blank rows at its end.
        Dim entryCount = valvobexLogEvents.Count + valvobexLogEventAdjustments.Count

        ' The range grows only because each insert lands inside it and is re-read on every pass.
        ' Example: a range over rows 1 to 2 (difference 1) with 3 entries takes two inserts to
        ' reach a difference of 3. Each insert copies A2:T2, so the new rows keep row 2's formats
        ' and formulas.
        Do While dataNamedRange.Bottom - dataNamedRange.Top < entryCount
            xlsFile.InsertAndCopyRange(New TXlsCellRange("A2:T2"), 2, 1, 1, TFlxInsertMode.ShiftRowDown)
            dataNamedRange = xlsFile.GetNamedRange("Data", xlsFile.ActiveSheet)
        Loop


        ' Custom column headers go in row 1 from column 20 on, in list order; the row loops below
        ' reuse the same position so values line up with these headers.
        Dim customColumnCount = 0
        For Each customColumn In customColumns
            xlsFile.SetCellValue(1, 20 + customColumnCount, customColumn.Name)
            customColumnCount += 1
        Next

        ' Collects each distinct DbMachine met in events and adjustments; it can hold Nothing when
        ' a machine name has no match, which the contractor summary filters out.
        Dim machines As New List(Of DbMachine)
        Dim i = 2
        For Each log In valvobexLogEvents
            ' Excluded events get no row; i only advances for written rows, so rows stay
            ' contiguous.
            If log.IsExcluded Then Continue For
            Dim eventTypeLabel = log.EventType
            If eventTypeLabel = "VALVOBEX_NO_DATA" Then eventTypeLabel = My.Resources.NoData
            ' Machines are matched by name only; the first DbMachine with that name wins, and
            ' Nothing leaves columns 17 and 18 empty through the ?. operators.
            Dim dbMachine = dbMachines.FirstOrDefault(Function(m) m.Name = log.MachineName)
            If Not machines.Contains(dbMachine) Then machines.Add(dbMachine)
            xlsFile.SetCellValue(i, 1, log.MachineID)
            xlsFile.SetCellValue(i, 2, log.MachineName)
            xlsFile.SetCellValue(i, 3, log.TimeStamp)
            xlsFile.SetCellValue(i, 4, log.TimeStamp.Date)
            xlsFile.SetCellValue(i, 5, eventTypeLabel)
            xlsFile.SetCellValue(i, 6, log.Comment)
            ' Excel stores durations as fractions of a day, so hours are divided by 24: 6 hours
            ' becomes 0.25, which a time format shows as 06:00.
            xlsFile.SetCellValue(i, 7, log.EventIntervalAsDecimalHours / 24)
            xlsFile.SetCellValue(i, 8, log.EventIntervalAsDecimalHours)
            ' The year comes from the full timestamp and the week number from its date, both using
            ' the same first weekday and adjustment, so the label follows the caller's week rules
            ' rather than the calendar's default.
            xlsFile.SetCellValue(i, 9, LogWeek.GetWeekLabel(LogWeek.GetYearFromDate(log.TimeStamp, FirstDayOfWeek, weekNumberAdjustment),
                                 LogWeek.GetWeekNumberFromDate(log.TimeStamp.Date, FirstDayOfWeek, weekNumberAdjustment), FirstDayOfWeek, weekNumberAdjustment))

            xlsFile.SetCellValue(i, 10, log.TimeStamp.ToString("yyyy-MM-dd, dddd"))
            ' Excluded takes precedence over approval here, but excluded events never reach this
            ' line because of the skip above.
            Dim approbationValue = GetApprobationValue(log)
            xlsFile.SetCellValue(i, 11, approbationValue)
            xlsFile.SetCellValue(i, 12, log.Worksite)
            xlsFile.SetCellValue(i, 13, log.Operator)
            xlsFile.SetCellValue(i, 14, log.Client)
            ' The lookup uses a newly built LogMachine, so it only finds the entry if LogMachine
            ' compares by ID and name rather than by reference. A missing key throws
            ' KeyNotFoundException.
            Dim dbWeek = dbWeeksPerMachine(New LogMachine(log.MachineID, log.MachineName))
            xlsFile.SetCellValue(i, 15, GetDbWeekApprobationLabel(dbWeek))
            xlsFile.SetCellValue(i, 16, dbWeek?.ApprovedBy)
            xlsFile.SetCellValue(i, 17, dbMachine?.Contractor?.Name)
            xlsFile.SetCellValue(i, 18, dbMachine?.Supervisor?.Name)
            ' Sector comes from the first worksite with the same name; no match leaves the cell
            ' empty.
            Dim sectorName = worksites.FirstOrDefault(Function(w) w.Name = log.Worksite)?.Sector
            xlsFile.SetCellValue(i, 19, sectorName)
            customColumnCount = 0
            For Each customColumn In customColumns
                ' Entries whose Metadata is Nothing or lacks a column's key leave that cell as the
                ' template had it. The counter still advances, so later values keep their column.
                If log.Metadata IsNot Nothing AndAlso log.Metadata.ContainsKey(customColumn.Name) Then
                    xlsFile.SetCellValue(i, 20 + customColumnCount, log.Metadata(customColumn.Name))
                End If
                customColumnCount += 1
            Next
            i += 1
        Next

        ' Adjustments follow the events in the same sheet, starting at the row after the last
        ' event. They cannot be excluded, always show the Paid label, and keep their raw
        ' EventType, unlike ExportRawData.
        For Each adjustment In valvobexLogEventAdjustments
            Dim dbMachine = dbMachines.FirstOrDefault(Function(m) m.Name = adjustment.MachineName)
            If Not machines.Contains(dbMachine) Then machines.Add(dbMachine)
            xlsFile.SetCellValue(i, 1, adjustment.MachineID)
            xlsFile.SetCellValue(i, 2, adjustment.MachineName)
            xlsFile.SetCellValue(i, 3, adjustment.Date)
            xlsFile.SetCellValue(i, 4, adjustment.Date)
            xlsFile.SetCellValue(i, 5, adjustment.EventType)
            xlsFile.SetCellValue(i, 6, adjustment.Comment)
            xlsFile.SetCellValue(i, 7, adjustment.EventIntervalAsDecimalHours / 24)
            xlsFile.SetCellValue(i, 8, adjustment.EventIntervalAsDecimalHours)
            xlsFile.SetCellValue(i, 9, LogWeek.GetWeekLabel(LogWeek.GetYearFromDate(adjustment.Date, FirstDayOfWeek, weekNumberAdjustment),
                                 LogWeek.GetWeekNumberFromDate(adjustment.Date, FirstDayOfWeek, weekNumberAdjustment), FirstDayOfWeek, weekNumberAdjustment))
            xlsFile.SetCellValue(i, 10, adjustment.Date.ToString("yyyy-MM-dd, dddd"))
            xlsFile.SetCellValue(i, 11, My.Resources.Paid)
            xlsFile.SetCellValue(i, 12, adjustment.Worksite)
            xlsFile.SetCellValue(i, 13, adjustment.Operator)
            xlsFile.SetCellValue(i, 14, adjustment.Client)
            Dim dbWeek = dbWeeksPerMachine(New LogMachine(adjustment.MachineID, adjustment.MachineName))
            xlsFile.SetCellValue(i, 15, GetDbWeekApprobationLabel(dbWeek))
            xlsFile.SetCellValue(i, 16, dbWeek?.ApprovedBy)
            xlsFile.SetCellValue(i, 17, dbMachine?.Contractor?.Name)
            xlsFile.SetCellValue(i, 18, dbMachine?.Supervisor?.Name)
            Dim sectorName = worksites.FirstOrDefault(Function(w) w.Name = adjustment.Worksite)?.Sector
            xlsFile.SetCellValue(i, 19, sectorName)
            customColumnCount = 0
            For Each customColumn In customColumns
                If adjustment.Metadata IsNot Nothing AndAlso adjustment.Metadata.ContainsKey(customColumn.Name) Then
                    xlsFile.SetCellValue(i, 20 + customColumnCount, adjustment.Metadata(customColumn.Name))
                End If
                customColumnCount += 1
            Next
            i += 1
        Next
        '~~~~~~~~~~~~~~~~~~~~~~~~~~
        'On groupe par machine
        '~~~~~~~~~~~~~~~~~~~~~~~~~~
        Dim eventsByMachine = valvobexLogEvents.GroupBy(Function(g) g.MachineID & g.MachineName).ToList()
        Dim machineSheetIndex = ValidateAndGetSheetIndex(xlsFile, "Machine")
        If eventsByMachine.Count > 1 Then
            ' Copies are inserted right after the template, so the template and its copies occupy
            ' consecutive indices. With 3 groups, 2 copies are added and the sheets at
            ' machineSheetIndex, +1 and +2 receive the groups in order.
            xlsFile.InsertAndCopySheets(machineSheetIndex, machineSheetIndex + 1, eventsByMachine.Count - 1)
        End If
        Dim machineSheetNames = New List(Of String)
        Dim currentSheetIndex = machineSheetIndex

        ' Excluded events still count toward their machine's group, so a machine whose events are
        ' all excluded still gets a sheet.
        For Each machineGroup In valvobexLogEvents.GroupBy(Function(g) New LogMachine(g.MachineID, g.MachineName))
            xlsFile.ActiveSheet = currentSheetIndex
            ' Names are checked against those used so far in this export, case-insensitively, and
            ' are cut to Excel's 31-character limit.
            Dim sheetName = GetUniqueSheetName("Machine - " & machineGroup.Key.Name, machineSheetNames)
            GetUniqueSheetName(sheetName, machineSheetNames)
            xlsFile.SheetName = sheetName
            machineSheetNames.Add(sheetName)
            ' GetNamedRange with the active sheet index finds the copy's own sheet-level name, so
            ' each machine sheet is written independently.
            Dim machineNamedRange = xlsFile.GetNamedRange("MACHINE", xlsFile.ActiveSheet)
            If machineNamedRange IsNot Nothing Then
                xlsFile.SetCellValue(machineNamedRange.Top, machineNamedRange.Left, machineGroup.Key.Name)
            End If
            ' WEEK and MACHINE are required on every machine sheet; a missing one throws with the
            ' name and sheet in the message.
            dataNamedRange = ValidateAndGetNamedRange(xlsFile, "WEEK")
            xlsFile.SetCellValue(dataNamedRange.Top, dataNamedRange.Left, week.Label)
            dataNamedRange = ValidateAndGetNamedRange(xlsFile, "MACHINE")
            xlsFile.SetCellValue(dataNamedRange.Top, dataNamedRange.Left, machineGroup.First.MachineName)
            Dim dbMachine = dbMachines.FirstOrDefault(Function(m) m.Name = machineGroup.First.MachineName)
            If dbMachine IsNot Nothing AndAlso dbMachine.Contractor IsNot Nothing Then
                Dim entrepreneurNamedRange = xlsFile.GetNamedRange("Entrepreneur", xlsFile.ActiveSheet)
                If entrepreneurNamedRange IsNot Nothing Then
                    xlsFile.SetCellValue(entrepreneurNamedRange.Top, entrepreneurNamedRange.Left, dbMachine.Contractor.Name)
                End If
            End If


            ' The Machine template holds up to seven picture placeholders. Only the first seven
            ' charts in the dictionary's order are used, and unused placeholders are removed.
            If chartsByMachine.ContainsKey(machineGroup.Key) Then
                Dim images = chartsByMachine(machineGroup.Key).Take(7)
                ' Deleting from the highest index down keeps the lower indices valid. With 3
                ' charts, images 7, 6, 5 and 4 are deleted and 1 to 3 are replaced.
                For j = 7 To 1 Step -1
                    If j > images.Count Then
                        RemoveImage(j, xlsFile)
                    End If
                Next
                Dim k = 1
                For Each imagePath In images.Select(Function(c) c.Value)
                    ' The chart file is read from disk here; a missing path throws and aborts the
                    ' whole export.
                    InsertImage(IO.File.ReadAllBytes(imagePath), k, xlsFile)
                    k += 1
                Next
            End If

            currentSheetIndex += 1
        Next

        ' The active sheet is the last machine sheet at this point, so each chart sheet is
        ' inserted right after the previous one. A machine sheet thus gets one extra sheet per
        ' chart, not only its first seven.
        For Each machine In chartsByMachine.Keys
            For Each chart In chartsByMachine(machine)
                xlsFile.InsertAndCopySheets(0, xlsFile.ActiveSheet + 1, 1)
                xlsFile.ActiveSheet = xlsFile.ActiveSheet + 1
                xlsFile.PrintToFit = True
                ' The sheet is named by the chart's date, plus the machine name only when charts
                ' exist for more than one machine, so dates from different machines do not clash.
                Dim sheetName = GetUniqueSheetName(chart.Key.ToString("yyyy-MM-dd") & If(chartsByMachine.Keys.Count > 1, " - " & machine.Name, ""), machineSheetNames)
                xlsFile.SheetName = sheetName

                machineSheetNames.Add(sheetName)

                ' The picture is decoded only to learn its pixel size. OnLoad caching reads the
                ' whole stream during EndInit, so the image stays usable after the MemoryStream is
                ' disposed.
                Dim rawImage = File.ReadAllBytes(chart.Value)
                Dim image As New BitmapImage()
                Using mem As New MemoryStream(rawImage)
                    mem.Position = 0
                    image.BeginInit()
                    image.CreateOptions = BitmapCreateOptions.PreservePixelFormat
                    image.CacheOption = BitmapCacheOption.OnLoad
                    image.UriSource = Nothing
                    image.StreamSource = mem
                    image.EndInit()
                End Using
                image.Freeze()
                ' Height over width: an 800 by 600 picture gives 0.75.
                Dim scale As Double = Convert.ToDouble(image.PixelHeight) / Convert.ToDouble(image.PixelWidth)
                Dim defaultColumnWidth As Double = 2.9767441860465116

                ' The anchor spans from cell (1,1) to column 15, and its bottom row is
                ' proportional to the height ratio. For scale 0.75 the row is 15 × 2.9767 × 0.75 ≈
                ' 33.49, which becomes 33 when converted to the integer row. The bytes are
                ' declared as PNG, so chart files are expected in that format.
                xlsFile.AddImage(rawImage, TXlsImgType.Png, New TImageProperties(New TClientAnchor(TFlxAnchorType.MoveAndResize, 1, 0, 1, 0, 15 * defaultColumnWidth * scale, 0, 15, 0), ""))

            Next
        Next

        ' Sheet 1 holds the summary. Both of its names are optional and are skipped when the
        ' template lacks them.
        xlsFile.ActiveSheet = 1
        Dim machinesNamedRange = xlsFile.GetNamedRange("Machines", xlsFile.ActiveSheet)
        If machinesNamedRange IsNot Nothing Then
            ' Lists each machine name once, in first-seen order, including machines whose events
            ' are all excluded; adjustment-only machines are not listed.
            xlsFile.SetCellValue(machinesNamedRange.Top, machinesNamedRange.Left, String.Join(", ", valvobexLogEvents.
                                                                                                 Select(Function(e) e.MachineName).
                                                                                                 Distinct()))
        End If

        Dim contractorNamedRange = xlsFile.GetNamedRange("Contracteur", xlsFile.ActiveSheet)
        ' Uses the machines collected from both events and adjustments, dropping Nothing entries
        ' and machines without a contractor.
        Dim machineContractors = machines.Where(Function(c) c?.Contractor IsNot Nothing).Select(Function(c) c.Contractor)
        If machineContractors.Any AndAlso contractorNamedRange IsNot Nothing Then
            xlsFile.SetCellValue(contractorNamedRange.Top, contractorNamedRange.Left, String.Join(", ", machineContractors.Select(Function(c) c.Name)))
        End If

        ' An existing output file is deleted before saving. Any failure to delete becomes an
        ' ApplicationException naming the path, and nothing is saved.
        If IO.File.Exists(outputPath) Then
            Try
                IO.File.Delete(outputPath)
            Catch ex As Exception
                Throw New ApplicationException(My.Resources.UnableToReplaceTheFile & vbNewLine & outputPath)
            End Try
        End If
        xlsFile.Save(outputPath)
    End Sub

    ''' <summary>
    ''' Excel sheet names are limited to 31 characters and compared without case. The name is cut to
    ''' fit, and on a clash a counter from 2 upward replaces its tail. Example: if "Machine - A"
    ''' exists, the result is "Machine - A2"; a clashing 31-character name keeps its first 30
    ''' characters plus "2".
    ''' </summary>
    Private Shared Function GetUniqueSheetName(sheetName As String, currentSheetNames As List(Of String))
        Dim uniqueSheetName = Left(sheetName, 31)
        Dim i = 2
        Do While currentSheetNames.Any(Function(n) n.ToLower() = uniqueSheetName.ToLower())
            uniqueSheetName = Left(Left(sheetName, 31 - i.ToString.Length) & i.ToString(), 31)
            i += 1
        Loop
        Return uniqueSheetName
    End Function

    ''' <summary>
    ''' A week with no DbWeek counts as not approved. An Approbation value outside the four handled
    ''' cases throws NotSupportedException naming it.
    ''' </summary>
    Private Shared Function GetDbWeekApprobationLabel(dbWeek As DbWeek)
        If dbWeek Is Nothing Then
            Return My.Resources.NotApproved
        End If
        Select Case dbWeek.Approbation
            Case DbWeekApprobation.NotApproved
                Return My.Resources.NotApproved
            Case DbWeekApprobation.ApprovalPending
                Return My.Resources.ApprobationPending
            Case DbWeekApprobation.Approved
                Return My.Resources.Approved
            Case DbWeekApprobation.Final
                Return My.Resources.FinalApproval
            Case Else
                Throw New NotSupportedException(dbWeek.Approbation.ToString())
        End Select

    End Function

    ''' <summary>
    ''' Exclusion is checked first, so an excluded event shows Excluded whatever its approval.
    ''' </summary>
    Private Shared Function GetApprobationValue(valvobexLogEvent As ValvobexLogEvent) As String
        If valvobexLogEvent.IsExcluded Then
            Return My.Resources.Excluded
        End If

        If valvobexLogEvent.IsApproved Then
            Return My.Resources.Paid
        ElseIf Not valvobexLogEvent.IsApproved Then
            Return My.Resources.Unpaid
        End If

        Return ""
    End Function

    ''' <summary>
    ''' GetSheetIndex is called with False so that it returns -1 instead of throwing; that is turned
    ''' into a localized ApplicationException naming the sheet.
    ''' </summary>
    Private Shared Function ValidateAndGetSheetIndex(xlsFile As XlsFile, sheetName As String) As Integer
        Dim index = xlsFile.GetSheetIndex(sheetName, False)
        If index = -1 Then Throw New ApplicationException(String.Format(My.Resources.UnableToFindSheet, sheetName))
        Return index
    End Function

    ''' <summary>
    ''' Searches only the active sheet's names, so callers must set ActiveSheet first.
    ''' </summary>
    Private Shared Function ValidateAndGetNamedRange(xlsFile As XlsFile, name As String) As TXlsNamedRange
        Dim namedRange = xlsFile.GetNamedRange(name, xlsFile.ActiveSheet)
        If namedRange Is Nothing Then Throw New ApplicationException(String.Format(My.Resources.UnableToFindNamedRange, name, xlsFile.SheetName))
        Return namedRange
    End Function

    Private Shared Sub ValidateAndSetActiveSheet(xlsFile As XlsFile, sheetName As String)
        xlsFile.ActiveSheet = ValidateAndGetSheetIndex(xlsFile, sheetName)
    End Sub


    ''' <summary>
    ''' Replaces placeholder imageIndex with the possibly resized picture and keeps the
    ''' placeholder's anchor. aspectRatio is read from the original bytes before resizing, which
    ''' keeps the same proportions.
    ''' </summary>
    Private Shared Sub InsertImage(bytes As Byte(), imageIndex As Integer, xlsFile As XlsFile)
        Dim scaledWidth As Double, scaledHeight As Double
        Dim aspectRatio As Double
        Dim imageProperty As TImageProperties

        Using mem As New MemoryStream(bytes)
            Dim image As New BitmapImage()

            image.BeginInit()
            image.CacheOption = BitmapCacheOption.OnLoad
            image.StreamSource = mem
            image.EndInit()

            aspectRatio = image.PixelWidth / image.PixelHeight

            xlsFile.SetImage(imageIndex, GetResizedImage(bytes))
        End Using

        imageProperty = xlsFile.GetImageProperties(imageIndex)
        ' CalcImageCoords measures the anchor on the current sheet into the two ByRef variables;
        ' it is repeated after every anchor change so the loop test uses fresh values.
        imageProperty.Anchor.CalcImageCoords(scaledWidth, scaledHeight, xlsFile)
        If scaledHeight / scaledWidth > aspectRatio Then
            Do While scaledHeight / scaledWidth > aspectRatio
                ' Offsets are treated as running from 0 to 1024 within a cell. At 1024 the left
                ' edge wraps to offset 0 of the next column, and at 0 the right edge wraps to 1024
                ' of the previous column, so both sides move inward one unit per pass.
                If imageProperty.Anchor.Dx1 = 1024 Then
                    imageProperty.Anchor.Dx1 = 0
                    imageProperty.Anchor.Col1 += 1
                Else
                    imageProperty.Anchor.Dx1 += 1
                End If
                If imageProperty.Anchor.Dx2 = 0 Then
                    imageProperty.Anchor.Dx2 = 1024
                    imageProperty.Anchor.Col2 -= 1
                Else
                    imageProperty.Anchor.Dx2 -= 1
                End If
                ' The anchor is written back on each pass because the measurement reads the
                ' workbook state.
                xlsFile.SetImageProperties(imageIndex, imageProperty)
                imageProperty.Anchor.CalcImageCoords(scaledWidth, scaledHeight, xlsFile)
            Loop
        Else
            Do While scaledHeight / scaledWidth < aspectRatio
                ' Same stepping as the column case, applied to the top and bottom edges and their
                ' row offsets.
                If imageProperty.Anchor.Dy1 = 1024 Then
                    imageProperty.Anchor.Dy1 = 0
                    imageProperty.Anchor.Row1 += 1
                Else
                    imageProperty.Anchor.Dy1 += 1
                End If
                If imageProperty.Anchor.Dy2 = 0 Then
                    imageProperty.Anchor.Dy2 = 1024
                    imageProperty.Anchor.Row2 -= 1
                Else
                    imageProperty.Anchor.Dy2 -= 1
                End If
                xlsFile.SetImageProperties(imageIndex, imageProperty)
                imageProperty.Anchor.CalcImageCoords(scaledWidth, scaledHeight, xlsFile)
            Loop
        End If
        xlsFile.SetImageProperties(imageIndex, imageProperty)

    End Sub

    ''' <summary>
    ''' Deleting an image renumbers those after it, which is why ExportData deletes from the highest
    ''' index down.
    ''' </summary>
    Private Shared Sub RemoveImage(imageIndex As Integer, xlsFile As XlsFile)
        xlsFile.DeleteImage(imageIndex)
    End Sub

    ''' <summary>
    ''' Returns the input bytes untouched unless a side exceeds 1200 pixels. Height is checked
    ''' first: 1000 by 1500 scales by 0.8 to 800 by 1200. Otherwise width is checked: 3000 by 2000
    ''' scales by 0.4 to 1200 by 800. Resized output is always re-encoded as JPEG at quality 80.
    ''' </summary>
    Public Shared Function GetResizedImage(data As Byte()) As Byte()
        Using mem As New MemoryStream(data)
            Dim image As New BitmapImage()
            mem.Position = 0
            image.BeginInit()
            image.CreateOptions = BitmapCreateOptions.PreservePixelFormat
            image.CacheOption = BitmapCacheOption.OnLoad
            image.UriSource = Nothing
            image.StreamSource = mem
            image.EndInit()


            If image.PixelHeight > 1200 Then
                Dim scale As Double = 1200 / image.PixelHeight
                ' The same factor on both axes keeps the proportions.
                Dim transformation = New ScaleTransform(scale, scale)
                Dim bmp = New WriteableBitmap(New TransformedBitmap(image, transformation))
                Dim encoder = New JpegBitmapEncoder()
                encoder.QualityLevel = 80
                encoder.Frames.Add(BitmapFrame.Create(bmp))

                Using fileStream As New MemoryStream()
                    encoder.Save(fileStream)
                    Return fileStream.ToArray()
                End Using
            ElseIf image.PixelWidth > 1200 Then
                Dim scale As Double = 1200 / image.PixelWidth
                Dim transformation = New ScaleTransform(scale, scale)
                Dim bmp = New WriteableBitmap(New TransformedBitmap(image, transformation))
                Dim encoder = New JpegBitmapEncoder()
                encoder.QualityLevel = 80
                encoder.Frames.Add(BitmapFrame.Create(bmp))

                Using fileStream As New MemoryStream()
                    encoder.Save(fileStream)
                    Return fileStream.ToArray()
                End Using
            End If

            Return data
        End Using

    End Function


    ''' <summary>
    ''' Writes the same Data layout as ExportData but adds no machine, chart or summary sheets. Each
    ''' entry's DbWeek comes from its own dictionary value, so no per-machine lookup can fail; the
    ''' dictionaries' key order sets the row order.
    ''' </summary>
    Public Shared Sub ExportRawData(
                                  outputPath As String,
                                  templatePath As String,
                                  valvobexLogEventsWithDbWeeks As Dictionary(Of ValvobexLogEvent, DbWeek),
                                  valvobexLogEventAdjustmentsWithDbWeeks As Dictionary(Of ValvobexLogEventAdjustment, DbWeek),
                                  customColumns As List(Of CustomColumn),
                                  dbMachines As List(Of DbMachine),
                                  statistics As List(Of ValvobexLogStatistics),
                                  worksites As List(Of Worksite),
                                  firstDayOfWeek As FirstDayOfWeek,
                                  weekNumberAdjustment As Integer)

        Dim xlsFile As New XlsFile(templatePath, True)

        ' Unlike ExportData, the sheet is selected without the helper that throws
        ' ApplicationException when Data is missing.
        xlsFile.ActiveSheetByName = "Data"
        Dim dataNamedRange = xlsFile.GetNamedRange("Data", xlsFile.ActiveSheet)
        Dim entryCount = valvobexLogEventsWithDbWeeks.Keys.Count + valvobexLogEventAdjustmentsWithDbWeeks.Keys.Count
        Do While dataNamedRange.Bottom - dataNamedRange.Top < entryCount
            xlsFile.InsertAndCopyRange(New TXlsCellRange("A2:T2"), 2, 1, 1, TFlxInsertMode.ShiftRowDown)
            dataNamedRange = xlsFile.GetNamedRange("Data", xlsFile.ActiveSheet)
        Loop

        Dim customColumnCount = 0
        For Each customColumn In customColumns
            xlsFile.SetCellValue(1, 20 + customColumnCount, customColumn.Name)
            customColumnCount += 1
        Next

        Dim i = 2
        For Each log In valvobexLogEventsWithDbWeeks.Keys
            If log.IsExcluded Then Continue For
            Dim eventTypeLabel = log.EventType
            If eventTypeLabel = "VALVOBEX_NO_DATA" Then eventTypeLabel = My.Resources.NoData
            Dim dbMachine = dbMachines.FirstOrDefault(Function(m) m.Name = log.MachineName)
            xlsFile.SetCellValue(i, 1, log.MachineID)
            xlsFile.SetCellValue(i, 2, log.MachineName)
            xlsFile.SetCellValue(i, 3, log.TimeStamp)
            xlsFile.SetCellValue(i, 4, log.TimeStamp.Date)
            xlsFile.SetCellValue(i, 5, eventTypeLabel)
            xlsFile.SetCellValue(i, 6, log.Comment)
            xlsFile.SetCellValue(i, 7, log.EventIntervalAsDecimalHours / 24)
            xlsFile.SetCellValue(i, 8, log.EventIntervalAsDecimalHours)
            xlsFile.SetCellValue(i, 9, LogWeek.GetWeekLabel(LogWeek.GetYearFromDate(log.TimeStamp, firstDayOfWeek, weekNumberAdjustment),
                                 LogWeek.GetWeekNumberFromDate(log.TimeStamp.Date, firstDayOfWeek, weekNumberAdjustment), firstDayOfWeek, weekNumberAdjustment))

            xlsFile.SetCellValue(i, 10, log.TimeStamp.ToString("yyyy-MM-dd, dddd"))
            xlsFile.SetCellValue(i, 11, GetApprobationValue(log))
            xlsFile.SetCellValue(i, 12, log.Worksite)
            xlsFile.SetCellValue(i, 13, log.Operator)
            xlsFile.SetCellValue(i, 14, log.Client)
            ' A Nothing DbWeek shows the NotApproved label and an empty approver.
            xlsFile.SetCellValue(i, 15, GetDbWeekApprobationLabel(valvobexLogEventsWithDbWeeks(log)))
            xlsFile.SetCellValue(i, 16, valvobexLogEventsWithDbWeeks(log)?.ApprovedBy)
            xlsFile.SetCellValue(i, 17, dbMachine?.Contractor?.Name)
            xlsFile.SetCellValue(i, 18, dbMachine?.Supervisor?.Name)
            Dim sectorName = worksites.FirstOrDefault(Function(w) w.Name = log.Worksite)?.Sector
            xlsFile.SetCellValue(i, 19, sectorName)
            customColumnCount = 0
            For Each customColumn In customColumns
                If log.Metadata IsNot Nothing AndAlso log.Metadata.ContainsKey(customColumn.Name) Then
                    xlsFile.SetCellValue(i, 20 + customColumnCount, log.Metadata(customColumn.Name))
                End If
                customColumnCount += 1
            Next
            i += 1
        Next

        For Each adjustment In valvobexLogEventAdjustmentsWithDbWeeks.Keys
            Dim dbMachine = dbMachines.FirstOrDefault(Function(m) m.Name = adjustment.MachineName)
            xlsFile.SetCellValue(i, 1, adjustment.MachineID)
            xlsFile.SetCellValue(i, 2, adjustment.MachineName)
            xlsFile.SetCellValue(i, 3, adjustment.Date)
            xlsFile.SetCellValue(i, 4, adjustment.Date)
            ' Here adjustments carry the Adjustment label instead of their own EventType.
            xlsFile.SetCellValue(i, 5, My.Resources.Adjustment)
            xlsFile.SetCellValue(i, 6, adjustment.Comment)
            xlsFile.SetCellValue(i, 7, adjustment.EventIntervalAsDecimalHours / 24)
            xlsFile.SetCellValue(i, 8, adjustment.EventIntervalAsDecimalHours)
            xlsFile.SetCellValue(i, 9, LogWeek.GetWeekLabel(LogWeek.GetYearFromDate(adjustment.Date, firstDayOfWeek, weekNumberAdjustment),
                                 LogWeek.GetWeekNumberFromDate(adjustment.Date, firstDayOfWeek, weekNumberAdjustment), firstDayOfWeek, weekNumberAdjustment))
            xlsFile.SetCellValue(i, 10, adjustment.Date.ToString("yyyy-MM-dd, dddd"))
            xlsFile.SetCellValue(i, 11, My.Resources.Paid)
            xlsFile.SetCellValue(i, 12, adjustment.Worksite)
            xlsFile.SetCellValue(i, 13, adjustment.Operator)
            xlsFile.SetCellValue(i, 14, adjustment.Client)
            xlsFile.SetCellValue(i, 15, GetDbWeekApprobationLabel(valvobexLogEventAdjustmentsWithDbWeeks(adjustment)))
            xlsFile.SetCellValue(i, 16, valvobexLogEventAdjustmentsWithDbWeeks(adjustment)?.ApprovedBy)
            xlsFile.SetCellValue(i, 17, dbMachine?.Contractor?.Name)
            xlsFile.SetCellValue(i, 18, dbMachine?.Supervisor?.Name)
            Dim sectorName = worksites.FirstOrDefault(Function(w) w.Name = adjustment.Worksite)?.Sector
            xlsFile.SetCellValue(i, 19, sectorName)
            customColumnCount = 0
            For Each customColumn In customColumns
                If adjustment.Metadata IsNot Nothing AndAlso adjustment.Metadata.ContainsKey(customColumn.Name) Then
                    xlsFile.SetCellValue(i, 20 + customColumnCount, adjustment.Metadata(customColumn.Name))
                End If
                customColumnCount += 1
            Next
            i += 1
        Next

        ' The output is saved directly, without first deleting an existing file as ExportData
        ' does.
        xlsFile.Save(outputPath)
    End Sub
End Class
