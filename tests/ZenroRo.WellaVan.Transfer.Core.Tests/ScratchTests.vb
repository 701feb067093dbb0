Imports System.IO
Imports System.Runtime.Serialization
Imports Xunit

Public Class ScratchTests
    <Fact>
    Public Sub RoundTrip()
        Dim t As New BurstTask("Collection Update", "info")
        t.UIBackgroundColor = System.Windows.Media.Color.FromArgb(128, 255, 0, 0)
        Dim dcs As New DataContractSerializer(GetType(Task))
        Dim ms As New MemoryStream()
        dcs.WriteObject(ms, t)
        Console.WriteLine(Text.Encoding.UTF8.GetString(ms.ToArray()))
        ms.Position = 0
        Dim c = DirectCast(dcs.ReadObject(ms), Task)
        Assert.Equal(t.UIBackgroundColor, c.UIBackgroundColor)
        Dim e As New TransferProgressEventArgs(Guid.Empty, Guid.Empty, "x", TransferStatus.UpToDate)
        Dim d2 As New DataContractSerializer(GetType(TransferProgressEventArgs))
        ms = New MemoryStream()
        d2.WriteObject(ms, e)
        Console.WriteLine(Text.Encoding.UTF8.GetString(ms.ToArray()))
        ms.Position = 0
        Assert.Equal(TransferStatus.Complete, DirectCast(d2.ReadObject(ms), TransferProgressEventArgs).Status)
    End Sub
End Class
