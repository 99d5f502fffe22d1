''' <summary>
''' Comparison operators for format conditions, numbered 1 to 8; the value 0 matches none.
''' </summary>
Public Enum CESFormatConditionOperator
CESBetween = 1
CESNotBetween = 2
CESEqual = 3
CESNotEqual = 4
CESGreater = 5
CESLess = 6
CESGreaterEqual = 7
CESLessEqual = 8
End Enum
