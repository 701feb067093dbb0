' Wraps a fixed Target reference for editing and adds a discovered flag. Changes to that flag are
' reported to bound UI through INotifyPropertyChanged.
Imports System.ComponentModel
Imports ZenroRo.WellaVan.Transfer.Core

Namespace Model

    Friend NotInheritable Class EditingTarget : Implements INotifyPropertyChanged

        Private ReadOnly _target As Target

        Private _isDiscovered As Boolean

        Public Sub New(target As Target)
            If target Is Nothing Then Throw New ArgumentNullException("target")

            Me._target = target
        End Sub

        Public ReadOnly Property Target() As Target
            Get
                Return Me._target
            End Get
        End Property

        Public Property IsDiscovered() As Boolean
            Get
                Return Me._isDiscovered
            End Get
            Set(value As Boolean)
                ' The event is raised only when the value actually changes, so setting the same
                ' value again does not refresh any bindings.
                If value <> Me._isDiscovered Then
                    Me._isDiscovered = value
                    OnPropertyChanged("IsDiscovered")
                End If
            End Set
        End Property

        Private Sub OnPropertyChanged(propertyName As String)
            ' If no handler is subscribed, RaiseEvent does nothing.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    End Class

End Namespace
