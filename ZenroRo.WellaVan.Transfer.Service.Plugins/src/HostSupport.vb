Imports System.ServiceModel
Imports System.ComponentModel.Composition

''' <summary>
''' Owns the service host, which is closed or aborted when this provider is disposed.
''' </summary>
Public MustInherit Class HostTargetInfoProvider(Of T As Class)
    Inherits TargetInfoProvider(Of T)
    Implements IHostProvider

    Property Host As ServiceHost Implements IHostProvider.Host
        Get
            Return _host
        End Get
        Set(value As ServiceHost)
            ' The host cannot be cleared, but it may never be set; Dispose then does nothing with
            ' it.
            If value Is Nothing Then Throw New ArgumentNullException("value")
            Me._host = value
        End Set
    End Property
    Private _host As ServiceHost


    Private disposedValue As Boolean
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing AndAlso _host IsNot Nothing Then
                ' Dispose managed state (managed objects).
                If _host.State = CommunicationState.Faulted Then
                    _host.Abort()
                Else
                    _host.Close()
                End If
            End If
        End If
        ' Set even when disposing is False, so later calls never touch the host.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

''' <summary>
''' Same host ownership and disposal rules as HostTargetInfoProvider, for task providers.
''' </summary>
Public MustInherit Class HostTaskInfoProvider(Of T As {Class, New})
    Inherits TaskInfoProvider(Of T)
    Implements IHostProvider

    Property Host As ServiceHost Implements IHostProvider.Host
        Get
            Return _host
        End Get
        Set(value As ServiceHost)
            ' Null is rejected, but an unset host is allowed and skipped by Dispose.
            If value Is Nothing Then Throw New ArgumentNullException("value")
            _host = value
        End Set
    End Property
    Private _host As ServiceHost
    Private disposedValue As Boolean
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing AndAlso _host IsNot Nothing Then
                ' Dispose managed state (managed objects).
                If _host.State = CommunicationState.Faulted Then
                    _host.Abort()
                Else
                    _host.Close()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
