''' <summary>
''' Input-method modes numbered 0 to 10; CESIMEModeNoControl, value 0, is also the default.
''' </summary>
Public Enum CESIMEMode
CESIMEModeNoControl = 0
CESIMEModeOn = 1
CESIMEModeOff = 2
CESIMEModeDisable = 3
CESIMEModeHiragana = 4
CESIMEModeKatakana = 5
CESIMEModeKatakanaHalf = 6
CESIMEModeAlphaFull = 7
CESIMEModeAlpha = 8
CESIMEModeHangulFull = 9
CESIMEModeHangul = 10
End Enum
