''' <summary>
''' The saved display state of one task in the main window; ClientSettings.xml keeps one per task
''' in display order.
''' </summary>
Friend NotInheritable Class TaskDisplay
   Private ReadOnly _id As Guid
   Private ReadOnly _showFull As Boolean
   Private ReadOnly _showInfo As Boolean

   Public Sub New(ByVal id As Guid, ByVal showFull As Boolean, ByVal showInfo As Boolean)
      _id = id
      _showFull = showFull
      _showInfo = showInfo
   End Sub

   Public ReadOnly Property Id() As Guid
      Get
         Return _id
      End Get
   End Property

   Public ReadOnly Property ShowFull() As Boolean
      Get
         Return _showFull
      End Get
   End Property

   Public ReadOnly Property ShowInfo() As Boolean
      Get
         Return _showInfo
      End Get
   End Property
End Class
