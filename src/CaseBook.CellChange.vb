' Reacts to a change in a worksheet cell range. It finds the field under the top-left cell, puts
' back or tidies values the user may not edit, and gathers auto-ID, barcode and rule triggers from
' that field and from the cells beyond it. ApplyCellRule and ApplyFields fill two "table to field
' names" dictionaries and two comma-separated table-name lists through CollectTriggers.
' FlushPending then hands them to SaveAutoIds and SaveBarcodes. Both of those write tables back
' before their server request; SaveBarcodes then clears the barcode cells and reloads pictures.
' _currentValue carries the anchor cell's value from one change to the next.
Partial Friend Class CaseBook
    Inherits SheetExporterBase

    ''' <summary>
    ''' nRow1/nCol1 is the anchor cell and nRow2/nCol2 the far corner of the changed block. With
    ''' bOnlyRange true, triggers come only from the anchor field. Otherwise cells past the anchor
    ''' field's own range are also scanned for other fields. The anchor's final value is stored in
    ''' _currentValue for the next call to compare against.
    ''' </summary>
    Friend Sub ApplyCellRule(ByVal nSheetId As Integer, ByVal nRow1 As Integer, ByVal nCol1 As Integer, ByVal nRow2 As Integer, ByVal nCol2 As Integer, ByVal bOnlyRange As Boolean)
        Dim nColFrom, nColTo, nRowFrom, nRowTo As Integer
        Dim dicBarcode As Dictionary(Of String, String)
        Dim oColNums As HashSet(Of Integer)
        Dim dicAutoId As Dictionary(Of String, String)
        Dim nRow, nCol As Integer
        Dim eStyle As CESEnum_TabStyle
        Dim oFld As XlField
        Dim oTab As XlTable = Nothing
        oFld = Nothing
        eStyle = CESEnum_TabStyle.simple
        Dim oRng As XlRange
        Dim sAutoIdNames, sBarcodeNames, sVal As String
        Dim bEventsOff As Boolean

        ' Only the top-left cell decides which field this change belongs to. With no field there,
        ' or a field whose Status is false, nothing runs and _currentValue keeps its old value.
        If Not FindField(nSheetId, nRow1, nCol1, nRow1, nCol1, oFld, eStyle, oTab, False, False, Nothing) Then
            Exit Sub
        End If
        If Not (oFld IsNot Nothing AndAlso oFld.Status) Then
            Exit Sub
        End If

        dicAutoId = New Dictionary(Of String, String)
        dicBarcode = New Dictionary(Of String, String)
        sBarcodeNames = ""

        ' Selects fields whose typed value is constrained: select lists without StdMia, read-only
        ' linked, hidden, auto-ID triggering, fingerprint, barcode without BarcodeMia on its first
        ' standard entry, and location fields.
        If ((oFld.StdType = CESEnum_StdType.ListSelect OrElse oFld.StdType = CESEnum_StdType.TreeSelect OrElse oFld.StdType = CESEnum_StdType.MultiSelect OrElse oFld.StdType = CESEnum_StdType.CascadeSelect) AndAlso Not oFld.StdMia) OrElse
            (oFld.LinkType <> Enum_LinkType.None AndAlso oFld.CtlType = CESxlEnum_ctlType.eXlReadOnly) OrElse
            oFld.CtlType = CESxlEnum_ctlType.eXlHidden OrElse
            oFld.triggerAutoId <> "" OrElse
            (SharedState.Home.UseFingerPrint AndAlso oFld.InputFingerPrint) OrElse
            oFld.BaseType = CESEnum_BaseType.FingerPrint OrElse
            (oFld.BaseType = CESEnum_BaseType.Barcode AndAlso oFld.m_oFldStdList.Count > 0 AndAlso Not oFld.m_oFldStdList.Item(0).BarcodeMia) OrElse
            oFld.locType <> CESEnum_LocType.None Then

            sVal = CStr([Operator].getValue2(nSheetId, nRow1, nCol1))
            ' This test is narrower than the outer one: auto-ID and location fields are missing,
            ' so they always fall to the Else branch. Select lists only revert on a non-empty
            ' value, so clearing them is allowed. Any barcode reverts here. Example: a hidden
            ' field holding "A" gets "B" typed in, so "A" is written back and the method ends.
            If sVal <> CStr(_currentValue) AndAlso
                ((Len(sVal) > 0 AndAlso (oFld.StdType = CESEnum_StdType.ListSelect OrElse oFld.StdType = CESEnum_StdType.TreeSelect OrElse oFld.StdType = CESEnum_StdType.MultiSelect OrElse oFld.StdType = CESEnum_StdType.CascadeSelect) AndAlso Not oFld.StdMia) OrElse
                 (oFld.LinkType <> Enum_LinkType.None AndAlso oFld.CtlType = CESxlEnum_ctlType.eXlReadOnly) OrElse
                 oFld.CtlType = CESxlEnum_ctlType.eXlHidden OrElse
                 (SharedState.Home.UseFingerPrint AndAlso (oFld.InputFingerPrint OrElse oFld.BaseType = CESEnum_BaseType.FingerPrint)) OrElse
                 oFld.BaseType = CESEnum_BaseType.Barcode) Then
                ' While _isClosing is set, no value is put back and processing continues below as
                ' a normal change.
                If Not _isClosing Then
                    ' Errors from the writes below are skipped, so the event switch is still
                    ' restored before leaving.
                    On Error Resume Next
                    ' Events are turned off so that writing the old value is not reported as a new
                    ' cell change. They are turned back on only if this call turned them off.
                    bEventsOff = DisableEvents()
                    [Operator].setValue2(nSheetId, nRow1, nCol1, _currentValue)
                    ' If the user emptied a hyperlink or linked cell, its link is added back with
                    ' blank text after the old value is restored.
                    If Len(sVal) = 0 And (oFld.BaseType = CESEnum_BaseType.Hyperlink Or Not oFld.LinkType = Enum_LinkType.None) Then
                        [Operator].AddLink(nSheetId, nRow1, nCol1, "", "", False, False, 0, 0, CESEnum_SetPromptStyleType.ByLockChange)
                    End If
                    If bEventsOff Then
                        EnableEvents()
                    End If
                    Exit Sub
                End If
            Else
                ' An unchanged, non-empty value means there is nothing to do. Auto-ID fields still
                ' go on, so their triggers fire even without a change.
                If Len(sVal) > 0 And sVal = CStr(_currentValue) And oFld.triggerAutoId = "" Then
                    Exit Sub
                End If
                ' An emptied link cell gets its link placeholder back. A location field with a
                ' value is emptied instead.
                If Len(sVal) = 0 Then
                    If oFld.BaseType = CESEnum_BaseType.Hyperlink Or Not oFld.LinkType = Enum_LinkType.None Then
                        [Operator].AddLink(nSheetId, nRow1, nCol1, "", "", False, False, 0, 0, CESEnum_SetPromptStyleType.ByLockChange)
                    End If
                ElseIf oFld.locType <> CESEnum_LocType.None Then
                    [Operator].setValue2(nSheetId, nRow1, nCol1, "")
                End If
            End If
        End If

        oRng = New XlRange()
        sAutoIdNames = ""
        ' A barcode field marked BarcodeMia has its non-empty text decoded. DecodeBarcode receives
        ' both dictionaries and both name lists, so it can add entries before the flush.
        If oFld.StdType = CESEnum_StdType.Barcode AndAlso oFld.m_oFldStdList.Count > 0 AndAlso oFld.m_oFldStdList.Item(0).BarcodeMia Then
            sVal = CStr([Operator].getValue2(nSheetId, nRow1, nCol1))
            If Len(sVal) > 0 Then
                DecodeBarcode("", nRow1, nCol1, oFld, Nothing, dicAutoId, sAutoIdNames, dicBarcode, sBarcodeNames, sVal)
            End If
        End If

        ' Property bindings are synced only when the anchor cell is empty.
        If oFld.PropBinds IsNot Nothing AndAlso oFld.PropBinds.Count > 0 Then
            sVal = CStr([Operator].getValue2(nSheetId, nRow1, nCol1))
            If String.IsNullOrEmpty(sVal) Then
                SyncPropBindings(oFld, nSheetId, nRow1, nCol1)
            End If
        End If

        ' Only fields with no standard type have ignored characters stripped across the changed
        ' block.
        If oFld.StdType = CESEnum_StdType.None Then
            ApplyToRange(nSheetId, nRow1, nCol1, nRow2, nCol2, bOnlyRange)
        End If

        ' An empty sTabName makes CollectTriggers apply every rule in the anchor field's trigger
        ' list, with no per-table filter.
        CollectTriggers(oTab.LocalName, oFld, dicAutoId, sAutoIdNames, dicBarcode, sBarcodeNames, "")

        ' oFld and oTab are overwritten by the FindField calls in the scan below. The form-control
        ' check at the end therefore uses this saved anchor.
        Dim oAnchorFld As XlField = oFld
        oColNums = New HashSet(Of Integer)
        If bOnlyRange Then
            oRng.SetRng(nRow1, nCol1, nRow2, nCol2, oTab.SheetId)
            If _collectItems Then
                CaptureFieldValues(nRow1, nCol1, nRow2, nCol2, oFld, oTab, oColNums)
            End If
        Else
            ' The table style decides the range passed to the flush and which cells lie beyond the
            ' anchor field. For byRow: field columns 3–5 and a selection over rows 10–12, columns
            ' 3–8 give oRng rows 10–12, columns 3–5, and the scan covers row 10, columns 6–8. For
            ' simple, the scan covers the whole selection, the anchor cell included.
            If eStyle = CESEnum_TabStyle.simple Then
                oRng.SetRng(nRow1, nCol1, nRow2, nCol2, oTab.SheetId)
                nRowFrom = nRow1
                nRowTo = nRow2
                nColFrom = nCol1
                nColTo = nCol2
            ElseIf eStyle = CESEnum_TabStyle.byRow Then
                oRng.SetRng(nRow1, oFld.CurrentRange.Column1, nRow2, oFld.CurrentRange.Column2, oTab.SheetId)
                nRowFrom = nRow1
                nRowTo = nRow1
                nColFrom = oFld.CurrentRange.Column2 + 1
                nColTo = nCol2
            ElseIf eStyle = CESEnum_TabStyle.byCol Then
                ' byCol mirrors byRow: it scans rows below the field's range, in the first
                ' selected column only.
                oRng.SetRng(oFld.CurrentRange.Row1, nCol1, oFld.CurrentRange.Row2, nCol2, oTab.SheetId)
                nRowFrom = oFld.CurrentRange.Row2 + 1
                nRowTo = nRow2
                nColFrom = nCol1
                nColTo = nCol1
            Else
                ' For cross tables oRng is the overlap of the field range and the selection, and
                ' nothing is scanned. Field rows 5–20, columns 2–4 and selection rows 8–30,
                ' columns 3–9 give rows 8–20, columns 3–4.
                oRng.SetRng(CInt(ReportHelpers.MaxOf(oFld.CurrentRange.Row1, nRow1)), CInt(ReportHelpers.MaxOf(oFld.CurrentRange.Column1, nCol1)), CInt(ReportHelpers.MinOf(oFld.CurrentRange.Row2, nRow2)), CInt(ReportHelpers.MinOf(oFld.CurrentRange.Column2, nCol2)), oTab.SheetId)
            End If

            ' CaptureFieldValues always gets the full selection bounds. oColNums is the same set
            ' on every call, so its contents build up over the scan.
            If _collectItems Then
                CaptureFieldValues(nRow1, nCol1, nRow2, nCol2, oFld, oTab, oColNums)
            End If

            If eStyle <> CESEnum_TabStyle.cross Then
                ' Each scanned cell is looked up on its own. Cells with a field add that field's
                ' triggers under the table FindField returned.
                For nRow = nRowFrom To nRowTo
                    For nCol = nColFrom To nColTo
                        If FindField(nSheetId, nRow, nCol, nRow, nCol, oFld, eStyle, oTab, False, False, Nothing) Then
                            CollectTriggers(oTab.LocalName, oFld, dicAutoId, sAutoIdNames, dicBarcode, sBarcodeNames, "")
                            If _collectItems Then
                                CaptureFieldValues(nRow1, nCol1, nRow2, nCol2, oFld, oTab, oColNums)
                            End If
                        End If
                    Next
                Next
            End If
        End If

        ' One flush covers everything gathered. It runs as a query rule limited to oRng.
        FlushPending(dicAutoId, sAutoIdNames, dicBarcode, sBarcodeNames, True, oRng, True)

        ' _currentValue still holds the value from before this change here, so the form control is
        ' refreshed only when the cell really differs.
        If oAnchorFld.StdType = CESEnum_StdType.FormControl AndAlso Not Object.Equals([Operator].getValue2(nSheetId, nRow1, nCol1), _currentValue) Then
            [Operator].SetFormControlValue(nSheetId, nRow1, nCol1)
        End If
        [Operator].SetStyleOfFillPromptCell(nSheetId, nRow1, nCol1, nRow2, nCol2, False)
        ' Becomes the baseline that the next change is compared against.
        _currentValue = [Operator].getValue2(nSheetId, nRow1, nCol1)
    End Sub

    ''' <summary>
    ''' With bOnlyRange set, only the anchor cell is cleaned. Otherwise each cell in the rectangle
    ''' is cleaned using its own field's rules, skipping cells whose field Status is false. Any
    ''' exception ends the pass without being reported.
    ''' </summary>
    Private Sub ApplyToRange(ByVal nSheetId As Integer, ByVal nRow1 As Integer, ByVal nCol1 As Integer, ByVal nRow2 As Integer, ByVal nCol2 As Integer, ByVal bOnlyRange As Boolean)
        Try
            Dim eStyle As CESEnum_TabStyle
            Dim oFld As XlField
            Dim oTab As XlTable = Nothing
            oFld = Nothing
            eStyle = CESEnum_TabStyle.simple
            Dim nRow, nCol As Integer

            If Not FindField(nSheetId, nRow1, nCol1, nRow1, nCol1, oFld, eStyle, oTab, False, False, Nothing) Then
                Exit Sub
            End If
            If Not (oFld IsNot Nothing AndAlso oFld.Status) Then
                Exit Sub
            End If

            If bOnlyRange Then
                StripIgnoredChars(oFld, nSheetId, nRow1, nCol1)
                Exit Sub
            End If

            For nRow = nRow1 To nRow2
                For nCol = nCol1 To nCol2
                    If FindField(nSheetId, nRow, nCol, nRow, nCol, oFld, eStyle, oTab, False, False, Nothing) Then
                        If Not (oFld IsNot Nothing AndAlso oFld.Status) Then
                            Continue For
                        End If
                        StripIgnoredChars(oFld, nSheetId, nRow, nCol)
                    End If
                Next
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' IgnoreChar is a comma-separated list. CHAR(10) and CHAR(32), in any letter case, mean line
    ''' feed and space; any other item is removed as literal text. Example: "-,CHAR(32)" turns "12 -
    ''' 34" into "1234". Because the list splits on commas, a comma cannot itself be listed. The
    ''' cell is rewritten only when the text changed.
    ''' </summary>
    Private Sub StripIgnoredChars(ByVal oFld As XlField, ByVal nSheetId As Integer, ByVal nRow As Integer, ByVal nCol As Integer)
        If String.IsNullOrEmpty(oFld.IgnoreChar) = True Then
            Exit Sub
        End If

        Dim asIgnors() As String
        Dim oCurVal As Object = [Operator].getValue2(nSheetId, nRow, nCol)
        If oCurVal Is Nothing Then Exit Sub
        Dim oPreVal As Object = oCurVal
        Dim sOneIgnor As String
        Dim nIdx As Integer

        asIgnors = oFld.IgnoreChar.Split(",")
        For nIdx = 0 To asIgnors.Length - 1
            sOneIgnor = asIgnors(nIdx)
            If sOneIgnor.ToUpper = "CHAR(10)" Then
                oCurVal = oCurVal.ToString.Replace(vbLf, "")
            ElseIf sOneIgnor.ToUpper = "CHAR(32)" Then
                oCurVal = oCurVal.ToString.Replace(" ", "")
            Else
                oCurVal = oCurVal.ToString.Replace(sOneIgnor, "")
            End If
        Next
        If oPreVal <> oCurVal Then
            [Operator].setValue2(nSheetId, nRow, nCol, oCurVal)
        End If
    End Sub

    ''' <summary>
    ''' Runs in three stages: pending look-ahead rules (only when _ruleAgent has work), then
    ''' auto-IDs, then barcodes. The workbook is unprotected at most once, when the first stage
    ''' needs it, and protected again in Finally only if this call unprotected it. Any failure is
    ''' raised again with code -988 and the original message.
    ''' </summary>
    Private Sub FlushPending(ByRef arDic As Dictionary(Of String, String),
                    ByVal sAKidNames As String,
                    ByRef arDicByBarcode As Dictionary(Of String, String),
                    ByVal sBarcodeNames As String,
                    Optional bIsQueryRule As Boolean = False,
                    Optional oRng As XlRange = Nothing,
                    Optional bIsLookAheadTrigger As Boolean = True)
        Dim bIsScreenOn As Boolean = False

        Try
            If Not _ruleAgent.IsEmpty Then
                If bIsLookAheadTrigger = True Then
                    If bIsScreenOn = False Then bIsScreenOn = UnprotectWorkbook(False)
                    ApplyTriggerRules("", False, False, bIsQueryRule, oRng, arDic, sAKidNames, arDicByBarcode, sBarcodeNames, True)
                End If
            End If

            If arDic.Count > 0 Then
                Dim sExpr As String
                ' The dictionary becomes a "table:fields;table:fields" string, the form that
                ' ClearRangeValues, BuildEmptyFieldMap and BuildBarcodeSizes split apart.
                sExpr = ReportHelpers.JoinDictionaryItems(arDic, ";", ":", True)
                If Not String.IsNullOrEmpty(sExpr) Then
                    If bIsScreenOn = False Then bIsScreenOn = UnprotectWorkbook(False)
                    Call SaveAutoIds(sExpr, sAKidNames, bIsQueryRule, oRng)
                    ' Rule triggers for the auto-ID fields are collected only after SaveAutoIds
                    ' has shown the new values, and they use the same expression.
                    Call CollectRuleTriggers(sExpr, arDic, sAKidNames, arDicByBarcode, sBarcodeNames)
                End If
            End If

            If arDicByBarcode.Count > 0 Then
                Dim sBarcodeExpr As String
                sBarcodeExpr = ReportHelpers.JoinDictionaryItems(arDicByBarcode, ";", ":", True)
                If Not String.IsNullOrEmpty(sBarcodeExpr) Then
                    If bIsScreenOn = False Then bIsScreenOn = UnprotectWorkbook(False)
                    Call SaveBarcodes(sBarcodeExpr, sBarcodeNames, bIsQueryRule, oRng)
                End If
            End If
        Catch ex As Exception
            Throw New ESCustomedException(ex.Message, -988)
        Finally
            If bIsScreenOn = True Then ProtectWorkbook(0)
        End Try
    End Sub

    ''' <summary>
    ''' Gathers triggers from a list of fields, each under its parent table's name. It then flushes
    ''' once with no range and not as a query rule.
    ''' </summary>
    Public Sub ApplyFields(ByVal oFldList As List(Of XlField))
        Dim dicChangeAKID As New Dictionary(Of String, String)
        Dim sChangeAk As String = ""
        Dim dicTabPromternort As Dictionary(Of String, String)
        dicTabPromternort = New Dictionary(Of String, String)
        Dim sChangeBarcode As String
        sChangeBarcode = ""

        For Each oFld As XlField In oFldList
            Dim oTab As XlTable
            oTab = oFld.Parent
            CollectTriggers(oTab.LocalName, oFld, dicChangeAKID, sChangeAk, dicTabPromternort, sChangeBarcode, "")
        Next

        FlushPending(dicChangeAKID, sChangeAk, dicTabPromternort, sChangeBarcode, False, Nothing, True)
    End Sub

    ''' <summary>
    ''' Rule IDs missing from _rules are dropped only in the filtered path. The filter also skips
    ''' query rules whose destination table is sTabName itself. Example: triggerRule "R1,R2" with R1
    ''' a query rule aimed at sTabName applies only R2. Auto-ID and barcode triggers are merged into
    ''' their maps, and the current table name is added to the matching name list.
    ''' </summary>
    Private Sub CollectTriggers(ByVal sCurTabName As String,
                    ByRef oFld As XlField,
                    ByRef arDic As Dictionary(Of String, String),
                    ByRef sAKIDNames As String,
                    ByRef arDicByBarcode As Dictionary(Of String, String),
                    ByRef sBarcodeNames As String,
                    Optional ByVal sTabName As String = "")
        Dim asRules() As String
        Dim sOneRuleId As String
        With oFld
            If Not String.IsNullOrEmpty(.triggerRule) Then
                If Not String.IsNullOrEmpty(sTabName) Then '只有是在整张表中才需要检查
                    Dim sRulesInQuery As String = ""

                    asRules = .triggerRule.Split(",")
                    For Each sOneRuleId In asRules
                        If _rules.ContainsKey(sOneRuleId) Then
                            Dim oQRule As cRuleQry
                            oQRule = TryCast(_rules.Item(sOneRuleId), cRuleQry)
                            If Not oQRule Is Nothing Then
                                If oQRule.DestTabLocalName = sTabName Then
                                    Continue For
                                End If
                            End If

                            PubFunc.AppItemToList(sOneRuleId, sRulesInQuery, ",", False)
                        End If
                    Next

                    If Not String.IsNullOrEmpty(sRulesInQuery) Then
                        ApplyRules(.fldId, sRulesInQuery)
                    End If
                Else
                    ApplyRules(.fldId, .triggerRule)
                End If
            End If

            If Not String.IsNullOrEmpty(.triggerAutoId) Then
                BuildTableFieldMap(arDic, .triggerAutoId)
                PubFunc.AppItemToList(sCurTabName, sAKIDNames, ",", False)
            End If

            If Not String.IsNullOrEmpty(.triggerBarcode) Then
                BuildTableFieldMap(arDicByBarcode, .triggerBarcode)
                PubFunc.AppItemToList(sCurTabName, sBarcodeNames, ",", False)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Writes back each simple table and each named non-simple table, then asks the server for
    ''' barcodes. BuildBarcodeSizes rewrites sExpr by reference, so ClearRangeValues receives field
    ''' names carrying size suffixes. The cells are then cleared and pictures reloaded.
    ''' </summary>
    Private Sub SaveBarcodes(ByVal sExpr As String,
                    ByVal sTabNames As String,
                    Optional ByVal bIsQueryRule As Boolean = False,
                    Optional ByRef oRng As XlRange = Nothing)
        Dim bCover As Boolean
        Dim oTab As XlTable
        Dim nIdx As Integer

        For nIdx = 1 To _tables.Count()
            oTab = _tables.Item(nIdx)
            If oTab.Style = CESEnum_TabStyle.simple Then
                SaveTableRows(oTab, "", False)
            ElseIf InStr(1, "," & sTabNames & ",", "," & oTab.LocalName & ",") > 0 Then
                bCover = False
                If bIsQueryRule Then
                    ' For query rules, HasTableField decides from oRng whether the write-back
                    ' covers this table.
                    bCover = HasTableField(oRng, oTab)
                End If
                If Not WriteTableData(oTab, "", bCover, oRng, False, False) Then
                    ' Err.Raise turns the failure into an exception, which FlushPending raises
                    ' again as code -988.
                    Err.Raise([Error].ErrNumber, , [Error].ErrDescription)
                End If
            End If
        Next

        BuildBarcodeSizes(sExpr)
        If Not SharedState.ServerManager.CreBarcode(_caseKey, Path, PrintSeq, UserName, sExpr) Then
            Err.Raise(SharedState.ServerManager.ErrNumber, , SharedState.ServerManager.ErrDescription)
        End If

        ClearRangeValues(sExpr, bIsQueryRule, oRng)
        CommitAndReset()
    End Sub

    ''' <summary>
    ''' Clears every field listed in the expression across its current range. When a query rule
    ''' covers the table, the clearing is clipped to oRng on the same sheet: rows for byRow or cross
    ''' with head mark 1, columns for byCol or cross with head mark 2, both for cross with head mark
    ''' 0. Example: byRow field rows 5–50 with oRng rows 10–12 clears rows 10–12. With no overlap
    ''' the whole field range is cleared.
    ''' </summary>
    Private Sub ClearRangeValues(ByVal sBarcodeDisplayFldStr As String,
                    Optional bIsQueryRule As Boolean = False,
                    Optional ByRef oRng As XlRange = Nothing)
        Dim asFldNames() As String
        Dim asPairs() As String
        Dim bScreenOn As Boolean = False
        asPairs = Split(sBarcodeDisplayFldStr, ";")
        Dim oFld As XlField
        Dim nPairCount As Integer
        Dim nTotalCount As Integer = UBound(asPairs)

        Try
            Dim oTab As XlTable
            Dim sFldNames, sTabName As String

            bScreenOn = DisableEvents()
            For i = 0 To nTotalCount
                ' Each pair needs a ":". Without one, indexing (1) throws, and the silent Catch
                ' ends all remaining clearing.
                sTabName = Split(asPairs(i), ":")(0)
                sFldNames = Split(asPairs(i), ":")(1)
                oTab = _tables.Item(sTabName)
                If oTab Is Nothing Then Continue For

                asFldNames = Split(sFldNames, ",")
                nPairCount = UBound(asFldNames)
                sFldNames = ""

                Dim bCheckTabRangeCoverWithImportedTabRange As Boolean = False
                If bIsQueryRule = True Then
                    bCheckTabRangeCoverWithImportedTabRange = HasTableField(oRng, oTab)
                End If
                For p As Integer = 0 To nPairCount
                    ' Drops the "|width\height" suffix that BuildBarcodeSizes appended, leaving
                    ' the field name.
                    If asFldNames(p).Contains("|") Then
                        asFldNames(p) = Split(asFldNames(p), "|")(0)
                    End If
                    oFld = oTab(asFldNames(p))
                    If oFld Is Nothing Then Continue For
                    ' Works on a clone so clipping never changes the field's stored range.
                    Dim tmpRng As XlRange = oFld.CurrentRange.Clone
                    If bCheckTabRangeCoverWithImportedTabRange = True Then
                        If tmpRng.sheetIdx = oRng.sheetIdx Then
                            If oTab.Style = CESEnum_TabStyle.byRow OrElse (oTab.Style = CESEnum_TabStyle.cross AndAlso oFld.headMark = 1) Then
                                If oRng.Row2 >= tmpRng.Row1 AndAlso oRng.Row1 <= tmpRng.Row2 Then
                                    tmpRng.Row1 = CInt(ReportHelpers.MaxOf(oRng.Row1, tmpRng.Row1))
                                    tmpRng.Row2 = CInt(ReportHelpers.MinOf(oRng.Row2, tmpRng.Row2))
                                End If
                            ElseIf oTab.Style = CESEnum_TabStyle.byCol OrElse (oTab.Style = CESEnum_TabStyle.cross AndAlso oFld.headMark = 2) Then
                                If oRng.Column2 >= tmpRng.Column1 AndAlso oRng.Column1 <= tmpRng.Column2 Then
                                    tmpRng.Column1 = CInt(ReportHelpers.MaxOf(oRng.Column1, tmpRng.Column1))
                                    tmpRng.Column2 = CInt(ReportHelpers.MinOf(oRng.Column2, tmpRng.Column2))
                                End If
                            ElseIf oTab.Style = CESEnum_TabStyle.cross AndAlso oFld.headMark = 0 Then
                                If oRng.Row2 >= tmpRng.Row1 AndAlso oRng.Row1 <= tmpRng.Row2 AndAlso oRng.Column2 >= tmpRng.Column1 AndAlso oRng.Column1 <= tmpRng.Column2 Then
                                    tmpRng.Row1 = CInt(ReportHelpers.MaxOf(oRng.Row1, tmpRng.Row1))
                                    tmpRng.Row2 = CInt(ReportHelpers.MinOf(oRng.Row2, tmpRng.Row2))
                                    tmpRng.Column1 = CInt(ReportHelpers.MaxOf(oRng.Column1, tmpRng.Column1))
                                    tmpRng.Column2 = CInt(ReportHelpers.MinOf(oRng.Column2, tmpRng.Column2))
                                End If
                            End If
                        End If
                    End If

                    Call [Operator].ClearRngVal(tmpRng.sheetIdx, tmpRng.Row1, tmpRng.Row2, tmpRng.Column1, tmpRng.Column2, False, False, True, "", False, False, True)
                Next
            Next
        Catch ex As Exception
        Finally
            ' Events are turned back on even after an error, but only if this call turned them
            ' off.
            If bScreenOn = True Then EnableEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Turns off screen refresh and events, unprotects the workbook and reloads pictures. It then
    ''' restores each setting in reverse order, and only those this call actually changed.
    ''' </summary>
    Private Sub CommitAndReset()
        Dim bUnprotected As Boolean
        Dim bPreEnableEvent As Boolean
        Dim bScreenOn As Boolean

        bPreEnableEvent = DisableScreenRefresh()
        bScreenOn = DisableEvents()

        bUnprotected = UnprotectWorkbook(False)
        ReloadPictures(False, False, False, True, True)
        If bUnprotected = True Then ProtectWorkbook(0)
        If bScreenOn = True Then EnableEvents()
        If bPreEnableEvent = True Then EnableScreenRefresh()
    End Sub

    ''' <summary>
    ''' Reduces a "table:fields" string, by reference, to the fields whose first cell reads as
    ''' Nothing. Tables with no such field are dropped, and the result is empty when none remain.
    ''' Example: "T1:A,B" with only B blank becomes "T1:B".
    ''' </summary>
    Private Sub BuildEmptyFieldMap(ByRef sRmKeys As String)
        Dim asFldNames() As String
        Dim asPairs() As String = Split(sRmKeys, ";")
        Dim oFld As XlField
        Dim dicMissFlds As Dictionary(Of String, String)
        Dim nPairCount As Integer
        Dim nTotalCount As Integer = UBound(asPairs)
        dicMissFlds = New Dictionary(Of String, String)

        Dim oTab As XlTable
        Dim vTmp As Object
        Dim sOneFldName, sFldNames, sTabName As String
        For i = 0 To nTotalCount
            sTabName = Split(asPairs(i), ":")(0)
            sFldNames = Split(asPairs(i), ":")(1)
            oTab = _tables.Item(sTabName)
            If oTab Is Nothing Then Continue For

            asFldNames = Split(sFldNames, ",")
            nPairCount = UBound(asFldNames)
            sFldNames = ""
            For p As Integer = 0 To nPairCount
                oFld = oTab(asFldNames(p))
                If oFld Is Nothing Then Continue For
                vTmp = [Operator].getValue2(oFld.sheetId, oFld.CurrentRange.Row1, oFld.CurrentRange.Column1)

                If vTmp = Nothing Then
                    sOneFldName = asFldNames(p)
                    PubFunc.AppItemToList(sOneFldName, sFldNames, ",", False)
                End If
            Next
            If Not String.IsNullOrEmpty(sFldNames) Then
                dicMissFlds.Add(sTabName, sFldNames)
            End If
        Next

        If dicMissFlds.Count > 0 Then
            sRmKeys = ReportHelpers.JoinDictionaryItems(dicMissFlds, ";", ":", True)
        Else
            sRmKeys = ""
        End If
    End Sub

    ''' <summary>
    ''' Rewrites each field as "name|width\height" from its first cell's size, for example
    ''' "F1|120\80". Unknown tables and fields are left out, but a known table keeps its entry even
    ''' if none of its fields resolved. A table named twice makes Dictionary.Add throw.
    ''' </summary>
    Private Sub BuildBarcodeSizes(ByRef sBarcodeKeys As String)
        Dim asFldNames() As String
        Dim asPairs() As String = Split(sBarcodeKeys, ";")
        Dim oFld As XlField
        Dim dicMissFlds As Dictionary(Of String, String)
        Dim nCelHeight, nCelWidth, nPairCount As Integer
        Dim nTotalCount As Integer = UBound(asPairs)
        dicMissFlds = New Dictionary(Of String, String)

        Dim oTab As XlTable
        Dim sBarcode, sFldNames, sTabName As String
        For i = 0 To nTotalCount
            sTabName = Split(asPairs(i), ":")(0)
            sFldNames = Split(asPairs(i), ":")(1)
            oTab = _tables.Item(sTabName)
            If oTab Is Nothing Then Continue For

            asFldNames = Split(sFldNames, ",")
            nPairCount = UBound(asFldNames)
            sFldNames = ""
            For p As Integer = 0 To nPairCount
                oFld = oTab(asFldNames(p))
                If oFld Is Nothing Then Continue For

                [Operator].GetCellSizeForBarCode(oFld.sheetId, oFld.CurrentRange.Row1, oFld.CurrentRange.Column1, nCelWidth, nCelHeight)
                ' For 2D barcode types 1 and 3 both sides take the smaller size, so 120 by 80
                ' becomes "F1|80\80".
                If oFld.is2dBarcode = True Then
                    If oFld.fld2dBarcodeType = 1 OrElse oFld.fld2dBarcodeType = 3 Then
                        '二维码宽高必须一样，否则会导致无法定位，无法识别。
                        If nCelWidth > nCelHeight Then
                            nCelWidth = nCelHeight
                        Else
                            nCelHeight = nCelWidth
                        End If
                    End If
                End If

                sBarcode = asFldNames(p) & "|" & CStr(nCelWidth) & "\" & CStr(nCelHeight)
                PubFunc.AppItemToList(sBarcode, sFldNames, ",", False)
            Next
            dicMissFlds.Add(sTabName, sFldNames)
        Next

        If dicMissFlds.Count > 0 Then
            sBarcodeKeys = ReportHelpers.JoinDictionaryItems(dicMissFlds, ";", ":", True)
        Else
            sBarcodeKeys = ""
        End If
    End Sub

    ''' <summary>
    ''' Uses the same table write-back as SaveBarcodes. The server then fills sResult with the
    ''' generated auto-IDs, which ShowDataOnFields writes into the fields.
    ''' </summary>
    Private Sub SaveAutoIds(ByVal sExpr As String,
                    ByVal sTabNames As String,
                    Optional ByVal bIsQueryRule As Boolean = False,
                    Optional ByRef oRng As XlRange = Nothing)
        Dim bCover As Boolean
        Dim nIdx As Integer
        Dim oTab As XlTable
        Dim sResult As String

        For nIdx = 1 To _tables.Count()
            oTab = _tables.Item(nIdx)
            If oTab.Style = CESEnum_TabStyle.simple Then
                SaveTableRows(oTab, "", False)
            ElseIf InStr(1, "," & sTabNames & ",", "," & oTab.LocalName & ",") > 0 Then
                bCover = False
                If bIsQueryRule Then
                    bCover = HasTableField(oRng, oTab)
                End If
                If Not WriteTableData(oTab, "", bCover, oRng, False, False) Then
                    Err.Raise([Error].ErrNumber, , [Error].ErrDescription)
                End If
            End If
        Next

        sResult = ""
        ' sResult starts empty and is filled by the server call. When the call fails, its error
        ' number and text are raised and nothing is shown.
        If Not SharedState.ServerManager.CreAutoIdBeforeSave(_caseKey, Path, FillProp.Length, UserName, PrintUser, sResult, sExpr, 0) Then
            Err.Raise(SharedState.ServerManager.ErrNumber, , SharedState.ServerManager.ErrDescription)
        End If

        ShowDataOnFields(sResult, False, True, _collectItems)
    End Sub

End Class
