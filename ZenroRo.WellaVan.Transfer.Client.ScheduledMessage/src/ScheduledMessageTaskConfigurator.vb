Imports System.ComponentModel.Composition
Imports System.Globalization
Imports System.IO
Imports System.ServiceModel
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ZenroRo.WellaVan.Transfer.Client.Plugins
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Serialization

''' <summary>
''' Provides support for configuring the scheduled message task: the collection whose design
''' holds the message controls, and a picture directory for each control.
''' </summary>
<TaskInfoConfigurator(ScheduledMessageTaskInfo.TaskTypeName)>
Public NotInheritable Class ScheduledMessageTaskConfigurator
    Inherits TaskInfoConfigurator(Of ScheduledMessageTaskInfo)

    Private ReadOnly _serviceAddress As String

    <ImportingConstructor()>
    Public Sub New(<Import("ServiceBaseAddress")> serviceAddress As String)
        _serviceAddress = serviceAddress & ScheduledMessageTaskInfo.ServiceAddress
    End Sub

    Public Overrides ReadOnly Property DefaultBackgroundColor As Color
        Get
            Return Color.FromRgb(&H9F, &HC5, &HE8)
        End Get
    End Property

    Protected Overrides Function CheckInfoSpecific(info As ScheduledMessageTaskInfo) As CheckResult
        If String.IsNullOrEmpty(info.Collection.OriginalName) OrElse Not File.Exists(info.Collection.OriginalName) Then
            Return CheckResult.Invalid("You must select a valid Collection.")
        End If
        ' The service reads the pictures, so it tests each directory on its own computer.
        Try
            Using host As New ScheduledMessageHostClient(_serviceAddress)
                Return CheckResult.Check(info.Controls, Function(c As ScheduledMessageControl)
                                                            If Not host.TestDirectory(c.Directory) Then
                                                                Return CheckResult.Invalid(String.Format(CultureInfo.CurrentCulture, "You must select a picture directory the service can find for {0}.", c.Name))
                                                            End If
                                                            Return CheckResult.Valid
                                                        End Function)
            End Using
        Catch ex As CommunicationException
            Return CheckResult.Invalid(ex.Message)
        End Try
    End Function

    Private NotInheritable Class ScheduledMessageHostClient
        Inherits ClientBase(Of IScheduledMessageTaskHost)
        Implements IScheduledMessageTaskHost

        Public Sub New(address As String)
            MyBase.New(WcfBindingHelper.CreateDefaultBinding(), WcfBindingHelper.CreateEndpoint(New Uri(address)))
        End Sub

        Public Function TestDirectory(directory As String) As Boolean Implements IScheduledMessageTaskHost.TestDirectory
            Return Channel.TestDirectory(directory)
        End Function
    End Class

    ''' <summary>
    ''' The controls are copied as clones, so editing the copy leaves the original untouched.
    ''' </summary>
    Protected Overrides Sub CopySpecific(original As ScheduledMessageTaskInfo, copy As ScheduledMessageTaskInfo)
        original.Collection.CopyTo(copy.Collection)
        copy.Polled = original.Polled
        copy.PollRate = original.PollRate
        copy.Controls.Clear()
        For Each c In original.Controls
            copy.Controls.Add(c.Clone())
        Next
    End Sub

    Public Overrides Function CreateConfigurator() As Control
        Return New TaskEditor()
    End Function

    ''' <summary>
    ''' The task has no status display of its own; its events reach the client as transfer
    ''' progress.
    ''' </summary>
    Public Overrides Function CreateStatusDisplay() As Control
        Return Nothing
    End Function

    ''' <summary>
    ''' Only the collection is sent; the pictures are read from their directories by the service.
    ''' </summary>
    Protected Overrides Function GetTaskFilesSpecific(info As ScheduledMessageTaskInfo) As IEnumerable(Of TaskFile)
        Return New TaskFile() {info.Collection}
    End Function

End Class
