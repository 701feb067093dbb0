' Reads a local file as SourceData, either as an observable or directly, after mapping the
' requested location through a resolver supplied at construction. Both paths reject a null
' location, resolve it, check that the file exists and stamp the result with the file's last write
' time. The observable path reports a missing file as an error notification instead of throwing.
Imports System.IO
Imports System.Text
Imports System.Reactive.Linq
Imports ZenroRo.WellaVan.Transfer.LiveData.Plugins

Namespace Providers

    ''' <summary>
    ''' Asynchronous file system provider.
    ''' </summary>
    Friend NotInheritable Class FileDataProvider
        Implements IAsyncDataProvider

        Private ReadOnly _fileNameResolver As Func(Of String, String)
        Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Execution.LiveData")

        Public Sub New(fileNameResolver As Func(Of String, String))
            If fileNameResolver Is Nothing Then Throw New ArgumentNullException("fileNameResolver")
            _fileNameResolver = fileNameResolver
        End Sub

        ''' <summary>
        ''' The existence check runs when this method is called, but the file is opened only when
        ''' the returned sequence is subscribed, once per subscription, and Observable.Using closes
        ''' it when that sequence ends.
        ''' </summary>
        Public Function GetDataAsync(location As String) As IObservable(Of SourceData) Implements IAsyncDataProvider.GetDataAsync
            If location Is Nothing Then Throw New ArgumentNullException("location")
            location = _fileNameResolver(location)

            If Not File.Exists(location) Then
                Return Observable.Throw(Of SourceData)(New FileNotFoundException("The source file does not exist.", location))
            End If

            _trace.TraceEvent(TraceEventType.Information, 0, "Provider: Beginning async file request for {0} at {1:G}.", location, Date.Now)

            ' Asychronous file reading (did not include File.ReadAllText as that seemed to change the encoding on the string...)
            Return Observable.Using(
                Function() New FileStream(location, FileMode.Open, FileAccess.Read, FileShare.Read, 131072, True),
                Function(fs) fs.ReadAsync(CInt(fs.Length)).Select(
                Function(data) New SourceData(Encoding.UTF8.GetString(data, 0, data.Length), File.GetLastWriteTime(location))))
        End Function

        Public Function GetData(location As String) As SourceData Implements IDataProvider.GetData
            If location Is Nothing Then Throw New ArgumentNullException("location")
            location = _fileNameResolver(location)
            If Not File.Exists(location) Then Throw New FileNotFoundException("The source file does not exist.", location)
            _trace.TraceEvent(TraceEventType.Information, 0, "Provider: Beginning file request for {0} at {1:G}.", location, Date.Now)
            ' ReadAllText picks the encoding from a byte order mark, whereas the async path always
            ' decodes the bytes as UTF-8.
            Return New SourceData(File.ReadAllText(location), File.GetLastWriteTime(location))
        End Function
    End Class
End Namespace
