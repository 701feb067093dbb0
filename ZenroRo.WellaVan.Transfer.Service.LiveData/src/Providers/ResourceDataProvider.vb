Imports System.IO
Imports System.Reflection
Imports ZenroRo.WellaVan.Transfer.LiveData.Plugins

Namespace Providers

    ''' <summary>
    ''' Embedded resource data provider.
    ''' </summary>
    <DataProvider("^resource://")>
    Public NotInheritable Class ResourceDataProvider
        Implements IDataProvider

        Private Shared ReadOnly _trace As New TraceSource("ZenroRo.WellaVan.Transfer.Service.Execution.LiveData")

        ''' <summary>
        ''' Reads a file from the application directory if one exists, else the embedded resource of that name.
        ''' </summary>
        ''' <param name="location">Resource or file to retrieve, including the "resource://" prefix.</param>
        ''' <returns>Source data fetched from the specified location.</returns>
        Public Function GetData(location As String) As SourceData Implements IDataProvider.GetData
            If location Is Nothing Then Throw New ArgumentNullException("location")
            If location.Length < 12 Then Throw New ArgumentException("Invalid live data resource identifier.")

            location = location.Substring(11)

            _trace.TraceEvent(TraceEventType.Information, 0, "Provider: Searching for resource or file {0}", location)

            ' Convert from url format to path format.
            location = location.Replace("/"c, "_"c)

            ' After the slash replacement, "a/b.xml" is looked up as "a_b.xml" in the application
            ' directory.
            Dim appFile As String = Path.Combine(PathHelper.ApplicationDirectory, location)

            ' A file in the application directory takes priority over the embedded resource of the
            ' same name.
            If File.Exists(appFile) Then
                _trace.TraceEvent(TraceEventType.Information, 0, "Provider: Using file {0}", appFile)

                ' If this file exists in the application directory, don't try to send it out as a resource.
                Return New SourceData(data:=File.ReadAllText(appFile),
                                       lastModified:=File.GetLastWriteTime(appFile))
            Else

                ' Get resource
                _trace.TraceEvent(TraceEventType.Information, 0, "Retreiving resource {0}", location)

                ' Because this class is part of this assembly, we can prefix with the current namespace (if the class is
                ' moved to another assembly, the namespace should be changed to the target assembly.
                Dim thisAssembly = Assembly.GetAssembly(GetType(ResourceDataProvider))
                ' Example: "a_b.xml" is requested as "ZenroRo.WellaVan.Transfer.LiveData.a_b.xml".
                Using res = thisAssembly.GetManifestResourceStream("ZenroRo.WellaVan.Transfer.LiveData." & location)
                    ' GetManifestResourceStream returns Nothing rather than throwing for an
                    ' unknown name.
                    If res Is Nothing Then Throw New ArgumentException("The specified resource file could not be found.", "location")

                    Using reader = New StreamReader(res)
                        ' Embedded resources carry no timestamp, so the assembly file's write time
                        ' is used.
                        Return New SourceData(data:=reader.ReadToEnd(),
                                               lastModified:=File.GetLastWriteTime(thisAssembly.Location))
                    End Using
                End Using
            End If
        End Function

    End Class

End Namespace
