Imports System.ComponentModel
Imports System.ServiceModel
Namespace ViewModel
    Friend MustInherit Class ViewModelBase
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Nothing means this view model has no connection. MainWindowViewModel passes Nothing.
        ''' </summary>
        Private ReadOnly _connectedStatusUpdate As Action(Of ConnectionStatus)

        Protected Sub New(connectedStatusUpdate As Action(Of ConnectionStatus))
            _connectedStatusUpdate = connectedStatusUpdate
        End Sub
        ''' <summary>
        ''' Returns True and reports Connected after the operation completes. A
        ''' CommunicationException reports Disconnected and returns False. Any other exception
        ''' propagates without a status update.
        ''' </summary>
        Protected Function TryConnectedOperation(operation As Action) As Boolean
            ' Throws before running the operation when no callback was given.
            If _connectedStatusUpdate Is Nothing Then
                Throw New InvalidOperationException("This operation cannot be completed without a connection.")
            End If

            Try
                operation.Invoke()
                _connectedStatusUpdate.Invoke(ConnectionStatus.Connected)
                Return True
            Catch ex As CommunicationException
                _connectedStatusUpdate.Invoke(ConnectionStatus.Disconnected)
                Return False
            End Try
        End Function
        ''' <summary>
        '''     The <see cref="PropertyChanged" /> event is raised when a property value has changed.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        '''     Raises the <see cref="PropertyChanged" /> event for the specified <paramref name="propertyName" />
        ''' </summary>
        ''' <param name="propertyName">The name of the property that has changed.</param>
        Protected Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
