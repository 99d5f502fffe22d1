''' <summary>
''' Format condition kinds; numbering skips 7, 14 and 15, so a minimum/maximum check alone cannot
''' validate a value.
''' </summary>
Public Enum CESFormatConditionType
CESCellValue = 1
CESExpression = 2
CESColorScale = 3
CESDatabar = 4
CESTop10 = 5
CESIconSets = 6
CESUniqueValues = 8
CESTextString = 9
CESBlanksCondition = 10
CESTimePeriod = 11
CESAboveAverageCondition = 12
CESNoBlanksCondition = 13
CESErrorsCondition = 16
CESNoErrorsCondition = 17
End Enum
