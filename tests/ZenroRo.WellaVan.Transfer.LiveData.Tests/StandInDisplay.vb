Imports System.IO

''' <summary>
''' One Ethernet display of stubs/displays/standin.py on 127.0.0.1 (SSH login test/test, the frame
''' protocol on the tunnel), running until disposed. Its key is in Root/Keys, where the display
''' transceivers look for it (the current directory).
''' </summary>
Friend NotInheritable Class StandInDisplay
    Implements IDisposable

    Private ReadOnly _process As Process
    Private ReadOnly _directory As String = Environment.CurrentDirectory
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Port As Integer

    Public Sub New(rotary As Integer)
        ' Below the range the system gives to port 0 and to outgoing connections, so no test running
        ' beside this one takes the port before the stand-in binds it.
        Port = New Random(Guid.NewGuid().GetHashCode()).Next(20000, 32000)
        Dim script = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "standin.py")
        ' Debian's python3, which has asyncssh.
        Dim python = If(File.Exists("/usr/bin/python3"), "/usr/bin/python3", "python3")
        _process = Process.Start(New ProcessStartInfo(python, String.Join(" ", script, "ssh", "--root", Root, "--display", Port & "," & rotary)) With {
                                 .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        Dim ready = _process.StandardOutput.ReadLineAsync()
        If Not ready.Wait(30000) OrElse ready.Result <> "ready" Then Throw New TimeoutException("The stand-in display did not start.")
        Environment.CurrentDirectory = Root
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = _directory
        _process.StandardInput.Close()
        If Not _process.WaitForExit(10000) Then _process.Kill()
        Directory.Delete(Root, True)
    End Sub
End Class
