Imports System.IO
Imports Xunit
Imports ZenroRo.Logging.File

Public Class LoggingTests
    <Fact>
    Public Sub FileLoggerTrimsOldLines()
        Dim path = IO.Path.GetTempFileName()
        Try
            Dim logger As New FileLogger(path) With {.MaxLogSize = 100, .TrimLogSize = 30}
            For i = 1 To 20
                logger.WriteLine("line " & i.ToString("00"))
            Next
            Dim lines = File.ReadAllLines(path)
            Assert.True(File.ReadAllText(path).Length < 100)
            Assert.Equal("line 20", lines.Last())
            Assert.DoesNotContain("line 01", lines)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub ErrorAndSerialLoggersWriteTheirRecords()
        Dim path = IO.Path.GetTempFileName()
        Try
            Dim errors As New ErrorLogger(path)
            errors.WriteError(New InvalidOperationException("outer <x>", New IOException("inner")), "context", True)
            Dim record = XElement.Parse(File.ReadAllText(path))
            Assert.Equal("context", record.Element("message").Value)
            Assert.Equal("outer <x>", record.Element("exception").Element("message").Value)
            Assert.Equal("inner", record...<innerexception>.<exception>.<message>.Value)

            File.Delete(path)
            Dim serial As New SerialDataLogger(path)
            serial.WriteData({&H41, &HD}, True)
            serial.WriteAscii = True
            serial.WriteData({&H41, &HD}, False)
            Dim lines = File.ReadAllLines(path)
            Assert.StartsWith("RX 2 bytes at ", lines(0))
            Assert.EndsWith(": 41 0D", lines(0))
            Assert.EndsWith(": A[0D]", lines(1))
        Finally
            File.Delete(path)
        End Try
    End Sub
End Class
