Imports ZenroRo.WellaVan.Transfer.Client.Plugins

Partial Friend Class SerialTestStatusDisplay
    Inherits TestStatusControl(Of SerialTestStatusEventArgs)
End Class
