''' <summary>
''' Callers going through this interface get the Optional defaults declared here, not any defaults
''' the implementing class declares, so change them here with care.
''' </summary>
Public Interface IESClient10Operator

    ReadOnly Property IsEqualOrGreaterExcel2007 As Boolean
    ReadOnly Property IsWps As Boolean

    Sub ShellDoc(path As String)


    Function CheckBookOpen() As Boolean
    Sub UpdateGlobalVariable()
    Sub refreshExcelPageSetup(Orientation As String, Margin As String, BlackAndWhite As String, PaperSize As String)
    Function logout() As Boolean

    ''' <summary>
    ''' to create a new template.
    ''' </summary>
    ''' <param name="classId"></param>
    Sub TmpNew(Optional classId As Integer = 0)

    ''' <summary>
    ''' to open a template, an pop up list dialog will show
    ''' </summary>
    ''' <param name="rtId"></param>
    Sub OpenTmp(Optional ByVal rtId As String = "", Optional ByVal rtName As String = "")


    ''' <summary>
    ''' NewCase
    ''' </summary>
    ''' <param name="rtId"></param>
    ''' <param name="rtName"></param>
    ''' <param name="isNextOne">是否下一个案件</param>
    ''' <param name="keyOfLastbook">保留上一个案件书的key</param>
    ''' <param name="isCaxForm"></param>
    ''' <param name="rcId"></param>
    ''' <remarks></remarks>
    Sub NewCase(ByVal rtId As String, ByVal rtName As String, ByVal isNextOne As Boolean, keyOfLastbook As String, isCaxForm As Boolean, needRestoreWorkBench As Boolean, rcId As String, caller As Object, bannerId As Integer, Optional ByVal recent As Boolean = True)

    Function InEditMode() As Boolean

    ''' <summary>
    ''' OpenCase;show window fast.
    ''' </summary>
    ''' <param name="rcId"></param>
    ''' <param name="isReadonly"></param>
    ''' <param name="isCaxForm"></param>
    ''' <remarks></remarks>
    Sub OpenCase(rcId As String, isReadonly As Boolean, isCaxForm As Boolean, caller As Object, bannerId As Integer, Optional canUpd As Boolean = False, Optional canRedo As Boolean = False, Optional wiId As String = "", Optional ByVal showWi As Boolean = True, Optional ByVal async As Object = Nothing, Optional noCheckAuth As Boolean = True)


    ''' <summary>
    ''' bannerId defaults to -1 here, while NewCase and OpenCase take it as a required argument.
    ''' </summary>
    Sub CopyNewCase(rcId As String, Optional ByVal wiId As String = "", Optional bannerId As Integer = -1)

    ''' <summary>
    ''' There are two sorts of wis, when click the mywork menu 
    ''' SMS: sms workflow instance
    ''' WFI: without sms info & in remote service
    ''' </summary>
    ''' <param name="rcId"></param>
    ''' <remarks></remarks>
    Sub DealWi(rcId As String, ByVal wiId As String, bannerId As Integer)

    ''' <summary>
    ''' open a work item assigned to this user. 
    ''' </summary>
    ''' <remarks></remarks>
    Sub OpenWi(rcId As String, ByVal wiId As String, Optional ByVal redo As Boolean = False)


    ''' <summary>
    ''' Success comes back through the ByRef saveSucceed argument, not a return value; async is
    ''' passed untyped as Object.
    ''' </summary>
    Sub ResaveCase(rcId As String, ByRef saveSucceed As Boolean, Optional ByVal async As Object = Nothing)

    Sub ExportExl(fileName As String, shNames As List(Of String), data As Object)
    Sub ExportExl2(fileName As String, shName As String, iSheet As Integer, data As Object, iStartRowIndex As Integer)
    Sub PrintBook(Optional filename As String = "")
    ''' <summary>
    ''' shNames and data are ByRef, so the implementer fills or replaces the caller's variables.
    ''' </summary>
    Sub ImportData(fileName As String, rcIds As String, ByRef shNames As List(Of String), ByRef data As Object)
    ''' <summary>
    ''' toTheEnd is ByRef so the end-of-data state can be handed back; a caller that omits it loses
    ''' that value.
    ''' </summary>
    Function readXlsData(fileName As String, Optional ByVal cursor As Integer = 1, Optional ByVal fetchSize As Integer = 0, Optional ByRef toTheEnd As Boolean = False) As Object
    Sub SaveAsRep(ByVal rcId As String, ByVal nameType As String, ByVal num As Integer, ByRef caseName As String, Optional ByVal fileType As CESEnum_ExportFileType = CESEnum_ExportFileType.xlsx, Optional ByVal waterMarkXml As String = "")
    ''' <summary>
    ''' Returns a string and also hands back nextWfts through the ByRef argument.
    ''' </summary>
    Function CaseSaveAs(filePath As String, ByVal rtId As String, ByVal rtName As String, ByRef nextWfts As String) As String
    ''' <summary>
    ''' Returns a Boolean result and also hands back errMsg through the ByRef argument.
    ''' </summary>
    Function SaveCase(beforeClose As Boolean, noForm As Boolean, askfillNext As Boolean, tempSave As Boolean, ByRef errMsg As String, Optional resave As Boolean = False) As Boolean


    Sub PrintRep(rcId As String, sheetName As String, useCustom As Boolean, printerName As String)
    Function HasShowDialog() As Boolean

    Function EsBookCount() As Integer

    Sub SheetFollowHyperlink(sheetId As Integer, r1 As Integer, c1 As Integer, Optional ByVal closeAfterOpenLink As Boolean = False)


    ''' <summary>
    ''' auto fill binded dialog by commandline "DatasNode" parameter
    ''' </summary>
    Sub FillDataByCmdLogin(datasNode As String)
    ''' <summary>
    ''' Both arguments are ByRef; their values on return replace what the caller passed in.
    ''' </summary>
    Sub OpenCellSelector(ByRef address As String, ByRef activeBookName As String)
    Sub SetActivateBookByRtId(rtId As String)
    Function GetTmpFldNameByRng(bookName As String, sheetName As String, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer) As String

    ''' <summary>
    ''' whether the template is opened
    ''' </summary>
    ''' <param name="rtId">template rtId</param>
    ''' <returns>if opened then return rcId otherwise empty</returns>
    Function TmpIsOpen(rtId As String) As String

    Sub AddInitData(rtId As String, destFieldName As String, srcField As Object, Optional ByVal isValue As Boolean = True)

End Interface
