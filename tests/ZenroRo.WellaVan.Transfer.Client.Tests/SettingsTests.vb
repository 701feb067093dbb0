Imports System.IO
Imports Xunit
Imports ZenroRo.WellaVan.Transfer.Client

''' <summary>ClientSettings.xml, as the client writes it on exit and reads it at start.</summary>
Public Class SettingsTests

    <Fact>
    Public Sub SavedSettingsLoadBackWithTheTaskDisplayOrder()
        Dim settings As New ApplicationSettings() With {.AllowMultipleExpanded = False, .ServiceBaseAddress = "net.tcp://host:9011/WellaVanTransfer", .CustomerID = "C1"}
        Dim first = Guid.NewGuid(), second = Guid.NewGuid()
        settings.TasksDisplay.Add(New TaskDisplay(first, False, True))
        settings.TasksDisplay.Add(New TaskDisplay(second, True, False))
        Using stream As New MemoryStream()
            settings.Save(stream)
            stream.Position = 0
            Dim loaded = ApplicationSettings.Load(stream)

            Assert.False(loaded.AllowMultipleExpanded)
            Assert.Equal("net.tcp://host:9011/WellaVanTransfer", loaded.ServiceBaseAddress)
            Assert.Equal("C1", loaded.CustomerID)
            Assert.Equal({first, second}, loaded.TasksDisplay.Select(Function(d) d.Id))
            Assert.Equal({False, True}, loaded.TasksDisplay.Select(Function(d) d.ShowFull))
            Assert.Equal({True, False}, loaded.TasksDisplay.Select(Function(d) d.ShowInfo))
        End Using
    End Sub

    <Fact>
    Public Sub MissingElementsTakeTheDefaultsButAllowMultipleExpandedIsRequired()
        Dim loaded = ApplicationSettings.Load(New MemoryStream(Text.Encoding.UTF8.GetBytes("<ClientSettings><AllowMultipleExpanded>true</AllowMultipleExpanded></ClientSettings>")))
        Assert.Equal(New ApplicationSettings().ServiceBaseAddress, loaded.ServiceBaseAddress)
        Assert.Equal(New ApplicationSettings().WebDirectory, loaded.WebDirectory)
        Assert.Empty(loaded.TasksDisplay)

        Assert.Throws(Of ArgumentNullException)(Function() ApplicationSettings.Load(New MemoryStream(Text.Encoding.UTF8.GetBytes("<ClientSettings />"))))
    End Sub
End Class
