Imports System.Runtime.Serialization

''' <summary>Provides information on the progress of a <see cref="Target"/>'s operation.</summary>
<DataContract()> _
Public NotInheritable Class TargetProgressEventArgs
    Inherits EventArgs
    ''' <summary>Creates a new instance of <see cref="TargetProgressEventArgs"/> with a specific message.</summary>
    ''' <param name="message">A progress message.</param>
    ''' <param name="status">A <see cref="TransferStatus"/>.</param>
    ''' <exception cref="ArgumentNullException">message is Nothing.</exception>
    Public Sub New(ByVal message As String, ByVal status As TransferStatus)
        ' Checked before any field is set. Deserialized instances skip this check, because the
        ' data contract serializer does not run constructors.
        If message Is Nothing Then Throw New ArgumentNullException("message")
        Me._status = status
        Me._message = message
    End Sub
    ''' <summary>Creates a new instance of <see cref="TargetProgressEventArgs"/> associated with an <see cref="Exception"/>.</summary>
    ''' <param name="error">A <see cref="Exception"/>.</param>
    ''' <exception cref="ArgumentNullException">error is Nothing.</exception>
    Public Sub New(ByVal [error] As Exception)
        If [error] Is Nothing Then Throw New ArgumentNullException("error")
        ' An error always means Stopped, and the message is taken from the exception.
        Me._status = TransferStatus.Stopped
        Me._error = [error]
        Me._message = [error].Message
    End Sub
    Private _status As TransferStatus
    ''' <summary>Gets the status encapsulated by this instance.</summary>
    <DataMember()> _
    Public Property Status() As TransferStatus
        Get
            Return Me._status
        End Get
        Private Set(ByVal value As TransferStatus)
            Me._status = value
        End Set
    End Property
    Private _message As String
    ''' <summary>Gets the progress message encapsulated by this instance.</summary>
    <DataMember()> _
    Public Property Message() As String
        Get
            Return Me._message
        End Get
        Private Set(ByVal value As String)
            Me._message = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing when the instance was built with the message constructor.
    ''' </summary>
    Private _error As Exception
    ''' <summary>Gets the optional <see cref="Exception"/> that caused the transfer to stop.</summary>
    <DataMember()> _
    Public Property [Error]() As Exception
        Get
            Return Me._error
        End Get
        Private Set(ByVal value As Exception)
            Me._error = value
        End Set
    End Property

End Class
