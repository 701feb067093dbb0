Imports System.Reactive
Imports ZenroRo.WellaVan.Transfer.Core

''' <summary>
''' Provides notifications that updates have been made to a task or target which affects execution of a task or part of a task.
''' </summary>
Public Interface ITaskExecutor
    ''' <summary>
    ''' Unit values carry no data, so each item only signals that an update happened.
    ''' </summary>
    ReadOnly Property UpdateAvailable As IObservable(Of Unit)
    ReadOnly Property Status As IObservable(Of TaskStatusEventArgs)

    Function PrepareForForcedTransfer() As IEnumerable(Of TaskStatusEventArgs)
    ReadOnly Property LastStatuses As IEnumerable(Of TaskStatusEventArgs)

    Sub Start()
    ''' <summary>
    ''' Stop is bracketed because it is a Visual Basic keyword.
    ''' </summary>
    Sub [Stop]()
End Interface
