''' <summary>
''' Starts at 1, so the CType(0, ...) default used in IExcelAddinBridge names no member.
''' </summary>
Public Enum CESEnum_TabStyle
    simple = 1
    byRow = 2
    byCol = 3
    cross = 4
End Enum
