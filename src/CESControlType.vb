''' <summary>
''' Kinds of toolbar or menu controls, numbered consecutively from 0 to 26, so every member has its
''' own value.
''' </summary>
Public Enum CESControlType
''' <summary>
''' Value 0 is also the default of an unset variable of this enum, so such a variable reads as
''' CESControlCustom.
''' </summary>
CESControlCustom = 0
CESControlButton = 1
CESControlEdit = 2
CESControlDropdown = 3
CESControlComboBox = 4
CESControlButtonDropdown = 5
CESControlSplitDropdown = 6
CESControlOCXDropdown = 7
CESControlGenericDropdown = 8
CESControlGraphicDropdown = 9
CESControlPopup = 10
CESControlGraphicPopup = 11
CESControlButtonPopup = 12
CESControlSplitButtonPopup = 13
CESControlSplitButtonMRUPopup = 14
CESControlLabel = 15
CESControlExpandingGrid = 16
CESControlSplitExpandingGrid = 17
CESControlGrid = 18
CESControlGauge = 19
CESControlGraphicCombo = 20
CESControlPane = 21
CESControlActiveX = 22
CESControlSpinner = 23
CESControlLabelEx = 24
CESControlWorkPane = 25
CESControlAutoCompleteCombo = 26
End Enum
