' Marks a class as a MEF export of INotifier and exposes its NotificationType string as export
' metadata; it may appear once per class and is not inherited.
Imports System.ComponentModel.Composition

<MetadataAttribute, AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
Public NotInheritable Class NotifierAttribute : Inherits ExportAttribute
    Sub New(notificationType As String)
        MyBase.New(GetType(INotifier))
        If notificationType Is Nothing Then Throw New ArgumentNullException("notificationType")
        ' Nothing gets ArgumentNullException first; empty or whitespace-only text then gets
        ' ArgumentException.
        If String.IsNullOrWhiteSpace(notificationType) Then
            Throw New ArgumentException("Notification type cannot be blank.", "notificationType")
        End If
        _notificationType = notificationType
    End Sub

    Private ReadOnly _notificationType As String
    Public ReadOnly Property NotificationType As String
        Get
            Return Me._notificationType
        End Get
    End Property
End Class
