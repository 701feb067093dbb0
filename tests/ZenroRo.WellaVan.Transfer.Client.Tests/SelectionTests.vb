Imports System.Collections
Imports Xunit
Imports ZenroRo.WellaVan.Transfer.Client
Imports ZenroRo.WellaVan.Transfer.Client.Model
Imports ZenroRo.WellaVan.Transfer.Core

''' <summary>The rules behind the task wizard's display choice and the status lists' order.</summary>
Public Class SelectionTests

    <Fact>
    Public Sub TargetChangesAddWhatIsTickedAndRemoveWhatIsNot()
        Dim a As New Target("Serial", "COM1", Guid.NewGuid()), b As New Target("Serial", "COM1", Guid.NewGuid())
        Dim group As New TargetGroup({a, b})
        Dim selector As New TargetGroupSelector(group)
        Dim stored = {a.Id}

        selector.Selected = True
        Dim changes As New TargetChanges(stored, {selector})
        Assert.Equal({group.Id, b.Id}, changes.Added)
        Assert.Empty(changes.Removed)

        selector.Selected = False
        changes = New TargetChanges(stored, {selector})
        Assert.Empty(changes.Added)
        Assert.Equal({a.Id}, changes.Removed)
    End Sub

    <Fact>
    Public Sub GroupsSortByNameIgnoringCaseWithTheUnnamedGroupLast()
        Dim names As New ArrayList({"b", "", "A", Nothing, "c"})
        names.Sort(New PropertyComparer(Of String, String)(Function(s) s, New EmptyLastStringComparer(StringComparer.OrdinalIgnoreCase)))
        Assert.Equal(New Object() {"A", "b", "c"}, names.GetRange(0, 3).ToArray())
        Assert.True(String.IsNullOrEmpty(CStr(names(3))) AndAlso String.IsNullOrEmpty(CStr(names(4))))
    End Sub
End Class
