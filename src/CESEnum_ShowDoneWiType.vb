''' <summary>
''' Three display choices; the default value 0 is CesShowDoneWiAll.
''' </summary>
Public Enum CESEnum_ShowDoneWiType
    CesShowDoneWiAll = 0
    CesShowDoneWiNo = 1
    CesShowDoneWiFilter = 2
End Enum
