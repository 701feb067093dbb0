' Records an error as an indented XML fragment, without an XML declaration, and appends it through
' FileLogger.WriteLine, which trims the file first. The error element carries the timestamp from
' GetTimeString as a date attribute. It holds an optional message element and the exception's
' message and stack trace. The shorter overloads pass includeInner as False. When it is True, each
' inner exception is nested inside an innerexception element.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Xml
Imports System.Globalization

Namespace Logging.File
    Public Class ErrorLogger
        Inherits FileLogger
        Implements IErrorLogger

        Public Sub New(ByVal fileName As String)
            MyBase.New(fileName)
        End Sub

        Private Sub FormatExceptionData(ByVal ex As Exception, ByVal includeInner As Boolean, ByVal writer As XmlWriter)
            writer.WriteStartElement("exception")
            writer.WriteElementString("message", ex.Message)
            writer.WriteElementString("stacktrace", ex.StackTrace)

            If includeInner AndAlso ex.InnerException IsNot Nothing Then
                writer.WriteStartElement("innerexception")
                FormatExceptionData(ex.InnerException, True, writer)
                writer.WriteEndElement()
            End If

        End Sub

        Public Sub WriteError(message As String) Implements IErrorLogger.WriteError
            WriteError(Nothing, message, False)
        End Sub

        Public Sub WriteError(ex As Exception) Implements IErrorLogger.WriteError
            WriteError(ex, Nothing, False)
        End Sub

        Public Sub WriteError(ex As Exception, message As String) Implements IErrorLogger.WriteError
            WriteError(ex, message, False)
        End Sub

        Public Sub WriteError(ex As Exception, message As String, includeInner As Boolean) Implements IErrorLogger.WriteError
            Dim data As New StringBuilder()

            Using stringWriter As New StringWriter(data, CultureInfo.InvariantCulture)
                Using writer As XmlWriter = XmlWriter.Create(stringWriter, New XmlWriterSettings() With {
                    .Indent = True,
                    .OmitXmlDeclaration = True
                })
                    writer.WriteStartElement("error")
                    writer.WriteAttributeString("date", GetTimeString())

                    ' Null or empty messages produce no message element at all.
                    If Not String.IsNullOrEmpty(message) Then writer.WriteElementString("message", message)

                    If ex IsNot Nothing Then
                        ' Preserve the original stack trace (if the
                        ' exception is in the output data)
                        GetType(Exception).GetMethod("InternalPreserveStackTrace", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(ex, Nothing)

                        FormatExceptionData(ex, includeInner, writer)
                    End If

                    writer.WriteEndElement()
                End Using
            End Using

            ' The whole fragment goes out in one WriteLine call, so it is appended under a single
            ' hold of the logger's lock and is not split by other writes through this instance.
            WriteLine(data.ToString())
        End Sub

    End Class
End Namespace
