' Declares, without implementing, the operations a COM-visible object exposes over Excel workbooks
' through the interop library. These operations cover cell values and formulas, locking and
' protection, merging, pictures, links, drop-downs, menus, and opening, saving, printing and
' closing books. Results come back through return values and ByRef arguments, so one call can hand
' several outputs to the caller. Cell blocks are passed as a sheet number plus r1, c1, r2 and c2,
' but the order of those arguments differs between members, so each call must follow its own
' signature.
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The fixed Guid identifies the interface to COM. InterfaceIsDual lets clients call by name
''' through IDispatch or by slot through the vtable. Vtable callers depend on the declared member
''' order and signatures, so inserting, removing or reordering members breaks already-compiled
''' clients that keep this Guid.
''' </summary>
<Guid("1835C06F-1BDC-4151-9459-F77E49CA4DC0"), ComVisible(True), InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IOperator

    Property changed As Boolean

    ReadOnly Property activeSheetId As Integer

    ReadOnly Property selection As String

    ''' <summary>
    ''' Typed As Object so a single value or a whole array can cross COM as one Variant.
    ''' </summary>
    Property value2 As Object

    Function getValue2(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer) As Object

    ''' <summary>
    ''' COM cannot express overloads, so type library export gives this second getValue2 a decorated
    ''' name. COM and late-bound callers must use that name to reach the r2, c2 form.
    ''' </summary>
    Function getValue2(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer) As Object

    ''' <summary>
    ''' Writes through a single r1, c1 pair only; unlike getValue2 there is no overload taking r2
    ''' and c2.
    ''' </summary>
    Sub setValue2(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal value As Object)

    Property activeSheetName As String

    ReadOnly Property activeRow As Integer

    ReadOnly Property activeColumn As Integer

    ReadOnly Property sheetCount As Integer

    ''' <summary>
    ''' A property with an argument. VB callers index it as sheetId(name), and COM sees it as a
    ''' getter that takes the sheet name.
    ''' </summary>
    ReadOnly Property sheetId(ByVal sheetName As String) As Integer

    ReadOnly Property hasLink As Boolean

    ReadOnly Property ActivateWorkBook As String

    Sub bookProp(ByVal bk As CESEnum_BookType, ByVal Paste As Boolean, ByVal PasteVOnly As Boolean, ByVal tmpPropLockFormula As Boolean, ByVal pasteKeepFormula As Boolean)

    ''' <summary>
    ''' Every argument is ByRef, so the caller passes variables and reads the sheet and corners back
    ''' from them rather than from a return value.
    ''' </summary>
    Sub activeSelection(ByRef sheetId As Integer, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer)

    Sub initMenu()

    Sub deleteMenu()

    Sub CustomUIMenuState(ByVal Id As CESEnum_MenuPara, ByVal visible As Boolean)

    ''' <summary>
    ''' The member name is spelled WithLable and must stay that way, because COM clients bind to it
    ''' by that exact name.
    ''' </summary>
    Sub CustomUIMenuStateWithLable(ByVal Id As CESEnum_MenuPara, ByVal visible As Boolean, ByVal Label As String)

    ''' <summary>
    ''' This and the following create members each take their whole list as one String rather than
    ''' an array.
    ''' </summary>
    Sub createTmpRecent(ByVal tmpLists As String)

    Sub createCaseRecent(ByVal caseLists As String)

    Sub createShortCut(ByVal shortCutLists As String)

    Sub createRuleCut(ByVal ruleCutLists As String)

    Sub createGrpCut(ByVal grpCutLists As String)

    Function activeNotWorkSheet() As Boolean

    ''' <summary>
    ''' Returns a Boolean and also fills ProtectSheets and protectWorkbook through ByRef, so callers
    ''' need variables for both even when they only test the result.
    ''' </summary>
    Function checkProtectBook(ByRef ProtectSheets As String, ByRef protectWorkbook As Boolean) As Boolean

    ''' <summary>
    ''' hNames is a generic Dictionary(Of String, Integer), which a COM type library cannot
    ''' describe. This member is therefore usable through .NET references to the interface, not from
    ''' COM clients. Several other arguments are ByRef outputs, including errMsg.
    ''' </summary>
    Function dd_create(ByRef ddSheetIndex As Integer, ByRef ddSheetMaxCol As Integer, ByRef hNames As Dictionary(Of String, Integer), ByVal cboName As String, ByRef arrV As Object, ByRef nameOnSheet As String, ByRef colOnSheet As Integer, ByRef errMsg As String) As Boolean

    ''' <summary>
    ''' Argument order here is r1, r2, c1, c2, not the r1, c1, r2, c2 used by getValue2. bClear is
    ''' an optional ByRef: a caller that omits it gets no value back.
    ''' </summary>
    Sub dd_bind(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer, _
                ByVal nameOnSheet As String, ByVal canEdit As Boolean, ByVal isSingleCell As Boolean, _
                Optional ByVal CallOnOpenCase As Boolean = True, Optional ByRef bClear As Boolean = False, _
                Optional ByVal withLink As Boolean = False, Optional ByVal IgnoreBlank As Boolean = True)

    Function DeleteRCSelection(ByVal rcFlag As CESEnum_TabStyle, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer, ByRef rngs As Collection) As Boolean

    ''' <summary>
    ''' num and the four trailing optionals are ByRef, so the implementation can report counts and
    ''' positions back through them.
    ''' </summary>
    Function DeleteRC(ByVal rcFlag As CESEnum_TabStyle, ByVal shIdx As Integer, ByVal baseRc As Integer, ByRef num As Integer, ByVal topRC As Integer, ByVal bottomRC As Integer, ByVal startRC As Integer, _
                      Optional ByRef bclearFstRow As Boolean = False, Optional ByRef bclearLstRow As Boolean = False, _
                      Optional ByRef RCForCopytoFstRow As Integer = 0, Optional ByRef RCForCopytoLstRow As Integer = 0) As Boolean

    Sub deletePics()

    Sub deletePic(ByVal Name As String, Optional ByVal sheetId As Integer = 0, Optional ByVal r As Integer = 0, Optional ByVal c As Integer = 0)

    Sub dealMenuPrint()

    ''' <summary>
    ''' arrFormat is a ByRef two-dimensional Object array paired with a ByRef num. The
    ''' implementation can replace or resize the array, and the caller sees the new one.
    ''' </summary>
    Sub getFont(ByVal rcFlag As CESEnum_TabStyle, ByVal sheetId As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer, ByRef arrFormat As Object(,), ByRef num As Integer)

    Function SavePicToTmpPath(ByVal name As String, ByVal path As String, ByVal shId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer) As Boolean

    ''' <summary>
    ''' Same array-plus-count shape as getFont, returned through ByRef.
    ''' </summary>
    Sub GetPics(ByRef arrPic As Object(,), ByRef num As Integer)

    Sub GetLinks(ByRef arrLink As Object(,), ByRef num As Integer)

    Sub GetRowColSize(ByRef tpRoot As String, ByVal sh As Integer)

    Function GetSheetData(ByVal t As String, ByRef d As String) As Boolean

    Function getData_rc(ByVal t As String, ByRef d As String) As Boolean

    Function getData_x(ByVal t As String, ByRef d As String) As Boolean

    Function GetDtRng(ByRef dtSheet As String, ByRef fldRng As String) As Boolean

    ''' <summary>
    ''' address is an optional ByRef String, so it can carry text back to a caller that passes a
    ''' variable.
    ''' </summary>
    Function GetRngVal_(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, _
                        Optional ByVal ignoreZero As Boolean = False, Optional ByRef address As String = "", Optional ByVal asOne As Boolean = False) As Object

    Function GetRngFormula_(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer) As Object

    Sub PasteVOnly()

    Function GetShapeXml(ByVal IsAll As Boolean) As String

    Function GetShapeObject(ByVal id As String) As Object

    ''' <summary>
    ''' The Boolean options all default to False. VB compiles optional defaults into each call site,
    ''' so changing one here does not affect callers until they are rebuilt.
    ''' </summary>
    Sub SetRangeValue(ByVal va As Object, ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal bt As Integer, _
                      Optional ByVal CacheVOnFormuCell As Boolean = False, Optional ByVal setFormula As Boolean = False, _
                      Optional ByVal doLock As Boolean = False, Optional ByVal nullLock As Boolean = False, Optional ByVal unLock As Boolean = False)

    ''' <summary>
    ''' startRn and startCn default to 1 and fldCanEdit to True, while every other flag defaults to
    ''' False. A caller relying on defaults therefore gets an editable field starting at 1, 1.
    ''' </summary>
    Sub SetRngVal_n_(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, _
                     ByVal idxOnVals As Integer, ByVal style As Integer, ByVal bt As Integer, ByVal matchSetV As Boolean, _
                     Optional ByVal strFldLen As Integer = 0, Optional ByVal CacheVOnFormuCell As Boolean = False, _
                     Optional ByVal setFormula As Boolean = False, Optional ByVal doLock As Boolean = False, _
                     Optional ByVal startRn As Integer = 1, Optional ByVal startCn As Integer = 1, _
                     Optional ByVal fldCanEdit As Boolean = True, Optional ByVal nullLock As Boolean = False, _
                     Optional ByVal unLock As Boolean = False, Optional ByVal setFormulaVal As Boolean = False)

    Sub RemoveDtNames()

    ''' <summary>
    ''' Parses nothing itself in this declaration. The block described by rng comes back only
    ''' through the four ByRef arguments, in r1, c1, r2, c2 order.
    ''' </summary>
    Sub rngBound(ByVal rng As String, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer)

    Function Print_GetPageSetup() As String

    Function GetCellVal(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, Optional ByRef txt As String = "") As Object

    Sub deleteLinks(ByVal sh As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer)

    ''' <summary>
    ''' picName, w and h are ByRef. w and h default to 0 when omitted, so their outputs are lost
    ''' unless the caller passes variables.
    ''' </summary>
    Function AddPicture(ByVal shIdx As Integer, ByVal r As Integer, ByVal c As Integer, ByVal path As String, ByRef picName As String, _
                        Optional ByVal visible As Boolean = True, Optional ByVal isBarcode As Boolean = False, _
                        Optional ByVal fld2dBarcodeType As Integer = 0, Optional ByVal doUnlock As Boolean = True, _
                        Optional ByRef w As Integer = 0, Optional ByRef h As Integer = 0) As Boolean

    Function logout() As Boolean

    Function SelectCellSpec(ByVal simple As Boolean) As String

    Function GetShXml() As String

    ''' <summary>
    ''' fullName, fileName and oldFileName are ByRef, so saving can hand back names as well as the
    ''' Boolean result.
    ''' </summary>
    Function saveBook(ByVal workDir As String, ByRef fullName As String, ByRef fileName As String, _
                      Optional ByRef oldFileName As String = "", Optional ByVal noBeforeSaveEvent As Boolean = False, _
                      Optional ByVal compatibleDownward As Integer = 0) As Boolean

    Function CellHasFormula(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer) As Boolean

    Function setFldFormat(ByVal shIdx As Integer, ByVal r As Integer, ByVal c As Integer, ByVal Data As String) As Boolean

    Function AddValidationCircles(ByRef sheetName As String) As Boolean

    Function openBook(ByVal workDir As String, ByRef fileName As String, ByVal bkType As CESEnum_BookType) As Boolean

    Function AddLink(ByVal shIdx As Integer, ByVal r As Integer, ByVal c As Integer, Optional ByVal path As String = "", _
                     Optional ByVal display As String = "", Optional ByVal linkFile As Boolean = False, _
                     Optional ByVal notSetStyle As Boolean = False, Optional ByVal r2 As Integer = 0, Optional ByVal c2 As Integer = 0, _
                     Optional ByVal setPromptStyleType As CESEnum_SetPromptStyleType = CESEnum_SetPromptStyleType.ByLockChange) As Boolean

    ''' <summary>
    ''' sheetIds is one String rather than a list. fileName and forSaveFile are optional and default
    ''' to an empty name and False.
    ''' </summary>
    Function UnProtectBook(ByVal sheetIds As String, ByVal pwd As String, Optional ByVal fileName As String = "", Optional ByVal forSaveFile As Boolean = False) As Boolean

    Sub UnProtectBookStructure(ByVal pwd As String, ByVal fileName As String)

    ''' <summary>
    ''' sheetIdsProtected is an optional ByRef, so callers that need the outcome per sheet must pass
    ''' a variable.
    ''' </summary>
    Function ProtectBook(ByVal sheetIds As String, ByVal pwd As String, ByVal SelLockedCell As Boolean, ByVal setFormat As Boolean, _
                         Optional ByVal fileName As String = "", Optional ByRef sheetIdsProtected As String = "") As Boolean

    ''' <summary>
    ''' The trailing optionals default to False, 0 and False, so a call passing only the first four
    ''' arguments uses those values.
    ''' </summary>
    Function InsertRC(ByVal rcFlag As CESEnum_TabStyle, ByVal sheetId As Integer, ByVal base As Integer, ByVal num As Integer, _
                      Optional ByVal baseStick As Boolean = False, Optional ByVal baseCopyToInsRng As Integer = 0, _
                      Optional ByVal isInBatch As Boolean = False) As Boolean

    Sub CacheFormulaCell_InsertRow(ByVal rcFlag As CESEnum_TabStyle, ByVal sheetId As Integer, ByVal base As Integer, ByVal num As Integer)

    Sub CacheFormulaCell_init()

    Sub CacheFormulaCell_show()

    ''' <summary>
    ''' The four corners are ByRef, so a call can move the block it was given. notFindFld is an
    ''' optional ByRef output.
    ''' </summary>
    Function setFldRCByXlsFile(ByVal shIdx As Integer, ByVal fldId As Integer, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer, _
                               ByVal tabStyle As CESEnum_TabStyle, Optional ByVal extRows As Boolean = True, _
                               Optional ByRef notFindFld As Boolean = False) As Boolean

    Sub lockAllSheets()

    Function LockFormula(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal isSingleCell As Boolean) As Boolean

    ''' <summary>
    ''' Argument order is r1, r2, c1, c2. setPromptStyleType defaults to ByLockChange, the same
    ''' default AddLink uses.
    ''' </summary>
    Sub SetRngLocked(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer, _
                     ByVal locked As Boolean, ByVal isSingleCell As Boolean, _
                     Optional ByVal setPromptStyleType As CESEnum_SetPromptStyleType = CESEnum_SetPromptStyleType.ByLockChange)

    ''' <summary>
    ''' The only member taking an interop Excel.Range directly, so a COM caller must pass a live
    ''' Range object rather than sheet and corner numbers.
    ''' </summary>
    Sub SetWorkSectionPromptStyle(ByVal rng As Excel.Range, ByVal isEnable As Boolean)

    Sub SetRngFormat(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer, ByVal TimeFmt As CESEnum_TimeFmt)

    ''' <summary>
    ''' referenceStyleChanged is ByRef, so this call reports through it whether something changed.
    ''' </summary>
    Sub SetRngValid(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer, ByVal bt As Integer, ByVal iLen As Integer, ByRef referenceStyleChanged As Boolean)

    Sub ResetReferenceStyle()

    Sub SetRngHidden(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer, ByVal isSingleCell As Boolean, Optional ByVal ignoreLock As Boolean = False)

    ''' <summary>
    ''' picNames and valChanged are optional ByRef outputs mixed in among ByVal flags. Positional
    ''' callers must count carefully, or name the arguments.
    ''' </summary>
    Sub ClearRngVal(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer, _
                    Optional ByVal unlockRng As Boolean = False, Optional ByVal isSingleCell As Boolean = False, _
                    Optional ByVal clearPic As Boolean = False, Optional ByRef picNames As String = "", _
                    Optional ByVal withLink As Boolean = False, Optional ByRef valChanged As Boolean = False, _
                    Optional ByVal clearVal As Boolean = False)

    Sub ClearRngDropDown(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer)

    Sub SetWinCaption(ByVal name As String, Optional ByVal saved As Boolean = False)

    ''' <summary>
    ''' Uses r1, c1, r2, c2 order, unlike SetRngLocked and ClearRngVal. The depend corners default
    ''' to 0 when not passed.
    ''' </summary>
    Sub setMerge(ByVal flag As Integer, ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, _
                 Optional ByVal withLink As Boolean = False, Optional ByVal dependR1 As Integer = 0, Optional ByVal dependC1 As Integer = 0, _
                 Optional ByVal dependR2 As Integer = 0, Optional ByVal dependC2 As Integer = 0, Optional ByVal isPicFld As Boolean = False)

    Sub UnMerge(ByVal flag As Integer, ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, Optional ByVal isPicFld As Boolean = False)

    ''' <summary>
    ''' left and top are ByRef, so the caller's position values can be read back after the call.
    ''' </summary>
    Sub MoveFormToCellAt(ByRef left As Double, ByRef top As Double, ByVal dpiX As Single, ByVal dpiY As Single)

    Function screenRefresh(ByVal refresh As Boolean) As Boolean

    Function EnableEvent(ByVal enabled As Boolean) As Boolean

    Sub PrintBook(Optional ByVal sheetName As String = "", Optional ByVal printerName As String = "")

    ''' <summary>
    ''' noSave defaults to True, so a call with no arguments asks to close without saving. closed
    ''' reports back through ByRef.
    ''' </summary>
    Sub CloseBook(Optional ByVal noSave As Boolean = True, Optional ByRef closed As Boolean = False, Optional ByVal fileName As String = "")

    Function DisplayAlerts(ByVal enabled As Boolean) As Boolean

    Sub setRngName(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal Name As String, Optional ByVal chgUsedRange As Boolean = False)

    Sub activeBook(ByVal bk As CESEnum_BookType)

    ''' <summary>
    ''' cursor defaults to 1 and fetchSize to 0. toTheEnd is an optional ByRef that a caller must
    ''' supply to read it back.
    ''' </summary>
    Function readXlsData(ByVal fileName As String, Optional ByVal cursor As Integer = 1, Optional ByVal fetchSize As Integer = 0, Optional ByRef toTheEnd As Boolean = False) As Object

    Sub ExportExl(ByVal fileName As String, ByVal shNames As Object, ByVal Data As Object)

    Sub ExportExl2(ByVal fileName As String, ByVal shName As String, ByVal iSheet As Integer, ByVal data As Object, Optional ByVal iStartRowIndex As Integer = 0)

    ''' <summary>
    ''' shNames is a generic List(Of String), which COM cannot describe, so like dd_create this
    ''' member is meant for .NET callers.
    ''' </summary>
    Sub ImportData(ByVal fileName As String, ByVal rcIds As String, ByRef shNames As List(Of String), ByRef data As Object)

    Function tmp_createWebContent(ByRef webNode As String, ByVal sBk As String, ByVal tabs As String, Optional ByVal sPath As String = "", Optional ByRef errMsg As String = "") As Boolean

    Sub OpenCellSelector(ByRef address As String)

    Sub refreshExcelPageSetup(ByVal Orientation As String, ByVal Margin As String, ByVal BlackAndWhite As String, ByVal PaperSize As String)

    Sub GetCellSize(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByRef width As Integer, ByRef height As Integer)

    Sub GetCellSizeForBarCode(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByRef width As Integer, ByRef height As Integer)

    Sub shellDoc(ByVal path As String)

    Sub getTmpPics(ByVal path As String, ByRef arrPic As Object(,), ByRef num As Integer)

    Sub SetRngPattern(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer)

    Function InputBox(ByVal prompt As String, ByVal title As String, ByVal defaultValue As String) As String

    Function setActivateWorkBook(ByVal fileName As String) As Boolean

    Function ActiveCellHasPic() As Boolean

    Sub PrintBook2(ByVal fileName As String)

    Function GetPageBreaks(ByVal sheetId As Integer) As String

    ''' <summary>
    ''' Takes the same sheet and r1, c1, r2, c2 block as most readers, plus control and style values
    ''' from enumerations declared elsewhere.
    ''' </summary>
    Sub MakeFormControl(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, _
                        ByVal controlType As CESEnum_StdFormControlType, ByVal tabStyle As CESEnum_TabStyle, ByVal data As String, _
                        ByVal maxOfRow As Integer, ByVal enable As Boolean)

End Interface
