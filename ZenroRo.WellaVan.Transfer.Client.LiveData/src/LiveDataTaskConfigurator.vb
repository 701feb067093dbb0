Imports System.ComponentModel.Composition
Imports System.Globalization
Imports System.IO
Imports System.ServiceModel
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ZenroRo.WellaVan.Transfer.Client.LiveData
Imports ZenroRo.WellaVan.Transfer.Client.Plugins
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Serialization
Imports ZenroRo.WellaVan.Transfer.LiveData.Plugins

''' <summary>
''' Provides support for configuring the live data task.
''' </summary>
<TaskInfoConfigurator("Live Data")>
Public NotInheritable Class LiveDataTaskConfigurator
    Inherits TaskInfoConfigurator(Of LiveDataTaskInfo)
    Implements IDisposable

    Private ReadOnly _serviceAddress As String
    Private ReadOnly _configurators As Dictionary(Of String, ISourceConfigurator)

    ''' <summary>
    ''' Initializes a new instance of the <see cref="LiveDataTaskConfigurator" /> class.
    ''' </summary>
    ''' <param name="serviceAddress">The base address of the WCF service.</param>
    ''' <param name="configurators">The source configurators.</param>
    <ImportingConstructor>
    Public Sub New(<Import("ServiceBaseAddress")> serviceAddress As String, <ImportMany> configurators As IEnumerable(Of Lazy(Of ISourceConfigurator, ISourceMetadata)))

        If serviceAddress Is Nothing Then
            Throw New ArgumentNullException("serviceAddress")
        End If
        If String.IsNullOrWhiteSpace(serviceAddress) Then
            Throw New ArgumentException("Service address cannot be blank.", "serviceAddress")
        End If
        If configurators Is Nothing Then
            Throw New ArgumentNullException("configurators")
        End If

        '' Set service address that applies to ONLY live data task.
        _serviceAddress = serviceAddress & "/Tasks/LiveData"
        ' ToDictionary throws ArgumentException if two configurators share a name. The ordinal
        ' comparer keeps names that differ only in case as separate keys. Each Lazy value is
        ' created here.
        _configurators = configurators.ToDictionary(Function(l) l.Metadata.Name, Function(l) l.Value, StringComparer.Ordinal)
    End Sub

    ''' <summary>
    ''' Every instance uses this same fixed folder under the user's temp path.
    ''' </summary>
    Public Shared ReadOnly Property FlashTempDirectory As String
        Get
            Return Path.Combine(Path.GetTempPath, "TransferLiveDataFlash")
        End Get
    End Property

    Private disposedValue As Boolean
    Private Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ''Delete the temp directory
                If Directory.Exists(FlashTempDirectory) Then
                    ' The delete is recursive. Because the folder is shared, disposing any
                    ' instance removes it for all.
                    Directory.Delete(FlashTempDirectory, True)
                End If
            End If
        End If
        ' The flag is set even when disposing is False, so later Dispose calls do nothing.
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The color to use for the background.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultBackgroundColor As Color
        Get
            Return Color.FromRgb(&HCD, &HC9, &H41)
        End Get
    End Property

    ''' <summary>
    ''' Performs a check specific to a task type.
    ''' </summary>
    ''' <param name="info">Instance to check.</param>
    '''  <returns>Result of check.</returns>
    Protected Overrides Function CheckInfoSpecific(info As LiveDataTaskInfo) As CheckResult
        If String.IsNullOrWhiteSpace(info.CustomerId) Then
            Return CheckResult.Invalid("You must enter a Customer ID. Use building name if no ID has been provided.")
        End If

        '' Invalid collection file path
        If (Not String.IsNullOrEmpty(info.Collection.OriginalName)) AndAlso Not File.Exists(info.Collection.OriginalName) Then
            Return CheckResult.Invalid(String.Format(CultureInfo.CurrentCulture, "You must enter a valid Collection or set to blank. {0}", info.Collection.OriginalName))
        End If

        ' Unknown source types are rejected before the update frequency is checked. A zero or
        ' negative frequency is invalid.
        Return CheckResult.Check(info.Sources, Function(s As ISourceAddress)
                                                   Dim config As ISourceConfigurator = Nothing
                                                   If Not _configurators.TryGetValue(s.Name, config) Then
                                                       Return CheckResult.Invalid("Unknown source type: " & s.Name)
                                                   ElseIf s.UpdateFrequency <= TimeSpan.Zero Then
                                                       Return CheckResult.Invalid(String.Format(CultureInfo.CurrentCulture, "Update frequency for {0} is invalid.", s.Name))
                                                   Else
                                                       ' Only known sources with a positive frequency reach
                                                       ' the source's own configurator.
                                                       Return config.Check(s)
                                                   End If
                                               End Function)
    End Function

    ''' <summary>
    ''' When overridden in a derived class, copies the configuration.
    ''' </summary>
    ''' <param name="original">Original.</param>
    ''' <param name="copy">Copy.</param>
    Protected Overrides Sub CopySpecific(original As LiveDataTaskInfo, copy As LiveDataTaskInfo)
        original.Collection.CopyTo(copy.Collection)
        copy.Sources.Clear()
        For Each s As ISourceAddress In original.Sources
            ' The indexer throws KeyNotFoundException for a source type with no configurator.
            ' Copy does not skip such sources the way GetTaskFilesSpecific does.
            copy.Sources.Add(_configurators(s.Name).Copy(s))
        Next
        copy.CustomerId = original.CustomerId
    End Sub

    ''' <summary>
    ''' Creates an instance of a control that can edit the configuration.
    ''' </summary>
    ''' <returns>Control.  Can be <c>null</c> if not required.</returns>
    Public Overrides Function CreateConfigurator() As Control
        ' Each editor gets its own WCF client, and TaskEditor disposes it.
        Return New TaskEditor(New LiveDataHostClient(_serviceAddress), _configurators)
    End Function

    ''' <summary>
    ''' Creates an instance of a control that can be used to display status.
    ''' </summary>
    ''' <returns>Control.  Can be <c>null</c> if not required.</returns>
    Public Overrides Function CreateStatusDisplay() As Control
        Return New StatusDisplay
    End Function

    Private NotInheritable Class LiveDataHostClient
        Inherits ClientBase(Of ILiveDataTaskHost)
        Implements ILiveDataTaskHost

        Public Sub New(address As String)
            ' The address already ends in "/Tasks/LiveData", added in the constructor.
            MyBase.New(WcfBindingHelper.CreateDefaultBinding(), WcfBindingHelper.CreateEndpoint(New Uri(address)))
        End Sub

        Public Function TestSource(address As String) As SourceTestResult Implements ILiveDataTaskHost.TestSource
            Return Channel.TestSource(address)
        End Function
    End Class

    ''' <summary>
    ''' When overridden in a derived class, creates the task files for the task.
    ''' </summary>
    ''' <param name="info">Information.</param>
    ''' <returns>Files.</returns>
    Protected Overrides Function GetTaskFilesSpecific(info As LiveDataTaskInfo) As IEnumerable(Of TaskFile)
        ' Sources with no configurator add no files. The collection file is always appended
        ' last, even when its name is blank.
        Return info.Sources.Where(Function(s) Me._configurators.ContainsKey(s.Name)).SelectMany(Function(s) Me._configurators(s.Name).GetTaskFiles(s), Function(s As ISourceAddress, tf As TaskFile) tf).Concat(New TaskFile() {info.Collection})
    End Function

End Class
