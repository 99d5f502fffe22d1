''' <summary>
''' Values follow Excel's XlAxisType as noted per member; keep them unchanged for casting.
''' </summary>
Public Enum CESAxisType
CESCategory = 1 ' xlCategory
CESValue = 2 ' xlValue
CESSeriesAxis = 3 ' xlSeriesAxis
End Enum
