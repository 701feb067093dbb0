Imports System.IO
Imports System.Reactive.Concurrency
Imports System.Reactive.Linq
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.FSharp.Collections
Imports Microsoft.FSharp.Core
Imports ZenroRo.WellaVan.Designer
Imports ZenroRo.WellaVan.Transfer.Core
Imports ZenroRo.WellaVan.Transfer.Plugins.Default
Imports ZenroRo.WellaVan.Transfer.ScheduledMessage

''' <summary>
''' A Scheduled Message task goes to a display as a Collection Update: its collection, whose design
''' shows the pictures of each control's folder as that message control's scheduled messages, with
''' the pictures beside the design.
''' </summary>
Friend Module PictureCollection

    ''' <summary>
    ''' Builds the collection at each subscription and hands it to transfer as a Collection Update's
    ''' task and file; it is deleted when the transfer ends. A collection that can't be built is
    ''' reported as the target's error. It is built on the thread pool, not under the transfer
    ''' queue's lock that the subscription comes from.
    ''' </summary>
    Public Function Send(info As ScheduledMessageTaskInfo, fileNameResolver As Func(Of TaskFile, String), transfer As Func(Of FileTaskInfo, Func(Of TaskFile, String), IObservable(Of TargetProgressEventArgs))) As IObservable(Of TargetProgressEventArgs)
        Return Observable.Defer(Function()
                                    Dim fileName As String
                                    Try
                                        fileName = Build(info, fileNameResolver)
                                    Catch ex As Exception
                                        Return Observable.Return(New TargetProgressEventArgs(ex))
                                    End Try
                                    Return transfer(New FileTaskInfo(), Function(f) fileName).Finally(Sub() File.Delete(fileName))
                                End Function).SubscribeOn(Scheduler.Default)
    End Function

    ''' <summary>
    ''' A copy of the task's collection in a temporary file, its design saved with the pictures of
    ''' each control's folder as that message control's scheduled messages, the pictures added
    ''' under their names.
    ''' </summary>
    Private Function Build(info As ScheduledMessageTaskInfo, fileNameResolver As Func(Of TaskFile, String)) As String
        Dim fileName = Path.GetTempFileName()
        Dim designFile = Path.GetTempFileName()
        Try
            File.Copy(fileNameResolver(info.Collection), fileName, True)
            Dim pictures As New List(Of String)
            Dim designOption = Design.Load(Control.NoParsers.Add("TFMTDisplay", Function(p, s) WithPictures(p, s, info.Controls, pictures)), fileName)
            If OptionModule.IsNone(designOption) Then Throw New FormatException("Collection file is not a valid collection.")
            Using stream = File.Create(designFile)
                designOption.Value.Save(stream)
            End Using

            Using zip As New ZipFile(fileName)
                zip.BeginUpdate()
                zip.Add(designFile, zip.Cast(Of ZipEntry)().First(Function(e) Path.GetExtension(e.Name) = ".clt").Name)
                For Each picture In pictures
                    zip.Add(picture, Path.GetFileName(picture))
                Next
                zip.CommitUpdate()
            End Using
            Return fileName
        Catch
            File.Delete(fileName)
            Throw
        Finally
            File.Delete(designFile)
        End Try
    End Function

    ''' <summary>
    ''' The message control as the design holds it; where the task names a folder for it, the
    ''' pictures there that fit the control and can be read become its scheduled messages (after
    ''' its own where PreserveExistingMessages is set) and are added to pictures. Each shows all
    ''' day, both ways, every day, for the control's Duration, in the control's font and colour.
    ''' </summary>
    Private Function WithPictures(properties As ControlProperties, section As IniSection, controls As IEnumerable(Of ScheduledMessageControl), pictures As List(Of String)) As FSharpOption(Of Control)
        Dim parsed = DirectCast(MessageControl.Parse(properties, section).Value, MessageControl)
        Dim control = controls.FirstOrDefault(Function(c) c.Name = properties.Name AndAlso Not String.IsNullOrWhiteSpace(c.Directory))
        If control Is Nothing Then Return Some(Of Control)(parsed)

        Dim skipped As New List(Of String)
        Dim shown = TaskExecutor.ReadPictures(control, skipped, skipped).Where(Function(f) Not skipped.Contains(Path.GetFileName(f))).ToList()
        pictures.AddRange(shown)
        Dim baseElement As New IniSection(properties.Name, properties.BaseElement.ToIni(False))
        Dim font = Designer.Font.TryParse(baseElement.TryFindData("Font").Value).Value
        Dim effects = FontEffects.TryParse(baseElement.TryFindData("Effects").Value).Value
        ' A message has four period slots; a picture takes the first.
        Dim periods = FSharpHelper.Cons(ListModule.Replicate(3, FSharpOption(Of SchedulePeriod).None),
                                        Some(New SchedulePeriod(Tuple.Create(TimeSpan.Zero, New TimeSpan(23, 59, 0)), ValidDirections.Both, control.Duration, ScheduleDays.All)))
        Dim messages = From picture In shown
                       Select Some(Tuple.Create(New DisplayElement(font, effects, Image.NewImage(Some(Path.GetFileName(picture))), FSharpList(Of String).Empty), periods))
        Return Some(Of Control)(New MessageControl(properties.Name, properties.Bounds, properties.CarNumber, properties.Visible, properties.Locked, properties.BaseElement,
                                                   parsed.IgnoreDoor, parsed.InvertDoor, parsed.FloorMessages, parsed.PriorityMessages,
                                                   ListModule.OfSeq(If(control.PreserveExistingMessages, parsed.ScheduledMessages.Concat(messages), messages))))
    End Function

End Module
