Imports System.ComponentModel.Composition
Imports System.Windows.Controls
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Plugins

''' <summary>
''' Base of the target configurators of the client plug-ins; the client imports each one with the
''' target type its TargetInfoConfiguratorAttribute names. I is the target info, F the discovery
''' filter control and P the discovery parameters read from it.
''' </summary>
Public MustInherit Class TargetInfoConfigurator(Of I, F As Control, P As TargetDiscoveryParameters)
	Implements ITargetInfoConfigurator

	''' <summary>
	''' The Type of the targets CreateLocal makes.
	''' </summary>
	Protected MustOverride ReadOnly Property TargetType As String

	Protected MustOverride Function CreateInfo() As Object

	''' <summary>
	''' A new target, not yet saved to the service, with a new info, no name and an empty Id,
	''' which saving the targets window's changes takes for a target to create.
	''' </summary>
	Public Function CreateLocal() As Target Implements ITargetInfoConfigurator.CreateLocal
		Return New Target(TargetType, CreateInfo(), Guid.Empty)
	End Function

	Public MustOverride Function CreateControl() As ItemsControl Implements ITargetInfoConfigurator.CreateControl

	''' <summary>
	''' Each action becomes a button of the targets window.
	''' </summary>
	Public Overridable Function AdditionalActions() As TargetConfigurationAction() Implements ITargetInfoConfigurator.AdditionalActions
		Return New TargetConfigurationAction() {}
	End Function

	''' <summary>
	''' Nothing or an empty string lets the targets be saved; anything else is the error shown.
	''' </summary>
	Public Overridable Function CanSaveChanges(targets As IEnumerable(Of Target)) As String Implements ITargetInfoConfigurator.CanSaveChanges
		Return Nothing
	End Function

	Public Function CreateDiscoveryFilter() As Control Implements ITargetInfoConfigurator.CreateDiscoveryFilter
		Return CreateDiscoveryFilterSpecific()
	End Function

	Protected MustOverride Function CreateDiscoveryFilterSpecific() As F

	Public Function GetDiscoveryParameters(filter As Control) As TargetDiscoveryParameters Implements ITargetInfoConfigurator.GetDiscoveryParameters
		Return GetDiscoveryParametersSpecific(DirectCast(filter, F))
	End Function

	Protected MustOverride Function GetDiscoveryParametersSpecific(filter As F) As P

	Public Function CreateTestDisplay(targetInfo As Object) As TestStatusControl Implements ITargetInfoConfigurator.CreateTestDisplay
		Return CreateTestDisplaySpecific(DirectCast(targetInfo, I))
	End Function

	Protected MustOverride Function CreateTestDisplaySpecific(targetInfo As I) As TestStatusControl
End Class

''' <summary>
''' Exports a target configurator as ITargetInfoConfigurator; Type, the target type it
''' configures, is the metadata the client reads through ITransferItemMetadata.
''' </summary>
<MetadataAttribute>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
Public NotInheritable Class TargetInfoConfiguratorAttribute
	Inherits TransferItemMetadataAttribute

	Public Sub New(type As String)
		MyBase.New(GetType(ITargetInfoConfigurator), type)
	End Sub
End Class

''' <summary>
''' A further action a target configurator offers, shown as a button labelled Name.
''' </summary>
Public NotInheritable Class TargetConfigurationAction
	Private ReadOnly _name As String
	Private ReadOnly _action As Action

	Public Sub New(name As String, action As Action)
		_name = name
		_action = action
	End Sub

	Public ReadOnly Property Name As String
		Get
			Return _name
		End Get
	End Property

	Public ReadOnly Property Action As Action
		Get
			Return _action
		End Get
	End Property
End Class
