Imports System.Globalization
Imports System.IO
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ZenroRo.WellaVan.Transfer.Client.Plugins
Imports ZenroRo.WellaVan.Transfer.Core

''' <summary>
''' Provides support for configuring the scheduled message task: the collection whose design
''' holds the message controls, and a picture directory for each control.
''' </summary>
<TaskInfoConfigurator(ScheduledMessageTaskInfo.TaskTypeName)>
Public NotInheritable Class ScheduledMessageTaskConfigurator
    Inherits TaskInfoConfigurator(Of ScheduledMessageTaskInfo)

    Public Overrides ReadOnly Property DefaultBackgroundColor As Color
        Get
            Return Color.FromRgb(&H9F, &HC5, &HE8)
        End Get
    End Property

    Protected Overrides Function CheckInfoSpecific(info As ScheduledMessageTaskInfo) As CheckResult
        If String.IsNullOrEmpty(info.Collection.OriginalName) OrElse Not File.Exists(info.Collection.OriginalName) Then
            Return CheckResult.Invalid("You must select a valid Collection.")
        End If
        Return CheckResult.Check(info.Controls, Function(c As ScheduledMessageControl)
                                                    If String.IsNullOrWhiteSpace(c.Directory) Then
                                                        Return CheckResult.Invalid(String.Format(CultureInfo.CurrentCulture, "You must select a picture directory for {0}.", c.Name))
                                                    End If
                                                    Return CheckResult.Valid
                                                End Function)
    End Function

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
