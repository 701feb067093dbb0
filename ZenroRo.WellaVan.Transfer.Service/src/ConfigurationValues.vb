''' <summary>
''' Names of the configuration keys for the service base address and the serialization directory.
''' </summary>
Friend Module ConfigurationValues
    Public Const ServiceBaseAddress = "ServiceBaseAddress"
    Public Const SerializationDirectory = "SerializationDirectory"
End Module
