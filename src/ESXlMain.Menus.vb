Imports System.Windows.Forms

''' <summary>
''' The menu commands: what the add-in's classes do runs here, the main client's own screens are asked
''' of the login program.
''' </summary>
Partial Public Class ESXlMain

    ''' <summary>
    ''' 执行菜单命令menuPara(CESEnum_MenuPara); op和n是命令的参数(我的工作: 模板名称和节点类型; 打开模板: 模板编号; 删除图片: 图片名)
    ''' </summary>
    Public Sub ButonClick(ByVal menuPara As Integer, ByVal op As String, ByVal n As Integer)
        ' Runs menu commands by turning the integer menuPara into CESEnum_MenuPara and picking one
        ' branch of a single Select Case. The active workbook is fetched once and cast both to
        ' CaseBook and to TempSheetTable, so case-only commands do nothing when a template or no
        ' workbook is active. Cell commands read the workbook's selection or the Operator's active
        ' sheet, row and column. Design, workbench, password and similar screens are handed to
        ' m_connectBase, and after a design dialog the template's tables are read again. A
        ' non-empty op stands in for a prompt: a template id, a file or a picture name.
        Dim errMsg As String = ""
        ' Both TryCasts give Nothing when the active book is of the other kind or absent, which is
        ' why the case-only branches below test caseBook before using it.
        Dim book As SheetExporterBase = ActiveBook()
        Dim caseBook As CaseBook = TryCast(book, CaseBook)
        Dim tmpBook As TempSheetTable = TryCast(book, TempSheetTable)
        Select Case CType(menuPara, CESEnum_MenuPara)
            Case CESEnum_MenuPara.Logout
                [Operator].logout()
            Case CESEnum_MenuPara.Help
                BaseForm.ShowHelp()
            Case CESEnum_MenuPara.About
                Dim about As New frm_AboutMe
                about.ShowAndReturn("", 0, False, 0)
            Case CESEnum_MenuPara.TmpNew
                TmpNew(n)
            Case CESEnum_MenuPara.TmpOpen, CESEnum_MenuPara.TmpOpenPop
                ' A non-empty op is taken as the template id; otherwise the user picks a template,
                ' and an empty id opens nothing.
                Dim rtId As String = If(op <> "", op, CStr(m_connectBase.SelectTemplate(True)))
                If rtId <> "" Then OpenTmp(rtId, "")
            Case CESEnum_MenuPara.FillSelect
                Dim rcId As String = CStr(m_connectBase.SelectCase())
                If rcId <> "" Then OpenCase(rcId, False, "", "", False, True, Nothing, False, False, -1, False, "", True, True, False, True, False, False)
            Case CESEnum_MenuPara.CaseSave
                ' askFillNext is set, so the first save of a new case may offer to fill the next
                ' one; noForm is False, so errors are shown in a dialog as well as written to
                ' errMsg.
                SaveCase(False, False, True, False, errMsg, False)
            Case CESEnum_MenuPara.FillTempSave
                ' tempSave is set and askFillNext is clear, so the case stays in the new-case set
                ' and other shared editors are not told of the save.
                SaveCase(False, False, False, True, errMsg, False)
            Case CESEnum_MenuPara.CaseSaveAs
                ' filePath is empty, so no extra copy of the workbook is written, and the returned
                ' new key is not used here.
                CaseSaveAs("", "", "", errMsg)
            Case CESEnum_MenuPara.CaseCopyNew
                CaseCopyNew(True)
            Case CESEnum_MenuPara.CaseEdit, CESEnum_MenuPara.CaseRedo
                ' 重新打开: 编辑时可写, 恢复时放弃未保存的修改
                If caseBook IsNot Nothing Then
                    ' The key is kept before CloseTrackedBook closes the workbook, so the case can
                    ' be reopened by it; TempTag is still read from the same CaseBook object
                    ' afterwards.
                    Dim kk As String = caseBook.CaseKey
                    ' Only CaseRedo can reopen read-only, and only when the case already was
                    ' read-only; CaseEdit always gives False, so even a read-only case reopens
                    ' writable.
                    Dim readOnlyCase As Boolean = caseBook.IsReadOnlyCase AndAlso menuPara = CESEnum_MenuPara.CaseRedo
                    CloseTrackedBook(caseBook.GetFullPath())
                    OpenCase(kk, readOnlyCase, caseBook.TempTag, "", False, False, Nothing, True, False, -1, False, "", True, True, True, True, True, False)
                End If
            Case CESEnum_MenuPara.ApplyRule
                If caseBook IsNot Nothing AndAlso caseBook.RuleQueries IsNot Nothing Then
                    ' Every query rule of the case is run at once, its names joined by commas:
                    ' rules A and B give "A,B".
                    RunQueryRules(caseBook, String.Join(",", caseBook.RuleQueries.ToArray().Select(Function(q) q.RuleName)))
                End If
            Case CESEnum_MenuPara.RuleShow
                ShowRules()
            Case CESEnum_MenuPara.ClearAllData
                ' Because of AndAlso, the question is asked only when a case is active, and data
                ' is cleared only on Yes.
                If caseBook IsNot Nothing AndAlso [Operator].EchoQuestion("是否清除全部数据？", MessageBoxButtons.YesNo) = DialogResult.Yes Then ClearCaseData(caseBook)
            Case CESEnum_MenuPara.FillInsRow, CESEnum_MenuPara.FillInsColumn
                ' Rows are inserted at the active row and columns at the active column; the count
                ' is at least 1, so n = 0 or -2 inserts one and n = 3 inserts three.
                InsertRow(If(menuPara = CESEnum_MenuPara.FillInsRow, CESEnum_TabStyle.byRow, CESEnum_TabStyle.byCol), [Operator].activeSheetId, If(menuPara = CESEnum_MenuPara.FillInsRow, [Operator].activeRow, [Operator].activeColumn), Math.Max(1, n))
            Case CESEnum_MenuPara.FillDelRow, CESEnum_MenuPara.FillDelColumn
                DeleteRC(If(menuPara = CESEnum_MenuPara.FillDelRow, CESEnum_TabStyle.byRow, CESEnum_TabStyle.byCol), [Operator].activeSheetId, 0, 0)
            Case CESEnum_MenuPara.FillMerge, CESEnum_MenuPara.FillUnMerge
                If book Is Nothing Then Exit Sub
                Dim sel As XlRange = book.GetSelection()
                ' flag is 3 only when the active table of a case is laid out by column; templates,
                ' a case without an active table and any other style give 2.
                Dim flag As Integer = If(caseBook IsNot Nothing AndAlso caseBook.ActiveTable IsNot Nothing AndAlso caseBook.ActiveTable.Style = CESEnum_TabStyle.byCol, 3, 2)
                If menuPara = CESEnum_MenuPara.FillMerge Then
                    [Operator].setMerge(flag, 0, 0, 0, 0, 0)
                Else
                    [Operator].UnMerge(flag, sel.sheetIdx, sel.Row1, sel.Column1, sel.Row2, sel.Column2)
                End If
            Case CESEnum_MenuPara.FillLink, CESEnum_MenuPara.FillPicture
                ' A non-empty op is the file; otherwise an open dialog asks for one, and an empty
                ' answer does nothing. The link or picture goes at the top-left cell of the
                ' selection.
                Dim file As String = If(op <> "", op, ChooseFile())
                If file <> "" AndAlso book IsNot Nothing Then
                    Dim sel As XlRange = book.GetSelection()
                    If menuPara = CESEnum_MenuPara.FillLink Then AddLink(file, sel.sheetIdx, sel.Row1, sel.Column1) Else AddPicture(file, sel.sheetIdx, sel.Row1, sel.Column1)
                End If
            Case CESEnum_MenuPara.FillLinkSaveAs
                If caseBook IsNot Nothing Then
                    Dim src As String = caseBook.GetLinkPath()
                    ' The save dialog proposes the linked file's name; the copy overwrites an
                    ' existing dest and runs only when both paths are non-empty.
                    Dim dest As String = If(op <> "", op, ChooseFile(IO.Path.GetFileName(src)))
                    If src <> "" AndAlso dest <> "" Then IO.File.Copy(src, dest, True)
                End If
            Case CESEnum_MenuPara.ShowPic
                If caseBook IsNot Nothing Then caseBook.RefreshPictures()
            Case CESEnum_MenuPara.DeletePic
                If caseBook IsNot Nothing Then
                    ' book is not Nothing here because caseBook came from it. The picture name is
                    ' op or, when op is empty, the value of the selection's top-left cell; an
                    ' empty name deletes nothing.
                    Dim sel As XlRange = book.GetSelection()
                    If op = "" Then op = CStr([Operator].GetCellVal(sel.sheetIdx, sel.Row1, sel.Column1))
                    If op <> "" Then caseBook.DeletePicture(op, sel.sheetIdx, sel.Row1, sel.Column1)
                End If
            Case CESEnum_MenuPara.FillDate
                If caseBook IsNot Nothing Then SetActiveCellValue(caseBook, Today)
            Case CESEnum_MenuPara.FillPopup
                If caseBook IsNot Nothing AndAlso caseBook.ActiveField IsNot Nothing Then PopupField(caseBook, caseBook.ActiveField)
            Case CESEnum_MenuPara.FillPrevPage, CESEnum_MenuPara.FillNextPage
                ' Moves one sheet either way; a step past either end is ignored, e.g. Prev on
                ' sheet 1 gives 0 and Next on the last sheet gives sheetCount + 1.
                Dim sheet As Integer = [Operator].activeSheetId + If(menuPara = CESEnum_MenuPara.FillNextPage, 1, -1)
                If sheet >= 1 AndAlso sheet <= [Operator].sheetCount Then [Operator].ActiveWorkbook.Worksheets(sheet).Activate()
            Case CESEnum_MenuPara.FillPrint
                PrintReport(False)
            Case CESEnum_MenuPara.Unprotect
                UnProtectBook("", False)
            Case CESEnum_MenuPara.FillUntreadWI
                If caseBook IsNot Nothing Then m_connectBase.UntreadWorkItem(caseBook.CaseKey, caseBook.TempTag)
            Case CESEnum_MenuPara.FillRelatedDocs
                If caseBook IsNot Nothing Then m_connectBase.ShowRelatedDocs(caseBook.CaseKey)
            Case CESEnum_MenuPara.GatherFingerprint
                m_connectBase.GatherFingerprint()
            Case CESEnum_MenuPara.MyWork
                m_connectBase.ShowWorkBench(op, n)
            Case CESEnum_MenuPara.ChgPwd
                m_connectBase.ChangePassword()
            Case CESEnum_MenuPara.ShowAi
                m_connectBase.ShowAssistant()
            Case CESEnum_MenuPara.TmpProp, CESEnum_MenuPara.TmpAuth, CESEnum_MenuPara.FldSingle, CESEnum_MenuPara.FldMulti,
                 CESEnum_MenuPara.Table, CESEnum_MenuPara.Rule, CESEnum_MenuPara.Workflow, CESEnum_MenuPara.WorkflowRemove,
                 CESEnum_MenuPara.PrtProp, CESEnum_MenuPara.OperationGroup, CESEnum_MenuPara.AttachAction, CESEnum_MenuPara.AllActions,
                 CESEnum_MenuPara.FldProp, CESEnum_MenuPara.AttachActionFld, CESEnum_MenuPara.BkGrpAdd_t, CESEnum_MenuPara.FillRtDDic
                ' 模板设计对话框: 给出模板、工作簿和选中的单元格, 返回后重读模板的表
                If book Is Nothing Then Exit Sub
                ' SelectCellSpec gets True only for FldSingle. Afterwards the tables are re-read
                ' only for a template that already has a path, that is, one already registered on
                ' the server.
                m_connectBase.ShowDesignDialog(menuPara, book.GetPath(), book.GetFullPath(), [Operator].SelectCellSpec(menuPara = CESEnum_MenuPara.FldSingle))
                If tmpBook IsNot Nothing AndAlso tmpBook.GetPath() <> "" Then tmpBook.RefreshTables()
        End Select
    End Sub

    ''' <summary>
    ''' 清除案件的全部数据: 清空各字段的单元格
    ''' </summary>
    Private Sub ClearCaseData(ByVal book As CaseBook)
        ' For each table, fields 1 to FieldNum have the values of their current ranges cleared;
        ' the flag before clearVal is True only for simple-style tables.
        For Each t As XlTable In book.Tables
            For i As Integer = 1 To t.FieldNum
                With t(i).CurrentRange
                    [Operator].ClearRngVal(t(i).sheetId, .Row1, .Row2, .Column1, .Column2, False, t.Style = CESEnum_TabStyle.simple, clearVal:=True)
                End With
            Next
        Next
    End Sub

    ''' <summary>
    ''' 选择文件; 给出defaultName时为另存, 取消时为空
    ''' </summary>
    Private Shared Function ChooseFile(Optional ByVal defaultName As String = Nothing) As String
        ' Nothing gives an open dialog and any string, even "", gives a save dialog with that
        ' name. The dialog is disposed on leaving Using, and any result other than OK returns "".
        Dim dlg As FileDialog = If(defaultName Is Nothing, CType(New OpenFileDialog, FileDialog), New SaveFileDialog With {.FileName = defaultName})
        Using dlg
            If dlg.ShowDialog() = DialogResult.OK Then Return dlg.FileName
        End Using
        Return ""
    End Function
End Class
