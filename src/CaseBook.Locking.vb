' Keeps an in-memory layout of tables and fields in step with row and column edits on a sheet, and
' applies locking, hiding, clearing and protection across the workbook. ShiftTablesOnSheet passes
' each table on the given sheet to ShiftTable. ShiftTable moves field ranges, rebuilds the table's
' extent and record count, and can also move stored picture and link positions in the database for
' the current case key. FindField maps a selected rectangle to an overlapping field and its table.
' CleanupWorkbook deletes the case's rows inside a transaction before removing its working
' directory. CaptureFieldValues turns selected cell values into a CellItem appended to Snapshots.
Option Strict Off
Option Explicit On

Partial Friend Class CaseBook
    Inherits SheetExporterBase

    '判断子集设定
    Private Function ContainsItem(ByVal item As String, ByVal list As String, Optional ByRef separator As String = ",") As Boolean
        Dim pos As Integer

        ' An empty item or an empty list gives False before any search is made.
        If item = "" Or list = "" Then
            ContainsItem = False
        Else
            ' Wrapping both the list and the item in separators makes only whole items match. For
            ' example, item "b" in "a,b,c" searches ",a,b,c," for ",b," and finds it. Item "a" in
            ' "ab,c" looks for ",a," in ",ab,c," and finds nothing.
            Dim s As String = separator & list & separator
            ' Both sides are lowered, so the match ignores case. InStr returns a 1-based position,
            ' or 0 when there is no match.
            pos = InStr(1, s.ToLower, separator & item.ToLower & separator)
            ContainsItem = (pos > 0)
        End If
    End Function

    ''根据结果写回位置
    ''取得扩展行列的行列号

    Private Sub GetFieldOrigin(ByRef field As XlField, ByVal style As CESEnum_TabStyle, ByVal index As Integer, ByRef row As Integer, ByRef col As Integer)
        '---取得一个字段扩展后行列号
        If style = CESEnum_TabStyle.byRow Then
            ' index is 1-based, so index 1 gives the field's own first row. For example, Row1 5
            ' with index 3 gives row 7. For any other style, row and col keep the caller's values.
            row = field.CurrentRange.Row1 + index - 1
            col = field.CurrentRange.Column1
        ElseIf style = CESEnum_TabStyle.byCol Then
            row = field.CurrentRange.Row1
            ' For example, Column1 2 with index 4 gives column 5, and the row stays at the field's
            ' first row.
            col = field.CurrentRange.Column1 + index - 1
        End If

    End Sub

    Private Sub ShiftTablesOnSheet(ByVal style As CESEnum_TabStyle, ByVal sheetId As Integer, ByVal position As Integer, ByVal count As Integer, ByVal isInsert As Boolean)
        '设置相关表中其他属性
        Dim i As Integer
        Dim table As XlTable
        ' Dirty is set even when no table lies on the given sheet.
        Dirty = True
        Dim tableCount As Integer = _tables.Count()
        For i = 1 To tableCount
            table = _tables.Item(i)
            ' Only tables on the edited sheet are shifted; tables on other sheets keep their
            ' ranges.
            If table.SheetId = sheetId Then
                ShiftTable(table, style, position, count, isInsert)
            End If
        Next
    End Sub

    Private Sub ShiftTable(ByRef table As XlTable, ByVal style As CESEnum_TabStyle, ByVal position As Integer, ByVal count As Integer, ByVal isInsert As Boolean)
        Dim atEnd As Boolean
        Dim i As Integer
        Dim fieldCount As Integer = table.FieldNum
        Dim setClause As String = ""
        Dim sql As String = ""
        Dim whereClause As String = ""
        Dim updateDb As Boolean
        updateDb = False
        ' Database positions are moved only when isInsert is False and count is positive. In every
        ' other case only the in-memory ranges change.
        If isInsert = False And count > 0 Then updateDb = True
        If style = CESEnum_TabStyle.byRow Then
            ' atEnd is True when the edit position equals the table's last row (or last column for
            ' column edits). This choice later picks between a strict and an inclusive comparison
            ' in the SQL.
            atEnd = table.CurrentRange.Row2 = position
        Else
            atEnd = table.CurrentRange.Column2 = position
        End If
        Dim field As XlField
        For i = 1 To fieldCount
            field = table.Item(i)
            If style = CESEnum_TabStyle.byRow Then
                ' A start moves only when it lies strictly after position, but an end moves when
                ' it is at or after position, so a field spanning position grows. For example,
                ' Row1 3, Row2 6, position 6 and count 2 give Row1 3 and Row2 8.
                If field.CurrentRange.Row1 > position Then field.CurrentRange.Row1 = field.CurrentRange.Row1 + count
                If field.CurrentRange.Row2 >= position Then field.CurrentRange.Row2 = field.CurrentRange.Row2 + count
                If updateDb AndAlso (field.BaseType = CESEnum_BaseType.BT_LINK OrElse field.BaseType = CESEnum_BaseType.BT_PIC) Then
                    setClause = "r = r + " & count
                    whereClause = "rtfId = " & field.fldId
                    ' When atEnd is True the filter is "r > position"; otherwise it is "r >=
                    ' position". For example, position 10 gives "r > 10" or "r >= 10".
                    whereClause = whereClause & " and r >" & IIf(atEnd, " ", "= ") & position
                End If
            ElseIf style = CESEnum_TabStyle.byCol Then
                If field.CurrentRange.Column1 > position Then field.CurrentRange.Column1 = field.CurrentRange.Column1 + count
                If field.CurrentRange.Column2 >= position Then field.CurrentRange.Column2 = field.CurrentRange.Column2 + count
                ' Unlike the row branch, these clauses are built whether or not updateDb is set.
                ' They are only sent when updateDb is True.
                If field.BaseType = CESEnum_BaseType.BT_LINK Or field.BaseType = CESEnum_BaseType.BT_PIC Then
                    setClause = "c = c + " & count
                    whereClause = "rtfId = " & field.fldId
                    whereClause = whereClause & " and c >" & IIf(atEnd, " ", "= ") & position
                End If
            End If
            If updateDb Then
                If field.BaseType = CESEnum_BaseType.BT_LINK OrElse field.BaseType = CESEnum_BaseType.BT_PIC Then
                    sql = ""
                    If field.BaseType = CESEnum_BaseType.BT_PIC Then
                        sql = "update case_pic"
                    ElseIf field.BaseType = CESEnum_BaseType.BT_LINK Then
                        sql = "update case_link"
                    End If
                    ' Single quotes in the case key are doubled so the key stays one SQL string
                    ' literal. The statement is limited to that case's rows of the one field.
                    sql = sql & " set " & setClause & " where kk = '" & Replace(_caseKey, "'", "''") & "' and " & whereClause
                    ' One UPDATE is run for each picture or link field, using the clauses built
                    ' for the current field in this pass.
                    Dba.ExecSql(sql, Nothing, Nothing, False, Nothing)
                End If
            End If
            field = Nothing
        Next i
        ' The table's extent is copied from its first field, and only along the edited direction,
        ' when the table's own style runs that way or is cross. The table must hold at least one
        ' field here.
        If style = CESEnum_TabStyle.byRow And (table.Style() = CESEnum_TabStyle.byRow Or table.Style() = CESEnum_TabStyle.cross) Then
            table.CurrentRange.Row1 = table.Item(1).CurrentRange.Row1
            table.CurrentRange.Row2 = table.Item(1).CurrentRange.Row2
        ElseIf style = CESEnum_TabStyle.byCol And (table.Style() = CESEnum_TabStyle.byCol Or table.Style() = CESEnum_TabStyle.cross) Then
            table.CurrentRange.Column1 = table.Item(1).CurrentRange.Column1
            table.CurrentRange.Column2 = table.Item(1).CurrentRange.Column2
        End If
        If table.Style() = CESEnum_TabStyle.byRow Then
            ' RecNum is recomputed from the extent even when the extent was not just updated. For
            ' example, Row1 4 and Row2 9 give 6 records.
            table.RecNum = table.CurrentRange.Row2 - table.CurrentRange.Row1 + 1
        ElseIf table.Style() = CESEnum_TabStyle.byCol Then
            table.RecNum = table.CurrentRange.Column2 - table.CurrentRange.Column1 + 1
        End If

    End Sub

    '--返回一个被选中范围内重叠字段. （范围内任一单元格与字段重叠）
    '--返回 tabStyle 表的主键情况；inside：字段是否包含了整个选中范围；hasMerge：范围内是否有合并的字段。  
    Public Function FindField(ByVal sheetId As Integer, ByVal row1 As Integer, ByVal col1 As Integer, ByVal row2 As Integer, ByVal col2 As Integer, ByRef field As XlField, Optional ByRef tabStyle As CESEnum_TabStyle = 0, Optional ByRef table As XlTable = Nothing, Optional ByRef inside As Boolean = False, Optional ByRef hasMerge As Boolean = False, Optional ByRef mergedFields As List(Of XlField) = Nothing) As Boolean

        Dim found As Boolean = False
        ' inside starts True and is only reassigned on the first match, so it stays True when
        ' nothing overlaps.
        inside = True
        Dim i, j As Integer
        Dim current As XlTable
        Dim tableCount As Integer = _tables.Count()
        For i = 1 To tableCount
            current = _tables.Item(i)
            ' A table passed in limits the search to tables with that LocalName. Because table is
            ' set on the first match, later tables with another LocalName are then skipped as
            ' well.
            If table IsNot Nothing AndAlso current.LocalName <> table.LocalName Then Continue For
            If current.SheetId = sheetId Then
                Dim fieldCount As Integer = current.FieldNum()
                For j = 1 To fieldCount
                    Dim candidate As XlField = current.Item(j)
                    ''在选中范围内
                    If row1 <= candidate.CurrentRange.Row2 And col1 <= candidate.CurrentRange.Column2 And row2 >= candidate.CurrentRange.Row1 And col2 >= candidate.CurrentRange.Column1 Then
                        If Not found Then
                            found = True
                            ' In a cross table the field's headMark picks the direction: 1 reports
                            ' byRow, 2 reports byCol, and anything else reports cross. Other
                            ' tables report their own style.
                            If current.Style() = CESEnum_TabStyle.cross Then
                                If candidate.headMark = 1 Then
                                    tabStyle = CESEnum_TabStyle.byRow
                                ElseIf candidate.headMark = 2 Then
                                    tabStyle = CESEnum_TabStyle.byCol
                                Else
                                    tabStyle = CESEnum_TabStyle.cross
                                End If
                            Else
                                tabStyle = current.Style()
                            End If
                            field = current.Item(j)
                            table = current
                            ' inside is judged against the first overlapping field only. It is
                            ' True when that field covers the whole selection.
                            inside = (row1 >= candidate.CurrentRange.Row1 And col1 >= candidate.CurrentRange.Column1 And row2 <= candidate.CurrentRange.Row2 And col2 <= candidate.CurrentRange.Column2)
                        End If

                        ' Field scanning stops for any table that is not the table of the first
                        ' match.
                        If table.Equals(current) = False Then
                            Exit For
                        End If
                        ' hasMerge is only ever set to True here and never cleared, so its value
                        ' on entry carries through.
                        If candidate.isMerge Then
                            hasMerge = True
                            ' Without a list to collect into, the first merged field ends the scan
                            ' of the current table.
                            If mergedFields Is Nothing Then Exit For
                            mergedFields.Add(current.Item(j))
                        End If
                    End If
                    candidate = Nothing

                Next j

            End If
        Next i
        FindField = found

    End Function

    Public Function FindField(ByVal sheetId As Integer, ByVal row1 As Integer, ByVal col1 As Integer, ByVal row2 As Integer, ByVal col2 As Integer, ByRef fieldId As Integer, ByRef fieldName As String) As Boolean
        Dim field As XlField = Nothing
        FindField = Me.FindField(sheetId, row1, col1, row2, col2, field)
        ' fieldId and fieldName keep their values when no field overlaps.
        If field IsNot Nothing Then
            fieldId = field.fldId
            fieldName = field.FldName
        End If
    End Function

    Friend Sub CleanupWorkbook()
        '-------------删除向导业务表（生成后），包括：case_dd,case_dd_rf,case_dd_v,case_pic,case_link,case_format 及各表
        Dim wasInTrans As Boolean
        Dim i As Integer
        Dim tableList As String
        Try
            ' DeleteTables filters on _caseKey, so it is refreshed from CaseKey before any delete.
            _caseKey = CaseKey
            wasInTrans = Dba.inTrans
            ' A transaction is opened only when none is active, and wasInTrans records who owns
            ' it.
            If wasInTrans = False Then
                Dba.BeginTrans()
            End If
            ' The fixed work tables are followed by each table's LocalName, giving one
            ' comma-separated list for DeleteTables.
            tableList = "case_dd,case_dd_rf,case_dd_v,case_pic,case_link,case_Format"
            Dim tableCount As Integer = _tables.Count()
            For i = 1 To tableCount
                tableList = tableList & "," & _tables.Item(i).LocalName
            Next
            DeleteTables(tableList)
            ' The commit happens only when this method opened the transaction and it is still
            ' open.
            If wasInTrans = False AndAlso Dba.inTrans Then Dba.CommitTrans()
        Catch ex As Exception
            ' A transaction the caller opened is left to the caller and the error is rethrown.
            ' Otherwise the failure rolls back and the error is not rethrown.
            If wasInTrans Then Throw
            ' The directory removal below still runs after this rollback.
            Dba.RollbackTrans()
        End Try
        ' Unless the error was rethrown, the working directory is removed whether or not the
        ' database delete succeeded, and errors while removing it are ignored.
        If My.Computer.FileSystem.DirectoryExists(DBHelper.GetKKWkDir(SharedState.ConnectionState, _caseKey)) Then
            Try
                My.Computer.FileSystem.DeleteDirectory(DBHelper.GetKKWkDir(SharedState.ConnectionState, _caseKey), Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
            End Try

        End If

    End Sub
    '----删除表中本文书的内容，操作时确保已开始事务
    Private Sub DeleteTables(ByVal tableList As String)


        Dim params As CLDBCommon.cESParams
        ' An empty list returns at once with nothing deleted.
        If Len(tableList) = 0 Then Exit Sub
        Dim names() As String
        Dim i As Integer
        params = New CLDBCommon.cESParams
        ' A single kk parameter holding the case key is reused for every table, so only this
        ' case's rows are removed.
        params.SetText(0, "kk", _caseKey, False, False, Nothing)
        names = Split(tableList, ",")
        ' Split gives a zero-based array, and the tables are deleted in list order.
        For i = 0 To UBound(names)
            Dba.DeleteTable(names(i), params, Nothing, Nothing, Nothing)
        Next i
    End Sub
    Public Sub LockFields(ByVal fieldList As String)
        '''设置锁定/不锁定字段
        ApplyLocks(fieldList)
    End Sub
    Private Sub ApplyLocks(ByVal fieldList As String, Optional ByVal promptStyle As CESEnum_SetPromptStyleType = CESEnum_SetPromptStyleType.ByLockChange)
        Dim locked As Boolean
        Dim i, j As Integer
        Dim table As XlTable
        ' Wrapping the list in commas lets whole ids match. For example, "3,12" becomes ",3,12,",
        ' and field 2 looks for ",2," and is not matched. An empty list stays empty, so every
        ' field ends up unlocked.
        If Len(fieldList) > 0 Then fieldList = "," & fieldList & ","
        Dim tableCount As Integer = _tables.Count()
        For i = 1 To tableCount
            table = _tables.Item(i)
            For j = 1 To table.FieldNum()
                locked = False
                Dim field As XlField = table.Item(j)
                locked = InStr(fieldList, "," & field.fldId & ",") > 0
                ' Every field in every table is given a lock state, so fields not in the list are
                ' unlocked.
                field.isLock = locked
                ' The second-to-last argument tells the range call whether the table is simple.
                [Operator].SetRngLocked(field.sheetId, field.CurrentRange.Row1, field.CurrentRange.Row2, field.CurrentRange.Column1, field.CurrentRange.Column2, locked, table.Style() = CESEnum_TabStyle.simple, promptStyle)
                '-----锁定的字段设为只读（隐藏字段除外）
                If locked Then
                    ' Only locking forces read-only; unlocking leaves CtlType as it was.
                    If field.CtlType <> CESxlEnum_ctlType.eXlHidden Then field.CtlType = CESxlEnum_ctlType.eXlReadOnly
                End If
                field = Nothing
            Next


        Next i

    End Sub
    Private Sub HideFields(ByVal hideList As String)
        Dim fieldIds() As String
        Dim entries() As String
        Dim i, j As Integer
        Dim parts() As String
        Dim named, table As XlTable
        Dim fieldKey, tableKey As String
        ' The list is read as entries separated by ";". Each entry is a table id, ":", then
        ' comma-separated field ids. Tables are looked up by "T" plus the id, and fields by "F"
        ' plus the id.
        entries = Split(hideList, ";")
        For i = 0 To UBound(entries)
            parts = Split(entries(i), ":")
            tableKey = "T" & parts(0)
            named = _tables.Item(tableKey)
            fieldIds = Split(parts(1), ",")
            For j = 0 To UBound(fieldIds)
                fieldKey = "F" & fieldIds(j)
                ' With no table under the plain key, the field is sought in the "_0" table, then
                ' the "_1" table, by their field lists. Otherwise the "_2" table is used without a
                ' check.
                If named Is Nothing Then
                    table = _tables.Item(tableKey & "_0")
                    If Not PubFunc.ItemExists(fieldKey, table.FldsList, ",") Then
                        table = _tables.Item(tableKey & "_1")
                        If Not PubFunc.ItemExists(fieldKey, table.FldsList, ",") Then
                            table = _tables.Item(tableKey & "_2")
                        End If
                    End If
                Else
                    table = named
                End If

                Dim field As XlField
                field = table.Item(fieldKey)
                field.isHidden = True
                ' The last argument is False, and the second-to-last tells the call whether the
                ' table is simple.
                [Operator].SetRngHidden(field.sheetId, field.CurrentRange.Row1, field.CurrentRange.Row2, field.CurrentRange.Column1, field.CurrentRange.Column2, table.Style = CESEnum_TabStyle.simple, False)
                field.CtlType = CESxlEnum_ctlType.eXlHidden
                If field.BaseType = CESEnum_BaseType.BT_PIC Then
                    ' Hidden picture fields are also recorded by id in HiddenFields.
                    PubFunc.AppItemToList(fieldIds(j), HiddenFields, ",", False)
                End If
                field = Nothing
            Next j
        Next i

    End Sub
    ''清空不在列表中的字段
    Private Sub ClearUnlistedFields(ByVal fieldList As String)
        Dim table As XlTable
        Dim fieldId As String = ""
        Dim i, j As Integer
        Dim tableCount As Integer = _tables.Count()
        For i = 1 To tableCount
            table = _tables.Item(i)
            For j = 1 To table.FieldCount
                fieldId = table.Item(j).fldId
                ' Each id is wrapped in commas, as is the list, so only whole ids count as listed.
                ' An empty list clears every field.
                If Not ("," & fieldList & ",").Contains("," & fieldId & ",") Then
                    Dim field As XlField
                    field = table.Item("F" & fieldId)
                    With field
                        [Operator].ClearRngVal(.CurrentRange.sheetIdx, .CurrentRange.Row1, .CurrentRange.Row2, .CurrentRange.Column1, .CurrentRange.Column2, False, False, True, "", False, False, True)
                    End With
                    field = Nothing


                End If
            Next j
        Next i
    End Sub

    ''-------------保护表， 新建，打开，初始化表时。   先取表属性中，是否已保护，已保护跳过，未保护，按属性保护该表。
    Friend Sub ProtectWorkbook(Optional ByVal sheetIndex As Integer = 0)
        ' When ProtectedSheets is empty there is nothing to protect.
        If Len(ProtectedSheets) = 0 Then Exit Sub
        If [Operator].IsEqualOrGreaterExcel2013 Then
            ' On the newer path a sheet already in ProtectedSheets2 is skipped. With sheetIndex 0
            ' the book is always protected again.
            If sheetIndex > 0 AndAlso PubFunc.ItemExists(sheetIndex, ProtectedSheets2, ",") Then Exit Sub
        Else
            ' On the older path one book-wide flag stands for all sheets.
            If BookProtectedFlag Then Exit Sub
        End If
        Dim eventsChanged As Boolean = False
        Try
            ' Events are turned off while protection is applied. They are turned back on in
            ' Finally only when DisableEvents returned True.
            eventsChanged = DisableEvents()
            [Operator].ProtectBook(ProtectedSheets, _formulaSettings.ProtectPwd, _formulaSettings.SelLockedCell, _formulaSettings.SetFormat, FileName, ProtectedSheets2)
            If [Operator].IsEqualOrGreaterExcel2013 = False Then
                ' Only the older path sets the flag here; the newer path passes ProtectedSheets2
                ' to ProtectBook instead.
                BookProtectedFlag = True
            End If
        Catch ex As Exception
        Finally
            If eventsChanged Then EnableEvents()

        End Try
    End Sub
    Friend Function UnprotectWorkbook(Optional withStructure As Boolean = False) As Boolean
        ' Return Nothing from a Boolean function yields False, as it does on the other early
        ' exits.
        If Len(ProtectedSheets) = 0 Then Return Nothing
        If [Operator].IsEqualOrGreaterExcel2013 Then
            ' An empty ProtectedSheets2 means no sheets are recorded as protected. Only the book
            ' structure is unprotected, and only when asked.
            If String.IsNullOrEmpty(ProtectedSheets2) Then
                If withStructure Then [Operator].UnProtectBookStructure(_formulaSettings.ProtectPwd, FileName)
                Return Nothing
            End If
            ' The recorded state is cleared before UnProtectBook runs, and the result of that call
            ' is returned.
            ProtectedSheets2 = ""
        Else
            If BookProtectedFlag = False Then Return Nothing
            BookProtectedFlag = False
        End If
        UnprotectWorkbook = [Operator].UnProtectBook(ProtectedSheets, _formulaSettings.ProtectPwd, FileName, withStructure)
    End Function
    Friend Function EnableEvents() As Boolean
        ' The value returned by EnableEvent is passed back unchanged; DisableEvents relies on the
        ' same call.
        EnableEvents = [Operator].EnableEvent(True)
    End Function
    Friend Function DisableEvents() As Boolean
        DisableEvents = [Operator].EnableEvent(False)
    End Function
    Friend Function EnableScreenRefresh() As Boolean
        EnableScreenRefresh = [Operator].screenRefresh(True)
    End Function
    '-- 不刷新
    Friend Function DisableScreenRefresh() As Boolean
        DisableScreenRefresh = [Operator].screenRefresh(False)
    End Function

    ''' <summary>
    ''' The list is read as "tableId.fieldId" items separated by commas and grouped into map by
    ''' table id. For example, "1.5,1.7,2.3" gives key "1" starting with "5", with "7" added through
    ''' AppItemToList, and key "2" holding "3".
    ''' </summary>
    Private Sub BuildTableFieldMap(ByRef map As Dictionary(Of String, String), ByVal list As String)
        Dim parts() As String
        Dim items() As String
        Dim i As Integer
        items = Split(list, ",")
        For i = 0 To UBound(items)
            parts = Split(items(i), ".")
            Dim fieldId, tableId As String
            tableId = parts(0)
            fieldId = parts(1)
            If map.ContainsKey(tableId) Then
                Dim fields As String = map.Item(tableId)
                PubFunc.AppItemToList(fieldId, fields, ",", False)
                map.Item(tableId) = fields
            Else
                map.Add(tableId, fieldId)
            End If
        Next i
    End Sub
    ''' <summary>Value2 of one cell as the 1-based one-by-one array that Value2 gives for several cells.</summary>
    Private Shared Function AsCellArray(ByVal value As Object) As Object
        If TypeOf value Is Array Then Return value
        ' Bounds run from 1 to 1 in both dimensions, so callers can read (1,1) just as they would
        ' from a multi-cell result.
        Dim cells = ArrayInstance.CreateWithBounds(1, 1, 1, 1)
        cells.SetValue(value, 1, 1)
        Return cells
    End Function
    ''填入数值
    Private Sub CaptureFieldValues(ByVal row1 As Integer, ByVal col1 As Integer, ByVal row2 As Integer, ByVal col2 As Integer, ByVal field As XlField, ByVal table As XlTable, ByRef done As HashSet(Of Integer))
        Dim entry As CellItem
        Dim rng As New XlRange
        Dim values As Object = Nothing
        Dim oneValue(,) As Object
        Dim rowCount As Integer
        Dim rowValues(,) As Object
        Dim rowSource As Object
        Dim rowIndex As Integer
        Dim colCount As Integer
        Dim colValues(,) As Object
        Dim colSource As Object
        Dim colIndex As Integer
        Dim crossSource As Object
        Dim crossRows, crossCols, cellCount As Integer
        Dim crossValues(,) As Object
        Dim index As Integer
        Dim r, c As Integer
        ' The done set ensures each field is captured once per pass. Passing Nothing turns that
        ' check off.
        If done IsNot Nothing AndAlso done.Contains(field.fldId) Then Exit Sub
        If done IsNot Nothing Then done.Add(field.fldId)
        ' Simple tables and single-cell selections read only the top-left cell, held in a 1-by-1
        ' zero-based array.
        If table.Style() = CESEnum_TabStyle.simple OrElse (row1 = row2 And col1 = col2) Then
            '插入行列就是现有行列 
            rng.SetRng(row1, col1, row2, col2, table.SheetId)
            ReDim oneValue(0, 0)
            oneValue(0, 0) = [Operator].getValue2(rng.sheetIdx, rng.Row1, rng.Column1)
            values = oneValue
        ElseIf table.Style = CESEnum_TabStyle.byRow OrElse (table.Style = CESEnum_TabStyle.cross AndAlso field.headMark = 1) Then
            ''按行插入或者交叉表
            rng.SetRng(row1, field.CurrentRange.Column1, row2, field.CurrentRange.Column2, table.SheetId)
            ' The field's full column span is read over the selected rows, but only the first
            ' column of each row is kept.
            rowSource = AsCellArray([Operator].getValue2(rng.sheetIdx, rng.Row1, rng.Column1, rng.Row2, rng.Column2))
            rowCount = rowSource.GetLength(0)
            ReDim rowValues(1, rowCount - 1)
            For rowIndex = 0 To rowCount - 1
                ' Row numbers are 1-based and relative to the field's first row. For example, Row1
                ' 5 and a selection starting at row 7 give 3 for the first entry.
                rowValues(0, rowIndex) = row1 - field.CurrentRange.Row1 + rowIndex + 1
                rowValues(1, rowIndex) = rowSource(rowIndex + 1, 1)
            Next rowIndex
            values = rowValues
        ElseIf table.Style = CESEnum_TabStyle.byCol OrElse (table.Style = CESEnum_TabStyle.cross AndAlso field.headMark = 2) Then
            ''按列插入 
            rng.SetRng(field.CurrentRange.Row1, col1, field.CurrentRange.Row2, col2, table.SheetId)
            colSource = AsCellArray([Operator].getValue2(rng.sheetIdx, rng.Row1, rng.Column1, rng.Row2, rng.Column2))
            colCount = colSource.GetLength(1)
            ReDim colValues(1, colCount - 1)
            For colIndex = 0 To colCount - 1
                ' Column numbers are 1-based and relative to the field's first column. For
                ' example, Column1 2 and a selection from column 4 give 3, 4 and so on.
                colValues(0, colIndex) = col1 - field.CurrentRange.Column1 + colIndex + 1
                colValues(1, colIndex) = colSource(1, colIndex + 1)
            Next colIndex
            values = colValues
        ElseIf table.Style = CESEnum_TabStyle.cross Then
            ''-----交叉表插入
            rng.SetRng(row1, col1, row2, col2, table.SheetId)
            ' A single cell has already been handled above, so this read covers several cells and
            ' returns an array without needing AsCellArray.
            crossSource = [Operator].getValue2(rng.sheetIdx, rng.Row1, rng.Column1, rng.Row2, rng.Column2)
            crossRows = crossSource.GetLength(0)
            crossCols = crossSource.GetLength(1)
            cellCount = crossRows * crossCols
            ' Row 0 holds the row offset, row 1 the column offset and row 2 the value, in
            ' row-major order. For example, a 2-by-2 selection fills indexes 0 to 3.
            ReDim crossValues(2, cellCount - 1)
            index = 0
            For r = 0 To crossRows - 1
                For c = 0 To crossCols - 1
                    crossValues(0, index) = row1 - field.CurrentRange.Row1 + r + 1
                    crossValues(1, index) = col1 - field.CurrentRange.Column1 + c + 1
                    crossValues(2, index) = crossSource(r + 1, c + 1)
                    index += 1
                Next c
            Next r
            values = crossValues
        End If
        entry = New CellItem
        With entry
            .UpdateOp = UpdateKind.UpdVal
            .Range = rng
            .Val = values
            .BaseType = field.BaseType
            .TabStyle = table.Style
            .FieldId = field.fldId
            ' Lock is 1 when IgnoreCellLocks is set or the top-left cell of the range is locked,
            ' and 0 otherwise.
            .Lock = If(IgnoreCellLocks OrElse [Operator].GetCellLock(rng.sheetIdx, rng.Row1, rng.Column1), 1, 0)
        End With
        Snapshots.Add(entry)
    End Sub
End Class
