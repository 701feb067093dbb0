Namespace Communication
''' <summary>
''' Exception returned when an error occurs during a protocol operation
''' </summary>
<Serializable()>
Public NotInheritable Class ProtocolOperationException
	Inherits Exception

	''' <summary>
	''' Initializes a new instance of the <see cref="ProtocolOperationException"/> class.
	''' </summary>
	Public Sub New()
	End Sub

	''' <summary>
	''' Initializes a new instance of the <see cref="ProtocolOperationException"/> class.
	''' </summary>
	''' <param name="message">Exception message.</param>
	Public Sub New(message As String)
		MyBase.New(message)
	End Sub

	''' <summary>
	''' Initializes a new instance of the <see cref="ProtocolOperationException"/> class.
	''' </summary>
	''' <param name="message">Exception message.</param>
	''' <param name="innerException">Original exception.</param>
	Public Sub New(message As String, innerException As Exception)
		MyBase.New(message, innerException)
	End Sub

	''' <summary>
	''' Initializes a new instance of the <see cref="ProtocolOperationException"/> class.
	''' </summary>
	''' <param name="info">Serialization info object.</param>
	''' <param name="context">Streaming context.</param>
	Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
		' Used when deserializing. Private is enough because the class is NotInheritable.
		MyBase.New(info, context)
	End Sub

End Class
End Namespace
