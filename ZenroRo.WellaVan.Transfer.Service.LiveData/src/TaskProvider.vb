' Hosts live-data task info as a single-instance WCF service. It merges edited task info into
' stored info and answers source-address tests. The constructor builds a provider factory from a
' private file provider and the imported providers, and a name-keyed map of source providers that
' the merge uses. TestSource asks the factory for a provider. If it gets the file provider, the
' address is classified by path shape and by a file search under the base directory; any other
' provider is actually read.
Imports System.Collections.Generic
Imports System.ComponentModel.Composition
Imports System.Linq
Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.LiveData.Plugins
Imports ZenroRo.WellaVan.Transfer.Service.Plugins
Imports System.IO

<TaskInfoProvider("Live Data", ScheduleType.Sustained, ServiceRelativeAddress:="/Tasks/LiveData", ServiceType:=GetType(ILiveDataTaskHost))>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public NotInheritable Class TaskProvider
    Inherits HostTaskInfoProvider(Of LiveDataTaskInfo)
    Implements ILiveDataTaskHost


    ''' <summary>
    ''' Only recognised by type in TestSource; GetData throws, so data is never read through it.
    ''' </summary>
    Private NotInheritable Class TaskFileDataProvider
        Implements IDataProvider

        Public Shared Function IsLocalFile(ByVal location As String) As Boolean

            Return Path.IsPathRooted(location)

        End Function

        ''' <summary>
        ''' Treats location as a search pattern under baseDirectory, recursively, and parses each
        ''' match's first relative folder as a task Guid. For example, base "C:\T" and file
        ''' "C:\T\&lt;guid&gt;\a.csv" give localPath "&lt;guid&gt;\a.csv", so the Guid is taken; a
        ''' file directly in "C:\T" has no separator (guidEnd -1) and is skipped. The query is lazy
        ''' and repeats a Guid once per matching file.
        ''' </summary>
        Public Shared Function IsPresent(ByVal location As String, ByVal baseDirectory As String) As IEnumerable(Of Guid)

            Dim cuts = _
                From f In Directory.EnumerateFiles(baseDirectory, location, SearchOption.AllDirectories)
                Select f, localPath = f.Substring(baseDirectory.Length).TrimStart(Path.DirectorySeparatorChar)

            Dim info = _
                From d In cuts
                Select d, guidEnd = d.localPath.IndexOf(Path.DirectorySeparatorChar)

            Return _
                From p In info
                Where p.guidEnd > 0
                Select Guid.Parse(p.d.localPath.Substring(0, p.guidEnd))

        End Function

        Public Function GetData(ByVal location As String) As SourceData Implements IDataProvider.GetData

            Throw New NotSupportedException("Unknown location type")

        End Function

    End Class

    <ImportingConstructor()>
    Public Sub New(<ImportMany> providers As IEnumerable(Of Lazy(Of IDataProvider, IDataExportMetadata)) _
                   , <ImportMany> sourceProviders As IEnumerable(Of Lazy(Of ISourceProvider, ISourceMetadata)) _
                   , <Import("TaskFileBaseDirectory")> baseDirectory As String)

        If providers Is Nothing Then
            Throw New ArgumentNullException("providers")
        End If
        If sourceProviders Is Nothing Then
            Throw New ArgumentNullException("sourceProviders")
        End If
        If baseDirectory Is Nothing Then
            Throw New ArgumentNullException("baseDirectory")
        ElseIf String.IsNullOrWhiteSpace(baseDirectory) Then
            Throw New ArgumentException("Base directory cannot be blank.", "baseDirectory")
        End If

        _dataProviders = New DataFactories.DataProviderFactory(New TaskFileDataProvider(), providers)
        ' Keys are case-sensitive; ToDictionary throws if two providers share a name.
        _sourceProviders = sourceProviders.ToDictionary(Function(l) l.Metadata.Name, Function(l) l.Value, StringComparer.Ordinal)
        _baseDirectory = baseDirectory

    End Sub

    ''' <summary>
    ''' Merges sources by position. Extra current entries are trimmed, same-type entries are updated
    ''' in place through the provider registered under their name, different-type entries are
    ''' replaced by the incoming object, and missing ones are appended. For example, current 1 and
    ''' new 3: index 0 is merged, then new(1) and new(2) are added.
    ''' </summary>
    Protected Overrides Sub UpdateSpecific(currentInfo As LiveDataTaskInfo, newInfo As LiveDataTaskInfo)

        newInfo.Collection.CopyTo(currentInfo.Collection)

        ' Removing at newInfo.Sources.Count shrinks the list to the new count, so every index in
        ' the loop below is valid for both lists.
        While currentInfo.Sources.Count > newInfo.Sources.Count
            currentInfo.Sources.RemoveAt(newInfo.Sources.Count)
        End While

        For i = 0 To currentInfo.Sources.Count - 1

            Dim current = currentInfo.Sources(i)
            Dim incoming = newInfo.Sources(i)

            If current.[GetType]() Is incoming.[GetType]() Then
                current.UpdateFrequency = incoming.UpdateFrequency
                _sourceProviders(current.Name).Update(current, incoming)
            Else
                currentInfo.Sources(i) = incoming
            End If
        Next

        While currentInfo.Sources.Count < newInfo.Sources.Count
            currentInfo.Sources.Add(newInfo.Sources(currentInfo.Sources.Count))
        End While

        currentInfo.CustomerId = newInfo.CustomerId

    End Sub

    Public Function TestSource(address As String) As SourceTestResult Implements ILiveDataTaskHost.TestSource

        If String.IsNullOrWhiteSpace(address) Then
            Return SourceTestResult.Empty
        End If

        Dim provider = _dataProviders.GetProvider(address)

        If provider Is Nothing Then
            Return SourceTestResult.NoProvider
        End If

        ' The file provider cannot read data, so the address is judged by its form instead. A
        ' rooted path is a local file; a relative one is searched for under the task folders.
        If TypeOf provider Is TaskFileDataProvider Then

            If TaskFileDataProvider.IsLocalFile(address) Then
                Return SourceTestResult.LocalFile
            End If

            Dim taskGuid = TaskFileDataProvider.IsPresent(address, _baseDirectory).ToArray()
            If taskGuid.Length > 0 Then
                Return SourceTestResult.InTasks(taskGuid)
            End If

            Return SourceTestResult.LocalFile

        End If

        ' Any failure while reading becomes a Failed result that carries the exception message.
        Try

            If String.IsNullOrEmpty(provider.GetData(address).Data) Then
                Return SourceTestResult.Empty
            End If

            Return SourceTestResult.Success

        Catch ex As Exception

            Return SourceTestResult.Failed(ex.Message)

        End Try

    End Function


    Private ReadOnly _dataProviders As DataFactories.DataProviderFactory

    Private ReadOnly _sourceProviders As Dictionary(Of String, ISourceProvider)

    Private ReadOnly _baseDirectory As String

End Class
