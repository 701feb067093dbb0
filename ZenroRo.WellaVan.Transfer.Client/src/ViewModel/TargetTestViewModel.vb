Imports System.Reactive.Concurrency
Imports System.Reactive.Linq
Imports ZenroRo.WellaVan.Transfer.Client.Plugins
Imports ZenroRo.WellaVan.Transfer.Core

Namespace ViewModel
''' <summary>
''' Forwards live test status to the display control for as long as the subscription is held.
''' Disposing the model stops the forwarding.
''' </summary>
Friend NotInheritable Class TargetTestViewModel
    Inherits ViewModelBase
    Implements IDisposable

    Private disposedValue As Boolean
    Private ReadOnly _subscription As IDisposable

    Private ReadOnly _name As String
    Private _display As TestStatusControl

    Public Sub New(name As String, test As IObservable(Of TestStatusEventArgs), display As TestStatusControl)
        MyBase.New(Nothing)

        If name Is Nothing Then Throw New ArgumentNullException(NameOf(name))
        If test Is Nothing Then Throw New ArgumentNullException(NameOf(test))
        If display Is Nothing Then Throw New ArgumentNullException(NameOf(display))

        _name = name
        _display = display
        ' The display is an IObserver of the test status. Status is marshalled to the dispatcher
        ' because the control is a UI element.
        _subscription = test.ObserveOnDispatcher().Subscribe(display)
    End Sub

    ''' <summary>
    ''' Repeated calls do nothing after the first.
    ''' </summary>
    Private Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                'dispose managed state (managed objects)
                If _subscription IsNot Nothing Then _subscription.Dispose()
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        'Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property Display As TestStatusControl
        Get
            Return _display
        End Get
    End Property
End Class
End Namespace
