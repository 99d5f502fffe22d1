' Manages dropdown lists, form controls and row or column deletion for a case workbook made of
' tables (XlTable) holding fields (XlField). Pending lists in case_dd (waiting=1) are turned into
' either an inline comma list or a sheet range built by Operator.dd_create. They are then bound to
' the cells named in case_dd_rf, and the waiting flag is cleared. Form controls from
' case_formcontrol are placed over field ranges, either all at load or only where they touch a
' changed band of lines. DeleteRange checks a deletion against the other tables on the sheet,
' deletes through Operator, shifts tables and pictures, and restores events, screen refresh and
' protection in one shared exit path.
Imports CLDBCommon

Friend Partial Class CaseBook
    Inherits SheetExporterBase

    '更新case_format
    Private Sub SaveCellPosition(ByRef xt As XlTable, ByRef xf As XlField, Optional rOffset As Integer = 0, Optional cOffset As Integer = 0)
        '保证有这个字段
        Dim c As Integer
        ' Starts from the field's top-left cell and treats the offsets as 1-based: for byRow with
        ' Row1=5 and rOffset=3, r becomes 7. For byCol the row offset moves the column, and any
        ' other non-simple style moves both.
        Dim r As Integer = xf.CurrentRange.Row1
        c = xf.CurrentRange.Column1
        If xt.Style <> CESEnum_TabStyle.simple Then
            If xt.Style = CESEnum_TabStyle.byRow Then
                r = r + rOffset - 1
            ElseIf xt.Style = CESEnum_TabStyle.byCol Then
                c = c + rOffset - 1
            Else
                r = r + rOffset - 1
                c = c + cOffset - 1
            End If
        End If

        Dim rs As IESRecordset
        Dim ep As New cESParams
        ep.SetText(0, "kk", _caseKey)
        ' Only the row stored with r = 0 for this field is updated, and its rowid is taken from
        ' the first match. Nothing is written when no such row exists.
        Dim sSql As String = "select  _ROWID_ as rowId from case_format where kk = ? and rtfId = " & xf.fldId & " and r = 0"
        rs = Dba.ExecQuery(sSql, ep)

        Using rs
            If Not rs.eof Then
                sSql = "update case_format set r=@r,c=@c where kk=? and rtfId=" & xf.fldId & " and rowId = " & rs(0)
                ' The @r and @c markers are replaced as plain text with the integers, so kk stays
                ' the only bound parameter and ep can be reused unchanged.
                sSql = Replace(sSql, "@r", r)
                sSql = Replace(sSql, "@c", c)
                Dba.ExecSql(sSql, ep)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' b is passed to each BindDropDown call as needCheckVal.
    ''' </summary>
    Private Sub ApplyDropDownSettings(Optional b As Boolean = True)
        '写入下拉数据
        Dim ep As New cESParams
        ep.SetText(0, "kk", _caseKey)

        Dim sSql As String
        sSql = "select cboName,baseType,SpecialBaseType from case_dd where kk=? and waiting=1"        '改为waiting字段中的，而不是都写
        Dim rs As IESRecordset = Dba.ExecQuery(sSql, ep)
        Using rs
            ' With no pending lists the method returns early, and neither the bindings nor the
            ' waiting flags are touched.
            If rs.eof Then Return
            While Not rs.eof
                ' Each list's nameOnSheet must be written here first, because the join below reads
                ' it to decide what gets bound.
                SaveDropDownValues(rs(0), rs(1))
                rs.MoveNext()
            End While
        End Using

        Dim rsFs As IESRecordset
        sSql = "select ddf.*,dd.nameOnSheet,dd.canEdit,ddf.Locked"
        sSql = sSql & " from case_dd_rf ddf, case_dd dd "
        sSql = sSql & " where ddf.kk=? and ddf.kk=dd.kk and ddf.cboName=dd.cboName and dd.waiting=1 "
        rsFs = Dba.ExecQuery(sSql, ep)

        Using rsFs
            ' Even when there is nothing to bind, the pending lists are marked done so they are
            ' not processed again.
            If rsFs.eof Then
                Dba.ExecSql("update case_dd set waiting=0 where kk=? and waiting=1", ep)
                Return
            End If
            While Not rsFs.eof
                ' Bindings are skipped when the list got no source text or the binding is locked.
                ' With And, both tests are always evaluated. An rn or cn of 0 means the whole
                ' field span in BindDropDown.
                If rsFs("nameOnSheet", "").ToString.Length > 0 And CInt(rsFs("Locked", 0)) = 0 Then
                    BindDropDown(rsFs("rttId"), rsFs("rtfId"), rsFs("rn", 0), rsFs("cn", 0), rsFs("nameOnSheet"), rsFs("canEdit") <> 0, b)
                End If
                rsFs.MoveNext()
            End While
        End Using

        '更改状态
        sSql = "update case_dd set waiting=0 where kk=? and waiting=1"
        ' Clears waiting for every pending list of this case, including the ones skipped above.
        Dba.ExecSql(sSql, ep)
    End Sub

    '1、所有的数据写到一个不显示的零时表中
    '2、从表中读，计算数量，生成range
    Private Sub SaveDropDownValues(cboName As String, bt As CESEnum_BaseType)
        ' Builds the inline list in vs for as long as isSimple holds. Once a value contains a
        ' comma or the text grows past 255, it falls back to a one-column range created on the
        ' sheet.
        Dim isSimple As Boolean = True
        Dim oneNumOrDate As Boolean  '一个数值，日期等于也可以当作简单格式
        Dim r As Integer
        Dim colOnSheet As Integer = 0
        Dim nof As Integer       '下拉项个数，当做不可简单处理
        Dim ep, epR As cESParams
        ep = New cESParams
        ep.SetText(0, "kk", _caseKey)
        ep.SetText(1, "cboName", cboName)
        Dim rdd As IESRecordset = Dba.SelectTable("case_dd_v", "v", ep)
        Dim vs As String
        Dim renge As Array
        Using rdd
            ' The list text starts with a non-breaking space, and each non-empty value is appended
            ' after a comma.
            vs = ChrW(160)
            ' The scan stops at the first value that makes the list non-simple, and the range
            ' branch rescans from the first record.
            Do While Not rdd.eof And isSimple
                Dim sv As String = rdd(0, "")
                If Len(sv) > 0 Then
                    If InStr(sv, ",") > 0 Then
                        isSimple = False
                    Else
                        vs = vs & "," & sv
                        If ExcelHost.TextLength(vs) > 255 Then
                            isSimple = False
                        End If
                    End If

                    If isSimple = True AndAlso oneNumOrDate = False Then
                        ' For date or number lists, a value that is a date, or a positive number
                        ' written with a leading zero such as "007" (CDbl gives 7 > 0 and it
                        ' starts with "0"), marks the list for an apostrophe prefix.
                        If bt = CESEnum_BaseType.date_件时 OrElse bt = CESEnum_BaseType.number_ Then
                            If IsDate(sv) Then
                                oneNumOrDate = True
                            ElseIf IsNumeric(sv) AndAlso (CDbl(sv) > 0 And Left(sv, 1) = "0") Then
                                oneNumOrDate = True
                            End If
                        End If
                    End If
                End If
                rdd.MoveNext()
            Loop

            If isSimple Then
                If oneNumOrDate Then
                    ' The leading apostrophe is added once, to the whole inline list.
                    vs = "'" & vs
                End If
            Else
                renge = Nothing
                ' A 1-based array with rowCount+1 rows and one column, whose first row holds "'".
                ' For values "a", "", "b", rowCount is 3, rows 2 and 3 get a and b, and row 4
                ' stays empty because blanks are skipped.
                renge = ArrayInstance.CreateWithBounds(1, rdd.rowCount + 1, 1, 1)
                renge(1, 1) = "'"
                rdd.MoveFirst()
                nof = 1
                For r = 1 To rdd.rowCount
                    Dim sv As String = rdd(0, "")
                    If Len(sv) > 0 Then
                        nof = nof + 1
                        '修改有效数据验证问题多插入的分隔符，截取不为数字的字符串
                        If bt = CESEnum_BaseType.number_ OrElse bt = CESEnum_BaseType.date_件时 Then
                            If IsNumeric(sv) Or IsDate(sv) Then
                                ' In number or date lists, numeric and date entries are stored
                                ' behind an apostrophe.
                                sv = "'" & sv
                            End If
                        End If
                        renge(nof, 1) = sv
                    End If
                    rdd.MoveNext()
                Next

                vs = ""
                Dim v2 As String = String.Empty
                ' On success vs holds the reference returned by dd_create and gets a leading "=".
                ' On failure with a message in v2, that message is raised as an error. Otherwise
                ' vs stays empty.
                If [Operator].dd_create(_ddStartRow, _ddStartCol, _ddRangeIndex, cboName, renge, vs, colOnSheet, v2) Then
                    '设置单元格值。带引导
                    vs = "=" & vs
                ElseIf v2.Length > 0 Then
                    Err.Raise(-1, , v2)
                End If
            End If
        End Using

        epR = New cESParams
        epR.SetText(0, "nameOnSheet", vs)
        epR.SetInt(1, "colOnSheet", colOnSheet)
        ' Saves the list source and its sheet column into case_dd, using the kk and cboName
        ' parameters in ep. ApplyDropDownSettings then reads nameOnSheet back in its join.
        Dba.UpdateTable("case_dd", epR, ep)
    End Sub

    '绑定下拉
    Private Sub BindDropDown(rttId As Integer, rtfId As Integer, r As Integer, c As Integer,
                       cboName As String, canEdit As Boolean, Optional needCheckVal As Boolean = True)
        Dim xf As XlField
        Dim xt As XlTable
        ' Looks the table up by "T" plus rttId. If there is none, it finds the field by id, uses
        ' the field's parent table, and returns quietly when the field is unknown.
        xt = _tables.Item("T" & rttId)
        If xt Is Nothing Then
            '欄位的話，找到這個欄位之下的表
            xf = _tables.GetFld(rtfId)
            If xf Is Nothing Then Return
            xt = xf.Parent
        Else
            xf = xt("F" & rtfId)
        End If
        If xf.StdType = CESEnum_StdType.date_ Then
            xf.ShowFillDate = canEdit '是否可写
        End If

        xf.HasDD = True
        Dim rng As XlRange = xf.CurrentRange
        Dim r1, r2, c1, c2 As Integer
        Dim canSimple As Boolean
        ' r and c are 1-based offsets inside the field's range, and 0 means the full span. In
        ' byCol the roles swap: c picks the row and r the column. For example, byRow with Row1=10,
        ' r=3 and c=0 gives rows 12..12 across all of the field's columns.
        If xt.Style = CESEnum_TabStyle.byCol Then
            '根据列來添加下拉
            r1 = IIf(c > 0, rng.Row1 + c - 1, rng.Row1)
            r2 = IIf(c > 0, rng.Row1 + c - 1, rng.Row2)
            c1 = IIf(r > 0, rng.Column1 + r - 1, rng.Column1)
            c2 = IIf(r > 0, rng.Column1 + r - 1, rng.Column2)
        Else
            '根据行來添加下拉
            r1 = IIf(r > 0, rng.Row1 + r - 1, rng.Row1)
            r2 = IIf(r > 0, rng.Row1 + r - 1, rng.Row2)
            c1 = IIf(c > 0, rng.Column1 + c - 1, rng.Column1)
            c2 = IIf(c > 0, rng.Column1 + c - 1, rng.Column2)
        End If
        rng = Nothing
        ' A simple table, or a binding aimed at one row or column, allows the simple form.
        canSimple = xt.Style = CESEnum_TabStyle.simple Or r > 0 Or c > 0
        Dim bl As Boolean
        [Operator].dd_bind(xf.sheetId, r1, r2, c1, c2, cboName, canEdit, canSimple, needCheckVal, bl, xf.LinkType <> Enum_LinkType.none, TmpProperties.CheckValid)
        ' The field's trigger rule runs only when dd_bind sets bl and the rule text is non-empty.
        If bl And Len(xf.triggerRule) > 0 Then
            ApplyRules(xf.fldId, xf.triggerRule)
        End If
    End Sub

    '添加表单控件
    Private Sub LoadFormControls()
        ' The controls are shown editable unless the case is read-only or in preview.
        If SharedState.ConnectionState.loginInfo.feature < 7 Then Return   '如果不是高級用戶就不要加入表單控件
        Dim canEdit As Boolean
        If IsReadOnlyMode OrElse IsPreview Then
            canEdit = False
        Else
            canEdit = True
        End If

        Dim rs As IESRecordset = QueryFormControls()
        Dim xf As XlField
        Using rs
            ' With no controls the method exits before the event handler is registered, so the
            ' handler is registered only when at least one control exists.
            If rs.eof Then Exit Sub
            While Not rs.eof
                Dim id As Integer = rs("rtfId")
                Dim ct As CESEnum_StdFormControlType = rs.fieldsInt("ct")
                Dim maxOfRow As Integer = rs.fieldsInt("maxOfRow")
                Dim data As String = rs("data")
                xf = _tables.GetFld(id)
                Dim style As CESEnum_TabStyle = CType(xf.Parent, XlTable).Style
                ' Each control covers the field's whole current range and uses the style of the
                ' field's table.
                [Operator].MakeFormControl(xf.CurrentRange.sheetIdx, xf.CurrentRange.Row1, xf.CurrentRange.Column1, xf.CurrentRange.Row2, xf.CurrentRange.Column2, ct, style, data, maxOfRow, canEdit)
                rs.MoveNext()
            End While
        End Using

        [Operator].MakeFormControlEventMethod("FormControlEvent", "")
    End Sub


    ''' <summary>
    ''' r is the first row (byRow) or first column (byCol) of a band colCount lines wide. Only
    ''' controls on this sheet, in tables of the same style, whose field range covers the whole band
    ''' are rebuilt. For example, band 8..9 matches a field on rows 5..12 but not one on rows 9..12.
    ''' </summary>
    Private Sub RefreshFormControls(style As CESEnum_TabStyle, sheetId As Integer, r As Integer, colCount As Integer)
        If SharedState.ConnectionState.loginInfo.feature < 7 Then Return   '如果不是高級用戶就不要加入表單控件
        Dim canEdit As Boolean
        If IsReadOnlyMode OrElse IsPreview Then
            canEdit = False
        Else
            canEdit = True
        End If

        Dim rs As IESRecordset = QueryFormControls()
        Dim xf As XlField
        Using rs
            If rs.eof Then Exit Sub
            While Not rs.eof
                Dim id As Integer = rs("rtfId")
                Dim ct As CESEnum_StdFormControlType = rs.fieldsInt("ct")
                Dim maxOfRow As Integer = rs.fieldsInt("maxOfRow")
                Dim data As String = rs("data")
                xf = _tables.GetFld(id)
                Dim style0 As CESEnum_TabStyle = CType(xf.Parent, XlTable).Style
                ' Controls in tables of another style or on another sheet are left as they are.
                If style0 <> style OrElse xf.sheetId <> sheetId Then
                    rs.MoveNext()
                    Continue While
                End If

                Dim r1, c1, r2, c2 As Integer
                If style = CESEnum_TabStyle.byRow Then
                    '根据行來添加下拉
                    r1 = r
                    r2 = r + colCount - 1
                    Dim a As Boolean = xf.CurrentRange.Row1 <= r1 And xf.CurrentRange.Row2 >= r1 And xf.CurrentRange.Row1 <= r2 And xf.CurrentRange.Row2 >= r2
                    If Not a Then
                        rs.MoveNext()
                        Continue While
                    End If
                    c1 = xf.CurrentRange.Column1
                    c2 = xf.CurrentRange.Column2
                ElseIf style = CESEnum_TabStyle.byCol Then
                    '根据列來添加下拉
                    c1 = r
                    c2 = r + colCount - 1
                    Dim a As Boolean = xf.CurrentRange.Column1 <= c1 And xf.CurrentRange.Column2 >= c1 And xf.CurrentRange.Column1 <= c2 And xf.CurrentRange.Column2 >= c2

                    If Not a Then
                        rs.MoveNext()
                        Continue While
                    End If

                    r1 = xf.CurrentRange.Row1
                    r2 = xf.CurrentRange.Row2
                End If
                ' The control is rebuilt over the field's entire current range, not just the band.
                ' For styles other than byRow or byCol, every control of that style on the sheet
                ' is rebuilt.
                [Operator].MakeFormControl(sheetId, xf.CurrentRange.Row1, xf.CurrentRange.Column1, xf.CurrentRange.Row2, xf.CurrentRange.Column2, ct, style0, data, maxOfRow, canEdit)
                rs.MoveNext()
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Returns an open recordset, which callers dispose of through Using.
    ''' </summary>
    Private Function QueryFormControls() As IESRecordset
        Dim ep As cESParams
        ep = New cESParams
        ep.SetText(0, "kk", _caseKey)
        Dim rs As IESRecordset
        Dim sSql As String
        sSql = "select stdId,ct,maxOfRow,rtfId,data from case_formcontrol where kk=?"
        rs = Dba.ExecQuery(sSql, ep)
        Return rs
    End Function

    ''' <summary>
    ''' Visits every field of every table with 1-based indexes and resets each formcontrol cell. A
    ''' simple table has one cell, byRow resets each row in the first column, and byCol resets each
    ''' column in the first row. Cross-style tables get no call.
    ''' </summary>
    Friend Sub ResetFormControlValues()
        Dim c As Integer = _tables.Count
        For i As Integer = 1 To c
            Dim xt As XlTable = _tables.Item(i)
            Dim fc As Integer = xt.FieldNum
            For myc As Integer = 1 To fc
                Dim f As XlField = xt(myc)
                If f.StdType <> CESEnum_StdType.formcontrol Then Continue For

                If xt.Style = CESEnum_TabStyle.simple Then
                    [Operator].SetFormControlValue(f.sheetId, f.CurrentRange.Row1, f.CurrentRange.Column1)

                ElseIf xt.Style = CESEnum_TabStyle.byRow Then
                    For trow As Integer = f.CurrentRange.Row1 To f.CurrentRange.Row2
                        [Operator].SetFormControlValue(f.sheetId, trow, f.CurrentRange.Column1)
                    Next

                ElseIf xt.Style = CESEnum_TabStyle.byCol Then
                    For tCol As Integer = f.CurrentRange.Column1 To f.CurrentRange.Column2
                        [Operator].SetFormControlValue(f.sheetId, f.CurrentRange.Row1, tCol)
                    Next
                End If
            Next
            xt = Nothing
        Next
    End Sub

    ''' <summary>
    ''' The band runs from r to r+colCount-1 and is checked against tables on the same sheet that
    ''' run the other way (byRow against byCol). A field whose range contains either end of the band
    ''' raises 28620 for byRow and 28621 otherwise.
    ''' </summary>
    Private Sub CheckRangeConflicts(style As CESEnum_TabStyle, sheetId As Integer, r As Integer, colCount As Integer)
        Dim r1, r2 As Integer
        Dim tt As Integer

        Dim vs As String

        vs = ""
        r1 = r
        r2 = r + colCount - 1
        tt = _tables.Count
        For i As Integer = 1 To tt
            Dim tmpxt As XlTable = _tables.Item(i)
            If tmpxt.SheetId = sheetId _
            AndAlso tmpxt.Style = IIf(style = CESEnum_TabStyle.byRow, CESEnum_TabStyle.byCol, CESEnum_TabStyle.byRow) _
            AndAlso tmpxt.FieldNum > 0 Then
                For n As Integer = 1 To tmpxt.FieldNum
                    Dim rr As XlRange = tmpxt(n).CurrentRange
                    If style = CESEnum_TabStyle.byRow Then
                        ' AndAlso binds tighter than OrElse, so this reads as: the field contains
                        ' r1, or the field contains r2.
                        If rr.Row1 <= r1 AndAlso rr.Row2 >= r1 OrElse rr.Row1 <= r2 AndAlso rr.Row2 >= r2 Then
                            ErrorControl.RaiseError(28620, "", tmpxt.TabName)
                        End If
                    Else
                        If rr.Column1 <= r1 AndAlso rr.Column2 >= r1 OrElse rr.Column1 <= r2 AndAlso rr.Column2 >= r2 Then
                            ErrorControl.RaiseError(28621, "", tmpxt.TabName)
                        End If
                    End If
                Next

                If vs <> "" Then
                    Err.Raise(-1, , vs)
                End If
            End If
            tmpxt = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Narrows colTop upward to the largest start and colBottom downward to the smallest end among
    ''' the matching tables, giving the overlap that DeleteRange checks the position against.
    ''' Callers must zero both first. For tables on rows 5..20 and 10..30 with r=12, the result is
    ''' 10..20.
    ''' </summary>
    Private Sub GetTableBounds(style As CESEnum_TabStyle, sheetId As Integer, r As Integer, ByRef colTop As Integer,
                             ByRef colBottom As Integer)
        Dim r1, c1 As Integer
        Dim tt As Integer = _tables.Count
        For i As Integer = 1 To tt

            Dim ok As Boolean = False
            Dim xt As XlTable = _tables.Item(i)
            ' Tables of the same style, or cross tables, on this sheet count only when their span
            ' on the deletion axis contains r.
            If xt.SheetId = sheetId And (xt.Style = style Or xt.Style = CESEnum_TabStyle.cross) Then
                If style = CESEnum_TabStyle.byRow Then
                    If xt.CurrentRange.Row1 <= r And xt.CurrentRange.Row2 >= r Then ok = True
                Else
                    If xt.CurrentRange.Column1 <= r And xt.CurrentRange.Column2 >= r Then ok = True
                End If
            End If
            If ok = True Then
                If xt.Style = CESEnum_TabStyle.byRow Then
                    r1 = xt.CurrentRange.Row1
                    c1 = xt.CurrentRange.Row2
                ElseIf xt.Style = CESEnum_TabStyle.byCol Then
                    r1 = xt.CurrentRange.Column1
                    c1 = xt.CurrentRange.Column2
                ElseIf style = CESEnum_TabStyle.byRow Then
                    r1 = xt.CurrentRange.Row1
                    c1 = xt.CurrentRange.Row2
                Else
                    r1 = xt.CurrentRange.Column1
                    c1 = xt.CurrentRange.Column2
                End If
            End If

            ' r1 and c1 keep the values from the last matching table, so tables that don't match
            ' apply those values again.
            If colTop = 0 Or colTop < r1 Then colTop = r1
            If colBottom = 0 Or colBottom > c1 Then colBottom = c1
            xt = Nothing
        Next
    End Sub

    ''' <summary>
    ''' With r = 0 it deletes the selected pieces inside xt, or inside the active table when xt is
    ''' not given. Otherwise it deletes colCount lines starting at r. It returns True only when
    ''' Operator reports the deletion worked.
    ''' </summary>
    Friend Function DeleteRange(Optional style As CESEnum_TabStyle = CESEnum_TabStyle.byRow, Optional r As Integer = 0, Optional colCount As Integer = 0,
                        Optional xt As XlTable = Nothing, Optional col As Integer = 0,
                        Optional callBack As Boolean = False, Optional noMsg As Boolean = False) As Boolean
        Dim expandCol1 As Boolean
        Dim expandCol2 As Boolean
        Dim curR, delCount As Integer
        Dim picStart, picEnd As Integer
        Dim extra1, extra2 As Integer

        [Error].Reset()
        Dim eventsOff, protectOff, screenOff As Boolean
        Dim isTop, isBottom As Boolean
        Dim ret As Boolean
        Dim forCross As Boolean
        Dim ops, r1, r2, startRc, rcCount, colTop, colBottom, rCross, czx As Integer
        Dim cc As New Collection
        forCross = False
        ' From here any error jumps to errH, which reports it and resumes at the shared cleanup,
        ' leaving the result False.
        On Error GoTo errH
        ' Each flag records whether that setting was actually turned off, so the cleanup restores
        ' only those.
        eventsOff = DisableEvents()
        screenOff = DisableScreenRefresh()
        protectOff = UnprotectWorkbook(False)
        rCross = 0
        If r = 0 Then
            '多行
            If xt Is Nothing Then
                xt = _activeTable
            End If
            If xt Is Nothing Then ErrorControl.RaiseError(28613, "")
            ' For a cross table, rCross is its first row (byCol) or first column (byRow), and it
            ' is passed on to DeleteRC.
            If xt.IsCross Then
                If xt.Style = CESEnum_TabStyle.byCol Then
                    rCross = xt.CurrentRange.Row1
                ElseIf xt.Style = CESEnum_TabStyle.byRow Then
                    rCross = xt.CurrentRange.Column1
                End If
            End If

            ' Fills cc with "start:count" strings, one for each selected piece.
            ret = [Operator].DeleteRCSelection(style, xt.CurrentRange.Row1, xt.CurrentRange.Row2, xt.CurrentRange.Column1, xt.CurrentRange.Column2, cc)
            [Operator].ShowAllFilterData(xt.SheetId)
            czx = cc.Count
            ' Every piece is checked before anything is deleted, so a conflict or a position
            ' outside the table overlap aborts with the sheet unchanged.
            For ops = czx To 1 Step -1
                startRc = Split(cc(ops), ":")(0)
                rcCount = Split(cc(ops), ":")(1)
                CheckRangeConflicts(style, xt.SheetId, startRc, rcCount)
                colTop = 0
                colBottom = 0
                GetTableBounds(style, xt.SheetId, startRc, colTop, colBottom)
                If Not (startRc >= colTop And startRc <= colBottom) Then ErrorControl.RaiseError(28622, "")
            Next

            r1 = IIf(style = CESEnum_TabStyle.byRow, xt.CurrentRange.Row1, xt.CurrentRange.Column1)
            r2 = IIf(style = CESEnum_TabStyle.byRow, xt.CurrentRange.Row2, xt.CurrentRange.Column2)
            ' The return value decides whether RestoreMerges runs in the cleanup.
            forCross = UnmergeMergedFields(xt)

            For ops = czx To 1 Step -1
                startRc = Split(cc(ops), ":")(0)
                rcCount = Split(cc(ops), ":")(1)
                isTop = False
                isBottom = False
                curR = startRc
                ' The start is clamped to the table's first line, and the picture range is clamped
                ' to its last: startRc 18 with count 5 and r2=20 gives picEnd 20.
                curR = ReportHelpers.MaxOf(curR, r1)
                picStart = startRc
                picEnd = ReportHelpers.MinOf(startRc + rcCount - 1, r2)
                ret = [Operator].DeleteRC(style, xt.SheetId, curR, rcCount, r1, r2, rCross, isTop, isBottom, extra1, extra2)
                DeleteAndShiftCasePics(style, xt.SheetId, picStart, picEnd, rcCount, r2)
                ' When the deletion reached the table's top or bottom edge, curR steps back inside
                ' the table.
                If isTop And curR = r1 Then
                    curR = curR + 1
                End If
                If isBottom And curR = r2 Then curR = curR - 1
                If Not expandCol1 Then expandCol1 = isTop
                If Not expandCol2 Then expandCol2 = isBottom
                If rcCount > 0 Then
                    delCount = delCount + rcCount
                    ' The table end shrinks by each piece deleted, so later pieces use the reduced
                    ' bounds.
                    r2 = r2 - rcCount
                End If
                If curR > r2 Then curR = r2
            Next
        Else
            '多列
            delCount = colCount
            If xt Is Nothing And col > 0 Then
                '获取相同的表的第col列
                xt = FindTableAt(col, style, r)
            End If
            If xt Is Nothing Then
                ErrorControl.RaiseError(28614, "")
            End If

            [Operator].ShowAllFilterData(xt.SheetId)

            If xt.IsCross Then
                If xt.Style = CESEnum_TabStyle.byCol Then
                    rCross = xt.CurrentRange.Row1
                ElseIf xt.Style = CESEnum_TabStyle.byRow Then
                    rCross = xt.CurrentRange.Column1
                End If
            End If

            r1 = IIf(style = CESEnum_TabStyle.byRow, xt.CurrentRange.Row1, xt.CurrentRange.Column1)
            r2 = IIf(style = CESEnum_TabStyle.byRow, xt.CurrentRange.Row2, xt.CurrentRange.Column2)
            ' The deletion starts no earlier than the table's first line.
            curR = ReportHelpers.MaxOf(r, r1)

            CheckRangeConflicts(style, xt.SheetId, curR, delCount)
            colTop = 0
            colBottom = 0
            GetTableBounds(style, xt.SheetId, curR, colTop, colBottom)
            If Not (curR >= colTop And curR <= colBottom) Then ErrorControl.RaiseError(28622, "")

            forCross = UnmergeMergedFields(xt)
            picStart = curR
            picEnd = ReportHelpers.MinOf(curR + delCount - 1, r2)
            ' DeleteRC reports through expandCol1 and expandCol2 whether the deletion reached the
            ' table's first or last line.
            ret = [Operator].DeleteRC(style, xt.SheetId, curR, delCount, r1, r2, rCross, expandCol1, expandCol2, extra1, extra2)
            DeleteAndShiftCasePics(style, xt.SheetId, picStart, picEnd, delCount, r2)

            If expandCol1 And curR = r1 Then
                curR = curR + 1
            End If
            If expandCol2 And curR = r2 Then curR = curR - 1
        End If

        If delCount > 0 Then
            ' Other tables on the sheet are moved back by the number of lines deleted.
            ShiftTablesOnSheet(style, xt.SheetId, curR, delCount * (-1), False)

            '记录删除的行列
            If _collectItems AndAlso Not noMsg Then
                Dim uo As CellItem
                Dim p As New XlRange
                p.sheetIdx = xt.SheetId
                ' The snapshot stores the line at curR, or curR+1 when the bottom edge was hit,
                ' with the other coordinate set to the table's start.
                p.Row1 = IIf(style = CESEnum_TabStyle.byRow, IIf(expandCol2, curR + 1, curR), xt.CurrentRange.Row1)
                p.Column1 = IIf(style = CESEnum_TabStyle.byRow, xt.CurrentRange.Column1, IIf(expandCol2, curR + 1, curR))
                uo = New CellItem With {
                    .UpdateOp = UpdateKind.DeleteRC,
                    .Range = p,
                    .TabStyle = style,
                    .NofInsOrDel = delCount
                    }
                Snapshots.Add(uo)
            End If
        End If

        ' When an edge was reached, links are applied again over the table's new span, and
        ' controls are rebuilt for one or two lines at the first or last line.
        If expandCol1 Or expandCol2 Then
            r1 = IIf(style = CESEnum_TabStyle.byRow, xt.CurrentRange.Row1, xt.CurrentRange.Column1)
            r2 = IIf(style = CESEnum_TabStyle.byRow, xt.CurrentRange.Row2, xt.CurrentRange.Column2)
            ApplyLinksToSheet(style, xt.SheetId, r1, r2 - r1 + 1)
            RefreshFormControls(style, xt.SheetId, IIf(expandCol1, r1, r2), IIf(expandCol1, 1, 0) + IIf(expandCol2, 1, 0))
        End If

        If ret Then
            If callBack Then
                PostFillCallback(xt, style, picStart, picEnd)
            End If
            DeleteRange = True
        End If

' Resume Next lets each restore step run even if an earlier one fails.
errHandle:
        On Error Resume Next
        If forCross Then
            RestoreMerges(xt)
        End If
        If screenOff Then EnableScreenRefresh()
        If eventsOff Then EnableEvents()
        If protectOff Then ProtectWorkbook(0)
        cc = Nothing
        Exit Function
errH:
        ' The error is reported to the user, and the code then goes through the same cleanup as a
        ' normal exit.
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "Delete rows", True, False)
        Resume errHandle
    End Function
End Class
