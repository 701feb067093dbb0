' Feeds each incoming byte to several receivers in order and reports a packet as complete as soon
' as any one of them finishes, so one byte stream can be parsed by alternative packet formats. The
' finishing receiver is remembered for GetResponseData, and every other receiver is reset so all
' start the next packet cleanly.
Imports System.Collections.ObjectModel
Imports ZenroRo.Serial

Namespace Targets

Friend Class CompositeSerialReceiver
    Implements ISerialReceiver

    Private ReadOnly _receivers As ReadOnlyCollection(Of ISerialReceiver)

    Public Sub New(ParamArray receivers As ISerialReceiver())
        If receivers Is Nothing Then
            Throw New ArgumentNullException("receivers")
        End If
        ' The array is copied into a list, so later changes to the caller's array have no effect.
        ' The null check runs on that copy.
        _receivers = receivers.ToList.AsReadOnly
        If _receivers.Any(Function(r) r Is Nothing) Then
            Throw New ArgumentException("Null receivers are not allowed.", "receivers")
        End If
    End Sub

    Private _completedReceiver As ISerialReceiver
    Public Function GetResponseData() As Byte() Implements ISerialReceiver.GetResponseData
        If _completedReceiver Is Nothing Then
            Throw New InvalidOperationException("No complete packet is available.")
        End If
        Return _completedReceiver.GetResponseData
    End Function

    Public Function ProcessResponseByte(input As Byte) As Boolean Implements ISerialReceiver.ProcessResponseByte
        ' Receivers after the one that completes never see this byte, while earlier ones have
        ' already consumed it.
        For Each receiver In _receivers
            If receiver.ProcessResponseByte(input) Then
                _completedReceiver = receiver
                For Each r In _receivers
                    '' Receiver has been handled, reset all others
                    If r IsNot _completedReceiver Then
                        r.Reset()
                    End If
                Next
                Return True
            End If
        Next
        ' Cleared whenever no receiver completes on this byte, so GetResponseData works only right
        ' after ProcessResponseByte has returned True.
        _completedReceiver = Nothing
        Return False
    End Function

    Public Sub Reset() Implements ISerialReceiver.Reset
        For Each receiver In _receivers
            receiver.Reset()
        Next
    End Sub

End Class

End Namespace
