''' <summary>
''' Kinds of cell data-validation rules, numbered 0 to 7 with no gaps.
''' </summary>
Public Enum CESDVType
    CESValidateInputOnly = 0
    CESValidateWholeNumber = 1
    CESValidateDecimal = 2
    CESValidateList = 3
    CESValidateDate = 4
    CESValidateTime = 5
    CESValidateTextLength = 6
    CESValidateCustom = 7
End Enum
