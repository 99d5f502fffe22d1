''' <summary>
''' Four time formats numbered 0 to 3; the default value 0 is DateOrTime.
''' </summary>
Public Enum CESEnum_TimeFmt
    DateOrTime = 0
    PureDate = 1
    PureTime = 2
    DateTime = 3
End Enum
