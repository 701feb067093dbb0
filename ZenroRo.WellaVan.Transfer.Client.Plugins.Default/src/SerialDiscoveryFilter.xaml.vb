Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Picks the service's serial ports to search; the selected ports make the discovery parameters.
''' </summary>
Partial Public Class SerialDiscoveryFilter
    Inherits UserControl

    Public Shared ReadOnly AvailablePortsProperty As DependencyProperty =
        DependencyProperty.Register("AvailablePorts", GetType(IEnumerable(Of SerialPortInfo)), GetType(SerialDiscoveryFilter), New FrameworkPropertyMetadata(Nothing))

    Public Shared ReadOnly FastSearchProperty As DependencyProperty =
        DependencyProperty.Register("FastSearch", GetType(Boolean), GetType(SerialDiscoveryFilter), New FrameworkPropertyMetadata(True))

    Public Sub New(ports As IEnumerable(Of SerialPortInfo))
        InitializeComponent()

        AvailablePorts = ports.OrderBy(Function(p) p.Port).ToList()
    End Sub

    Public Property AvailablePorts As IEnumerable(Of SerialPortInfo)
        Get
            Return GetValue(AvailablePortsProperty)
        End Get
        Set(value As IEnumerable(Of SerialPortInfo))
            SetValue(AvailablePortsProperty, value)
        End Set
    End Property

    Public Property FastSearch As Boolean
        Get
            Return CBool(GetValue(FastSearchProperty))
        End Get
        Set(value As Boolean)
            SetValue(FastSearchProperty, value)
        End Set
    End Property

    Public Function GetParameters() As SerialDiscoveryParameters
        Return New SerialDiscoveryParameters(lstPorts.SelectedItems.OfType(Of SerialPortInfo).Select(Function(p) p.Port)) With {.FastSearch = FastSearch}
    End Function
End Class
