''' <summary>
''' Plain data holder for a display's names, bank, channel and address values.
''' </summary>
Friend NotInheritable Class Display
    Public Property DisplayName As String
    Public Property NetworkName As String
    Public Property BankNumber As String
    Public Property ChannelNumber As String
    Public Property Address As String
End Class
