Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' Describes one file attached to a task by its name, timestamp, checksum, source path and source
''' machine. Each setter stores the value and notifies only when it differs from the current one.
''' </summary>
<DataContract()>
Public NotInheritable Class TaskFile
    Implements INotifyPropertyChanged

    Private _name As String
    <DataMember()>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing and an empty string as equal, so switching
            ' between them neither stores the new value nor raises PropertyChanged.
            If (value <> _name) Then
                _name = value
                OnPropertyChanged("Name")
            End If
        End Set
    End Property

    Private _lastWriteTimeUtc As Date
    <DataMember()> _
    Public Property LastWriteTimeUtc As Date
        Get
            Return _lastWriteTimeUtc
        End Get
        Set(ByVal value As Date)
            ' DateTime equality compares ticks only, so a value that differs only in Kind is not
            ' stored.
            If (value <> _lastWriteTimeUtc) Then
                _lastWriteTimeUtc = value
                OnPropertyChanged("LastWriteTimeUtc")
            End If
        End Set
    End Property

    Private _crc As Int32
    <DataMember()>
    Public Property Crc As Int32
        Get
            Return _crc
        End Get
        Set(ByVal value As Int32)
            If (value <> _crc) Then
                _crc = value
                OnPropertyChanged("Crc")
            End If
        End Set
    End Property

    Private _originalName As String
    <DataMember()>
    Public Property OriginalName As String
        Get
            Return _originalName
        End Get
        Set(ByVal value As String)
            If (value <> _originalName) Then
                _originalName = value
                OnPropertyChanged("OriginalName")
            End If
        End Set
    End Property

    Private _originalComputer As String
    <DataMember()>
    Public Property OriginalComputer As String
        Get
            Return _originalComputer
        End Get
        Set(ByVal value As String)
            If (value <> _originalComputer) Then
                _originalComputer = value
                OnPropertyChanged("OriginalComputer")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies through the target's setters, so other raises PropertyChanged only for properties
    ''' whose values actually change.
    ''' </summary>
    Public Sub CopyTo(other As TaskFile)
        If (other Is Nothing) Then
            Throw New ArgumentNullException("other")
        End If

        other.Name = Name
        other.LastWriteTimeUtc = LastWriteTimeUtc
        other.Crc = Crc
        other.OriginalName = OriginalName
        other.OriginalComputer = OriginalComputer
    End Sub

    ''' <summary>
    ''' Name keeps only the file name, OriginalName the path as given, and OriginalComputer the
    ''' local machine name. The file is then opened for reading with other readers allowed, so a
    ''' missing or write-locked file ends in an exception from the FileStream.
    ''' </summary>
    Public Shared Function FromOriginalFile(ByVal path As String) As TaskFile
        If (path Is Nothing) Then
            Throw New ArgumentNullException("path")
        End If

        If (String.IsNullOrWhiteSpace(path)) Then
            Throw New ArgumentException("Path cannot be blank.", "path")
        End If

        Dim result As New TaskFile() With {.Name = IO.Path.GetFileName(path),
                                                .OriginalName = path,
                                                .OriginalComputer = Environment.MachineName,
                                                .LastWriteTimeUtc = IO.File.GetLastWriteTimeUtc(path)}

        Using stream As New IO.FileStream(path,
                                          IO.FileMode.Open,
                                          IO.FileAccess.Read,
                                          IO.FileShare.Read)
            ' The round trip through bytes reinterprets the checksum's first four bytes as an
            ' Int32 instead of converting the number, so no overflow check applies; for example, a
            ' 32-bit unsigned checksum of &HFFFFFFFF becomes -1.
            result.Crc = BitConverter.ToInt32(BitConverter.GetBytes(
                ChecksumHelper.CalculateCrc(stream)), 0)
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Returns the same UTC timestamp that FromOriginalFile records, with the same path checks,
    ''' without opening or checksumming the file.
    ''' </summary>
    Public Shared Function FromOriginalFileGetLastWriteTime(ByVal path As String) As Date
        If (path Is Nothing) Then
            Throw New ArgumentNullException("path")
        End If

        If (String.IsNullOrWhiteSpace(path)) Then
            Throw New ArgumentException("Path cannot be blank.", "path")
        End If

        Return IO.File.GetLastWriteTimeUtc(path)
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The sender is always this instance; with no subscribers, RaiseEvent does nothing.
    ''' </summary>
    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
