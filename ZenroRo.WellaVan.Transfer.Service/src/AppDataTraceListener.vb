Imports System.IO
Imports Essential.Diagnostics
''' <summary>A path-modified listener for the service log.</summary>
Public Class AppDataTraceListener : Inherits RollingFileTraceListener
    ''' <summary>Initialises a new instance of the <see cref="AppDataTraceListener"/> class.</summary>
    ''' <param name="filePathTemplate">The base file path.</param>
    Public Sub New(filePathTemplate As String)
        ' Relative templates resolve under the roaming application data folder of the service
        ' account; Path.Combine keeps a rooted template unchanged.
        MyBase.New(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), filePathTemplate))
        Return
    End Sub
End Class
