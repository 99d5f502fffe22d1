''' <summary>
''' Border line styles numbered as Excel's own constants, plus a zero member.
''' </summary>
Public Enum XlLineStyle
    xlContinuous = 1
    xlDash = -4115
    xlDashDot = 4
    xlDashDotDot = 5
    xlDot = -4118
    xlDouble = -4119
    xlLineStyleNone = -4142
    xlSlantDashDot = 13
    none = 0
End Enum
