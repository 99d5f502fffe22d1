' Stands in for the enumerations of Excel's and Office's object models (Microsoft.Office.Interop.Excel,
' Microsoft.Office.Core, Microsoft.Vbe.Interop, Extensibility), with Excel's own values.

Namespace Microsoft.Office.Interop.Excel
    Public Enum Constants
        xlAutomatic = -4105 : xlBottom = -4107 : xlCenter = -4108 : xlCustom = -4114 : xlLeft = -4131
        xlRight = -4152 : xlTop = -4160 : xlNone = -4142 : xlGeneral = 1 : xlHorizontal = -4128 : xlContext = -5002
    End Enum
    Public Enum XlBordersIndex
        xlDiagonalDown = 5 : xlDiagonalUp = 6 : xlEdgeLeft = 7 : xlEdgeTop = 8 : xlEdgeBottom = 9
        xlEdgeRight = 10 : xlInsideVertical = 11 : xlInsideHorizontal = 12
    End Enum
    Public Enum XlCalculation
        xlCalculationAutomatic = -4105 : xlCalculationManual = -4135 : xlCalculationSemiautomatic = 2
    End Enum
    Public Enum XlCellType
        xlCellTypeAllValidation = -4174 : xlCellTypeBlanks = 4 : xlCellTypeConstants = 2
        xlCellTypeFormulas = -4123 : xlCellTypeLastCell = 11 : xlCellTypeVisible = 12
    End Enum
    Public Enum XlDirection
        xlDown = -4121 : xlToLeft = -4159 : xlToRight = -4161 : xlUp = -4162
    End Enum
    Public Enum XlFormControl
        xlButtonControl = 0 : xlCheckBox = 1 : xlDropDown = 2 : xlGroupBox = 4 : xlLabel = 5 : xlOptionButton = 7
    End Enum
    Public Enum XlPaperSize
        ''' <summary>
        ''' Only three paper sizes are defined here; Excel's XlPaperSize has many more.
        ''' </summary>
        xlPaperLetter = 1 : xlPaperA3 = 8 : xlPaperA4 = 9
    End Enum
    Public Enum XlChartType
        xl3DArea = -4098 : xl3DAreaStacked = 78 : xl3DAreaStacked100 = 79 : xl3DBarClustered = 60
        xl3DBarStacked = 61 : xl3DBarStacked100 = 62 : xl3DColumn = -4100 : xl3DColumnClustered = 54
        xl3DColumnStacked = 55 : xl3DColumnStacked100 = 56 : xl3DLine = -4101 : xl3DPie = -4102
        xl3DPieExploded = 70 : xlArea = 1 : xlAreaStacked = 76 : xlAreaStacked100 = 77 : xlBarClustered = 57
        xlBarOfPie = 71 : xlBarStacked = 58 : xlBarStacked100 = 59 : xlBubble = 15 : xlBubble3DEffect = 87
        xlColumnClustered = 51 : xlColumnStacked = 52 : xlColumnStacked100 = 53 : xlDoughnut = -4120
        xlDoughnutExploded = 80 : xlLine = 4 : xlLineMarkers = 65 : xlLineMarkersStacked = 66
        xlLineMarkersStacked100 = 67 : xlLineStacked = 63 : xlLineStacked100 = 64 : xlPie = 5
        xlPieExploded = 69 : xlPieOfPie = 68 : xlRadar = -4151 : xlRadarFilled = 82 : xlRadarMarkers = 81
        xlStockHLC = 88 : xlStockOHLC = 89 : xlStockVHLC = 90 : xlStockVOHLC = 91 : xlSurface = 83
        xlSurfaceTopView = 85 : xlSurfaceTopViewWireframe = 86 : xlSurfaceWireframe = 84 : xlXYScatter = -4169
        xlXYScatterLines = 74 : xlXYScatterLinesNoMarkers = 75 : xlXYScatterSmooth = 72 : xlXYScatterSmoothNoMarkers = 73
    End Enum
    Public Enum XlReferenceStyle
        xlA1 = 1 : xlR1C1 = -4150
    End Enum
    Public Enum XlSheetVisibility
        xlSheetVisible = -1 : xlSheetHidden = 0 : xlSheetVeryHidden = 2
    End Enum
    Public Enum XlSearchOrder
        xlByRows = 1 : xlByColumns = 2
    End Enum
    Public Enum XlSearchDirection
        xlNext = 1 : xlPrevious = 2
    End Enum
    Public Enum XlLegendPosition
        xlLegendPositionBottom = -4107 : xlLegendPositionLeft = -4131 : xlLegendPositionRight = -4152 : xlLegendPositionTop = -4160
    End Enum
    Public Enum XlFormatConditionOperator
        xlBetween = 1 : xlNotBetween = 2 : xlEqual = 3 : xlNotEqual = 4 : xlGreater = 5 : xlLess = 6 : xlGreaterEqual = 7 : xlLessEqual = 8
    End Enum
    Public Enum XlFormatConditionType
        xlCellValue = 1 : xlExpression = 2
    End Enum
    Public Enum XlDVType
        xlValidateInputOnly = 0 : xlValidateWholeNumber = 1 : xlValidateDecimal = 2 : xlValidateList = 3
        xlValidateDate = 4 : xlValidateTime = 5 : xlValidateTextLength = 6 : xlValidateCustom = 7
    End Enum
    Public Enum XlDVAlertStyle
        xlValidAlertStop = 1 : xlValidAlertWarning = 2 : xlValidAlertInformation = 3
    End Enum
    Public Enum XlAxisGroup
        xlPrimary = 1 : xlSecondary = 2
    End Enum
    Public Enum XlAxisCrosses
        xlAxisCrossesAutomatic = -4105 : xlAxisCrossesCustom = -4114
    End Enum
    Public Enum XlIMEMode
        ''' <summary>
        ''' Only the no-control mode is defined here; Excel's XlIMEMode also has modes that turn the
        ''' input method on or off.
        ''' </summary>
        xlIMEModeNoControl = 0
    End Enum
    Public Enum XlPasteType
        xlPasteAll = -4104 : xlPasteFormats = -4122 : xlPasteFormulas = -4123 : xlPasteValues = -4163
    End Enum
    Public Enum XlPasteSpecialOperation
        ''' <summary>
        ''' Only the no-operation value is defined here; Excel's XlPasteSpecialOperation also has
        ''' add, subtract, multiply and divide.
        ''' </summary>
        xlPasteSpecialOperationNone = -4142
    End Enum
    Public Enum XlLookAt
        xlWhole = 1 : xlPart = 2
    End Enum
    Public Enum XlFindLookIn
        xlFormulas = -4123 : xlValues = -4163
    End Enum
    Public Enum XlWindowType
        xlWorkbook = 1
    End Enum
    Public Enum XlUnderlineStyle
        xlUnderlineStyleNone = -4142 : xlUnderlineStyleSingle = 2
    End Enum
    Public Enum XlPattern
        xlPatternNone = -4142 : xlPatternSolid = 1
    End Enum
    Public Enum XlLineStyle
        xlContinuous = 1 : xlLineStyleNone = -4142
    End Enum
    Public Enum XlFilterAction
        xlFilterInPlace = 1 : xlFilterCopy = 2
    End Enum
    Public Enum XlApplicationInternational
        xlGeneralFormatName = 26
    End Enum
    Public Enum XlCopyPictureFormat
        xlBitmap = 2 : xlPicture = -4147
    End Enum
    Public Enum XlCutCopyMode
        xlCopy = 1 : xlCut = 2
    End Enum
    Public Enum XlEnableSelection
        xlNoRestrictions = 0 : xlUnlockedCells = 1 : xlNoSelection = -4142
    End Enum
    Public Enum XlFileFormat
        xlExcel12 = 50 : xlOpenXMLWorkbook = 51 : xlOpenXMLWorkbookMacroEnabled = 52 : xlExcel8 = 56
    End Enum
    Public Enum XlPictureAppearance
        xlScreen = 1 : xlPrinter = 2
    End Enum
    Public Enum XlSaveAsAccessMode
        xlNoChange = 1 : xlShared = 2 : xlExclusive = 3
    End Enum
End Namespace

Namespace Microsoft.Office.Core
    Public Enum MsoShapeType
        msoAutoShape = 1 : msoChart = 3 : msoComment = 4 : msoFormControl = 8 : msoLine = 9
        msoLinkedPicture = 11 : msoOLEControlObject = 12 : msoPicture = 13
    End Enum
    Public Enum MsoTriState
        ''' <summary>
        ''' Only msoTrue and msoFalse are defined here; Office's MsoTriState also has msoCTrue,
        ''' msoTriStateMixed and msoTriStateToggle, so a mixed state cannot be expressed with this
        ''' enum.
        ''' </summary>
        msoTrue = -1 : msoFalse = 0
    End Enum
    Public Enum MsoColorType
        msoColorTypeRGB = 1 : msoColorTypeMixed = -2
    End Enum
    Public Enum MsoButtonStyle
        msoButtonAutomatic = 0 : msoButtonIconAndCaption = 3
    End Enum
    Public Enum MsoHyperlinkType
        msoHyperlinkRange = 0 : msoHyperlinkShape = 1
    End Enum
    Public Enum MsoControlType
        msoControlButton = 1 : msoControlPopup = 10
    End Enum
End Namespace

Namespace Microsoft.Vbe.Interop
    Public Enum vbext_ComponentType
        vbext_ct_StdModule = 1 : vbext_ct_ClassModule = 2 : vbext_ct_Document = 100
    End Enum
End Namespace

Namespace Extensibility
    Public Enum ext_ConnectMode
        ext_cm_AfterStartup = 0 : ext_cm_Startup = 1 : ext_cm_External = 2
    End Enum
    Public Enum ext_DisconnectMode
        ext_dm_HostShutdown = 0 : ext_dm_UserClosed = 1
    End Enum
End Namespace
