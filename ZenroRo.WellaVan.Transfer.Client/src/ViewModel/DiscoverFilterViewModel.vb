Imports System.Windows.Controls
Imports ZenroRo.UI.Configuration
Imports ZenroRo.WellaVan.Transfer.Client.Plugins
Imports ZenroRo.WellaVan.Transfer.Core

Namespace ViewModel
    ''' <summary>
    ''' Holds the discovery filter control of each target type to discover, labelled with the type;
    ''' the discovery parameters are read from the filters once the window is confirmed.
    ''' </summary>
    Friend NotInheritable Class DiscoverFilterViewModel
        Inherits ViewModelBase

        Private ReadOnly _configurators As IDictionary(Of String, ITargetInfoConfigurator)
        Private ReadOnly _controls As New List(Of LabeledValue(Of Control))

        ''' <summary>All target types are discovered.</summary>
        Public Sub New(configurators As IDictionary(Of String, ITargetInfoConfigurator))
            MyBase.New(Nothing)
            If configurators Is Nothing Then Throw New ArgumentNullException(NameOf(configurators))
            _configurators = configurators
            For Each kv In configurators
                _controls.Add(New LabeledValue(Of Control)(kv.Key, kv.Value.CreateDiscoveryFilter()))
            Next
        End Sub

        ''' <summary>Only the given target type is discovered.</summary>
        Public Sub New(type As String, configurator As ITargetInfoConfigurator)
            Me.New(New Dictionary(Of String, ITargetInfoConfigurator) From {{type, configurator}})
        End Sub

        Public ReadOnly Property Controls As IList(Of LabeledValue(Of Control))
            Get
                Return _controls
            End Get
        End Property

        Public Function GetParameters() As IEnumerable(Of TargetDiscoveryParameters)
            Return _controls.Select(Function(c) _configurators(c.Label).GetDiscoveryParameters(c.Value))
        End Function
    End Class
End Namespace
