' Loads notification settings as XML, lets them be edited in place, then saves them and sends test
' messages through an INotificationManager. Save and Test compare the live element against the
' baseline copy. Both refresh the baseline only after UpdateConfiguration returns without
' throwing, so a failed send leaves the changes counted as unsaved.
Imports System.ServiceModel
Imports System.Windows
Imports System.Xml.Linq
Imports ZenroRo.WellaVan.Transfer.Core.Services

Namespace ViewModel
    ''' <summary>
    ''' Holds the live notification XML for editing, plus a deep copy taken at load and after each
    ''' save that is used to detect unsaved changes.
    ''' </summary>
    Friend NotInheritable Class NotificationViewModel
        Inherits ViewModelBase

        Private ReadOnly _notificationManager As INotificationManager
        Private _originalNotificationConfiguration As XElement
        Private ReadOnly _notificationConfiguration As XElement

        Public Sub New(notificationManager As INotificationManager)
            MyBase.New(Nothing)
            If (notificationManager Is Nothing) Then Throw New ArgumentNullException("notificationManager")
            _notificationManager = notificationManager
            Try
                ' A failure to load, of any exception type, leaves an empty Configuration root so
                ' the editor still opens.
                _notificationConfiguration = _notificationManager.GetConfiguration(Nothing)
            Catch ex As Exception
                _notificationConfiguration = <Configuration></Configuration>
            End Try
            ' The XElement copy constructor makes a deep copy, so edits to the live element do not
            ' reach the baseline.
            _originalNotificationConfiguration = New XElement(_notificationConfiguration)
        End Sub

        ''' <summary>
        ''' The same instance is returned for the object's whole lifetime, so callers edit it
        ''' directly rather than replacing it.
        ''' </summary>
        Public ReadOnly Property NotificationConfiguration As XElement
            Get
                Return _notificationConfiguration
            End Get
        End Property

        ''' <summary>
        ''' Sends only when the XML differs from the baseline, and only CommunicationException is
        ''' caught here. After a successful send the baseline is refreshed to a copy of what was
        ''' sent.
        ''' </summary>
        Public Sub Save()
            Try
                If Not XNode.DeepEquals(_notificationConfiguration, _originalNotificationConfiguration) Then
                    _notificationManager.UpdateConfiguration(_notificationConfiguration)
                    _originalNotificationConfiguration = New XElement(_notificationConfiguration)
                End If
            Catch ex As CommunicationException
                MessageBox.Show("Notification settings could not be updated.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End Try
        End Sub

        Public Sub Test(notificationType As String)
            ' Each notification type is a child element named by notificationType. Only that child
            ' is compared, so unsaved edits to other types do not cause the prompt.
            Dim configuration = _notificationConfiguration.Element(notificationType)
            Dim originalConfiguration = _originalNotificationConfiguration.Element(notificationType)

            ' A type missing from either the live copy or the baseline is reported as unsupported,
            ' including one added since the last save.
            If (configuration Is Nothing OrElse originalConfiguration Is Nothing) Then
                MessageBox.Show(String.Format("Notification type {0} is not supported.", notificationType), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If

            If Not XNode.DeepEquals(configuration, originalConfiguration) Then
                Dim saveBeforeTest = MessageBox.Show("Notification settings have been changed but not saved." + Environment.NewLine + "Would you like to save before sending a test message?", PathHelper.MessageBoxTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                ' Yes saves the whole configuration, not just this type, and a failed save
                ' abandons the test. No carries on without saving, and since SendTestMessage
                ' receives only the type name, the unsaved edits are not part of the request.
                If (saveBeforeTest = MessageBoxResult.Yes) Then
                    Try
                        _notificationManager.UpdateConfiguration(_notificationConfiguration)
                        _originalNotificationConfiguration = New XElement(_notificationConfiguration)
                    Catch ex As CommunicationException
                        MessageBox.Show("Notification settings could not be saved.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                        Return
                    End Try
                ElseIf (saveBeforeTest = MessageBoxResult.Cancel) Then
                    Return
                End If
            End If

            Try
                ' SendTestMessage reports a failed send by returning an exception, with Nothing
                ' meaning success. Anything it throws is caught below instead.
                Dim exception = _notificationManager.SendTestMessage(notificationType)
                If (exception Is Nothing) Then
                    MessageBox.Show(String.Format("Test {0} notification sent.", notificationType), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                Else
                    ' The argument order puts the line break between the text and the message.
                    ' Type Email gives a first line ending in "error:" and the message on the next
                    ' line.
                    MessageBox.Show(String.Format("Test {1} notification failed with error:{0}{2}", Environment.NewLine, notificationType, exception.Message), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If
            Catch ex As Exception
                MessageBox.Show(String.Format("Test {0} notification could not be sent because {1}", notificationType, ex.Message), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End Sub
    End Class
End Namespace
