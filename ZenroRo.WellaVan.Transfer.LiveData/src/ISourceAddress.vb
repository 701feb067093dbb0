' Describes a configurable data source that raises change notifications and exposes its update
' interval, customer id, name, input addresses, transform names and extra named variables.
Imports System.ComponentModel

Public Interface ISourceAddress
    Inherits INotifyPropertyChanged

    Property UpdateFrequency As TimeSpan

    Property CustomerId As String

    ReadOnly Property Name As String

    ReadOnly Property Inputs As IEnumerable(Of String)

    ReadOnly Property Transforms As IEnumerable(Of String)

    ReadOnly Property AdditionalVariables As IEnumerable(Of Tuple(Of String, Object))

End Interface
