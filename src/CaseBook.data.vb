' Copies, loads and exports case data between the database, keyed by the case key kk, and the
' workbook tables of a case. CopyCaseTables copies another case's kept field values, pictures,
' links and format rows under this case's key, inside its own transaction unless one is already
' open, and reports which fields it copied per table. FillNamedTable writes and fills one table
' and then applies the merge fill to the rows added after the start row. LoadPictures and
' LoadLinks turn stored picture and link rows into CellItem entries in Snapshots. The other
' members handle value-only paste, saving generated Word files and loading the user's permission
' flags.
Imports System.IO
Imports ESCore.CellUI

Imports ESLib

Partial Friend Class CaseBook
    Inherits SheetExporterBase

    ''' <summary>
    ''' tableFields is read and written as "table:field,field;table:field" pairs. Each table's kept
    ''' fields are combined into it with PubFunc.MergeSet. Returns True on success; any exception
    ''' rolls back a transaction this call opened and returns False.
    ''' </summary>
    Public Function CopyCaseTables(ByRef source As CaseBook, ByRef tableFields As String) As Boolean
        Dim fieldMap As New Dictionary(Of String, String)

        Dim index As Integer
        Dim items() As String
        Dim rs As CLDBCommon.IESRecordset = Nothing
        Dim sourceKey As String
        Dim targetKey As String
        Dim inTransaction As Boolean = False
        Dim tableName As String
        Dim table As XlTable
        Dim fieldCount As Integer
        Dim field As XlField
        Dim fieldList As String
        Dim copyList As String
        Dim sql As String
        Dim merged As String
        Dim linkIds As String
        Dim picIds As String
        Dim formatIds As String
        linkIds = ""
        picIds = ""
        formatIds = ""

        Try
            '建立原表名与新表名的对应关系
            If Len(tableFields) > 0 Then
                ' Every item needs a colon, and each table name may appear only once. A missing
                ' colon makes index (1) fail and a repeated name makes Add throw, so either one
                ' ends in the Catch and returns False.
                items = Split(tableFields, ";")
                For index = 0 To UBound(items)
                    fieldMap.Add(Split(items(index), ":")(0), Split(items(index), ":")(1))
                Next
            End If
            ' Quotes are doubled because both keys are placed inside quoted SQL literals below.
            sourceKey = Replace(source.CaseKey, "'", "''")
            targetKey = Replace(_caseKey, "'", "''")
            ' Remembers whether a transaction was already open, so that commit and rollback happen
            ' only when this call began the transaction.
            inTransaction = Dba.inTrans
            If Not inTransaction Then
                Dba.BeginTrans()
            End If
            For Each table In source.Tables
                copyList = ""
                fieldList = ""

                fieldCount = table.FieldNum
                tableName = table.LocalName
                For index = 1 To fieldCount
                    field = table(index)
                    ' Only NoClear fields are copied; all other fields of the source case are
                    ' skipped.
                    If field.NoClear Then
                        ' Simple tables hold one row per case, so each ordinary field is copied
                        ' with its own update. The update runs only when the source value is not
                        ' empty, which leaves the target's value in place when the source is
                        ' blank.
                        If table.Style = CESEnum_TabStyle.simple And Not (field.BaseType = CESEnum_BaseType.estImageMap Or field.BaseType = CESEnum_BaseType.estPicLink) Then
                            sql = "select " & field.LocalName & " from " & tableName & " where kk='" & sourceKey & "'"
                            rs = Dba.ExecQuery(sql, Nothing, Nothing)
                            Using rs
                                If CStr(rs.fields(0, "")) <> "" Then
                                    sql = "update @t set @f=(select @f from @t where kk='@kk0') where kk='@kk1' "
                                    sql = Replace(sql, "@t", tableName)
                                    sql = Replace(sql, "@f", field.LocalName)
                                    sql = Replace(sql, "@kk0", sourceKey)
                                    sql = Replace(sql, "@kk1", targetKey)
                                    Dba.ExecSql(sql, Nothing, Nothing, False, Nothing)
                                End If
                            End Using
                        End If
                        ' Image-map and picture fields live in case_link and case_pic rather than
                        ' in table columns, so only their field ids are gathered. Special-format
                        ' fields are still copied as columns, and their case_Format rows are
                        ' copied as well.
                        If field.BaseType = CESEnum_BaseType.estImageMap Then
                            PubFunc.AppItemToList(CStr(field.fldId), linkIds, ",", False)
                        ElseIf field.BaseType = CESEnum_BaseType.estPicLink Then
                            PubFunc.AppItemToList(CStr(field.fldId), picIds, ",", False)
                        Else
                            If field.FldSpecial Then
                                PubFunc.AppItemToList(CStr(field.fldId), formatIds, ",", False)
                            End If
                            PubFunc.AppItemToList(field.LocalName, copyList, ",", False)
                        End If
                        ' fieldList also takes picture and link fields, while copyList does not,
                        ' so the reported field set can be wider than the copied column set.
                        PubFunc.AppItemToList(field.LocalName, fieldList, ",", False)
                    End If
                    field = Nothing
                Next
                ' Row-based tables copy all of the source rows in one insert-select, and the rn
                ' key (plus cn for cross tables) keeps each row's position. For example, byRow
                ' fields a,b build "insert into t (kk,rn,a,b) select 'target',rn,a,b from t where
                ' kk='source'". Simple tables never reach this insert.
                If table.Style <> CESEnum_TabStyle.simple And Len(copyList) > 0 Then
                    copyList = "rn," & copyList
                    If table.Style = CESEnum_TabStyle.cross Then copyList = "cn," & copyList
                    sql = "insert into @t (kk,@f) select '@kk1',@f from @t where kk='@kk0' "
                    sql = Replace(sql, "@t", tableName)
                    sql = Replace(sql, "@f", copyList)
                    sql = Replace(sql, "@kk0", sourceKey)
                    sql = Replace(sql, "@kk1", targetKey)
                    Dba.ExecSql(sql, Nothing, Nothing, False, Nothing)
                End If
                If Len(fieldList) > 0 Then
                    If fieldMap.ContainsKey(tableName) Then
                        merged = fieldMap(tableName)
                        PubFunc.MergeSet(merged, fieldList, ",")
                        fieldMap(tableName) = merged
                    Else
                        fieldMap.Add(tableName, fieldList)
                    End If
                End If
            Next
            If picIds <> "" Then
                ' Copied picture rows get state 1 and r,c reset to 0.
                sql = "insert into case_pic(kk,state,type,path,rtfId,sh,r,c) select '@kk0',1,type,path,rtfId,sh,0,0 from case_pic where kk = '@kk1' and rtfId in (" & picIds & ")"
                sql = Replace(sql, "@kk0", targetKey)
                sql = Replace(sql, "@kk1", sourceKey)
                Dba.ExecSql(sql, Nothing, Nothing, False, Nothing)
            End If
            If linkIds <> "" Then
                sql = "insert into case_link(kk,state,type,path,rtfId,sh,display,filename,r,c) select '@kk0',1,type,path,rtfId,sh,display,filename,0,0 from case_link where kk = '@kk1' and rtfId in (" & linkIds & ")"
                sql = Replace(sql, "@kk0", targetKey)
                sql = Replace(sql, "@kk1", sourceKey)
                Dba.ExecSql(sql, Nothing, Nothing, False, Nothing)
            End If
            If formatIds <> "" Then
                sql = "insert into case_Format(kk,rtfId,sh,data,r,c) select '@kk0',rtfId,sh,data,0,0 from case_Format where kk = '@kk1' and rtfId in (" & formatIds & ")"
                sql = Replace(sql, "@kk0", targetKey)
                sql = Replace(sql, "@kk1", sourceKey)
                Dba.ExecSql(sql, Nothing, Nothing, False, Nothing)
            End If
            If Not inTransaction AndAlso Dba.inTrans Then
                Dba.CommitTrans()
            End If
            ' When no field was recorded and the input was empty, tableFields is left as it came
            ' in.
            If fieldMap.Count > 0 Then
                tableFields = ReportHelpers.JoinDictionaryItems(fieldMap, ";", ":", True)
            End If
            Return True
        Catch ex As Exception
            If Not inTransaction AndAlso Dba.inTrans Then
                Dba.RollbackTrans()
            End If
            Return False
        Finally
            ' Disposes the last recordset opened by a simple-table check, if there was one, on
            ' every exit path.
            Using rs
            End Using
        End Try
    End Function

    ''' <summary>
    ''' 追加数据到末行或末页
    ''' </summary>
    Private Sub FillNamedTable(ByVal tableName As String, ByVal condition As String)
        ' lStartRn is set by FillTableFields and marks the count of rows before the newly added
        ' data. Only rows past it get the merge fill.
        Dim fillMap As Dictionary(Of String, Integer)
        Dim lStartRn As Integer
        Dim table As XlTable = _tables.Item(tableName)
        Dim fillRange As XlRange
        ' A write failure is raised again with the number and text stored in [Error].
        If Not Me.WriteTableData(table, "", False, Nothing, False, False) Then
            Err.Raise([Error].ErrNumber, , [Error].ErrDescription)
        End If
        ' An empty table has nothing to fill, so the field fill and the links are skipped.
        If table.MaxRn = 0 Then
            Exit Sub
        End If
        '优先使用新传入的
        Me.FillTableFields(table, False, "", "", 1, "", lStartRn, condition, False, False, False, False, False, False, False)

        ApplyLinks(False, False)
        fillMap = New Dictionary(Of String, Integer)
        ' The fill range starts at field 1's range, shifted by lStartRn. For example, with Row1 5,
        ' lStartRn 2 and MaxRn 10, it spans rows 7 to 17, because Row2 is computed from the
        ' already shifted Row1. byCol tables shift columns the same way.
        If table.MaxRn > lStartRn Then
            fillRange = table(1).CurrentRange.Clone()
            If table.Style = CESEnum_TabStyle.byRow Then
                fillRange.Row1 = fillRange.Row1 + lStartRn
                fillRange.Row2 = fillRange.Row1 + table.MaxRn
            ElseIf table.Style = CESEnum_TabStyle.byCol Then
                fillRange.Column1 = fillRange.Column1 + lStartRn
                fillRange.Column2 = fillRange.Column1 + table.MaxRn
            End If

            ApplyFieldFill(fillMap, table, table.FldsList, Enum_RuleFillOp.vbMerged, True, fillRange, 1, CESEnum_TabStyle.byRow, False, "")
        End If
    End Sub

    ''' <summary>
    ''' 检测是否含有VBA脚本（问询类用SQL处理，辩护的留VBA）
    ''' </summary>
    Friend Function HasBlockingRules() As Boolean
        ' Returns True when any query rule holds the account-query op, or any report rule holds
        ' the row-count op, and that rule is not marked AppVBA.
        Dim i As Integer
        Dim rule As cRuleBase
        HasBlockingRules = False
        For i = 0 To QueryRules.Count - 1
            rule = QueryRules.Item(i)
            ' Op is a comma list, so both sides are wrapped in commas to match whole items only.
            ' For example, an Op of "12,3" matches item 3 but not item 2.
            If InStr(1, "," & rule.Op & ",", "," & enumRuleOpCode.ruleAccountQry & ",") > 0 AndAlso Not rule.AppVBA Then
                HasBlockingRules = True
                Exit For
            End If
        Next
        ' This loop runs even when the first loop already found a match; the result then stays
        ' True.
        For i = 0 To ReportRules.Count - 1
            rule = ReportRules.Item(i)
            If InStr(1, "," & rule.Op & ",", "," & enumRuleOpCode.ruleDataProRowCnt & ",") > 0 AndAlso Not rule.AppVBA Then
                HasBlockingRules = True
                Exit For
            End If
            rule = Nothing
        Next
    End Function


    ''' <summary>
    ''' Skips the paste when the cell is locked or the clipboard holds no text. Protection is
    ''' removed for the paste and restored on the exit path, including after an error.
    ''' </summary>
    Friend Sub PasteValuesOnly()
        On Error GoTo errH
        If [Operator].CellIsLocked() Then
            Exit Sub
        End If

        Dim unprotected As Boolean
        Dim clipText As String

        clipText = CesClipBoard.GetClipboardText()
        If Len(clipText) = 0 Then
            Exit Sub
        End If
        unprotected = UnprotectWorkbook(False)

        If unprotected Then
            Dim currentText As String
            ' Unprotecting the workbook can change the clipboard, so the saved text is put back
            ' before the paste if the clipboard now differs.
            currentText = CesClipBoard.GetClipboardText()
            If currentText <> clipText And clipText <> "" Then
                CesClipBoard.SetClipboardText(clipText)
            End If
        End If
        [Operator].PasteVOnly()
exitHandle:
        On Error Resume Next
        If unprotected Then ProtectWorkbook(0)
        Exit Sub
errH:
        ' The error is shown to the user and control goes to the exit path, so the workbook is
        ' protected again.
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "PasteVOnly", True, False)
        Resume exitHandle

    End Sub

    ''' <summary>
    ''' names is one picture name or a comma list. For example, "a,b" becomes the list "('a','b')"
    ''' with its quotes doubled, and is matched with "in".
    ''' </summary>
    Private Sub LoadPictures(ByVal names As String)
        Dim params As New CLDBCommon.cESParams()
        DBHelper.SetCol(params, "kk", _caseKey, CLDBCommon.ESDataTypes.dbString, False, Nothing, False, -1)
        Dim cellRange As XlRange
        Dim rs As CLDBCommon.IESRecordset
        If names.Contains(",") Then
            Dim inList As String
            inList = "('" & names.Replace("'", "''").Replace(",", "','") & "')"
            DBHelper.SetCol(params, "name", inList, CLDBCommon.ESDataTypes.dbString, False, " in ", True, -1)
        Else
            DBHelper.SetCol(params, "name", names, CLDBCommon.ESDataTypes.dbString, False, Nothing, False, -1)
        End If
        rs = Dba.SelectTable("case_pic", "no,rtfId,sh,r,c", params, Nothing, Nothing, Nothing, Nothing)
        cellRange = New XlRange
        Using rs
            Do Until rs.eof
                cellRange = New XlRange
                ' A missing r, c or sh falls back to 1, so such a picture lands on the first cell
                ' of sheet 1.
                cellRange.SetRng(rs.fieldsInt("r", 1), rs.fieldsInt("c", 1), -1, -1, rs.fieldsInt("sh", 1))

                Dim cellValue(0, 0) As Object
                cellValue(0, 0) = rs.fieldsText("no", "")
                ' Lock is False only when locks are not ignored and the target cell is unlocked;
                ' in every other case it is True.
                Snapshots.Add(New CellItem With {
                        .Range = cellRange,
                        .BaseType = CESEnum_BaseType.estPicLink,
                        .Val = cellValue,
                        .FieldId = rs.fieldsInt("rtfId", 0),
                        .Lock = If(Not IgnoreCellLocks AndAlso Not SharedState.Operator.GetCellLock(cellRange.sheetIdx, cellRange.Row1, cellRange.Column1), False, True)
                    })
                rs.MoveNext()
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' cellKeys is a comma list of "rtfId_Rn_Cn" keys, for example "12_3_4,12_5_4". They are
    ''' compared with the same concatenation built from the case_link columns.
    ''' </summary>
    Private Sub LoadLinks(ByVal cellKeys As String)
        Dim params As New CLDBCommon.cESParams()
        DBHelper.SetCol(params, "kk", _caseKey, CLDBCommon.ESDataTypes.dbString, False, Nothing, False, -1)
        Dim cellRange As XlRange
        Dim rs As CLDBCommon.IESRecordset
        Dim inList As String
        inList = "('" & cellKeys.Replace("'", "''").Replace(",", "','") & "')"
        DBHelper.SetCol(params, "[rtfId]||'_'||[Rn]||'_'||[Cn]", inList, CLDBCommon.ESDataTypes.dbString, False, " in ", True, -1)
        rs = Dba.SelectTable("case_link", "no,rtfId,sh,r,c", params, Nothing, Nothing, Nothing, Nothing)
        cellRange = New XlRange
        Using rs
            Do Until rs.eof
                cellRange = New XlRange
                cellRange.SetRng(rs.fieldsInt("r", 1), rs.fieldsInt("c", 1), -1, -1, rs.fieldsInt("sh", 1))

                Dim cellValue(0, 0) As Object
                cellValue(0, 0) = rs.fieldsText("no", "")
                Snapshots.Add(New CellItem With {
                        .Range = cellRange,
                        .BaseType = CESEnum_BaseType.estImageMap,
                        .Val = cellValue,
                        .FieldId = rs.fieldsInt("rtfId", 0),
                        .Lock = If(Not IgnoreCellLocks AndAlso Not SharedState.Operator.GetCellLock(cellRange.sheetIdx, cellRange.Row1, cellRange.Column1), False, True)
                    })
                rs.MoveNext()
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Returns the first table of the given style on the given sheet whose span holds position:
    ''' rows for byRow, columns for any other style. For example, a byRow table on rows 5 to 9
    ''' matches position 7. Returns Nothing when no table matches.
    ''' </summary>
    Private Function FindTableAt(ByVal sheetId As Integer, ByVal style As CESEnum_TabStyle,
                         ByVal position As Integer) As XlTable
        Dim table As XlTable = Nothing
        For Each table In _tables
            If (table.Style = style And table.SheetId = sheetId) Then
                If style = CESEnum_TabStyle.byRow Then
                    If (table.CurrentRange.Row1 <= position And position <= table.CurrentRange.Row2) Then
                        Return table
                    End If
                Else
                    If (table.CurrentRange.Column1 <= position And position <= table.CurrentRange.Column2) Then
                        Return table
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies every file in the case's wordTmpFile folder to a folder the user chooses, overwriting
    ''' same-named files. Files named in the comma list openFiles are then opened.
    ''' </summary>
    Private Sub ExportWordFiles(ByVal openFiles As String)
        Dim tempDir As String = DBHelper.GetKKWkDir(SharedState.ConnectionState, "") + "\wordTmpFile"
        If Not Directory.Exists(tempDir) Then Exit Sub
        Try
            Dim files() As String = Directory.GetFiles(tempDir)
            ' Exit Sub here still runs Finally, so the temporary folder is deleted when it is
            ' empty, when the user cancels and after a failure alike.
            If files.Length = 0 Then Exit Sub
            Dim dialog As New Ocx11.ESFolderBrowserDialog()
            '请选择word文件保存目录
            dialog.Description = Localizer.LoadText("R28633", "word文件保存目录")

            If dialog.ShowDialog(Nothing) = DialogResult.OK Then
                Dim targetDir As String = dialog.DirectoryPath
                Dim spath As String

                For Each spath In files
                    File.Copy(spath, targetDir + "\" + PubFunc.GetFileName(spath), True)
                    If PubFunc.ItemExists(PubFunc.GetFileName(spath), openFiles, ",") Then
                        Process.Start(targetDir + "\" + PubFunc.GetFileName(spath))
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any failure is raised again with number -1 and the exception's message.
            Err.Raise(-1, , ex.Message)
        Finally
            Directory.Delete(tempDir, True)
        End Try


    End Sub

    ''' <summary>
    ''' Reads the user's temporary-group access list for this object's Path and copies its five
    ''' flags into the class fields. A failed lookup raises the manager's own error, and then no
    ''' flag is changed.
    ''' </summary>
    Friend Sub LoadUserPermissions()
#Region "获取用户在临时安全组的附表打印权限"
        Dim manager As New cACMgr
        manager.Connect(SharedState.ConnectionState, "", "", "")

        Dim acl As cUserTmpAcl
        If Not manager.UserTmpAcl(SharedState.ConnectionState.loginInfo.userId, Path, acl) Then
            Err.Raise(manager.ErrNumber, , manager.ErrDescription)
        End If
        _canExport = acl.export
        _canPrint = acl.print
        _canSaveLocal = acl.saveLocal
        _canDeleteDetail = acl.deleteDetail
        _canCreate = acl.create
#End Region
    End Sub

End Class
