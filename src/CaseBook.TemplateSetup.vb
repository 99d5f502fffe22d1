' Prepares a case book for export from its template: it loads template properties and sheet
' protection, fill properties, operation groups and several rule sets, then records per-field
' triggers. Most members read the shared Path, PrintSeq and ConnectionString and write into
' _tables fields or class-level rule collections. LoadRules has a fixed internal order: attached
' fields are converted first, then the rule sets are queried, then InitRuleAgent merges them, and
' LoadTriggerRules runs last. The trigger loaders build keys of the form
' "T<table>[_headmark].F<field>" and resolve them through _tables to set triggerRule,
' triggerBarcode or triggerAutoId.
Imports CLDBCommon

Partial Friend Class CaseBook
    Inherits SheetExporterBase

    ''' <summary>
    ''' Picks the cell block of a field that falls inside a window of tNum rows (byRow, or cross
    ''' with headMark 1) or tNum columns (byCol, or cross with headMark 2) starting at tOffset. The
    ''' field must span the whole window, otherwise nothing is cached. Example: tOffset 5, tNum 3
    ''' gives rows 5..7; a field on rows 4..10 passes, one on rows 6..10 does not. For simple tables
    ''' the whole field range is used.
    ''' </summary>
    Private Sub CacheFillPromptRange(ByVal fld As XlField, ByVal tabStyle As CESEnum_TabStyle, ByVal tOffset As Integer, ByVal tNum As Integer)
        Dim bFld As Boolean, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer
        If tabStyle = CESEnum_TabStyle.byRow OrElse (tabStyle = CESEnum_TabStyle.cross AndAlso fld.headMark = 1) Then
            r1 = tOffset : r2 = tOffset + tNum - 1
            bFld = fld.CurrentRange.Row1 <= r1 And (fld.CurrentRange.Row2 >= r1) And (fld.CurrentRange.Row1 <= r2 And fld.CurrentRange.Row2 >= r2)
            If bFld = False Then Exit Sub

            c1 = fld.CurrentRange.Column1                 '松散表头放在第b列、内容放在第c列，或内容放在第b列、表头放在第c列
            c2 = fld.CurrentRange.Column2
        ElseIf tabStyle = CESEnum_TabStyle.byCol OrElse (tabStyle = CESEnum_TabStyle.cross AndAlso fld.headMark = 2) Then
            c1 = tOffset : c2 = tOffset + tNum - 1
            bFld = fld.CurrentRange.Column1 <= c1 And (fld.CurrentRange.Column2 >= c1) And (fld.CurrentRange.Column1 <= c2 And fld.CurrentRange.Column2 >= c2)
            If bFld = False Then Exit Sub
            r1 = fld.CurrentRange.Row1
            r2 = fld.CurrentRange.Row2
        ElseIf tabStyle = CESEnum_TabStyle.simple Then
            r1 = fld.CurrentRange.Row1 : r2 = fld.CurrentRange.Row2 '添加单元格的样式
            c1 = fld.CurrentRange.Column1 : c2 = fld.CurrentRange.Column2
        End If

        ' For a style that matches none of the branches, the bounds are still 0 here, and
        ' CacheFillPromptCell replaces them with the field's own range.
        CacheFillPromptCell(fld, r1, c1, r2, c2)
    End Sub


    ''' <summary>
    ''' Zero means "not given", so each bound left at 0 falls back to the field's current range.
    ''' Only the top-left cell (r1, c1) is handed on to cache the fill-prompt style.
    ''' </summary>
    Private Sub CacheFillPromptCell(ByVal fld As XlField, Optional r1 As Integer = 0 _
        , Optional c1 As Integer = 0, Optional r2 As Integer = 0, Optional c2 As Integer = 0)

        If r1 = 0 Then r1 = fld.CurrentRange.Row1
        If r2 = 0 Then r2 = fld.CurrentRange.Row2
        If c1 = 0 Then c1 = fld.CurrentRange.Column1
        If c2 = 0 Then c2 = fld.CurrentRange.Column2

        [Operator].CacheStyleOfFillPromptCellOnFld(fld.fillPrompt, fld.sheetId, r1, c1)
    End Sub

    ''' <summary>
    ''' Walks every field of every table, gives date fields a number format from TimeFmt and text
    ''' fields a pattern, and adds data validation unless the book is read-only.
    ''' </summary>
    Private Sub ApplyTableValidations()
        Dim bHasValid As Boolean
        Dim fn, rn As Integer

        ' Any error, including the missing-sheet error raised below, stops the whole walk at that
        ' field, is shown once, and then resumes at lExit so the reference-style reset can still
        ' run.
        On Error GoTo lErr
        For Each rt As XlTable In _tables    '根据数据类型，限制单元格只能填写所规定的数据
            rn = rt.FieldNum
            For fn = 1 To rn
                Dim fld As XlField = rt(fn)
                ' A sheetId of 0 means the table's sheet can't be found; this aborts the pass for
                ' all remaining tables.
                If fld.sheetId = 0 Then
                    Err.Raise(-1, , "数据表 [" & rt.TabName & "] 对应 Sheet 丢失，请模板设计者在管理数据表中重新设置所在工作表。")
                End If
                Select Case fld.BaseType
                    Case CESEnum_BaseType.datetimeTyp
                        ' SetRngFormat takes row1, row2, col1, col2, whereas SetRngPattern and
                        ' SetRngValid differ: SetRngPattern takes row1, col1, row2, col2.
                        [Operator].SetRngFormat(fld.sheetId, fld.CurrentRange.Row1, fld.CurrentRange.Row2, fld.CurrentRange.Column1, fld.CurrentRange.Column2, fld.TimeFmt)
                    Case CESEnum_BaseType.textTyp
                        [Operator].SetRngPattern(fld.sheetId, fld.CurrentRange.Row1, fld.CurrentRange.Column1, fld.CurrentRange.Row2, fld.CurrentRange.Column2)
                End Select
                If IsReadOnlyMode = False Then [Operator].SetRngValid(fld.sheetId, fld.CurrentRange.Row1, fld.CurrentRange.Row2, fld.CurrentRange.Column1, fld.CurrentRange.Column2, fld.BaseType, fld.FillLevel, bHasValid)
            Next
        Next
lExit:

        ' bHasValid is not assigned anywhere else in this method, so this reset only happens if
        ' SetRngValid sets it through its last argument.
        If bHasValid = True Then
            [Operator].ResetReferenceStyle()
        End If
        Exit Sub
lErr:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "SetValid", True, False)
        Resume lExit
    End Sub

    ''' <summary>
    ''' 按报文模板所选择的模板进行操作组设置
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub LoadOpGroups()
        Dim opGroup As New cTmpOpGroupRepo
        opGroup.Connect(SharedState.ConnectionState, "", "")
        ' Operation groups are selected by the template path and the print sequence.
        OpGroups = opGroup.GetAll(Path, PrintSeq)
    End Sub

    Friend Sub LoadRules()
        Dim filt As CESType_FilterRule
        Dim cRuleRepo As cRuleBaseRepo

        ConvertAttachedFieldRules(RtTables)     '将gc附件字段转化为规则:为待赋值的gc附件字段的每一个存储值 新加规则

        '获取所有需要赋值字段的规则，做为赋值字段规则代表。
        filt = New CESType_FilterRule
        filt.rtIds = Path
        ' RuleType is a comma-separated list of rule type codes. The same filter object is reused
        ' below, so later assignments replace RuleType but keep rtIds and wftId.
        filt.RuleType = CESEnum_RuleType.evalueExp & "," & CESEnum_RuleType.evalExclusive
        filt.RuleType = filt.RuleType & "," & CESEnum_RuleType.evalFillDefault
        filt.RuleType = filt.RuleType & "," & CESEnum_RuleType.evalCallProcedure
        ' A PrintSeq of 0 or less leaves wftId unset, so rules are not restricted to a workflow.
        If PrintSeq > 0 Then filt.wftId = PrintSeq
        QueryRules = DataLoader.GetRuleQrysByFilter(filt, True)

        InsertRules = New cRuleInsDTs
        ' Same path and workflow filter, narrowed to insert-data rules.
        filt.RuleType = CESEnum_RuleType.insDT
        InsertRules = DataLoader.GetRuleInsDtsByFilter(filt)

        ' Procedure info covers both stored-procedure calls and JSON parsing of report tables.
        filt.RuleType = CESEnum_RuleType.evalCallProcedure & "," & CESEnum_RuleType.evalJsonParseOfRt
        _ruleProcedures = DataLoader.GetRuleProceduresByFilter(filt)   '获取调用存储过程的信息

        ReportRules = New cRules
        ' Clearing RuleType and switching to the super type evalEvent makes BaseRules hold all
        ' event rules of this path (and workflow, if set).
        filt.RuleType = ""
        filt.SuperRuleType = CESEnum_SuperRuleType.evalEvent
        cRuleRepo = New cRuleBaseRepo
        cRuleRepo.Connect(SharedState.ConnectionState, "", "")
        BaseRules = cRuleRepo.GetAll(filt)
        ' A failed read returns Nothing; the error is only shown and loading continues, so the
        ' loops below guard against Nothing.
        If BaseRules Is Nothing Then
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, cRuleRepo.ErrNumber, cRuleRepo.ErrDescription, "Get Rules", True, False)
        End If
        ReportRules = New cRules
        If BaseRules IsNot Nothing Then
            For Each cR As cRuleBase In BaseRules
                ' Op is a comma-separated event list; only rules that list updAstRow become report
                ' rules.
                If PubFunc.ItemExists(CESEnum_EvalEvent.updAstRow, cR.Op, ",") Then ReportRules.Add(cR.RuleId, cR, 0)
            Next
        End If

        ' Becomes True as soon as any base rule lists DinExp or DinExpCheck; the loop stops at the
        ' first hit.
        HasUpdateRules = False
        If BaseRules IsNot Nothing Then
            For Each cR As cRuleBase In BaseRules
                If PubFunc.ItemExists(CESEnum_EvalEvent.DinExp, cR.Op, ",") OrElse
                    PubFunc.ItemExists(CESEnum_EvalEvent.DinExpCheck, cR.Op, ",") Then
                    HasUpdateRules = True
                    Exit For
                End If
            Next
        End If

        ' A fresh filter, so no RuleType is carried over; only path, event super type, Op and the
        ' optional workflow apply.
        filt = New CESType_FilterRule
        filt.rtIds = Path
        filt.SuperRuleType = CESEnum_SuperRuleType.evalEvent
        filt.Op = CESEnum_EvalEvent.updPrint
        If PrintSeq > 0 Then filt.wftId = PrintSeq
        UpdPrintRules = cRuleRepo.GetAll(filt)
        If UpdPrintRules Is Nothing Then
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, cRuleRepo.ErrNumber, cRuleRepo.ErrDescription, "Get RuleUpdPrint", True, False)
        End If

        ' Reuses the filter above and only swaps the event from print to export.
        filt.Op = CESEnum_EvalEvent.updExport
        UpdExportRules = cRuleRepo.GetAll(filt)
        If UpdExportRules Is Nothing Then
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, cRuleRepo.ErrNumber, cRuleRepo.ErrDescription, "Get RuleUpdExport", True, False)
        End If

        ' InitRuleAgent needs QueryRules, InsertRules and BaseRules already loaded; trigger rules
        ' are mapped after the agent exists.
        InitRuleAgent()
        LoadTriggerRules()
    End Sub

    ''' <summary>
    ''' 将所有gc附件字段转化为检核规则
    ''' </summary>
    ''' <param name="qryRuls"></param>
    ''' <remarks>附件字段的存储值需要被显示值赋值需求</remarks>
    Private Sub ConvertAttachedFieldRules(qryRuls As ESRtTables)
        ' Works through the local database connection, passing PrintSeq and the DBMS type.
        Dim rep = New cRuleQryRepo
        rep.ConnectLocal(SharedState.ConnectionState.db, "")
        rep.ConvertAttchFldToRule(qryRuls, PrintSeq, True, SharedState.ConnectionState.dbmsType)
    End Sub


    ''' <summary>
    ''' Merges query, insert and base rules into one list, sorts it with CompareAppOrder and hands
    ''' it to a new rule agent. QueryRules and InsertRules must not be Nothing here because ToArray
    ''' is called on them; BaseRules may be.
    ''' </summary>
    Private Sub InitRuleAgent()
        Dim rules As List(Of cRuleBase) = New List(Of cRuleBase)

        _ruleAgent = New cRuleAgent

        _rules = New cRules
        '同一条规则可以触发多个单元格。
        '将所有类型的规则全集连接起来
        rules.AddRange(QueryRules.ToArray)
        rules.AddRange(InsertRules.ToArray)
        If BaseRules IsNot Nothing Then rules.AddRange(BaseRules.ToArray)
        rules.Sort(AddressOf CompareAppOrder)
        _rules.AddRange(rules)
        With _ruleAgent
            .Connect(SharedState.ConnectionState, "", ConnectionString)
            .InitForApp(Path, SharedState.ConnectionState.loginInfo.userId, UserName, _caseKey, SessionKey, Nothing, _rules, True)
        End With
    End Sub

    ''' <summary>
    ''' 获取Barcode（json解析格式）信息
    ''' </summary>
    ''' <param name="rttid"></param>
    Private Sub LoadTriggerBarcodes(ByVal rttid As String)
        ' Maps each field bound to a JSON-parsing barcode field to the list of those barcode
        ' fields, and collects refresh info into CachedNames and CachedValues.
        Dim par As New cESParams
        Dim rst As CLDBCommon.IESRecordset
        Dim sql As String
        Dim rtfid As String, fldStr As String, tblId As String

        '准备逻辑SQL
        sql = "select b.bindRttId,b.bindRtfId,b.rtfId,c.style,c.headmark,b.rttId,a.StdValRefresh from ES_v_RTFS a,ES_v_RTFIDBIND b,ES_v_RTFS c"
        sql &= "  where a.rtId = ? and a.stdType = " & CESEnum_StdType.sdbarcode
        sql &= " and a.useTypeOf2dBarcode = " & CESEnum_BarcodeTypeOfFld.jsonParseRt
        sql &= " and a.rtfId = b.rtfId and c.rtfId = b.bindRtfId"
        sql &= " order by a.rttId,a.rtfId,b.no"     '用户在界面中关联数据表字段的次序

        '设置逻辑SQL的参数
        DBHelper.SetCol(par, "rtId", Path, ESDataTypes.text, False, Nothing, False, -1)

        'Run the LogicSql by DBA
        CachedValues = New Dictionary(Of String, String)
        ' The caches are reset before the query, so they are empty when no rows come back.
        CachedNames = ""
        tblId = ""
        fldStr = ""
        rtfid = ""
        rst = Nothing
        rst = DBHelper.CreateDba2Local(ConnectionString, "").ExecQuery(sql, par, Nothing)       '返回相关Barcode（json解析格式）信息
        Using rst
            ' With no rows, no field's triggerBarcode is changed.
            If rst.eof Then Exit Sub
            Dim rttfid1 As String, rttid1 As String, rtfs As String
            Dim dic1 As Dictionary(Of String, String)
            dic1 = New Dictionary(Of String, String)
            Do While Not rst.eof
                ' Key of the bound field. Example: bindRttId 12 in a cross table with headmark 2
                ' and bindRtfId 30 gives "T12_2.F30"; a non-cross table gives "T12.F30".
                rttfid1 = "T" & rst.fields("bindRttId") & IIf(rst.fields("style") = CESEnum_TabStyle.cross, "_" & rst.fields("headmark"), "") _
                                    & "." & "F" & rst.fields("bindRtfId")     '绑定的表．字段代码
                rttid1 = "T" & rst.fields("rttId") & ".F" & rst.fields("rtfId")     '字段（绑定的jsonParseRt类型字段）
                ' Several barcode fields bound to the same field are gathered into one
                ' comma-separated value, in the query's order.
                If dic1.ContainsKey(rttfid1) Then
                    rtfs = dic1(rttfid1)
                    PubFunc.AppItemToList(rttid1, rtfs, ",", False)
                    dic1(rttfid1) = rtfs
                Else
                    dic1.Add(rttfid1, rttid1)
                End If
                ' Only rows with StdValRefresh above 0 feed the caches: the bound table key goes
                ' into CachedNames and the barcode field code is listed under its own table key
                ' "T<rttId>" in CachedValues.
                If rst.fields("StdValRefresh", 0) > 0 Then
                    PubFunc.AppItemToList("T" & rst.fields("bindRttId") & IIf(rst.fields("style") = CESEnum_TabStyle.cross, "_" & rst.fields("headmark"), ""), CachedNames, ",", False)      '绑定的表．字段代码
                    tblId = "T" & rst.fields("rttId")
                    rtfid = "F" & rst.fields("rtfId")     '字段（绑定的jsonParseRt类型字段）
                    If CachedValues.ContainsKey(tblId) Then
                        fldStr = CachedValues(tblId)
                        PubFunc.AppItemToList(rtfid, fldStr, ",", False)
                        CachedValues(tblId) = fldStr
                    Else
                        CachedValues.Add(tblId, rtfid)
                    End If
                End If
                rst.MoveNext()
            Loop
            For Each k As String In dic1.Keys
                ' The key is split at "." into the table key used on _tables and the field key
                ' used on that table.
                Dim f As XlField = _tables.Item(Split(k, ".")(0))(Split(k, ".")(1))
                f.triggerBarcode = dic1(k)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' 获取自增字段的信息：需要做值的自动生成（包括业务项目号），同时也表示修改后需要发ws消息
    ''' </summary>
    ''' <param name="rtIds">本次解析的全部报表，彼此按逗号间隔</param>
    ''' <remarks>
    ''' 每一个字段，只能绑定一个需要自动生成的字段
    ''' 每一个表，可以有多个需要自动生成的字段
    ''' </remarks>
    Private Sub LoadAutoIdTriggers(ByVal rtIds As String)
        ' Same mapping as LoadTriggerBarcodes, but for fields whose value is generated
        ' automatically; the result goes to triggerAutoId.
        Dim par As New cESParams
        Dim rst As CLDBCommon.IESRecordset
        Dim sql As String

        '准备逻辑SQL
        sql = "select b.bindRttId,b.bindRtfId,b.rtfId,c.style,c.headmark,b.rttId from ES_v_RTFS a,ES_v_RTFIDBIND b,ES_v_RTFS c"
        sql &= "  where a.rtId = ? and a.stdType = " & CESEnum_StdType.sdAutoIdGen
        sql &= " and a.autoIdGen = " & CESEnum_AutoIdGen.fldGenResult
        sql &= " and a.rtfId = b.rtfId and c.rtfId = b.bindRtfId"
        ' "*" means no restriction. Otherwise each comma item is parsed as a whole number and
        ' non-numeric items are dropped, so only digits reach the SQL text: "3, x,15" becomes "in
        ' (3,15)", applied to a.rtfId.
        If rtIds <> "*" Then
            Dim ids As New List(Of String)
            For Each s As String In Split(rtIds, ",")
                Dim n As Long
                If Long.TryParse(Trim(s), n) Then ids.Add(CStr(n))
            Next
            sql &= " and a.rtfId in (" & String.Join(",", ids) & ")"
        End If

        sql &= " order by a.rttId,a.rtfId,b.no"     '用户在界面中关联数据表字段的次序

        '设置逻辑SQL的参数
        DBHelper.SetCol(par, "rtId", Path, ESDataTypes.text, False, Nothing, False, -1)

        'Run the LogicSql by DBA
        rst = DBHelper.CreateDba2Local(ConnectionString, "").ExecQuery(sql, par, Nothing)
        Using rst
            If rst.eof Then Exit Sub
            Dim rttfid As String, rttid As String
            Dim dic1 As Dictionary(Of String, String)
            Dim rtfs As String
            dic1 = New Dictionary(Of String, String)
            Do While Not rst.eof
                ' Columns are read by position in the select order: 0 bindRttId, 1 bindRtfId, 2
                ' rtfId, 3 style, 4 headmark, 5 rttId.
                rttfid = "T" & rst.fields(0) & IIf(rst.fields(3) = CESEnum_TabStyle.cross, "_" & rst.fields(4), "") _
                                    & "." & "F" & rst.fields(1)     '绑定的表．字段代码
                rttid = "T" & rst.fields(5) & ".F" & rst.fields(2) '字段要发wsMsg，rtfid不能有重复
                '设置Rtf中条件字段及值信息
                If dic1.ContainsKey(rttfid) Then
                    rtfs = dic1(rttfid)
                    PubFunc.AppItemToList(rttid, rtfs, ",", False)
                    dic1(rttfid) = rtfs
                Else
                    dic1.Add(rttfid, rttid)
                End If
                rst.MoveNext()
            Loop
            For Each k As String In dic1.Keys
                Dim f As XlField = _tables.Item(Split(k, ".")(0))(Split(k, ".")(1))
                f.triggerAutoId = dic1(k)
            Next
        End Using
    End Sub


    ''' <summary>
    ''' Builds, for each field, the comma-separated IDs of the rules it triggers, from two sources
    ''' joined by a union: query rules of the four evaluation types, and update rules with
    ''' updAstPar.
    ''' </summary>
    Private Sub LoadTriggerRules()
        Dim par As New cESParams
        Dim rst As CLDBCommon.IESRecordset
        Dim sql As String
        Dim rtfs As String

        '准备逻辑SQL
        sql = "select rf.rttId,rf.rtfId,r.ruleId,rf.style,rf.headmark,r.AppOrder"
        sql &= " From ES_v_Rtfs rf, ES_RuleRel_Rtfs rela, ES_v_RuleQry r"
        sql &= " where r.rtId=?"
        sql &= " and r.ruleType in(" & CESEnum_RuleType.evalueExp & "," & CESEnum_RuleType.evalExclusive & "," & CESEnum_RuleType.evalFillDefault & "," & CESEnum_RuleType.evalCallProcedure & ")"
        ' AND binds tighter than OR: a rule matches if its op contains DinExpCheck, or if it
        ' contains DinReturnValByCheck and its StartCondSpec mentions this field's "F<rtfId>".
        sql &= " and (r.op like ? or r.op like ? and r.StartCondSpec like '%F'||rf.RtfId||'%') "
        sql &= " and r.op not like ? "
        sql &= " and r.ruleId=rela.ruleId and rela.rtfId=rf.rtfid "

        '设置逻辑SQL的参数
        DBHelper.SetCol(par, "rtId", Path, ESDataTypes.text, False, Nothing, False, -1)
        ' Parameters are positional, so the SetCol calls must follow the "?" order in the final
        ' SQL: rtId, op, op2, op3, optional tid, then rtId, op, op1, optional tid.
        DBHelper.SetCol(par, "op", "%" & CESEnum_EvalEvent.DinExpCheck & "%", ESDataTypes.text, False, Nothing, False, -1)
        DBHelper.SetCol(par, "op2", "%" & CESEnum_EvalEvent.DinReturnValByCheck & "%", ESDataTypes.text, False, Nothing, False, -1)
        DBHelper.SetCol(par, "op3", "%" & CESEnum_EvalEvent.updPreview & "%", ESDataTypes.text, False, Nothing, False, -1)
        If PrintSeq > 0 Then
            DBHelper.SetCol(par, "tid", PrintSeq, ESDataTypes.num, False, Nothing, False, -1)
            ' The tid parameter is added right after its clause so its position stays in step with
            ' the "?" markers.
            sql &= "and exists (select * from ES_WftRules _t where _t.tid= ? and _t.ruleId=r.ruleId) "
        End If
        sql &= " union "
        sql &= " select rf.RttId, rf.RtfId, r.RuleId, rf.Style, rf.HeadMark, r.AppOrder"
        sql &= " from ES_v_Rtfs rf, ES_RuleRel_Rtfs rela, ES_v_AllUpdRules r"
        sql &= " where r.rtId=?"
        sql &= " and r.op like ? "
        sql &= " and r.op not like ? "
        sql &= " and r.ruleId=rela.ruleId and rela.rtfId=rf.rtfid "

        '设置逻辑SQL的参数
        DBHelper.SetCol(par, "rtId", Path, ESDataTypes.text, False, Nothing, False, -1)
        DBHelper.SetCol(par, "op", "%" & CESEnum_EvalEvent.updAstPar & "%", ESDataTypes.text, False, Nothing, False, -1)
        DBHelper.SetCol(par, "op1", "%" & CESEnum_EvalEvent.updPreview & "%", ESDataTypes.text, False, Nothing, False, -1)
        If PrintSeq > 0 Then
            DBHelper.SetCol(par, "tid", PrintSeq, ESDataTypes.num, False, Nothing, False, -1)
            sql &= " and exists (select * from ES_WftRules _t where _t.tid= ? and _t.ruleId=r.ruleId) "
        End If

        '以下顺序不能错
        sql = "select RttId,RtfId,RuleId,Style,HeadMark,AppOrder from (" & sql & ") q"
        sql &= " order by q.rttId,q.rtfId,q.appOrder"                               'AppOrder排序

        'Run the LogicSql by DBA
        rst = DBHelper.CreateDba2Local(ConnectionString, "").ExecQuery(sql, par, Nothing)
        Using rst
            If rst.eof Then Exit Sub
            Dim rttid1 As String
            Dim dic1 As Dictionary(Of String, String)
            dic1 = New Dictionary(Of String, String)
            Do While Not rst.eof
                rttid1 = "T" & rst.fields(0) & IIf(rst.fields(3) = CESEnum_TabStyle.cross, "_" & rst.fields(4), "") _
                                   & "." & "F" & rst.fields(1)
                If dic1.ContainsKey(rttid1) Then
                    ' Example: field "T3.F8" with rule 41 (AppOrder 1) and rule 17 (AppOrder 2)
                    ' ends up with "41,17".
                    rtfs = dic1(rttid1) & "," & rst.fields(2)
                    dic1(rttid1) = rtfs
                Else
                    dic1.Add(rttid1, rst.fields(2))
                End If
                rst.MoveNext()
            Loop
            For Each k As String In dic1.Keys
                Dim f As XlField = _tables.Item(Split(k, ".")(0))(Split(k, ".")(1))
                f.triggerRule = dic1(k)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' 执行 所有语句型的单元格公式。有变量的修改时都要执行
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AppendQueryRules(ByVal fs As String)
        ' Adds each query rule to the agent whose comma-separated Op shares at least one item with
        ' fs; Op "a,b" and fs "b,c" match on "b".
        If QueryRules.Count = 0 Then Exit Sub
        For i As Integer = 0 To QueryRules.Count - 1 '读加载的所有条件

            If PubFunc.SetsHasIntersection(QueryRules.Item(i).Op, fs, ",") Then
                _ruleAgent.AppendRuleObj(QueryRules.Item(i), True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads the template once and keeps it in _template; later calls return the cached object
    ''' without touching the database.
    ''' </summary>
    Private Function GetTemplate() As cTmp
        If _template IsNot Nothing Then Return _template

        _template = _templateRepo.GetOne_Local(Path, ConnectionString)
        If _template Is Nothing Then
            ' A missing template raises the repository's own error number and text.
            Err.Raise(_templateRepo.ErrNumber, , _templateRepo.ErrDescription)
        End If

        ' Properties are filled into the template object after it is read.
        _templateRepo.GetProp_Local(ConnectionString, _template)

        Return _template
    End Function

    ''' <summary>
    ''' Stand-alone lookup of a template's name by ID and database, independent of any instance
    ''' cache; a missing template raises the repository error.
    ''' </summary>
    Public Shared Function GetTemplateName(tid As String, db As String) As String
        Dim t As cTmp = New cTmp
        Dim r As cTmpRepo = New cTmpRepo

        t = r.GetOne_Local(tid, db)
        If t Is Nothing Then
            Err.Raise(r.ErrNumber, , r.ErrDescription)
        End If

        Return t.RtName
    End Function

    Friend Sub LoadTemplateProperties()
        '获取所有模板的属性
        _formulaSettings = GetTemplate.Prop
        QueryOnly = GetTemplate.QryOnly
        FileFormat = GetTemplate.FileFormat

        '以打开表单时的主表密码为准
        If _formulaSettings.ProtectPwd = "" And ReportHelpers.SavedDirectory <> "" Then _formulaSettings.ProtectPwd = ReportHelpers.SavedDirectory

        Dim cParam As cESParams = New cESParams
        Dim rst As CLDBCommon.IESRecordset
        Dim ExSilence As Nullable(Of Boolean)

        ' ProtectedSheets is "*" for all sheets, empty for none, or otherwise a comma-separated
        ' list of sheet IDs marked ifProtect = 1 for this template, e.g. "2,5".
        If _formulaSettings.ProtectType = CESEnum_ProtectType.cpAllSheets Then
            ProtectedSheets = "*"
        ElseIf _formulaSettings.ProtectType = CESEnum_ProtectType.cpNo Then
            ProtectedSheets = ""
        Else
            ProtectedSheets = ""
            DBHelper.SetCol(cParam, "rtId", Path, ESDataTypes.text, False, Nothing, False, -1)
            DBHelper.SetCol(cParam, "ifProtect", 1, ESDataTypes.text, False, Nothing, False, -1)
            rst = DBHelper.CreateDba2Local(ConnectionString, "").SelectTable("es_tmpsheet", "sheetId", cParam, Nothing, Nothing, Nothing, ExSilence)
            Using rst
                Do While Not rst.eof
                    If Len(ProtectedSheets) > 0 Then ProtectedSheets = ProtectedSheets & ","
                    ProtectedSheets = ProtectedSheets & rst.fields(0)
                    rst.MoveNext()
                Loop
            End Using
        End If
        ' With protection off, formula locking is forced off as well.
        If _formulaSettings.ProtectType = CESEnum_ProtectType.cpNo And _formulaSettings.LockFormula = True Then
            _formulaSettings.LockFormula = False
        End If

    End Sub

    ''' <summary>
    ''' Reads the name from the cached template, loading it on first use.
    ''' </summary>
    Friend Function GetRtName() As String
        Dim s As String
        s = GetTemplate.RtName

        GetRtName = s
    End Function

    ''' <summary>
    ''' Reads fill properties for this path and print sequence; only the first returned row is used,
    ''' and with no rows FillProp keeps its earlier values.
    ''' </summary>
    Private Sub LoadFillProps()

        Dim par As cESParams
        Dim qrySet As CLDBCommon.IESRecordset
        Dim ExSilence As Nullable(Of Boolean)

        par = New cESParams
        par.SetText(0, "rtId", Path, False, False, Nothing)
        par.SetInt(1, "TId", PrintSeq, False, Nothing)
        qrySet = Dba.SelectTable("Rt_FillProp", "*", par, Nothing, Nothing, Nothing, ExSilence)

        '获取附加模板信息中的 填表属性
        Using qrySet

            If qrySet.eof Then Exit Sub
            ' The first six values are read by column position, so they depend on the table's
            ' column order.
            FillProp.FieldName = qrySet.fields(0)
            FillProp.Caption = qrySet.fields(1)
            FillProp.DataType = qrySet.fields(2)
            FillProp.DefaultValue = qrySet.fields(3)
            FillProp.Format = qrySet.fields(4)
            FillProp.Hint = qrySet.fields(5)
            ' Length is taken from the TId column and must convert to Integer.
            FillProp.Length = CInt(qrySet.fields("TId"))
            FillProp.Tag = qrySet.fields("FldsBase64")
        End Using
    End Sub

End Class
