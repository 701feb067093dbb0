Imports System.Windows
Imports System.Windows.Media

Namespace View
''' <summary>
''' Shows the program's image and description.
''' </summary>
Partial Friend Class AboutWindow
    Inherits Window

    Public Shared ReadOnly DescriptionProperty As DependencyProperty = DependencyProperty.Register("Description", GetType(String), GetType(AboutWindow), New FrameworkPropertyMetadata(Nothing))
    Public Shared ReadOnly ImageProperty As DependencyProperty = DependencyProperty.Register("Image", GetType(ImageSource), GetType(AboutWindow), New FrameworkPropertyMetadata(Nothing))

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property Description As String
        Get
            Return CStr(GetValue(DescriptionProperty))
        End Get
        Set(value As String)
            SetValue(DescriptionProperty, value)
        End Set
    End Property

    Public Property Image As ImageSource
        Get
            Return DirectCast(GetValue(ImageProperty), ImageSource)
        End Get
        Set(value As ImageSource)
            SetValue(ImageProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Whether the window offers its own copy of the logs; the client copies its logs from the
    ''' settings window and turns this off, and this window offers none.
    ''' </summary>
    Public Property ShowDefaultCopyLogs As Boolean
End Class
End Namespace
