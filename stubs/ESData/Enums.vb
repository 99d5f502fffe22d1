' Stands in for the enumerations of the maker's data library (ESIntefaces). Names that the add-in spells
' differently for one kind of value share that value.
Namespace ESIntefaces
    Public Enum CESEnum_BaseType
        ptNull = 0
        [String] = 1
        Text = 1
        eString = 1
        textTyp = 1
        ccString = 1
        Number = 2
        number_ = 2
        ccRN = 2
        DateTime = 3
        eDateTime = 3
        datetimeTyp = 3
        date_件时 = 3
        Pic = 4
        Picture = 4
        ePicture = 4
        Image = 4
        tPic = 4
        tpPic = 4
        BT_PIC = 4
        ftPic1 = 4
        图片 = 4
        Link = 5
        tLink = 5
        tpLink = 5
        BT_LINK = 5
        ftPic2 = 5
        Attachment = 5
        附件 = 5
        Hyperlink = 6
        eUrl = 6
        Barcode = 7
        FingerPrint = 8
        estImageMap = 9
        estPicLink = 10
        byinner = 11
    End Enum
    Public Enum CESEnum_StdType
        None = 0
        ListSelect
        MultiSelect
        TreeSelect
        CascadeSelect
        eTree
        eTreeRadio
        dataFld
        date_
        eCnst
        Barcode
        sdbarcode
        Sn_2DBarCode
        sdAutoIdGen
        eSignature
        RcTbSignature
        eOCR
        eDrawPic
        eUrl
        formcontrol
    End Enum
    Public Enum CESEnum_SpecialBaseType
        None = 0
        DataList = 1
    End Enum
    Public Enum CESEnum_LocType
        None = 0
        lcNone = 0
    End Enum
    Public Enum Enum_LinkType
        None = 0
        cNo_Link = 0
        ltPrimary
        SelfRec
        comb
        Enum_LinkType_Element
        Enum_LinkType_RoleRt
    End Enum
    Public Enum CESEnum_RuleType
        evalueExp = 0
        evalFillDefault
        evalExclusive
        evalCallProcedure
        evalJsonParseOfRt
        insDT
    End Enum
    Public Enum Enum_RuleType
        query = 0
        procedure = 1
    End Enum
    Public Enum CESEnum_SuperRuleType
        evalEvent = 0
    End Enum
    Public Enum Enum_RuleFillOp
        None = 0
        msNo_Act = 0
        replace
        append
        clear
        eClear
        eClearAll
        mergeRule
        vbMerged
        eErasePic
    End Enum
    Public Enum Enum_esRuleOp
        est_SetValByRef = 0
        est_SetValByDft
        est_Locate
        est_SmartRepeat
        est_DoTime
    End Enum
    Public Enum enumRuleOpCode
        ruleAccountQry = 0
        ruleDataProRowCnt
    End Enum
    Public Enum CESEnum_EvalEvent
        updAstRow = 0
        updAstPar
        updExport
        updPreview
        updPrint
        DinExp
        DinExpCheck
        DinReturnValByCheck
    End Enum
    Public Enum CESEnum_RuleQryStopCondJudgeAt
        BeforeRuleExec = 0
        AfterRuleExecSuccess
    End Enum
    Public Enum CESEnum_AutoIdGen
        None = 0
        fldGenResult = 1
    End Enum
    ''' <summary>ESRtFldStd.UseTypeOf2dBarcode of a barcode drawn from its bound fields; apart from
    ''' CesEnum_UseTypeOf2dBarcode's values, which that column also holds.</summary>
    Public Enum CESEnum_BarcodeTypeOfFld
        None = 0
        jsonParseRt = 2
    End Enum
    Public Enum CesEnum_UseTypeOf2dBarcode
        eStd = 0
        UseAllPicFld = 1
    End Enum
    Public Enum CESEnum_StdFormControlType
        CheckBox = 0
        OptionButton = 1
    End Enum
    Public Enum CESEnum_ProtectType
        cpNo = 0
        cpAllSheets = 1
    End Enum
    Public Enum CESEnum_TimeUnit
        esEnumTU_Second = 0
        esEnumTU_Minute = 1
        esEnumTU_Hour = 2
    End Enum
    Public Enum CESEnum_SysId
        UpdStack = 1
        CaseKey = 2
        TmpKey = 3
    End Enum
    Public Enum CESEnum_ExportFileType
        xlsx = 0
        xls = 1
    End Enum
    Public Enum CesEnum_FillDirect
        vert = 0
        horiz = 1
    End Enum
    Public Enum CesEnum_Host
        eExcel = 0
        ePaperless = 1
    End Enum
    Public Enum esEnumHostType
        esExcel = 0
        esET = 1
    End Enum
    Public Enum esTableHead
        esTH_1st = 1
        esTH_2nd = 2
    End Enum
    Public Enum FldPropType
        文件 = 0
        文件名
        文件名后辍
        文件大小
        文件创建时间
        base64编码
        PicCenterPosOf
        PicChgPropOf
        PicSizeChgPropOf
    End Enum
    Public Enum DBMSTypes
        dbmsSQLite = 0
        dbmsSqlServer = 1
        dbmsPostgreSql = 2
    End Enum
    Public Enum CESEnum_CaxDocType
        None = 0
        SprintProFile = 1
    End Enum
    Public Enum CESEnum_FldMeanForFpMatch
        None = 0
    End Enum
    Public Enum CESEnum_RtnTypeOnFpMatched
        None = 0
    End Enum
    Public Enum CESEnum_ScopeOfFpMatch
        None = 0
    End Enum
    Public Enum CESEnum_objType
        None = 0
    End Enum
End Namespace
