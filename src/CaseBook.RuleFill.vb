' Applies the results of a query rule to its destination table on the case sheet. It clears
' destination fields, trims surplus rows, and picks a fill path by table style and by whether the
' rule has a match operation. It can also insert fixed row spans and rewrite business-table
' records. LoadFillConfig separately reads an XML fill configuration and writes or saves the
' enabled fields of each listed table. Across one pass, the clearedFields dictionary is shared by
' every method here; a field found in it is never cleared again.
Imports ESCommonClass.ComFunc
Imports ESCommonClass
Imports ESCommonClass.Enum_RuleMoveMode
Imports ESBasic
Imports ESBasic.ObjectExt

Partial Class CaseBook : Inherits SheetExporterBase

    ''内部函数
    Private Sub ApplyRuleFill(ByRef rule As cRuleQry, ByVal isWriteMode As Boolean, ByVal isBizTable As Boolean, _
         ByVal fixedRowSpans As String, ByRef clearedFields As Dictionary(Of String, Integer), ByVal limitToRange As Boolean, ByRef range As XlRange, _
         ByRef rowCount As Integer, Optional ByRef triggerFields As Dictionary(Of String, String) = Nothing, Optional ByRef triggerFieldList As String = "", Optional ByRef triggerRules As Dictionary(Of String, String) = Nothing, Optional ByRef triggerRuleList As String = "", Optional ByVal forceUserParam As Boolean = False)

        Dim fieldNames() As String
        Dim idx As Integer
        Dim hasUserParam As Boolean, sameFields As Boolean, ruleFlag As Boolean, hasPictures As Boolean
        Dim fillOp As Enum_RuleFillOp
        Dim destFields, srcFields, bindFields, selfFields, extraFields As String
        Dim recNum As Integer
        Dim table As XlTable
        Dim startRow As Integer

        destFields = "" : srcFields = ""
        bindFields = "" : selfFields = ""
        ' The fill is captured for the other editors of the case while _collectItems is set (they
        ' replay it and run no rules), or when forceUserParam asks for it.
        hasUserParam = forceUserParam OrElse _collectItems
        extraFields = ""
        ' GetRuleInfo fills every by-ref variable above. destFields and srcFields come back as
        ' comma-separated field lists, and the later SetMinus calls use them to pick destination
        ' fields that have no source.
        GetRuleInfo(rule, destFields, fillOp, srcFields, bindFields, hasPictures, ruleFlag, selfFields, extraFields)
        ' This is a plain string comparison, so the same fields listed in a different order count
        ' as different.
        sameFields = destFields = srcFields
        table = _tables.Item(rule.DestTabLocalName)
        If Not isWriteMode Then
            If fillOp = Enum_RuleFillOp.replace Or fillOp = Enum_RuleFillOp.mergeRule _
                Then
                '写入模式
                If Not clearedFields.ContainsKey(destFields) Then
                    If rule.FillManner.IfClearDataFld = True Then
                        ' The full destination list is cleared from record 1 with isWriteRule
                        ' True, and only then are the rule's rows deleted, so the deletion works
                        ' on already-emptied fields.
                        ApplyFieldFill(clearedFields, table, destFields, fillOp, limitToRange, range, 1, CESEnum_TabStyle.byRow, True, bindFields)
                        DeleteRuleRows(table, destFields, limitToRange, range)
                    End If
                End If
            Else   ''非写入模式，清除所有行，但是为了减轻清除的压力，先判断一下，看看行数与当前行的记录是否相等
                ' Surplus rows are deleted only for row- or column-oriented tables with no match
                ' operation and IfDelRow set; every other case falls to field-level clearing
                ' below.
                If (table.Style = CESEnum_TabStyle.byRow Or table.Style = CESEnum_TabStyle.byCol) And Not rule.FillManner.HasMatchOp And rule.FillManner.IfDelRow Then
                    recNum = table.RecNum
                    ' rowCount is the first record to drop. With rowCount 3, RecNum 5, a byRow
                    ' table and a first field starting at row 10, startRow is 3+10-1 = 12, and
                    ' 5-3+1 = 3 rows (12 to 14) go, which leaves records 1 and 2.
                    If rowCount <= recNum Then
                        startRow = rowCount + IIf(table.Style = CESEnum_TabStyle.byRow, table(1).CurrentRange.Row1, table(1).CurrentRange.Column1) - 1
                        ' On failure, DeleteRange leaves its number and text in [Error]; they are
                        ' raised again here so the caller stops the fill.
                        If Not DeleteRange(table.Style, startRow, recNum - rowCount + 1, table, 0, False, False) Then
                            Err.Raise([Error].ErrNumber, , [Error].ErrDescription)
                        End If
                    End If
                Else  ''清除表，表级
                    If rule.FillManner.IfClearDataFld = True Then
                        ' Only destination fields without a source are cleared, starting at record
                        ' rowCount. Those same fields are then passed on so that their trigger
                        ' fields and rules get collected.
                        ApplyFieldFill(clearedFields, table, PubFunc.SetMinus(destFields, srcFields, ","), fillOp, limitToRange, range, rowCount, CESEnum_TabStyle.byRow, False, bindFields)
                        FillFieldsFromList(PubFunc.SetMinus(destFields, srcFields, ","), table, triggerFields, triggerFieldList, triggerRules, triggerRuleList)
                    End If
                End If
            End If

        Else '整个表是写入模式
            If fillOp = Enum_RuleFillOp.replace Or fillOp = Enum_RuleFillOp.mergeRule Then
                If Not clearedFields.ContainsKey(destFields) Then '由于写入，所以必须先清除
                    If rule.FillManner.IfClearDataFld = True Then
                        ApplyFieldFill(clearedFields, table, PubFunc.SetMinus(destFields, srcFields, ","), fillOp, limitToRange, range, 1, CESEnum_TabStyle.byRow, False, bindFields)
                    End If
                End If
                ' After a replace or merge fill in this branch, drop-down settings are applied
                ' again to the sheet.
                ApplyDropDownSettings(False)
            Else '一般的规则
                'P1: 解决简单表，只有一个线程访问，最多2个记录,所以不能以2进行批量访问
                If table.Style = CESEnum_TabStyle.simple Then
                    ApplyTableRecord(table, False, destFields, srcFields, bindFields, sameFields, rule.IsNullLock, rule.IsUnLock, hasUserParam)
                Else
                    If rule.FillManner.HasMatchOp Then
                        'P3: 解决其他所有中，只有一个线程访问，最多3个记录
                        'P2: 解决有唯一匹配，保证只有一个而且可以修改唯一性匹配结果，一个线程访问，1个记录，大部分是
                        FillWithMatchOp(rule, clearedFields, limitToRange, range, rowCount, fixedRowSpans, isBizTable, hasUserParam)
                    Else
                        '业务表
                        ApplyDeleteFill(rule, clearedFields, rowCount, hasUserParam)
                    End If
                End If

                ' Pictures are reloaded only when GetRuleInfo reported that the rule carries
                ' pictures.
                If hasPictures Then
                    ReloadPictures(False, False, False, False, False)
                End If
                ' ApplyLinks runs after every ordinary fill whatever the table style, and so does
                ' the trigger collection below.
                ApplyLinks(False, False)

                ' Triggers are collected for the destination fields not filled from a source.
                FillFieldsFromList(PubFunc.SetMinus(destFields, srcFields, ","), table, triggerFields, triggerFieldList, triggerRules, triggerRuleList)
            End If
        End If

        ' Each destination field is recorded as cleared with a value of 0, so later rules in the
        ' same pass skip clearing it. The ContainsKey check matters because Dictionary.Add raises
        ' on a duplicate key.
        If Len(destFields) > 0 Then
            fieldNames = Split(destFields, ",")
            For idx = 0 To UBound(fieldNames)
                If Not clearedFields.ContainsKey(fieldNames(idx)) Then
                    clearedFields.Add(fieldNames(idx), 0)
                End If
            Next
        End If

        ' Form control values are reset at the end of every path through this method.
        ResetFormControlValues()

    End Sub

    ''' <summary>
    ''' Goes through a comma-separated field list and hands each field of the table to
    ''' CollectTriggers. That call accumulates into the caller's by-ref trigger dictionaries and
    ''' lists.
    ''' </summary>
    Private Sub FillFieldsFromList(ByVal fieldList As String, ByRef table As XlTable, _
                Optional ByRef triggerFields As Dictionary(Of String, String) = Nothing, Optional ByRef triggerFieldList As String = "", Optional ByRef triggerRules As Dictionary(Of String, String) = Nothing, Optional ByRef triggerRuleList As String = "")


        Dim fieldNames As String()
        Dim idx As Integer

        ' The early exit matters because Split on an empty string gives one empty name, and
        ' table.Item would then be asked for it.
        If Len(fieldList) = 0 Then Exit Sub
        fieldNames = Split(fieldList, ",")

        For idx = 0 To UBound(fieldNames)
            CollectTriggers(table.LocalName, table.Item(fieldNames(idx)), triggerFields, triggerFieldList, triggerRules, triggerRuleList, "")
        Next
    End Sub

    ''' <summary>
    ''' Fills a table whose rule has a match operation. It clears the destination fields that have
    ''' no source, inserts any fixed row spans, then fills through FillCrossTable. For a business
    ''' table that is not limited to a range, it also drops the marked records and refills every
    ''' field after the last record.
    ''' </summary>
    Private Sub FillWithMatchOp(ByRef rule As cRuleQry, ByRef clearedFields As Dictionary(Of String, Integer), ByVal limitToRange As Boolean, _
         ByRef range As XlRange, ByRef rowCount As Integer, ByVal fixedRowSpans As String, ByVal isBizTable As Boolean, Optional ByVal hasUserParam As Boolean = False)


        Dim ruleFlag As Boolean, hasPictures As Boolean, fillOp As Enum_RuleFillOp
        Dim insertedCount As Integer
        Dim table As XlTable = _tables.Item(rule.DestTabLocalName)
        Dim destFields, bindFields, extraFields, selfFields, srcFields As String

        destFields = "" : srcFields = ""
        selfFields = "" : bindFields = "" : extraFields = ""
        hasPictures = False : ruleFlag = False
        ' Rule details are read again here because the caller passes only the rule and not its
        ' parsed field lists.
        GetRuleInfo(rule, destFields, fillOp, srcFields, bindFields, hasPictures, ruleFlag, selfFields, extraFields)

        If rule.FillManner.IfClearDataFld Then
            ' Clearing starts at record 1 and is limited to the caller's range when limitToRange
            ' is set.
            ApplyFieldFill(clearedFields, table, PubFunc.SetMinus(destFields, srcFields, ","), fillOp, limitToRange, range, 1, CESEnum_TabStyle.byRow, False, bindFields)
        End If

        If Len(fixedRowSpans) > 0 Then
            insertedCount = 0
            InsertRowSpans(table, fixedRowSpans, insertedCount)
            ' When fixed rows were inserted, the range object is extended by the inserted count.
            ' This keeps the limited fill that follows covering the grown table.
            If limitToRange And insertedCount > 0 Then ''有固定列
                ExtendRangeEnd(range, table.Style, insertedCount)
            End If
        End If

        FillCrossTable(table, False, destFields, True, srcFields, bindFields, rule.FillManner.IfClearDataFld, rule.IsNullLock, rule.IsUnLock, hasUserParam)

        If Not limitToRange And isBizTable Then
            DeleteMarkedRecords(table) '清除所有的栈数据,只有业务表会使用
            ' rowCount is by-ref, so the caller gets back MaxRn+1, the first free record number
            ' used for the refill.
            rowCount = table.MaxRn + 1
            FillTableFields(table, False, destFields & "," & extraFields, srcFields, rowCount, bindFields, 0, "", False, False, rule.IsNullLock, rule.IsUnLock, False, False, False)
        End If

    End Sub

    ''' <summary>
    ''' Extends the end of a range by count: Row2 for byRow tables, Column2 for byCol tables. Any
    ''' other style leaves it unchanged. For example, Row2 20 with count 3 becomes 23.
    ''' </summary>
    Private Sub ExtendRangeEnd(ByRef range As XlRange, ByVal style As ESClient10.CESEnum_TabStyle, ByVal count As Integer)
        Dim rng As XlRange = range
        If style = CESEnum_TabStyle.byRow Then
            rng.Row2 = rng.Row2 + count
        ElseIf style = CESEnum_TabStyle.byCol Then
            rng.Column2 = rng.Column2 + count
        End If
        rng = Nothing
    End Sub

    '插入固定行
    Private Sub InsertRowSpans(ByRef table As XlTable, ByVal spans As String, Optional ByRef insertedCount As Integer = 0)
        ''比如，如果是第二行插入，则：由于null锁的存在，实际上是没有第二行的，就是取不到，需要判断

        Dim spanItems() As String '1:2,1
        ' calcChanged and unmerged record what this call changed, so the Finally block undoes only
        ' that.
        Dim unmerged As Boolean, calcChanged As Boolean
        Dim idx As Integer, lineCount As Integer, position As Integer, spanCount As Integer, remaining As Integer, startIndex As Integer, firstIndex As Integer
        Dim lastIndex As Integer
        ' Each span item is "start:count", a start record counted from 1 within the table and the
        ' number of rows or columns to insert there.
        spanItems = Split(spans, ",")
        lastIndex = UBound(spanItems)

        calcChanged = False : unmerged = False
        Try
            ' Merged cells in the table are split before inserting and put back in Finally.
            ' Workbook calculation stays off during the inserts.
            unmerged = UnmergeMergedFields(table)
            calcChanged = [Operator].EnableCalculation(False)
            lineCount = 0 ''记录行数
            For idx = 0 To lastIndex
                startIndex = Split(spanItems(idx), ":")(0) : spanCount = Split(spanItems(idx), ":")(1)
                ' The sheet position is the table's first row (byRow) or first column (otherwise)
                ' plus start-1. With the first row 10, the item "2:3" inserts 3 rows at row 11.
                position = IIf(table.Style = CESEnum_TabStyle.byRow, table.CurrentRange.Row1, table.CurrentRange.Column1) + startIndex - 1

                If Not InsertRowsOrCols(table.Style, table.SheetId, position, spanCount, table, position, False, True, False, False) Then ''不关心上一行，默认都拷贝
                    ' An [Error] number set by the failed insert is raised as is; otherwise a
                    ' generic error with number -1 is raised.
                    If [Error].ErrNumber <> 0 Then
                        Err.Raise([Error].ErrNumber, , [Error].ErrDescription)
                    Else
                        Err.Raise(-1, , "insert row error.")
                    End If
                End If

                lineCount = lineCount + spanCount
            Next
            ' insertedCount goes back by reference, as the total of all span counts.
            insertedCount = lineCount
            ' Links and form controls are refreshed only when rows were inserted.
            If lineCount > 0 Then
                ' Links and form controls are shifted from the table's first row or column by the
                ' total inserted count.
                ApplyLinksToSheet(table.Style, table.SheetId, IIf(table.Style = CESEnum_TabStyle.byRow, table.CurrentRange.Row1, table.CurrentRange.Column1), lineCount)
                RefreshFormControls(table.Style, table.SheetId, IIf(table.Style = CESEnum_TabStyle.byRow, table.CurrentRange.Row1, table.CurrentRange.Column1), lineCount)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Calculation is turned back on only if this call turned it off. Errors from restoring
            ' merges are swallowed so that AfterInsertRow still runs.
            If calcChanged Then [Operator].EnableCalculation(True)
            Try
                If unmerged Then RestoreMerges(table)
            Catch
            End Try
            [Operator].AfterInsertRow()
        End Try


        If lineCount = 0 Then Exit Sub
        ' MaxRn is raised by the number of inserted lines, keeping record numbering in line with
        ' the new rows.
        table.MaxRn = table.MaxRn + lineCount

        firstIndex = Split(spanItems(0), ":")(0)
        remaining = ReportHelpers.MinOf(table.RecNum - firstIndex + 1, CInt(CDbl(Split(spanItems(lastIndex), ":")(0)) - firstIndex + 1.0# + lineCount)) '从第firstIndex开始插入，那么之后的行有多少呢？

    End Sub

    ''' <summary>
    ''' Removes this case's records flagged with mark=1 from the table's database table. The case
    ''' key is bound as a parameter, and the table name is its local name.
    ''' </summary>
    Private Sub DeleteMarkedRecords(ByRef table As XlTable)
        '根据标记清除所有的Insert
        Dim params As New CLDBCommon.cESParams
        params.SetText(0, "kk", _caseKey, False, False, Nothing)
        Dba.ExecSql("delete from " & table.LocalName & " where kk=? and mark=1 ", params, Nothing, False, Nothing)
    End Sub

    ''' <summary>
    ''' Fills a table that has no match operation. A cross table first has all fields of its info
    ''' table cleared. The rule's own fields are cleared next, then FillTableFields writes the rows,
    ''' deleting rows when IfDelRow is set.
    ''' </summary>
    Private Sub ApplyDeleteFill(ByRef rule As cRuleQry, ByRef clearedFields As Dictionary(Of String, Integer), ByRef rowCount As Integer, Optional ByVal hasUserParam As Boolean = False)
        Dim ruleFlag As Boolean, hasPictures As Boolean, fillOp As Enum_RuleFillOp, recNum As Integer
        Dim infoTable As XlTable, table As XlTable
        Dim destFields, srcFields, bindFields, selfFields, extraFields As String

        destFields = "" : srcFields = ""
        bindFields = "" : selfFields = "" : extraFields = ""
        hasPictures = False : ruleFlag = False
        GetRuleInfo(rule, destFields, fillOp, srcFields, bindFields, hasPictures, ruleFlag, selfFields, extraFields)

        table = _tables.Item(rule.DestTabLocalName)
        If table.IsCross And rule.FillManner.IfClearDataFld Then
            ' The info table of a cross table is found by the naming pattern T<TabId>_0.
            infoTable = _tables.Item("T" & table.TabId & "_0")
            ApplyFieldFill(clearedFields, infoTable, infoTable.FldsList, fillOp, False, Nothing, rowCount, table.Style, False, bindFields)
        End If

        '清除当前表的自己数据字段，在写入之前清除？在此是不是稍微慢了滴
        If Len(selfFields) > 0 And rule.FillManner.IfClearDataFld Then
            ApplyFieldFill(clearedFields, table, selfFields, fillOp, False, Nothing, rowCount, CESEnum_TabStyle.byRow, False, bindFields)
        End If
        ''只准备锁定一些字段，大部分字段留给addnew之后再锁定
        FillTableFields(table, False, destFields, srcFields, rowCount, bindFields, 0, "", rule.FillManner.IfDelRow, False, rule.IsNullLock, rule.IsUnLock, False, False, hasUserParam)
        ' RecNum is read after the fill, so this compares the records now present with rowCount.
        recNum = table.RecNum
        ''若行数减少了
        If rowCount <= recNum Then
            ' When surplus records remain and rows are not deleted, their non-source destination
            ' fields are cleared from record rowCount on instead. With rowCount 4 and RecNum 6,
            ' records 4 to 6 are emptied.
            If Not rule.FillManner.IfDelRow And rule.FillManner.IfClearDataFld Then
                ApplyFieldFill(clearedFields, table, PubFunc.SetMinus(destFields, srcFields, ","), fillOp, False, Nothing, rowCount, CESEnum_TabStyle.byRow, False, bindFields)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads an XML fill configuration. A child node with no children of its own lists tables and
    ''' "tab|field" pairs whose enabled fields are saved per table. A node with children names one
    ''' table and its field ids, and that data is written through WriteTableData.
    ''' </summary>
    Friend Sub LoadFillConfig(ByVal configXml As String, Optional ByVal tabId As Integer = 0, Optional ByVal limitToTab As Boolean = False, Optional ByRef range As XlRange = Nothing, Optional ByVal writeFlag As Boolean = False)
        Dim fieldParts() As String '1,2
        Dim fieldIds() As String
        Dim tabIds() As String
        Dim isEnabled As Boolean
        Dim fieldSets As Hashtable '一个表中需要锁定的所有字段
        Dim idx, nodeTabId, idx2, upper As Integer
        Dim field As XlField
        Dim child As System.Xml.XmlElement
        Dim table As XlTable
        Dim node As System.Xml.XmlElement
        Dim fieldName, fieldList, lockedFields, tabKey, fieldItem, tableName As String
        Dim fieldNames() As String
        '解析条件,1.先锁定表

        If Len(configXml) = 0 Then Exit Sub

        ' Fill-prompt cell styles are cleared before the loop. They are set again at the end only
        ' if the loop finishes without raising.
        [Operator].ClearStyleOfFillPromptCell_All()

        ' With no resolver, LoadXml does not fetch external resources that the XML refers to.
        Document.XmlResolver = Nothing
        Document.LoadXml(configXml)

        '<TAB id="68|503" fid="68|1008,68|1010|1,503|1234" >
        ''先锁主表，固定行的表，而且字段明确
        For Each node In Document.DocumentElement.ChildNodes
            '如果是固定行，就先不锁，为了防止有的模板的数据行固定，但是当前规则填充的行是多行，这样重复锁定
            If Not node.HasChildNodes Then
                ' id holds comma-separated table keys. fid holds "tab|field" items such as
                ' "68|1008", which maps to table T68 and field F1008.
                tabIds = Split(node.GetAttribute("id"), ",")
                fieldIds = Split(node.GetAttribute("fid"), ",")
                fieldSets = New Hashtable

                '（1）初始化需要锁定的每个表所包含的所有字段
                For Each tabKey In tabIds
                    ' Hashtable.Add raises if the same table key appears twice in id.
                    fieldSets.Add(tabKey, "")
                Next

                ''（2）生成要锁定的字段集hashtable
                For Each fieldItem In fieldIds

                    '68_1008 只有表ID的是整表删除
                    fieldParts = Split(fieldItem, "|")

                    tabKey = fieldParts(0) : fieldName = "F" & fieldParts(1)
                    tableName = "T" & tabKey

                    table = _tables.Item(tableName)

                    '生成要锁定的表和字段的集合，出错就是没有连一起的
                    If Not table Is Nothing Then
                        field = table.Item(fieldName)
                        ''如果控制字段已经被禁止录入，则无需对这个表锁定
                        If Not field Is Nothing Then
                            ' A field is added to its table's set only when it exists and its
                            ' Status is true.
                            isEnabled = field.Status
                            If isEnabled Then
                                fieldSets.Item(tabKey) = PubFunc.AppItemToList(fieldName, fieldSets.Item(tabKey), ",", False)
                            End If
                        End If
                    End If

                Next
                ''（3）根据锁定的每个表的字段集合进行锁定
                For idx = 0 To UBound(tabIds)
                    tableName = "T" & tabIds(idx)
                    If Not _tables.Exists(tableName) Then
                        ' The error names the missing table by the word at the same position in
                        ' the node's space-separated name attribute.
                        Err.Raise(-1, , ESClient10.ErrorControl.GetErrMsg(Localizer.LoadText("R28606"), Split(node.GetAttribute("name"), " ")(idx)))
                    End If

                    '生成锁定的字段集
                    table = _tables.Item(tableName)
                    ' Two ids for the same table share one Hashtable entry, so both get the same
                    ' field set.
                    fieldList = fieldSets.Item(tabIds(idx)) ''有可能两个相同的表锁定不同的字段

                    SaveTableRows(table, fieldList, False)
                Next

                '有子表的，也是二级表头没有的，需要锁定所有的父表和子表，应该放到所有的后面加
            Else '需要插入行的表，既有主表也有子表，那么要循环，从3次到1次，表示所有的主表，所有的子表，子表中的数据记录都插入也行
                ' For nodes with children, id is a single numeric table id. A headMark attribute
                ' adds a suffix, so id 603 with headMark 1 looks up T603_1.
                nodeTabId = CInt(node.GetAttribute("id"))
                tableName = "T" & nodeTabId
                fieldList = ""
                '20100423为了导出明细表里的数据，就用tab id来作为标记
                '由于要同时插入多个表，所以每个表的603 603_1等必须是一样的，才能标记
                If Not node.Attributes.GetNamedItem("headMark") Is Nothing Then
                    tableName = tableName & "_" & node.GetAttribute("headMark")
                End If
                If _tables.Exists(tableName) Then
                    table = _tables.Item(tableName)

                    ''循环当前规则的所有字段以及所有值表的所有数据，这样方便于写入模式，不写入，然后将数据都写出去
                    For Each child In node.ChildNodes
                        ' Only positive child ids are treated as field ids.
                        If CDbl(child.GetAttribute("id")) > 0 Then
                            field = table.Item("F" & child.GetAttribute("id")) ''小于0大于-2的是特殊用法
                            isEnabled = Not (field Is Nothing)
                            If isEnabled Then
                                isEnabled = field.Status
                            End If
                            If isEnabled Then
                                PubFunc.AppItemToList("F" & child.GetAttribute("id"), fieldList, ",", False)
                            End If
                        End If
                    Next
                    '插入多表的行，根据每个表存储：P1,P2,P3,PR
                    If Not WriteTableData(table, fieldList, limitToTab And table.TabId = tabId, range, writeFlag, False) Then
                        Err.Raise([Error].ErrNumber, , [Error].ErrDescription)
                    End If

                Else '''只关心值表的锁定，主表在前面的N个会锁定
                    '所有的字段
                    For Each child In node.ChildNodes
                        If CDbl(child.GetAttribute("id")) > 0 Then
                            PubFunc.AppItemToList("F" & child.GetAttribute("id"), fieldList, ",", False)
                        End If
                    Next

                    ' When the plain table name does not exist, the three tables T<id>_0, _1 and
                    ' _2 must all exist; any missing one raises.
                    For idx = 0 To 2
                        tableName = "T" & nodeTabId & "_" & idx
                        If Not _tables.Exists(tableName) Then
                            Err.Raise(-1, , ESClient10.ErrorControl.GetErrMsg(Localizer.LoadText("R28607"), node.GetAttribute("name")))
                        End If
                        table = _tables.Item(tableName)
                        lockedFields = ""
                        If Len(fieldList) > 0 Then ''固定行已锁定的所有字段，应用于解锁

                            fieldNames = Split(fieldList, ",")
                            upper = UBound(fieldNames)
                            For idx2 = 0 To upper
                                fieldName = fieldNames(idx2)
                                field = table.Item(fieldName)
                                isEnabled = Not (field Is Nothing)
                                If isEnabled Then
                                    isEnabled = field.Status
                                End If
                                If isEnabled Then
                                    PubFunc.AppItemToList(fieldName, lockedFields, ",", False)
                                End If
                            Next
                        End If
                        ' Fields found enabled in one of these tables are removed from fieldList,
                        ' so a later suffix table is not given the same field again.
                        If Len(lockedFields) > 0 Then fieldList = PubFunc.SetMinus(fieldList, lockedFields, ",")
                        ''都锁定多行，把info和item的所有记录的所有字段都锁定了，行没有锁定。只有item中的多个记录的固定字段都锁定
                        If Not WriteTableData(table, lockedFields, limitToTab And table.TabId = tabId, range, writeFlag, False) Then
                            Err.Raise([Error].ErrNumber, , [Error].ErrDescription)
                        End If
                    Next
                End If
            End If
        Next
        [Operator].SetStyleOfFillPromptCell_All()

    End Sub

    ''' <summary>
    ''' Clears the listed fields of a table through ClearRuleRange, skipping any field already in
    ''' clearedFields. It does not add to clearedFields itself; ApplyRuleFill does that. Each
    ''' field's range can be narrowed to a limit range or shifted for repeated tables.
    ''' </summary>
    Private Sub ApplyFieldFill(ByRef clearedFields As Dictionary(Of String, Integer), ByRef table As XlTable, ByVal fieldList As String, Optional ByVal fillOp As Enum_RuleFillOp = 0, Optional ByVal limitToRange As Boolean = False, Optional ByRef range As XlRange = Nothing, Optional ByVal repeatIndex As Integer = 1, Optional ByVal repeatStyle As CESEnum_TabStyle = CESEnum_TabStyle.byRow, Optional ByVal isWriteRule As Boolean = False, Optional ByVal bindFields As String = "")
        ''20120703,由于要从对应文件中导入，所以如果有rng，则表明范围已知，这样可以从对应文件中将所有的数据全部读出来
        ''表内清空数据，不关心引用类型
        Dim fieldNames() As String
        Dim idx As Integer
        Dim field As XlField
        Dim fieldRange As XlRange
        Dim fieldName As String

        '2010-04-01 如果是其他表关联过来的，则根据关系取出涉及到的数据，如果是本表自关联的，则需要取出所有的数据，而且还不能将所有的数据放到内存中
        If Len(fieldList) = 0 Then Exit Sub '来源字段没有建立映射
        fieldNames = Split(fieldList, ",")
        For idx = 0 To UBound(fieldNames)
            fieldName = fieldNames(idx)
            If Not clearedFields.ContainsKey(fieldName) Then
                field = table.Item(fieldName) ''源字段
                ' The range is cloned so that narrowing or shifting it leaves the field's own
                ' CurrentRange unchanged.
                fieldRange = field.CurrentRange.Clone
                If table.Style <> CESEnum_TabStyle.simple Then
                    If limitToRange Then
                        If table.Style = CESEnum_TabStyle.byRow Then
                            ' The field range is intersected with the limit range. For example,
                            ' rows 5-50 against a range of rows 10-20 give rows 10-20.
                            fieldRange.Row1 = ReportHelpers.MaxOf(fieldRange.Row1, range.Row1)
                            fieldRange.Row2 = ReportHelpers.MinOf(fieldRange.Row2, range.Row2)
                        ElseIf table.Style = CESEnum_TabStyle.byCol Then
                            fieldRange.Column1 = ReportHelpers.MaxOf(fieldRange.Column1, range.Column1)
                            fieldRange.Column2 = ReportHelpers.MinOf(fieldRange.Column2, range.Column2)
                        ElseIf table.Style = CESEnum_TabStyle.cross Then
                            fieldRange.Row1 = ReportHelpers.MaxOf(fieldRange.Row1, range.Row1)
                            fieldRange.Row2 = ReportHelpers.MinOf(fieldRange.Row2, range.Row2)
                            fieldRange.Column1 = ReportHelpers.MaxOf(fieldRange.Column1, range.Column1)
                            fieldRange.Column2 = ReportHelpers.MinOf(fieldRange.Column2, range.Column2)
                        End If
                    Else ''''针对重复多个表，每个表中的field是一样的，但是行必须对上，不同的表重复记录数不一样
                        ' For repeated tables with an operation other than replace or merge, the
                        ' start moves by repeatIndex-1. A start row of 10 with repeatIndex 3
                        ' becomes 12.
                        If repeatIndex > 1 Then
                            If fillOp <> Enum_RuleFillOp.replace And fillOp <> Enum_RuleFillOp.mergeRule Then
                                ' And binds tighter than Or, so this reads as byRow, or a cross
                                ' table repeated by row.
                                If table.Style = CESEnum_TabStyle.byRow Or table.Style = CESEnum_TabStyle.cross And repeatStyle = CESEnum_TabStyle.byRow Then
                                    fieldRange.Row1 = fieldRange.Row1 + repeatIndex - 1
                                ElseIf table.Style = CESEnum_TabStyle.byCol Or table.Style = CESEnum_TabStyle.cross And repeatStyle = CESEnum_TabStyle.byCol Then
                                    fieldRange.Column1 = fieldRange.Column1 + repeatIndex - 1
                                ElseIf table.Style = CESEnum_TabStyle.cross Then
                                End If
                            End If
                        End If
                    End If
                End If
                Dim wasCleared As Boolean

                ' The third argument is (not locked and not hidden) or not linked to its own
                ' record, again because And binds tighter than Or. wasCleared returns whether
                ' anything was cleared.
                ClearRuleRange(fillOp, fieldRange, Not field.isLock And Not field.isHidden Or field.LinkType <> Enum_LinkType.SelfRec, table.Style = CESEnum_TabStyle.simple, field.BaseType = CESEnum_BaseType.byinner, field.LinkType <> Enum_LinkType.SelfRec, isWriteRule, wasCleared)
                ' A field's trigger rules run only when something was actually cleared, and only
                ' for append, or for replace under a write rule.
                If wasCleared And Len(field.triggerRule) > 0 And (fillOp = Enum_RuleFillOp.append Or (fillOp = Enum_RuleFillOp.replace And isWriteRule)) Then
                    ApplyRules(field.fldId, field.triggerRule)
                End If

            End If
        Next

    End Sub
End Class
