' Appends text to a single log file and keeps its size bounded: once the file reaches MaxLogSize,
' the oldest lines are cut before the next write. Each member that touches the file takes the same
' per-instance lock, so trimming, appending, copying and the existence check do not overlap within
' one logger. Derived loggers format their entries, call Write or WriteLine, and use GetTimeString
' for timestamps.
Imports System.Globalization
Imports System.IO

Namespace Logging.File
    Public Class FileLogger
        Implements ILogger

        Private _fileName As String
        ''' <summary>
        ''' The lock is per instance, so two FileLogger objects on the same path do not exclude each
        ''' other.
        ''' </summary>
        Private logLock As New Object

        ''' <summary>
        ''' Trimming starts once the file is at least MaxLogSize long and cuts away the oldest
        ''' content, aiming to leave about TrimLogSize of the newest.
        ''' </summary>
        Private _maxLogSize As Long = 4 * 1024 * 1024 '4 MB
        Private _trimLogSize As Long = 1 * 1024 * 1024 '1 MB
        Private _useInvariantDateFormat As Boolean = True

        Public Sub New(fileName As String)
            If String.IsNullOrEmpty(fileName) Then Throw New ArgumentNullException("fileName")
            _fileName = fileName
        End Sub

        Public Property MaxLogSize() As Long
            Get
                Return _maxLogSize
            End Get

            Set(value As Long)
                If value < 0 Then Throw New ArgumentOutOfRangeException("value", "MaxLogSize cannot be negative.")
                _maxLogSize = value
            End Set
        End Property

        Public Property TrimLogSize() As Long
            Get
                Return _trimLogSize
            End Get

            Set(value As Long)
                If value < 0 Then Throw New ArgumentOutOfRangeException("value", "TrimLogSize cannot be negative.")
                _trimLogSize = value
            End Set
        End Property

        Public Property UseInvariantDateFormat() As Boolean
            Get
                Return _useInvariantDateFormat
            End Get
            Set(value As Boolean)
                _useInvariantDateFormat = value
            End Set
        End Property

        ''' <summary>
        ''' Called only from inside the lock. Example with the defaults: a 4.5 MB file gives diff =
        ''' 4.5 MB - 1 MB = 3.5 MB. Leading lines are skipped, each subtracting its character count,
        ''' until diff is no longer positive. The remaining lines are copied to a temp file, which
        ''' then replaces the log.
        ''' </summary>
        Private Sub TrimFile()
            ' If file doesn't exist yet, return.
            If Not System.IO.File.Exists(_fileName) Then Return


            ' Get the number of bytes we need to trim from the file.
            Dim diff As Long
            Try
                Dim fi As New FileInfo(_fileName)
                If fi.Length < Me.MaxLogSize Then Return
                diff = fi.Length - Me.TrimLogSize
            Catch ex As Exception
                ' If the size cannot be read, the write goes ahead untrimmed.
                Return
            End Try

            ' Create a holder file.
            Dim tempfile As String = Path.GetTempFileName()

            ' Both streams are closed before the delete and move below; an open reader would keep
            ' the log file in use.
            Using reader As New StreamReader(_fileName)
                ' Open streams.
                Using tempWriter As New StreamWriter(tempfile)

                    ' Process and copy lines from input file to output file.
                    While Not reader.EndOfStream
                        Dim line As String = reader.ReadLine()

                        If diff > 0 Then
                            ' Trimming!
                            diff -= line.Length
                        Else
                            ' Start copying these lines to the temp file.
                            tempWriter.WriteLine(line)
                        End If
                    End While
                End Using
            End Using

            ' Swap the files.
            System.IO.File.Delete(_fileName)
            System.IO.File.Move(tempfile, _fileName)
        End Sub

        Public Sub Write(data As String)
            SyncLock logLock
                TrimFile()
                ' Append mode creates the file if it does not exist yet.
                Using writer As New StreamWriter(_fileName, True)
                    writer.Write(data)
                End Using
            End SyncLock
        End Sub

        Public Sub WriteLine(line As String)
            SyncLock logLock
                TrimFile()

                Using writer As New StreamWriter(_fileName, True)
                    writer.WriteLine(line)
                End Using
            End SyncLock
        End Sub

        Protected Function GetTimeString() As String
            Dim dtfi As System.Globalization.DateTimeFormatInfo
            ' UseInvariantDateFormat, True by default, applies the invariant culture to the "G"
            ' pattern, so timestamps read the same whatever the machine's culture.
            If Me.UseInvariantDateFormat Then
                dtfi = CultureInfo.InvariantCulture.DateTimeFormat
            Else
                dtfi = CultureInfo.CurrentCulture.DateTimeFormat
            End If

            Return DateTime.Now.ToString("G", dtfi)
        End Function

        Public ReadOnly Property LogExists() As Boolean Implements ILogger.LogExists
            Get
                SyncLock logLock
                    Return System.IO.File.Exists(_fileName)
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property PreferredCopyName() As String Implements ILogger.PreferredCopyName
            Get
                Return Path.GetFileName(_fileName)
            End Get
        End Property

        Public Sub CopyLog(ByVal destination As String, eraseSource As Boolean) Implements ILogger.CopyLog
            SyncLock logLock
                If Not System.IO.File.Exists(_fileName) Then Return
                ' Overwrites any existing destination. With eraseSource the log is deleted
                ' afterwards, and the next write starts a new file. A missing log copies nothing.
                System.IO.File.Copy(_fileName, destination, True)
                If eraseSource Then System.IO.File.Delete(_fileName)
            End SyncLock
        End Sub

    End Class
End Namespace
