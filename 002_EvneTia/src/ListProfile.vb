' Holds a named list of string values and writes or reads it as a single text file with the values
' joined by '|'. The three public export methods differ only in the file-name prefix they pass to
' ExportListProfile, and GetFilePrefixFromType maps the Types enum to those same prefixes. File
' names take the form prefix_name.list.
Imports System.IO

Public Class ListProfile

    Public Enum Types
        [Event]
        [Operator]
        [Worksite]
    End Enum

    Public Const OPERATOR_FILE_NAME_PREFIX As String = "operateur"
    Public Const WORKSITE_FILE_NAME_PREFIX As String = "chantier"
    Public Const EVENT_FILE_NAME_PREFIX As String = "type_travail"
    Public Const LIST_EXTENSION As String = ".list"

    Public ReadOnly Property Name As String
    Public ReadOnly Property Values As List(Of String)

    Public Sub New(name As String, values As List(Of String))
        Me._Name = name
        Me._Values = values
    End Sub

    Public Shared Sub ExportEvents(outputFolder As String, listProfile As ListProfile)
        ExportListProfile(outputFolder, listProfile, EVENT_FILE_NAME_PREFIX)
    End Sub

    Public Shared Sub ExportOperators(outputFolder As String, listProfile As ListProfile)
        ExportListProfile(outputFolder, listProfile, OPERATOR_FILE_NAME_PREFIX)
    End Sub

    Public Shared Sub ExportWorksites(outputFolder As String, listProfile As ListProfile)
        ExportListProfile(outputFolder, listProfile, WORKSITE_FILE_NAME_PREFIX)
    End Sub

    Private Shared Sub ExportListProfile(outputFolder As String, listProfile As ListProfile, prefix As String)
        ' Example: prefix "chantier" and name "A/B" give "chantier_A/B.list", which the loop below
        ' turns into "chantier_A_B.list" because '/' is an invalid file-name character.
        Dim listName As String = prefix & "_" & listProfile.Name & LIST_EXTENSION
        For Each invalidChar In Path.GetInvalidFileNameChars()
            listName = listName.Replace(invalidChar, "_")
        Next
        ' Values must not contain '|', because GetValues splits on that same character when
        ' reading the file back.
        Dim content As String = String.Join("|", listProfile.Values)
        ' Overwrites any existing file of the same name in the output folder.
        IO.File.WriteAllText(Path.Combine(outputFolder, listName), content)
    End Sub

    Public Shared Function GetValues(listProfileFilePath As String) As List(Of String)
        Dim fileContent As String = IO.File.ReadAllText(listProfileFilePath)
        ' An empty file yields a one-element list holding an empty string, not an empty list.
        Return fileContent.Split("|").ToList()
    End Function

    Public Shared Function GetFilePrefixFromType(type As Types) As String
        Select Case type
            Case Types.Event
                Return EVENT_FILE_NAME_PREFIX
            Case Types.Operator
                Return OPERATOR_FILE_NAME_PREFIX
            Case Types.Worksite
                Return WORKSITE_FILE_NAME_PREFIX
            Case Else
                ' Reached only when a value outside the three declared members is cast to Types.
                Throw New NotSupportedException
        End Select
    End Function

End Class
