Imports System.Globalization
Imports System.ServiceModel
Imports System.Text.RegularExpressions
Imports System.Windows
Imports ZenroRo.WellaVan.Transfer.Client.Model
Imports ZenroRo.WellaVan.Transfer.Core.Services

Namespace ViewModel
    ''' <summary>
    ''' Edits client settings and the service's transfer retry count. Save writes both back.
    ''' </summary>
    Friend NotInheritable Class SettingsViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' Used only to read the retry count at construction and to write it back in Save.
        ''' </summary>
        Private ReadOnly _manager As ExecutionManager
        ''' <summary>
        ''' Save writes into this object. The fields below are working copies, so edits reach it
        ''' only when Save runs.
        ''' </summary>
        Private ReadOnly _settings As ApplicationSettings
        Private ReadOnly _isConnected As Boolean
        Private ReadOnly _logManager As IServiceLogManager
        ''' <summary>
        ''' ReadOnly, so it keeps the load-time value. After Save sends a changed count, a second
        ''' Save on the same instance sends that count again, because the comparison is still
        ''' against this value.
        ''' </summary>
        Private ReadOnly _originalRetryCount As Integer
        Private _retryCount As Integer
        Private _allowMultipleExpanded As Boolean
        Private _webUrlCE As String
        Private _webDirectory As String
        Private _customerID As String
        ''' <summary>
        ''' Host and Port are split out of ServiceBaseAddress by the constructor and stay Nothing
        ''' when the pattern there does not match.
        ''' </summary>
        Private _host As String
        Private _port As String

        Public Sub New(manager As ExecutionManager, logManager As IServiceLogManager, settings As ApplicationSettings, isConnected As Boolean)
            MyBase.New(Nothing)
            If (manager Is Nothing) Then Throw New ArgumentNullException("manager")
            If (logManager Is Nothing) Then Throw New ArgumentNullException("logManager")
            _manager = manager
            _settings = settings
            _logManager = logManager
            ' If the service cannot be reached, both _retryCount and _originalRetryCount stay 0.
            ' Save then sends a value only if the user picks a nonzero count.
            Try
                ' Only CommunicationException is caught below. Any other exception from this call
                ' propagates out of the constructor.
                _retryCount = _manager.GetTransferRetryCount()
                _originalRetryCount = _retryCount
            Catch ex As CommunicationException
                _retryCount = 0
            End Try
            _allowMultipleExpanded = _settings.AllowMultipleExpanded
            _customerID = _settings.CustomerID
            _webUrlCE = _settings.WebUrlCE
            _webDirectory = _settings.WebDirectory

            Dim m As Match = Regex.Match(_settings.ServiceBaseAddress, "://([^:]+):([^/]+)/")
            If (m.Success) Then
                _host = m.Groups(1).Value
                _port = m.Groups(2).Value
            End If
            ' Fixed at construction; the property below only returns this value.
            _isConnected = isConnected
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _isConnected
            End Get
        End Property

        Public ReadOnly Property LogManager As IServiceLogManager
            Get
                Return _logManager
            End Get
        End Property

        Public Property RetryCount As Integer
            Get
                Return _retryCount
            End Get
            Set(ByVal value As Integer)
                ' Zero is allowed. Negative values throw rather than being clamped, so the caller
                ' sees the exception.
                If (value < 0) Then Throw New ArgumentException("RetryCount cannot be negative.", "value")
                ' Assigning the current value again raises no PropertyChanged.
                If (value <> _retryCount) Then
                    _retryCount = value
                    OnPropertyChanged("RetryCount")
                End If
            End Set
        End Property

        Public Property AllowMultipleExpanded As Boolean
            Get
                Return _allowMultipleExpanded
            End Get
            Set
                If (Value <> _allowMultipleExpanded) Then
                    _allowMultipleExpanded = Value
                    OnPropertyChanged("AllowMultipleExpanded")
                End If
            End Set
        End Property

        Public Property WebUrlCE As String
            Get
                Return _webUrlCE
            End Get
            Set(value As String)
                ' The comparison is ordinal, so a change of case alone counts as an edit and
                ' raises PropertyChanged.
                If Not String.Equals(value, _webUrlCE, StringComparison.Ordinal) Then
                    _webUrlCE = value
                    OnPropertyChanged("WebUrlCE")
                End If
            End Set
        End Property

        Public Property WebDirectory As String
            Get
                Return _webDirectory
            End Get
            Set(value As String)
                If Not String.Equals(value, _webDirectory, StringComparison.Ordinal) Then
                    _webDirectory = value
                    OnPropertyChanged("WebDirectory")
                End If
            End Set
        End Property

        Public Property CustomerID As String
            Get
                Return _customerID
            End Get
            Set
                If Not String.Equals(value, _customerID, StringComparison.Ordinal) Then
                    _customerID = value
                    OnPropertyChanged("CustomerID")
                End If
            End Set
        End Property

        Public Property Host As String
            Get
                Return _host
            End Get
            Set
                If Not String.Equals(value, _host, StringComparison.Ordinal) Then
                    _host = value
                    OnPropertyChanged("Host")
                End If
            End Set
        End Property

        Public Property Port As String
            Get
                Return _port
            End Get
            Set
                ' Port is kept as text and not checked to be numeric. Save puts it into the
                ' address exactly as typed.
                If Not String.Equals(value, _port, StringComparison.Ordinal) Then
                    _port = value
                    OnPropertyChanged("Port")
                End If
            End Set
        End Property

        Public Sub Save()
            Try
                ' Sent only when the count differs from the loaded value. A failure here is
                ' reported, but the remaining settings are still saved.
                If (_retryCount <> _originalRetryCount) Then _manager.SetTransferRetryCount(_retryCount)
            Catch ex As CommunicationException
                MessageBox.Show("Transfer retry count could not be updated. Other settings are saved.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End Try

            ' These four values are copied whether or not the retry count update above succeeded.
            _settings.AllowMultipleExpanded = _allowMultipleExpanded
            ' Reads through the property, whose getter returns _customerID.
            _settings.CustomerID = CustomerID
            _settings.WebUrlCE = _webUrlCE
            _settings.WebDirectory = _webDirectory

            Dim updatedBaseAddress = If(String.IsNullOrEmpty(_host) OrElse String.IsNullOrEmpty(_port), _settings.ServiceBaseAddress, Regex.Replace(_settings.ServiceBaseAddress, "://[^/]+/", String.Format(CultureInfo.InvariantCulture, "://{0}:{1}/", _host, _port)))
            ' The restart notice appears only when the address text actually changed. This
            ' comparison is ordinal and case-sensitive.
            If Not String.Equals(_settings.ServiceBaseAddress, updatedBaseAddress) Then
                ' The message is shown after the new address is stored, so it appears only once
                ' the change has been kept.
                _settings.ServiceBaseAddress = updatedBaseAddress
                MessageBox.Show("Some modified settings will not take effect until the application is restarted.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End Sub

    End Class
End Namespace
