Imports System.IO
Imports ClosedXML.Excel
Imports EvneTia
Imports Xunit

Public Class ExcelTests

    ''' <summary>
    ''' Both export templates, template_DB.xlsx and template.xlsx, are read from a "Data" folder
    ''' next to the test binaries, so they must be copied into the build output.
    ''' </summary>
    Private Shared ReadOnly TemplateFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")
    ''' <summary>
    ''' Only Skidder 1 has a DbMachine here. Skidder 2's rows therefore find no contractor,
    ''' supervisor or worksite, and those cells stay blank.
    ''' </summary>
    Private Shared ReadOnly Contractor As New Contractor(1, "Forêt Inc", "", "", "", "", "", "")
    Private Shared ReadOnly DbMachines As New List(Of DbMachine) From {
        New DbMachine("Skidder 1", "Skidder", 40, False, Contractor, New Supervisor(2, "Sam", "", "", "", "", "", "", ""))}
    ''' <summary>
    ''' Worksite W1 resolves to "North" in column 19. The W2 event finds no worksite, so that cell
    ''' stays empty.
    ''' </summary>
    Private Shared ReadOnly Worksites As New List(Of Worksite) From {New Worksite("W1", "North")}
    ''' <summary>
    ''' Custom columns come after the fixed columns, Bloc in column 20 (T) and Volume in 21 (U). A
    ''' value a row lacks stays blank; the first event sets only Bloc.
    ''' </summary>
    Private Shared ReadOnly CustomColumns As New List(Of CustomColumn) From {
        New CustomColumn("Bloc", CustomColumn.CustomColumnType.Text), New CustomColumn("Volume", CustomColumn.CustomColumnType.Numeric)}

    ''' <summary>
    ''' Skidder 1 works 6 h on Wednesday 2024-05-15 (approved), Skidder 2 has no data on Thursday (not approved), and
    ''' Skidder 1 has an excluded event; then one adjustment of 3 h for Skidder 1 on Friday.
    ''' </summary>
    Private Shared Function MakeEvents() As List(Of ValvobexLogEvent)
        Return New List(Of ValvobexLogEvent) From {
            New ValvobexLogEvent("Skidder 1", "S1", New Date(2024, 5, 15, 8, 0, 0), "Road", "", "W1", "Op1", "Client1", 6, True, "c1", False,
                                 New Dictionary(Of String, Object) From {{"Bloc", "B12"}}),
            New ValvobexLogEvent("Skidder 2", "S2", New Date(2024, 5, 16, 9, 30, 0), "VALVOBEX_NO_DATA", "", "W2", "Op2", "Client2", 1.5, False, Nothing, False, Nothing),
            New ValvobexLogEvent("Skidder 1", "S1", New Date(2024, 5, 16, 13, 0, 0), "Road", "", "W1", "Op1", "Client1", 1, True, Nothing, True, Nothing)}
    End Function

    Private Shared Function MakeAdjustment() As ValvobexLogEventAdjustment
        Return New ValvobexLogEventAdjustment(7, "S1", "Skidder 1", New Date(2024, 5, 17), 3, "Culvert", "W1", "Op1", "Client1", "fix",
                                              New Dictionary(Of String, Object) From {{"Bloc", "B13"}, {"Volume", 12.5}})
    End Function

    ''' <summary>A cell's text, its number (dates and durations as their serial number, to 6 places), or Nothing when blank.</summary>
    Private Shared Function CellValue(cell As IXLCell) As Object
        ' GetUnifiedNumber gives a number as is, and a date or a duration as its serial in days.
        ' Rounding to 6 places removes float noise so plain Assert.Equal works. Boolean or error
        ' cells are not expected here.
        Dim value = cell.Value
        If value.IsBlank Then Return Nothing
        If value.IsText Then Return value.GetText()
        Return Math.Round(value.GetUnifiedNumber(), 6)
    End Function

    ''' <summary>
    ''' Expected dates go through the same rounding as CellValue, so they compare equal to what the
    ''' export wrote.
    ''' </summary>
    Private Shared Function Serial([date] As Date) As Double
        Return Math.Round([date].ToOADate(), 6)
    End Function

    ''' <summary>
    ''' Reads columns A through U: the fixed columns plus both custom columns.
    ''' </summary>
    Private Shared Function RowValues(sheet As IXLWorksheet, row As Integer) As Object()
        Return Enumerable.Range(1, 21).Select(Function(c) CellValue(sheet.Cell(row, c))).ToArray()
    End Function

    <Fact>
    Public Sub ExportRawData_WritesOneRowPerEventAndAdjustmentUnderTheTemplateHeader()
        Dim events = MakeEvents()
        ' Only the first event has a stored week. Events mapped to Nothing read as "Not Approved"
        ' with an empty approver column.
        Dim eventWeeks As New Dictionary(Of ValvobexLogEvent, DbWeek) From {
            {events(0), New DbWeek(New LogMachine("S1", "Skidder 1"), 2024, 19, False, DbWeekApprobation.Approved, "Boss", "")},
            {events(1), Nothing},
            {events(2), Nothing}}
        ' A Final approbation is written as "Un-Approved - Final approval received", with its
        ' approver "Chief".
        Dim adjustmentWeeks As New Dictionary(Of ValvobexLogEventAdjustment, DbWeek) From {
            {MakeAdjustment(), New DbWeek(New LogMachine("S1", "Skidder 1"), 2024, 19, False, DbWeekApprobation.Final, "Chief", "")}}
        ' A fresh temp folder keeps each run's output apart from earlier runs.
        Dim output = Path.Combine(TestLogFiles.NewTempFolder(), "raw.xlsx")

        ' Statistics are passed as Nothing. With weeks starting Sunday and adjustment 0, 15–17 May
        ' 2024 fall in the week that starts Sunday 2024-05-12, week 19.
        Excel.ExportRawData(output, Path.Combine(TemplateFolder, "template_DB.xlsx"), eventWeeks, adjustmentWeeks, CustomColumns, DbMachines,
                            Nothing, Worksites, DayOfWeek.Sunday, 0)

        Using workbook As New XLWorkbook(output)
            Dim sheet = workbook.Worksheet("Data")
            Assert.Equal({"ID machine", "Bloc", "Volume"}, {sheet.Cell(1, 1).GetString(), sheet.Cell(1, 20).GetString(), sheet.Cell(1, 21).GetString()})
            ' Worked numbers: 6 h is 6/24 = 0.25 of a day in the duration column and 6.0 in the
            ' hours column. Column 4 holds the day at midnight, so its serial is the whole part of
            ' column 3.
            Assert.Equal(New Object() {"S1", "Skidder 1", Serial(New Date(2024, 5, 15, 8, 0, 0)), Serial(New Date(2024, 5, 15)), "Road", "c1", 0.25, 6.0,
                                       "Year 2024-05-12 Week 19", New Date(2024, 5, 15).ToString("yyyy-MM-dd, dddd"), "Paid", "W1", "Op1", "Client1", "Approved", "Boss",
                                       "Forêt Inc", "Sam", "North", "B12", Nothing}, RowValues(sheet, 2))
            ' No data reads as such; an unknown machine and a missing week leave the contractor and approver empty.
            Assert.Equal(New Object() {"S2", "Skidder 2", Serial(New Date(2024, 5, 16, 9, 30, 0)), Serial(New Date(2024, 5, 16)), "No Data", Nothing, 1.5 / 24, 1.5,
                                       "Year 2024-05-12 Week 19", New Date(2024, 5, 16).ToString("yyyy-MM-dd, dddd"), "Unpaid", "W2", "Op2", "Client2", "Not Approved", Nothing,
                                       Nothing, Nothing, Nothing, Nothing, Nothing}, RowValues(sheet, 3))
            ' For an adjustment, the time and date columns hold the same serial. The type reads
            ' "Adjustment" and the comment column takes its note "fix". 3 h gives 0.125 day, and
            ' the numeric custom value 12.5 lands in Volume.
            Assert.Equal(New Object() {"S1", "Skidder 1", Serial(New Date(2024, 5, 17)), Serial(New Date(2024, 5, 17)), "Adjustment", "fix", 0.125, 3.0,
                                       "Year 2024-05-12 Week 19", New Date(2024, 5, 17).ToString("yyyy-MM-dd, dddd"), "Paid", "W1", "Op1", "Client1", "Un-Approved - Final approval received", "Chief",
                                       "Forêt Inc", "Sam", "North", "B13", 12.5}, RowValues(sheet, 4))
            ' The excluded event gets no row but its template row stays in the grown "Data" range.
            Assert.True(sheet.Row(5).IsEmpty())
            ' Row 5 is the header plus three written rows plus the excluded event's kept row. The
            ' name's extent is asserted exactly, so a change in row handling shows up here.
            Assert.Equal("Data!$A$1:$T$5", workbook.DefinedNames.DefinedName("Data").RefersTo)
        End Using
    End Sub

    ''' <summary>
    ''' ExportData's chart code uses WPF imaging (PresentationCore), which Mono lacks, so Mono cannot compile the method at
    ''' all: these tests run on .NET Framework only.
    ''' </summary>
    Public Class WpfFactAttribute
        Inherits FactAttribute

        Public Sub New()
            ' The type Mono.Runtime exists only under Mono. Setting Skip makes xUnit report these
            ' tests as skipped rather than failed.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then Skip = "ExportData needs PresentationCore, which Mono lacks"
        End Sub
    End Class

    ''' <summary>
    ''' Each machine is given an empty chart list, which leaves the template's seven chart slots deleted and adds no chart
    ''' sheet.
    ''' </summary>
    <WpfFact>
    Public Sub ExportData_FillsOneSheetPerMachineTheSummaryAndTheDataRows()
        Dim events = MakeEvents()
        Dim machine1 = New LogMachine("S1", "Skidder 1")
        Dim machine2 = New LogMachine("S2", "Skidder 2")
        ' The week comes from the same Sunday start and 0 adjustment that are passed to
        ' ExportData, so week.Label must match the label the export writes.
        Dim week = LogWeek.FromDate(New Date(2024, 5, 15), DayOfWeek.Sunday, 0)
        ' Both machines have no stored week. Their order here is the order of the machine sheets
        ' asserted below.
        Dim dbWeeks As New Dictionary(Of LogMachine, DbWeek) From {{machine1, Nothing}, {machine2, Nothing}}
        Dim charts As New Dictionary(Of LogMachine, Dictionary(Of Date, String)) From {
            {machine1, New Dictionary(Of Date, String)}, {machine2, New Dictionary(Of Date, String)}}
        Dim output = Path.Combine(TestLogFiles.NewTempFolder(), "week.xlsx")
        ' An earlier export of the same name is replaced.
        File.WriteAllText(output, "old")

        Excel.ExportData(output, Path.Combine(TemplateFolder, "template.xlsx"), week, dbWeeks, events, New List(Of ValvobexLogEventAdjustment) From {MakeAdjustment()},
                         CustomColumns, DbMachines, Nothing, charts, Worksites, DayOfWeek.Sunday, 0)

        Using workbook As New XLWorkbook(output)
            ' The template's "Machine" sheet does not survive. Each machine gets its own sheet
            ' named "Machine - " plus its name, and "Data" comes last.
            Assert.Equal({"Machine - Skidder 1", "Machine - Skidder 2", "Data"}, workbook.Worksheets.Select(Function(s) s.Name))
            Dim first = workbook.Worksheet(1)
            ' Column B of the first sheet holds name, week label and contractor, then both machine
            ' names joined with ", " and the contractor again. The second sheet's contractor is
            ' blank because Skidder 2 has no DbMachine.
            Assert.Equal({"Skidder 1", week.Label, "Forêt Inc", "Skidder 1, Skidder 2", "Forêt Inc"},
                         Enumerable.Range(1, 5).Select(Function(r) first.Cell(r, 2).GetString()))
            Dim second = workbook.Worksheet(2)
            Assert.Equal({"Skidder 2", week.Label, ""}, Enumerable.Range(1, 3).Select(Function(r) second.Cell(r, 2).GetString()))
            Assert.Equal({0, 0}, {first.Pictures.Count, second.Pictures.Count})
            Dim data = workbook.Worksheet("Data")
            ' Unlike ExportRawData, the Data sheet here shows the adjustment's own type "Culvert".
            ' The excluded event is absent, leaving the two kept events then the adjustment.
            Assert.Equal({"Road", "No Data", "Culvert"}, Enumerable.Range(2, 3).Select(Function(r) data.Cell(r, 5).GetString()))
        End Using
    End Sub

    ''' <summary>A template without the "Machine" sheet, or without "WEEK" on it, stops the export.</summary>
    <WpfFact>
    Public Sub ExportData_RefusesATemplateWithoutTheMachineSheetOrItsWeekName()
        Dim folder = TestLogFiles.NewTempFolder()
        Dim machine1 = New LogMachine("S1", "Skidder 1")
        ' Only S1 events are kept, matching the single machine in the weeks dictionary, so the
        ' failure can only come from the broken template.
        Dim events = MakeEvents().Where(Function(e) e.MachineID = "S1").ToList()
        For Each missing In {"Machine", "WEEK"}
            Dim template = Path.Combine(folder, missing & ".xlsx")
            Using workbook As New XLWorkbook(Path.Combine(TemplateFolder, "template.xlsx"))
                ' "WEEK" is deleted from the Machine sheet's own defined names. This checks the
                ' sheet-scoped lookup, not a workbook-level one.
                If missing = "Machine" Then workbook.Worksheet(missing).Delete() Else workbook.Worksheet("Machine").DefinedNames.Delete(missing)
                workbook.SaveAs(template)
            End Using

            Dim ex = Assert.Throws(Of ApplicationException)(
                Sub() Excel.ExportData(Path.Combine(folder, "week.xlsx"), template, LogWeek.FromDate(New Date(2024, 5, 15), DayOfWeek.Sunday, 0),
                                       New Dictionary(Of LogMachine, DbWeek) From {{machine1, Nothing}}, events, New List(Of ValvobexLogEventAdjustment),
                                       CustomColumns, DbMachines, Nothing, New Dictionary(Of LogMachine, Dictionary(Of Date, String)), Worksites, DayOfWeek.Sunday, 0))
            ' The messages are compared exactly, so rewording them in ExportData breaks this test.
            Assert.Equal(If(missing = "Machine", "unable to find sheet", "unable to find named range"), ex.Message)
        Next
    End Sub

End Class
