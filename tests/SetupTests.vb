Imports System.IO
Imports System.Text.RegularExpressions
Imports EvneTia
Imports EvneTia.SQLite
Imports Xunit
Imports Settings = PrisaVio.My.MySettings

''' <summary>
''' The settings window's jobs. The windows do not load without WPF, so these tests make the calls they make, and read
''' the names their XAML binds.
''' </summary>
<Collection("Database")>
Public Class SetupTests
    Inherits ProjectTests


    Friend Shared Function SourceText(relativePath As String) As String
        Dim folder = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(folder.FullName, "004_PrisaVio"))
            folder = folder.Parent
        Loop
        Return File.ReadAllText(Path.Combine(folder.FullName, "004_PrisaVio", "src", relativePath))
    End Function

    ''' <summary>
    ''' The settings window and the auto-split window write My.Settings through bindings by name: a name that is no
    ''' setting saves nothing. The admin's client list selects by the client's id.
    ''' </summary>
    <Fact>
    Public Sub SettingsWindows_BindSettingsAndClientFieldsThatExist()
        Dim xaml = SourceText("Config/WndConfig.xaml") & SourceText("Config/WndAutoSplitSettings.xaml")
        Dim settingNames = Regex.Matches(xaml, "MySettings\.Default\}, Path=(\w+)").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList

        Assert.Contains("AutoSplitDayOnImport", settingNames)
        Assert.Contains("IsMaxApprobationUnlocked", settingNames)
        Assert.All(settingNames, Sub(name) Assert.NotNull(GetType(Settings).GetProperty(name)))
        Dim clientPaths = Regex.Match(xaml, "x:Name=""cboClient""[^>]*DisplayMemberPath=""(\w+)"" SelectedValuePath=""(\w+)""")
        Assert.All({clientPaths.Groups(1).Value, clientPaths.Groups(2).Value}, Sub(name) Assert.NotNull(GetType(PrisaVio.PortailVALVOBEXManager.Client).GetProperty(name)))
    End Sub

    ''' <summary>
    ''' As the custom columns window does: a new row is a text column until its type is picked from the list of type
    ''' numbers (Long, as the table holds them), and OK writes the rows.
    ''' </summary>
    <Fact>
    Public Async Function CustomColumnsWindow_NewRowsAreTextColumnsAndOKSavesThem() As Task
        Dim table = Await Database.CustomColumns.QueryDataTable
        Dim typeColumn = table.Columns(CustomColumns.Schema.TYPE_COLUMN_NAME)
        Assert.Equal(GetType(Long), typeColumn.DataType)
        typeColumn.DefaultValue = CLng(CustomColumn.CustomColumnType.Text)

        For Each name In {"Note", "Load"}
            Dim row = table.DefaultView.AddNew
            row(CustomColumns.Schema.NAME_COLUMN_NAME) = name
            row.EndEdit()
        Next
        table.Rows(1)(CustomColumns.Schema.TYPE_COLUMN_NAME) = CLng(CustomColumn.CustomColumnType.Numeric)
        table.AcceptChanges()
        Await Database.CustomColumns.Update(table)

        Dim saved = Await Database.CustomColumns.Query
        Assert.Equal({"Text", "Numeric"}, {"Note", "Load"}.Select(Function(n) saved.Single(Function(c) c.Name = n).Type.ToString))
    End Function

End Class
