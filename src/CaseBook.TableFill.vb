' Fills a workbook table's cells from the case database records of that table, and keeps the
' position records in case_pic and case_link in step with row and column changes. FillTableFields
' and FillCrossTable both get their records from SelectTableRecords, map record positions to cells
' through GetFieldRange, save picture, link and special values per record, then write each field's
' values through [Operator]. FillTableFields also grows or trims the table first, and
' FillCrossTable places records by their stored rn and cn. Both methods share [Operator]'s values
' cache, which is set before multi-value writes and cleared afterwards. FillTableRows applies
' field triggers to a row or column block, and PostFillCallback hands such a block to XlMain.
Imports System.Data.OleDb
Imports CLDBCommon
Imports Microsoft.VisualBasic.FileIO
Imports ESCore3

Partial Friend Class CaseBook
    Inherits SheetExporterBase

    '---------------------主写表体--------------------

    '批量追加行
    Private Sub PostFillCallback(ByVal table As XlTable, ByVal tabStyle As CESEnum_TabStyle, ByVal startIndex As Integer, ByVal endIndex As Integer)
        ' Packs the table, style and index range into a PostState whose Owner is this instance.
        ' XlMain.Invoke then calls InvokeSave on that same state object, so every field must be
        ' set before the delegate is created.
        Dim state As New PostState
        state.Table = table
        state.EndRow = endIndex
        state.StartRow = startIndex
        state.TabStyle = tabStyle
        state.Owner = Me
        Dim args As New System.Threading.SendOrPostCallback(AddressOf state.InvokeSave)
        SharedState.XlMain.Invoke(args, Nothing, True)
    End Sub

    Private Sub FillTableRows(ByVal table As XlTable, ByVal tabStyle As CESEnum_TabStyle, ByVal startIndex As Integer, ByVal endIndex As Integer)

        ' A missing table, or a start or end index of zero or less, returns without touching the
        ' sheet.
        If table Is Nothing Then Return
        If startIndex <= 0 Then Return
        If endIndex <= 0 Then Return

        Try
            Dim rngA As XlRange
            rngA = New XlRange
            Dim fmlNew As String = "", fmlOld As String = ""
            ' A cross table follows tabStyle: rows startIndex to endIndex across the table's columns, or
            ' columns startIndex to endIndex across its rows. Any other style does nothing.
            If table.Style = CESEnum_TabStyle.byRow OrElse (table.Style = CESEnum_TabStyle.cross AndAlso tabStyle = CESEnum_TabStyle.byRow) Then
                ' startIndex and endIndex are used as sheet rows (or columns below), not record
                ' numbers, so callers pass absolute positions.
                rngA.SetRng(startIndex, table.CurrentRange.Column1, endIndex, table.CurrentRange.Column2, table.SheetId)
            ElseIf table.Style = CESEnum_TabStyle.byCol OrElse (table.Style = CESEnum_TabStyle.cross AndAlso tabStyle = CESEnum_TabStyle.byCol) Then
                rngA.SetRng(table.CurrentRange.Row1, startIndex, table.CurrentRange.Row2, endIndex, table.SheetId)
            Else
                Exit Sub
            End If

            ' Each of the table's fields, counted from 1, adds its entries to these two
            ' dictionaries and the formula strings. A single FlushPending call then applies
            ' everything collected to rngA.
            Dim colsDtm As New Dictionary(Of String, String)
            Dim colsLnk As New Dictionary(Of String, String)
            Dim fmlStr As String = ""
            For i = 1 To table.FieldNum
                CollectTriggers(table.LocalName, table(i), colsDtm, fmlOld, colsLnk, fmlStr, table.LocalName)
            Next
            FlushPending(colsDtm, fmlOld, colsLnk, fmlStr, True, rngA, True)
        Catch ex As Exception
            ' Errors are reported with code -3905 and not rethrown, so the caller goes on as if
            ' the fill finished.
            ErrorControl.EchoError(ex, -3905, "", AppInstance.ExcelAppHwnd)
        End Try
    End Sub

    '清除用户定义数据时删除对照表中对应数据
    Private Sub DeleteAndShiftCasePics(ByVal tabStyle As CESEnum_TabStyle, ByVal sheetId As Integer, ByVal firstPos As Integer, ByVal lastPos As Integer, ByVal moveBy As Integer, ByVal limitPos As Integer)
        ' IIf picks "r" only for byRow. Every other style, cross included, works on the c column.
        Dim posColumn As String = CStr(IIf(tabStyle = CESEnum_TabStyle.byRow, "r", "c"))
        Dim prmt As New cESParams
        ' Only the case key is a parameter. Sheet id and positions are integers joined into the
        ' text, and the same prmt is reused for all four statements.
        prmt.SetText(0, "kk", _caseKey, False, False, Nothing)
        Dim sql As String = "delete from case_pic"
        ' Removes entries of this key and sheet whose position lies in firstPos to lastPos.
        sql &= " where kk = ? and sh = " & sheetId & " and " & posColumn & " >= " & firstPos & " and " & posColumn & " <= " & lastPos
        Dba.ExecSql(sql, prmt, Nothing, False, Nothing)
        ' The swap relies on the text " case_pic " with a space on each side, which both the
        ' delete and the update statements contain.
        sql = Replace(sql, " case_pic ", " case_link ")
        Dba.ExecSql(sql, prmt, Nothing, False, Nothing)
        ' When moveBy is not positive and positions up to limitPos follow the deleted block, entries in
        ' lastPos+1 to limitPos move back by the number removed. Example: firstPos 5 and lastPos 7 move
        ' an entry at 10 to 7.
        If moveBy <= 0 AndAlso lastPos < limitPos Then
            Dim nRows As Integer = lastPos - firstPos + 1
            sql = "update case_pic set " & posColumn & " = " & posColumn & " - " & nRows
            sql &= " where kk = ? and sh = " & sheetId & " and " & posColumn & " > " & lastPos & " and " & posColumn & " <= " & limitPos
            Dba.ExecSql(sql, prmt, Nothing, False, Nothing)
            sql = Replace(sql, " case_pic ", " case_link ")
            Dba.ExecSql(sql, prmt, Nothing, False, Nothing)
            Exit Sub
        End If

        '2：所有有数据的行（单元格）保留在行顶部，无数据的行（单元格）删除；
        sql = "update case_pic set " & posColumn & " = " & posColumn & " - " & moveBy
        ' Otherwise every entry beyond lastPos moves back by moveBy, with no upper limit.
        sql &= " where kk = ? and sh = " & sheetId & " and " & posColumn & " > " & lastPos
        ' Example: lastPos 7 and moveBy 3 move an entry at 20 to 17, and an entry at 8 to 5.
        Dba.ExecSql(sql, prmt, Nothing, False, Nothing)
        sql = Replace(sql, " case_pic ", " case_link ")
        Dba.ExecSql(sql, prmt, Nothing, False, Nothing)
    End Sub

    Private Sub FillTableFields( _
                    ByRef table As XlTable, _
                    Optional ByVal calcFormulas As Boolean = False, _
                    Optional ByVal fields As String = "", _
                    Optional ByVal dateTimeFields As String = "", _
                    Optional ByRef firstRec As Integer = 1, _
                    Optional ByVal appendFields As String = "", _
                    Optional ByRef recCount As Integer = 0, _
                    Optional ByVal condition As String = "", _
                    Optional ByVal deleteSurplus As Boolean = False, _
                    Optional ByVal clearPicRanges As Boolean = False, _
                    Optional ByVal nullLock As Boolean = False, _
                    Optional ByVal unlockCells As Boolean = False, _
                    Optional ByVal insertAfterLast As Boolean = False, _
                    Optional ByVal setFormulaVal As Boolean = False, _
                    Optional ByVal captureValues As Boolean = False)
        ' ownTrans is True only while a transaction this method began is still open, so the Catch
        ' rolls back only its own work and not an outer caller's transaction.
        Dim rs As IESRecordset = Nothing
        Dim orgIsCache As Boolean = False
        Dim ownTrans As Boolean = False

        Try
            '查询符合条件的数据
            Dim isWhr As Boolean = Not String.IsNullOrEmpty(condition)
            ' A non-empty condition is passed as the ordering argument of SelectTableRecords.
            ' isWhr also switches the picture handling below from per-record saves to
            ' UpdateLinkedCases.
            rs = SelectTableRecords(table, fields, , isWhr, , , condition)
            ' The value returned here decides whether Finally turns refresh back on. The early
            ' Exit Sub below still runs Finally, so rs is disposed and AutoCalStart is called.
            orgIsCache = DisableScreenRefresh()
            ' With no records, recCount and firstRec keep the caller's values.
            If rs.eof Then
                Exit Sub
            End If
            ' recCount is returned to the caller. After a successful fill firstRec is advanced by
            ' recCount, so the next call continues after the last written record.
            recCount = rs.rowCount
            Dim nFields As Integer = rs.fieldCount
            Dim tbStyle As CESEnum_TabStyle = table.Style

            ' Number of rows or columns missing so that records firstRec to firstRec+recCount-1 fit in
            ' the table. Example: RecNum 5, firstRec 4 and recCount 6 give 4+6-1-5 = 4 to insert. A
            ' negative result is the surplus.
            Dim nRowsAdd As Integer = firstRec + recCount - 1 - table.RecNum
            If nRowsAdd > 0 Then
                ' This is the table's last row for byRow, or its last column for any other style.
                ' IIf evaluates both range properties whatever the style.
                Dim row As Integer = CInt(IIf(tbStyle = CESEnum_TabStyle.byRow, table.CurrentRange.Row2, table.CurrentRange.Column2))
                ' When filling starts inside a table of more than two records, the insert goes
                ' before the last row or column instead of after it, unless insertAfterLast is set.
                If firstRec < table.RecNum And table.RecNum > 2 AndAlso Not insertAfterLast Then
                    row = row - 1
                End If
                ' If the insert fails, the fill stops and firstRec stays unchanged, because the
                ' advance at the end is never reached.
                If Not InsertRowsOrCols(tbStyle, table.SheetId, row, nRowsAdd, table, 0, calcFormulas, False, False, False) Then
                    Exit Sub
                End If
            ElseIf deleteSurplus And nRowsAdd < 0 Then
                ' The surplus is removed from the end of the table. Example: byRow, Row2 20 and
                ' nRowsAdd -3 delete 3 rows from row 18, so rows 18 to 20 go.
                If Not DeleteRange(table.Style, CInt(IIf(table.Style = CESEnum_TabStyle.byRow, table.CurrentRange.Row2, table.CurrentRange.Column2) + nRowsAdd + 1), nRowsAdd * -1, table, 0, False, False) Then
                    Exit Sub
                End If
            End If

            EnableScreenRefresh()
            DisableScreenRefresh()
            ' Automatic calculation is stopped only when the merge source has no formula. Finally
            ' calls AutoCalStart in every case.
            If Not MergeSourceHasFormula(table) Then [Operator].AutoCalStop()

            Dim isLnks As Boolean = False

            ' Merged fields are unmerged before any value is written so that per-record cells can
            ' be set. isLnks tells the pass after the writes to merge them again.
            For j As Integer = 0 To nFields - 1
                Dim fldName As String = rs.fieldName(j)
                Dim fld As XlField = table.Item(fldName)
                If fld Is Nothing OrElse Not fld.Status Then Continue For

                If fld.isMerge Then
                    Dim sRng As XlRange = fld.CurrentRange
                    UnmergeMergedFields(tbStyle, fld)
                    isLnks = True
                End If
            Next j

            ' vals is indexed as (field, record), both counted from 0, which is why record i is
            ' read at i - 1 below.
            Dim vals As Object(,) = rs.GetRows(0, 0, False)

            '只有一行的时候不采用缓存,多行才启用缓存
            If recCount > 1 Then
                ' With more than one record, the n-value writer gets its values from this cache
                ' through the field index j. Finally clears the cache on every path.
                [Operator].SetTableValsCache(vals)
            End If
            Dim isPic As Boolean = False
            For j As Integer = 0 To nFields - 1
                Dim fldName As String = rs.fieldName(j)
                Dim fld As XlField = table.Item(fldName)
                If fld Is Nothing OrElse Not fld.Status Then Continue For
                Dim baseType As CESEnum_BaseType = fld.BaseType

                ' A field counts as date-time when its name is one of the comma-separated entries
                ' in dateTimeFields.
                Dim IsDateTime As Boolean = ContainsItem(fldName, dateTimeFields, ",")

                Dim isAppend As Boolean
                If Len(appendFields) > 0 Then
                    isAppend = ContainsItem(fldName, appendFields, ",")
                Else
                    isAppend = False
                End If

                ' The If operator turns 1 or 0 into True or False. Formulas are kept only for
                ' unlocked fields that are not being appended.
                Dim dontClearFormula As Boolean = If(unlockCells AndAlso Not isAppend, 1, 0)

                ' Picture, special and URL fields each need their own stored record per cell, so
                ' they pass through this branch before the block write.
                If baseType = CESEnum_BaseType.ftPic1 Or baseType = CESEnum_BaseType.ftPic2 Or fld.FldSpecial Or fld.isUrl Then
                    '大数据只保留最新一条
                    isPic = True
                    ' A special field that is neither a picture nor a URL keeps isPic only when
                    ' case_format already has an r = 0 row for this key and field. Otherwise it
                    ' skips the per-record saves.
                    If fld.FldSpecial AndAlso Not (baseType = CESEnum_BaseType.ftPic1 OrElse baseType = CESEnum_BaseType.ftPic2) AndAlso Not fld.isUrl Then
                        '2017-7-10 如果是长度大于4000或者随机内容字段，每次插入时都会新增一个编码，所以要保留最后一个编码。如果是数据库隐藏字段，则直接删除。
                        Dim tmp_prmt As New cESParams
                        tmp_prmt.SetText(0, "kk", _caseKey, False, False, Nothing)
                        Dim tmp_sql As String = "select  _ROWID_ as rowId from  case_format where kk = ? and rtfId = " & fld.fldId & " and r = 0"
                        Using rs_uidx As IESRecordset = Dba.ExecQuery(tmp_sql, tmp_prmt, Nothing)
                            If rs_uidx.eof Then
                                isPic = False
                            End If
                        End Using
                    End If
                    ' A transaction is opened only when none is active and saving is needed. It is
                    ' committed after the record loop, and ownTrans is cleared then.
                    Dim ts As Boolean = Dba.inTrans
                    If Not ts Then
                        ownTrans = isPic
                        If isPic Then Dba.BeginTrans()
                    End If
                    If baseType = CESEnum_BaseType.ftPic1 OrElse baseType = CESEnum_BaseType.ftPic2 Then
                        ' Counts how often each non-empty picture value appears across the
                        ' records. A value found n times gets n - 1 extra copies of its stored
                        ' row. Example: a value in 3 records gets 2 copies.
                        Dim tmp_cache As New Dictionary(Of String, Integer)
                        For i As Integer = 1 To recCount
                            Dim tmp_t As Object = vals(j, i - 1)
                            If String.IsNullOrEmpty(tmp_t) Then
                                Continue For
                            End If
                            If tmp_cache.ContainsKey(CStr(tmp_t)) Then
                                tmp_cache(CStr(tmp_t)) += 1
                            Else
                                tmp_cache.Add(CStr(tmp_t), 1)
                            End If

                        Next
                        For Each tmp_key As String In tmp_cache.Keys
                            If tmp_cache(tmp_key) > 1 Then
                                DuplicateCaseRows(fld, tmp_key, tmp_cache(tmp_key) - 1)
                            End If
                        Next
                    End If


                    For i As Integer = 1 To recCount
                        Dim val As Object = vals(j, i - 1)

                        If clearPicRanges Then
                            ' One record's cell for this field, at record position i + firstRec -
                            ' 1, is cleared before its picture is saved again.
                            Dim rng As XlRange = GetFieldRange(fld, tbStyle, 1, i + firstRec - 1, 1, 0)
                            Call ClearRuleRange(Enum_RuleFillOp.msNo_Act, rng, False, True, True, False, False, False)
                        End If

                        If isPic Then
                            ' Values are saved one by one only without a condition. If the save
                            ' rewrites strVal, the rewritten text replaces the value that will be
                            ' written to the cell.
                            If Not isWhr Then
                                Dim strVal As String = CStr(val)
                                SaveLinkOrPicture(table, fld, strVal, i + firstRec - 1, 0, "")
                                If strVal <> CStr(val) Then val = strVal
                            End If
                            If fld.FldSpecial Then SaveCellPosition(table, fld, i + firstRec - 1, 0)
                        End If

                        vals(j, i - 1) = val
                    Next

                    If isWhr Then
                        ' With a condition, the whole value column is handed to UpdateLinkedCases
                        ' instead of being saved record by record.
                        UpdateLinkedCases(table, fld, vals, firstRec)
                    End If
                    If Not ts Then
                        If isPic Then Dba.CommitTrans()
                        ownTrans = False
                    End If
                End If

                ' Range of recCount records of this field, starting at record firstRec.
                Dim rng1 As XlRange = GetFieldRange(fld, tbStyle, recCount, firstRec, 0, 1)

                ' Formulas are calculated only when calcFormulas is set, unless LockFormula is on together
                ' with the setting for the current mode: CalculationFormula when read-only,
                ' CalculationFormulaUpd otherwise.
                Dim isCalFml As Boolean = calcFormulas And Not (_formulaSettings.LockFormula AndAlso CBool(IIf(IsReadOnlyCase, _formulaSettings.CalculationFormula, _formulaSettings.CalculationFormulaUpd)))
                ' VB binds And tighter than Or, so the flag is ((calcFormulas Or primary link) And
                ' isAppend) Or a located field. A single record is written to the top-left cell of
                ' rng1 without the cache.
                If recCount = 1 Then
                    [Operator].setRngVal_1(vals(j, 0), rng1.sheetIdx, rng1.Row1, rng1.Column1, baseType, isCalFml, IsDateTime, (calcFormulas Or fld.LinkType = Enum_LinkType.ltPrimary) And isAppend Or fld.locType <> CESEnum_LocType.lcNone, nullLock, dontClearFormula)
                    If captureValues Then Call CaptureFieldValues(rng1.Row1, rng1.Column1, rng1.Row1, rng1.Column1, fld, table, Nothing)
                Else
                    [Operator].SetRngVal_n_(rng1.sheetIdx, rng1.Row1, rng1.Column1, rng1.Row2, rng1.Column2, j, tbStyle, baseType, False, fld.FillLevel, _
                                     isCalFml, IsDateTime, (calcFormulas Or fld.LinkType = Enum_LinkType.ltPrimary) And isAppend Or fld.locType <> CESEnum_LocType.lcNone _
                                                                , 1, 1, True, nullLock, dontClearFormula, setFormulaVal)
                    If captureValues Then Call CaptureFieldValues(rng1.Row1, rng1.Column1, rng1.Row2, rng1.Column2, fld, table, Nothing)
                End If
            Next j

            ' Merges removed in the first pass are restored for every active merged field that the
            ' records contain.
            If isLnks Then
                For j As Integer = 0 To nFields - 1
                    Dim fldName As String = rs.fieldName(j)
                    Dim fld As XlField = table.Item(fldName)
                    If fld Is Nothing OrElse Not fld.Status Then Continue For
                    If fld.isMerge Then RestoreMerges(fld)
                Next j
            End If
            '调整当前行号
            firstRec += recCount
        Catch ex As Exception
            ' On failure, firstRec is not advanced, and only a transaction this method began is
            ' rolled back.
            If ownTrans Then Dba.RollbackTrans()
            ErrorControl.EchoError(ex, -3905, "", AppInstance.ExcelAppHwnd)
        Finally
            If rs IsNot Nothing Then rs.Dispose()
            If orgIsCache Then EnableScreenRefresh()
            [Operator].ClearTableValsCache()
            '该方法内有AutoCalStop，这里对应AutoCalStart
            [Operator].AutoCalStart()
        End Try
    End Sub

    ''' <summary>
    ''' Adds copyCount copies of the stored r = 0, c = 0 row for value valueNo of field field. ftPic1
    ''' uses case_pic, and every other type uses case_link.
    ''' </summary>
    Private Sub DuplicateCaseRows(ByVal field As XlField, ByVal valueNo As String, ByVal copyCount As Integer)
        Dim prmt As New cESParams
        prmt.SetText(0, "kk", _caseKey, False, False, Nothing)
        prmt.SetText(1, "no", valueNo, False, False, Nothing)
        Dim sql As String = CStr(IIf(field.BaseType = CESEnum_BaseType.ftPic1, "case_pic", "case_link"))
        ' Rows are copied only when exactly one active row (state = 1) matches. With none, or with
        ' several, nothing is inserted.
        Dim sqlCount As String = "select count(1) from  " & sql & " where kk = ? and rtfId = " & field.fldId & " and r = 0 and c = 0 and no = ? and state = 1"
        Using rs As IESRecordset = Dba.ExecQuery(sqlCount, prmt, Nothing)
            If rs.fieldsInt(0, 0) = 1 Then
                ' The copy statement reuses prmt, whose two parameters bind kk and no in order. It
                ' runs once per copy, inserting one full duplicate of the matching row each time.
                sql = "insert into " & sql & " select * from " & sql & " where kk = ? and rtfId = " & field.fldId & " and r = 0 and c = 0 and no = ? and state = 1  limit 1"
                While copyCount > 0
                    Dba.ExecSql(sql, prmt, Nothing, False, Nothing)
                    copyCount = copyCount - 1
                End While
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Covers recCount records starting at 1-based record firstRec. byRow keeps the field's columns
    ''' and byCol its rows. Other styles also take colCount columns from 1-based column firstCol.
    ''' Example for byRow: Row1 10, firstRec 3 and recCount 4 give rows 12 to 15.
    ''' </summary>
    Private Function GetFieldRange(ByRef field As XlField, ByVal tabStyle As CESEnum_TabStyle, Optional ByVal recCount As Integer = 0, Optional ByVal firstRec As Integer = 1, Optional ByVal colCount As Integer = 0, Optional ByVal firstCol As Integer = 1) As XlRange
        ' byCol example: Column1 4, firstRec 2 and recCount 3 give columns 5 to 7 across the
        ' field's rows. Cross example: Row1 10, Column1 3, firstRec 2, recCount 1, firstCol 4 and
        ' colCount 2 give row 11, columns 6 to 7.
        Dim r2 As Integer, c2 As Integer, r1 As Integer, c1 As Integer
        Dim rngA As New XlRange
        If tabStyle = CESEnum_TabStyle.byRow Then
            r1 = field.CurrentRange.Row1 + firstRec - 1
            r2 = r1 + recCount - 1
            c1 = field.CurrentRange.Column1
            c2 = field.CurrentRange.Column2
        ElseIf tabStyle = CESEnum_TabStyle.byCol Then
            c1 = field.CurrentRange.Column1 + firstRec - 1
            c2 = c1 + recCount - 1
            r1 = field.CurrentRange.Row1
            r2 = field.CurrentRange.Row2
        Else
            r1 = field.CurrentRange.Row1 + firstRec - 1
            r2 = r1 + recCount - 1
            c1 = field.CurrentRange.Column1 + firstCol - 1
            c2 = c1 + colCount - 1
        End If
        rngA.SetRng(r1, c1, r2, c2, field.sheetId)
        Return rngA
    End Function

    ''' <summary>
    ''' 获取行列信息，仅用于按行列信息设值，目前只用于交叉表
    ''' </summary>
    Private Sub FillCrossTable( _
                    ByRef table As XlTable, _
                    Optional ByVal calcFormulas As Boolean = False, _
                    Optional ByVal fields As String = "", _
                    Optional ByVal appendMode As Boolean = False, _
                    Optional ByVal dateTimeFields As String = "", _
                    Optional ByVal appendFields As String = "", _
                    Optional ByVal dataCleared As Boolean = False, _
                    Optional ByVal nullLock As Boolean = False, _
                    Optional ByVal unlockCells As Boolean = False, _
                    Optional ByVal captureValues As Boolean = False)

        ' Each record carries its own rn, plus cn for cross tables. Values are written as one
        ' block from the first to the last rn, and the picture fields are handled per record at
        ' their stored positions.
        Dim rsTar As IESRecordset
        Dim maxCn As Integer, minCn As Integer
        Dim startCol As Integer, startColPic As Integer

        ' Passing True puts rn, or rn and cn for cross, in the leading columns. minCn and maxCn
        ' receive the lowest and highest cn.
        rsTar = SelectTableRecords(table, fields, appendMode, True, minCn, maxCn, "")
        Using rsTar
            If rsTar.eof Then Exit Sub
            ' k0 skips the leading position columns: rn only, or rn and cn for cross tables.
            Dim k0 As Integer = CInt(IIf(table.Style = CESEnum_TabStyle.cross, 2, 1))
            Dim nFields As Integer = rsTar.fieldCount
            Dim vals As Object(,) = rsTar.GetRows(0, 0, False)

            Dim tbStyle As CESEnum_TabStyle = table.Style, nRows As Integer = rsTar.rowCount
            ' vals(0, 0) is the first record's rn. Records come ordered by rn, so the last record
            ' holds the highest rn. An rn of 0 is treated as row 1.
            Dim startRow As Integer = vals(0, 0), nRowsAdd As Integer, nColsAdd As Integer = 1
            If startRow = 0 Then
                startRow = 1
            End If
            ' The block spans from the first to the last rn. Example: rn 3 to 7 gives 5 rows, even
            ' if some rn values are missing.
            nRowsAdd = vals(0, nRows - 1) - vals(0, 0) + 1

            If tbStyle = CESEnum_TabStyle.cross Then
                startCol = minCn
                nColsAdd = maxCn - minCn + 1
            End If

            ' A single record, or a block of exactly one cell, takes the single-value writer
            ' without the cache.
            Dim isAdd As Boolean = If((nRows = 1) OrElse (nRowsAdd * nColsAdd = 1), 1, 0)
            If Not isAdd Then Call [Operator].SetTableValsCache(vals)

            Dim isCalFml As Boolean = calcFormulas And Not (_formulaSettings.LockFormula AndAlso CBool(IIf(IsReadOnlyCase, _formulaSettings.CalculationFormula, _formulaSettings.CalculationFormulaUpd)))
            '2011-7-4 则调用方法设置单元格值
            For j As Integer = k0 To nFields - 1
                Dim fldName As String = rsTar.fieldName(j)
                Dim fld As XlField = table.Item(fldName)
                If fld Is Nothing OrElse Not fld.Status Then Continue For
                Dim baseType As CESEnum_BaseType = fld.BaseType

                Dim isDtm As Boolean = ContainsItem(fldName, dateTimeFields, ",")

                Dim isAppend As Boolean
                If Len(appendFields) > 0 Then
                    isAppend = ContainsItem(fldName, appendFields, ",")
                Else
                    isAppend = False
                End If

                Dim dontClearFormula As Boolean = If(unlockCells AndAlso Not isAppend, 1, 0)

                If baseType = CESEnum_BaseType.ftPic1 Or baseType = CESEnum_BaseType.ftPic2 Or fld.FldSpecial Or fld.isUrl Then
                    Dim isRePic As Boolean = baseType = CESEnum_BaseType.ftPic1

                    For i As Integer = 0 To nRows - 1
                        ' Pictures are placed at each record's own rn (and cn for cross tables),
                        ' not at the block's starting position.
                        Dim startRowPic As Integer = vals(0, i)
                        If tbStyle = CESEnum_TabStyle.cross Then
                            startColPic = vals(1, i)
                        End If

                        ' Only ftPic1 cells are cleared first, and only when the data has not
                        ' already been cleared.
                        If isRePic AndAlso Not dataCleared Then '对于图片类型（不包括其它类型），当重算时，需要将对照表的历史记录删除掉（相同的字段且表格字段的起止行列与开始行列相同）；
                            Dim rng As XlRange = GetFieldRange(fld, tbStyle, 1, startRowPic, 1, startColPic)
                            Call ClearRuleRange(Enum_RuleFillOp.msNo_Act, rng, False, True, True, False, False, False)
                        End If

                        Dim val As Object = vals(j, i)
                        Dim fileHashCode As String = ""
                        Dim strVal As String = CStr(val)
                        SaveLinkOrPicture(table, fld, strVal, startRowPic, startColPic, fileHashCode)
                        If strVal <> CStr(val) Then val = strVal
                        If fld.FldSpecial Then SaveCellPosition(table, fld, startRowPic, startColPic)
                        ' For ftPic1, the value written to the cell is GetFileHashCode of
                        ' fileHashCode after the save, not the saved text.
                        If isRePic Then
                            vals(j, i) = [Operator].GetFileHashCode(fileHashCode)
                        Else
                            vals(j, i) = val
                        End If
                    Next
                End If
                ' This range covers nRowsAdd rows from startRow and, for cross tables, nColsAdd
                ' columns from minCn.
                Dim rng1 As XlRange = GetFieldRange(fld, tbStyle, nRowsAdd, startRow, nColsAdd, startCol)
                If fld.isMerge Then UnmergeMergedFields(tbStyle, fld)
                ' Formulas are left unlocked only when neither calcFormulas nor LockFormula is set.
                Dim isUnlockedFml As Boolean = If(calcFormulas OrElse _formulaSettings.LockFormula, 0, 1)
                If isAdd Then
                    ' nullLock is a ByVal parameter, so once it is set here it stays True for
                    ' every later field in this loop.
                    nullLock = True
                    [Operator].setRngVal_1(vals(j, 0), rng1.sheetIdx, rng1.Row1, rng1.Column1, baseType, isCalFml, isDtm, (calcFormulas Or fld.LinkType = Enum_LinkType.ltPrimary) And isAppend, nullLock, dontClearFormula)
                    If captureValues Then Call CaptureFieldValues(rng1.Row1, rng1.Column1, rng1.Row1, rng1.Column1, fld, table, Nothing)
                Else
                    ' startRow and startCol give the origin that record positions are measured
                    ' from. Cells are left unlocked only when the field is not locked.
                    [Operator].SetRngVal_n_(rng1.sheetIdx, rng1.Row1, rng1.Column1, rng1.Row2, rng1.Column2, j, tbStyle, baseType, True, fld.FillLevel, _
                                     isCalFml, isDtm, (calcFormulas Or fld.LinkType = Enum_LinkType.ltPrimary) And isAppend _
                                                , startRow, startCol, Not fld.isLock, nullLock, dontClearFormula, isUnlockedFml)
                    If captureValues Then Call CaptureFieldValues(rng1.Row1, rng1.Column1, rng1.Row2, rng1.Column2, fld, table, Nothing)
                End If
                If fld.isMerge Then RestoreMerges(fld)
            Next j
            [Operator].ClearTableValsCache()
        End Using
    End Sub

    ''' <summary>
    ''' Builds the column list, adds position columns when asked, and queries the table. Parameter 0
    ''' binds the case key, and in append mode parameter 1 binds mark = 1.
    ''' </summary>
    Private Function SelectTableRecords(ByRef table As XlTable, _
                Optional ByVal fields As String = "", _
                Optional ByVal appendMode As Boolean = False, _
                Optional ByVal withPositions As Boolean = False, _
                Optional ByRef minCn As Integer = 0, _
                Optional ByRef maxCn As Integer = 0, _
                Optional ByVal orderBy As String = "") As IESRecordset
        Dim prmt As New cESParams
        prmt.SetText(0, "kk", _caseKey, False, False, Nothing)

        '2012-10-10
        If appendMode Then '数据追加模式
            prmt.SetInt(1, "mark", 1, False, Nothing)
        End If

        Dim isB64 As Boolean = False
        Dim nFields As Integer = table.FieldNum
        Dim flds As String
        If Len(fields) = 0 Then
            flds = table.FldsList
        Else
            flds = fields
        End If
        isB64 = False

        ' Each entry is read as one leading character followed by a field number. An ignored
        ' field's entry is replaced by the literal 'Base64Code' aliased to the entry itself, so
        ' the column keeps its name and its place.
        Dim allFields As String() = flds.Split(","c)
        For fldIndex = 0 To allFields.Length - 1
            If IsIgnoredField(CInt(allFields(fldIndex).Substring(1))) Then
                allFields(fldIndex) = String.Format("'{0}' as {1}", "Base64Code", allFields(fldIndex))
                isB64 = True
            End If
        Next

        ' The list is rebuilt only when at least one field was replaced.
        If isB64 Then
            flds = String.Join(",", allFields)
        End If

        Dim idx As String
        ' Position columns are added only when withPositions is set, but the default ordering
        ' always uses rn, or rn,cn for cross tables.
        If table.Style <> CESEnum_TabStyle.cross Then  '2012-4-2应该是<>，而不是 not =
            If withPositions Then flds = "rn," & flds
            idx = "rn"
        Else
            If withPositions Then flds = "rn,cn," & flds
            idx = "rn,cn"
        End If
        ' orderBy replaces the default rn or rn,cn ordering.
        If Len(orderBy) > 0 Then
            idx = orderBy
        End If

        Dim rs As IESRecordset = Dba.SelectTable(table.LocalName, flds, prmt, idx, Nothing, Nothing, Nothing)
        ' minCn and maxCn receive the lowest and highest cn only here. Otherwise they keep the
        ' caller's values.
        If withPositions And table.Style = CESEnum_TabStyle.cross And Not rs.eof Then
            '2016/12/19 新增获取数据行的起止列号, 主要用于删除，删除的是所有行
            Dim sql_r As String = "select min(cn) as c1,max(cn) as c2 from " & table.LocalName & " where kk=? "
            ' The mark filter uses parameter 1, which is bound only in append mode, so the
            ' statement and prmt stay matched.
            If appendMode Then
                sql_r &= " and mark=? "
            End If
            ' The minimum and maximum cn are taken over all of the key's rows in the table, not
            ' just the selected fields.
            Using rs_r As IESRecordset = Dba.ExecQuery(sql_r, prmt, Nothing)
                If Not rs_r.eof Then
                    minCn = rs_r.fields(0, 0)
                    maxCn = rs_r.fields(1, 0)
                End If
            End Using
        End If
        ' The caller owns the returned recordset. FillTableFields disposes it in Finally, and
        ' FillCrossTable disposes it through Using.
        Return rs
    End Function
End Class
