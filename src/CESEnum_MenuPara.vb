''' <summary>
''' Gives each menu command a distinct integer, mostly running in order from 0 to 78; every value is
''' written out, so adding a member never shifts the existing ones.
''' </summary>
Public Enum CESEnum_MenuPara
    'esmain
    SesId = 0
    Login = 1
    Logout = 2
    Setting = 3
    ChgPwd = 4

    ''' <summary>
    ''' Value 5 is not assigned, so SettingAgent is 6 even though it follows ChgPwd at 4.
    ''' </summary>
    SettingAgent = 6
    SettingAutoTask = 7
    Help = 8
    About = 9


    ''exceland template
    TmpNew = 10
    TmpOpenPop = 11

    TmpOpen = 12


    Std = 13
    Qry = 14
    SmsQry = 15
    TmpNotice = 16
    Bulletin = 17
    Esadmin = 18
    TmpProp = 19
    TmpAuth = 20
    Fld = 21
    FldSingle = 22
    FldMulti = 23
    Table = 24
    Rule = 25
    SmsFill = 26
    Workflow = 27
    WorkflowRemove = 28

    PrtProp = 29
    TmpSave = 30
    TmpSaveAs = 31
    TmpClose = 32
    ''esmain
    MyWork = 33
    CaseNew = 34
    FillSelect = 35
    CaseSave = 36
    CaseSaveAs = 37
    CaseClose = 38
    ApplyRule = 39
    Log = 40


    FillInsRow = 41
    FillDelRow = 42
    FillInsColumn = 43
    FillDelColumn = 44
    FillLink = 45
    FillPicture = 46
    FillDate = 47
    FillPopup = 48
    FillPrevPage = 49
    FillNextPage = 50
    FillTempSave = 51
    FillUntreadWI = 52
    FillPrint = 53
    ''' <summary>
    ''' Sits between the fill entries at 54; its value, not its place in the list, decides its
    ''' number.
    ''' </summary>
    NFSUI = 54

    FillMerge = 55
    FillUnMerge = 56
    FillLinkSaveAs = 57
    FillRelatedDocs = 58
    ShowPic = 59
    GatherFingerprint = 60
    SaveLocal = 61
    ''' <summary>
    ''' Value 62 is skipped, so CaseEdit is 63 right after SaveLocal at 61.
    ''' </summary>
    CaseEdit = 63
    CaseRedo = 64
    DeletePic = 65
    FillSign = 66
    CaseCopyNew = 67
    Unprotect = 68

    OperationGroup = 69
    AttachAction = 70
    AllActions = 71
    FldProp = 72
    AttachActionFld = 73

    ShowAi = 74
    RuleShow = 75
    ClearAllData = 76
    BkGrpAdd_t = 77
    FillRtDDic = 78
End Enum
