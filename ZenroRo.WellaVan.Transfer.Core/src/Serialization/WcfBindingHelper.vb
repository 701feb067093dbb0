Imports System.ServiceModel
Imports System.ServiceModel.Channels

Namespace Serialization

    Public Module WcfBindingHelper

        ''' <summary>
        ''' Generates a binding to be used when managing items.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>This ensures the bindings are consistent.</remarks>
        Public Function CreateDefaultBinding() As Binding
            Dim binding As New NetTcpBinding() With {
                .ReaderQuotas = System.Xml.XmlDictionaryReaderQuotas.Max,
                .MaxReceivedMessageSize = Integer.MaxValue
            }
            binding.Security.Mode = SecurityMode.None
            Return binding
        End Function

        ''' <summary>
        ''' Generates the address to be used when managing entities.
        ''' </summary>
        ''' <param name="uri">The URI to create.</param>
        Public Function CreateEndpoint(ByVal uri As Uri) As EndpointAddress
            Return New EndpointAddress(uri, New System.ServiceModel.SpnEndpointIdentity(""), New AddressHeader() {})
        End Function

    End Module

End Namespace
