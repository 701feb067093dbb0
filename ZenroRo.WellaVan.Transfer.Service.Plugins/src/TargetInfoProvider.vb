' Base for target info providers that keep target details as objects of type T. Each public method
' of the untyped ITargetInfoProvider interface checks and casts its arguments to T, then hands
' them to a protected Specific method that a subclass implements. Discover and CreateQueuePort are
' left wholly to subclasses. Null arguments throw ArgumentNullException, and wrong types throw an
' ArgumentException built from a resource message and an operation word. InfoMatches is the
' exception: it answers False instead of throwing.
Imports ZenroRo.WellaVan.Transfer.Core
Imports System.Globalization

Public MustInherit Class TargetInfoProvider(Of T As Class)
    Implements ITargetInfoProvider

    Public MustOverride Function Discover(parameters As TargetDiscoveryParameters, requestTransmission As Func(Of String, ITargetInfoProvider, IObservable(Of Object)), transmissionCompleted As Action(Of IObservable(Of Object))) As IProgressObservable(Of String, Target) Implements ITargetInfoProvider.Discover

    Public Sub Update(currentInfo As Object, newInfo As Object) Implements ITargetInfoProvider.Update
        If currentInfo Is Nothing Then Throw New ArgumentNullException("currentInfo")
        If newInfo Is Nothing Then Throw New ArgumentNullException("newInfo")
        ' Both arguments must be T, and UpdateSpecific runs only after both casts succeed.
        Dim currentInfoParsed = TryCast(currentInfo, T)
        If currentInfoParsed Is Nothing Then Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.WrongInfoTypeMessage, "update"), "currentInfo")
        Dim newInfoParsed = TryCast(newInfo, T)
        If newInfoParsed Is Nothing Then Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.WrongInfoTypeMessage, "update"), "newInfo")
        UpdateSpecific(currentInfoParsed, newInfoParsed)
    End Sub

    Protected MustOverride Sub UpdateSpecific(currentInfo As T, newInfo As T)

    Public Function IsValid(info As Object) As Boolean Implements ITargetInfoProvider.IsValid
        If info Is Nothing Then Throw New ArgumentNullException("info")
        Dim infoParsed = TryCast(info, T)
        If infoParsed Is Nothing Then Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.WrongInfoTypeMessage, "validate"), "info")
        Return IsValidSpecific(infoParsed)
    End Function

    Protected MustOverride Function IsValidSpecific(info As T) As Boolean

    Public Function InfoMatches(existingInfo As Object, newInfo As Object) As Boolean Implements ITargetInfoProvider.InfoMatches
        ' Never throws. Two Nothing values match, and Nothing against a value does not. Any value
        ' that is not a T makes the result False. Example: existingInfo Nothing and newInfo
        ' Nothing gives True; existingInfo a T and newInfo a String gives False.
        If existingInfo Is Nothing Then
            Return newInfo Is Nothing
        Else
            Dim existingInfoParsed = TryCast(existingInfo, T)
            Dim newInfoParsed = TryCast(newInfo, T)
            If existingInfoParsed Is Nothing OrElse newInfoParsed Is Nothing Then
                Return False
            Else
                Return InfoMatchesSpecific(existingInfoParsed, newInfoParsed)
            End If
        End If
    End Function

    Protected MustOverride Function InfoMatchesSpecific(existingInfo As T, newInfo As T) As Boolean

    Public Function GetQueueName(info As Object) As String Implements ITargetInfoProvider.GetQueueName
        ' Unlike InfoMatches, a null or wrongly typed info throws here instead of producing a
        ' default answer.
        If info Is Nothing Then Throw New ArgumentNullException("info")
        Dim infoParsed = TryCast(info, T)
        If infoParsed Is Nothing Then Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.WrongInfoTypeMessage, "validate"), "info")
        Return GetQueueNameSpecific(infoParsed)
    End Function

    Protected MustOverride Function GetQueueNameSpecific(info As T) As String

    Public MustOverride Function CreateQueuePort(queueName As String) As ConfiguredPort Implements ITargetInfoProvider.CreateQueuePort
End Class
