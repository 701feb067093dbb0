Imports ZenroRo.WellaVan.Transfer.Core
Imports System.Globalization

''' <summary>
''' Task plugins work on info objects typed as Object. This base class creates a new T for each
''' task and checks that each info is a T before calling the typed override.
''' </summary>
Public MustInherit Class TaskInfoProvider(Of T As {Class, New})
    Implements ITaskInfoProvider

    Public Overridable Function Create() As Object Implements ITaskInfoProvider.Create
        Return New T()
    End Function

    ''' <summary>
    ''' Null is checked before type, as in TargetInfoProvider.
    ''' </summary>
    Public Sub Update(currentInfo As Object, newInfo As Object) Implements ITaskInfoProvider.Update
        If currentInfo Is Nothing Then Throw New ArgumentNullException("currentInfo")
        If newInfo Is Nothing Then Throw New ArgumentNullException("newInfo")
        Dim currentInfoParsed = TryCast(currentInfo, T)
        If currentInfoParsed Is Nothing Then Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.WrongInfoTypeMessage, "update"), "currentInfo")
        Dim newInfoParsed = TryCast(newInfo, T)
        If newInfoParsed Is Nothing Then Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, My.Resources.WrongInfoTypeMessage, "update"), "newInfo")
        UpdateSpecific(currentInfoParsed, newInfoParsed)
    End Sub

    Protected MustOverride Sub UpdateSpecific(currentInfo As T, newInfo As T)
End Class
