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

        ''' <summary>
        ''' The type and knownTypes arguments are ignored because this serializer writes .NET type
        ''' and assembly names into the message itself. The attached binder then decides, on
        ''' reading, which of those names may be loaded.
        ''' </summary>
        Public Overrides Function CreateSerializer(ByVal type As Type, ByVal name As String, ByVal ns As String, ByVal knownTypes As IList(Of Type)) As XmlObjectSerializer
            Return New NetDataContractSerializer(name, ns) With {.Binder = New NetworkSerializationBinder()}
        End Function

        ''' <summary>
        ''' This overload does the same as the string overload. Both must attach the binder, since
        ''' the framework may call either one.
        ''' </summary>
        Public Overrides Function CreateSerializer(ByVal type As Type, ByVal name As XmlDictionaryString, ByVal ns As XmlDictionaryString, ByVal knownTypes As IList(Of Type)) As XmlObjectSerializer
            Return New NetDataContractSerializer(name, ns) With {.Binder = New NetworkSerializationBinder()}
        End Function

    End Class

    ''' <summary>
    ''' Binds only the program's own types and the framework's plain data types, collections and exceptions,
    ''' so that a message can't name a type whose creation runs code.
    ''' </summary>
    Friend NotInheritable Class NetworkSerializationBinder
        Inherits SerializationBinder

        ''' <summary>
        ''' These names are matched exactly against Type.FullName. A closed generic such as
        ''' Nullable(Of Integer) reaches this check as its definition "System.Nullable`1" through
        ''' the recursion in IsDataType.
        ''' </summary>
        Private Shared ReadOnly DataTypes As String() = {"System.Object", "System.String", "System.Decimal", "System.DateTime", "System.DateTimeOffset", "System.TimeSpan", "System.Guid", "System.Version", "System.Uri", "System.Nullable`1", "System.DBNull", "System.Windows.Rect", "System.Windows.Media.Color"}
        ''' <summary>
        ''' These are matched exactly against Type.Namespace, so a type in a deeper namespace does
        ''' not match. A type from these namespaces must also be marked serializable.
        ''' </summary>
        Private Shared ReadOnly DataNamespaces As String() = {"System.Collections", "System.Collections.Generic", "System.Collections.ObjectModel", "System.Collections.Specialized"}

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            ' Passing True makes Type.GetType throw instead of returning Nothing, so a name that
            ' can't be resolved fails before the check runs.
            Dim type As Type = Type.GetType(typeName & ", " & assemblyName, True)
            ' A single disallowed type anywhere in the message aborts the whole deserialization
            ' with a SerializationException.
            If Not IsDataType(type) Then
                Throw New SerializationException(String.Format("The type {0} may not be sent.", type.FullName))
            End If
            Return type
        End Function

        Private Shared Function IsDataType(ByVal type As Type) As Boolean
            ' Arrays are judged by their element type, so Integer()() recurses twice and ends at
            ' Integer, which passes as a primitive.
            If type.IsArray Then Return IsDataType(type.GetElementType())
            ' A closed generic passes only if its definition and every type argument pass. For
            ' example, List(Of String) passes because List`1 is serializable in
            ' System.Collections.Generic and String is in DataTypes. An open definition falls
            ' through to the checks below.
            If type.IsGenericType AndAlso Not type.IsGenericTypeDefinition Then Return IsDataType(type.GetGenericTypeDefinition()) AndAlso type.GetGenericArguments().All(AddressOf IsDataType)
            ' A type is accepted if its assembly name starts with "ZenroRo", if it is primitive,
            ' an enum, or derived from Exception, if its full name is listed, or if it is
            ' serializable within a listed namespace.
            Return type.Assembly.GetName().Name.StartsWith("ZenroRo") OrElse type.IsPrimitive OrElse type.IsEnum OrElse GetType(Exception).IsAssignableFrom(type) OrElse
                DataTypes.Contains(type.FullName) OrElse (type.IsSerializable AndAlso DataNamespaces.Contains(type.Namespace))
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
            ' The client side swaps serializers as well as the dispatch side, so that both ends
            ' read and write the same format.
            ReplaceDataContractSerializerOperationBehavior(operationDescription)
        End Sub

        Public Sub ApplyDispatchBehavior(ByVal operationDescription As OperationDescription, ByVal dispatchOperation As System.ServiceModel.Dispatcher.DispatchOperation) Implements IOperationBehavior.ApplyDispatchBehavior
            ReplaceDataContractSerializerOperationBehavior(operationDescription)
        End Sub

        Public Sub Validate(ByVal operationDescription As OperationDescription) Implements IOperationBehavior.Validate
            ' Nothing to do.
        End Sub

        ''' <summary>
        ''' The behavior is replaced only when a DataContractSerializerOperationBehavior is present.
        ''' If none is found, the operation keeps its behaviors unchanged.
        ''' </summary>
        Private Shared Sub ReplaceDataContractSerializerOperationBehavior(ByVal operationDescription As OperationDescription)
            Dim dcsOperationBehavior As DataContractSerializerOperationBehavior = operationDescription.Behaviors.Find(Of DataContractSerializerOperationBehavior)()
            If dcsOperationBehavior IsNot Nothing Then
                operationDescription.Behaviors.Remove(dcsOperationBehavior)
                operationDescription.Behaviors.Add(New NetDataContractSerializerOperationBehavior(operationDescription))
            End If
        End Sub

    End Class

End Namespace
