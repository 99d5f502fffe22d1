' Moves case data between the database and worksheet tables for one case key (_caseKey).
' SaveFieldValues stores a field's non-empty cell values into xlCell, either for the whole field
' or for a narrowed block. The render methods and ShowDataOnFields read each table's stored record
' back and dispatch by table style to simple, row/column or cross fillers, and RenderAllTables
' first runs FillMissingRows to grow row/column tables to their record counts. Link and attachment
' fields go through SaveLinkOrPicture, which ties rows of case_pic or case_link to cell positions,
' and UpdateLinkedCases re-points those rows after records are reordered. The trigger collectors
' parse a "table:fieldIds;..." list and hand each field to CollectTriggers.
Imports ESFpCore_x64.XlConstants
Imports ESBase.ConstValue
Imports ESBase.DBStruct

Partial Friend Class CaseBook
    Inherits SheetExporterBase

#Region "单元格处理块"
    ''' <summary>
    ''' Writes the field's current cell values to xlCell, keyed by case, sheet, field and absolute
    ''' row/column. Partial updates narrow the range by table style: byRow keeps the field's columns
    ''' and takes csblk's rows, byCol keeps its rows and takes csblk's columns, and cross takes
    ''' both.
    ''' </summary>
    Private Sub SaveFieldValues(ByRef fld As XlField,
                                   ByVal ESDb As CLDBCommon.IDBAccessor,
                                   Optional ByVal isPartUpd As Boolean = False, Optional ByRef csblk As XlRange = Nothing, Optional ByVal tabStyle As CESEnum_TabStyle = CESEnum_TabStyle.byRow)
        ' Partial updates delete only the stored cells inside the narrowed range of csblk.
        Const sql_delCellVal As String = "delete from xlCell where kk=? and fldId=?"
        Dim sql As String
        Dim pms As CLDBCommon.cESParams = New CLDBCommon.cESParams
        pms.SetText(0, "kk", _caseKey)
        pms.SetText(1, "fldId", CStr(fld.fldId))
        ' The full delete runs before reading, so cells emptied since the last save leave no stale
        ' rows behind, because empty cells are never inserted below.
        If Not isPartUpd Then ESDb.ExecSql(sql_delCellVal, pms)

        Dim vrng As Object(,)
        Dim rr1 As Integer = fld.CurrentRange.Row1
        Dim rr2 As Integer = fld.CurrentRange.Row2
        Dim cc1 As Integer = fld.CurrentRange.Column1
        Dim cc2 As Integer = fld.CurrentRange.Column2
        Dim rr0 As XlRange
        '部分更新，只更新其中一个数值
        If isPartUpd Then
            If tabStyle = CESEnum_TabStyle.byRow Then
                rr1 = csblk.Row1
                rr2 = csblk.Row2
            ElseIf tabStyle = CESEnum_TabStyle.byCol Then
                cc1 = csblk.Column1
                cc2 = csblk.Column2
            ElseIf tabStyle = CESEnum_TabStyle.cross Then
                rr1 = csblk.Row1
                rr2 = csblk.Row2
                cc1 = csblk.Column1
                cc2 = csblk.Column2
            End If

            ' Works on a clone so that narrowing the range does not alter the field's own
            ' CurrentRange.
            rr0 = fld.CurrentRange.Clone
            rr0.SetRng(rr1, cc1, rr2, cc2)
            pms.SetInt(2, "r1", rr1)
            pms.SetInt(3, "r2", rr2)
            pms.SetInt(4, "c1", cc1)
            pms.SetInt(5, "c2", cc2)
            ' The range parameters are appended to the parameter set that already holds kk and
            ' fldId, matching the placeholder order of the extended statement.
            ESDb.ExecSql(sql_delCellVal & " and r between ? and ? and c between ? and ?", pms)
        Else
            rr0 = fld.CurrentRange
        End If

        ' The read array is 1-based, so its first element corresponds to row rr1 and column cc1.
        vrng = ReadRangeValue(rr0, False, True, "")
        sql = "insert into xlCell(kk,sheetId,fldId,r,c,vx)"
        sql = sql + " values (?,?,?,?,?,?)"
        ' A fresh parameter set is used because the insert has a different placeholder layout from
        ' the delete.
        pms = New CLDBCommon.cESParams
        Dim i As Integer
        Dim j As Integer
        Dim ir, ic As Integer
        ir = UBound(vrng, 1)
        ic = UBound(vrng, 2)

        For i = 1 To ir
            For j = 1 To ic
                ' Empty cells are not stored, so a missing xlCell row stands for an empty cell.
                If vrng(i, j) <> "" Then
                    pms.SetText(0, "kk", _caseKey)
                    pms.SetInt(1, "sheetId", fld.sheetId)
                    pms.SetInt(2, "fldId", fld.fldId)
                    ' Converts the array index back to sheet coordinates: with rr1 = 5, i = 1
                    ' gives r = 5 and i = 3 gives r = 7.
                    pms.SetInt(3, "r", i + rr1 - 1)
                    pms.SetInt(4, "c", j + cc1 - 1)
                    pms.SetText(5, "vx", vrng(i, j))
                    ESDb.ExecSql(sql, pms)
                End If
            Next
        Next
    End Sub
#End Region

#Region "条码事件到相关表的相关栏位"
    ''' <summary>
    ''' Each ";"-separated segment is "reportKey:fieldId,fieldId". The report key is resolved
    ''' through RtTables, its Id gives the sheet table key "T" + Id, and each report field's Id
    ''' gives the column key "F" + Id.
    ''' </summary>
    Private Sub CollectBarcodeTriggers(ByVal sheets As String, ByRef re_strFlds As Dictionary(Of String, String), ByRef errMsg As String)
        Try
            Dim fldIds As String()
            Dim arrSheets = Split(sheets, ";")
            Dim objTab As XlTable
            Dim objrpt As ESRtTable
            Dim i, j As Integer
            ' One local dictionary and key string are shared by every CollectTriggers call.
            ' re_strFlds receives the collected output in the argument position where
            ' CollectRuleTriggers passes its result dictionary.
            Dim dicStdFlds As New Dictionary(Of String, String)
            Dim str_rptKey As String
            str_rptKey = ""

            For i = 0 To UBound(arrSheets)
                objrpt = RtTables.Item(Split(arrSheets(i), ":")(0))
                objTab = _tables.Item("T" & objrpt.Id)
                fldIds = Split(Split(arrSheets(i), ":")(1), ",")
                For j = 0 To UBound(fldIds)
                    '都要先组条件，没有的，默认强制查询一次，有的，则要设置值，是否立即触发与否
                    CollectTriggers(objTab.LocalName, objTab("F" & objrpt.Fields.Item(fldIds(j)).Id), dicStdFlds, str_rptKey, re_strFlds, errMsg, "")
                Next
            Next
        Catch ex As Exception
            ' Failures are recorded on Me.Error rather than raised, so callers must inspect that
            ' error after the call.
            ErrorControl.AssignErr(Me.Error, Err.Number & "", Err.Description, "GetTriggerBarcodeOnFlds")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same segment format as the barcode variant, except that the table key and field
    ''' keys are used directly against _tables and the table. The caller's dictionaries and key
    ''' string accumulate across all segments.
    ''' </summary>
    Private Sub CollectRuleTriggers(ByVal sheets As String, ByRef re_strFlds As Dictionary(Of String, String), ByRef re_strKey As String, ByRef rst_dic As Dictionary(Of String, String), ByRef errMsg As String)
        On Error GoTo L1
        Dim fldIds As String()
        Dim arrSheets = Split(sheets, ";")
        Dim objTab As XlTable
        Dim i, j As Integer
        For i = 0 To UBound(arrSheets)
            objTab = _tables.Item(Split(arrSheets(i), ":")(0))
            fldIds = Split(Split(arrSheets(i), ":")(1), ",")
            For j = 0 To UBound(fldIds)
                CollectTriggers(objTab.LocalName, objTab(fldIds(j)), re_strFlds, re_strKey, rst_dic, errMsg, "")
            Next
        Next
L0:
        Exit Sub
L1:
        ErrorControl.AssignErr(Me.Error, Err.Number & "", Err.Description, "GetTriggerRulesOnFlds")
        ' Resume L0 clears the error state and leaves through the normal exit.
        Resume L0
    End Sub
#End Region

#Region "触发"
    ''' <summary>
    ''' 执行触发-不带if条件专用于采集
    ''' </summary>
    ''' <param name="sheets">页签如：Rpt.0:1,2,3,8,9,10,11;Rpt.1:1,2,3,4,5,6,7,8,9,10,11,12;Rpt.2:1,2,3,4,5,6,7,8,9,10,11,12</param>
    ''' <param name="isAnaly">是否ShowData解析RM，填充表头（与采集共用效果一样，但解析解决出现历史模型样表不一致，不能铺表的问题）</param>
    ''' <param name="isNotLocalCol">是否刷新本地栏目（与采集共用效果一样）</param>
    ''' <param name="isFillalysed">是否不走填表，单独屏蔽控制的功能【只影响采集】</param>
    Friend Sub ShowDataOnFields(ByVal sheets As String, Optional ByVal isAnaly As Boolean = True, Optional ByRef isNotLocalCol As Boolean = False, Optional ByVal isFillalysed As Boolean = False)
        ' Errors jump to L1, which logs them and resumes at L0, so the restore steps at L0 run on
        ' both success and failure.
        On Error GoTo L1
        Dim flgsplit As Boolean = False
        Dim handed, calused As Boolean
        ' The returned flags decide whether screen refresh and events are re-enabled at L0.
        handed = DisableScreenRefresh()
        calused = DisableEvents()
        ' The workbook is unprotected only when not analysing, and flgsplit records whether that
        ' happened so protection can be restored afterwards.
        If isAnaly = False Then
            flgsplit = UnprotectWorkbook(False)
        End If
        Dim arrSheets = Split(sheets, ";")
        Dim objTab As XlTable = Nothing
        Dim i As Integer
        Dim strfld As String

        For i = 0 To UBound(arrSheets)
            objTab = _tables.Item(Split(arrSheets(i), ":")(0))
            strfld = Split(arrSheets(i), ":")(1)
            ' When the segment key has no table, the variants with suffixes _0, _1 and _2 are
            ' tried in order. The search moves on while the field text is not found in a variant's
            ' field list, and _2 is used without that check.
            If objTab Is Nothing Then
                objTab = _tables.Item(Split(arrSheets(i), ":")(0) & "_0")
                If Not PubFunc.ItemExists(strfld, objTab.FldsList, ",") Then
                    objTab = _tables.Item(Split(arrSheets(i), ":")(0) & "_1")
                    If Not PubFunc.ItemExists(strfld, objTab.FldsList, ",") Then
                        objTab = _tables.Item(Split(arrSheets(i), ":")(0) & "_2")
                    End If
                End If
            End If

            ' Simple tables take the record path, with isAnaly passed as isNotProtect. When
            ' isNotLocalCol is set, every non-simple table, including row and column tables, goes
            ' through FillCrossTable with its fourth argument True.
            If objTab.Style = CESEnum_TabStyle.simple Then
                ApplyTableRecord(objTab, isAnaly, strfld, "", "", False, False, False, isFillalysed)
            ElseIf isNotLocalCol Then
                FillCrossTable(objTab, isAnaly, strfld, True, "", "", False, False, False, False)
            Else
                If (objTab.Style = CESEnum_TabStyle.byCol) OrElse (objTab.Style = CESEnum_TabStyle.byRow) Then
                    FillTableFields(objTab, isAnaly, strfld, "", 1, "", 0, "", False, False, False, False, False, False, isFillalysed)
                Else
                    FillCrossTable(objTab, isAnaly, strfld, False, "", "", False, False, False, isFillalysed)
                End If
            End If

        Next
L0:
        ' From here errors are ignored, so each restore step runs even if an earlier one fails;
        ' the steps undo the disabling in reverse order.
        On Error Resume Next
        If isAnaly = False Then
            If flgsplit Then ProtectWorkbook(0)
        End If
        If calused Then EnableEvents()
        If handed Then EnableScreenRefresh()
        Exit Sub
L1:
        ErrorControl.AssignErr(Me.Error, Err.Number & "", Err.Description, "showDataOnFlds")
        Resume L0
    End Sub

    ''' <summary>
    ''' 平铺表
    ''' </summary>
    Friend Sub RenderAllTables()
        Dim handed As Boolean = Nothing
        Try
            Dim i, iCount As Integer '数据表数 
            Dim objTab As XlTable
            ' Screen refresh is suspended only for Excel versions before 2013, and Finally
            ' restores it only if it was suspended here.
            If Not Me.Operator.IsEqualOrGreaterExcel2013 Then handed = DisableScreenRefresh()
            ' Row and column tables are grown to their stored record counts before any filling, so
            ' the fillers find room for every record.
            FillMissingRows(False)
            iCount = _tables.Count()

            For i = 1 To iCount
                objTab = CType(_tables.Item(i), XlTable)

                If objTab.Style = CESEnum_TabStyle.simple Then
                    ApplyTableRecord(objTab, True, "", "", "", False, False, False, False)
                ElseIf objTab.Style = CESEnum_TabStyle.cross Then
                    FillCrossTable(objTab, True, "", False, "", "", False, False, False, False)
                Else
                    ' When a status text is set and ordered values exist, row and column tables
                    ' are filled only from _orderedValues entries whose key equals the table's
                    ' local name. A table with no such entry is left unfilled in this pass.
                    If Not String.IsNullOrEmpty(SharedState.StatusText) Then
                        If Not _orderedValues Is Nothing AndAlso _orderedValues.Count > 0 Then
                            For Each key As String In _orderedValues.Keys
                                If key = objTab.LocalName Then
                                    FillNamedTable(key, _orderedValues.Item(key))
                                End If
                            Next
                        Else
                            FillTableFields(objTab, True, "", "", 1, "", 0, "", False, False, False, False, False, False, False)
                        End If

                    Else
                        FillTableFields(objTab, True, "", "", 1, "", 0, "", False, False, False, False, False, False, False)
                    End If
                End If
            Next
        Catch ex As Exception
            ' Errors are reported to the user against the Excel window rather than stored on
            ' Me.Error, and the loop stops at the failing table.
            ErrorControl.EchoError(ex, Err.Number, "ShowData", AppInstance.ExcelAppHwnd)
        Finally
            If handed Then
                EnableScreenRefresh()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' 平铺系统栏目
    ''' </summary>
    Friend Sub RenderSystemTables()
        Dim handed As Boolean = Nothing
        Try
            Dim i, iCount As Integer '数据表数 
            Dim objTab As XlTable
            If Not Me.Operator.IsEqualOrGreaterExcel2013 Then handed = DisableScreenRefresh()
            iCount = _tables.Count()

            ' Only simple tables are written; row, column and cross tables are skipped.
            For i = 1 To iCount
                objTab = CType(_tables.Item(i), XlTable)
                If objTab.Style = CESEnum_TabStyle.simple Then
                    LoadStandardValues(objTab)
                End If
            Next
        Catch ex As Exception
            ErrorControl.EchoError(ex, Err.Number, "ShowSysData", AppInstance.ExcelAppHwnd)
        Finally
            If handed Then
                EnableScreenRefresh()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' 按记录数补足表格的行或列
    ''' </summary>
    Private Sub FillMissingRows(Optional ByVal isShift As Boolean = False)
        ' Compares each row or column table's stored record count with the slots it currently has
        ' (RecNum) and adds the difference.
        Dim pms As CLDBCommon.cESParams
        Dim i, rowEnd, diff, recCount As Integer
        Dim iCount As Integer = _tables.Count()
        pms = New CLDBCommon.cESParams
        pms.SetText(0, "kk", _caseKey)
        Dim rst As CLDBCommon.IESRecordset = Nothing
        Dim objTab As XlTable
        Dim sql As String
        For i = 1 To iCount
            objTab = _tables.Item(i)
            If objTab.Style = CESEnum_TabStyle.byRow Or objTab.Style = CESEnum_TabStyle.byCol Then
                ' The count query uses the table's local name, whereas the record readers select
                ' from "T" + TabId.
                sql = "select count(*) as num from " & objTab.LocalName & " where kk=? "
                rst = Dba.ExecQuery(sql, pms)
                Using rst
                    recCount = CInt(rst.fields(0))
                End Using
                ' For example, 12 stored records against a RecNum of 10 gives diff 2, so two rows
                ' (byRow) or two columns (byCol) are added after the current last one. A zero or
                ' negative diff leaves the table unchanged.
                diff = recCount - objTab.RecNum
                If diff > 0 Then
                    rowEnd = CInt(IIf(objTab.Style = CESEnum_TabStyle.byRow, objTab.CurrentRange.Row2, objTab.CurrentRange.Column2))
                    If isShift Then
                        ShiftTablesOnSheet(objTab.Style, objTab.SheetId, rowEnd, diff, True)
                    ElseIf Not InsertRowsOrCols(objTab.Style, objTab.SheetId, rowEnd, diff, objTab, 0, True, False, False, False) Then
                        ' A failed insertion stops the whole pass, so tables after this one are
                        ' not grown.
                        Exit Sub
                    End If
                End If
            End If
        Next
    End Sub

#End Region

#Region "读取单证数据到excel的简单表"
    ''' <summary>
    ''' 回写单元格
    ''' </summary>
    Private Sub LoadStandardValues(ByRef objSheet As XlTable)
        ' Reads the case's record of the simple table and writes each data-type field's value into
        ' that field's top-left cell.
        Dim pms As New CLDBCommon.cESParams
        pms.SetText(0, "kk", _caseKey)       'kk为对象KK
        Dim rst0 As CLDBCommon.IESRecordset
        rst0 = Dba.SelectTable("T" & objSheet.TabId,
                        objSheet.FldsList,
                        pms)

        Dim vovle As Object = Nothing
        Dim stat As Boolean
        Dim fld As XlField
        Dim colName As String

        Using rst0
            ' With no record for the case, the sheet keeps whatever values it already shows.
            If rst0.eof Then
                Exit Sub
            End If

            ' Only the first record is read. Each column is matched to a field by its column name,
            ' and columns without an enabled field are skipped.
            For j As Integer = 0 To rst0.fieldCount - 1
                colName = rst0.fieldName(j)
                fld = objSheet.Item(colName)

                stat = If(fld Is Nothing, False, fld.Status)
                If stat Then
                    ' Fields of other standard types are not written here.
                    If fld.StdType = CESEnum_StdType.dataFld Then
                        vovle = rst0.fields(j, "")

                        If Not IsNothing(vovle) Then  '启用空值的状态：把数据库的空值写进去，覆盖掉模型中的值
                            Call Me.Operator.setRngVal_1(vovle, objSheet.SheetId, fld.CurrentRange.Row1, fld.CurrentRange.Column1, fld.BaseType, False, False, True, False, False)
                        End If
                    End If

                End If
            Next
        End Using

    End Sub

    ''' <summary>
    ''' 只更新变化的值完成的，记录主键 不能是文本
    ''' </summary>
    ''' <param name="objSheet">页签</param>
    Private Sub ApplyTableRecord(ByRef objSheet As XlTable, Optional ByVal isNotProtect As Boolean = False, Optional ByVal strFlds As String = "", Optional ByVal recFlds As String = "", Optional ByVal filterFlds As String = "",
                                 Optional ByVal isNotLocalCol As Boolean = False, Optional ByVal isPartUpd As Boolean = False, Optional ByVal isCalcInOrder As Boolean = False, Optional ByVal isCapture As Boolean = False)
        Dim pms As New CLDBCommon.cESParams
        pms.SetText(0, "kk", _caseKey)       'kk为对象KK

        Dim rst0 As CLDBCommon.IESRecordset
        ' Selects only strFlds when given, otherwise every field in the table's list. As in
        ' LoadStandardValues, only the first record is applied.
        rst0 = Dba.SelectTable("T" & objSheet.TabId,
                        IIf(Len(strFlds) > 0, strFlds, objSheet.FldsList),
                        pms)

        Dim vovle As Object = Nothing
        Dim isLocked As Boolean
        Dim isRunCalc As Boolean
        Dim stat As Boolean
        Dim fld As XlField
        Dim colName As String

        Using rst0
            If rst0.eof Then
                Exit Sub
            End If
            Dim tmpIsRec As Boolean
            For j As Integer = 0 To rst0.fieldCount - 1

                colName = rst0.fieldName(j)
                fld = objSheet.Item(colName)
                stat = If(fld Is Nothing, False, fld.Status)
                If stat Then
                    ' With isNotLocalCol set, only columns named in recFlds are written; without
                    ' it, every enabled field is written.
                    tmpIsRec = Me.ContainsItem(colName, recFlds, ",")

                    '当且仅当设置为过滤栏位时，不关注隐藏属性等
                    If (tmpIsRec OrElse isNotLocalCol = False) = False Then
                        Continue For
                    End If
                    Dim isFilter As Boolean = False
                    If Len(filterFlds) > 0 Then
                        isFilter = ContainsItem(colName, filterFlds, ",")
                    End If
                    vovle = rst0.fields(j, "")

                    ' For ignored fields, any non-empty stored value is replaced by the fixed text
                    ' "Base64Code" before writing.
                    If Me.IsIgnoredField(fld.fldId) AndAlso vovle <> "" Then
                        vovle = "Base64Code"
                    End If

                    '2017-07-31添加一个附件辨识
                    If fld.BaseType = CESEnum_BaseType.attachment OrElse fld.BaseType = CESEnum_BaseType.link OrElse fld.isUrl Then
                        ' Attachment cells are cleared first. SaveLinkOrPicture then ties the
                        ' stored row to this cell and may blank the value, which is copied back so
                        ' the cell shows what was actually linked.
                        If (fld.BaseType = CESEnum_BaseType.attachment) Then
                            ClearRuleRange(Enum_RuleFillOp.clear, fld.CurrentRange, False, True, True, False, False, False)
                        End If
                        Dim strVal As String = CStr(vovle)
                        SaveLinkOrPicture(objSheet, fld, strVal, 0, 0, "")
                        If strVal <> CStr(vovle) Then vovle = strVal
                    End If

                    If fld.FldSpecial Then
                        SaveCellPosition(objSheet, fld, 0, 0)
                    End If
                    If (Not IsNothing(vovle) OrElse isNotProtect = False) Then  '启用空值的状态：把数据库的空值写进去，覆盖掉模型中的值
                        ' isLocked is True only when isNotProtect is set and formula locking is
                        ' not in force for this case. IsReadOnlyCase chooses between the read-only
                        ' and the update calculation setting.
                        isLocked = IIf(isNotProtect AndAlso Not (_formulaSettings.LockFormula AndAlso IIf(IsReadOnlyCase, _formulaSettings.CalculationFormula, _formulaSettings.CalculationFormulaUpd)), True, False)
                        '锁定的值一定要计算 
                        isRunCalc = If(Not isCalcInOrder OrElse isFilter, False, True)
                        ' isRunCalc above still uses the original filter membership: it is True
                        ' only when ordered calculation is requested and the field is not a filter
                        ' field. isFilter is now reused as the flag passed on. Because And binds
                        ' tighter than Or, it is True for any field whose locType is not none, and
                        ' otherwise only for a filter field when isNotProtect is set or the link
                        ' type is comb.
                        isFilter = (isNotProtect Or fld.LinkType = Enum_LinkType.comb) And isFilter Or Not (fld.locType = CESEnum_LocType.none)
                        Me.Operator.setRngVal_1(vovle, objSheet.SheetId, fld.CurrentRange.Row1, fld.CurrentRange.Column1, fld.BaseType, isLocked, tmpIsRec, isFilter, isPartUpd, isRunCalc)
                        ' With isCapture, CaptureFieldValues is given the one-cell range just
                        ' written.
                        If isCapture Then CaptureFieldValues(fld.CurrentRange.Row1, fld.CurrentRange.Column1, fld.CurrentRange.Row1, fld.CurrentRange.Column1, fld, objSheet, Nothing)
                    End If
                End If
            Next
        End Using

    End Sub

#End Region

#Region "新方法"
    ''' <summary>
    ''' Ties a link or attachment value to its cell. It finds an active, still unplaced (r = 0) row
    ''' with that name for this field in case_pic (attachments) or case_link (everything else) and
    ''' moves it to the cell; otherwise, for non-attachments, it inserts a new url row. vovle and
    ''' url are ByRef outputs.
    ''' </summary>
    Private Sub SaveLinkOrPicture(ByRef objSheet As XlTable, ByRef fld As XlField, ByRef vovle As String,
                                     Optional ByVal r As Integer = 0, Optional ByVal c As Integer = 0, Optional ByRef url As String = "")
        Dim cR, cC As Integer
        cR = fld.CurrentRange.Row1
        cC = fld.CurrentRange.Column1
        ' r is the 1-based record index. byRow offsets the row by r - 1, byCol offsets the column
        ' by r - 1, and cross uses r for the row and c for the column; for example, Row1 = 5 and r
        ' = 3 in a byRow table gives cR = 7. Simple tables use the field's own cell.
        If objSheet.Style <> CESEnum_TabStyle.simple Then
            If objSheet.Style = CESEnum_TabStyle.byRow Then
                cR = cR + r - 1
            ElseIf objSheet.Style = CESEnum_TabStyle.byCol Then
                cC = cC + r - 1
            Else
                cR = cR + r - 1
                cC = cC + c - 1
            End If

        End If

        Dim rst As CLDBCommon.IESRecordset
        Dim tablename As String = IIf(fld.BaseType = CESEnum_BaseType.attachment, "case_pic", "case_link")
        Dim pms As New CLDBCommon.cESParams
        pms.SetText(0, "kk", _caseKey)
        pms.SetText(1, "name", vovle)
        Dim rels As String = "select  _ROWID_ as rowId,path from  " & tablename & " where kk = ? and rtfId = " & CStr(fld.fldId) & " and r = 0"

        rels = rels & " and name = ? and state = 1"
        rst = Dba.ExecQuery(rels, pms)
        Using rst
            ' Any row already placed at the target cell is deleted, but only for attachment or
            ' link base types; url fields of other types keep their existing rows there.
            If fld.BaseType = CESEnum_BaseType.attachment Or fld.BaseType = CESEnum_BaseType.link Then
                '删除旧内容
                Dim delPms As New CLDBCommon.cESParams
                delPms.SetText(0, "kk", _caseKey)
                rels = "delete from " & tablename & " where kk = ? and rtfId = " & CStr(fld.fldId) & " and r = @r and c = @c"
                rels = Replace(rels, "@r", CStr(cR))
                rels = Replace(rels, "@c", CStr(cC))
                Dba.ExecSql(rels, delPms, , False)
            End If

            ' A matched unplaced row is moved to the target cell, and its path is returned through
            ' url.
            If Not rst.eof Then
                url = rst.fieldsText("path")
                rels = "update " & tablename & " set r=@r,c=@c where kk=? and rtfId=" & CStr(fld.fldId) & " and rowId = " & rst.fields(0)
                rels = rels & " and name = ? and state = 1"
                rels = Replace(rels, "@r", CStr(cR))
                rels = Replace(rels, "@c", CStr(cC))
                Dba.ExecSql(rels, pms, , False)
            Else
                If fld.BaseType = CESEnum_BaseType.attachment Then
                    ' An attachment with no stored file is blanked, so the caller writes an empty
                    ' cell.
                    vovle = ""
                Else
                    ' A link or url value with no matching row gets a new active row of type url.
                    ' Its name, display and file name are all the value, and its path is empty.
                    If vovle <> "" Then
                        '插入附件信息
                        Dim insPms As New CLDBCommon.cESParams
                        insPms.SetText(0, "kk", _caseKey)
                        insPms.SetText(1, "name", vovle)
                        insPms.SetText(2, "display", vovle)
                        insPms.SetText(3, "fileName", vovle)
                        rels = "insert into " & tablename & "(kk,no,state,name,type,path,RtfId,sh,r,c,display,fileName)"
                        rels = rels & " values (?,'',1,?,'url','',"
                        rels = rels & CStr(fld.fldId) & "," & CStr(fld.sheetId) & "," & CStr(cR) & "," & CStr(cC)
                        rels = rels & ",?,?)"
                        Dba.ExecSql(rels, insPms, , False)
                    End If
                End If
            End If

        End Using

    End Sub


    ''' <summary>
    ''' Re-points the case_pic or case_link rows of a row or column field after its records are
    ''' reordered. For each new position i along vovle's second dimension, vovle(0, i) holds that
    ''' record's previous 1-based number.
    ''' </summary>
    Private Sub UpdateLinkedCases(ByVal objSheet As XlTable, ByVal fld As XlField, ByVal vovle As Object(,),
                                                 ByVal orginRowCount As Integer)
        Dim tablename As String = IIf(fld.BaseType = CESEnum_BaseType.attachment, "case_pic", "case_link")
        '获取附件列表 附件的行号, 要从上往下,防止在重新排序后，插入新行造成的后面的数据重新排序
        Dim pms As New CLDBCommon.cESParams
        pms.SetText(0, "kk", _caseKey)
        Dim rels As String = "select  _ROWID_ as rowId,r,c,path from  " & tablename & " where kk = ? and rtfId = " & CStr(fld.fldId) & " "
        Dim rst As CLDBCommon.IESRecordset = Dba.ExecQuery(rels, pms)
        Dim rowNo As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Try
        While Not rst.eof
            ' Each row is indexed by its "r_c" position. The snapshot is taken before any update,
            ' so moves made later in the loop cannot be mistaken for old positions. Two rows at
            ' the same position make Dictionary.Add throw.
            rowNo.Add(rst.fields("r") & "_" & rst.fields("c"), rst.fields("rowId"))
            rst.MoveNext()
        End While
        Finally
            rst.Close() '关闭连接
        End Try
        Dim i, r, selectRowNo, selectColNo As Integer
        Dim oldPos As String
        For i = 0 To UBound(vovle, 2)
            selectRowNo = fld.CurrentRange.Row1
            selectColNo = fld.CurrentRange.Column1
            r = CInt(vovle(0, i))
            oldPos = ""
            ' byRow example: with Row1 = 5, i = 0 and r = 3, the row stored at row 7 moves to row
            ' 5 in the same column; byCol does the same with columns. Other styles leave oldPos
            ' empty, which matches no key, so nothing is updated.
            If objSheet.Style = CESEnum_TabStyle.byRow Then
                selectRowNo = selectRowNo + i
                oldPos = (fld.CurrentRange.Row1 + r - 1).ToString() + "_" + selectColNo.ToString()
            ElseIf objSheet.Style = CESEnum_TabStyle.byCol Then
                selectColNo = selectColNo + i
                oldPos = selectRowNo.ToString() & "_" & (fld.CurrentRange.Column1 + r - 1).ToString

            End If

            If rowNo.ContainsKey(oldPos) Then
                ' A matched row gets its new position and is set active (state = 1). Rows at
                ' positions not listed in vovle are left as they are.
                rels = "update " & tablename & " set r=" & CStr(selectRowNo) & " ,c=" & CStr(selectColNo) & ", state=1 where kk=? and rtfId=" & CStr(fld.fldId) & " and rowId = " & CStr(rowNo(oldPos))
                Dba.ExecSql(rels, pms, , False)
            End If


        Next
    End Sub

#End Region

End Class
