''' <summary>
''' Carries a row and column pair as the data of an EventArgs-based event; the constructor sets both
''' once and the read-only properties expose them unchanged.
''' </summary>
Public Class DotChangedEventArgs
   Inherits EventArgs
   Public Sub New(ByVal row As Integer, ByVal column As Integer)
      _row = row
      _column = column
   End Sub

   Private _row As Integer
   Public ReadOnly Property Row() As Integer
      Get
         Return _row
      End Get
   End Property
   Private _column As Integer
   Public ReadOnly Property Column() As Integer
      Get
         Return _column
      End Get
   End Property
End Class
