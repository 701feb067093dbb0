' Holds the client's settings as properties that raise PropertyChanged only when an assignment
' actually changes a value, and round-trips them through XML on a stream. Save writes every
' setting, plus one Task element per TaskDisplay entry, under a ClientSettings root. The shared
' Load builds a fresh instance from such a document, passing each string setting's constant from
' the Defaults region to ValueOrDefault. Because Load assigns through the property setters, loaded
' values that differ from the defaults raise PropertyChanged on the new instance before any caller
' can subscribe.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports ZenroRo.WellaVan.Transfer.Core

   ''' <summary>Encapsulates client settings.</summary>
Friend NotInheritable Class ApplicationSettings
   Implements System.ComponentModel.INotifyPropertyChanged

#Region "Defaults"

   ''' <summary>
   ''' These constants serve both as the initial field values below and as the fallback arguments
   ''' Load passes to ValueOrDefault.
   ''' </summary>
   Const DefaultBaseAddress As String = "net.tcp://localhost:9010/WellaVanTransfer"
   Const DefaultCustomerID As String = ""
   Const DefaultWebUrlCE As String = "https://transfer-service.example/plus/transfer_client/v1/CUSTID/collections/"
   Const DefaultWebDirectory As String = "c:\wellavan\transfer\webfiles"

#End Region   'Defaults

#Region "Variables"

   Private _allowMultipleExpanded As Boolean = True
   Private _webUrlCE As String = DefaultWebUrlCE
   Private _webDirectory As String = DefaultWebDirectory
   Private _customerID As String = DefaultCustomerID
   Private _serviceBaseAddress As String = DefaultBaseAddress

   ''' <summary>
   ''' The field is never reassigned, so callers of TasksDisplay all share this one collection;
   ''' adding or removing entries raises no PropertyChanged.
   ''' </summary>
   Private ReadOnly _tasksDisplay As New Collection(Of TaskDisplay)()

#End Region   'Variables

   ''' <summary>Initializes a new instance of the <see cref="ApplicationSettings"/> class.</summary>
   Public Sub New()
   End Sub

#Region "Properties"
   ''' <summary>Gets or sets whether multiple entries can be expanded at a time.</summary>
   Public Property AllowMultipleExpanded() As Boolean
      Get
         Return _allowMultipleExpanded
      End Get
      Set(ByVal value As Boolean)
         ' Comparing first means assigning the current value again raises no event, so a binding
         ' that writes back the same value does not trigger another notification.
         If value <> _allowMultipleExpanded Then
            _allowMultipleExpanded = value
            OnPropertyChanged("AllowMultipleExpanded")
         End If
      End Set
   End Property

   ''' <summary>Gets or sets the web URL.</summary>
   Public Property WebUrlCE() As String
      Get
         Return _webUrlCE
      End Get
      Set(ByVal value As String)
         ' The ordinal comparison treats a case-only edit, such as "C:\x" against "c:\x", as a
         ' change, and treats Nothing and "" as different values.
         If Not String.Equals(value, _webUrlCE, StringComparison.Ordinal) Then
            _webUrlCE = value
            OnPropertyChanged("WebUrlCE")
         End If
      End Set
   End Property

   ''' <summary>Gets or sets the web directory.</summary>
   Public Property WebDirectory() As String
      Get
         Return _webDirectory
      End Get
      Set(ByVal value As String)
         If Not String.Equals(value, _webDirectory, StringComparison.Ordinal) Then
            _webDirectory = value
            OnPropertyChanged("WebDirectory")
         End If
      End Set
   End Property

   ''' <summary>Gets or set the customer Id</summary>
   Public Property CustomerID() As String
      Get
         Return _customerID
      End Get
      Set(ByVal value As String)
         If Not String.Equals(value, _customerID, StringComparison.Ordinal) Then
            _customerID = value
            OnPropertyChanged("CustomerID")
         End If
      End Set
   End Property

   ''' <summary>Gets or sets the servers base address.</summary>
   Public Property ServiceBaseAddress() As String
      Get
         Return _serviceBaseAddress
      End Get
      Set(ByVal value As String)
         If Not String.Equals(value, _serviceBaseAddress, StringComparison.Ordinal) Then
            _serviceBaseAddress = value
            OnPropertyChanged("ServiceBaseAddress")
         End If
      End Set
   End Property

   ''' <summary>Gets the tasks display.</summary>
   ''' <value>The tasks display.</value>
   Public ReadOnly Property TasksDisplay() As Collection(Of TaskDisplay)
      Get
         ' The live collection is returned, not a copy, so edits made through it are what Save
         ' writes out.
         Return _tasksDisplay
      End Get
   End Property
#End Region  'Properties

#Region "Save/Load"
   ''' <summary>Saves the client settings to the specified stream.</summary>
   ''' <param name="stream">The stream.</param>
   Public Sub Save(ByVal stream As System.IO.Stream)
      Dim xml As New XElement(XName.Get("ClientSettings", ""))

      ' XElement writes a Boolean as "true" or "false", which Boolean.Parse in Load accepts.
      xml.Add(New XElement(XName.Get("AllowMultipleExpanded", ""), AllowMultipleExpanded))
      xml.Add(New XElement(XName.Get("ServiceBaseAddress", ""), ServiceBaseAddress))
      xml.Add(New XElement(XName.Get("CustomerID", ""), CustomerID))
      xml.Add(New XElement(XName.Get("WebUrlCE", ""), WebUrlCE))
      xml.Add(New XElement(XName.Get("WebDirectory", ""), WebDirectory))
      ' Each Task gets Id, ShowFull and ShowInfo children; an empty collection still writes an
      ' empty TasksDisplay element.
      xml.Add(New XElement(XName.Get("TasksDisplay", ""), _
         From t In _tasksDisplay Select New XElement(XName.Get("Task", ""), _
         New XElement(XName.Get("Id", ""), t.Id), _
         New XElement(XName.Get("ShowFull", ""), t.ShowFull), _
         New XElement(XName.Get("ShowInfo", ""), t.ShowInfo))))

      xml.Save(stream)
   End Sub

   ''' <summary>Loads client settings from the specified stream.</summary>
   ''' <param name="stream">The stream.</param>
   ''' <returns>The application settings.</returns>
   Public Shared Function Load(ByVal stream As Stream) As ApplicationSettings
      Dim result As New ApplicationSettings()
      Dim xml As XElement = XElement.Load(stream)

      ' Unlike the string settings, this element is required: if it is missing, Value on the empty
      ' sequence gives Nothing and Boolean.Parse throws, while text other than true or false
      ' throws FormatException.
      result.AllowMultipleExpanded = Boolean.Parse(xml.<AllowMultipleExpanded>.Value)
      result.ServiceBaseAddress = xml.Elements(XName.Get("ServiceBaseAddress", "")).ValueOrDefault(DefaultBaseAddress)
      result.CustomerID = xml.Elements(XName.Get("CustomerID", "")).ValueOrDefault(DefaultCustomerID)
      result.WebUrlCE = xml.Elements(XName.Get("WebUrlCE", "")).ValueOrDefault(DefaultWebUrlCE)
      result.WebDirectory = xml.Elements(XName.Get("WebDirectory", "")).ValueOrDefault(DefaultWebDirectory)
      ' A document without TasksDisplay leaves the new instance's collection empty rather than
      ' failing.
      Dim tasksDisplayXml As XElement = xml.Elements(XName.Get("TasksDisplay", "")).FirstOrDefault()
      If tasksDisplayXml IsNot Nothing Then
         For Each t As XElement In tasksDisplayXml.Elements(XName.Get("Task", ""))
            ' Every Task must carry all three children with parseable text; one missing or
            ' malformed child throws and aborts the whole Load. Duplicate Ids are all added in
            ' document order.
            result._tasksDisplay.Add(New TaskDisplay(Guid.Parse(t.<Id>.Value), _
               Boolean.Parse(t.<ShowFull>.Value), _
               Boolean.Parse(t.<ShowInfo>.Value)))
         Next
      End If

      Return result
   End Function
#End Region  'Save/Load

#Region "INotifyPropertyChanged Members"

   ''' <summary>Occurs when a property value changes.</summary>
   Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

   ''' <summary>Called when a property changes.</summary>
   ''' <param name="propertyName">The name of the property that changed.</param>
   Private Sub OnPropertyChanged(ByVal propertyName As String)
      ' Raised on the thread that called the setter; with no subscribers RaiseEvent does nothing.
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
   End Sub

#End Region  'INotifyPropertyChanged Members

End Class
