Imports System.ComponentModel.Composition
Imports System.IO
Imports System.Windows
Imports ZenroRo.WellaVan.Transfer.Client.LiveData
Imports ZenroRo.WellaVan.Transfer.Client.Plugins
Imports ZenroRo.WellaVan.Transfer.Core

''' <summary>
''' Client side of the Generic source: one input read through one transform, each a task file or
''' an address.
''' </summary>
<Export(GetType(ISourceConfigurator)), ExportMetadata("Name", GenericSource.SourceName)>
Public NotInheritable Class GenericSourceConfigurator
    Implements ISourceConfigurator

    Private _editorTemplate As DataTemplate

    Public Function CreateLocal() As ISourceAddress Implements ISourceConfigurator.CreateLocal
        Return New GenericSource()
    End Function

    ''' <summary>
    ''' The task files are copied: the client refreshes them in place when it sends them.
    ''' </summary>
    Public Function Copy(source As ISourceAddress) As ISourceAddress Implements ISourceConfigurator.Copy
        Dim original = DirectCast(source, GenericSource)
        Return New GenericSource() With {.UpdateFrequency = original.UpdateFrequency,
                                         .CustomerId = original.CustomerId,
                                         .Input = CopyAddress(original.Input),
                                         .Transform = CopyAddress(original.Transform)}
    End Function

    Private Shared Function CopyAddress(address As MaybeFileAddress) As MaybeFileAddress
        Dim fileAddress = TryCast(address, MaybeFileAddress.FileAddress)
        If fileAddress Is Nothing Then Return address

        Dim file As New TaskFile()
        fileAddress.File.CopyTo(file)
        Return MaybeFileAddress.FromFile(file)
    End Function

    ''' <summary>
    ''' The service reads the first input and transform of every source, so both must be given.
    ''' </summary>
    Public Function Check(source As ISourceAddress) As CheckResult Implements ISourceConfigurator.Check
        Dim generic = DirectCast(source, GenericSource)
        If generic.Input Is Nothing Then
            Return CheckResult.Invalid("You must enter an Input for the Generic source.")
        End If
        If generic.Transform Is Nothing Then
            Return CheckResult.Invalid("You must enter a Transform for the Generic source.")
        End If

        Return CheckResult.Check(GetTaskFiles(source), Function(f As TaskFile)
                                                           If (Not String.IsNullOrEmpty(f.OriginalName)) AndAlso Not File.Exists(f.OriginalName) Then
                                                               Return CheckResult.Invalid(String.Format(CultureInfo.CurrentCulture, "You must enter a valid Input and Transform. {0}", f.OriginalName))
                                                           End If
                                                           Return CheckResult.Valid
                                                       End Function)
    End Function

    Public Function GetTaskFiles(source As ISourceAddress) As IEnumerable(Of TaskFile) Implements ISourceConfigurator.GetTaskFiles
        Dim generic = DirectCast(source, GenericSource)
        Return From a In {generic.Input, generic.Transform}
               Where a IsNot Nothing AndAlso a.IsFile
               Select DirectCast(a, MaybeFileAddress.FileAddress).File
    End Function

    ''' <summary>
    ''' Loaded from GenericSourceEditor.xaml the first time the editor shows a Generic source.
    ''' </summary>
    Public ReadOnly Property EditorTemplate As DataTemplate Implements ISourceConfigurator.EditorTemplate
        Get
            If _editorTemplate Is Nothing Then
                Dim resources As New ResourceDictionary() With {
                    .Source = New Uri("/ZenroRo.WellaVan.Transfer.Client.LiveData;component/GenericSourceEditor.xaml", UriKind.Relative)}
                _editorTemplate = DirectCast(resources("GenericSourceEditor"), DataTemplate)
            End If
            Return _editorTemplate
        End Get
    End Property

End Class
