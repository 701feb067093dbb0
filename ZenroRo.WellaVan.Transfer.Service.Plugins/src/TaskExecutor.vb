Imports System.Reactive
Imports System.Reactive.Linq
Imports System.Reactive.Subjects
Imports ZenroRo.WellaVan.Transfer.Core

''' <summary>
''' Base of the executors of sustained tasks. Start and Stop are published through Starts and
''' Stops; a derived class hands its status stream to OnStatusSourceChanged (the service subscribes
''' to Status once, so a replaced stream is switched to) and signals new data with
''' OnUpdateAvailable.
''' </summary>
Public MustInherit Class TaskExecutor
    Implements ITaskExecutor, IDisposable

    Private ReadOnly _starts As New Subject(Of Unit)
    Private ReadOnly _stops As New Subject(Of Unit)
    Private ReadOnly _updateAvailable As New Subject(Of Unit)
    Private ReadOnly _statusSources As New BehaviorSubject(Of IObservable(Of TaskStatusEventArgs))(Observable.Never(Of TaskStatusEventArgs)())

    Protected ReadOnly Property Starts As IObservable(Of Unit)
        Get
            Return _starts
        End Get
    End Property

    Protected ReadOnly Property Stops As IObservable(Of Unit)
        Get
            Return _stops
        End Get
    End Property

    Public ReadOnly Property UpdateAvailable As IObservable(Of Unit) Implements ITaskExecutor.UpdateAvailable
        Get
            Return _updateAvailable
        End Get
    End Property

    Public ReadOnly Property Status As IObservable(Of TaskStatusEventArgs) Implements ITaskExecutor.Status
        Get
            Return _statusSources.Switch()
        End Get
    End Property

    Public MustOverride ReadOnly Property LastStatuses As IEnumerable(Of TaskStatusEventArgs) Implements ITaskExecutor.LastStatuses

    ''' <summary>
    ''' Statuses published before a forced transfer; none unless a derived class prepares some.
    ''' </summary>
    Public Overridable Function PrepareForForcedTransfer() As IEnumerable(Of TaskStatusEventArgs) Implements ITaskExecutor.PrepareForForcedTransfer
        Return Enumerable.Empty(Of TaskStatusEventArgs)()
    End Function

    Public Sub Start() Implements ITaskExecutor.Start
        _starts.OnNext(Unit.Default)
    End Sub

    Public Sub [Stop]() Implements ITaskExecutor.Stop
        _stops.OnNext(Unit.Default)
    End Sub

    Protected Sub OnStatusSourceChanged(source As IObservable(Of TaskStatusEventArgs))
        If source Is Nothing Then Throw New ArgumentNullException("source")
        _statusSources.OnNext(source)
    End Sub

    Protected Sub OnUpdateAvailable()
        _updateAvailable.OnNext(Unit.Default)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
