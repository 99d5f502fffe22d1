' Turns a case workbook's configured fields into live worksheet state when the case is opened or
' reopened. OpenCase drives the sequence: it re-locates field ranges from the sheet with
' RefreshFieldRanges on a reopen, then applies rules, locks, hidden fields, drop-downs, rendering,
' pictures, links, fill prompts and workbook protection. It finishes by arming the timed query
' rules and the timed save. Link and fill-prompt placement both turn each field's range into a
' start index and count along the table's direction of growth. The rule scheduler keeps
' ScheduledRules ordered by due time; its earliest key is always the one handed to the host's
' OnTime raiser.
Imports ChnCharInfo
Imports ESCore3_x64.ESConst
Imports MetroFramework
Imports System.Data.OleDb
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms


Partial Friend Class CaseBook
    Inherits SheetExporterBase

    ''' <summary>
    ''' 标识单元格覆盖的字段
    ''' </summary>
    ''' <param name="startIndex">起始行或列</param>
    ''' <param name="count">当前数据行数或列数</param>
    ''' <remarks></remarks>
    Private Sub ApplyLinksToSheet(style As CESEnum_TabStyle, sheetId As Integer, startIndex As Integer, count As Integer)
        ' Only active tables on the given sheet that grow by row or column qualify, and within
        ' them only active fields that carry a link; each of these is passed on with the same
        ' start index and count.
        Dim xlFld As XlField
        Dim xlTab As XlTable
        For Each xlTab In _tables
            If xlTab.Status AndAlso xlTab.Style <> CESEnum_TabStyle.simple AndAlso xlTab.SheetId = sheetId Then
                Dim fldCount As Integer = xlTab.FieldNum
                Dim i As Integer
                For i = 1 To fldCount
                    xlFld = xlTab(i)
                    If xlFld.Status AndAlso xlFld.LinkType <> Enum_LinkType.cNo_Link Then
                        ApplyLinkToField(xlFld, style, startIndex, count)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <param name="startIndex">rec或col的序号,xlTab.TabFromRec的返回值</param>
    Private Sub ApplyLinkToField(fld As XlField, style As CESEnum_TabStyle, startIndex As Integer, count As Integer)
        '该链接字段当前数据行或列是否被覆盖
        Dim covered As Boolean
        covered = False
        Dim r1 As Integer
        Dim c1 As Integer
        Dim r2 As Integer
        Dim c2 As Integer
        ' For a row table the link is limited to rows startIndex through startIndex+count-1 and
        ' keeps the field's own columns; a column table mirrors this with columns.
        If style = CESEnum_TabStyle.byRow Then
            r1 = startIndex
            r2 = startIndex + count - 1
            ' Both ends must fall inside the field's rows. For example, a field on rows 5–10 with
            ' startIndex 6 and count 3 gives rows 6–8 and is linked; startIndex 9 gives rows 9–11
            ' and is skipped.
            covered = (fld.CurrentRange.Row1 <= r1 And fld.CurrentRange.Row2 >= r1) And (fld.CurrentRange.Row1 <= r2 And fld.CurrentRange.Row2 >= r2)
            If Not covered Then
                Exit Sub
            End If
            c1 = fld.CurrentRange.Column1
            c2 = fld.CurrentRange.Column2
        ElseIf style = CESEnum_TabStyle.byCol Then
            c1 = startIndex
            c2 = startIndex + count - 1
            covered = (fld.CurrentRange.Column1 <= c1 And fld.CurrentRange.Column2 >= c1) And (fld.CurrentRange.Column1 <= c2 And fld.CurrentRange.Column2 >= c2)
            If Not covered Then
                Exit Sub
            End If
            r1 = fld.CurrentRange.Row1
            r2 = fld.CurrentRange.Row2
        ElseIf style = CESEnum_TabStyle.simple Then
            r1 = fld.CurrentRange.Row1
            r2 = fld.CurrentRange.Row2
            c1 = fld.CurrentRange.Column1
            c2 = fld.CurrentRange.Column2
        End If

        ' For any other style, cross tables included, r1..c2 stay 0, so the overload below falls
        ' back to the field's whole current range.
        ApplyLinkToField(fld, r1, c1, r2, c2)
    End Sub
    Private Sub ApplyLinkToField(fld As XlField, Optional startRow As Integer = 0, Optional startCol As Integer = 0,
        Optional endRow As Integer = 0, Optional endCol As Integer = 0)
        '默认单个单元格
        If startRow = 0 Then
            startRow = fld.CurrentRange.Row1
        End If
        If endRow = 0 Then
            endRow = fld.CurrentRange.Row2
        End If
        If startCol = 0 Then
            startCol = fld.CurrentRange.Column1
        End If
        If endCol = 0 Then
            endCol = fld.CurrentRange.Column2
        End If
        ' The style call on the top-left cell comes before any link is added;
        ' SetStyleOfLinkCellOnFld is called over the full rectangle once the links exist.
        [Operator].GetStyleOfLinkCellOnFld(fld.sheetId, startRow, startCol)
        ' One link spanning the whole rectangle is added only outside the esET host, for an
        ' unmerged field, with MergeLink on. Prompt style is No in read-only, preview or for a
        ' locked field, and ByLockChange otherwise.
        If AppInstance.Host <> esEnumHostType.esET AndAlso fld.isMerge = False AndAlso TmpProperties.MergeLink Then
            [Operator].AddLink(fld.sheetId, startRow, startCol, "", "", False, True, endRow, endCol, IIf(IsReadOnlyMode OrElse IsPreview OrElse fld.isLock, CESEnum_SetPromptStyleType.No, CESEnum_SetPromptStyleType.ByLockChange))
        Else
            Dim row As Integer
            Dim col As Integer
            ' Otherwise every cell gets its own single-cell link; passing 0, 0 as the end row and
            ' column keeps each link to that one cell.
            For row = startRow To endRow
                For col = startCol To endCol
                    [Operator].AddLink(fld.sheetId, row, col, "", "", False, True, 0, 0, IIf(IsReadOnlyMode OrElse IsPreview OrElse fld.isLock, CESEnum_SetPromptStyleType.No, CESEnum_SetPromptStyleType.ByLockChange))
                Next col
            Next row
        End If
        [Operator].SetStyleOfLinkCellOnFld(fld.sheetId, startRow, startCol, endRow, endCol)
    End Sub


    ''' <summary>
    ''' 临时表，只留下字段类型及serial
    ''' </summary>
    ''' <param name="bOnlySn">只设置serial字段=1</param>
    ''' <remarks></remarks>
    Friend Sub RefreshFieldRanges(Optional bOnlySn As Boolean = True, Optional needCheckFormula As Boolean = True)
        ' Holds the result for the field just processed, so the block that shifts other tables
        ' below reads only the last field's outcome.
        Dim bSetRCByFileOk As Boolean
        bSetRCByFileOk = False
        Dim i, r1, c1, r2, c2 As Integer

        Dim fld As XlField
        Dim bAuto As Boolean
        Dim xlTab As XlTable
        Dim tabId As Integer
        Dim fldsList As String
        Dim fldC As Integer
        Dim tabR1 As Integer
        Dim tabC1 As Integer
        Dim tabR2 As Integer
        Dim tabC2 As Integer

        For i = 1 To _tables.Count()
            xlTab = _tables.Item(i)
            ' RecNum is recorded before any field is located, so a change caused by locating can
            ' be detected after the field loop.
            tabId = xlTab.RecNum
            '临时变量初始化
            fldC = 0       '有效字段数初始化
            fldsList = ""    '字段名清单
            tabR1 = 0
            tabC1 = 0
            tabR2 = 0
            tabC2 = 0

            bAuto = False
            '循环该数据表下所有字段，得到1、2行号R1、R2；1、2列号C1、C2；该数据表实有字段数FldC；该数据表实有字段name清单FldsList
            Dim j2 As Integer
            ' First pass: locate every field from the sheet and gather the table's bounding box,
            ' located-field count and comma list of field names.
            For j2 = 1 To xlTab.FieldNum
                fld = xlTab(j2)
                '称谓行号
                r1 = fld.CurrentRange.Row1
                '表头列号
                c1 = fld.CurrentRange.Column1
                '数据行号
                r2 = fld.CurrentRange.Row2
                '单元格列号
                c2 = fld.CurrentRange.Column2
                ' r1..c2 are seeded with the field's current range and handed to InitRng after
                ' this call. Whatever the call leaves in them becomes the field's new range.
                bSetRCByFileOk = [Operator].setFldRCByXlsFile(xlTab.SheetId, fld.fldId, r1, c1, r2, c2, xlTab.Style, needCheckFormula, bAuto)
                ' In this mode the field's Status follows the locate result, so a field not found
                ' on the sheet is dropped from later passes.
                If bOnlySn Then
                    fld.Status = bSetRCByFileOk
                End If
                If bSetRCByFileOk Then
                    fldC += 1 '真正定位的字段反传定位符，转入临时表用于定位整体区域
                    With fld
                        .InitRng(r1, c1, r2, c2)
                        '求整体的tabR1 tabC1 tabR2 tabC2
                        If (tabR1 = 0) Or (.CurrentRange.Row1 < tabR1) Then
                            tabR1 = .CurrentRange.Row1
                        End If
                        If (tabC1 = 0) Or (.CurrentRange.Column1 < tabC1) Then
                            tabC1 = .CurrentRange.Column1
                        End If
                        If (.CurrentRange.Row2 > tabR2) Then
                            tabR2 = .CurrentRange.Row2
                        End If
                        If (.CurrentRange.Column2 > tabC2) Then
                            tabC2 = .CurrentRange.Column2
                        End If
                        Call PubFunc.AppItemToList(.LocalName, fldsList, ",", False)
                        '改变表格式 根据规则进行锁定
                        If bOnlySn Then
                            ' Each located field's cells are locked as soon as it is placed; the
                            ' simple-style flag tells SetRngLocked how to treat the block.
                            [Operator].SetRngLocked(.sheetId, .CurrentRange.Row1, .CurrentRange.Row2, .CurrentRange.Column1, .CurrentRange.Column2, True, xlTab.Style = CESEnum_TabStyle.simple, CESEnum_SetPromptStyleType.ByLockChange)
                        End If
                    End With
                End If
            Next j2
            '按行或列插入数据,且自动重定位到本数据表首也数据尾，则调整各字段行(对表样，不调整字段的范围行号)
            If bOnlySn Then   '临时表的链接单元格或者表链字段（链接表）
                ' Second pass: in a row table every located field takes the table's full row span
                ' and keeps its own columns; a column table does the same with columns.
                If xlTab.Style = CESEnum_TabStyle.byRow OrElse (xlTab.Style = CESEnum_TabStyle.byCol) Then
                    Dim j3 As Integer
                    For j3 = 1 To xlTab.FieldNum
                        fld = xlTab(j3)
                        If fld.Status Then
                            ' Every located field of a row table gets the table's overall row span,
                            ' of a column table its overall column span. Its own columns (rows) are kept.
                            If xlTab.Style = CESEnum_TabStyle.byRow Then
                                fld.InitRng(tabR1, fld.CurrentRange.Column1, tabR2, fld.CurrentRange.Column2)
                            Else
                                fld.InitRng(fld.CurrentRange.Row1, tabC1, fld.CurrentRange.Row2, tabC2)
                            End If
                        End If
                    Next j3
                End If
            End If '此时tabR1，tabR2已改变为临时值
            ' In this mode the table takes its counts from the first pass and is switched off when
            ' no field was located; only simple tables take the bounding box as their own range.
            If bOnlySn Then
                xlTab.FieldCount = fldC
                xlTab.FldsList = fldsList
                If (fldC = 0) Then
                    xlTab.Status = False
                ElseIf (xlTab.Style = CESEnum_TabStyle.simple) Then
                    '如果是自由格式这里才需要对整体做定位，表样不进行整体都字段的定位
                    xlTab.InitRng(tabR1, tabC1, tabR2, tabC2)
                End If
            Else
                '表样
                If fldC = xlTab.FieldNum Then   '如果全部字段定位成功则生成数据表范围
                    ' Without bOnlySn the table range is set only when every field was located.
                    ' Fields are then stretched so their last row (row table) or last column
                    ' (column table) matches the table's.
                    xlTab.InitRng(tabR1, tabC1, tabR2, tabC2)
                    '表格式更新字段范围
                    If xlTab.Style = CESEnum_TabStyle.byRow Then   '如果是表格式则更新字段范围的行号
                        Dim j4 As Integer
                        For j4 = 1 To xlTab.FieldNum
                            fld = xlTab(j4)
                            With fld
                                .InitRng(.CurrentRange.Row1, .CurrentRange.Column1, xlTab.CurrentRange.Row2, .CurrentRange.Column2)
                            End With
                        Next j4
                    ElseIf xlTab.Style = CESEnum_TabStyle.byCol Then
                        Dim j4 As Integer
                        For j4 = 1 To xlTab.FieldNum
                            fld = xlTab(j4)
                            With fld
                                .InitRng(.CurrentRange.Row1, .CurrentRange.Column1, .CurrentRange.Row2, xlTab.CurrentRange.Column2)
                            End With
                        Next j4
                    End If
                End If
            End If
            ' A changed RecNum means this table grew or shrank while being located. Later fields
            ' of other tables on the same sheet must then move by the difference.
            If tabId <> xlTab.RecNum Then   '维护数据表row(column) index的，其之后的其他数据表
                '执行条件全部为true才会执行（这种情况发生的概率很概率=所有子表正在展开，都展开集合都存在）
                If bSetRCByFileOk Then
                    Dim j5 As Integer
                    For j5 = 1 To _tables.Count()
                        Dim tab5 As XlTable
                        tab5 = _tables.Item(j5)
                        '其他状态存在的表
                        If (tab5.TabId <> xlTab.TabId) And (tab5.SheetId = xlTab.SheetId) Then
                            Dim j6 As Integer
                            For j6 = 1 To tab5.FieldNum
                                fld = tab5(j6)
                                With fld
                                    If (.CurrentRange.Row1 > xlTab.CurrentRange.Row1) And (xlTab.Style = CESEnum_TabStyle.byRow) Then
                                        ' Only fields starting below this table's first row (row
                                        ' style) or right of its first column (column style) move.
                                        ' With RecNum going from 5 to 8, a field on rows 12–12
                                        ' moves to 15–15.
                                        .InitRng(.CurrentRange.Row1 + (xlTab.RecNum) - tabId, .CurrentRange.Column1, .CurrentRange.Row2 + xlTab.RecNum - tabId, .CurrentRange.Column2)
                                    ElseIf (.CurrentRange.Column1 > xlTab.CurrentRange.Column1) And (xlTab.Style = CESEnum_TabStyle.byCol) Then
                                        .InitRng(.CurrentRange.Row1, .CurrentRange.Column1 + (xlTab.RecNum) - tabId, .CurrentRange.Row2, .CurrentRange.Column2 + (xlTab.RecNum) - tabId)
                                    End If
                                End With
                            Next j6
                        End If
                    Next j5
                End If
            End If
        Next i
    End Sub


    Friend Function OpenCase(ByVal fieldIds As String, ByVal hideSpec As String, ByVal externalRules As String,
                        Optional ByRef bReopen As Boolean = False, Optional ByVal bForceRefresh As Boolean = False,
                        Optional bSyncMoveRng As Boolean = False, Optional ByVal extra As String = "",
                        Optional bDelBarcodePic As Boolean = False) As Boolean

        ' The result stays False unless every step below completes; any exception is routed to the
        ' error object and the function returns False.
        OpenCase = False
        Dim bUpdateSheet As Boolean = False
        Dim bNeedUnLockSheet As Boolean = False
        Try
            Dim pendingValues As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim cachedValueMap As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim pendingNames As String = ""
            Dim cachedNameList As String = ""
            ' Names and values cached on the object are taken over only when a cached name list
            ' exists; otherwise empty collections are passed on to the flush below.
            If Not String.IsNullOrEmpty(CachedNames) Then
                cachedNameList = CachedNames
                cachedValueMap = CachedValues
            End If
            'WATCH 2020-04-17  exit sub 121-156行功能置于此处是 不验证规则时也初始化条件
            If Not [Operator].IsEqualOrGreaterExcel2013 Then
                bNeedUnLockSheet = DisableScreenRefresh()
            End If
            bUpdateSheet = DisableEvents()
            HiddenFields = ""
            ' On a reopen the sheet may have moved rows or columns, so field and table ranges are
            ' rebuilt from the sheet before any rule or value uses them.
            If bReopen Then
                RefreshFieldRanges(True, True)
            End If
            If Not IsReadOnlyMode And Not IsPreview Then
                [Operator].LoadCellStyles() '清空输入提示区域
            End If

            '执行默认值规则
            ApplyTableValidations()
            ' 初始化条件单元格
            Me.AppendQueryRules(CStr(Interaction.Switch(IsDirty, Enum_esRuleOp.est_Locate, IsReadOnlyMode, Enum_esRuleOp.est_SetValByDft, True, Enum_esRuleOp.est_SetValByRef & IIf(AppendPicFlag, "," & CStr(Enum_esRuleOp.est_SmartRepeat), ""))))
            ' Externally supplied rules are collected into the pending and cached maps, which
            ' FlushPending applies near the end. For a dirty case not being force-refreshed, their
            ' fields are also shown at once.
            If Len(externalRules) > 0 Then '外部传入行篡改规则
                CollectRuleTriggers(externalRules, pendingValues, pendingNames, cachedValueMap, cachedNameList)
                If IsDirty And Not bForceRefresh Then
                    Me.ShowDataOnFields(externalRules, True, False, False)
                End If
            End If

            ' Locks and formula locking apply only in editable mode. Read-only and preview instead
            ' record "*" (all sheets) or nothing as ProtectedSheets, according to the
            ' protect-on-open setting.
            If Not IsReadOnlyMode And Not IsPreview Then '选择、过滤、行定位情况下保护TmpProp.LockFormula的单元格
                ApplyLocks(fieldIds, CESEnum_SetPromptStyleType.Always) '执行整个以a开头的规则
                If _formulaSettings.LockFormula AndAlso HasProtectedSheets() Then
                    LockFormulas()
                End If
            Else
                ProtectedSheets = IIf(_formulaSettings.ProtectOnOpen, "*", "")
            End If

            '执行文件外部传入条件
            If Len(hideSpec) > 0 Then
                HideFields(hideSpec)
            End If

            If Not IsReadOnlyMode And Not IsPreview Then
                ApplyDropDownSettings(True) '填背景色、删空行
            End If

            ' Tables are drawn only for a clean case or a forced refresh. A first open renders
            ' everything between the formula-cell cache init and show calls; a reopen renders only
            ' the system tables and re-shows picture-link fields.
            If Not IsDirty Or bForceRefresh Then    '刷新方式【界面上的除选择和过滤模式】
                If Not bReopen Then
                    [Operator].CacheFormulaCell_init()
                    Call RenderAllTables()
                    [Operator].CacheFormulaCell_show()
                Else
                    Call RenderSystemTables()
                    Dim picFields As String = Tables.PicLinkFlds()
                    If picFields.Length > 0 Then
                        Me.ShowDataOnFields(picFields, True, False, False)
                    End If
                End If
            End If
            DataLoader.ReservedNoOp("Open后show_pic前")
            If HasPictures Then   '显示拍照图片
                ReloadPictures(True, bDelBarcodePic, True, False, True)
            End If
            ' Temporary files are deleted only after ReloadPictures has run with the same flag.
            If bDelBarcodePic Then
                For Each f As String In TempFiles
                    File.Delete(f)
                Next
            End If
            ApplyLinks(True, bSyncMoveRng)
            If HasCharts Then   '显示图片
                ApplyFormats(True)
            End If
            ' Values gathered from external rules are written only after tables, pictures and
            ' links are in place.
            FlushPending(pendingValues, pendingNames, cachedValueMap, cachedNameList, False, Nothing, True)
            ApplyLockedLinks()
            ApplyFillPrompts(fieldIds)
            LoadFormControls()
            ProtectWorkbook(0)
            RunQueriesOnOpen()
            SaveIfTimed()
            [Operator].CachedActiveCellReselect()
            OpenCase = True
        Catch exp As Exception
            ' The exception is recorded with -1 rather than rethrown, so callers learn of a
            ' failure only through the False result.
            [Error].SetError(exp, -1)
        Finally
            If bNeedUnLockSheet Then
                EnableScreenRefresh()
            End If
            If bUpdateSheet Then
                EnableEvents()
            End If
        End Try
    End Function

#Region "定时查询,按RuleQry"

    Friend ReadOnly Property HasScheduledRules As Boolean
        Get
            ' Each key of ScheduledRules is a due time and its value a comma list of rule names.
            Return ScheduledRules.Count > 0
        End Get
    End Property

    Friend ReadOnly Property NextScheduledTime As Date
        Get
            ' Date.MinValue stands for "nothing scheduled"; otherwise key 0 is the earliest due
            ' time.
            If ScheduledRules.Count = 0 Then
                Return Date.MinValue
            End If
            Return CDate(ScheduledRules.GetKey(0))
        End Get
    End Property

    ''' <summary>
    ''' 执行定时任务，成功一个，则从清单中删除一个
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ExecuteTimedQueries(ByVal endTime As DateTime)
        ' Entries are handled in key order, and each one due at or before endTime is counted so it
        ' can be removed from the front of the list afterwards.
        If ScheduledRules.Count = 0 Then
            Exit Sub
        End If
        Try
            Dim ruleName As String
            ruleName = ""
            Dim pendingRules As String
            pendingRules = ""
            Dim ok As Boolean
            ok = True
            Dim doneCount As Integer
            doneCount = 0
            Dim timeKey As Object
            For Each timeKey In ScheduledRules.Keys
                ' A non-negative second difference means the entry is due. With keys 10:00:00,
                ' 10:00:30 and 10:01:00 and endTime 10:00:40, two entries run and the loop stops
                ' at the third.
                ok = DateDiff(DateInterval.Second, CDate(timeKey), endTime) >= 0
                If Not ok Then
                    Exit For
                End If
                ruleName = CStr(ScheduledRules.Item(timeKey))
                Dim names As String()
                names = Split(ruleName, ",")
                For Each name As String In names
                    Dim rule As cRuleQry
                    rule = QueryRules.Find(Function(q) q.RuleName = name)

                    ' A rule whose stop condition, judged after a successful run, already holds is
                    ' left out of this round; the others are merged into one comma list for a
                    ' single trigger call.
                    If Not CheckStopCondition(rule, CESEnum_RuleQryStopCondJudgeAt.AfterRuleExecSuccess) Then '满足停止条件就不执行
                        PubFunc.MergeSet(pendingRules, name, ",")   '必展开的全部待执行表名.rulename
                    End If
                Next
                doneCount += 1
            Next
            ' Due entries are removed only after the rules run. ScheduleRule skips names still
            ' present in the list, so removal must come before rescheduling.
            If Len(pendingRules) > 0 Then
                '执行的自动延迟的A后续B 自动延迟的A也会被查询出来，但查询出来但所对应的结束条件单元格不命中结束条件
                ApplyTriggerRules(pendingRules, True, False, False, Nothing, Nothing, "", Nothing, "", True)
                '已执行的全部清除
                Dim ll As Integer
                For ll = 0 To doneCount - 1
                    ScheduledRules.RemoveAt(0)
                Next
                Dim names As String()
                names = Split(pendingRules, ",")
                Dim ll2 As Integer
                '仅对执行结束条件命中的表名.rulename
                For ll2 = 0 To UBound(names)
                    ' Rescheduling skips the start condition (checkStart False); a rule stops
                    ' repeating only when its before-run stop condition holds.
                    ruleName = names(ll2)
                    Dim rule As cRuleQry
                    rule = QueryRules.Find(Function(q) q.RuleName = ruleName)

                    If Not CheckStopCondition(rule, CESEnum_RuleQryStopCondJudgeAt.BeforeRuleExec) Then   '满足停止条件就不执行
                        Call ScheduleRule(rule, False)
                    End If
                Next
            Else
                'pendingRules为空则，则所有表名.rulename都不执行，清空对应的所有定时规则
                Dim ll As Integer
                ' Nothing was eligible, so the due entries are just dropped and none of those
                ' rules is rescheduled.
                For ll = 0 To doneCount - 1
                    ScheduledRules.RemoveAt(0)
                Next
            End If
            ' The host timer is re-armed for whatever entry is now first, and not at all when the
            ' list is empty.
            Call ScheduleNextTimer()
        Catch exp As Exception
            ErrorControl.EchoError(exp, -1, "xlCaseBook.ExecTimeQry", AppInstance.ExcelAppHwnd)
        End Try
    End Sub


    ''' <summary>
    ''' 修改DoTime，常用于【重打开后】后变更定时任务的规则触点
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RunQueriesOnOpen()
        Dim i As Integer
        Dim dd As cRuleQry
        For i = 0 To QueryRules.Count() - 1
            dd = QueryRules.Item(i)
            ' A rule takes part in timing when the DoTime operation code is among the entries of
            ' its comma-separated Op list.
            If PubFunc.ItemExists(CStr(Enum_esRuleOp.est_DoTime), dd.Op, ",") Then
                ScheduleRule(dd, True)
            End If
        Next
        Call ScheduleNextTimer()
    End Sub

    ''' <summary>
    ''' 只是加工定时规则，
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ScheduleRule(ByRef rule As cRuleQry, Optional ByVal checkStart As Boolean = True)
        ' The start condition is tested only when asked to; a rule already present under its name
        ' is never added a second time.
        If checkStart AndAlso Not CheckStartCondition(rule) Then
            Exit Sub
        End If
        '已在，则不再处理
        If ReportHelpers.ContainsItemInSortedList(rule.RuleName, Me.ScheduledRules) Then
            Exit Sub
        End If
        Dim pubDt As DateTime
        ' The due time is Now plus HInterval minutes, or HInterval seconds for any other unit.
        pubDt = DateAdd(IIf(rule.IntervalUnit = CESEnum_TimeUnit.esEnumTU_Minute, DateInterval.Minute, DateInterval.Second), rule.HInterval, Now)
        ' Re-adding whole seconds from midnight drops the fraction. For example, 10:00:05.7 plus
        ' 30 seconds is 10:00:35.7, which is stored as 10:00:35.
        pubDt = DateAdd(DateInterval.Second, DateDiff(DateInterval.Second, Today, pubDt), Today)
        '待执行的表名.rulename
        ReportHelpers.AddValueToSortedList(pubDt, rule.RuleName, Me.ScheduledRules)
    End Sub
    Private Sub ScheduleNextTimer()
        ' Only the earliest due time is handed to the host, together with the workbook's full path
        ' so the timer returns to this case.
        If ScheduledRules.Count() > 0 Then
            SharedState.XlMain.RaiseOnTime(CDate(ScheduledRules.GetKey(0)), FullPath)
        End If
    End Sub

    ''' <summary>
    ''' 执行结束条件
    ''' </summary>
    ''' <remarks></remarks>
    Private Function CheckStopCondition(ByVal rule As cRuleQry, ByVal judgeAt As CESEnum_RuleQryStopCondJudgeAt)
        ' The condition is checked only at the moment the rule names, and an empty spec never
        ' stops the rule.
        If rule.StopCondJudgeAt <> judgeAt Then
            Return False
        End If
        If String.IsNullOrEmpty(rule.StopCondSpec) Then
            Return False
        End If
        Try
            Dim destTab As XlTable
            ' Variables in the spec are resolved and fill data for the rule's destination table is
            ' loaded before the agent evaluates the condition.
            destTab = _tables.Item(rule.DestTabLocalName)
            Dim condition As String
            condition = _ruleAgent.getRepVar(rule.StopCondSpec)
            Call LoadFillConfig(condition, destTab.TabId, False, Nothing, True)
            If _ruleAgent.AnswerIsTrue(rule.StopCondSpec, Path, UserName, _caseKey, SessionKey) Then
                Return True
            Else
                ' An agent error is thrown here and caught just below, where it is echoed. The
                ' method then returns False, so a failed check never stops a rule.
                If _ruleAgent.ErrNumber <> 0 Then
                    Throw New ESCustomedException(_ruleAgent.ErrDescription, _ruleAgent.ErrNumber)
                End If
            End If
        Catch exp As Exception
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, -1, exp.Message, "ExecStopCond", True, False)
        End Try
        Return False
    End Function

    Private Function CheckStartCondition(ByVal rule As cRuleQry)
        '开始条件为空，可以执行
        If String.IsNullOrEmpty(rule.StartCondSpec) Then
            ' A missing start condition lets the rule be scheduled. Otherwise True is returned
            ' only when the agent answers true; evaluation errors are echoed.
            Return True
        End If
        Try
            Dim condition As String
            condition = _ruleAgent.getRepVar(rule.StartCondSpec)
            ' Table id 0 is passed here, whereas the stop condition uses the rule's destination
            ' table.
            Call LoadFillConfig(condition, 0, False, Nothing, True)
            If _ruleAgent.AnswerIsTrue(rule.StartCondSpec, Path, UserName, _caseKey, SessionKey) Then
                Return True
            Else
                If _ruleAgent.ErrNumber <> 0 Then
                    Throw New ESCustomedException(_ruleAgent.ErrDescription, _ruleAgent.ErrNumber)
                End If
            End If
        Catch exp As Exception
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, -1, exp.Message, "ExecStartCond", True, False)
        End Try
    End Function

#End Region

#Region "自动定时存盘"
    Friend ReadOnly Property LastTimingSave As Date
        Get
            Return TimingSaveTime
        End Get
    End Property

    Friend ReadOnly Property HasTimingSave As Boolean
        Get
            ' The default Date marks "no timed save scheduled".
            Return (TimingSaveTime = CDate(Nothing)) = False
        End Get
    End Property

    Friend Sub SaveOnClose(ByVal closeTime As Date)
        ' Nothing is saved unless a timed save was scheduled and the case is editable.
        If TimingSaveTime = CDate(Nothing) Then
            Exit Sub
        End If
        Try
            If IsReadOnlyMode Then
                Exit Sub
            End If
            Dim saveAs As Boolean
            saveAs = False
            ' With a print user set, the case is saved as a copy, and the last argument is
            ' switched off accordingly.
            If Not String.IsNullOrEmpty(PrintUser) Then   '审计模式下另存为
                saveAs = True
            End If
            Dim errMsg As String
            errMsg = ""
            ' Save errors come back through errMsg and are shown to the user instead of being
            ' thrown.
            SharedState.XlMain.SaveCase(False, True, False, saveAs, errMsg, Not saveAs)
            If Not String.IsNullOrEmpty(errMsg) Then
                ErrorControl.EchoMsg(errMsg)
            End If
            ' After each save the next timed save is computed and announced to the host.
            UpdateTimingSaveTime()      '下次定时存盘
            RaiseTimingSave()
        Catch exp As Exception
            Throw exp
        End Try
    End Sub

    Friend Sub SaveIfTimed()
        ' Timing is turned on only by the formula settings; when off, no save time is set, so
        ' HasTimingSave stays False.
        If _formulaSettings.TimingSave = False Then
            Exit Sub
        End If
        UpdateTimingSaveTime()
        RaiseTimingSave()
    End Sub

    Private Sub UpdateTimingSaveTime()
        ' Interval is minutes or seconds, as in ScheduleRule, and the time is likewise cut to
        ' whole seconds.
        TimingSaveTime = DateAdd(IIf(_formulaSettings.TimingSaveIntervalUnit = CESEnum_TimeUnit.esEnumTU_Minute, DateInterval.Minute, DateInterval.Second), _formulaSettings.TimingSaveInterval, Now)
        TimingSaveTime = DateAdd(DateInterval.Second, DateDiff(DateInterval.Second, Today, TimingSaveTime), Today)
    End Sub
    Private Sub RaiseTimingSave()
        SharedState.XlMain.RaiseOnTimingSave(TimingSaveTime, FullPath)
    End Sub
#End Region


    Private Sub LockFormulas()
        Dim i As Integer
        Dim j As Integer
        Dim xlTab As XlTable
        Dim fld As XlField
        For i = 1 To _tables.Count()
            xlTab = _tables.Item(i)
            ' "*" protects every sheet; otherwise the sheet id must be an item of the comma list.
            If ProtectedSheets = "*" OrElse PubFunc.ItemExists(CStr(xlTab.SheetId), ProtectedSheets, ",") Then
                For j = 1 To xlTab.FieldNum
                    fld = xlTab.Item(j)
                    '强制锁定
                    If Not fld.isLock AndAlso ([Operator].LockFormula(fld.sheetId, fld.CurrentRange.Row1, fld.CurrentRange.Column1, fld.CurrentRange.Row2, fld.CurrentRange.Column2, xlTab.Style = CESEnum_TabStyle.simple) = True) Then
                        fld.lockeFormulaDone = True
                    End If
                Next
            End If
        Next
    End Sub

    Private Function HasProtectedSheets() As Boolean
        Return Len(ProtectedSheets) > 0
    End Function

    Private Sub ApplyLockedLinks()
        ' Runs only when link cells are configured to be locked.
        If LockLinkCells = False Then
            Exit Sub
        End If
        Dim lockedSheets As Dictionary(Of String, Integer)
        lockedSheets = New Dictionary(Of String, Integer)
        Dim startIndex As Integer
        Dim count As Integer
        Dim xlTab As XlTable
        Dim fld As XlField
        For Each xlTab In _tables
            Dim fldCount As Integer
            fldCount = xlTab.FieldNum
            Dim i4 As Integer
            For i4 = 1 To fldCount
                Dim sheetId As Integer
                sheetId = xlTab.SheetId
                fld = xlTab.Item(i4)
                If fld.LinkType <> Enum_LinkType.cNo_Link Then
                    '"外部传入"取消拆分打开，避免各层单元格被锁定
                    '強制只读的话，避免将第一行锁定的话, 导致在非第一行中输入值时非法
                    If IsReadOnlyMode AndAlso Not lockedSheets.ContainsKey(CStr(sheetId)) Then
                        [Operator].SetRngLocked(sheetId, 1, 1, 1, 1, False, True, CESEnum_SetPromptStyleType.No)
                        lockedSheets.Add(CStr(sheetId), 0)
                    End If
                    ' Simple tables ignore start index and count in ApplyLinkToField, so the value
                    ' left from an earlier field does no harm. Cross tables grow by rows for
                    ' first-head fields and by columns for second-head fields.
                    If xlTab.Style = CESEnum_TabStyle.simple Then
                        count = 1
                    ElseIf (xlTab.Style = CESEnum_TabStyle.byRow) OrElse ((xlTab.Style = CESEnum_TabStyle.cross) AndAlso CInt(fld.headMark) = CInt(esTableHead.esTH_1st)) Then
                        startIndex = fld.CurrentRange.Row1
                        count = fld.CurrentRange.Row2 - startIndex + 1
                    ElseIf (xlTab.Style = CESEnum_TabStyle.byCol) OrElse ((xlTab.Style = CESEnum_TabStyle.cross) AndAlso CInt(fld.headMark) = CInt(esTableHead.esTH_2nd)) Then
                        startIndex = fld.CurrentRange.Column1
                        count = fld.CurrentRange.Column2 - startIndex + 1
                    End If
                    ' For cross tables the callee matches no style branch and links the field's
                    ' whole range, whatever start index and count were computed.
                    ApplyLinkToField(fld, xlTab.Style, startIndex, count)
                End If
            Next i4
        Next
    End Sub
    ''' <summary>
    ''' 输入提示,单元格无链接才设置
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ApplyFillPrompts(ByVal fieldIds As String)
        ' Prompts are placed only when enabled and only in editable mode; fields named in fieldIds
        ' are skipped.
        If FillPromptEnabled = False Then
            Exit Sub
        End If
        Dim xlTab As XlTable
        Dim fld As XlField
        Dim startIndex As Integer
        Dim count As Integer
        If IsReadOnlyMode = False AndAlso IsPreview = False Then
            For Each xlTab In _tables
                Dim fldCount As Integer
                fldCount = xlTab.FieldNum
                Dim i3 As Integer
                For i3 = 1 To fldCount
                    startIndex = 0
                    fld = xlTab.Item(i3)

                    If PubFunc.ItemExists(CStr(fld.fldId), fieldIds, ",") Then
                        Continue For
                    End If
                    ' Start index and count follow the same style rules as in ApplyLockedLinks.
                    ' startIndex is reset for each field, so a simple table always passes 0.
                    If Not String.IsNullOrEmpty(fld.fillPrompt) Then
                        If xlTab.Style = CESEnum_TabStyle.simple Then
                            count = 1
                        ElseIf (xlTab.Style = CESEnum_TabStyle.byRow) OrElse ((xlTab.Style = CESEnum_TabStyle.cross) AndAlso CInt(fld.headMark) = CInt(esTableHead.esTH_1st)) Then
                            startIndex = fld.CurrentRange.Row1
                            count = fld.CurrentRange.Row2 - startIndex + 1
                        ElseIf (xlTab.Style = CESEnum_TabStyle.byCol) OrElse ((xlTab.Style = CESEnum_TabStyle.cross) AndAlso CInt(fld.headMark) = CInt(esTableHead.esTH_2nd)) Then
                            startIndex = fld.CurrentRange.Column1
                            count = fld.CurrentRange.Column2 - startIndex + 1
                        End If
                        'a.填写输入提示类型   b. 第3个是表样字段的连续row index，第4个行数，表样时传入起始行号，行数1
                        CacheFillPromptRange(fld, xlTab.Style, startIndex, count)
                    End If
                Next i3
            Next
            ' The prompt cells are styled in one call after all ranges have been cached, not field
            ' by field.
            Call [Operator].SetStyleOfFillPromptCell_All()   '单元格还原必须在单元格链接状态进行
        End If
    End Sub
End Class
