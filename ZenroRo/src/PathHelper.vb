Imports System.Reflection

''' <summary>
''' Places and names the programs share.
''' </summary>
Public NotInheritable Class PathHelper

    Private Sub New()
    End Sub

    ''' <summary>The folder of the running program.</summary>
    Public Shared ReadOnly Property ApplicationDirectory As String
        Get
            Return AppDomain.CurrentDomain.BaseDirectory
        End Get
    End Property

    ''' <summary>The running program's product name.</summary>
    Public Shared ReadOnly Property MessageBoxTitle As String
        Get
            Dim entry = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly())
            Dim product = entry.GetCustomAttribute(Of AssemblyProductAttribute)()
            Return If(product Is Nothing, entry.GetName().Name, product.Product)
        End Get
    End Property
End Class
