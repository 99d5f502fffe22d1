''' <summary>
''' Border thickness levels, using fixed integers; CESMedium's negative value must stay as written.
''' </summary>
Public Enum CESBorderWeight
    CESMedium = -4138
    CESHairline = 1
    CESThin = 2
    CESThick = 4
End Enum
