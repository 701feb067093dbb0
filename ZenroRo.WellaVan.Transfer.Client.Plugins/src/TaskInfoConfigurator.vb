Imports System.ComponentModel.Composition
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Plugins

''' <summary>
''' Base of the task configurators of the client plug-ins; the client imports each one with the
''' task type its TaskInfoConfiguratorAttribute names. The untyped members of
''' ITaskInfoConfigurator hand the info on as a T to the members a configurator overrides.
''' </summary>
Public MustInherit Class TaskInfoConfigurator(Of T As New)
	Implements ITaskInfoConfigurator

	Public MustOverride ReadOnly Property DefaultBackgroundColor As Color Implements ITaskInfoConfigurator.DefaultBackgroundColor

	''' <summary>
	''' An info that is not a T, Nothing included, is invalid.
	''' </summary>
	Public Function CheckInfo(info As Object) As CheckResult Implements ITaskInfoConfigurator.CheckInfo
		If Not TypeOf info Is T Then Return CheckResult.Invalid("The task configuration is not a " & GetType(T).Name & ".")
		Return CheckInfoSpecific(DirectCast(info, T))
	End Function

	Protected Overridable Function CheckInfoSpecific(info As T) As CheckResult
		Return CheckResult.Valid
	End Function

	''' <summary>
	''' The copy starts as a new local info, then CopySpecific fills it from the original.
	''' </summary>
	Public Function Copy(info As Object) As Object Implements ITaskInfoConfigurator.Copy
		Dim result = DirectCast(CreateLocalInfo(), T)
		CopySpecific(DirectCast(info, T), result)
		Return result
	End Function

	Protected MustOverride Sub CopySpecific(original As T, copy As T)

	Public Overridable Function CreateLocalInfo() As Object Implements ITaskInfoConfigurator.CreateLocalInfo
		Return New T()
	End Function

	Public MustOverride Function CreateConfigurator() As Control Implements ITaskInfoConfigurator.CreateConfigurator

	Public MustOverride Function CreateStatusDisplay() As Control Implements ITaskInfoConfigurator.CreateStatusDisplay

	Public Function GetTaskFiles(info As Object) As IEnumerable(Of TaskFile) Implements ITaskInfoConfigurator.GetTaskFiles
		Return GetTaskFilesSpecific(DirectCast(info, T))
	End Function

	Protected MustOverride Function GetTaskFilesSpecific(info As T) As IEnumerable(Of TaskFile)
End Class

''' <summary>
''' Exports a task configurator as ITaskInfoConfigurator; Type, the task type it configures, is
''' the metadata the client reads through ITransferItemMetadata.
''' </summary>
<MetadataAttribute>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
Public NotInheritable Class TaskInfoConfiguratorAttribute
	Inherits TransferItemMetadataAttribute

	Public Sub New(type As String)
		MyBase.New(GetType(ITaskInfoConfigurator), type)
	End Sub
End Class
