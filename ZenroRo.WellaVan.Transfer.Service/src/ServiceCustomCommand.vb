''' <summary>
''' Custom service command codes; DeleteAppData uses the value &amp;H80, which is 128.
''' </summary>
Friend Enum ServiceCustomCommand
    DeleteAppData = &H80
End Enum
