''' <summary>
''' How GridViewColumnSizer sizes the columns of a ListView.
''' </summary>
Public Enum GridViewSizeMode
    ''' <summary>Columns keep their own widths.</summary>
    Normal
    ''' <summary>Columns without a width share the space the others leave.</summary>
    Stretch
    ''' <summary>Columns take their ProportionalSize share of the width.</summary>
    Proportional
End Enum
