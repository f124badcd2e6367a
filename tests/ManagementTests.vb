Imports System.IO
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.Management
Imports Xunit

''' <summary>
''' The list profiles behind the profile windows: their files and their tables.
''' </summary>
<Collection("Database")>
Public Class ManagementTests
    Inherits ProjectTests


    Public Sub New()
        MyBase.New("Road", "Ditch")
    End Sub

    <Fact>
    Public Sub ListProfileFile_IsNamedByTypeAndReadBack()
        ListProfile.ExportWorksites(_folder, New ListProfile("North/South", {"Site 1", "Site 2"}.ToList))

        ' A character a file name can't hold becomes "_".
        Dim file = Path.Combine(_folder, "chantier_North_South.list")
        Assert.Equal({"Site 1", "Site 2"}, ListProfile.GetValues(file))
        Assert.Equal(ListProfile.WORKSITE_FILE_NAME_PREFIX, ListProfile.GetFilePrefixFromType(ListProfile.Types.Worksite))
    End Sub

    <Fact>
    Public Async Function ProfilesDeleteAllThenAdd_KeepsTheStoredProfilesWhenAnAddFails() As Task
        Await Database.EventsProfiles.DeleteAllThenAdd({New ListProfile("A", {"Road"}.ToList)}.ToList)

        ' A value listed twice in one profile breaks the table's key, so nothing is replaced.
        Await Assert.ThrowsAnyAsync(Of Exception)(Function() Database.EventsProfiles.DeleteAllThenAdd({New ListProfile("B", {"Ditch", "Ditch"}.ToList)}.ToList))

        Dim profile = (Await Database.EventsProfiles.Query).Single
        Assert.Equal({"A", "Road"}, {profile.Name, profile.Values.Single})
    End Function

    <Fact>
    Public Async Function ProfilesViewModel_ChecksTheProfileValuesAndSavesTheCheckedOnes() As Task
        Dim table = Await Database.Events.QueryDataTable
        Dim profile As New ProfilesViewModel(New ListProfile("A", {"Ditch", "Gone"}.ToList), table.Copy, "Name", Nothing)
        Assert.Equal({"Road"}, profile.Values.Cast(Of DataRowView).Select(Function(r) r("Name")))
        Assert.Equal({"Ditch"}, profile.ToListProfile.Values)

        ' Checking a value moves it into the profile; a new profile starts empty.
        profile.Values(0)("IsChecked") = True
        Assert.Equal({"Ditch", "Road"}, profile.ToListProfile.Values)
        Assert.Empty(New ProfilesViewModel("B", table.Copy, "Name", Nothing).ToListProfile.Values)
    End Function
End Class
