''' <summary>
''' System field positions numbered 0 to 6 with no gaps.
''' </summary>
Public Enum CESEnum_SysFld
    SysRcId = 0
    SysWiId = 1
    SysRn = 2
    SysCn = 3
    SysRc1 = 4
    SysChanged = 5
    SysRtId = 6
End Enum
