Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Editing a case: Excel's sheet events, rows and columns, pictures and links, pasting, initial data
''' for new cases, field addresses, protection and form controls.
''' </summary>
Partial Public Class ESXlMain
    ''' <summary>
    ''' Holds the initial values waiting for the next new case. AddInitData creates it and adds to
    ''' it, and SaveInitData clears it.
    ''' </summary>
    Private m_initData As RtDataExporter
    ''' <summary>
    ''' The case key of the open case that supplies the source fields for the initial values. It is
    ''' empty when no such case was found.
    ''' </summary>
    Private m_initSrcKey As String = ""

#Region "工作表事件"
    ''' <summary>
    ''' 单元格修改后执行其字段的规则
    ''' </summary>
    Public Sub SheetChange(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal sameMergeArea As Boolean)
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing OrElse book.IsReadOnlyCase Then Exit Sub
        ' Rules run before CurrentValue is updated, so during ApplyCellRule it still holds the
        ' value recorded at selection. This lets rules tell whether the value changed.
        book.ApplyCellRule(sheetId, r1, c1, r2, c2, sameMergeArea)
        ' The new value becomes the baseline for the next change to this cell.
        book.CurrentValue = [Operator].getValue2(sheetId, r1, c1)
    End Sub

    ''' <summary>
    ''' 记下选中的字段及其值(规则判断值是否改变时用), 按所在的表设置插入删除行列菜单
    ''' </summary>
    Public Sub SelectionChange(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal locked As Boolean, ByVal activate As Boolean)
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing Then Exit Sub
        Dim fld As XlField = Nothing
        Dim style As CESEnum_TabStyle
        Dim table As XlTable = Nothing
        ' FindField fills fld, style and table. When it fails, both the active field and the
        ' active table are cleared so that stale ones from an earlier selection are not used.
        If book.FindField(sheetId, r1, c1, r2, c2, fld, style, table) Then
            book.ActiveField = fld
            book.ActiveTable = table
        Else
            book.ActiveField = Nothing
            book.ActiveTable = Nothing
        End If
        book.CurrentValue = [Operator].getValue2(sheetId, r1, c1)
        ' The fill menus show only when the case is writable, the cell is not locked, and a field
        ' is selected.
        Dim editable As Boolean = Not book.IsReadOnlyCase AndAlso Not locked
        CustomUIState.Visible(CESEnum_MenuPara.FillDate) = editable AndAlso fld IsNot Nothing
        CustomUIState.Visible(CESEnum_MenuPara.FillPopup) = editable AndAlso fld IsNot Nothing
        [Operator].RefreshMenuState()
    End Sub

    ''' <summary>
    ''' 双击字段: 链接字段打开链接, 日期字段填日期, 其他有标准的字段弹出选择
    ''' </summary>
    Public Sub SheetBeforeDoubleClick(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer)
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing Then Exit Sub
        Dim fld As XlField = Nothing
        ' Only the top-left cell of the double-clicked range is looked up. A cell outside any
        ' field does nothing.
        If Not book.FindField(sheetId, r1, c1, r1, c1, fld) OrElse fld Is Nothing Then Exit Sub
        ' Links are followed even in read-only cases. Any other field in a read-only case does
        ' nothing on double-click.
        If fld.linkRtId <> "" OrElse fld.linkUrl <> "" Then
            SheetFollowHyperlink(sheetId, r1, c1, False)
        ElseIf Not book.IsReadOnlyCase Then
            PopupField(book, fld)
        End If
    End Sub

    ''' <summary>
    ''' 只读案件不显示右键菜单; 否则按所在的表设置插入删除行列菜单
    ''' </summary>
    Public Sub SheetBeforeRightClick(ByVal sh As Object, ByVal target As Range, ByRef cancel As Boolean)
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing Then Exit Sub
        If book.IsReadOnlyCase Then
            ' Setting cancel stops Excel from showing its context menu.
            cancel = True
            Exit Sub
        End If
        Dim fld As XlField = Nothing
        Dim style As CESEnum_TabStyle
        Dim table As XlTable = Nothing
        ' The result of FindField is ignored. If no table is found, table stays Nothing and all
        ' four row and column menu items are hidden.
        book.FindField(CType(sh, Worksheet).Index, target.Row, target.Column, target.Row, target.Column, fld, style, table)
        ' Row-style tables show the insert and delete row items, and column-style tables show the
        ' column items. Any other style shows neither.
        Dim rowTable As Boolean = table IsNot Nothing AndAlso table.Style = CESEnum_TabStyle.byRow
        Dim colTable As Boolean = table IsNot Nothing AndAlso table.Style = CESEnum_TabStyle.byCol
        CustomUIState.Visible(CESEnum_MenuPara.FillInsRow) = rowTable
        CustomUIState.Visible(CESEnum_MenuPara.FillDelRow) = rowTable
        CustomUIState.Visible(CESEnum_MenuPara.FillInsColumn) = colTable
        CustomUIState.Visible(CESEnum_MenuPara.FillDelColumn) = colTable
        [Operator].RefreshMenuState()
    End Sub

    ''' <summary>
    ''' 链接字段: 链接网址时打开网址; 否则单元格的值是已有案件时打开它, 不是时按链接模板新建案件
    ''' </summary>
    Public Sub SheetFollowHyperlink(ByVal sheetId As Integer, ByVal row As Integer, ByVal col As Integer, ByVal closeAfterOpenLink As Boolean)
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing Then Exit Sub
        Dim fld As XlField = Nothing
        If Not book.FindField(sheetId, row, col, row, col, fld) OrElse fld Is Nothing Then Exit Sub
        ' The source path is taken before any other case is opened, because the active case
        ' changes once OpenCase or NewCase runs.
        Dim source As String = book.GetFullPath()
        If fld.linkUrl <> "" Then
            [Operator].shellDoc(fld.linkUrl)
        ElseIf fld.linkRtId <> "" Then
            ' The cell's value is read as a case key.
            Dim value As String = CStr([Operator].getValue2(sheetId, row, col))
            Dim linkedKey As String = ""
            If value <> "" Then
                Try
                    ' The key is used only if the server says its case belongs to the link's
                    ' template. If the lookup throws, or the key belongs to another template, a
                    ' new case of the link's template is created instead.
                    If CaseStore.GetCaseRtId(SharedState.ConnectionState, value) = fld.linkRtId Then linkedKey = value
                Catch ex As Exception
                End Try
            End If
            If linkedKey <> "" Then
                ' The field's link settings map to arguments: edit mode 0 gives True, and
                ' LinkCheckAuth is passed negated.
                OpenCase(linkedKey, fld.linkEditMode = 0, "", "", False, True, Nothing, Not fld.LinkCheckAuth, False, -1, False, "", True, False, False, False, False, False)
            Else
                NewCase(fld.linkRtId, fld.linkRtName, False)
            End If
        Else
            ' A field without a URL or a linked template returns here, so the source case is not
            ' closed.
            Exit Sub
        End If
        ' The source case is closed only after a URL or a case was opened, and only if the caller
        ' or the field asks for it.
        If closeAfterOpenLink OrElse fld.LinkCloseOriCase Then CloseTrackedBook(source)
    End Sub
#End Region

#Region "行列"
    ''' <summary>
    ''' 在数据表中插入行(tabStyle 2)或列(3): 在base处插入num行或列
    ''' </summary>
    Public Sub InsertRow(ByVal tabStyle As Integer, ByVal sheetId As Integer, ByVal base As Integer, ByVal num As Integer)
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing OrElse book.IsReadOnlyCase Then Exit Sub
        ' The integer goes straight to the enum: 2 means rows and 3 means columns.
        book.InsertRowsOrCols(CType(tabStyle, CESEnum_TabStyle), sheetId, base, num)
    End Sub

    ''' <summary>
    ''' 删除数据表的行(tabStyle 2)或列(3): 从base起删除num行或列, base为0时删除选中的行或列
    ''' </summary>
    Public Sub DeleteRC(ByVal tabStyle As Integer, ByVal sheetId As Integer, ByVal base As Integer, ByVal num As Integer)
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing OrElse book.IsReadOnlyCase Then Exit Sub
        ' A False result on its own is not shown. An error appears only when the book also reports
        ' a non-zero error number.
        If Not book.DeleteRange(CType(tabStyle, CESEnum_TabStyle), base, num, Nothing, sheetId) AndAlso book.GetErrNumber() <> 0 Then
            ShowError(BookError(book), "DeleteRC")
        End If
    End Sub
#End Region

#Region "图片、链接和粘贴"
    Public Sub AddLink(ByVal path As String, ByVal sheetId As Integer, ByVal row As Integer, ByVal col As Integer)
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing Then Exit Sub
        Try
            ' Any exception from the book is shown through ShowError and is not passed back to the
            ' caller.
            book.AddLink(path, sheetId, row, col)
        Catch ex As Exception
            ShowError(ex, "AddLink")
        End Try
    End Sub

    Public Sub AddPicture(ByVal path As String, ByVal sheetId As Integer, ByVal row As Integer, ByVal col As Integer)
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing Then Exit Sub
        Try
            book.AddPic(path, sheetId, row, col)
        Catch ex As Exception
            ShowError(ex, "AddPicture")
        End Try
    End Sub

    ''' <summary>
    ''' 把剪贴板上的图片放入当前字段
    ''' </summary>
    Public Sub PastePicFromClipboard()
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing OrElse book.IsReadOnlyCase Then Exit Sub
        Try
            book.PastePicture()
        Catch ex As Exception
            ShowError(ex, "PastePicFromClipboard")
        End Try
    End Sub

    ''' <summary>
    ''' Ctrl+V: 只粘贴值的案件粘贴值, 否则由操作器粘贴
    ''' </summary>
    Public Sub OnCtrlV()
        Dim book As CaseBook = ActiveCase()
        ' The values-only flag applies only while a case is active. With no case, the normal paste
        ' runs.
        If book IsNot Nothing AndAlso CustomUIState.PasteVOnly Then
            book.PasteValuesOnly()
        Else
            [Operator].Paste()
        End If
    End Sub

    Public Sub OnPasteVOnly()
        Dim book As CaseBook = ActiveCase()
        ' This pastes values even when the PasteVOnly flag is off.
        If book IsNot Nothing Then book.PasteValuesOnly()
    End Sub
#End Region

#Region "新案件的初值"
    ''' <summary>
    ''' 为下一张新建的案件准备初值: 当前案件的字段srcField(isValue时为值本身)填入新案件的字段destFieldName(表名.字段名)
    ''' </summary>
    Public Sub AddInitData(ByVal destFieldName As String, ByVal srcField As Object, ByVal isValue As Boolean)
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing Then Exit Sub
        ' The active case's template path becomes rtId, so the active case itself is the preferred
        ' source.
        AddInitData(book.GetPath(), destFieldName, srcField, isValue)
    End Sub

    ''' <summary>
    ''' 同上, 源字段属于模板rtId的已打开案件(当前案件属于它时为当前案件)
    ''' </summary>
    Public Sub AddInitData(ByVal rtId As String, ByVal destFieldName As String, ByVal srcField As Object, ByVal isValue As Boolean)
        ' The exporter is kept until SaveInitData runs. Repeated calls therefore add to one set of
        ' initial values.
        If m_initData Is Nothing Then m_initData = New RtDataExporter
        m_initData.InitData(rtId)
        ' The source field or value is passed as text.
        m_initData.AddValue(destFieldName, CStr(srcField), isValue)
        Dim source As SheetExporterBase = ActiveCase()
        ' The active case is used if it belongs to rtId. Otherwise the first open case of that
        ' template is looked up.
        If source Is Nothing OrElse source.GetPath() <> rtId Then source = FindBookByRtId(rtId, CESEnum_BookType.BkCase)
        ' Each call replaces the recorded source key. If no open case of the template exists, the
        ' key is empty.
        m_initSrcKey = If(source Is Nothing, "", CType(source, CaseBook).CaseKey)
    End Sub

    ''' <summary>
    ''' 初值的源案件先把工作表写回本地库(在新案件的工作簿打开之前, 操作器作用于当前工作簿)
    ''' </summary>
    Private Sub ExportInitSource()
        ' This must run before the new case's workbook opens. With no pending data, it does
        ' nothing.
        If m_initData Is Nothing Then Exit Sub
        Dim source As CaseBook = FindCaseByKey(m_initSrcKey)
        If source Is Nothing Then Exit Sub
        ' The operator works on the active workbook, so the source workbook is activated before
        ' its export.
        [Operator].setActivateWorkBook(source.GetFileName())
        If Not source.ExportToLocalDb() Then Throw BookError(source)
    End Sub

    ''' <summary>
    ''' 把准备好的初值写入新案件的本地表(在其填写到工作表之前), 然后清除
    ''' </summary>
    Private Sub SaveInitData(ByVal book As CaseBook)
        ' Without initial data, the method returns before the Try block, so the pending exporter
        ' and source key are left as they are.
        If m_initData Is Nothing OrElse Not m_initData.m_bHasInitData Then Exit Sub
        Dim source As CaseBook = FindCaseByKey(m_initSrcKey)
        Dim dcIds As String = ""
        Try
            m_initData.InitDbConnection(SharedState.ConnectionState.db)
            ' If the source case is no longer open, the new case's own tables stand in as the
            ' source tables.
            m_initData.SaveData(book.CaseKey, m_initSrcKey, book.GetRtTables(), book.Tables, If(source Is Nothing, book.Tables, source.Tables), dcIds)
        Catch ex As Exception
            ' Pending writes are rolled back and the exception is rethrown. The caller decides how
            ' to handle the new case.
            m_initData.RollbackPending()
            Throw
        Finally
            ' The state is cleared whether the save succeeds or fails, so one set of initial
            ' values reaches at most one new case.
            m_initData = Nothing
            m_initSrcKey = ""
        End Try
    End Sub
#End Region

#Region "字段"
    ''' <summary>
    ''' 按名称(表名.字段名或字段名)找当前案件的字段
    ''' </summary>
    Private Shared Function FindFieldByName(ByVal book As CaseBook, ByVal name As String) As XlField
        Dim tabName As String = ""
        Dim fldName As String = name
        ' The name is split at the first dot. For example, "T.A.B" gives table "T" and field
        ' "A.B". Without a dot, every table is searched in order and the first field with that
        ' name wins.
        If name.Contains(".") Then
            tabName = name.Substring(0, name.IndexOf("."c))
            fldName = name.Substring(name.IndexOf("."c) + 1)
        End If
        For Each t As XlTable In book.Tables
            If tabName <> "" AndAlso t.TabName <> tabName Then Continue For
            ' Fields in a table are indexed from 1 to FieldNum.
            For i As Integer = 1 To t.FieldNum
                If t(i).FldName = fldName Then Return t(i)
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' 字段的地址(如 $B$3 或 $B$3:$D$5)、起始行列、行列数及工作表序号; 找不到时返回False
    ''' </summary>
    Public Function GetFieldAddress(ByVal fieldName As String, ByRef address As String, ByRef r1 As Integer, ByRef c1 As Integer, ByRef rowCount As Integer, ByRef colCount As Integer, ByRef sheetId As Integer) As Boolean
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing Then Return False
        Dim fld As XlField = FindFieldByName(book, fieldName)
        If fld Is Nothing Then Return False
        With fld.CurrentRange
            r1 = .Row1
            c1 = .Column1
            ' The counts include both ends: rows 3 to 5 give a rowCount of 3.
            rowCount = .Row2 - .Row1 + 1
            colCount = .Column2 - .Column1 + 1
            ' A single cell gives an absolute cell address like $B$3. Anything larger gives a
            ' range like $B$3:$D$5.
            address = If(rowCount = 1 AndAlso colCount = 1, CellAddress.FormatAbsoluteCell(.Row1, .Column1), CellAddress.FormatAbsoluteRange(.Row1, .Column1, .Row2, .Column2))
        End With
        sheetId = fld.sheetId
        Return True
    End Function

    ''' <summary>
    ''' 把值写入字段的首个单元格并执行其规则
    ''' </summary>
    Private Sub SetFieldValue(ByVal book As CaseBook, ByVal fieldName As String, ByVal value As Object)
        Dim fld As XlField = FindFieldByName(book, fieldName)
        If fld Is Nothing Then Exit Sub
        With fld.CurrentRange
            ' Only the first cell gets the value, even for a field that spans several cells. The
            ' rule is then applied to that one cell as a single merge area.
            [Operator].setValue2(fld.sheetId, .Row1, .Column1, value)
            book.ApplyCellRule(fld.sheetId, .Row1, .Column1, .Row1, .Column1, True)
        End With
    End Sub

    ''' <summary>
    ''' 模板设计时选中区域上的字段: "表名.字段名", 没有时为空
    ''' </summary>
    Public Function GetTmpFldNameByRng(ByVal bookName As String, ByVal sheetName As String, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer) As String
        Dim book As TempSheetTable = TryCast(FindBook(bookName), TempSheetTable)
        If book Is Nothing Then Return ""
        Dim fldId As Integer, fldName As String = "", tabName As String = ""
        ' The template workbook is activated first, because the operator resolves sheetName and
        ' reads the sheet in the active workbook.
        [Operator].setActivateWorkBook(book.GetFileName())
        If Not book.FindFieldAt([Operator].sheetId(sheetName), r1, c1, r2, c2, fldId, fldName, tabName) Then Return ""
        ' For example, table "T" and field "F" give "T.F".
        Return tabName & "." & fldName
    End Function

    Public Sub OpenCellSelector(ByRef address As String)
        [Operator].OpenCellSelector(address)
    End Sub
#End Region

#Region "保护和控件"
    ''' <summary>
    ''' 保护工作簿: 案件不给密码时按模板属性保护
    ''' </summary>
    Public Function ProtectBook(ByVal pwd As String) As Boolean
        Dim book As CaseBook = ActiveCase()
        ' With an active case and no password, the template's protection settings are used.
        ' Otherwise the operator protects with "*" and the given password.
        If book IsNot Nothing AndAlso String.IsNullOrEmpty(pwd) Then
            book.ProtectWorkbook(0)
            Return True
        End If
        Return [Operator].ProtectBook("*", pwd, True, False)
    End Function

    Public Function UnProtectBook(ByVal pwd As String, ByVal forSave As Boolean) As Boolean
        Dim book As CaseBook = ActiveCase()
        ' Mirrors ProtectBook: the case's own unprotect runs only when a case is active and no
        ' password is given.
        If book IsNot Nothing AndAlso String.IsNullOrEmpty(pwd) Then Return book.UnprotectWorkbook(forSave)
        Return [Operator].UnProtectBook("*", pwd, "", forSave)
    End Function

    ''' <summary>
    ''' 表单控件(复选框、选项按钮)单击: 控件的值写回单元格后执行其字段的规则
    ''' </summary>
    Public Sub FormControlEvent(ByVal sheetId As Integer, ByVal shapeName As String)
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing Then Exit Sub
        ' The control's value is written to the sheet first, so the rules see the new value.
        [Operator].FormControlValue2Excel(sheetId, shapeName)
        ' The target cell is the top-left cell of the merge area under the shape's top-left
        ' corner.
        Dim cell As Range = CType(CType([Operator].ActiveWorkbook.Worksheets(sheetId), Worksheet).Shapes.Item(shapeName).TopLeftCell.MergeArea.Cells(1, 1), Range)
        ' Going through SheetChange means read-only cases are skipped and CurrentValue is
        ' refreshed.
        SheetChange(sheetId, cell.Row, cell.Column, cell.Row, cell.Column, True)
    End Sub

    ''' <summary>
    ''' 图形的动作: 执行模板为该图形定义的动作
    ''' </summary>
    Public Sub ShapeAction(ByVal sheetId As Integer, ByVal shapeName As String)
        Dim book As SheetExporterBase = ActiveBook()
        ' A shape name that is not in the template's actions does nothing. The action then runs
        ' only if the active book is a case.
        If book Is Nothing OrElse Not book.TmpActions.ContainsKey(shapeName) Then Exit Sub
        RunTmpAction(book.TmpActions(shapeName))
    End Sub

    ''' <summary>
    ''' 字段的选择: 日期字段填今天, 有树形标准的字段弹出其树
    ''' </summary>
    Private Sub PopupField(ByVal book As CaseBook, ByVal fld As XlField)
        If fld.BaseType = CESEnum_BaseType.DateTime Then
            ' Today is the date with no time part.
            SetActiveCellValue(book, Today)
        ElseIf Not String.IsNullOrEmpty(fld.stdName) Then
            ' A non-date field without a standard name does nothing.
            PopTree(fld.stdName)
        End If
    End Sub

    Private Sub SetActiveCellValue(ByVal book As CaseBook, ByVal value As Object)
        Dim sh As Integer, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer
        ' The value goes to the top-left cell of the current selection, whatever its size.
        [Operator].activeSelection(sh, r1, c1, r2, c2)
        ' The value is picked, not typed: a field that takes no typed value keeps it.
        book.CurrentValue = value
        [Operator].setValue2(sh, r1, c1, value)
        ' SheetChange runs the field's rules and then resets CurrentValue from the cell.
        SheetChange(sh, r1, c1, r1, c1, True)
    End Sub

    ''' <summary>
    ''' 弹出标准树treeName(由登录程序显示), 选中的值填入当前单元格
    ''' </summary>
    Public Sub PopTree(ByVal treeName As String)
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing OrElse book.IsReadOnlyCase Then Exit Sub
        ' If the tree name is unknown, nothing is shown.
        Dim tree As ESStdTree = DataLoader.GetStdTreeByKey(treeName)
        If tree Is Nothing Then Exit Sub
        Dim value As Object = m_connectBase.ShowStdTree(tree.Id, tree.Name)
        ' If the tree returns Nothing or an empty value, the cell is left unchanged.
        If value IsNot Nothing AndAlso CStr(value) <> "" Then SetActiveCellValue(book, value)
    End Sub
#End Region
End Class
