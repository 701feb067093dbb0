Imports System.IO
Imports Xunit

Public Class TaskFileTests
    <Fact>
    Public Sub FromOriginalFileTakesNameTimeAndCrc32()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".zip")
        File.WriteAllText(path, "123456789")
        Try
            Dim tf = TaskFile.FromOriginalFile(path)
            Assert.Equal(IO.Path.GetFileName(path), tf.Name)
            Assert.Equal(path, tf.OriginalName)
            Assert.Equal(Environment.MachineName, tf.OriginalComputer)
            Assert.Equal(File.GetLastWriteTimeUtc(path), tf.LastWriteTimeUtc)
            ' CRC-32 check value of "123456789" is CBF43926, kept as a signed Int32.
            Assert.Equal(&HCBF43926I, tf.Crc)

            Dim copy As New TaskFile()
            tf.CopyTo(copy)
            Assert.Equal(tf.Crc, copy.Crc)
        Finally
            File.Delete(path)
        End Try
        Assert.Throws(Of ArgumentException)(Function() TaskFile.FromOriginalFile(" "))
    End Sub
End Class
