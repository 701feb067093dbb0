' Stand-in for the Extended WPF Toolkit's WatermarkTextBox (the toolkit is not to be had here):
' the text box of DateTimeUpDown, which the client's select-all handler tells apart by this type.
Imports System.Windows.Controls

Public Class WatermarkTextBox
    Inherits TextBox
End Class
