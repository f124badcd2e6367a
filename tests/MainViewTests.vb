Imports EvneTia
Imports PrisaVio.Data
Imports Xunit

''' <summary>
''' The week view's logic that runs without WPF: which events a merge treats as having the same
''' attributes.
''' </summary>
Public Class MainViewTests

    Private Shared Function NewEvent(hour As Integer, type As String, isApproved As Boolean?, Optional isExcluded As Boolean = False, Optional worksite As String = "W1") As ValvobexLogDatabaseEventViewModel
        Return New ValvobexLogDatabaseEventViewModel(New ValvobexLogEvent("M1", "1", New Date(2024, 5, 15, hour, 0, 0), type, "", worksite, "Op", Nothing, 1.0, isApproved, "comment " & hour, isExcluded, Nothing), 0, False)
    End Function

    <Fact>
    Public Sub AttributesComparer_MergeAsksOnlyWhenCarriedAttributesDiffer()
        Dim comparer As New ValvobexLogEventAttributesEqualityComparer

        ' Times and comments differ; a missing client equals an empty one.
        Dim same = {NewEvent(8, "Work", True), NewEvent(9, "Work", True)}
        same(1).Client = ""
        Assert.Single(same.Distinct(comparer))

        Assert.Equal(2, {NewEvent(8, "Work", True), NewEvent(9, "Work", False)}.Distinct(comparer).Count)
        Assert.Equal(2, {NewEvent(8, "Work", True), NewEvent(9, "Work", True, isExcluded:=True)}.Distinct(comparer).Count)
        Assert.Equal(2, {NewEvent(8, "Work", Nothing), NewEvent(9, "Work", Nothing, worksite:="W2")}.Distinct(comparer).Count)
    End Sub

End Class
