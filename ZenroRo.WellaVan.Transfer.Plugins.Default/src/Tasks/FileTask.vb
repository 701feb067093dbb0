Imports System.Runtime.Serialization
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

''' <summary>
''' The task info of the file tasks (Collection Update, Code Update): the one file sent to the
''' displays, and how it is run there once sent.
''' </summary>
<DataContract()>
Public NotInheritable Class FileTaskInfo
    Implements IRunnableTaskInfo

    Private _file As New TaskFile()

    <DataMember()>
    Public Property File As TaskFile
        Get
            Return _file
        End Get
        Set(value As TaskFile)
            _file = value
        End Set
    End Property

    ''' <summary>
    ''' Immediate (each display runs the file as soon as it has it) unless set: the schedule's
    ''' WaitToRun moves the whole transfer to RunTime, so nothing waits between send and run.
    ''' </summary>
    <DataMember()>
    Public Property RunMode As RunMode = RunMode.Immediate Implements IRunnableTaskInfo.RunMode
End Class

Namespace Tasks

    Public MustInherit Class FileTaskProvider
        Inherits TaskInfoProvider(Of FileTaskInfo)

        Protected Overrides Sub UpdateSpecific(currentInfo As FileTaskInfo, newInfo As FileTaskInfo)
            newInfo.File.CopyTo(currentInfo.File)
            currentInfo.RunMode = newInfo.RunMode
        End Sub
    End Class

    ''' <summary>
    ''' Version 2 stores the task file as a File element; version 1 held only its name, in FileName.
    ''' Without a RunMode element (the v1 converter writes none) the task runs Immediate.
    ''' </summary>
    Public MustInherit Class FileTaskSerializer
        Inherits XmlItemSerializer(Of Core.Task, FileTaskInfo)

        Protected Overrides ReadOnly Property CurrentVersion As Version
            Get
                Return New Version(2, 0)
            End Get
        End Property

        Protected Overrides Function DeserializeSpecific(data As XElement, version As Version) As FileTaskInfo
            Dim info As New FileTaskInfo()
            If version.Major = 1 Then
                DeserializeFileNameToTaskFile(data.<FileName>.Value, info.File)
            Else
                DeserializeTo(data.<File>.First(), info.File)
            End If
            If data.<RunMode>.Any() Then info.RunMode = CType([Enum].Parse(GetType(RunMode), data.<RunMode>.Value), RunMode)
            Return info
        End Function

        Protected Overrides Function SerializeSpecific(info As FileTaskInfo) As XElement
            Return <FileTaskInfo><%= Serialize(info.File, "File") %><RunMode><%= info.RunMode.ToString() %></RunMode></FileTaskInfo>
        End Function
    End Class

End Namespace
