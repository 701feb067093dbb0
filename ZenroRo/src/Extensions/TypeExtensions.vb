' Decides whether one type can stand in for another, splitting the check by whether the target is
' an interface. The class check accepts the same type or a strict subclass. Each public method
' rejects null arguments through CheckTypes.
Namespace Extensions
    Public Module TypeExtensions
        <Runtime.CompilerServices.Extension> _
        Public Function CanAssignTo(this As Type, targetType As Type) As Boolean
            CheckTypes(this, targetType)

            ' Routing on the kind of target keeps CanAssignTo from reaching the
            ' ArgumentOutOfRangeException that the specific methods throw for the wrong kind.
            If targetType.IsInterface Then
                Return this.CanAssignToInterface(targetType)
            Else
                Return this.CanAssignToClass(targetType)
            End If
        End Function

        <Runtime.CompilerServices.Extension> _
        Public Function CanAssignToClass(this As Type, targetType As Type) As Boolean
            CheckTypes(this, targetType)
            If targetType.IsInterface Then Throw New ArgumentOutOfRangeException("targetType", "Target type cannot be an interface type.")
            ' IsSubclassOf is false for the type itself, hence the separate identity test.
            ' Interfaces that the class implements play no part here.
            Return this Is targetType OrElse this.IsSubclassOf(targetType)
        End Function

        <Runtime.CompilerServices.Extension> _
        Public Function CanAssignToInterface(this As Type, targetType As Type) As Boolean
            CheckTypes(this, targetType)
            If Not targetType.IsInterface Then Throw New ArgumentOutOfRangeException("targetType", "Target type must be an interface type.")
            ' The interface is matched by identity, or by full name, which also lets an open generic
            ' definition such as IList`1 match any closed IList(Of T).
            Return this Is targetType OrElse Array.IndexOf(this.GetInterfaces(), targetType) >= 0 OrElse
                this.GetInterface(targetType.FullName) IsNot Nothing
        End Function

        Private Sub CheckTypes(this As Type, targetType As Type)
            If this Is Nothing Then Throw New ArgumentNullException("this")
            If targetType Is Nothing Then Throw New ArgumentNullException("targetType")
        End Sub
    End Module
End Namespace
