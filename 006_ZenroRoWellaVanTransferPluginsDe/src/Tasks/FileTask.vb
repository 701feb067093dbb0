Imports System.Runtime.Serialization
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

''' <summary>
''' The task info of the file tasks (Collection Update, Code Update): the one file sent to the
''' displays.
''' </summary>
<DataContract()>
Public NotInheritable Class FileTaskInfo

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
End Class

Namespace Tasks

    Public MustInherit Class FileTaskProvider
        Inherits TaskInfoProvider(Of FileTaskInfo)

        Protected Overrides Sub UpdateSpecific(currentInfo As FileTaskInfo, newInfo As FileTaskInfo)
            newInfo.File.CopyTo(currentInfo.File)
        End Sub
    End Class

    ''' <summary>
    ''' Version 2 stores the task file as a File element; version 1 held only its name, in FileName.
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
            Return info
        End Function

        Protected Overrides Function SerializeSpecific(info As FileTaskInfo) As XElement
            Return <FileTaskInfo><%= Serialize(info.File, "File") %></FileTaskInfo>
        End Function
    End Class

End Namespace
