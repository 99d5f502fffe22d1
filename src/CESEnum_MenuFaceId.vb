''' <summary>
''' Gives menu entries numeric face values that act as identifiers rather than positions, so values
''' repeat across entries: Face_prtProp, Face_tmpSaveAs, Face_CaseSaveAs and Face_fill_print are all
''' 4.
''' </summary>
Public Enum CESEnum_MenuFaceId
    Face_sesId = 0
    Face_login = 1
    Face_logout = 2
    Face_setting = 3
    Face_ChgPwd = 4

    Face_setting_fill = 5
    Face_setting_agent = 6
    ''' <summary>
    ''' Breaks the run of small numbers; only the values themselves matter, not their order.
    ''' </summary>
    Face_setting_autoTask = 126
    Face_Help = 3998
    Face_about = 3999


    ''exceland template
    Face_TmpNew = 18
    Face_TmpOpenPop = 19

    Face_TmpOpen = 23


    Face_std = 163
    Face_qry = 48
    Face_smsQry = 49
    Face_bulletin = 50
    Face_esadmin = 51
    Face_TmpProp = 917
    Face_TmpAuth = 2131
    Face_fld = 2132
    Face_fld_single = 586
    Face_fld_multi = 501
    Face_Table = 523
    Face_rule = 215
    Face_smsFill = 216
    Face_workflow = 1048
    Face_workflow_remove = 1049

    ''excel button
    Face_prtProp = 4
    Face_TmpSave = 3
    Face_tmpSaveAs = 4
    Face_tmpClose = 5
    ''esmain
    Face_myWork = 1992
    Face_CaseNew = 1993
    ''' <summary>
    ''' Equal to Face_TmpOpen (23), so both entries get the same face.
    ''' </summary>
    Face_fillSelect = 23
    Face_CaseSave = 3
    Face_CaseSaveAs = 4
    Face_caseClose = 5
    ''' <summary>
    ''' Face_ApplyRule equals Face_rule (215) and Face_Log equals Face_smsFill (216); converting
    ''' these values back to a name may return either name.
    ''' </summary>
    Face_ApplyRule = 215
    Face_Log = 216


    Face_fill_insRow = 296
    Face_fill_delRow = 293
    Face_fill_insColumn = 297
    Face_fill_delColumn = 294
    Face_fill_link = 1576
    Face_fill_Picture = 2619
    Face_fill_Date = 1106
    Face_fill_popup = 1553
    Face_fill_prevPage = 1017
    Face_fill_nextPage = 1018
    Face_fill_tempSave = 271
    Face_fill_UntreadWI = 326
    Face_fill_print = 4
    Face_fill_Merge = 798
    Face_fill_UnMerge = 800
    ''' <summary>
    ''' Shares 1048 with Face_workflow.
    ''' </summary>
    Face_fill_RelaDocs = 1048

End Enum
