''' <summary>
''' Consecutive positions from 0: kR1, kC1, kR2, kC2, then kLocked at 4.
''' </summary>
Public Enum CESEnum_RANGE_PROP
    kR1 = 0
    kC1 = 1
    kR2 = 2
    kC2 = 3
    kLocked = 4

End Enum
