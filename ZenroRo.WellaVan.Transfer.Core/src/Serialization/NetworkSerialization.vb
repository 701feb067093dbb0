Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.Xml

Namespace Serialization

    ''' <summary>
    ''' Substitutes as the operation behavior that uses the <see cref="NetDataContractSerializer"/>.
    ''' </summary>
    Public NotInheritable Class NetDataContractSerializerOperationBehavior
        Inherits DataContractSerializerOperationBehavior

        Public Sub New(ByVal operation As OperationDescription)
            MyBase.New(operation)
        End Sub

        Public Sub New(ByVal operation As OperationDescription, ByVal dataContractFormatAttribute As DataContractFormatAttribute)
            MyBase.New(operation, dataContractFormatAttribute)
        End Sub

        Public Overrides Function CreateSerializer(ByVal type As Type, ByVal name As String, ByVal ns As String, ByVal knownTypes As IList(Of Type)) As XmlObjectSerializer
            Return New NetDataContractSerializer(name, ns)
        End Function

        Public Overrides Function CreateSerializer(ByVal type As Type, ByVal name As XmlDictionaryString, ByVal ns As XmlDictionaryString, ByVal knownTypes As IList(Of Type)) As XmlObjectSerializer
            Return New NetDataContractSerializer(name, ns)
        End Function

    End Class

    ''' <summary>
    ''' Use the NetDataContractSerializer
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class UseNetDataContractSerializerAttribute
        Inherits Attribute
        Implements IOperationBehavior

        Public Sub AddBindingParameters(ByVal operationDescription As OperationDescription, ByVal bindingParameters As BindingParameterCollection) Implements IOperationBehavior.AddBindingParameters
        End Sub

        Public Sub ApplyClientBehavior(ByVal operationDescription As OperationDescription, ByVal clientOperation As System.ServiceModel.Dispatcher.ClientOperation) Implements IOperationBehavior.ApplyClientBehavior
            ReplaceDataContractSerializerOperationBehavior(operationDescription)
        End Sub

        Public Sub ApplyDispatchBehavior(ByVal operationDescription As OperationDescription, ByVal dispatchOperation As System.ServiceModel.Dispatcher.DispatchOperation) Implements IOperationBehavior.ApplyDispatchBehavior
            ReplaceDataContractSerializerOperationBehavior(operationDescription)
        End Sub

        Public Sub Validate(ByVal operationDescription As OperationDescription) Implements IOperationBehavior.Validate
            ' Nothing to do.
        End Sub

        Private Shared Sub ReplaceDataContractSerializerOperationBehavior(ByVal operationDescription As OperationDescription)
            Dim dcsOperationBehavior As DataContractSerializerOperationBehavior = operationDescription.Behaviors.Find(Of DataContractSerializerOperationBehavior)()
            If dcsOperationBehavior IsNot Nothing Then
                operationDescription.Behaviors.Remove(dcsOperationBehavior)
                operationDescription.Behaviors.Add(New NetDataContractSerializerOperationBehavior(operationDescription))
            End If
        End Sub

    End Class

End Namespace
