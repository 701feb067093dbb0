Imports System.ComponentModel

Namespace Serial

    ''' <summary> Represents an entire sequence of operations</summary>
    ''' <remarks></remarks>
    Public Interface ISerialOperation
        Inherits IEnumerator(Of OperationCommand)

        ''' <summary>
        ''' The transceiver calls this on its worker thread, not the posted context, and only after
        ''' the sent command received a response that is not Nothing.
        ''' </summary>
        Sub ProcessResponse(ByVal command() As Byte, ByVal response() As Byte)

        ''' <summary> Report the progress of the current command</summary>
        ''' <param name="e">The ProgressMessageEventArgs object describing the progress of the operation.</param>
        ''' <remarks></remarks>
        Sub OnProgressChanged(ByVal e As ProgressMessageEventArgs)

        ''' <summary> Report the return code and Exception if the current operation</summary>
        ''' <param name="e">The AsyncCompletedEventArgs object describing the completed operation.</param>
        ''' <remarks></remarks>
        Sub OnCompleted(ByVal e As AsyncCompletedEventArgs)

    End Interface

End Namespace
