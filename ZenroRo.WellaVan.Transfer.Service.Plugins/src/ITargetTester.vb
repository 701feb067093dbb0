' Tests target info against a port and streams TestStatusEventArgs updates.
Imports ZenroRo.WellaVan.Transfer.Core

Public Interface ITargetTester
    Function Execute(targetInfo As Object, port As Object) As IObservable(Of TestStatusEventArgs)
End Interface
