' Reads field values from worksheet ranges, normalizes them by base type and writes them to
' per-case database tables keyed by the case key `kk`. SaveTableRows walks a table's fields, reads
' each active field's first cell through ReadRangeValue, cleans it with NormalizeValue, optionally
' validates numbers and dates, and sends all values in one update. It then calls
' ComputeFileBase64, which takes the `source:target` pairs in FillProp.Tag (parsed by
' BuildFieldMap) and fills each target field with Base64 text of the file stored for the matching
' source cell. IsIgnoredField reads the same tag, so a field named as a target is skipped by the
' plain save and written only by the Base64 pass. FillRangeValues runs the read, normalize and
' validate steps over a whole range, which can be clipped to another range.
Partial Friend Class CaseBook
    Inherits SheetExporterBase

    ''' <summary>
    ''' Cleans value in place and settles isNull by base type. isNull is an in/out flag: callers
    ''' pass True, and the code only clears it once the value proves present. Passed False, nothing
    ''' after the error and non-breaking-space blanking runs. DBNull and Nothing leave the flag as
    ''' it came in.
    ''' </summary>
    Friend Sub NormalizeValue(ByRef value As Object, ByVal baseType As CESEnum_BaseType, Optional ByRef isNull As Boolean = False, Optional ByVal zeroIsNull As Boolean = True, Optional ByVal timeFmt As CESEnum_TimeFmt = CESEnum_TimeFmt.DateOrTime, Optional ByVal ignoreChars As String = "")
        ' Error values become empty strings, so the CStr calls and blank tests below treat them as
        ' blank.
        If IsError(value) Then
            value = ""
        End If
        ' A lone non-breaking space (ChrW 160) counts as empty.
        If CStr(value) = ChrW(160) Then
            value = ""
        End If
        If isNull AndAlso Not IsDBNull(value) AndAlso Not IsNothing(value) Then
            If baseType = CESEnum_BaseType.Number Then
                If IsNumeric(value) Then
                    ' Non-numeric input leaves isNull True and the value unchanged. Examples: 0
                    ' with zeroIsNull True stays null; 0 with zeroIsNull False becomes non-null;
                    ' "abc" stays null.
                    If value <> 0 Then
                        isNull = False
                    ElseIf Not zeroIsNull Then
                        isNull = False
                    End If
                End If
            ElseIf baseType = CESEnum_BaseType.DateTime Then
                Dim isValid As Boolean
                ' Blank text, the string "0" and dates at or before the OLE date epoch (ToOADate
                ' <= 0) all count as no date.
                If Trim(CStr(value)) = "" Or value = "0" Then
                    isValid = False
                ElseIf IsDate(value) Then
                    If CDate(value).ToOADate() <= 0 Then
                        isValid = False
                    Else
                        isValid = True
                    End If
                ElseIf IsNumeric(value) Then
                    ' A number that IsDate rejects is formatted by ExcelFileUtils.FormatExcelTime
                    ' with timeFmt, and the value is replaced by the result. It is valid only if
                    ' that result is a non-empty string that CDate accepts.
                    value = ExcelFileUtils.FormatExcelTime(value, 0, timeFmt)
                    If value IsNot Nothing AndAlso CStr(value).Length > 0 AndAlso IsDate(CDate(value)) Then
                        isValid = True
                    Else
                        isValid = False
                    End If
                Else
                    isValid = False
                End If
                If isValid Then
                    isNull = False
                Else
                    ' Invalid dates become Nothing. IsInvalidDate relies on this to tell a
                    ' rejected date from a blank one.
                    value = Nothing
                    isNull = True
                End If
            Else
                ' Other types: ignoreChars are stripped from value by reference before the
                ' emptiness test.
                PubFunc.IgnoreChar(ignoreChars, value)
                If Len(value) > 0 Then
                    ' Example: "0" gives isNull True only when zeroIsNull holds. "0" with
                    ' zeroIsNull False, or "12", gives False. Empty text keeps the incoming True.
                    isNull = zeroIsNull And CStr(value) = "0"
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the field's current range into values(index) as a 2-D array, optionally narrowed to
    ''' its overlap with clipRange. When validate is set it then normalizes and checks each cell,
    ''' and when readFormula is set it reads the formulas into formulas(index).
    ''' </summary>
    Private Sub FillRangeValues(ByRef field As XlField, ByRef values As Object(), ByRef formulas As Object(), ByVal index As Integer, Optional ByVal clip As Boolean = False, Optional ByRef clipRange As XlRange = Nothing, Optional ByVal style As CESEnum_TabStyle = CESEnum_TabStyle.simple, Optional ByVal readFormula As Boolean = False, Optional ByVal validate As Boolean = False)
        Dim startCol, endCol As Integer
        Dim startRow As Integer = field.CurrentRange.Row1
        startCol = field.CurrentRange.Column1
        Dim endRow As Integer = field.CurrentRange.Row2
        endCol = field.CurrentRange.Column2
        ' Cloned, so clipping changes only this local range and leaves the field's CurrentRange as
        ' it was.
        Dim rng As XlRange = field.CurrentRange.Clone()
        If clip AndAlso rng.sheetIdx = clipRange.sheetIdx Then
            ' The table style picks the axis to clip (AndAlso binds tighter than OrElse). byRow,
            ' or cross with headMark 1, trims rows; byCol, or cross with headMark 2, trims
            ' columns; cross with headMark 0 trims both, but only when the ranges overlap on both
            ' axes. Example: field rows 5–20 clipped by rows 10–30 gives rows 10–20. With no
            ' overlap the full bounds remain.
            If style = CESEnum_TabStyle.byRow OrElse style = CESEnum_TabStyle.cross AndAlso field.headMark = 1 Then
                If clipRange.Row2 >= rng.Row1 AndAlso clipRange.Row1 <= rng.Row2 Then
                    startRow = CInt(ReportHelpers.MaxOf(clipRange.Row1, rng.Row1))
                    endRow = CInt(ReportHelpers.MinOf(clipRange.Row2, rng.Row2))
                End If
            ElseIf style = CESEnum_TabStyle.byCol OrElse style = CESEnum_TabStyle.cross AndAlso field.headMark = 2 Then
                If clipRange.Column2 >= rng.Column1 AndAlso clipRange.Column1 <= rng.Column2 Then
                    startCol = CInt(ReportHelpers.MaxOf(clipRange.Column1, rng.Column1))
                    endCol = CInt(ReportHelpers.MinOf(clipRange.Column2, rng.Column2))
                End If
            ElseIf style = CESEnum_TabStyle.cross AndAlso field.headMark = 0 AndAlso clipRange.Row2 >= rng.Row1 AndAlso clipRange.Row1 <= rng.Row2 AndAlso clipRange.Column2 >= rng.Column1 AndAlso clipRange.Column1 <= rng.Column2 Then
                startRow = CInt(ReportHelpers.MaxOf(clipRange.Row1, rng.Row1))
                endRow = CInt(ReportHelpers.MinOf(clipRange.Row2, rng.Row2))
                startCol = CInt(ReportHelpers.MaxOf(clipRange.Column1, rng.Column1))
                endCol = CInt(ReportHelpers.MinOf(clipRange.Column2, rng.Column2))
            End If
            ' Applied whenever clipping is on and the sheets match. If nothing overlapped, this
            ' just reapplies the original bounds.
            rng.SetRng(startRow, startCol, endRow, endCol, -1)
        End If
        Dim isNull As Boolean
        Dim cellValue, originalValue As Object
        Dim row, col As Integer
        ' The whole range is read, not just its first cell. The loops below assume 1-based bounds.
        values(index) = ReadRangeValue(rng, False, False)
        If validate Then
            For row = 1 To UBound(values(index), 1)
                For col = 1 To UBound(values(index), 2)
                    ' isNull starts True for each cell so NormalizeValue runs its checks.
                    ' zeroIsNull is False here, so a zero counts as a value.
                    isNull = True
                    cellValue = values(index)(row, col)
                    originalValue = cellValue
                    ' Only Text cells are written back normalized. Number and date cells are
                    ' checked but keep the value as read.
                    If field.BaseType = CESEnum_BaseType.Number Then
                        NormalizeValue(cellValue, field.BaseType, isNull, False, field.TimeFmt, "")
                        ' NormalizeValue leaves numbers unchanged, so any non-empty, non-numeric
                        ' cell raises an error naming the field and the value, which aborts the
                        ' whole fill.
                        If cellValue IsNot Nothing AndAlso Not String.IsNullOrEmpty(CStr(cellValue)) AndAlso Not IsNumeric(cellValue) Then
                            Err.Raise(-1, , Localizer.FormatText(Localizer.GetText("R54954", "@ 列是数字类型，值 @ 无效。"), field.FldName, cellValue))
                        End If
                    ElseIf field.BaseType = CESEnum_BaseType.DateTime Then
                        NormalizeValue(cellValue, field.BaseType, isNull, False, field.TimeFmt, "")
                        ' The message shows the original value, because NormalizeValue may have
                        ' replaced it with Nothing.
                        If IsInvalidDate(originalValue, cellValue) Then
                            Err.Raise(-1, , Localizer.FormatText(Localizer.GetText("R54955", "@ 列是时间类型，值 @ 无效。"), field.FldName, originalValue))
                        End If
                    ElseIf field.BaseType = CESEnum_BaseType.Text Then
                        NormalizeValue(cellValue, field.BaseType, isNull, False, field.TimeFmt, field.IgnoreChar)
                        values(index)(row, col) = cellValue
                    End If
                Next
            Next
        End If
        If readFormula Then
            ' Formulas are read for the same, possibly clipped, bounds as the values.
            formulas(index) = [Operator].GetRngFormula_(rng.sheetIdx, rng.Row1, rng.Column1, rng.Row2, rng.Column2)
        End If
    End Sub

    ''' <summary>
    ''' Builds a comma-separated list of fldId values for fields whose headMark matches, in table
    ''' order or in fieldList order. firstId gets the first match and is left untouched when nothing
    ''' matches. Entries in fieldList are bare ids, looked up with an "F" prefix. Example: fieldList
    ''' "3,7", both fields matching, gives "3,7" and firstId "3".
    ''' </summary>
    Private Function CollectFieldIds(ByRef table As XlTable, ByVal headMark As Integer, ByVal fieldList As String, ByRef firstId As String) As String
        Dim ids() As String = Nothing
        Dim fld As XlField
        Dim i As Integer
        ' Without a list, fields are read by 1-based position up to FieldNum.
        Dim count As Integer = table.FieldNum
        If Len(fieldList) > 0 Then
            ids = Split(fieldList, ",")
            count = UBound(ids, 1) + 1
        End If
        Dim list As String = ""
        For i = 1 To count
            If IsArray(ids) Then
                fld = table("F" & ids(i - 1))
            Else
                fld = table(i)
            End If
            With fld
                If .headMark = headMark Then
                    If Len(list) > 0 Then
                        list &= ","
                    Else
                        firstId = CStr(.fldId)
                    End If
                    list &= CStr(.fldId)
                End If
            End With
        Next
        Return list
    End Function

    ''' <summary>
    ''' Writes the first cell of each selected field into the table's record for the current case
    ''' key in one update, then runs the Base64 pass. It returns True whenever it finishes;
    ''' validation failures surface as raised errors instead.
    ''' </summary>
    Friend Function SaveTableRows(Optional ByVal table As XlTable = Nothing, Optional ByVal fieldList As String = "", Optional ByVal validate As Boolean = False) As Boolean
        Dim ids() As String = Nothing
        Dim allFields, isNull As Boolean
        Dim i, paramIndex, count As Integer
        If Len(fieldList) = 0 Then
            allFields = True
            count = table.FieldCount
        Else
            allFields = False
            ids = Split(fieldList, ",")
            count = ids.Length
        End If
        Dim fld As XlField
        Dim value, rawValue As Object
        Dim tableName As String
        Dim values, keys As CLDBCommon.cESParams
        ' When FillProp.Caption is not "*", it lists the allowed field ids. Selected attachment
        ' fields missing from it are subtracted from count, so if every selected field is such an
        ' attachment, nothing is written and the Base64 pass is skipped too.
        If FillProp.Caption <> "*" Then
            For i = 1 To table.FieldNum
                With table(i)
                    If Not PubFunc.ItemExists(CStr(.fldId), FillProp.Caption, ",") AndAlso .BaseType = CESEnum_BaseType.Attachment Then
                        If allFields OrElse PubFunc.ItemExists("F" & CStr(.fldId), fieldList, ",") Then
                            count = count - 1
                        End If
                    End If
                End With
            Next
        End If
        tableName = "T" & CStr(table.TabId)
        If count > 0 Then
            paramIndex = 0
            values = New CLDBCommon.cESParams()
            If allFields Then
                ' count is reset to the number of fields to walk. The reduced count served only as
                ' the guard above.
                count = table.FieldNum
            Else
                count = ids.Length
            End If
            For i = 1 To count
                If allFields Then
                    fld = table(i)
                Else
                    fld = table(ids(i - 1))
                End If
                With fld
                    ' Excluded attachment fields are skipped: always when all fields are selected,
                    ' and in list mode when fieldList holds "F" plus the id.
                    If FillProp.Caption <> "*" AndAlso Not PubFunc.ItemExists(CStr(.fldId), FillProp.Caption, ",") AndAlso .BaseType = CESEnum_BaseType.Attachment Then
                        If allFields Then
                            Continue For
                        End If
                        If PubFunc.ItemExists("F" & CStr(.fldId), fieldList, ",") Then
                            Continue For
                        End If
                    End If
                    ' Fields named as targets in FillProp.Tag are left to ComputeFileBase64.
                    If IsIgnoredField(fld.fldId) Then
                        Continue For
                    End If
                    ' Only fields with Status set are written. paramIndex counts only these, so
                    ' parameter positions stay contiguous.
                    If .Status Then
                        ' Only the first cell is read, since the update below is keyed by kk
                        ' alone.
                        value = ReadRangeValue(.CurrentRange, True, False)
                        rawValue = value
                        isNull = True
                        ' zeroIsNull False keeps zeros as values. The resulting isNull goes
                        ' straight into SetColObject.
                        NormalizeValue(value, .BaseType, isNull, False, .TimeFmt, .IgnoreChar)
                        If validate Then
                            If .BaseType = CESEnum_BaseType.Number Then
                                If value IsNot Nothing AndAlso Not String.IsNullOrEmpty(CStr(value)) AndAlso Not IsNumeric(value) Then
                                    Err.Raise(-1, , Localizer.FormatText(Localizer.GetText("R54954", "@ 列是数字类型，值 @ 无效。"), fld.FldName, value))
                                End If
                            ElseIf .BaseType = CESEnum_BaseType.DateTime AndAlso IsInvalidDate(rawValue, value) Then
                                Err.Raise(-1, , Localizer.FormatText(Localizer.GetText("R54955", "@ 列是时间类型，值 @ 无效。"), fld.FldName, rawValue))
                            End If
                        End If
                        DBHelper.SetColObject(values, "F" & CStr(.fldId), value, ToDataType(.BaseType), isNull, Nothing, False, paramIndex)
                        paramIndex = paramIndex + 1
                    End If
                End With
            Next
            ' No update runs when every field was skipped or inactive. The target table is "T"
            ' plus TabId, keyed by the case key in kk.
            If paramIndex > 0 Then
                keys = New CLDBCommon.cESParams()
                keys.SetText(0, "kk", _caseKey, False, False, Nothing)
                Dba.UpdateTable(tableName, values, keys, Nothing, Nothing, Nothing)
            End If
            ' This runs even when no update was made, and is limited to fieldList when one is
            ' given.
            ComputeFileBase64(table, fieldList)
        End If
        Return True
    End Function

    ''' <summary>
    ''' True when the id follows a colon in FillProp.Tag, that is, when it is the target of a pair.
    ''' The appended comma lets the last pair match. Example: tag "4:9,5:12" and id 12 searches
    ''' "4:9,5:12," for ":12," and returns True; id 4 returns False.
    ''' </summary>
    Private Function IsIgnoredField(ByVal fieldId As Integer) As Boolean
        Dim tagText As String = FillProp.Tag
        If String.IsNullOrEmpty(tagText) Then
            Return False
        End If
        Return (tagText & ",").Contains(":" & fieldId.ToString() & ",")
    End Function

    ''' <summary>
    ''' Parses the `source:target` pairs in FillProp.Tag into a map from target to source. Only
    ''' targets whose field belongs to table are kept, and only the first pair for each target.
    ''' Example: "4:9,5:9" gives {9→4}. An empty tag gives an empty map.
    ''' </summary>
    Private Function BuildFieldMap(ByVal table As XlTable) As Dictionary(Of Integer, Integer)
        Dim pairs() As String
        Dim targetId, sourceId As Integer
        Dim fld As XlField
        Dim map As New Dictionary(Of Integer, Integer)
        Dim tagText As String = FillProp.Tag
        If String.IsNullOrEmpty(tagText) Then
            Return map
        End If
        Dim pair As String
        pairs = tagText.Split(","c)
        For Each pair In pairs
            ' Each entry must be two integers joined by a colon; CInt raises on anything else.
            sourceId = CInt(pair.Split(":"c)(0))
            targetId = CInt(pair.Split(":"c)(1))
            fld = _tables.GetFld(targetId)
            ' Reference comparison: the target field's parent must be this very table object.
            If fld.Parent IsNot table Then
                Continue For
            End If
            If map.ContainsKey(targetId) Then
                Continue For
            End If
            map.Add(targetId, sourceId)
        Next
        Return map
    End Function

    ''' <summary>
    ''' For each target→source pair of table, fills the target field with Base64 text of the file
    ''' recorded for the matching source cell, and sets the sheet cell to the "Base64Code" marker.
    ''' It opens its own transaction only if none is open, leaving an outer one to the caller.
    ''' Errors are reported through ErrorControl.EchoError and are not rethrown.
    ''' </summary>
    Private Sub ComputeFileBase64(ByVal table As XlTable, Optional ByVal fieldList As String = "")
        Dim wasInTrans As Boolean
        Dim fieldMap As Dictionary(Of Integer, Integer) = BuildFieldMap(table)
        Dim values, keys As CLDBCommon.cESParams
        Dim computed As Boolean
        Dim col, fieldId, targetCol, targetRow, sourceId As Integer
        Dim targetField As XlField
        Dim casePic As ESCasePic
        Dim sourceField As XlField
        Dim fileInfo As Dictionary(Of String, String)
        Dim value As Object
        Dim row As Integer
        Dim base64, key, path, sqlText, condition As String
        Dim query As String
        If fieldMap IsNot Nothing Then
            If fieldMap.Count = 0 Then
                Return
            End If
            wasInTrans = Dba.inTrans
            If Not wasInTrans Then
                Dba.BeginTrans()
            End If
            Try
                path = ""
                fileInfo = New Dictionary(Of String, String)
                sqlText = "select path from {0} where kk=? and rtfId={1} and r={2} and c={3}"
                values = New CLDBCommon.cESParams()
                keys = New CLDBCommon.cESParams()
                keys.SetText(0, "kk", _caseKey, False, False, Nothing)
                casePic = New ESCasePic()
                casePic.Connect(SharedState.ConnectionState, "", "")
                For Each fieldId In fieldMap.Keys
                    ' The empty branch skips fields missing from fieldList when a list is given.
                    If fieldList <> "" AndAlso Not PubFunc.ItemExists("F" & CStr(fieldId), fieldList, ",") Then
                    Else
                        targetField = _tables.GetFld(fieldId)
                        sourceId = fieldMap(fieldId)
                        sourceField = _tables.GetFld(sourceId)
                        ' Simple tables hold one record per case, keyed by kk only.
                        If table.Style = CESEnum_TabStyle.simple Then
                            computed = False
                            value = ReadRangeValue(targetField.CurrentRange, True, False)
                            ' A cell already reading "Base64Code" is skipped. A cell starting
                            ' "Base64Code_NeedCompute" triggers a path lookup by case key, source
                            ' field id and the source cell's row and column: in case_pic for
                            ' picture fields, otherwise in case_link.
                            If value IsNot Nothing AndAlso value.ToString() = "Base64Code" Then
                                Continue For
                            End If
                            If value IsNot Nothing AndAlso value.ToString().StartsWith("Base64Code_NeedCompute") Then
                                row = sourceField.CurrentRange.Row1
                                col = sourceField.CurrentRange.Column1
                                value = ""
                                Using pathRs As CLDBCommon.IESRecordset = Dba.ExecQuery(String.Format(sqlText, IIf(sourceField.BaseType = CESEnum_BaseType.Picture, "case_pic", "case_link"), sourceId, row, col), keys, Nothing)
                                    If Not pathRs.eof Then
                                        value = PubFunc.File2Base64(pathRs.fieldsText("path", ""))
                                        computed = True
                                    End If
                                End Using
                            End If
                            ' Any other cell content is written through unchanged. A NeedCompute
                            ' marker with no stored path writes empty text.
                            values.Clear()
                            values.SetText(0, targetField.LocalName, CStr(value), False, False, Nothing)
                            Dba.UpdateTable(table.LocalName, values, keys, Nothing, Nothing, Nothing)
                            If computed Then
                                ' The marker is set only after a file was actually read, so the
                                ' next pass skips this cell.
                                [Operator].setRngVal_1("Base64Code", table.SheetId, targetField.CurrentRange.Row1, targetField.CurrentRange.Column1, targetField.BaseType, False, False, False, False, False)
                            End If
                        ElseIf table.Style = CESEnum_TabStyle.byRow OrElse table.Style = CESEnum_TabStyle.byCol Then
                            ' byRow and byCol tables: only records whose target column starts with
                            ' "Base64Code" are recomputed.
                            condition = String.Format(" (F{0} like '{1}%') ", fieldId, "Base64Code")
                            query = String.Format("select rn,F{0} from {1} where kk=? and ({2})", fieldId, table.LocalName, condition)
                            Using rowsRs As CLDBCommon.IESRecordset = Dba.ExecQuery(query, keys, Nothing)
                                If rowsRs.eof Then
                                    Continue For
                                End If
                                ' Maps "sheet-row-col" of source cells to local file paths,
                                ' fetched once per field.
                                fileInfo = casePic.GetLocalFileInfo(_caseKey, sourceId)
                                Do While Not rowsRs.eof
                                    If table.Style = CESEnum_TabStyle.byRow Then
                                        ' rn is the 1-based record number. Example: a source field
                                        ' starting at row 5 with rn 3 gives row 7, and the target
                                        ' cell is that row in the target's column. byCol mirrors
                                        ' this with columns.
                                        row = rowsRs.fieldsInt("rn", 0) + sourceField.CurrentRange.Row1 - 1
                                        col = sourceField.CurrentRange.Column1
                                        targetRow = row
                                        targetCol = targetField.CurrentRange.Column1
                                    ElseIf table.Style = CESEnum_TabStyle.byCol Then
                                        row = sourceField.CurrentRange.Row1
                                        col = rowsRs.fieldsInt("rn", 0) + sourceField.CurrentRange.Column1 - 1
                                        targetRow = targetField.CurrentRange.Row1
                                        targetCol = col
                                    End If
                                    base64 = ""
                                    key = String.Format("{0}-{1}-{2}", table.SheetId, row, col)
                                    If fileInfo.ContainsKey(key) Then
                                        path = fileInfo(key)
                                        base64 = PubFunc.File2Base64(path)
                                    End If
                                    ' Each record is updated by kk plus rn, so the keys are
                                    ' rebuilt for every row.
                                    keys.Clear()
                                    keys.SetText(0, "kk", _caseKey, False, False, Nothing)
                                    keys.SetInt(1, "rn", rowsRs.fieldsInt("rn", 0), False, Nothing)
                                    values.Clear()
                                    values.SetText(0, targetField.LocalName, base64, False, False, Nothing)
                                    Dba.UpdateTable(table.LocalName, values, keys, Nothing, Nothing, Nothing)
                                    ' The marker is set only when a file was found; otherwise both
                                    ' the cell and the column get empty text.
                                    [Operator].setRngVal_1(IIf(base64 <> "", "Base64Code", ""), table.SheetId, targetRow, targetCol, targetField.BaseType, False, False, False, False, False)
                                    rowsRs.MoveNext()
                                Loop
                            End Using
                        End If
                    End If
                Next
                ' Commits only a transaction this method opened.
                If Not wasInTrans AndAlso Dba.inTrans Then
                    Dba.CommitTrans()
                End If
            Catch ex As Exception
                If Not wasInTrans AndAlso Dba.inTrans Then
                    Dba.RollbackTrans()
                End If
                ErrorControl.EchoError(ex, -1, "ComputeFileBase64", AppInstance.ExcelAppHwnd)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads the range through Operator.GetRngVal_ as a 1-based 2-D array; address receives the
    ''' address that was read. firstCellOnly returns only element (1,1).
    ''' </summary>
    Friend Function ReadRangeValue(ByRef rng As XlRange, Optional ByVal firstCellOnly As Boolean = False, Optional ByVal asText As Boolean = False, Optional ByRef address As String = "") As Object
        Dim data As Object = [Operator].GetRngVal_(rng.sheetIdx, rng.Row1, rng.Column1, rng.Row2, rng.Column2, asText, address, firstCellOnly)
        Dim result As Object
        Dim column(,), picked(,) As Object
        Dim colOffset, addrCol1, addrCol2, addrRow1, addrRow2, i As Integer
        If firstCellOnly Then
            result = data(1, 1)
        Else
            ' When a single-column range returns more rows than asked, the first n items are
            ' copied into a 1-based n×1 array. The other branches return the array as read.
            If rng.Column1 = rng.Column2 AndAlso rng.Row2 - rng.Row1 + 1 < UBound(data, 1) Then
                column = CType(Array.CreateInstance(GetType(Object), {rng.Row2 - rng.Row1 + 1, 1}, {1, 1}), Object(,))
                Array.Copy(data, column, rng.Row2 - rng.Row1 + 1)
                result = column
            ElseIf rng.Column1 = rng.Column2 AndAlso rng.Row2 - rng.Row1 + 1 = UBound(data, 1) AndAlso data.length <> rng.Row2 - rng.Row1 + 1 Then
                If Not String.IsNullOrEmpty(address) Then
                    Try
                        CellAddress.TryParseRange(address, addrRow1, addrCol1, addrRow2, addrCol2, "")
                        picked = CType(Array.CreateInstance(GetType(Object), {rng.Row2 - rng.Row1 + 1, 1}, {1, 1}), Object(,))
                        colOffset = rng.Column1 - addrCol1 + 1
                        For i = 1 To rng.Row2 - rng.Row1 + 1
                            picked(i, 1) = data(i, colOffset)
                        Next
                        result = picked
                    Catch ex As Exception
                        result = data
                    End Try
                Else
                    result = data
                End If
            Else
                result = data
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' True when NormalizeValue turned a non-empty value that is not a date into Nothing.
    ''' </summary>
    Private Function IsInvalidDate(ByVal original As Object, ByVal normalized As Object) As Boolean
        ' A non-Nothing result means NormalizeValue kept the value. Missing, DBNull and error
        ' originals are blanks, not invalid.
        If normalized IsNot Nothing OrElse original Is Nothing OrElse IsDBNull(original) OrElse IsError(original) Then
            Return False
        End If
        Dim text As String = Trim(CStr(original))
        ' These are the same blanks NormalizeValue treats as empty: whitespace, the non-breaking
        ' space and "0".
        If text = "" OrElse text = ChrW(160) OrElse text = "0" Then
            Return False
        End If
        ' A numeric original reaches here only if FormatExcelTime produced nothing usable. IsDate
        ' then rejects the bare number, so it counts as invalid.
        Return Not IsDate(original)
    End Function

    ''' <summary>
    ''' Number and DateTime map to their database types. Every other base type, including
    ''' attachments and pictures, is sent as Text.
    ''' </summary>
    Private Function ToDataType(ByVal baseType As CESEnum_BaseType) As CLDBCommon.ESDataTypes
        Dim dataType As CLDBCommon.ESDataTypes
        If baseType = CESEnum_BaseType.Number Then
            dataType = CLDBCommon.ESDataTypes.Number
        ElseIf baseType = CESEnum_BaseType.DateTime Then
            dataType = CLDBCommon.ESDataTypes.DateTime
        Else
            dataType = CLDBCommon.ESDataTypes.Text
        End If
        Return dataType
    End Function
End Class
