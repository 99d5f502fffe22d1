''' <summary>
''' Values equal the Excel line styles noted beside each, negatives included.
''' </summary>
Public Enum CESLineStyle
CESLineStyleNone = -4142 ' xlLineStyleNone,
CESDouble = -4119 ' xlDouble
CESDot = -4118 ' xlDot
CESDash = -4115 ' xlDash
CESContinuous = 1 ' xlContinuous
CESDashDot = 4 ' xlDashDot
CESDashDotDot = 5 ' xlDashDotDot
CESSlantDashDot = 13 ' xlSlantDashDot
End Enum
