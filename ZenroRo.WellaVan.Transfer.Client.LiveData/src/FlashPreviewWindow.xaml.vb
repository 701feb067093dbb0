Imports System.Windows

''' <summary>
''' Shows one movie of the collection with the display data of the running task.
''' </summary>
Friend Class FlashPreviewWindow

    Public Shared ReadOnly VariableDataProperty As DependencyProperty = DependencyProperty.Register("VariableData", GetType(String), GetType(FlashPreviewWindow), New FrameworkPropertyMetadata(String.Empty))

    Private ReadOnly _flashFile As FlashFile

    Public Sub New(flashFile As FlashFile)
        If flashFile Is Nothing Then
            Throw New ArgumentNullException("flashFile")
        End If
        _flashFile = flashFile
        InitializeComponent()
    End Sub

    Public ReadOnly Property FlashFile As FlashFile
        Get
            Return _flashFile
        End Get
    End Property

    Public Property VariableData As String
        Get
            Return CType(GetValue(VariableDataProperty), String)
        End Get
        Set(value As String)
            SetValue(VariableDataProperty, value)
        End Set
    End Property

    Protected Overrides Sub OnClosed(e As EventArgs)
        MyBase.OnClosed(e)
        viewer.Dispose()
    End Sub

End Class
