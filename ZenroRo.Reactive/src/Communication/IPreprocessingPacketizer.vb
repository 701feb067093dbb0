Imports System.Reactive

Namespace Communication

    ''' <summary>Provides methods to detect packets in a data stream after a preprocessing step.</summary>
    Public Interface IPreprocessingPacketizer
        Inherits IPacketizer

        ''' <summary>Preprocesses the source stream.</summary>
        ''' <param name="source">The source stream of bytes.</param>
        ''' <returns>The preprocessed stream.</returns>
        Function Preprocess(source As IObservable(Of Byte)) As IObservable(Of Either(Of Byte, Unit))

    End Interface

End Namespace
