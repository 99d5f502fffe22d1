''' <summary>
''' [No] is -1, so the default value 0 selects ByLockChange rather than no prompt.
''' </summary>
Public Enum CESEnum_SetPromptStyleType
    [No] = -1
    ByLockChange = 0
    Always = 1
End Enum
