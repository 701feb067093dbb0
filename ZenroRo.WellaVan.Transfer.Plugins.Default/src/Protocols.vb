Imports System.ComponentModel
Imports System.Threading
Imports ZenroRo.Serial
Imports ZenroRo.WellaVan.Transfer.Service.Plugins

Namespace Executors

    ''' <summary>
    ''' The display commands a file task runs over a serial display. Each call waits for the display
    ''' to finish the command.
    ''' </summary>
    Friend Interface ISerialTransferProtocol
        ReadOnly Property Cancelled As CancellationToken
        Sub CopyFiles(fileListFileName As String, destination As String)
        Sub DeleteDirectory(directory As String)
        Function FindFiles(sourceFileName As String, resultFileName As String, folders As IEnumerable(Of String)) As Integer
        Function GetCurrentParams() As DisplayParameters
        Sub MoveDirectory(source As String, destination As String)
        Function ReceiveFile(localFileName As String, remoteFileName As String) As IProgressObservable(Of FileTransferStatus, String)
        Sub RunProgram(fileName As String, args As String)
        Function SendFile(localFileName As String, remoteFileName As String) As IObservable(Of FileTransferStatus)
        Sub UnzipFile(fileName As String, destination As String, restoreDirectories As Boolean)
    End Interface

    ''' <summary>
    ''' The same commands over an Ethernet display reached by SSH; files go by SFTP.
    ''' </summary>
    Friend Interface IEthernetSshTransferProtocol
        ReadOnly Property Cancelled As CancellationToken
        Sub CopyFiles(fileListFileName As String, destination As String)
        Sub DeleteDirectory(directory As String)
        Function FindFiles(sourceFileName As String, resultFileName As String, folders As IEnumerable(Of String)) As Integer
        Function GetCurrentParams() As DisplayParameters
        Sub MoveDirectory(source As String, destination As String)
        Function ReceiveFile(localFileName As String, remoteFileName As String) As IProgressObservable(Of FileTransferStatus, String)
        Function ReOpenSshConnection() As Boolean
        Sub RunProgram(fileName As String, args As String)
        Function SendFile(localFileName As String, remoteFileName As String) As IObservable(Of FileTransferStatus)
        Sub UnzipFile(fileName As String, destination As String, restoreDirectories As Boolean)
    End Interface

End Namespace

Public Interface IProgress(Of T)
    Sub OnProgressChanged(e As T)
End Interface

''' <summary>
''' A sequence of commands run by an EthernetSshTransceiver, like ISerialOperation for serial ports.
''' </summary>
Public Interface IEthernetSshOperation
    Inherits IEnumerator(Of OperationCommand), IProgress(Of ProgressMessageEventArgs)

    Sub ProcessResponse(command As Byte(), response As Byte())
    Sub OnCompleted(e As AsyncCompletedEventArgs)
End Interface

''' <summary>
''' Builds reply packets from the bytes of an SSH channel.
''' </summary>
Public Interface IEthernetSshReceiver
    Function ProcessResponseByte(input As Byte) As Boolean
    Function GetResponseData() As Byte()
    Sub Reset()
    Event BadDataReceived As EventHandler(Of Targets.DataReceivedEventArgs)
End Interface

Public Enum SshNetDataType
    Chars
    Eof
End Enum

''' <summary>
''' Display command codes reported in SerialCommandFailedException.
''' </summary>
Friend Enum CommandByte As Byte
    GetParams = &H4
End Enum

Friend Enum SerialFlags
    ' A message shown as it stands; the value is the percentage reported with it.
    Alert = 0
End Enum
