' Validates and maintains the stored data behind a case workbook's tables, all keyed by the case
' key _caseKey. ValidateRequiredFields walks the tables and uses HasRows for required tables and
' CheckFieldEmpty or CheckTableFieldEmpty for not-null fields. It gathers either the fields' own
' prompts or per-sheet lists of blank cells, then reports them and focuses the first visible,
' unlocked offender. DeleteRuleRows removes rule-driven dropdown records, and ClearRuleRange
' clears values, barcode pictures and dropdowns over a range. RefreshTableValues rewrites the
' tables whose fields a server call names, committing or rolling back only a transaction it opened
' itself. CollectMissingPictures and ClearPicturePaths share one comma-separated path list.
Imports System.Linq
Imports System.IO
Imports ESBasic
Imports ESBasic.Helper
Imports ESBasic.ObjectManagement
Imports ESCore3_x64
Imports CLDBCommon
Imports CodeEngineLib
Imports ESMethod
Imports ESFpCore_x64
Imports VBIDE
Imports System.Runtime.InteropServices
Imports ESMail.Mime
Imports ESQuery_x64
Imports System.IO.Compression
Imports EsXlUI_x64.TypeDef
Imports EsXmlAssembly
Imports ClESNfs_x64
Imports ICSharpCode.SharpZipLib
Imports WebSocket4Net
Imports Newtonsoft.Json
Imports MetroFramework
Imports EsBarcode_x64

Partial Friend Class CaseBook
    Inherits SheetExporterBase


    ''' <summary>
    ''' Deletes this case's case_dd_rf records for one field, matched by rtfId = fldId. For a
    ''' non-simple table with bInRange set, rng is intersected with the field's current range and
    ''' the overlap becomes 1-based rn/cn bounds; e.g. a byRow field on rows 10–20 with rng rows
    ''' 15–30 gives r1 = 6, r2 = 11. Without bInRange, or for a simple table, r1 and c1 stay 0, so
    ''' every record of the field is deleted. rng must be given whenever bInRange is set on a
    ''' non-simple table.
    ''' </summary>
    Private Sub DeleteRuleRows(ByRef tab As XlTable, ByVal sFld As String, Optional ByVal bInRange As Boolean = False, Optional ByRef rng As XlRange = Nothing)
        Dim r1 As Integer, r2 As Integer, c1 As Integer, c2 As Integer
        Dim f As XlField = tab(sFld)

        If tab.Style <> CESEnum_TabStyle.simple And bInRange Then
            If tab.Style = CESEnum_TabStyle.byRow Then
                ' If rng lies wholly outside the field, r1 ends up above r2 and the rn filter
                ' matches nothing; e.g. rng rows 1–5 against field rows 10–20 gives r1 = 1, r2 =
                ' -4.
                r1 = CInt(ReportHelpers.MaxOf(f.CurrentRange.Row1, rng.Row1) - f.CurrentRange.Row1 + 1)
                r2 = CInt(ReportHelpers.MinOf(f.CurrentRange.Row2, rng.Row2) - f.CurrentRange.Row1 + 1)
            ElseIf tab.Style = CESEnum_TabStyle.byCol Then
                c1 = CInt(ReportHelpers.MaxOf(f.CurrentRange.Column1, rng.Column1) - f.CurrentRange.Column1 + 1)
                c2 = CInt(ReportHelpers.MinOf(f.CurrentRange.Column2, rng.Column2) - f.CurrentRange.Column1 + 1)
            ElseIf tab.Style = CESEnum_TabStyle.cross Then
                ' Cross tables are limited on both axes at once.
                r1 = CInt(ReportHelpers.MaxOf(f.CurrentRange.Row1, rng.Row1) - f.CurrentRange.Row1 + 1)
                r2 = CInt(ReportHelpers.MinOf(f.CurrentRange.Row2, rng.Row2) - f.CurrentRange.Row1 + 1)
                c1 = CInt(ReportHelpers.MaxOf(f.CurrentRange.Column1, rng.Column1) - f.CurrentRange.Column1 + 1)
                c2 = CInt(ReportHelpers.MinOf(f.CurrentRange.Column2, rng.Column2) - f.CurrentRange.Column1 + 1)
            End If
        End If

        Dim params As New cESParams
        params.SetText(0, "kk", _caseKey, False, False, Nothing)

        ' The field id is concatenated into the SQL while the case key goes through the kk
        ' parameter. The same params object serves all three deletes because each has a single kk
        ' placeholder.
        Dim sql As String = "delete from case_dd_rf where kk=? and rtfId=" & f.fldId
        If r1 > 0 Then
            sql &= " and (rn>=" & r1 & " and rn<=" & r2 & ")"
        End If
        If c1 > 0 Then
            sql &= " and (cn>=" & c1 & " and cn<=" & c2 & ")"
        End If
        Dba.ExecSql(sql, params, Nothing, False, Nothing)
        ' The cascade runs only when something was removed. case_dd entries left without any
        ' case_dd_rf row for their cboName are dropped, and only if that removed rows are the
        ' orphaned case_dd_v values dropped in turn.
        If Dba.affectedRows > 0 Then
            '删除不存在的case_dd记录
            sql = "delete from case_dd where kk=? and not exists (select * from case_dd_rf f where case_dd.kk=f.kk and case_dd.cboName=f.cboName) "
            Dba.ExecSql(sql, params, Nothing, False, Nothing)

            If Dba.affectedRows > 0 Then
                '删除不存在的case_dd_v记录
                sql = "delete from case_dd_v where kk=? and not exists (select * from case_dd d where d.kk=case_dd_v.kk and d.cboName=case_dd_v.cboName) "
                Dba.ExecSql(sql, params, Nothing, False, Nothing)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Clears a sheet range according to fillOp. bClearVal, passed to ClearRngVal, is set for
    ''' eClearAll, or for eClear only while erasing a barcode. barCodeRng is read after the call as
    ''' a comma list of name:row:col entries naming barcode pictures to remove.
    ''' </summary>
    Private Sub ClearRuleRange(ByRef fillOp As Enum_RuleFillOp, ByRef rng As XlRange, ByVal bEraseVal As Boolean, ByVal bEraseInvisibleFld As Boolean,
                              ByVal bEraseLock As Boolean, Optional ByVal bInApplyRule As Boolean = False, Optional ByVal bInEraseBarCode As Boolean = False,
                              Optional ByRef bbGotInvisibleLock As Boolean = False)
        Dim tmpAy As String()
        Dim i As Integer, lCount As Integer
        Dim bClearVal As Boolean = False

        bClearVal = (fillOp = Enum_RuleFillOp.eClearAll)
        If bClearVal = False Then
            bClearVal = (fillOp = Enum_RuleFillOp.eClear And bInEraseBarCode)
        End If

        Dim barCodeRng As String = ""

        [Operator].ClearRngVal(rng.sheetIdx, rng.Row1, rng.Row2, rng.Column1, rng.Column2, bEraseVal, bEraseInvisibleFld, bEraseLock, barCodeRng, bInApplyRule, bbGotInvisibleLock, bClearVal)

        ' eClearAll returns straight after the picture deletes, so dropdowns in the range are left
        ' alone. eClear and eErasePic clear dropdowns instead, and any other fillOp only has
        ' values cleared.
        If fillOp = Enum_RuleFillOp.eClearAll Then
            If bEraseLock And Len(barCodeRng) > 0 Then
                tmpAy = Split(barCodeRng, ",")
                lCount = UBound(tmpAy)
                For i = 0 To lCount
                    ' Example: an entry "Pic1:3:5" deletes the case_pic row named Pic1 at r = 3, c
                    ' = 5. Row and column are concatenated into the SQL; name and kk are
                    ' parameters.
                    Dim aryName As String() = Split(tmpAy(i), ":")
                    Dim params As New cESParams
                    params.SetText(0, "kk", _caseKey, False, False, Nothing)
                    params.SetText(1, "name", aryName(0), False, False, Nothing)
                    Dim sql As String = "delete from case_pic where kk=? and name = ? and r = " & aryName(1) & " and c = " & aryName(2)
                    Dba.ExecSql(sql, params, Nothing, False, Nothing)
                Next
            End If
            Return

        ElseIf fillOp = Enum_RuleFillOp.eClear Or fillOp = Enum_RuleFillOp.eErasePic Then
            [Operator].ClearRngDropDown(rng.sheetIdx, rng.Row1, rng.Row2, rng.Column1, rng.Column2)
        End If

    End Sub


    ''' <summary>
    ''' Tells whether the top-left cell of rng belongs to a field of the given non-simple table.
    ''' Simple tables and a Nothing range give False. FindField resolves the cell to a field index,
    ''' and the result is True only if this table holds a field named "F" plus that index; otherwise
    ''' the function falls through to its default False.
    ''' </summary>
    Friend Function HasTableField(ByRef rng As XlRange, ByRef tab As XlTable) As Boolean
        Dim fldIdx As Integer
        Dim r As Integer, c As Integer
        If tab.Style = CESEnum_TabStyle.simple Then
            Return False
        End If
        If rng Is Nothing Then
            Return False
        End If

        r = rng.Row1
        c = rng.Column1
        If FindField(rng.sheetIdx, r, c, r, c, fldIdx, "") = True Then
            Dim f As XlField = tab("F" & fldIdx)
            If f Is Nothing = False Then
                Return True
            End If
        End If
    End Function


    '使用了AppItemToList时，次序可能会打乱，这里固定了Split的次序
    Public Function RefreshTableValues(ByVal fldId As Integer, ByVal statId As String, ByVal event_detail As String) As Boolean
        ' Rewrites the stored data of each table holding one of the fields that
        ' GetFldIdNextWftActor returns for fldId; statId and event_detail are not read here. A
        ' transaction is opened only if none was active on entry, and only then committed or
        ' rolled back, so a caller's transaction stays under the caller's control.
        Dim inTrans As Boolean = False

        Try
            [Error].Reset()

            inTrans = Dba.inTrans
            Dim fldIds As String = ""
            If SharedState.ServerManager.GetFldIdNextWftActor(fldId, fldIds) = False Then
                Throw New Exception(SharedState.ServerManager.ErrDescription)
            End If
            ' An empty list means nothing to refresh. Returning here happens before any
            ' transaction starts.
            If fldIds = "" Then
                Return True
            End If

            If inTrans = False Then
                Dba.BeginTrans()
            End If

            Dim fldItems() As String = Split(fldIds, ",")
            Dim fldOrder As Integer
            Dim sAppFlds As String = ""

            Dim tabOrder As Integer
            Dim t2 As XlTable
            ' Tables are 1-based. For each table, sAppFlds collects the "F<id>" names of the
            ' listed fields it owns; e.g. ids "4,7" where only F7 belongs to the table give "F7".
            For tabOrder = 1 To _tables.Count()
                t2 = _tables.Item(tabOrder)
                sAppFlds = ""
                For iItem As Integer = 0 To UBound(fldItems)
                    fldOrder = CInt(fldItems(iItem))
                    If t2("F" & fldOrder) Is Nothing = False Then
                        PubFunc.AppItemToList("F" & fldOrder, sAppFlds, ",", False)
                    End If
                Next
                If sAppFlds <> "" Then
                    ' A simple table is saved whole through SaveTableRows, whichever fields
                    ' matched. Other styles write only the collected fields.
                    If t2.Style = CESEnum_TabStyle.simple Then
                        SaveTableRows(t2, "", False)
                    Else
                        WriteTableData(t2, sAppFlds, False, Nothing, False, False)
                    End If
                End If
            Next

            If inTrans = False Then
                If Dba.inTrans Then
                    Dba.CommitTrans()
                End If
            End If

            Return True

        Catch ex As COMException
            ' COM errors keep their code when re-raised; anything else is raised as -1. The
            ' Finally block still runs and rolls back a transaction this call opened.
            Err.Raise(ex.ErrorCode, , ex.Message)
        Catch ex As Exception
            Err.Raise(-1, , ex.Message)
        Finally
            ' After a successful commit Dba.inTrans is false, so this rolls back only when an
            ' error left this call's own transaction open.
            If inTrans = False Then
                If Dba.inTrans Then
                    Dba.RollbackTrans()
                End If
            End If
        End Try

    End Function

    ''' <summary>
    ''' Appends to paths each non-empty case_pic path of this case whose file no longer exists on
    ''' disk, comma-separated via AppItemToList. paths is added to, not cleared. Returns True at
    ''' once when HasPictures is False, and False with the error recorded in [Error] if the query
    ''' fails.
    ''' </summary>
    Private Function CollectMissingPictures(ByRef paths As String) As Boolean
        If HasPictures = False Then
            CollectMissingPictures = True
            Exit Function
        End If

        Try
            Dim params As New cESParams
            params.SetText(0, "kk", _caseKey, False, False, Nothing)

            Dim picPath As String
            Dim sql As String = "select path from case_pic where kk=?"
            Using recordset As IESRecordset = Dba.ExecQuery(sql, params, Nothing)
                Do While recordset.eof = False
                    picPath = CStr(recordset.fields(0, ""))
                    If String.IsNullOrEmpty(picPath) = False AndAlso System.IO.File.Exists(picPath) = False Then
                        PubFunc.AppItemToList(picPath, paths, ",", False)
                    End If
                    recordset.MoveNext()
                Loop
            End Using
            Return True
        Catch ex As Exception
            [Error].SetError(ex, -1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Blanks the name of this case's case_pic rows for each comma-separated path, the list format
    ''' that CollectMissingPictures builds. An empty list does nothing and returns True. A failing
    ''' update stops the loop, records the error and returns False.
    ''' </summary>
    Private Function ClearPicturePaths(ByVal paths As String) As Boolean
        If String.IsNullOrEmpty(paths) Then
            Return True
        End If

        Try
            Dim params As New cESParams
            Dim sql As String = "update case_pic set name='' where kk=? and path=?"
            Dim arPaths() As String = paths.Split(",")

            For i As Integer = 0 To arPaths.Length - 1
                ' The same params object is reused, so both slots are rewritten on every pass.
                params.SetText(0, "kk", _caseKey, False, False, Nothing)
                params.SetText(1, "path", arPaths(i), False, False, Nothing)
                Dba.ExecSql(sql, params, Nothing, False, Nothing)
            Next
            Return True
        Catch ex As Exception
            [Error].SetError(ex, -1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes a comma list of numeric field ids and returns True as soon as one resolves, through
    ''' _tables.GetFld, to a field of a non-simple table. Ids with no field are skipped. An empty
    ''' string, or a list holding only simple-table fields, returns False.
    ''' </summary>
    Private Function ContainsTableField(ByVal sFldIds As String) As Boolean
        If String.IsNullOrEmpty(sFldIds) Then
            Return False

        End If

        Dim t2 As XlTable
        Dim fld As XlField
        Dim tmpAy() As String = Split(sFldIds, ",")
        Dim i As Integer


        For i = 0 To UBound(tmpAy)
            fld = _tables.GetFld(CInt(tmpAy(i)))
            If fld Is Nothing = False Then
                t2 = fld.Parent

                If t2.Style <> CESEnum_TabStyle.simple Then
                    Return True
                End If
            End If
        Next
    End Function


    ''' <summary>
    ''' Reports whether a table has any stored rows, using count(*). byRow and byCol tables for
    ''' which ShouldSkipTable returns False are counted in the session table
    ''' "S&lt;sesId&gt;_&lt;LocalName&gt;" through a new system accessor, with no kk parameter. All
    ''' other tables are counted in LocalName on Dba with the case-key parameter. Any failure counts
    ''' as no rows.
    ''' </summary>
    Private Function HasRows(ByVal t As XlTable) As Boolean
        Dim rs As IESRecordset = Nothing

        Try
            Dim params As New cESParams(), useCaseDD As Boolean = True
            params.SetText(0, "kk", _caseKey, False, False, Nothing)
            Dim s As String = t.LocalName
            If t.Style = CESEnum_TabStyle.byRow OrElse t.Style = CESEnum_TabStyle.byCol Then '设计时已选定简单子表
                '先判断是否含有目录上的快捷段落
                useCaseDD = ShouldSkipTable(t)
                If useCaseDD = False Then
                    s = "S" & SharedState.ConnectionState.loginInfo.sesId & "_" & t.LocalName
                End If
            End If


            If useCaseDD = False Then
                Dim sysDba As IDBAccessor = DBHelper.CreateDba(SharedState.ConnectionState, "")
                rs = sysDba.SelectTable(s, "count(*)", Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                rs = Dba.SelectTable(t.LocalName, "count(*)", params, Nothing, Nothing, Nothing, Nothing)
            End If
            Return rs.fields(0) > 0
        Catch ex As Exception
            Return False
        Finally
            If rs IsNot Nothing Then
                rs.Dispose()
            End If
        End Try
    End Function

    '检查必填和不能为空的字段
    Private Function ValidateRequiredFields(Optional ByVal bSilent As Boolean = False) As Boolean
        ' Returns False when a required table has no rows or a not-null field has blank cells, and
        ' tells the user; with bSilent it only sets [Error]. Once set to False, the return value
        ' stays False. tmp keeps the first failing field that is visible and unlocked so focus can
        ' move there afterwards.
        Dim i As Integer
        Dim tmp As XlField = Nothing
        Dim sPrompt As String = ""
        Dim s1 As String = ""
        Dim requiredTabs As String = ""
        Dim t2 As XlTable

        Dim rs As IESRecordset

        Try

            ValidateRequiredFields = True

            For Each t2 In _tables
                Dim tblIsNull As String = ""
                i = t2.SheetId
                Dim fldCount As Integer
                ' A required table with no rows is listed as "sheet: name(range)", and its fields
                ' are not checked.
                If t2.Required AndAlso HasRows(t2) = False Then
                    ValidateRequiredFields = False
                    Dim addr As String = CellAddress.FormatRange(t2.CurrentRange.Row1, t2.CurrentRange.Column1, t2.CurrentRange.Row2, t2.CurrentRange.Column2)
                    Dim item As String = [Operator].sheetName(i) & ": " & t2.TabName & "(" & addr & ")"
                    If requiredTabs = "" Then
                        requiredTabs = item
                    Else
                        requiredTabs &= vbCrLf & item
                    End If
                Else
                    fldCount = t2.FieldNum
                    For idx As Integer = 1 To fldCount
                        Dim fld As XlField = t2(idx)

                        If fld.notNull Then
                            Dim addFld As String = "*"
                            Dim delFld As String = "*"
                            ' A conditional not-null rule is evaluated first. If its result starts
                            ' with an rn column, it lists the cells to check: an empty result
                            ' means the rule does not apply and the field is skipped. Otherwise
                            ' columns 0 and 1 are joined into comma lists and passed to
                            ' CheckTableFieldEmpty as row and column filters. Any other result is
                            ' read as a flag, and zero skips the field.
                            If String.IsNullOrEmpty(fld.notNullCondSpec) = False Then
                                rs = _ruleAgent.ApplySimple(fld.notNullCondSpec, 0, 1, "", "", Path, _caseKey, Nothing, fld.notNullCondDistinct)
                                Using rs
                                    If rs.fieldName(0) = "rn" Then
                                        If rs.eof Then
                                            Continue For
                                        Else
                                            addFld = DBHelper.LinkFldValue(rs, 0, ",")
                                            ' The recordset is rewound so the second column is
                                            ' also read from its first row.
                                            rs.MoveFirst()
                                            delFld = DBHelper.LinkFldValue(rs, 1, ",")
                                        End If
                                    Else
                                        If rs.fieldsInt(0, 0) <> 0 Then
                                        Else
                                            Continue For
                                        End If
                                    End If
                                End Using
                            End If

                            ' Simple tables ignore the row and column filters.
                            If t2.Style = CESEnum_TabStyle.simple Then
                                If CheckFieldEmpty(t2, t2(idx), s1, tblIsNull) = False Then

                                    ValidateRequiredFields = False

                                    If tmp Is Nothing And [Operator].IsRngHidden(fld.sheetId, fld.CurrentRange.Row1, fld.CurrentRange.Column1, fld.CurrentRange.Row2, fld.CurrentRange.Column2) = False And fld.isLock = False Then
                                        tmp = t2(idx)
                                    End If
                                End If
                            Else
                                If CheckTableFieldEmpty(t2, t2(idx), s1, tblIsNull, addFld, delFld) = False Then

                                    ValidateRequiredFields = False

                                    If tmp Is Nothing And [Operator].IsRngHidden(fld.sheetId, fld.CurrentRange.Row1, fld.CurrentRange.Column1, fld.CurrentRange.Row2, fld.CurrentRange.Column2) = False And fld.isLock = False Then
                                        tmp = t2(idx)
                                    End If
                                End If
                            End If

                            ' A field with its own notNullPrompt puts text in s1. That ends the
                            ' field loop here and the table loop below, so only the custom prompts
                            ' gathered so far are shown.
                            If ValidateRequiredFields = False And Len(s1) > 0 Then
                                Exit For
                            End If
                        End If
                    Next
                    If ValidateRequiredFields = False And Len(s1) > 0 Then
                        Exit For
                    End If
                    ' Otherwise this table's blank fields become one localized line naming its
                    ' sheet. tblIsNull starts empty for each table.
                    If ValidateRequiredFields = False And Len(tblIsNull) > 0 Then
                        If Len(sPrompt) > 0 Then
                            sPrompt &= vbCrLf
                        End If
                        sPrompt &= ErrorControl.GetErrMsg(Localizer.LoadText("R28638", "@ 上以下字段必填: @ 。"), [Operator].sheetName(i), tblIsNull)
                    End If
                End If

            Next


            ' Custom prompts replace the whole message. Otherwise the list of empty required
            ' tables follows the field lines after a blank line, and a closing localized text is
            ' added.
            If ValidateRequiredFields = False Then
                If Len(s1) > 0 Then
                    sPrompt = s1
                ElseIf String.IsNullOrEmpty(requiredTabs) = False Then
                    sPrompt = sPrompt & vbCrLf & vbCrLf & requiredTabs & vbCrLf & Localizer.LoadText(28626)
                End If

                If bSilent Then
                    [Error].SetError(sPrompt)
                Else
                    EchoMessage(sPrompt, Windows.Forms.MessageBoxIcon.Exclamation)
                End If

                ' Focus moves to the first failing field, and the fill menus are enabled to match
                ' its control type; invalidateToolBar makes the new states show.
                If tmp Is Nothing = False Then
                    [Operator].SetRangeFocus(tmp.sheetId, tmp.CurrentRange.Row1, tmp.CurrentRange.Column1, tmp.CurrentRange.Row2, tmp.CurrentRange.Column2)
                    With [Operator]
                        .CustomUIMenuState(CESEnum_MenuPara.FillDate, tmp.CtlType = CESxlEnum_ctlType.eXlDate AndAlso tmp.ShowFillDate)

                        ' Pictures can be filled unless the host is ePaperless. A 2D-barcode field
                        ' also needs a first standard entry using eStd, and a signature field
                        ' never allows it.
                        Dim enableFillPic As Boolean = tmp.CtlType = CESxlEnum_ctlType.eXlPic AndAlso AppInstance.Host <> CesEnum_Host.ePaperless

                        If enableFillPic AndAlso tmp.is2dBarcode Then '单元格值要写为二维码图片，则支持填入扩展名为 .bmp/.png/.jpg/.jpeg 的图片。20190304
                            enableFillPic = tmp.m_oFldStdList.Count > 0
                            If enableFillPic Then
                                enableFillPic = tmp.m_oFldStdList.Item(0).UseTypeOf2dBarcode = CesEnum_UseTypeOf2dBarcode.eStd
                            End If
                        ElseIf enableFillPic AndAlso tmp.isSignature Then
                            enableFillPic = False
                        End If

                        .CustomUIMenuState(CESEnum_MenuPara.FillPicture, enableFillPic)

                        .CustomUIMenuState(CESEnum_MenuPara.FillLink, tmp.CtlType = CESxlEnum_ctlType.eXlLink)
                        .CustomUIMenuState(CESEnum_MenuPara.FillRtDDic, tmp.CtlType = CESxlEnum_ctlType.eXlTree OrElse tmp.CtlType = CESxlEnum_ctlType.eXlListSel OrElse tmp.CtlType = CESxlEnum_ctlType.eXlDynamic)
                        .invalidateToolBar()
                    End With
                End If
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            ' Any exception ends validation as failed, with the error recorded in [Error].
            [Error].SetError(ex, -1)
            ValidateRequiredFields = False
        End Try

    End Function

    ''' <summary>
    ''' Checks one field of a simple table for this case. Returns True when no record has it null,
    ''' empty or a lone non-breaking space (ChrW(160)); e.g. a count of 2 blank records gives False.
    ''' On False, the field's notNullPrompt is appended to s on a new line, or, without one,
    ''' "FldName(range)" is added to the comma list sFldNames. A failing query counts as empty and
    ''' is reported the same way.
    ''' </summary>
    Private Function CheckFieldEmpty(ByRef t As XlTable, ByRef f As XlField, ByRef s As String, ByRef sFldNames As String) As Boolean
        Dim rs As IESRecordset = Nothing
        Try
            Dim params As New cESParams
            params.SetText(0, "kk", _caseKey, False, False, Nothing)

            Dim sExp As String
            sExp = "select count(*) from " & t.LocalName & " where kk=? and "

            sExp = sExp & " (@fld is null or @fld='' or @fld='" & ChrW(160) & "') "
            ' Every @fld placeholder is replaced textually by the field's column name.
            sExp = Replace(sExp, "@fld", f.LocalName)
            rs = Dba.ExecQuery(sExp, params, Nothing)

            CheckFieldEmpty = (rs.fields(0, 0) = 0)
        Catch e As Exception
            CheckFieldEmpty = False
        Finally
            If rs IsNot Nothing Then
                rs.Dispose()
            End If
        End Try
        If CheckFieldEmpty Then
        Else
            If Len(f.notNullPrompt) > 0 Then
                If Len(s) > 0 Then s = s & vbCrLf
                s = s & f.notNullPrompt
            Else
                If Len(sFldNames) > 0 Then sFldNames = sFldNames & ","
                sFldNames = sFldNames & f.FldName & "(" & CellAddress.FormatRange(f.CurrentRange.Row1, f.CurrentRange.Column1, f.CurrentRange.Row2, f.CurrentRange.Column2) & ")"
            End If
        End If
    End Function


    '全部是默认值，则认为是空值（在多行表适用）
    Private Function CheckTableFieldEmpty(ByRef t As XlTable, ByRef f As XlField, ByRef s As String, ByRef sFldNames As String, Optional ByVal rowList As String = "*", Optional ByVal colList As String = "*") As Boolean
        ' Checks a field of a multi-row table for blank cells and returns True only when the query
        ' finds none. rowList and colList are comma lists of rn and cn values that narrow the
        ' check. Results are reported as in CheckFieldEmpty, except that the address list names
        ' each blank cell instead of the whole field range.
        Dim rs As IESRecordset = Nothing, c2 As Integer
        Try
            Dim bUseCaseDD As Boolean = True, r As Integer
            Dim sCells As String

            Dim sExp As String
            Dim sysDba As IDBAccessor
            Dim params As New cESParams
            params.SetText(0, "kk", _caseKey, False, False, Nothing)
            Dim s3 As String = t.LocalName
            ' The source is chosen as in HasRows: byRow and byCol tables that ShouldSkipTable
            ' rejects are read from the per-session "S<sesId>_" table through a system accessor.
            If t.Style = CESEnum_TabStyle.byRow OrElse t.Style = CESEnum_TabStyle.byCol Then '设计时已选定简单子表
                '先判断是否含有目录上的快捷段落
                bUseCaseDD = ShouldSkipTable(t)
                If bUseCaseDD = False Then
                    s3 = "S" & SharedState.ConnectionState.loginInfo.sesId & "_" & t.LocalName
                End If
            End If

            '判断是否全部是默认值
            sCells = ""
            If t.Style <> CESEnum_TabStyle.cross Then
                sExp = "select rn from " & s3 & " where kk=? and "
                ' In the session table the blank test depends on type: ccRN columns count only
                ' when null, ccString also when '', and others also when a lone ChrW(160). rowList
                ' is not applied here.
                If bUseCaseDD = False Then
                    If f.BaseType = CESEnum_BaseType.ccRN Then
                        sExp = sExp & " (@fld is null) order by rn "
                    ElseIf f.BaseType = CESEnum_BaseType.ccString Then
                        sExp = sExp & " (@fld is null or @fld='') order by rn "

                    Else
                        sExp = sExp & " (@fld is null or @fld='' or @fld='" & ChrW(160) & "') order by rn "
                    End If
                Else
                    ' In the case table, rowList limits the rows; e.g. "2,5" adds rn in (2,5).
                    If rowList <> "*" Then sExp = sExp & "rn in (" & rowList & ") and "
                    sExp = sExp & " (@fld is null or @fld='' or @fld='" & ChrW(160) & "') order by rn "

                End If

            Else
                sExp = "select rn,cn from " & s3 & " where kk=? and "
                If bUseCaseDD = False Then
                    If f.BaseType = CESEnum_BaseType.ccRN Then
                        sExp = sExp & " (@fld is null) order by rn,cn "

                    ElseIf f.BaseType = CESEnum_BaseType.ccString Then
                        sExp = sExp & " (@fld is null or @fld='') order by rn,cn "
                    Else
                        sExp = sExp & " (@fld is null or @fld='' or @fld='" & ChrW(160) & "') order by rn,cn "
                    End If
                Else
                    ' Cross tables are narrowed only when both rowList and colList are given.
                    If rowList <> "*" AndAlso colList <> "*" Then
                        sExp = sExp & "rn in (" & rowList & ") and cn in (" & colList & ") and "
                    End If
                    sExp = sExp & " (@fld is null or @fld='' or @fld='" & ChrW(160) & "') order by rn,cn "
                End If
            End If


            sExp = Replace(sExp, "@fld", f.LocalName)

            If bUseCaseDD = False Then
                sysDba = DBHelper.CreateDba(SharedState.ConnectionState, "")
                rs = sysDba.ExecQuery(sExp, params, Nothing)
            Else
                rs = Dba.ExecQuery(sExp, params, Nothing)
            End If

            ' rowCount 0 means no blank cell was found; otherwise the result stays at its default
            ' False.
            If rs.rowCount = 0 Then
                CheckTableFieldEmpty = True
            Else '有默认值
                If Len(f.notNullPrompt) > 0 Then
                    If Len(s) > 0 Then s = s & vbCrLf
                    s = s & f.notNullPrompt
                Else
                    ' Every returned row is listed, in rn (then cn) order.
                    Do Until rs.eof '找到第一个不是默认值的行
                        If Len(sCells) > 0 Then sCells = sCells & ","
                        ' rn and cn are 1-based offsets inside the field. A byRow field starting
                        ' at row 5, column 3 with rn = 4 gives the cell at row 8, column 3. byCol
                        ' adds the offset to the column instead, and cross adds rn - 1 to the row
                        ' and cn - 1 to the column.
                        r = rs.fields(0, 1) - 1
                        If t.Style = CESEnum_TabStyle.cross Then
                            c2 = rs.fields(1, 1) - 1
                        End If
                        If t.Style = CESEnum_TabStyle.byRow Then
                            sCells = sCells & CellAddress.FormatRange((f.CurrentRange.Row1 + r), f.CurrentRange.Column1, 0, 0)
                        ElseIf t.Style = CESEnum_TabStyle.byCol Then
                            sCells = sCells & CellAddress.FormatRange(f.CurrentRange.Row1, (f.CurrentRange.Column1 + r), 0, 0)
                        Else
                            sCells = sCells & CellAddress.FormatRange((f.CurrentRange.Row1 + r), (f.CurrentRange.Column1 + c2), 0, 0)
                        End If
                        rs.MoveNext()
                    Loop

                    If Len(sFldNames) > 0 Then sFldNames = sFldNames & ","
                    sFldNames = sFldNames & f.FldName & "(" & sCells & ")"
                End If
            End If

        Catch ex As Exception
            ' A failed query is recorded in [Error] and reported as if the whole field range were
            ' blank, and the function returns False.
            [Error].SetError(ex, -1)
            If Len(f.notNullPrompt) > 0 Then
                If Len(s) > 0 Then s = s & vbCrLf
                s = s & f.notNullPrompt
            Else
                If Len(sFldNames) > 0 Then sFldNames = sFldNames & ","
                sFldNames = sFldNames & f.FldName & "(" & CellAddress.FormatRange(f.CurrentRange.Row1, f.CurrentRange.Column1, f.CurrentRange.Row2, f.CurrentRange.Column2) & ")"
            End If
        Finally
            If rs IsNot Nothing Then
                rs.Dispose()
            End If
        End Try
    End Function

End Class
