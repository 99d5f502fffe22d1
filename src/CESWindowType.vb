''' <summary>
''' Values are fixed and gapped (1, 3, 4, 5, -4129); add new members with explicit numbers.
''' </summary>
Public Enum CESWindowType
CESWorkbook = 1 ' PrimaryWindow
CESClipboard = 3 ' WindowType.xlInternationalMacro
CESChartInPlace = 4 ' WindowType.xlChartAsWindow
CESChartAsWindow = 5 ' WindowType.xlChartInPlace
CESInfo = -4129 ' PaneType.xlNote
End Enum
