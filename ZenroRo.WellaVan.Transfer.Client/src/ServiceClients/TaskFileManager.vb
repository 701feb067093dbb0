Imports System.IO
Imports System.Security
Imports ZenroRo.WellaVan.Transfer.Client.Plugins
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services

Namespace ServiceClients

    ''' <summary>
    ''' WCF proxy for the task files. UpdateFiles sends the service the files of a task that it
    ''' does not have in their current state.
    ''' </summary>
    Friend NotInheritable Class TaskFileManager
        Inherits Model.ClientBase(Of ITaskFileManager)
        Implements ITaskFileManager

        Public Sub New(uri As String)
            MyBase.New(uri)
        End Sub

        Public Sub UpdateFiles(id As Guid, info As Object, configurator As ITaskInfoConfigurator)
            UpdateFiles(id, configurator.GetTaskFiles(info))
        End Sub

        ''' <summary>
        ''' Only files of this computer or reachable UNC files are checked; a file without a name is
        ''' left alone. The entries of files the service asks for are refreshed from the disk, and
        ''' those files are sent in one archive.
        ''' </summary>
        Public Sub UpdateFiles(id As Guid, files As IEnumerable(Of TaskFile))
            Dim workingTaskFiles = files.Where(Function(tf) String.Equals(tf.OriginalComputer, Environment.MachineName, StringComparison.Ordinal) OrElse IsAvailableUncFile(tf)).ToArray()
            Dim addOrUpdate = CheckTaskFiles(id, Array.ConvertAll(workingTaskFiles, Function(tf) TaskFile.FromOriginalFile(tf.OriginalName)))
            Dim requestedFiles = addOrUpdate.ToDictionary(Function(f) f.OriginalName, Function(f) f, StringComparer.OrdinalIgnoreCase)
            For Each tf In files.Where(Function(x) Not String.IsNullOrEmpty(x.OriginalName) AndAlso requestedFiles.ContainsKey(x.OriginalName))
                requestedFiles(tf.OriginalName).CopyTo(tf)
            Next
            UpdateTaskFiles(TaskFileData.Create(id, requestedFiles.Keys))
        End Sub

        Private Shared Function IsAvailableUncFile(file As TaskFile) As Boolean
            Dim uri As Uri = Nothing
            If Not Uri.TryCreate(file.OriginalName, UriKind.Absolute, uri) Then Return False
            If Not uri.IsUnc Then Return False
            Try
                Return New FileInfo(file.OriginalName).Exists
            Catch ex As IOException
                Return False
            Catch ex As UnauthorizedAccessException
                Return False
            Catch ex As SecurityException
                Return False
            End Try
        End Function

        Public Function CheckTaskFiles(task As Guid, files As IEnumerable(Of TaskFile)) As IEnumerable(Of TaskFile) Implements ITaskFileManager.CheckTaskFiles
            Return TryClientOperation(Function(client) client.CheckTaskFiles(task, files))
        End Function

        Public Sub UpdateTaskFiles(files As TaskFileData) Implements ITaskFileManager.UpdateTaskFiles
            TryClientOperation(Sub(client) client.UpdateTaskFiles(files))
        End Sub
    End Class
End Namespace
