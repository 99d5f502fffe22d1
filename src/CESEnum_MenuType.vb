''' <summary>
''' No explicit values, so General is 0, which is also the default, and Popup is 1.
''' </summary>
Public Enum CESEnum_MenuType
    General
    Popup
End Enum
