' Stores task files on disk at base directory, task id, file name, and decides which client files
' need to be sent again. CheckTaskFiles compares the client's file descriptors with the stored
' copies by write time, within one second, and by Crc. UpdateTaskFiles then unpacks an uploaded
' zip into the task directory and stamps each file with its entry's time so that later checks
' match. When the upload held a .zip entry, it deletes the other .zip files that were there
' before. MEF exports the class and supplies the base directory, and WCF runs one shared instance.
Imports System.ComponentModel.Composition
Imports System.IO
Imports System.ServiceModel
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Core.Services
Imports ICSharpCode.SharpZipLib.Zip

<Export, Export(GetType(ITaskFileManager))>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single,
                 IncludeExceptionDetailInFaults:=True)>
Friend NotInheritable Class TaskFileManager
    Implements ITaskFileManager
    Private ReadOnly _baseDirectory As String
    Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Task")

    ''' <summary>
    ''' MEF calls this with the value exported under the contract "TaskFileBaseDirectory". Null
    ''' gives ArgumentNullException, while empty or whitespace-only text gives ArgumentException.
    ''' </summary>
    <ImportingConstructor>
    Public Sub New(<Import("TaskFileBaseDirectory")> baseDirectory As String)
        If baseDirectory Is Nothing Then
            Throw New ArgumentNullException("baseDirectory")
        End If
        If String.IsNullOrWhiteSpace(baseDirectory) Then
            Throw New ArgumentException("Base directory cannot be blank.", "baseDirectory")
        End If
        _baseDirectory = baseDirectory
    End Sub

    ''' <summary>
    ''' Checks task for null before Resolve checks file for null.
    ''' </summary>
    Public Function Resolve(task As Task, file As TaskFile) As String
        If task Is Nothing Then
            Throw New ArgumentNullException("task")
        End If
        Return Resolve(task.Id, file)
    End Function

    Private Function Resolve(task As Guid, file As TaskFile) As String
        If file Is Nothing Then
            Throw New ArgumentNullException("file")
        End If
        ' For example, base "D:\tasks", a task Guid g and file "a.txt" give "D:\tasks\" &
        ' g.ToString() & "\a.txt". Guid.ToString() writes the hyphenated form.
        Return Path.Combine(_baseDirectory, task.ToString, file.Name)
    End Function

    '' <summary>
    '' Checks the specified files for updates. Files newer than the copies 
    '' stored on disk or files that do not exist are returned.
    '' </summary>
    ''
    '' <param name="task">: the id of the task.
    '' </param>
    '' <param name="files">The files to test.</param>
    '' <returns>
    '' Those files that are newer than the version stored on the server. 
    '' If the file doesn't exist it is considered as newer.
    '' </returns>
    '' <exception cref="ArgumentNullException">files is null.</exception>
    Public Function CheckTaskFiles(task As Guid, files As IEnumerable(Of TaskFile)) _
                                                             As IEnumerable(Of TaskFile) Implements ITaskFileManager.CheckTaskFiles

        If files Is Nothing Then
            Throw New ArgumentNullException("files")
        End If

        ' With no task directory nothing is stored, so every file counts as new. The input
        ' sequence is returned unchanged rather than copied.
        If Not Directory.Exists(Path.Combine(_baseDirectory, task.ToString())) Then
            Return files
        End If

        ' A file is returned when it has no stored copy, when its write time differs from the
        ' stored one by at least a second, or when its Crc differs. ToArray reads the disk once,
        ' so the traced count and the result come from the same pass.
        Dim result = (From f In files Let fileName = Resolve(task, f)
                      Let storedFile = If(File.Exists(fileName),
                                  TaskFile.FromOriginalFile(fileName),
                                  Nothing)
                      Where storedFile Is Nothing OrElse Not TimesEqual(f.LastWriteTimeUtc, storedFile.LastWriteTimeUtc, TimeSpan.FromSeconds(1)) OrElse f.Crc <> storedFile.Crc
                      Select f).ToArray

        _trace.TraceEvent(TraceEventType.Information, 0,
                          "Checking files for {0}, " &
                          "{1} file(s) to update",
                          task, result.Count())
        Return result
    End Function

    ''' <summary>
    ''' The comparison is strict. Times 0.8 s apart are equal, but times exactly 1 s apart are not.
    ''' </summary>
    Private Shared Function TimesEqual(left As DateTime, right As DateTime, epsilon As TimeSpan) As Boolean
        Return Math.Abs((left - right).Ticks) < epsilon.Ticks
    End Function

    '' <summary>
    '' Updates the files that have been previously checked.
    '' </summary>
    ''
    '' <param name="files">The files to update.</param>
    '' <exception cref="ArgumentNullException">files is null.</exception>
    Public Sub UpdateTaskFiles(files As TaskFileData) Implements ITaskFileManager.UpdateTaskFiles

        If files Is Nothing Then
            Throw New ArgumentNullException("files")
        End If

        Dim taskDirectory As String = Path.Combine(_baseDirectory, files.Id.ToString())
        If Not Directory.Exists(taskDirectory) Then
            _trace.TraceEvent(TraceEventType.Verbose, 0,
                              "Creating task file directory for {0}", files.Id)
            Directory.CreateDirectory(taskDirectory)
        End If

        ' The list is taken before extraction, so it names only zip files that existed before this
        ' upload.
        Dim existingZipFiles() = Directory.GetFiles(taskDirectory, "*.zip")
        Dim uploadedZipFile As String = ""

        Using zipStream = New ZipInputStream(New MemoryStream(files.Data))

            Dim entry As ZipEntry = zipStream.GetNextEntry()
            While entry IsNot Nothing
                ' GetFileName drops any folder part of the entry name, so every entry lands
                ' directly in the task directory.
                Dim fileName = Path.GetFileName(entry.Name)

                _trace.TraceEvent(TraceEventType.Warning, 0,
                                  "Updating file {0} for task {1}",
                                  fileName, files.Id)

                fileName = Path.Combine(taskDirectory, fileName)
                ' FileMode.Create truncates a file of the same name, replacing the stored copy.
                Using target As New FileStream(fileName, FileMode.Create,
                                              FileAccess.Write, FileShare.None)
                    zipStream.CopyTo(target)
                End Using

                ' CheckTaskFiles reads this time back and compares it with the client's time.
                File.SetLastWriteTimeUtc(fileName, entry.DateTime)

                ' The extension test is case-sensitive. If several .zip entries arrive, the last
                ' one written is remembered.
                If Path.GetExtension(fileName) = ".zip" Then
                    uploadedZipFile = fileName
                End If

                entry = zipStream.GetNextEntry()
            End While

            If uploadedZipFile IsNot "" Then
                ' The name test ignores case, so a pre-existing zip that this upload overwrote is
                ' kept. A failed delete is traced, and the loop goes on to the next file.
                For Each oldZipFile In existingZipFiles
                    Try
                        If Not String.Equals(uploadedZipFile, oldZipFile, StringComparison.InvariantCultureIgnoreCase) Then
                            File.Delete(oldZipFile)
                        End If
                    Catch ex As Exception
                        _trace.TraceEvent(TraceEventType.Warning, 0, "Error Delete File {0}.", oldZipFile)
                    End Try

                Next
            End If
        End Using

    End Sub

End Class
