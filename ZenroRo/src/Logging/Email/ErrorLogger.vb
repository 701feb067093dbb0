' Formats an error as a plain-text report and mails it through the base class's SendMessage. The
' report opens with the application name and an invariant-culture timestamp, followed by the
' caller's message. Then come the exception's type, message and stack trace. The shorter
' WriteError overloads forward to the four-argument one with includeInner False, so inner
' exceptions are written only when asked for.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Globalization

Namespace Logging.Email
    Public Class ErrorLogger
        Inherits EmailLogger
        Implements IErrorLogger

        Private ReadOnly _applicationName As String

        Public Sub New(toAddress As String, applicationName As String)
            MyBase.New(toAddress)

            _applicationName = applicationName
        End Sub

        Public ReadOnly Property ApplicationName As String
            Get
                Return _applicationName
            End Get
        End Property

        ''' <summary>
        ''' The recursion passes True and adds four spaces of indent per level, so once requested
        ''' the whole inner chain is written. The stack trace lines themselves are not indented.
        ''' </summary>
        Private Shared Sub FormatExceptionData(ByVal ex As Exception, ByVal includeInner As Boolean, ByVal writer As StringWriter, ByVal indent As String)
            writer.Write(indent)
            writer.WriteLine("Exception {0}", ex.[GetType]().FullName)

            writer.Write(indent)
            writer.WriteLine("Message: {0}", ex.Message)

            writer.Write(indent)
            writer.WriteLine("Stack Trace:")
            writer.WriteLine(ex.StackTrace)

            If includeInner AndAlso ex.InnerException IsNot Nothing Then
                writer.Write(indent)
                writer.WriteLine("Inner Exception:")
                FormatExceptionData(ex.InnerException, True, writer, indent & "    ")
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
            Dim log As New StringBuilder()
            log.AppendLine($"An error occurred in the {_applicationName} application at {DateTime.Now.ToString("G", CultureInfo.InvariantCulture)}:")
            ' A Nothing message still adds an empty line here.
            log.AppendLine(message)

            If ex IsNot Nothing Then
                ' The StringWriter writes into the same StringBuilder, so the exception text lands
                ' after the header and message.
                Using writer As New StringWriter(log, CultureInfo.InvariantCulture)
                    ' Preserve the original stack trace (if the
                    ' exception is in the output data)
                    GetType(Exception).GetMethod("InternalPreserveStackTrace", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(ex, Nothing)

                    FormatExceptionData(ex, includeInner, writer, String.Empty)
                End Using
            End If

            SendMessage($"AppLog: Error from application {_applicationName}", log.ToString())
        End Sub
    End Class
End Namespace
