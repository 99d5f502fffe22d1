''' <summary>
''' Two-way choice in which kIsSyn is 0, the enum's default value.
''' </summary>
Public Enum CESEnum_SYNORNOT
    kIsSyn = 0
    kIsAsyn = 1
End Enum
