''' <summary>
''' Plain holder of five string settings for a network connection; values are stored as given, with
''' no parsing or checks.
''' </summary>
Friend NotInheritable Class Network
    Public Property NetworkName As String
    Public Property ComPort As String
    Public Property BaudRate As String
    Public Property ConnectionType As String
    Public Property Phone As String
End Class
