Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl

Namespace Transforms

    ''' <summary>
    ''' Transform for XSLT stylesheet data (such as DoNothing.xsl): applies the stylesheet to the
    ''' input, with the additional variables as stylesheet parameters. A stylesheet that is not
    ''' valid XSLT throws.
    ''' </summary>
    <Plugins.DataTransform("http://www\.w3\.org/1999/XSL/Transform")>
    Public NotInheritable Class XsltTransform
        Implements Plugins.IDataTransform

        Public Function Transform(inputData As String, transformData As String, additionalVariables As IEnumerable(Of Tuple(Of String, Object))) As String Implements Plugins.IDataTransform.Transform
            Dim stylesheet As New XslCompiledTransform()
            Using reader = XmlReader.Create(New StringReader(transformData))
                stylesheet.Load(reader)
            End Using

            Dim arguments As New XsltArgumentList()
            For Each variable In additionalVariables
                arguments.AddParam(variable.Item1, String.Empty, variable.Item2)
            Next

            Using input = XmlReader.Create(New StringReader(inputData)), output As New StringWriter()
                stylesheet.Transform(input, arguments, output)
                Return output.ToString()
            End Using
        End Function

    End Class

End Namespace
