''' <summary>
''' Selects which edge or diagonal of a cell range a border targets, numbered 5 to 12.
''' </summary>
Public Enum CESBordersIndex
    CESDiagonalDown = 5
    CESDiagonalUp = 6
    CESEdgeLeft = 7
    CESEdgeTop = 8
    CESEdgeBottom = 9
    CESEdgeRight = 10
    CESInsideVertical = 11
    CESInsideHorizontal = 12
End Enum
