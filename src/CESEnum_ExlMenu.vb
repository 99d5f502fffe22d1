''' <summary>
''' Values are fixed identifiers spread from 4 to 30029, not positions. A member added after TabHelp
''' without a value would get 30011, the same as TabData.
''' </summary>
Public Enum CESEnum_ExlMenu
    Cut = 21
    Paste = 22
    ''' <summary>
    ''' ctConstantInverval timer
    ''' </summary>
    ''' <remarks></remarks>
    Paste_t = 6002 'new 
    PasteFormulas = 5836 'new 
    PasteValues = 370 'new
    PasteNoBorders = 5837 'new
    PasteTranspose = 5838 'new
    PasteLink = 1956 'new 
    PasteInk = 18072 'new 
    PasteFormulasAndNumberFormatting = 19083 'new
    PasteValuesAndNumberFormatting = 19084 'new
    PasteTextOnly = 18064 'new
    PasteDestinationFormatting = 18063 'new
    PasteSourceTheme = 19089 'new
    PasteDestinationTheme = 18062 'new
    PasteValuesAndSourceFormatting = 19085 'new
    PasteWithColumnWidths = 19086 'new
    PasteSourceFormatting = 18060 'new
    PasteAsHyperlink = 2787 'new 
    PasteMergeConditionalFormatting = 19518 'new
    ''' <summary>
    ''' bPrint equals Face_fill_print and Face_prtProp (4) in CESEnum_MenuFaceId.
    ''' </summary>
    bPrint = 4
    bPrintT = 2521
    PrintPreview = 109 'Print Preview
    PasteSpecial = 755 'Paste Special...
    moveSheet = 848 'Move sheet...
    insertSheet = 945 'insert sheet...
    DeleteSheet = 847 'Delete
    renameSheet = 889 'Rename Shee
    Top_InsertSheet = 852 'insert sheet...
    ''' <summary>
    ''' InsertRow through DeleteColumn carry the same numbers as Face_fill_insRow, Face_fill_delRow,
    ''' Face_fill_insColumn and Face_fill_delColumn in CESEnum_MenuFaceId.
    ''' </summary>
    InsertRow = 296 'Insert Row True
    DeleteRow = 293 'Delete Row True
    InsertColumn = 297 'Insert Column True
    DeleteColumn = 294 'Delete Column True
    InsertRowOrCol = 3183 'Insert Row , Column
    InsertRowOrCol1 = 3181 'Insert Row, Column
    protectMenu = 30029 'protect and reveiw bar
    ExlVba = 30017
    canEdit = 6997
    protectSheet = 893 '保护工作表
    protectWorkBook = 894  '保护工作簿
    ShareWorkBook = 3059  '共享工作簿
    VBAEditor = 1695 'vba editor 搜都是 VBE
    Macro = 186
    REC = 184
    Safety = 3627
    viewCode = 1561
    hideRow = 883 'hide row
    unHideRow = 884 'unhide row
    hideColumn = 886 'hide column
    unHideColumn = 887 'unhide column
    hideSheet = 890 'hide sheet
    unHideSheet = 891 'unhide sheet
    ConditionalFormatting = 3058 '条件格式


    TabFile = 30002
    TabEdit = 30003
    TabView = 30004
    TabInsert = 30005
    TabFormat = 30006
    TabTool = 30007
    TabData = 30011
    TabGraph = 30022
    TabWindow = 30009
    TabHelp = 30010
End Enum
