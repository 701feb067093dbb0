''' <summary>
''' Pairs a port object with a reconfiguration callback; UpdateConfiguration passes the stored port
''' to that callback and returns its Boolean result. Both constructor arguments are required, so
''' neither field is Nothing.
''' </summary>
Public NotInheritable Class ConfiguredPort
    Private ReadOnly _reconfigure As Func(Of Object, Boolean)
    Private ReadOnly _port As Object

    Sub New(port As Object, reconfigure As Func(Of Object, Boolean))
        If port Is Nothing Then Throw New ArgumentNullException("port")
        If reconfigure Is Nothing Then Throw New ArgumentNullException("reconfigure")
        _port = port
        _reconfigure = reconfigure
    End Sub

    Public ReadOnly Property Port As Object
        Get
            Return Me._port
        End Get
    End Property

    Public Function UpdateConfiguration() As Boolean
        Return _reconfigure(_port)
    End Function
End Class
