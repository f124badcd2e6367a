' Downloads remote files over FTP into one local folder as a multi-progress task and records each
' file's local path. ExecuteProcessAsync sets one outer step per file and awaits the downloads one
' after another, in sequence order, each fed the task's cancellation token. Each download's
' callback drives the sub-step bar, which is reset before every file.
Imports System.Threading
Imports PrisaVio.FTP
Imports PrisaVio.Processing

Namespace Import

    Public Class FTPDownloadTask
        Inherits ProcessingTask

        ReadOnly _filePaths As IEnumerable(Of String)
        ReadOnly _outputPath As String
        ''' <summary>
        ''' Filled as downloads finish, so if a download throws, it holds only the paths of earlier
        ''' files.
        ''' </summary>
        ReadOnly _outputPaths As New List(Of String)

        Public ReadOnly Property OutputPaths As List(Of String)
            Get
                Return _outputPaths
            End Get
        End Property

        Public Sub New(filePaths As IEnumerable(Of String), outputPath As String, callerWindow As Windows.Window)
            MyBase.New(callerWindow)
            _filePaths = filePaths
            _outputPath = outputPath
            IsMultiProgress = True
        End Sub

        Protected Overrides Sub Validate()
        End Sub

        Protected Overrides Sub CleanUpAfterException()
        End Sub

        Protected Overrides ReadOnly Property TaskDisplayName As String
            Get
                Return My.Resources.Resources.FTPDownload
            End Get
        End Property

        Protected Overrides Async Function ExecuteProcessAsync() As Task
            Status = My.Resources.Resources.Download
            ' For a sequence that is not a collection, Count walks it once and the loop walks it
            ' again.
            MaxNumberOfSteps = _filePaths.Count
            For Each filePath In _filePaths
                ResetSubStep()
                SubStatus = filePath
                Dim outputPath = Await FTPManager.DownloadFile(filePath, _outputPath, Sub(i) SetSubStep(i), CancellationTokenSource.Token, True)
                _outputPaths.Add(outputPath)
                PerformStep()
            Next
        End Function

    End Class

End Namespace
