Public Enum CESTriState
''' <summary>
''' CESCTrue is 1; CESTrue, matching Office's TriStateTrue, is -1.
''' </summary>
CESCTrue = 1
CESFalse = 0
CESTriStateMixed = -2 ' TriStateMixed
CESTriStateToggle = -3 ' TriStateToggle
CESTrue = -1 ' TriStateTrue
End Enum
