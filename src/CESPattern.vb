''' <summary>
''' Only one fill pattern is defined, with the fixed value 14.
''' </summary>
Public Enum CESPattern
CESPatternLightUp = 14 ' xlPatternLightUp
End Enum
