''' <summary>
''' Values run 0 to 6 with no gaps; 4 (floating) and 6 (menu bar) carry no description of their own.
''' </summary>
Public Enum CESBarPosition

    ''' <summary>
    ''' 从左边出现
    ''' </summary>
    ''' <remarks></remarks>
    CESBarLeft = 0
    ''' <summary>
    ''' 从顶部出现
    ''' </summary>
    ''' <remarks></remarks>
    CESBarTop = 1
    ''' <summary>
    ''' 从右边出现
    ''' </summary>
    ''' <remarks></remarks>
    CESBarRight = 2
    ''' <summary>
    ''' 从底部出现
    ''' </summary>
    ''' <remarks></remarks>
    CESBarBottom = 3
    CESBarFloating = 4

    ''' <summary>
    ''' 以窗口的方式显示
    ''' </summary>
    ''' <remarks></remarks>
    CESBarPopup = 5
    CESBarMenuBar = 6
End Enum
